' Wraps the Win32 INI profile functions from kernel32 and ShowWindow from user32 for use across
' the program. The private native string reader fills a caller-sized StringBuilder. The public
' overload of the same name hides that buffer and hands back a String by reference, and
' GetPrivateProfileDouble builds on that overload to read numbers. SW holds the ShowWindow command
' values that callers pass as nCmdShow.
Imports System.Text
Imports System.Runtime.InteropServices
Public Module GenInterface
#Region "ENUM"

    Public Enum SW
        HIDE = 0
        SHOWMAXIMIZED = 3
        RESTORE = 9 'Show it in previous size
    End Enum
#End Region 'ENUM

#Region "API PER FILE DI PROFILO"

    '-------------------------------------------------------------------------------
    ' Gestione file Ini
    '-------------------------------------------------------------------------------
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode)>
    Public Function GetPrivateProfileInt(lpAppName As String, lpKeyName As String, nDefault As Integer, lpFileName As String) As Integer
    End Function
    ''' <summary>
    ''' Unicode marshalling matches the StringBuilder buffer; the native return value is the count
    ''' of characters copied, not counting the terminating null.
    ''' </summary>
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode)>
    Private Function GetPrivateProfileString(lpAppName As String, lpKeyName As String, lpDefault As String, lpReturnedString As StringBuilder, nSize As Integer, lpFileName As String) As Integer

    End Function
    <DllImport("kernel32.dll", CharSet:=CharSet.Unicode)>
    Public Function WritePrivateProfileString(lpAppName As String, lpKeyName As String, lpString As String, lpFileName As String) As Boolean
    End Function
    '-------------------------------------------------------------------------------
    'Lettura real*8
    Public Function GetPrivateProfileDouble(lpAppName As String, lpKeyName As String, dDefault As Double, lpFileName As String) As Double
        Dim sReturnedString As String = String.Empty
        ' The default goes in as text formatted with the current culture, so a missing key comes
        ' back as that text; if it fails invariant parsing below, dDefault is still returned.
        GetPrivateProfileString(lpAppName, lpKeyName, dDefault.ToString(), sReturnedString, lpFileName)
        'verifico la presenza di commenti
        Dim nCommentPos As Integer = sReturnedString.IndexOf(";")
        ' Everything from the first semicolon on is dropped, so "2.5 ; mm" becomes "2.5 ", which
        ' the Float style accepts with its trailing space.
        If nCommentPos >= 0 Then sReturnedString = sReturnedString.Remove(nCommentPos)
        Dim dresult As Double

        ' Invariant culture makes the dot the decimal separator whatever the machine settings;
        ' empty or non-numeric text yields dDefault.
        If Not Double.TryParse(sReturnedString, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dresult) Then

            dresult = dDefault

        End If
        Return dresult

    End Function
    '-------------------------------------------------------------------------------
    Public Function GetPrivateProfileString(lpAppName As String, lpKeyName As String, lpDefault As String, ByRef lpString As String, lpFileName As String) As Integer
        ' Values longer than 1023 characters are cut by the API to fit this 1024-character buffer
        ' with its terminator.
        Dim sb As New StringBuilder(1024)
        Dim ret As Integer = GetPrivateProfileString(lpAppName, lpKeyName, lpDefault, sb, sb.Capacity, lpFileName)
        lpString = sb.ToString()
        Return ret
    End Function

    '-------------------------------------------------------------------------------
    Declare Function ShowWindow Lib "user32.dll" (ByVal hWnd As IntPtr,
                                                  ByVal nCmdShow As Integer) As Boolean
#End Region '#Region "API PER FILE DI PROFILO"

End Module
