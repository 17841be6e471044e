' Exports this resource dictionary as a MEF plugin control named Dictionary, and its constructor
' loads the XAML-defined resources.
Imports System.ComponentModel.Composition
Imports System.Windows
Imports Supervisor.Plugin.Interface

<Export(GetType(IPluginControl))>
<ExportMetadata("Name", "Dictionary")>
Partial Public Class Dictionary
    Inherits ResourceDictionary
    Implements IPluginControl

    Public Shared ReadOnly MySceneHostVM As String = "MySceneHostVM"

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
