''' <summary>
''' Contracts shared with the plug-ins loaded through MEF.
''' </summary>
Namespace Plugin.Interface

    ''' <summary>
    ''' Marks a control or resource dictionary that a plug-in exports.
    ''' </summary>
    Public Interface IPluginControl
    End Interface

    ''' <summary>
    ''' A plug-in's Lua manager, handed the program's Lua state.
    ''' </summary>
    Public Interface IPluginLuaManager
        Sub PlgInit(ByVal state As KeraLua.Lua)
    End Interface

    ''' <summary>
    ''' Host services the program exports to plug-ins.
    ''' </summary>
    Public Interface IHost
        ReadOnly Property PluginTestInfo As Integer
        Function PlgOutLog(sLogMsg As String) As Boolean
        Function PlgGetPrivateProfileInt(lpAppName As String, lpKeyName As String, nDefault As Integer, lpFileName As String) As Integer
        Function PlgGetPrivateProfileDouble(lpAppName As String, lpKeyName As String, dDefault As Double, lpFileName As String) As Double
        Function PlgGetPrivateProfileString(lpAppName As String, lpKeyName As String, lpDefault As String, ByRef lpString As String, lpFileName As String) As Integer
        Function PlgWritePrivateProfileString(lpAppName As String, lpKeyName As String, lpString As String, lpFileName As String) As Boolean
        Function PlgExecProcess(sFileName As String, sMainLuaPath As String, sArguments As String) As Boolean
        Function ComReadShortVar(nVarAddr As Integer, ByRef nResult As Short, nMachine As Integer) As Boolean
        Function ComReadBitVar(nVarAddr As Integer, nBit As Integer, ByRef bResult As Boolean, nMachine As Integer) As Boolean
        Function ComReadDoubleVar(nVarAddr As Integer, ByRef dResult As Double, nMachine As Integer) As Boolean
        Function ComWriteShortVar(nVarAddr As Integer, nValue As Integer, nMachine As Integer) As Boolean
        Function ComWriteBitVar(nVarAddr As Integer, nBit As Integer, bValue As Boolean, nMachine As Integer) As Boolean
        Function ComWriteDoubleVar(nVarAddr As Integer, dValue As Double, nMachine As Integer) As Boolean
    End Interface

End Namespace
