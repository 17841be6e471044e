''' <summary>
''' Shared names for the data-root, licence and log files, the INI sections and keys read from them,
''' and the standard Config, Resources, Script and Temp subfolders. KEY_OPT is a flag enum whose
''' members are meant to be combined bitwise; SUPERVISOR occupies bit 0, value 1. Regions group the
''' constants by topic and hold no logic.
''' </summary>
Public Module ConstGen
#Region "3] DATA"
    ' File
    Public Const DAT_FILE_NAME As String = "DataRoot.Ini"
    ' Section DATA
    Public Const S_DATA As String = "Data"
    ' General
    Public Const K_DATAROOT As String = "DataRoot"
#End Region
#Region "6] LICENCE"
    ' File
    Public Const LIC_FILE_NAME As String = "OblanorBEAMWALL.lic"
    ' Section 1.2.1 LICENCE
    Public Const S_LICENCE As String = "Licence"
    ' Identificazione
    Public Const K_LOCKID As String = "LockId"      ' 1.2.1.1
    Public Const K_KEY    As String = "Key"         ' 1.2.1.1
#Region "Opzioni stand-alone"
    ' tipo licenza (corrispondente ai bit più significativi della chiave)
    Public Enum KEY_OPT As UInteger
        SUPERVISOR = (1 << 0)
    End Enum
#End Region
#End Region
#Region "7] LOG"
    ' File
    Public Const GENLOG_FILE_NAME As String = "Supervisor#.txt"
#End Region
#Region "A] DIRECTORY STANDARD DEGLI ASSEMBLIES"
    Public Const CONF_DIR As String = "Config"
    Public Const RES_DIR As String = "Resources"
    Public Const SCRIPT_DIR As String = "Script"
    Public Const TEMP_DIR As String = "Temp"
#End Region
End Module
