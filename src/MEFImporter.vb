Imports Supervisor.Plugin.[Interface]
Imports System.Reflection
#Region "Namespaces"

Imports System.ComponentModel.Composition
Imports System.ComponentModel.Composition.Hosting
Imports System.ComponentModel.Composition.Primitives

#End Region

''' <summary>
''' Loads add-ins of contract T from a folder through MEF.
''' </summary>
Public Class MEFImporter(Of T)

    ''' <summary>
    ''' Lazy entries create an add-in only when Value is read.
    ''' </summary>
    <ImportMany(AllowRecomposition:=True)>
    Public Property [imports] As IEnumerable(Of Lazy(Of T, IMetadata))

    <Export()>
    Public Property SupervisorFunctions As IHost

    Protected directoryCatalog As DirectoryCatalog = Nothing

    ''' <summary>
    ''' Private, so every importer is built with a folder.
    ''' </summary>
    Private Sub New()
        'Mette private la disponibilità
    End Sub


    Public Sub New(path As String)
        Me.directoryCatalog = New DirectoryCatalog(path)
    End Sub

    Protected Sub DoImport(path As String)
        Dim catalog As New AggregateCatalog()

        ' The folder asked for here is the one loaded.
        directoryCatalog = New DirectoryCatalog(path)
        catalog.Catalogs.Add(directoryCatalog)
        catalog.Catalogs.Add(New AssemblyCatalog(Assembly.GetExecutingAssembly()))

        'The composable parts are part of "this" instance.
        'An exportprovider is needed.
        Dim container As New CompositionContainer(catalog, Array.Empty(Of ExportProvider))
        ' Set before composition, so add-ins importing IHost receive it.
        SupervisorFunctions = New SupervisorFunctions()
        container.ComposeParts(Me)

    End Sub


    Public Function LoadByMEF(path As String, name As String) As ICollection(Of T)

        Dim Matches As New List(Of T)

        'Import via MEF
        DoImport(path)

        For Each O As Lazy(Of T, IMetadata) In Me.imports

            'controllo per richiesta opzionale nome specifico del plugin
            If O.Metadata.Name = name OrElse String.IsNullOrEmpty(name) Then
                Matches.Add(O.Value)
            End If

        Next

        Return Matches
    End Function
End Class
