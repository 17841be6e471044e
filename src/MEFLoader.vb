''' <summary>
''' Loads the exports of contract T carrying a tag from a plug-in folder.
''' </summary>
Public Class MEFLoader
    Public Function LoadByTag(Of T)(ByVal sPath As String, ByVal sTag As String) As ICollection(Of T)
        Dim Importer As New MEFImporter(Of T)(sPath)
        Return Importer.LoadByMEF(sPath, sTag)
    End Function
End Class
