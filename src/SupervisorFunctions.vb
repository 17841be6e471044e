Imports Supervisor.Plugin.[Interface]

''' <summary>
''' Host services exported to add-ins: logging, profile files, helper programs and machine
''' variables.
''' </summary>
Public Class SupervisorFunctions
    Implements IHost
    Public ReadOnly Property PluginTestInfo As Integer Implements IHost.PluginTestInfo
        Get
            ' Read from the main view model on every call.
            Return Map.refMainWindowVM.m_PluginTestInfo
        End Get
    End Property

    ''' <summary>
    ''' Forwards the message to Lua_General.OblanorOutLog and hands its Boolean result straight back
    ''' to the add-in, so add-ins share the host's own log output.
    ''' </summary>
    Public Function PlgOutLog(sLogMsg As String) As Boolean Implements IHost.PlgOutLog
        Return Lua_General.OblanorOutLog(sLogMsg)
    End Function


    Public Function PlgGetPrivateProfileInt(lpAppName As String, lpKeyName As String, nDefault As Integer, lpFileName As String) As Integer Implements IHost.PlgGetPrivateProfileInt

        ' The profile wrappers pass the file name straight through, so add-ins can read or write
        ' any profile file, not only Supervisor.ini.
        Return Supervisor.GetPrivateProfileInt(lpAppName, lpKeyName, nDefault, lpFileName)

    End Function


    ''' <summary>
    ''' Like the Int reader, it forwards all four arguments unchanged to
    ''' Supervisor.GetPrivateProfileDouble, and dDefault is whatever that call falls back to.
    ''' </summary>
    Public Function PlgGetPrivateProfileDouble(lpAppName As String, lpKeyName As String, dDefault As Double, lpFileName As String) As Double Implements IHost.PlgGetPrivateProfileDouble

        Return Supervisor.GetPrivateProfileDouble(lpAppName, lpKeyName, dDefault, lpFileName)

    End Function


    ''' <summary>
    ''' The text that is read comes back through the ByRef lpString, not the return value; the
    ''' Integer result is whatever Supervisor.GetPrivateProfileString reports.
    ''' </summary>
    Public Function PlgGetPrivateProfileString(lpAppName As String, lpKeyName As String, lpDefault As String, ByRef lpString As String, lpFileName As String) As Integer Implements IHost.PlgGetPrivateProfileString

        Return Supervisor.GetPrivateProfileString(lpAppName, lpKeyName, lpDefault, lpString, lpFileName)

    End Function


    ''' <summary>
    ''' Writes go through the same path-agnostic wrapper as the reads, so a key written here can be
    ''' read back by the Plg readers with the same file name.
    ''' </summary>
    Public Function PlgWritePrivateProfileString(lpAppName As String, lpKeyName As String, lpString As String, lpFileName As String) As Boolean Implements IHost.PlgWritePrivateProfileString

        Return Supervisor.WritePrivateProfileString(lpAppName, lpKeyName, lpString, lpFileName)

    End Function


    ''' <summary>
    ''' sMainLuaPath is passed on alongside the program and its arguments, and the Boolean from
    ''' Supervisor.ExecProcess is the only result the add-in sees.
    ''' </summary>
    Public Function PlgExecProcess(sFileName As String, sMainLuaPath As String, sArguments As String) As Boolean Implements IHost.PlgExecProcess

        ' Blocks until the helper exits, or until it is killed after about ten seconds.
        Return Supervisor.ExecProcess(sFileName, sMainLuaPath, sArguments)
    End Function

    ''' <summary>
    ''' Each Com method looks up the machine by index in MachineList on every call, so it sees the
    ''' list as it stands at that moment in the main view model.
    ''' </summary>
    Public Function ComReadShortVar(nVarAddr As Integer, ByRef nResult As Short, nMachine As Integer) As Boolean Implements IHost.ComReadShortVar
        ' Returns False without touching the machine when nMachine is above the list count or its
        ' slot is empty.
        If (nMachine <= Map.refMainWindowVM.MachineManager.MachineList.Count) AndAlso Not IsNothing(Map.refMainWindowVM.MachineManager.MachineList(nMachine)) Then
            ' The value read is written into nResult through the ByRef chain; when the guard
            ' fails, nResult is left as the caller passed it.
            Return Map.refMainWindowVM.MachineManager.MachineList(nMachine).ReadShortVar(nVarAddr, nResult, 1)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Uses the same machine-slot guard as ComReadShortVar, passing nBit along with the address and
    ''' returning the bit through bResult.
    ''' </summary>
    Public Function ComReadBitVar(nVarAddr As Integer, nBit As Integer, ByRef bResult As Boolean, nMachine As Integer) As Boolean Implements IHost.ComReadBitVar
        If (nMachine <= Map.refMainWindowVM.MachineManager.MachineList.Count) AndAlso Not IsNothing(Map.refMainWindowVM.MachineManager.MachineList(nMachine)) Then
            Return Map.refMainWindowVM.MachineManager.MachineList(nMachine).ReadBitVar(nVarAddr, nBit, bResult, 1)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same guard and pass-through as the other reads, with the value delivered in dResult.
    ''' </summary>
    Public Function ComReadDoubleVar(nVarAddr As Integer, ByRef dResult As Double, nMachine As Integer) As Boolean Implements IHost.ComReadDoubleVar
        If (nMachine <= Map.refMainWindowVM.MachineManager.MachineList.Count) AndAlso Not IsNothing(Map.refMainWindowVM.MachineManager.MachineList(nMachine)) Then
            Return Map.refMainWindowVM.MachineManager.MachineList(nMachine).ReadDoubleVar(nVarAddr, dResult, 1)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' nValue arrives as Integer, so the narrowing below happens before any machine call; an
    ''' out-of-range value raises its exception to the add-in without writing anything.
    ''' </summary>
    Public Function ComWriteShortVar(nVarAddr As Integer, nValue As Integer, nMachine As Integer) As Boolean Implements IHost.ComWriteShortVar
        If (nMachine <= Map.refMainWindowVM.MachineManager.MachineList.Count) AndAlso Not IsNothing(Map.refMainWindowVM.MachineManager.MachineList(nMachine)) Then
            ' CShort throws OverflowException when nValue is outside -32768 to 32767.
            Return Map.refMainWindowVM.MachineManager.MachineList(nMachine).WriteShortVar(nVarAddr, CShort(nValue), 1)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Follows the write pattern of ComWriteShortVar, but bValue needs no conversion, so no
    ''' exception path exists here before the machine call.
    ''' </summary>
    Public Function ComWriteBitVar(nVarAddr As Integer, nBit As Integer, bValue As Boolean, nMachine As Integer) As Boolean Implements IHost.ComWriteBitVar
        If (nMachine <= Map.refMainWindowVM.MachineManager.MachineList.Count) AndAlso Not IsNothing(Map.refMainWindowVM.MachineManager.MachineList(nMachine)) Then
            Return Map.refMainWindowVM.MachineManager.MachineList(nMachine).WriteBitVar(nVarAddr, nBit, bValue, 1)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The Double goes through unconverted, and the machine's WriteDoubleVar result is returned as
    ''' is.
    ''' </summary>
    Public Function ComWriteDoubleVar(nVarAddr As Integer, dValue As Double, nMachine As Integer) As Boolean Implements IHost.ComWriteDoubleVar
        If (nMachine <= Map.refMainWindowVM.MachineManager.MachineList.Count) AndAlso Not IsNothing(Map.refMainWindowVM.MachineManager.MachineList(nMachine)) Then
            Return Map.refMainWindowVM.MachineManager.MachineList(nMachine).WriteDoubleVar(nVarAddr, dValue, 1)
        Else
            Return False
        End If
    End Function

End Class
