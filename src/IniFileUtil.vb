Imports System
Imports System.Text

''' <summary>
''' iniファイルの読み書き(windowsAPI)
''' </summary>
''' <remarks></remarks>
Public Class IniFileUtil
    '読み込み
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    '書き込み
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer

    'Iniファイルの書き込み
    Public Shared Function SetIni(ByVal Section As String, ByVal Key As String, ByVal Value As String, ByVal FileName As String) As Integer
        'ファイルが存在したら
        If System.IO.File.Exists(FileName) Then
            '読み取り専用を解除
            System.IO.File.SetAttributes(FileName, System.IO.FileAttributes.Normal)
        End If
        'Write
        Return WritePrivateProfileString(Section, Key, Value, FileName)
    End Function
    'Iniファイルの読み取り
    Public Shared Function GetIni(ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String, ByVal FileName As String) As String
        ' The 1024-character buffer caps results: the API copies at most nSize minus one
        ' characters plus a terminating null, so longer values come back cut to 1023 characters; a
        ' missing section or key yields DefaultValue.
        Dim strSb As New StringBuilder(1024)
        'read ini file
        GetPrivateProfileString(Section, Key, DefaultValue, strSb, strSb.Capacity, FileName)

        ' The character count the API returns is discarded; the value is read from the
        ' StringBuilder the marshaller filled, and the ANSI variants convert text through the
        ' system code page both ways.
        Return strSb.ToString()
    End Function
End Class
