Imports System.IO
Imports NGP_COMM_DLL.NC

''' <summary>
''' Sets up the data, config, script and temp folders, claims an instance slot in Supervisor.ini,
''' starts the log file and then the Lua interpreter. All of it runs from the constructor, in that
''' order.
''' </summary>
Public Class MainWindowM

#Region "COSTANTI - VARIABILI"

    ''' <summary>
    ''' Only one instance is admitted. ManageInstance stops searching for a free slot once the index
    ''' passes this value.
    ''' </summary>
    Private Const MAX_INST As Int32 = 1           ' Instanze ammesse di Sup
    Private m_objMutex As System.Threading.Mutex

    ' Variabili varie
    Private m_sDataRoot As String = String.Empty         'Directory radice dati
    Private m_sDataDir As String = String.Empty          'Directory per files dati
    Private m_sConfigDir As String = String.Empty        'Directory per files configurazione
    Private m_sScriptDir As String = String.Empty        'Directory per script
    Private m_nDebug As Integer = 0
    Private m_bFirstInstance As Boolean = False          'Predisposizione main frame alla prima instanza del supervisor
    Private m_nInstance As Integer = 0                   'Indice istanza supervisor inizializzato
    Private m_nUserLevel As Integer = 1                  'Livello utente corrente
    Private m_nKeyLevel As Integer = 0                   'Livello chiave
    Private m_nKeyOptions As UInt32 = 0                  'Optioni

    'Variabili riguardanti la versione e gestione dell'EXE
    Private m_sTempDir As String                         'Directory temporanei
    Private m_sResourcesRoot As String                   'Directory risorse
    Private m_sLogFile As String                         'File di log corrente

#End Region 'COSTANTI - VARIABILI

#Region "PROPRIETA'"

    ''' <summary>Directory per i files dati</summary>
    Friend ReadOnly Property sDataRoot() As String
        Get
            Return m_sDataRoot
        End Get
    End Property

    ''' <summary>Directory per i files dati</summary>
    Friend ReadOnly Property sDataDir() As String
        Get
            Return m_sDataDir
        End Get
    End Property
    ''' <summary>Directory per i files di configurazione</summary>
    Public ReadOnly Property sConfigDir() As String
        Get
            Return m_sConfigDir
        End Get
    End Property
    ''' <summary>Directory per gli scripts</summary>
    Public ReadOnly Property sScriptDir() As String
        Get
            Return m_sScriptDir
        End Get
    End Property
    ''' <summary>Livello debug</summary>
    Public ReadOnly Property DebugLevel() As Integer
        Get
            Return m_nDebug
        End Get
    End Property
    ''' <summary>Predisposizione main frame alla prima instanza del supervisor indica
    '''se MainFrame è stato reinizializzato per la prima instanza</summary>
    Friend ReadOnly Property bFirstInstance() As Boolean
        Get
            Return m_bFirstInstance
        End Get
    End Property
    ''' <summary>Indice istanza supervisor inizializzato</summary>
    Friend ReadOnly Property nInstance() As Integer
        Get
            Return m_nInstance
        End Get
    End Property
    ''' <summary>Livello utente corrente</summary>
    Friend ReadOnly Property nUserLevel() As Integer
        Get
            Return m_nUserLevel
        End Get
    End Property
    ''' <summary>Livello chiave</summary>
    Friend ReadOnly Property nKeyLevel() As Integer
        Get
            Return m_nKeyLevel
        End Get
    End Property

    ''' <summary>Opzioni</summary>
    Friend ReadOnly Property nKeyOptions() As Integer
        Get
            Return m_nKeyOptions
        End Get
    End Property

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    ''' <summary>Versione dell'eseguibile</summary>
    Friend ReadOnly Property sVersion() As String
        Get
            Return My.Application.Info.Version.Major.ToString + "." + _
                    My.Application.Info.Version.Minor.ToString + ChrW(96 + My.Application.Info.Version.Build).ToString + _
                    My.Application.Info.Version.Revision.ToString
        End Get
    End Property

    ''' <summary>Directory temporanei</summary>
    Friend ReadOnly Property sTempDir() As String
        Get
            Return m_sTempDir
        End Get
    End Property
    ''' <summary>Directory risorse</summary>
    Friend ReadOnly Property sResourcesRoot() As String
        Get
            Return m_sResourcesRoot
        End Get
    End Property

    ''' <summary>File di log corrente</summary>
    Friend ReadOnly Property sLogFile() As String
        Get
            Return m_sLogFile
        End Get
    End Property


#End Region 'PROPRIETA'

#Region "COSTRUTTORI"

    ''' <summary>
    ''' Definizione ed inizializzazione delle var ambiente
    ''' specifiche per il programma
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
        InitializeOblanorEnvironment()
    End Sub

#End Region 'COSTRUTTORI

#Region "INIZIALIZZAZIONE"

    ''' <summary>
    ''' Inizializzazione dell'ambiente del programma
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitializeOblanorEnvironment()
        ' The executable's folder is the data root unless DataRoot.Ini next to it names another
        ' one.
        m_sDataRoot = AppDomain.CurrentDomain.BaseDirectory

        ' A zero return means the key is missing or empty, so the root goes back to the
        ' executable's folder.
        If GetPrivateProfileString(ConstGen.S_DATA, ConstGen.K_DATAROOT, "", m_sDataRoot, m_sDataRoot & "\" & ConstGen.DAT_FILE_NAME) = 0 Then m_sDataRoot = AppDomain.CurrentDomain.BaseDirectory
        m_sConfigDir = m_sDataRoot + "\" + ConstGen.CONF_DIR
        m_sScriptDir = m_sDataRoot + "\" + ConstGen.SCRIPT_DIR
        m_sTempDir = m_sDataRoot + "\" + ConstGen.TEMP_DIR
        ' Supervisor.ini has to be set before ManageInstance, which reads and writes its Instances
        ' key.
        IniFile.SetIniFile(m_sConfigDir & "\" & ConstIni.INI_FILE_NAME)

        m_sResourcesRoot = m_sDataRoot & "\" & ConstGen.RES_DIR
        ' Must run before the log name is built, since the name carries the instance index.
        ManageInstance()

        'scelta file Log e definizione datapach                            ' file di log corrente
        m_sLogFile = m_sTempDir + "\" + ConstGen.GENLOG_FILE_NAME.Replace("#", m_nInstance.ToString)
        SetLogPath(m_sLogFile)
        If (System.IO.File.Exists(m_sLogFile)) Then
            Try
                ' The previous log survives as .bak, overwritten at each start. The delete runs
                ' only after the copy succeeds. A failure is logged and startup goes on.
                System.IO.File.Copy(m_sLogFile, m_sLogFile + ".bak", True)
                System.IO.File.Delete(m_sLogFile)
            Catch ex As Exception
                OblanorOutLog("Old log delete failed!" + ex.Message)
            End Try
        End If
        Dim sLine As String
        sLine = "User " + System.Environment.MachineName + "\" + System.Environment.UserName + _
                 " (" + m_nInstance.ToString + ")" + vbLf + _
                  My.Application.Info.Title.ToString + " ver. " + _
                  My.Application.Info.Version.Major.ToString + "." + _
                  My.Application.Info.Version.Minor.ToString + ChrW(96 + My.Application.Info.Version.Build).ToString + _
                  My.Application.Info.Version.Revision.ToString

        'inizializzazione dati log
        OblanorOutLog(sLine)

        'Inizializzazione Interprete Lua
        LuaManager.Init()

    End Sub

    ''' <summary>
    ''' Gestione istanza supervisor
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub ManageInstance()

        ' verifica se già esiste altro Supervisor attivo  
        Dim bFirst As Boolean
        Try
            ' "Global\" makes the name visible across all sessions. bFirst is true only when this
            ' call created the mutex. The field keeps the handle open, so later starts see the
            ' mutex. If creation throws, the process counts as not first.
            m_objMutex = New System.Threading.Mutex(False, "Global\Supervisor", bFirst)

        Catch
            bFirst = False
        End Try

        m_bFirstInstance = bFirst
        'ReSet dell'instanza e del file Ini
        If bFirst Then
            ' The first instance rewrites the mask to 1, dropping bits left by runs that ended
            ' without Close.
            m_nInstance = 1
            Call IniFile.WriteMainPrivateProfileString(ConstIni.S_GENERAL, ConstIni.K_INSTANCES, m_nInstance.ToString())
        Else
            Dim nMaxI As Integer = GetMaxInstances()
            ' Instances is a bit mask: bit k-1 set means instance k is running.
            Dim nActualI As Integer = IniFile.GetMainPrivateProfileInt(ConstIni.S_GENERAL, ConstIni.K_INSTANCES, 0)
            m_nInstance = 1
            Dim nCheck As Integer = 1
            ' Finds the lowest clear bit, but stops once the index exceeds MAX_INST. With mask 1
            ' the index ends at 2.
            While (nActualI And nCheck) <> 0 And m_nInstance <= MAX_INST
                m_nInstance += 1 : nCheck += nCheck
            End While

            ' No free slot: bring forward the window of another running SupervisorR32 or
            ' SupervisorR64 process, then end this process.
            If m_nInstance > nMaxI Then
                Dim bProcfound As Boolean = False
                'Check 32
                Dim Procs() As Process = Process.GetProcessesByName("SupervisorR32")

                For Each Proc As Process In Procs
                    ' The current process may carry the same name, so it is skipped.
                    If Not (Proc.Id = System.Diagnostics.Process.GetCurrentProcess().Id) Then
                        bProcfound = True
                        GenInterface.ShowWindow(Proc.MainWindowHandle, GenInterface.SW.RESTORE)
                        Exit For
                    End If
                Next
                'Check 64
                If Not bProcfound Then
                    Procs = Process.GetProcessesByName("SupervisorR64")

                    For Each Proc As Process In Procs
                        If Not (Proc.Id = System.Diagnostics.Process.GetCurrentProcess().Id) Then
                            bProcfound = True
                            GenInterface.ShowWindow(Proc.MainWindowHandle, GenInterface.SW.RESTORE)
                            Exit For
                        End If
                    Next
                End If

                End
            End If
            ' Past the check above the loop has stopped on a clear bit, so adding sets that bit:
            ' instance 1 adds 1, instance 2 adds 2.
            nActualI += 1 << (m_nInstance - 1)
            Call IniFile.WriteMainPrivateProfileString(ConstIni.S_GENERAL, ConstIni.K_INSTANCES, nActualI.ToString())
        End If

    End Sub

    ' #########################################################################################

    ''' <summary>Verifica opzione NC</summary>
    Friend Function GetKeyOption(ByVal nKeyOpt As ConstGen.KEY_OPT) As Boolean
        ' True when any bit of nKeyOpt is present in the option mask.
        Return (m_nKeyOptions And nKeyOpt) <> 0
    End Function
    ' #########################################################################################

    ''' <summary>Restituisce il massimo n° di istanze gestite</summary>
    Friend Function GetMaxInstances() As Integer
        Return MAX_INST
    End Function

    'Muore il Supervisor e si toglie dalla lista delle istanze attive
    Friend Sub Close()

        ' The shared mutex serialises the read-modify-write of the Instances mask with other
        ' processes. The wait gives up after one second.
        m_objMutex?.WaitOne(1000)
        Dim nActualI As Integer = IniFile.GetMainPrivateProfileInt(ConstIni.S_GENERAL, ConstIni.K_INSTANCES, 0)
        ' Clears this instance's bit: instance 1 subtracts 1, instance 2 subtracts 2.
        nActualI -= 1 << (m_nInstance - 1)
        Call IniFile.WriteMainPrivateProfileString(ConstIni.S_GENERAL, ConstIni.K_INSTANCES, nActualI.ToString())
        m_objMutex?.ReleaseMutex()

        If Not IsNothing(m_objMutex) Then m_objMutex.Close()

    End Sub

#End Region 'INIZIALIZZAZIONE

End Class

''' <summary>
''' Holds the one Lua state shared by the program. Init replaces it, and every call goes to the
''' current one.
''' </summary>
Public Module LuaManager

#Region "VARIABILI E PROPRIETA'"

    Dim m_state As KeraLua.Lua

    Friend ReadOnly Property state() As KeraLua.Lua
        Get
            Return m_state
        End Get
    End Property

#End Region

#Region "INTERFACCIA C#-> LUA"


    '-----------------------------------------------------------------------------
    Friend Function SetGlobVar(ByVal sName As String, ByVal bValue As Boolean) As Boolean
        Return Lua_Aux.LuaSetGlobVar(m_state, sName, bValue)
    End Function

    '-----------------------------------------------------------------------------
    Friend Function SetGlobVar(ByVal sName As String, ByVal nValue As Integer) As Boolean
        Return Lua_Aux.LuaSetGlobVar(m_state, sName, nValue)
    End Function

    '-----------------------------------------------------------------------------
    Friend Function SetGlobVar(ByVal sName As String, ByVal dValue As Double) As Boolean
        Return Lua_Aux.LuaSetGlobVar(m_state, sName, dValue)
    End Function

    '-----------------------------------------------------------------------------
    Friend Function SetGlobVar(ByVal sName As String, ByVal sValue As String) As Boolean
        Return Lua_Aux.LuaSetGlobVar(m_state, sName, sValue)
    End Function

    '-----------------------------------------------------------------------------
    Friend Function GetGlobVar(ByVal sName As String, ByRef bValue As Boolean) As Boolean
        Return Lua_Aux.LuaGetGlobVar(m_state, sName, bValue)
    End Function

    '-----------------------------------------------------------------------------
    Friend Function GetGlobVar(ByVal sName As String, ByRef nValue As Integer) As Boolean
        Return Lua_Aux.LuaGetGlobVar(m_state, sName, nValue)
    End Function

    '-----------------------------------------------------------------------------
    Friend Function GetGlobVar(ByVal sName As String, ByRef dValue As Double) As Boolean
        Return Lua_Aux.LuaGetGlobVar(m_state, sName, dValue)
    End Function

    '-----------------------------------------------------------------------------
    Friend Function GetGlobVar(ByVal sName As String, ByRef sValue As String) As Boolean
        Return Lua_Aux.LuaGetGlobVar(m_state, sName, sValue)
    End Function

    '-----------------------------------------------------------------------------
    Friend Function CreateGlobTable(ByVal sName As String) As Boolean
        Return Lua_Aux.LuaCreateGlobTable(m_state, sName)
    End Function


    '-----------------------------------------------------------------------------
    Public Function ExecFile(sPath As String) As Boolean
        ' False before Init or after Close.
        If (IsNothing(m_state)) Then Return False

        'Gestione errore di caricamento del file Lua
        Dim nl As KeraLua.LuaStatus = m_state.LoadFile(sPath)

        Dim sErrExe As String = String.Empty

        'Gestione errore di calling del file Lua
        If nl <> KeraLua.LuaStatus.OK Then
            sErrExe = m_state.ToString(-1)
            m_state.Pop(1)
            OblanorOutLog("Fail loading file: " + sPath + "ERROR:" + sErrExe)
            Return False
        End If

        ' No arguments, no value the chunk returns is kept, and there is no message handler.
        nl = m_state.PCall(0, 0, 0)
        If nl <> KeraLua.LuaStatus.OK Then

            sErrExe = m_state.ToString(-1)

            m_state.Pop(1)

            ' A blank error message is logged as "Unknown".
            OblanorOutLog("Fail calling file: " + sPath + " ERROR: " + If(String.IsNullOrWhiteSpace(sErrExe), "Unknown", sErrExe))

        End If

        'Return true o false se è stata eseguita la chiamata
        Return nl = KeraLua.LuaStatus.OK
    End Function

    '-----------------------------------------------------------------------------
    Public Function ExecLuaFunction(sName As String, nReturns As Integer, Params() As System.Object) As Boolean

        ' sName is either a global function or "table.function". Only the first two parts of a
        ' dotted name are used, so "a.b.c" calls a.b.
        If Not sName.Contains(".") Then
            m_state.GetGlobal(sName)
        Else
            Dim sNameTbl As String = ""
            Dim sFuncInTbl As String = ""

            Dim Names As String() = sName.Split(".")
            sNameTbl = Names(0)
            sFuncInTbl = Names(1)

            m_state.GetGlobal(sNameTbl)

            ' Returns False when the first part is not a table, once that value is popped.
            If Not m_state.IsTable(-1) Then
                m_state.Pop(1)
                Return False
            End If

            ' GetField pushes the function above the table. Copy writes it over the table slot and
            ' Pop drops the duplicate, leaving only the function, as in the global case.
            m_state.GetField(-1, sFuncInTbl)
            m_state.Copy(-1, -2)
            m_state.Pop(1)
        End If


        'Pusha nello stack di Lua la funzione e i parametri SE ce ne sono
        Dim pcount = 0
        ' With Params Nothing the function is called with no arguments.
        If Not IsNothing(Params) Then
            pcount = Params.Count

            For Each obj In Params

                ' Values are matched by exact runtime type: Integer becomes a Lua integer, Double
                ' a Lua number. Nothing and any other type arrive as nil, so each keeps its place.
                Dim ty = obj?.GetType()
                If ty Is GetType(Boolean) Then
                    m_state.PushBoolean(CBool(obj))
                ElseIf ty Is GetType(Integer) Then
                    m_state.PushInteger(CInt(obj))
                ElseIf ty Is GetType(Double) Then
                    m_state.PushNumber(CDbl(obj))
                ElseIf ty Is GetType(String) Then
                    m_state.PushString(CStr(obj))
                Else
                    m_state.PushNil()
                End If
            Next
        End If


        ' nReturns results stay on the stack for the caller. The call pops the function and its
        ' arguments.
        Dim nl As KeraLua.LuaStatus = m_state.PCall(pcount, nReturns, 0)

        If nl = KeraLua.LuaStatus.OK Then
            Return True
        Else
            ' On failure the error message sits on top of the stack. It is logged and popped.
            Dim sErr = m_state.ToString(-1)
            m_state.Pop(1)
            OblanorOutLog("Fail calling function: " + sName + " ERROR: " + sErr)

            Return False
        End If

    End Function

    '-----------------------------------------------------------------------------
    Public Function Init() As Boolean
        ' Re-initialising discards every global and loaded script of the previous state.
        If Not IsNothing(m_state) Then
            m_state.Close()
            m_state = Nothing
        End If

        ' OpenLibs runs before LuaInstallGeneral, so the general functions are added over the
        ' standard libraries. If their install fails, Init returns False with the state left open.
        m_state = New KeraLua.Lua()

        If IsNothing(m_state) Then
            OblanorOutLog("Error in Lua interpreter starting (LuaManager.Init)")
            Return False
        End If

        'apre tutte le librerie Lua
        m_state.OpenLibs()

        ' installa le funzioni Lua per la gestione del general
        If Not LuaInstallGeneral(m_state) Then Return False

        Return True
    End Function

    '-----------------------------------------------------------------------------
    Public Function Close() As Boolean
        ' False when there was no state to close.
        If IsNothing(m_state) Then
            Return False
        Else
            m_state.Close()
            m_state = Nothing
            Return True
        End If
    End Function


#End Region 'INTERFACCIA C#-> LUA


End Module
