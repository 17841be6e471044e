''' <summary>
''' Holds the single process-wide reference to the main view model. BeginInit stores it, and both
''' BeginInit and EndInit report whether a reference is set.
''' </summary>
Module Map
    Private m_refMainWindowVM As MainWindowVM
    ReadOnly Property refMainWindowVM As MainWindowVM
        Get
            Return m_refMainWindowVM
        End Get
    End Property

    Friend Function BeginInit(ByVal MainWindowVM As MainWindowVM) As Boolean
        m_refMainWindowVM = MainWindowVM
        Return Not IsNothing(m_refMainWindowVM)
    End Function
    '
    Friend Function EndInit() As Boolean
        Return Not IsNothing(m_refMainWindowVM)
    End Function
End Module
