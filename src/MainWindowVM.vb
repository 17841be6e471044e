' Builds the application's main view model. It registers itself in Map, then creates the model,
' the state machine manager, an optional Redis manager and the machine manager. Next it loads one
' plugin through MEF to supply resources, a Lua manager and the content panel. Plugin assemblies
' are found under the data root's Plugin folder and picked by tag.
Imports Supervisor.Plugin.[Interface]

Public Class MainWindowVM
    Friend m_PluginTestInfo As Integer = 764
    Private m_MainWindowM As MainWindowM 'Model
    Private m_FiniteStateMachineManager As FiniteStateMachineManager 'Macchina a Stati Finiti
    Private m_MachineManager As MachineManager 'Controllo macchina
    Private m_RedisManager As RedisManager 'Gestisce i pacchetti in arrivo/partenza dal Redis
    Friend ReadOnly Property MainWindowM As MainWindowM
        Get
            Return m_MainWindowM
        End Get
    End Property
    Friend ReadOnly Property FiniteStateMachineManager As FiniteStateMachineManager
        Get
            Return m_FiniteStateMachineManager
        End Get
    End Property
    Friend ReadOnly Property MachineManager As MachineManager
        Get
            Return m_MachineManager
        End Get
    End Property
    Friend ReadOnly Property RedisManager As RedisManager
        Get
            Return m_RedisManager
        End Get
    End Property
    '
    Public Property ContentPanel As Windows.Controls.Panel
    Private m_Loader As MEFLoader
    Public Sub New()
        m_Loader = New MEFLoader
        '
        Map.BeginInit(Me)
        ' Created before the managers, so anything that reads MainWindowM through Map while they
        ' are being constructed finds it.
        m_MainWindowM = New MainWindowM() 'Crea newMainWindowModel e lo inizializza
        m_FiniteStateMachineManager = New FiniteStateMachineManager
        ' Redis is created only when the Redis section's Enabled key equals 1; otherwise
        ' RedisManager stays Nothing and the Lua Redis functions only log an error.
        If IniFile.GetMainPrivateProfileInt(ConstIni.S_REDIS, ConstIni.K_ENABLED, 0) = 1 Then
            m_RedisManager = New RedisManager()
        End If
        '
        m_MachineManager = New MachineManager()
        ' Init runs right after construction; the Lua machine functions use Machine1 and Machine2
        ' from this manager.
        m_MachineManager.Init()

        '
        Dim PluginControl As IPluginControl
        PluginControl = GetDictionary(Of IPluginControl)("Supervisor.Plugin.NorriRen")
        ' The plugin's resource dictionary is merged into the application resources before any of
        ' its controls are loaded.
        Application.Current.Resources.MergedDictionaries.Add(PluginControl)

        Dim MenuTreeViewControl As IPluginControl
        MenuTreeViewControl = GetControlByName(Of
                                               IPluginControl)("Supervisor.Plugin.NorriRen",
                                                               "MainMenu")
        Dim LuaMan As IPluginLuaManager
        LuaMan = GetLuaManager(Of IPluginLuaManager)("Supervisor.Plugin.NorriRen")
        ' The plugin receives the same Lua state that the host's own scripts use.
        LuaMan.PlgInit(LuaManager.state)
        Dim ProjectV As IPluginControl
        ProjectV = GetControlByName(Of IPluginControl)("Supervisor.Plugin.NorriRen", "Project")
        ' The Project panel becomes the window content; it is Nothing when the loaded object's
        ' direct base type is neither Panel nor Grid.
        ContentPanel = ProjectV
    End Sub
    Private Function GetPathByName(ByVal sPluginFileName As String) As String
        ' For example, with sDataRoot "D:\Data" and the name "Supervisor.Plugin.NorriRen", this
        ' gives "D:\Data\Plugin\Supervisor.Plugin.NorriRen".
        Return MainWindowM.sDataRoot & "\Plugin\" & sPluginFileName
    End Function
    ''' <summary>
    ''' Takes the first export with the given tag and accepts it only when its direct base type is
    ''' Panel or Grid, compared by full name; a type that derives from StackPanel, for example,
    ''' gives Nothing.
    ''' </summary>
    Friend Function GetControlByName(Of T)(ByVal sPluginFileName As String, ByVal sPluginTagName As String) As Windows.Controls.Panel
        Dim xT As Object
        xT = m_Loader.LoadByTag(Of T)(GetPathByName(sPluginFileName), sPluginTagName).FirstOrDefault()
        Dim xV As Windows.Controls.Panel = Nothing
        If xT.GetType().BaseType.FullName = GetType(Windows.Controls.Panel).FullName OrElse xT.GetType().BaseType.FullName = GetType(Windows.Controls.Grid).FullName Then
            xV = TryCast(xT, Windows.Controls.Panel)
        End If
        Return xV
    End Function
    Friend Function GetDictionary(Of T)(ByVal sPluginFileName As String) As Windows.ResourceDictionary
        Dim xT As Object
        ' The object tagged "Dictionary" is converted to ResourceDictionary on return, which
        ' throws if it has another type.
        xT = m_Loader.LoadByTag(Of T)(GetPathByName(sPluginFileName), "Dictionary").FirstOrDefault()
        Return xT
    End Function
    Friend Function GetLuaManager(Of T)(ByVal sPluginFileName As String) As IPluginLuaManager
        Dim xT As Object
        ' Loads the export tagged "LuaManager"; T only filters the load, while the return value is
        ' converted to IPluginLuaManager.
        xT = m_Loader.LoadByTag(Of T)(GetPathByName(sPluginFileName), "LuaManager").FirstOrDefault()
        Return xT
    End Function


End Class
