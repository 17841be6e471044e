' Holds the path of the program's main INI file and forwards reads and writes to the GenInterface
' profile wrappers with that path filled in. SetIniFile has to run before any accessor, since each
' one passes m_sPath unchanged and it starts as Nothing. Integer, double and string readers each
' fall back to the caller's default when the key is absent.
Imports System.IO

Public Module IniFile
#Region "COSTANTI - VARIABILI"

    ''' <summary>
    ''' Shared by every accessor below; it is the only file this module reads or writes.
    ''' </summary>
    Private m_sPath As String

    ''' <summary>
    ''' Replaces the path for all later calls; the file is neither checked nor created here.
    ''' </summary>
    Friend Sub SetIniFile(ByVal sPath As String)
        m_sPath = sPath
    End Sub

#End Region 'COSTANTI - VARIABILI

#Region "PROPRIETA'"

    'Path del file di inizializzazione

    Public ReadOnly Property sPath() As String
        Get
            Return m_sPath
        End Get
    End Property

#End Region 'PROPRIETA'


#Region "CONTROLLO DEL FILE DI INIZIALIZZAZIONE"
    '#########################################################################################
    Public Function GetMainPrivateProfileInt(ByVal lpAppName As String, _
                                             ByVal lpKeyName As String, _
                                             ByVal nDefault As Integer) As Integer
        Return GetPrivateProfileInt(lpAppName, lpKeyName, nDefault, m_sPath)
    End Function

    '#########################################################################################
    Public Function GetMainPrivateProfileDouble(ByVal lpAppName As String, _
                                                     ByVal lpKeyName As String, _
                                                     ByVal dDefault As Double) As Double
        ' Text after a semicolon is stripped before parsing, and unparsable values return
        ' dDefault.
        Return GetPrivateProfileDouble(lpAppName, lpKeyName, dDefault, m_sPath)
    End Function

    '#########################################################################################
    Public Function GetMainPrivateProfileString(ByVal lpAppName As String, _
                                                ByVal lpKeyName As String, _
                                                ByVal lpDefault As String, _
                                                ByRef lpString As String) As Integer
        ' lpString receives at most 1023 characters; the return value is how many were copied.
        Return GetPrivateProfileString(lpAppName, lpKeyName, lpDefault, lpString, m_sPath)
    End Function

    '#########################################################################################
    Public Function WriteMainPrivateProfileString(ByVal lpAppName As String, _
                                                  ByVal lpKeyName As String, _
                                                  ByVal lpString As String) As Boolean
        ' Returns False when the native write fails.
        Return WritePrivateProfileString(lpAppName, lpKeyName, lpString, m_sPath)
    End Function


#End Region 'CONTROLLO DEL FILE DI INIZIALIZZAZIONE

End Module
