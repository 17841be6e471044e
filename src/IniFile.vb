Imports System.IO

''' <summary>
''' Reads and writes the one profile file given to SetIniFile. SetIniFile has to run before any of
''' these calls.
''' </summary>
Public Module IniFile
#Region "COSTANTI - VARIABILI"

    Private m_sPath As String

    Friend Sub SetIniFile(ByVal sPath)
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
    Public Function GetMainPrivateProfileInt(ByVal IpAppName As String, _
                                             ByVal IpKeyName As String, _
                                             ByVal nDefault As Integer) As Integer
        ' The API returns nDefault when the key or the file is missing.
        Return GetPrivateProfileInt(IpAppName, IpKeyName, nDefault, m_sPath)
    End Function

    '#########################################################################################
    Public Function GetMainPrivateProfileDouble(ByVal IpAppName As String, _
                                                     ByVal IpKeyName As String, _
                                                     ByVal dDefault As Double) As Double
        Return GetPrivateProfileDouble(IpAppName, IpKeyName, dDefault, m_sPath)
    End Function

    '#########################################################################################
    Public Function GetMainPrivateProfileString(ByVal IpAppName As String, _
                                                ByVal IpKeyName As String, _
                                                ByVal IpDefault As String, _
                                                ByRef IpString As String) As Integer
        ' Uses the same 1024-character buffer as the shared wrapper, so longer values are cut.
        Return GetPrivateProfileString(IpAppName, IpKeyName, IpDefault, IpString, m_sPath)
    End Function

    '#########################################################################################
    Public Function WriteMainPrivateProfileString(ByVal IpAppName As String, _
                                                  ByVal IpKeyName As String, _
                                                  ByRef IpString As String) As Boolean
        ' The Instances mask is written through here as decimal text.
        Return WritePrivateProfileString(IpAppName, IpKeyName, IpString, m_sPath)
    End Function


#End Region 'CONTROLLO DEL FILE DI INIZIALIZZAZIONE

End Module
