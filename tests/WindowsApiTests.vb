Imports System.ComponentModel
Imports System.Linq
Imports System.Security.Principal

Public Class WindowsApiTests

    ''' <summary>
    ''' Returns a path inside a new unique temporary folder; the file itself is not created.
    ''' </summary>
    Private Shared Function NewFile(ByVal name As String) As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "epap_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return Path.Combine(dir, name)
    End Function

    <Fact>
    Public Sub IniFileUtil_WritesAndReadsKeysInSections()
        Dim ini As String = NewFile("app.ini")
        IniFileUtil.SetIni("Server", "Host", "db01", ini)
        IniFileUtil.SetIni("Client", "Timeout", "30", ini)
        Assert.Equal("db01", IniFileUtil.GetIni("Server", "Host", "", ini))
        ' Section and key lookups are case-insensitive, and a missing key returns the supplied
        ' default.
        Assert.Equal("30", IniFileUtil.GetIni("client", "TIMEOUT", "", ini))
        Assert.Equal("none", IniFileUtil.GetIni("Server", "Port", "none", ini))

        ' Rewriting one key must leave keys in other sections untouched.
        IniFileUtil.SetIni("Server", "Host", "db02", ini)
        Assert.Equal("db02", IniFileUtil.GetIni("Server", "Host", "", ini))
        Assert.Equal("30", IniFileUtil.GetIni("Client", "Timeout", "", ini))
        ' Writing into a folder that does not exist returns 0 instead of throwing.
        Assert.Equal(0, IniFileUtil.SetIni("Server", "Host", "x", Path.Combine(ini & ".missing", "app.ini")))
    End Sub

    <Fact>
    Public Sub IniFileUtil_SetIniMakesAReadOnlyFileWritable()
        Dim ini As String = NewFile("ro.ini")
        ' The file uses bare LF line endings and is read-only before the write.
        File.WriteAllText(ini, "[A]" & vbLf & "K=1" & vbLf)
        File.SetAttributes(ini, FileAttributes.ReadOnly)
        ' SetIni must clear the read-only attribute, then write and return nonzero; the attribute
        ' stays cleared afterwards.
        Assert.NotEqual(0, IniFileUtil.SetIni("A", "K", "2", ini))
        Assert.False(File.GetAttributes(ini).HasFlag(FileAttributes.ReadOnly))
        Assert.Equal("2", IniFileUtil.GetIni("A", "K", "", ini))
    End Sub

    <Fact>
    Public Sub ShutdownUtil_PassesFlagsWithoutForceIfHung()
        Dim log As String = NewFile("exit.log")
        ' The environment variable names the file where each ExitWindowsEx call is expected to be
        ' logged.
        Environment.SetEnvironmentVariable("EXITWINDOWSEX_LOG", log)
        ShutdownUtil.ExitWindows(ShutdownUtil.ShutdownFlag.Reboot Or ShutdownUtil.ShutdownFlag.ForceIfHung)
        ShutdownUtil.ExitWindows(ShutdownUtil.ShutdownFlag.LogOff)
        ' ForceIfHung must be stripped: Reboot with ForceIfHung is logged as flags=2 and LogOff as
        ' flags=0, and reserved is always 0.
        Assert.Equal(New String() {"ExitWindowsEx flags=2 reserved=0", "ExitWindowsEx flags=0 reserved=0"}, File.ReadAllLines(log))
    End Sub

    <Fact>
    Public Sub TerminalServiceUtil_ListsThisProcessAndItsSession()
        Dim self As Process = Process.GetCurrentProcess()
        ' Exactly one listed process must match this process's id.
        Dim mine As TerminalServiceUtil.WTSProcessInfo = TerminalServiceUtil.GetProcessInfos(TerminalServiceUtil.CurrentServerHandle).Single(Function(p) p.ProcessId = self.Id)
        Assert.Equal(File.ReadAllText("/proc/self/comm").Trim(), mine.ProcessName)
        ' Field 1 of the tab-separated Uid line is the real uid, and the process's SID must be
        ' S-1-22-1- followed by that number.
        Dim uid As String = File.ReadAllLines("/proc/self/status").First(Function(l) l.StartsWith("Uid:")).Split(ControlChars.Tab)(1)
        Assert.Equal("S-1-22-1-" & uid, New SecurityIdentifier(mine.UserSid).Value)
        Dim session As TerminalServiceUtil.WTSSessionInfo = TerminalServiceUtil.GetSessionInfos(TerminalServiceUtil.CurrentServerHandle).Single(Function(s) s.SessionId = mine.SessionId)
        Assert.Equal(TerminalServiceUtil.ConnectState.Active, session.State)
        Assert.False(String.IsNullOrEmpty(session.WinStationName))

        ' An invalid server handle must raise Win32Exception from both listing calls instead of
        ' returning an empty result.
        Assert.Throws(Of Win32Exception)(Function() TerminalServiceUtil.GetSessionInfos(New IntPtr(1234)))
        Assert.Throws(Of Win32Exception)(Function() TerminalServiceUtil.GetProcessInfos(New IntPtr(1234)))
    End Sub

End Class
