Imports Microsoft.Win32

''' <summary>
''' Reads and writes single values in HKEY_LOCAL_MACHINE under REGULARPATH, or under REGULARPATH
''' plus Path when one is given; each call opens the key, does one operation and closes it.
''' </summary>
Public Class RegUtil
    '-------------------------------
    ' レジストリ設定値の定数を定義
    '-------------------------------
    Private Const REGULARPATH As String = "SOFTWARE\JalnorexSoftware"                                '通常

    '-------------------------------------
    ' GetSetting(レジストリキー, [パス（部分的なキーのパス）])  文字
    ' GetSetting(レジストリキー, [パス（部分的なキーのパス）])  数値
    '-------------------------------------

#Region "レジストリ値を取得"
    '文字
    Public Shared Function GetSettingString(ByVal Key As String, Optional ByVal Path As String = Nothing) As String

        Dim reg As RegistryKey
        If Path Is Nothing Then
            reg = Registry.LocalMachine.OpenSubKey(REGULARPATH, False)
        Else
            ' Path is joined with a backslash, so "A\B" reaches two levels below REGULARPATH;
            ' False opens the key read-only.
            reg = Registry.LocalMachine.OpenSubKey(REGULARPATH & "\" & Path, False)
        End If

        ' A missing key returns Nothing instead of throwing; a missing value also gives Nothing,
        ' since GetValue returns Nothing for it.
        If reg Is Nothing Then Return Nothing

        Dim rtn As String = reg.GetValue(Key)
        reg.Close()

        Return rtn

    End Function

    '数値
    Public Shared Function GetSettingInteger(ByVal Key As String, Optional ByVal Path As String = Nothing) As Integer

        Dim reg As RegistryKey
        If Path Is Nothing Then
            reg = Registry.LocalMachine.OpenSubKey(REGULARPATH, False)
        Else
            reg = Registry.LocalMachine.OpenSubKey(REGULARPATH & "\" & Path, False)
        End If

        ' Nothing converts to 0 in an Integer function, so a missing key and a stored 0 look the
        ' same to the caller.
        If reg Is Nothing Then Return Nothing

        ' A DWORD comes back as Integer; a string value such as "12" is converted to 12, and
        ' non-numeric text throws.
        Dim rtn As Integer = reg.GetValue(Key)
        reg.Close()

        Return rtn

    End Function

    'ブール
    Public Shared Function GetSettingBool(ByVal Key As String, Optional ByVal Path As String = Nothing) As Boolean

        Dim reg As RegistryKey
        If Path Is Nothing Then
            reg = Registry.LocalMachine.OpenSubKey(REGULARPATH, False)
        Else
            reg = Registry.LocalMachine.OpenSubKey(REGULARPATH & "\" & Path, False)
        End If

        If reg Is Nothing Then Return False

        ' SaveSettingBool stores the text "True" or "False", which converts back here; a missing
        ' value gives False.
        Dim rtn As Boolean = reg.GetValue(Key)
        reg.Close()

        Return rtn

    End Function

    'バイナリ
    Public Shared Function GetSettingBytes(ByVal Key As String, Optional ByVal Path As String = Nothing) As Byte()

        Dim reg As RegistryKey
        If Path Is Nothing Then
            reg = Registry.LocalMachine.OpenSubKey(REGULARPATH, False)
        Else
            reg = Registry.LocalMachine.OpenSubKey(REGULARPATH & "\" & Path, False)
        End If

        If reg Is Nothing Then Return Nothing

        ' A missing value yields Nothing; a value of another registry type makes CType throw
        ' InvalidCastException.
        Dim rtn() As Byte = CType(reg.GetValue(Key), Byte())
        reg.Close()

        Return rtn

    End Function
#End Region


    '-------------------------------------
    ' SaveSetting(レジストリキー, 設定データ, [パス（部分的なキーのパス）])
    '-------------------------------------

#Region "レジストリ値を書込み 本メソッドを使用時は、ウイルス対策ソフトのアクセス許可を忘れないこと。"
    '文字
    Public Shared Sub SaveSettingString(ByVal Key As String, ByVal setData As String, Optional ByVal Path As String = Nothing)

        Dim reg As RegistryKey
        If Path Is Nothing Then
            ' CreateSubKey opens the key for writing or creates every missing level; writing under
            ' HKEY_LOCAL_MACHINE normally needs administrator rights, and a refusal throws.
            reg = Registry.LocalMachine.CreateSubKey(REGULARPATH)
        Else
            reg = Registry.LocalMachine.CreateSubKey(REGULARPATH & "\" & Path)
        End If

        reg.SetValue(Key, setData)
        reg.Close()

    End Sub

    '数値
    Public Shared Sub SaveSettingInteger(ByVal Key As String, ByVal setData As Integer, Optional ByVal Path As String = Nothing)

        Dim reg As RegistryKey
        If Path Is Nothing Then
            reg = Registry.LocalMachine.CreateSubKey(REGULARPATH)
        Else
            reg = Registry.LocalMachine.CreateSubKey(REGULARPATH & "\" & Path)
        End If

        ' An Integer is stored as REG_DWORD, the form GetSettingInteger reads back directly.
        reg.SetValue(Key, setData)
        reg.Close()

    End Sub

    'Boolean
    Public Shared Sub SaveSettingBool(ByVal Key As String, ByVal setData As Boolean, Optional ByVal Path As String = Nothing)

        Dim reg As RegistryKey
        If Path Is Nothing Then
            reg = Registry.LocalMachine.CreateSubKey(REGULARPATH)
        Else
            reg = Registry.LocalMachine.CreateSubKey(REGULARPATH & "\" & Path)
        End If

        ' SetValue has no Boolean registry type, so it stores the value's string form as REG_SZ.
        reg.SetValue(Key, setData)
        reg.Close()

    End Sub

    'バイナリ
    Public Shared Sub SaveSettingByts(ByVal Key As String, ByVal setData() As Byte, Optional ByVal Path As String = Nothing)

        Dim reg As RegistryKey
        If Path Is Nothing Then
            reg = Registry.LocalMachine.CreateSubKey(REGULARPATH)
        Else
            reg = Registry.LocalMachine.CreateSubKey(REGULARPATH & "\" & Path)
        End If

        ' A byte array is stored as REG_BINARY.
        reg.SetValue(Key, setData)
        reg.Close()

    End Sub
#End Region

End Class
