Imports System.Windows.Threading

''' <summary>
''' Runs the machine-state script named by [General] MachineState in Supervisor.ini, then again
''' every second until ResetFiniteStateMachineTimer.
''' </summary>
Friend Class FiniteStateMachineManager
    Private m_FiniteStateMachine As FiniteStateMachine
    Private m_FiniteStateMachineTimer As DispatcherTimer
    Public Sub New()
        Dim sLuaPath As String = String.Empty
        IniFile.GetMainPrivateProfileString(ConstIni.S_GENERAL, ConstIni.K_MACHINESTATE, "", sLuaPath)
        ' With no MachineState key the manager stays idle and both fields remain Nothing. The tick
        ' handler then never runs, and ResetFiniteStateMachineTimer's null check has nothing to
        ' stop.
        If String.IsNullOrEmpty(sLuaPath) Then Return
        m_FiniteStateMachine = New FiniteStateMachine(sLuaPath)
        ' A DispatcherTimer raises Tick on the dispatcher thread that created it, so each run of
        ' the script happens on that thread, one second apart.
        m_FiniteStateMachineTimer = New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(1)}
        AddHandler m_FiniteStateMachineTimer.Tick, AddressOf FiniteStateMachineTimer_Tick
        m_FiniteStateMachineTimer.Start()
    End Sub
    Private Sub FiniteStateMachineTimer_Tick(ByVal sender As Object, ByVal e As EventArgs)
        ' The configured path is taken as relative and joined to the main window's script folder
        ' with a backslash.
        LuaManager.ExecFile(Map.refMainWindowVM.MainWindowM.sScriptDir & "\" & m_FiniteStateMachine.sLuaPath)
    End Sub
    Friend Sub ResetFiniteStateMachineTimer()
        If Not IsNothing(m_FiniteStateMachineTimer) Then m_FiniteStateMachineTimer.Stop()
    End Sub
End Class
