''' <summary>
''' Keeps a Lua script path relative to the script directory and runs that script once when
''' constructed.
''' </summary>
Public Class FiniteStateMachine
    Private m_State As Integer
    Private m_sLuaPath As String
    Friend ReadOnly Property sLuaPath As String
        Get
            Return m_sLuaPath
        End Get
    End Property
    Public Sub New(ByVal sLuaPath As String)
        m_sLuaPath = sLuaPath
        LuaManager.ExecFile(Map.refMainWindowVM.MainWindowM.sScriptDir & "\" & sLuaPath)
    End Sub
End Class
