Imports NGP_COMM_DLL.NC

''' <summary>
''' Holds the two machine controllers, also listed by number (1 and 2) in MachineList.
''' </summary>
Friend Class MachineManager
    Private m_Machine1 As NC_generic
    Private m_Machine2 As NC_generic
    ''' <summary>
    ''' Keys 1 and 2 hold the same objects as Machine1 and Machine2, so a lookup by number and the
    ''' property reach one controller.
    ''' </summary>
    Private m_MachineList As Dictionary(Of Integer, NC_generic)
    ReadOnly Property Machine1 As NC_generic
        Get
            Return m_Machine1
        End Get
    End Property
    ReadOnly Property Machine2 As NC_generic
        Get
            Return m_Machine2
        End Get
    End Property
    ReadOnly Property MachineList As Dictionary(Of Integer, NC_generic)
        Get
            Return m_MachineList
        End Get
    End Property
    '
    Friend Sub Init()
        ' Until Init runs, all three properties return Nothing. Calling Init again replaces both
        ' controllers and the list with new objects.
        m_Machine1 = New NC_generic()
        m_Machine2 = New NC_generic()
        m_MachineList = New Dictionary(Of Integer, NC_generic) From {{1, m_Machine1}, {2, m_Machine2}}
    End Sub
End Class
