''' <summary>
''' The main window view. Its Closed handler stops the state machine timer, closes the model, closes
''' the Lua manager and logs the exit. The constructor reads DataContext before App assigns it, so
''' that read usually gets Nothing and the handler fetches the view model again.
''' </summary>
Public Class MainWindowV
    Private m_MainWindowVM As MainWindowVM
    Public Sub New()
        InitializeComponent()
        m_MainWindowVM = DataContext
        '
        AddHandler Closed, AddressOf MainWindowV_Closed
    End Sub
    Private Sub MainWindowV_Closed(ByVal sender As Object, ByVal e As EventArgs)
        If IsNothing(m_MainWindowVM) Then m_MainWindowVM = TryCast(DataContext, MainWindowVM)
        If Not IsNothing(m_MainWindowVM) Then
            If Not IsNothing(m_MainWindowVM.FiniteStateMachineManager) Then
                ' Disattivo il Timer del FiniteStateMachineManager
                m_MainWindowVM.FiniteStateMachineManager.ResetFiniteStateMachineTimer()
            End If
            ' Gives the instance slot back in Supervisor.ini.
            m_MainWindowVM.MainWindowM.Close()
        End If
        '
        LuaManager.Close()
        '
        OblanorOutLog("Exit")
    End Sub
End Class
