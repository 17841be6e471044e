''' <summary>
''' Section and key names for the main INI file, grouped as General, Redis and NC. Callers pair a
''' section constant with a key listed under it, for example S_REDIS with K_ENABLED or K_DBINDEX.
''' </summary>
Friend Module ConstIni
    ' File
    Public Const INI_FILE_NAME As String = "Supervisor.ini"
    ' Section General
    Public Const S_GENERAL As String = "General"
    Public Const K_INSTANCES As String = "Instances"
    Public Const K_PREPROC As String = "PreProc"
    Public Const K_POSTPROC As String = "PostProc"
    Public Const K_MACHINESTATE As String = "MachineState"
    Public Const K_INITLUA As String = "InitLua"
    ' Section Redis
    Public Const S_REDIS As String = "Redis"
    Public Const K_ENABLED As String = "Enabled"
    Public Const K_DBINDEX As String = "DbIndex"
    ' Section NC
    Public Const S_NC As String = "NC"
    Public Const K_NC_SIMULATE As String = "NcSimulate"
    Public Const K_MACHINE As String = "Machine"
End Module
