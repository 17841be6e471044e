' STAND-IN for the plug-in Supervisor.Plugin.NorriRen, outside code that cannot be had here. It
' gives MainWindowVM the three exports it loads, and nothing more: the "MainMenu" and "Project"
' panels and the "LuaManager" that receives the program's Lua state.
Imports System.ComponentModel.Composition
Imports System.Windows.Controls
Imports Supervisor.Plugin.Interface

<Export(GetType(IPluginControl))>
<ExportMetadata("Name", "MainMenu")>
Public Class MainMenuV
    Inherits Grid
    Implements IPluginControl
End Class

<Export(GetType(IPluginControl))>
<ExportMetadata("Name", "Project")>
Public Class ProjectV
    Inherits Grid
    Implements IPluginControl
    Public Sub New()
        Children.Add(New TextBlock With {.Text = "Project"})
    End Sub
End Class

<Export(GetType(IPluginLuaManager))>
<ExportMetadata("Name", "LuaManager")>
Public Class PluginLuaManager
    Implements IPluginLuaManager
    Private m_state As KeraLua.Lua
    Public Sub PlgInit(ByVal state As KeraLua.Lua) Implements IPluginLuaManager.PlgInit
        m_state = state
    End Sub
End Class
