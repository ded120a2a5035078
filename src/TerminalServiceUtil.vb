' Lists the sessions and processes on a Terminal Services server through wtsapi32 and returns them
' as managed arrays. Each Get function gets a native buffer of fixed-layout records from the API.
' It walks that buffer one managed structure size at a time and copies each record out. The buffer
' is then freed in Finally. Process records carry their own SID copy, which the caller owns.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Public Class TerminalServiceUtil

    ''' <summary>
    ''' The API takes a zero handle to mean the local machine, so callers can pass this to either
    ''' Get function.
    ''' </summary>
    Public Shared ReadOnly CurrentServerHandle As IntPtr = IntPtr.Zero

    Private NotInheritable Class Win32Api
        Public Declare Auto Function WTSOpenServer Lib "wtsapi32.dll" (ByVal name As String) As IntPtr
        Public Declare Auto Function WTSEnumerateSessions Lib "wtsapi32.dll" (ByVal server As IntPtr, ByVal reserved As Int32, ByVal version As Int32, ByRef infos As IntPtr, ByRef count As Int32) As Boolean
        Public Declare Auto Function WTSEnumerateProcesses Lib "wtsapi32.dll" (ByVal server As IntPtr, ByVal reserved As Int32, ByVal version As Int32, ByRef infos As IntPtr, ByRef count As Int32) As Boolean
        Public Declare Auto Sub WTSFreeMemory Lib "wtsapi32.dll" (ByVal memory As IntPtr)
    End Class

    ''' <summary>
    ''' The members take the values 0 to 9 in order, because State is marshalled from the native
    ''' integer; reordering them would mislabel session states.
    ''' </summary>
    Public Enum ConnectState
        Active
        Connected
        ConnectQuery
        Shadow
        Disconnected
        Idle
        Listen
        Reset
        Down
        Init
    End Enum

    ''' <summary>
    ''' PtrToStructure reads by layout, so the field order and CharSet must match the native record.
    ''' The string field is copied into a managed string while it is read.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure WTSSessionInfo
        Public SessionId As Int32
        Public WinStationName As String
        Public State As ConnectState
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Public Structure WTSProcessInfo
        Public SessionId As Int32
        Public ProcessId As Int32
        Public ProcessName As String
        Public UserSid As IntPtr
    End Structure


    Public Shared Function GetSessionInfos(ByVal server As IntPtr) As WTSSessionInfo()
        Dim memory As IntPtr
        Dim count As Int32
        ' The reserved argument is 0 and the version is 1. Declare sets SetLastError, so
        ' GetLastWin32Error reports why the call failed.
        If Not Win32Api.WTSEnumerateSessions(server, 0, 1, memory, count) Then
            Throw New Win32Exception(Marshal.GetLastWin32Error())
        End If
        ' A null buffer has nothing to read or free, so an empty array is returned.
        If memory.Equals(IntPtr.Zero) Then
            Return New WTSSessionInfo() {}
        End If
        Dim result(count - 1) As WTSSessionInfo
        Dim size As Int32 = Marshal.SizeOf(GetType(WTSSessionInfo))
        Try
            Dim i As Int32
            For i = 0 To count - 1
                ' Record i starts size*i bytes into the buffer; with a size of 24, record 2 starts
                ' at byte 48.
                Dim pinfo As New IntPtr(memory.ToInt64 + size * i)
                result(i) = CType(Marshal.PtrToStructure(pinfo, GetType(WTSSessionInfo)), WTSSessionInfo)
            Next
            Return result
        Catch ex As Exception
            ' Any marshalling failure is rethrown with the original kept as the inner exception.
            Throw New InvalidOperationException("バッファの読み出し中にエラーが発生しました。", ex)
        Finally
            ' The buffer is freed on return or throw; the copied strings keep the result valid
            ' afterwards.
            Win32Api.WTSFreeMemory(memory)
        End Try
    End Function

    Public Shared Function GetProcessInfos(ByVal server As IntPtr) As WTSProcessInfo()
        Dim memory As IntPtr
        Dim count As Int32
        If Not Win32Api.WTSEnumerateProcesses(server, 0, 1, memory, count) Then
            Throw New Win32Exception(Marshal.GetLastWin32Error())
        End If
        If memory.Equals(IntPtr.Zero) Then
            Return New WTSProcessInfo() {}
        End If
        Dim result(count - 1) As WTSProcessInfo
        Dim size As Int32 = Marshal.SizeOf(GetType(WTSProcessInfo))
        Try
            Dim i As Int32
            For i = 0 To count - 1
                Dim pinfo As New IntPtr(memory.ToInt64 + size * i)
                result(i) = CType(Marshal.PtrToStructure(pinfo, GetType(WTSProcessInfo)), WTSProcessInfo)
                ' The SID lies in the system buffer freed below, so UserSid is pointed at a copy
                ' (8 bytes plus 4 per sub-authority) that the caller frees with Marshal.FreeHGlobal.
                If Not result(i).UserSid.Equals(IntPtr.Zero) Then
                    ' For a SID with 2 sub-authorities, the upper bound is 7+8=15, so the array
                    ' holds 16 bytes.
                    Dim sid(7 + 4 * Marshal.ReadByte(result(i).UserSid, 1)) As Byte
                    Marshal.Copy(result(i).UserSid, sid, 0, sid.Length)
                    result(i).UserSid = Marshal.AllocHGlobal(sid.Length)
                    Marshal.Copy(sid, 0, result(i).UserSid, sid.Length)
                End If
            Next
            Return result
        Catch ex As Exception
            Throw New InvalidOperationException("バッファの読み出し中にエラーが発生しました。", ex)
        Finally
            Win32Api.WTSFreeMemory(memory)
        End Try
    End Function


End Class
