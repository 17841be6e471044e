' Exposes host services to Lua scripts: logging, directory and file checks, INI reads and writes,
' Redis get, set and publish, numeric-control variable reads and writes, and launching external
' processes. LuaInstallGeneral binds each Lua name to a LuaFunction delegate held in a module
' field. Each callback rebuilds the Lua wrapper from the raw state pointer, reads its positional
' arguments, clears the stack, does the work and returns how many values it pushed. Redis and
' machine calls reach their managers through Map.refMainWindowVM, so the main view model must be
' initialized first. All logging goes through one lock-protected appender that writes to the path
' set by SetLogPath.
Imports KeraLua
Imports System.IO.Ports
Imports StackExchange.Redis
Imports NGP_COMM_DLL

Public Module Lua_General
    ''' <summary>
    ''' Returns False only when no state is given; otherwise it registers every global below and
    ''' returns True. Scripts call these by the quoted names, so renaming a string breaks any script
    ''' that uses it.
    ''' </summary>
    Friend Function LuaInstallGeneral(ByVal state As Lua) As Boolean
        If IsNothing(state) Then Return False
        state.Register("EntIs64bit", func_EntIs64bit)
        state.Register("EntOutLog", func_EntOutLog)
        state.Register("EntExistsDirectory", func_EntExistsDirectory)
        state.Register("EntCopyFile", func_EntCopyFile)
        state.Register("EntGetIniFile", func_EntGetIniFile)
        state.Register("EntGetDataDir", func_EntGetDataDir)
        state.Register("EntGetNumberFromIni", func_EntGetNumberFromIni)
        state.Register("EntGetStringFromIni", func_EntGetStringFromIni)
        state.Register("EntWriteStringToIni", func_EntWriteStringToIni)
        state.Register("RdsStringGet", func_RdsStringGet)
        state.Register("RdsStringSetAsync", func_RdsStringSetAsync)
        state.Register("RdsPublishAsync", func_RdsPublishAsync)
        state.Register("ComReadShortVar", func_ComReadShortVar)
        state.Register("ComWriteShortVar", func_ComWriteShortVar)
        state.Register("ComReadBitVar", func_ComReadBitVar)
        state.Register("ComReadDoubleVar", func_ComReadDoubleVar)
        state.Register("ComWriteBitVar", func_ComWriteBitVar)
        state.Register("ComWriteDoubleVar", func_ComWriteDoubleVar)
        state.Register("ExecProcess", func_ExecProcess)
        Return True
    End Function
#Region " --------------------------- Ente solutore --------------------------------------- "
    ''' <summary>
    ''' Delegates live in module fields instead of being created inline so they stay referenced for
    ''' the life of the process; the native Lua state keeps only function pointers, and a collected
    ''' delegate would fail on the next script call.
    ''' </summary>
    Friend func_EntIs64bit As LuaFunction = AddressOf Lua_EntIs64bit
    Friend func_EntOutLog As LuaFunction = AddressOf Lua_EntOutLog
    Friend func_EntExistsDirectory As LuaFunction = AddressOf Lua_EntExistsDirectory
    Friend func_EntCopyFile As LuaFunction = AddressOf Lua_EntCopyFile
    Friend func_EntGetIniFile As LuaFunction = AddressOf Lua_EntGetIniFile
    Friend func_EntGetDataDir As LuaFunction = AddressOf Lua_EntGetDataDir
    Friend func_EntGetNumberFromIni As LuaFunction = AddressOf Lua_EntGetNumberFromIni
    Friend func_EntGetStringFromIni As LuaFunction = AddressOf Lua_EntGetStringFromIni
    Friend func_EntWriteStringToIni As LuaFunction = AddressOf Lua_EntWriteStringToIni
    Friend func_RdsStringGet As LuaFunction = AddressOf Lua_RdsStringGet
    Friend func_RdsStringSetAsync As LuaFunction = AddressOf Lua_RdsStringSetAsync
    Friend func_RdsPublishAsync As LuaFunction = AddressOf Lua_RdsPublishAsync
    Friend func_ComReadShortVar As LuaFunction = AddressOf Lua_ComReadShortVar
    Friend func_ComWriteShortVar As LuaFunction = AddressOf Lua_ComWriteShortVar
    Friend func_ComReadBitVar As LuaFunction = AddressOf Lua_ComReadBitVar
    Friend func_ComReadDoubleVar As LuaFunction = AddressOf Lua_ComReadDoubleVar
    Friend func_ComWriteBitVar As LuaFunction = AddressOf Lua_ComWriteBitVar
    Friend func_ComWriteDoubleVar As LuaFunction = AddressOf Lua_ComWriteDoubleVar
    Friend func_ExecProcess As LuaFunction = AddressOf Lua_ExecProcess
    ' --------------------------------------------------------------------------------
    Private m_sLogPath As String
    ''' <summary>
    ''' One lock shared by every log write, because Lua callbacks and the Redis subscription handler
    ''' can log from different threads.
    ''' </summary>
    Private m_Lock_OutLog As New Object
    ' --------------------------------------------------------------------------------
    Friend Sub SetLogPath(ByVal sPath As String)
        ' Must run before the first log write; while the path is Nothing, File.AppendText throws.
        m_sLogPath = sPath
    End Sub
    ' --------------------------------------------------------------------------------
    '' Funzioni di utilità
    ' --------------------------------------------------------------------------------
    Public Function OblanorOutLog(ByVal sLogMsg As String) As Boolean
        ' Serializing the whole open, append and close keeps concurrent lines from interleaving
        ' and stops two writers from opening the file at the same time.
        SyncLock m_Lock_OutLog
            ' AppendText creates the file when it is missing, and the writer is disposed after
            ' each message, so the file is not held open between writes.
            Using oStreamWriter As System.IO.StreamWriter =
                System.IO.File.AppendText(m_sLogPath)
                ' Each line is prefixed only with the time of day, in the current culture's
                ' long-time format.
                oStreamWriter.WriteLine(DateTime.Now.ToLongTimeString() & " " & sLogMsg)
            End Using
        End SyncLock
        ' True whenever this line is reached; I/O errors surface as exceptions, not as a False
        ' result.
        Return True
    End Function
#End Region
#Region " --------------------------- Funzioni generali [Lua] --------------------------- "
    Private Function Lua_EntIs64bit(ByVal p As IntPtr) As Integer
        ' Ricavo Lua da IntPtr
        Dim Lua As Lua = Lua.FromIntPtr(p)
        ' IntPtr.Size is 4 in a 32-bit process and 8 in a 64-bit one, so this pushes true for
        ' 64-bit; returning 1 tells Lua that one result was pushed.
        Lua.PushBoolean(IntPtr.Size <> 4)
        Return 1
    End Function
    ' --------------------------------------------------------------------------------
    Private Function Lua_EntOutLog(ByVal p As IntPtr) As Integer
        ' Ricavo Lua da IntPtr
        Dim Lua As Lua = Lua.FromIntPtr(p)
        Dim sLogMsg As String = ""
        Dim nPars As Integer = 0

        ' The message is required, and a second argument is read as optional; both are taken
        ' before the stack is cleared.
        LuaCheckParam(Lua, 1, sLogMsg)
        LuaGetParam(Lua, 2, nPars) 'opzionale
        LuaClearStack(Lua)
        '
        OblanorOutLog(sLogMsg)
        ' Returning 0 gives the Lua caller no results.
        Return 0
    End Function
    ' --------------------------------------------------------------------------------
    Private Function Lua_EntExistsDirectory(ByVal p As IntPtr) As Integer
        ' Ricavo Lua da IntPtr
        Dim Lua As Lua = Lua.FromIntPtr(p)
        Dim sDir As String = ""

        LuaCheckParam(Lua, 1, sDir)
        LuaClearStack(Lua)
        '
        Dim bRes As Boolean
        ' Directory.Exists already returns false for bad paths without throwing; the catch turns
        ' any other exception into false plus a log line.
        Try
            bRes = System.IO.Directory.Exists(sDir)
        Catch ex As Exception
            bRes = False
            OblanorOutLog("Lua_EntExistsDirectory on " & sDir & " failed! " & ex.Message)
        End Try
        ' One boolean result: true only when the directory exists.
        LuaSetParam(Lua, bRes)
        Return 1
    End Function
    ' --------------------------------------------------------------------------------
    Private Function Lua_EntCopyFile(ByVal p As IntPtr) As Integer
        ' Ricavo Lua da IntPtr
        Dim Lua As Lua = Lua.FromIntPtr(p)
        Dim sFrom As String = ""
        Dim sTo As String = ""
        '
        LuaCheckParam(Lua, 1, sFrom)
        LuaCheckParam(Lua, 2, sTo)
        LuaClearStack(Lua)
        '
        Dim bOk As Boolean
        ' Any failure, such as a missing source, a locked target or a bad path, yields false and a
        ' log entry instead of a Lua error.
        Try
            ' The third argument, True, overwrites an existing destination file.
            System.IO.File.Copy(sFrom, sTo, True)
            bOk = True
        Catch ex As Exception
            bOk = False
            OblanorOutLog("Lua_EntCopyFile from " & sFrom & " to " & sTo & " failed! " & ex.Message)
        End Try
        LuaSetParam(Lua, bOk)
        Return 1
    End Function
    ' --------------------------------------------------------------------------------
    Private Function Lua_EntGetIniFile(ByVal p As IntPtr) As Integer
        ' Ricavo Lua da IntPtr
        Dim Lua As Lua = Lua.FromIntPtr(p)
        '
        LuaSetParam(Lua, IniFile.sPath)
        ' The single result is the main INI file path; no arguments are read and the stack is not
        ' cleared first.
        Return 1
    End Function
    ' --------------------------------------------------------------------------------
    Private Function Lua_EntGetDataDir(ByVal p As IntPtr) As Integer
        ' Ricavo Lua da IntPtr
        Dim Lua As Lua = Lua.FromIntPtr(p)
        '
        LuaSetParam(Lua, Map.refMainWindowVM.MainWindowM.sDataRoot)
        ' Reads the data root from the main model through Map, so Map.BeginInit and the model's
        ' construction must finish before any script calls this.
        Return 1
    End Function
    ' --------------------------------------------------------------------------------
    Private Function Lua_EntGetNumberFromIni(ByVal p As IntPtr) As Integer
        ' Ricavo Lua da IntPtr
        Dim Lua As Lua = Lua.FromIntPtr(p)
        Dim sSection As String = ""
        Dim sKey As String = ""
        Dim nDefault As Integer = 0
        Dim sIniFilePath As String = ""

        ' All four arguments are required: section, key, integer default, and the INI path, which
        ' the script chooses, so any file can be read and not only the main INI.
        LuaCheckParam(Lua, 1, sSection)
        LuaCheckParam(Lua, 2, sKey)
        LuaCheckParam(Lua, 3, nDefault)
        LuaCheckParam(Lua, 4, sIniFilePath)
        LuaClearStack(Lua)
        '
        Dim nVal As Integer = GenInterface.GetPrivateProfileInt(sSection, sKey, nDefault, sIniFilePath)
        LuaSetParam(Lua, nVal)
        Return 1
    End Function
    ' --------------------------------------------------------------------------------
    Private Function Lua_EntGetStringFromIni(ByVal p As IntPtr) As Integer
        ' Ricavo Lua da IntPtr
        Dim Lua As Lua = Lua.FromIntPtr(p)
        Dim sSection As String = ""
        Dim sKey As String = ""
        Dim sDefault As String = "0"
        Dim sIniFilePath As String = ""

        ' Same order as the numeric reader (section, key, default, INI path), but the default is a
        ' string.
        LuaCheckParam(Lua, 1, sSection)
        LuaCheckParam(Lua, 2, sKey)
        LuaCheckParam(Lua, 3, sDefault)
        LuaCheckParam(Lua, 4, sIniFilePath)
        LuaClearStack(Lua)
        '
        Dim sVal As String = ""
        GenInterface.GetPrivateProfileString(sSection, sKey, sDefault, sVal, sIniFilePath)
        LuaSetParam(Lua, sVal)
        Return 1
    End Function
    ' --------------------------------------------------------------------------------
    Private Function Lua_EntWriteStringToIni(ByVal p As IntPtr) As Integer
        ' Ricavo Lua da IntPtr
        Dim Lua As Lua = Lua.FromIntPtr(p)
        Dim sSection As String = ""
        Dim sKey As String = ""
        Dim sValue As String = ""
        Dim sIniFilePath As String = ""

        LuaCheckParam(Lua, 1, sSection)
        LuaCheckParam(Lua, 2, sKey)
        ' A number is written as its text.
        LuaCheckParam(Lua, 3, sValue)
        LuaCheckParam(Lua, 4, sIniFilePath)
        LuaClearStack(Lua)
        '
        Dim bVal As Boolean = GenInterface.WritePrivateProfileString(sSection, sKey, sValue, sIniFilePath)
        LuaSetParam(Lua, bVal)
        Return 1
    End Function
    '
    ' -------------
    ' [Lua] Redis String methods
    ' -------------
#Region "Redis"
    '
    Private Function Lua_RdsStringGet(ByVal p As IntPtr) As Integer
        ' Ricavo Lua da IntPtr
        Dim Lua As Lua = Lua.FromIntPtr(p)
        '
        If IsNothing(refMainWindowVM.RedisManager) OrElse
            IsNothing(refMainWindowVM.RedisManager.Subscriber) Then
            ' Subscriber is the field checked because RedisManager assigns it after the database
            ' handle, so a non-null subscriber means both exist; Redis is missing when it is
            ' disabled in the INI or when connecting failed.
            OblanorOutLog("Error! Trying to get string from a non existent redis!")
            ' On this path the key argument is never read, yet one value is still pushed and
            ' reported.
            LuaSetParam(Lua)
            Return 1
        End If
        Dim sKey As String = ""
        ' A single required argument: the key.
        LuaCheckParam(Lua, 1, sKey)
        LuaClearStack(Lua)
        ' StringGet blocks until the server answers; the RedisValue goes to LuaSetParam unchanged.
        Dim sValue As RedisValue = refMainWindowVM.RedisManager.RedisDb.StringGet(sKey)
        LuaSetParam(Lua, sValue)
        Return 1
    End Function
    Private Function Lua_RdsStringSetAsync(ByVal p As IntPtr) As Integer
        ' Ricavo Lua da IntPtr
        If IsNothing(refMainWindowVM.RedisManager) OrElse
            IsNothing(refMainWindowVM.RedisManager.Subscriber) Then
            OblanorOutLog("Error! Trying to set string on a non existent redis!")
            ' When Redis is unavailable the script gets no results and no Lua error; only the log
            ' line records the skip.
            Return 0
        End If
        Dim Lua As Lua = Lua.FromIntPtr(p)
        Dim sKey As String = ""
        Dim sValue As String = "0"
        LuaCheckParam(Lua, 1, sKey)
        LuaCheckParam(Lua, 2, sValue)
        LuaClearStack(Lua)
        ' The returned task is not awaited, so the script continues before the write completes and
        ' never sees whether it succeeded.
        refMainWindowVM.RedisManager.RedisDb.StringSetAsync(sKey, sValue)
        Return 0
    End Function
    Private Function Lua_RdsPublishAsync(ByVal p As IntPtr) As Integer
        ' Ricavo Lua da IntPtr
        If IsNothing(refMainWindowVM.RedisManager) OrElse
            IsNothing(refMainWindowVM.RedisManager.Subscriber) Then
            OblanorOutLog("Error! Trying to publish on a non existent redis!")
            Return 0
        End If
        Dim Lua As Lua = Lua.FromIntPtr(p)
        Dim sChannel As String = ""
        Dim sValue As String = "0"
        LuaCheckParam(Lua, 1, sChannel)
        LuaCheckParam(Lua, 2, sValue)
        LuaClearStack(Lua)
        ' Published through the subscriber, again without awaiting; publishing to "Messages" also
        ' reaches this process's own subscription, which logs the value.
        refMainWindowVM.RedisManager.Subscriber.PublishAsync(sChannel, sValue)
        Return 0
    End Function
#End Region
    ' -------------
    Private Function Lua_ComReadShortVar(ByVal p As IntPtr) As Integer
        Dim Lua As Lua = Lua.FromIntPtr(p)
        Dim nVariable As Integer = 0
        Dim nCom As Integer = 0

        ' Arguments: variable number, then the channel selector.
        LuaCheckParam(Lua, 1, nVariable)
        LuaCheckParam(Lua, 2, nCom)
        LuaClearStack(Lua)
        Dim Machine As NGP_COMM_DLL.NC.NC_generic
        ' Selector 1 picks Machine1; every other value, including 0 or 2, picks Machine2. The
        ' other machine calls use the same rule.
        If nCom = 1 Then
            Machine = refMainWindowVM.MachineManager.Machine1
        Else
            Machine = refMainWindowVM.MachineManager.Machine2
        End If

        Dim nValue As Int16 = 0

        ' On success one number is pushed; on failure nothing is pushed, so a Lua assignment from
        ' this call gets nil.
        If Machine.ReadShortVar(nVariable, nValue, 1) Then
            Lua.PushNumber(nValue)
            Return 1
        End If
        Return 0
    End Function
    Private Function Lua_ComReadBitVar(ByVal p As IntPtr) As Integer
        Dim Lua As Lua = Lua.FromIntPtr(p)
        Dim nVariable As Integer = 0
        Dim nBit As Integer = 0
        Dim nCom As Integer = 0

        ' Arguments: variable number, bit index, channel selector.
        LuaCheckParam(Lua, 1, nVariable)
        LuaCheckParam(Lua, 2, nBit)
        LuaCheckParam(Lua, 3, nCom)
        LuaClearStack(Lua)
        Dim Machine As NGP_COMM_DLL.NC.NC_generic
        If nCom = 1 Then
            Machine = refMainWindowVM.MachineManager.Machine1
        Else
            Machine = refMainWindowVM.MachineManager.Machine2
        End If

        Dim bValue As Boolean = False

        ' The bit is pushed as a boolean only when the read succeeds.
        If Machine.ReadBitVar(nVariable, nBit, bValue, 1) Then
            Lua.PushBoolean(bValue)
            Return 1
        End If
        Return 0
    End Function
    Private Function Lua_ComReadDoubleVar(ByVal p As IntPtr) As Integer
        Dim Lua As Lua = Lua.FromIntPtr(p)
        Dim nVariable As Integer = 0
        Dim nCom As Integer = 0

        LuaCheckParam(Lua, 1, nVariable)
        LuaCheckParam(Lua, 2, nCom)
        LuaClearStack(Lua)
        Dim Machine As NGP_COMM_DLL.NC.NC_generic
        If nCom = 1 Then
            Machine = refMainWindowVM.MachineManager.Machine1
        Else
            Machine = refMainWindowVM.MachineManager.Machine2
        End If

        Dim dValue As Double = 0

        ' Same contract as the short read, with the value pushed as a Lua number.
        If Machine.ReadDoubleVar(nVariable, dValue, 1) Then
            Lua.PushNumber(dValue)
            Return 1
        End If
        Return 0
    End Function
    Private Function Lua_ComWriteShortVar(ByVal p As IntPtr) As Integer
        Dim Lua As Lua = Lua.FromIntPtr(p)
        Dim nVariable As Integer = 0
        Dim nValue As Integer = 0
        Dim nCom As Integer = 0
        ' Arguments: variable number, new value, channel selector.
        LuaCheckParam(Lua, 1, nVariable)
        LuaCheckParam(Lua, 2, nValue)
        LuaCheckParam(Lua, 3, nCom)
        LuaClearStack(Lua)
        Dim Machine As NGP_COMM_DLL.NC.NC_generic
        If nCom = 1 Then
            Machine = refMainWindowVM.MachineManager.Machine1
        Else
            Machine = refMainWindowVM.MachineManager.Machine2
        End If

        ' Write calls push true on success and nothing on failure, so scripts see true or nil,
        ' never false.
        If Machine.WriteShortVar(nVariable, nValue, 1) Then
            Lua.PushBoolean(True)
            Return 1
        End If
        Return 0
    End Function
    Private Function Lua_ComWriteBitVar(ByVal p As IntPtr) As Integer
        Dim Lua As Lua = Lua.FromIntPtr(p)
        Dim nVariable As Integer = 0
        Dim nBit As Integer = 0
        Dim bValue As Boolean = False
        Dim nCom As Integer = 0

        ' Four arguments: variable number, bit index, new bit value, channel selector.
        LuaCheckParam(Lua, 1, nVariable)
        LuaCheckParam(Lua, 2, nBit)
        LuaCheckParam(Lua, 3, bValue)
        LuaCheckParam(Lua, 4, nCom)
        LuaClearStack(Lua)
        Dim Machine As NGP_COMM_DLL.NC.NC_generic
        If nCom = 1 Then
            Machine = refMainWindowVM.MachineManager.Machine1
        Else
            Machine = refMainWindowVM.MachineManager.Machine2
        End If

        If Machine.WriteBitVar(nVariable, nBit, bValue, 1) Then
            Lua.PushBoolean(True)
            Return 1
        End If
        Return 0

    End Function
    Private Function Lua_ComWriteDoubleVar(ByVal p As IntPtr) As Integer
        Dim Lua As Lua = Lua.FromIntPtr(p)
        Dim nVariable As Integer = 0
        Dim dValue As Double = 0.0
        Dim nCom As Integer = 0

        ' Arguments: variable number, double value, channel selector.
        LuaCheckParam(Lua, 1, nVariable)
        LuaCheckParam(Lua, 2, dValue)
        LuaCheckParam(Lua, 3, nCom)
        LuaClearStack(Lua)
        Dim Machine As NGP_COMM_DLL.NC.NC_generic
        If nCom = 1 Then
            Machine = refMainWindowVM.MachineManager.Machine1
        Else
            Machine = refMainWindowVM.MachineManager.Machine2
        End If

        If Machine.WriteDoubleVar(nVariable, dValue, 1) Then
            Lua.PushBoolean(True)
            Return 1
        End If
        Return 0
    End Function

    Private Function Lua_ExecProcess(ByVal p As IntPtr) As Integer
        Dim Lua As Lua = Lua.FromIntPtr(p)
        Dim sExeFile As String = ""
        Dim sCmdLine As String = ""
        Dim sIniPath As String = ""

        ' Three required arguments (executable, command line and an INI path) are passed unchanged
        ' to ExecProcessManager.
        LuaCheckParam(Lua, 1, sExeFile)
        LuaCheckParam(Lua, 2, sCmdLine)
        LuaCheckParam(Lua, 3, sIniPath)
        LuaClearStack(Lua)
        ' Only success yields a result, true; a failure returns nothing, which Lua reads as nil.
        If ExecProcessManager.ExecProcess(sExeFile, sCmdLine, sIniPath) Then
            Lua.PushBoolean(True)
            Return 1
        End If
        '
        Return 0
    End Function
#End Region
End Module
