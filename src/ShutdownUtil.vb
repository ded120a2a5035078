Imports System.Runtime.InteropServices
Imports System.Diagnostics

''' <summary>
''' Ends the Windows session through ExitWindowsEx, first enabling the shutdown privilege in this
''' process's token when the requested action needs it.
''' </summary>
Public Class ShutdownUtil
    ''' <summary>ExitWindowsExの終了オプション</summary>
    <Flags()> _
    Public Enum ShutdownFlag As Integer
        ''' <summary>
        ''' Values combine with Or, e.g. Reboot Or Force is &amp;H6; LogOff is zero, so it is what
        ''' remains when no action bit is set.
        ''' </summary>
        LogOff = &H0                    'ログオフ
        Shutdown = &H1                  'シャットダウン
        Reboot = &H2                    '再起動
        Force = &H4                     '強制終了
        PowerOff = &H8                  '電源オフ
        ForceIfHung = &H10              '応答なしのアプリケーションを強制終了
    End Enum

    ''' <summary>
    ''' 指定された終了オプションでWindowsを終了する
    ''' </summary>
    ''' <param name="flags">終了オプション</param>
    Public Shared Sub ExitWindows(ByVal flags As ShutdownFlag)
        ' On NT any value other than exactly LogOff, including LogOff Or Force (&H4), enables the
        ' privilege first, and a failure there throws before ExitWindowsEx runs; elsewhere the
        ' ForceIfHung bit is cleared, so &H11 becomes &H1.
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            'Windows 9x系以外
            If flags <> ShutdownFlag.LogOff Then
                '特権の取得
                SetShutdownPrivilege()
            End If
        Else
            'Windows 9x系
            '応答なしのアプリケーションを強制終了を無視
            flags = flags And Not ShutdownFlag.ForceIfHung
        End If

        'ExitWindoesExを呼び出してWindowsを終了
        ExitWindowsEx(flags, 0)
    End Sub

    ''' <summary>SE_SHUTDOWN_NAME特権を取得する</summary>
    Private Shared Sub SetShutdownPrivilege()
        'トークンを取得
        Dim hProc As IntPtr = Process.GetCurrentProcess.Handle
        Dim hToken As IntPtr = IntPtr.Zero
        ' Requests adjust and query rights (&H20 Or &H8 = &H28); a failure throws before the Try,
        ' when there is no handle to close.
        If Not OpenProcessToken(hProc, _
            TOKEN_ADJUST_PRIVILEGES Or TOKEN_QUERY, hToken) Then
            Throw New Exception("トークンを取得できませんでした。")
        End If

        Try
            'LUIDを検索
            Dim luid As Long = 0
            ' Nothing as the system name looks the privilege up on the local computer; the LUID is
            ' written into the Long.
            If Not LookupPrivilegeValue(Nothing, _
                "SeShutdownPrivilege", luid) Then
                Throw New Exception("LUIDを取得できませんでした。")
            End If

            'SE_SHUTDOWN_NAME特権を有効にする
            Dim tp As New TOKEN_PRIVILEGES()
            tp.PrivilegeCount = 1
            tp.Privilege = New LUID_AND_ATTRIBUTES()
            tp.Privilege.Luid = luid
            tp.Privilege.Attributes = SE_PRIVILEGE_ENABLED
            ' A zero buffer length and null pointers mean the previous privilege state is not
            ' returned.
            If Not AdjustTokenPrivileges(hToken, False, tp, 0, _
                IntPtr.Zero, IntPtr.Zero) Then
                Throw New Exception( _
                    "SE_SHUTDOWN_NAME特権を設定できませんでした。")
            End If
        Finally
            'トークンを閉じる
            CloseHandle(hToken)
        End Try
    End Sub

    ''' <summary>ExitWindowsEx関数呼び出し用の構造体</summary>
    <StructLayout(LayoutKind.Sequential, Pack:=4)> _
    Private Structure TOKEN_PRIVILEGES
        ''' <summary>
        ''' Pack 4 places the 8-byte Luid at offset 4 right after the count, as the native layout
        ''' does, making the structure 16 bytes (4 + 8 + 4); default 8-byte alignment would push it
        ''' to offset 8.
        ''' </summary>
        Public PrivilegeCount As Integer '権利要素の数
        Public Privilege As LUID_AND_ATTRIBUTES '権利要素
    End Structure

    ''' <summary>ExitWindowsEx関数呼び出し用の構造体</summary>
    <StructLayout(LayoutKind.Sequential, Pack:=4)> _
    Private Structure LUID_AND_ATTRIBUTES
        ''' <summary>
        ''' Holds the native LUID, a low and a high 32-bit part, as one 64-bit value.
        ''' </summary>
        Public Luid As Long '識別子
        Public Attributes As Integer '状態
    End Structure

    'Windows APIの宣言
    <DllImport("user32.dll", EntryPoint:="ExitWindowsEx")> _
    Private Shared Function ExitWindowsEx(ByVal flag As Integer, ByVal reserved As Integer) As Boolean
    End Function
    <DllImport("advapi32.dll", EntryPoint:="OpenProcessToken")> _
    Private Shared Function OpenProcessToken(ByVal ProcessHandle As IntPtr, ByVal DesiredAccess As Integer, ByRef TokenHandle As IntPtr) As Boolean
    End Function
    <DllImport("advapi32.dll", EntryPoint:="LookupPrivilegeValue")> _
    Private Shared Function LookupPrivilegeValue(ByVal lpSystemName As String, ByVal lpName As String, ByRef lpLuid As Long) As Boolean
    End Function
    <DllImport("advapi32.dll", EntryPoint:="AdjustTokenPrivileges")> _
    Private Shared Function AdjustTokenPrivileges(ByVal TokenHandle As IntPtr, ByVal DisableAllPrivileges As Boolean, ByRef NewState As TOKEN_PRIVILEGES, ByVal BufferLength As Integer, ByVal PreviousState As IntPtr, ByVal ReturnLength As IntPtr) As Boolean
    End Function
    <DllImport("kernel32.dll", EntryPoint:="CloseHandle")> _
    Private Shared Function CloseHandle(ByVal hObject As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' Access rights for OpenProcessToken and, below, the attribute that enables a privilege in
    ''' AdjustTokenPrivileges.
    ''' </summary>
    Private Const TOKEN_ADJUST_PRIVILEGES As Integer = &H20 'OpenProcessToken
    Private Const TOKEN_QUERY As Integer = &H8
    Private Const SE_PRIVILEGE_ENABLED As Integer = &H2 'AdjustTokenPrivileges

End Class
