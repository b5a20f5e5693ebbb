' Exposes the WinTool interface as a PowerMILL plugin through a COM-visible class built on the
' framework's pane-capable base. The class reports its name, description, GUID and versions
' through read-only properties and contributes one pane. Setup and option handling pass straight
' to the base class, so any work beyond this metadata and the pane comes from the framework and
' from ExamplePane.
Imports System.Runtime.InteropServices
Imports Delcam.Plugins.Framework
''' <summary>
''' ClassInterfaceType.None limits what COM sees to the interfaces the class implements. This Guid
''' must stay equal to the one PluginGuid returns.
''' </summary>
<Guid("07C4B6A3-6477-41A8-BA89-42D15765CBCB"),
ComVisible(True),
ClassInterface(ClassInterfaceType.None)>
Public Class PowerMILLPluginMain
    Inherits PluginFrameworkWithPanes
    Public Overrides ReadOnly Property PluginAssemblyName As String
        Get
            ' Reports the full display name of the running assembly, so the value follows the
            ' assembly's own version.
            Return System.Reflection.Assembly.GetExecutingAssembly.GetName.ToString
        End Get
    End Property

    Public Overrides ReadOnly Property PluginAuthor As String
        Get
            Return "Sample Developer (Example Tools)"
        End Get
    End Property

    Public Overrides ReadOnly Property PluginDescription As String
        Get
            Return "PowerMILL WinTool Interface"
        End Get
    End Property

    Public Overrides ReadOnly Property PluginGuid As Guid
        Get
            Return New Guid("07C4B6A3-6477-41A8-BA89-42D15765CBCB")
        End Get
    End Property

    Public Overrides ReadOnly Property PluginHasOptions As Boolean
        Get
            ' Reports that the plugin has no options, and DisplayOptionsForm below only defers to
            ' the base implementation.
            Return False
        End Get
    End Property

    Public Overrides Sub DisplayOptionsForm()
        MyBase.DisplayOptionsForm()
    End Sub

    Public Overrides ReadOnly Property PluginIconPath As String
        Get
            Throw New Exception
        End Get
    End Property

    Public Overrides ReadOnly Property PluginName As String
        Get
            Return "PowerMILL WinTool Interface"
        End Get
    End Property

    Public Overrides ReadOnly Property PluginVersion As Version
        Get
            Return New Version(1, 0, 0)
        End Get
    End Property

    Public Overrides ReadOnly Property PowerMILLVersion As Version
        Get
            Return New Version(1, 0, 0)
        End Get
    End Property

    Protected Overrides Sub register_panes()
        ' Gives the single pane a reference to this plugin, and titles the pane with the same text
        ' as PluginName.
        MyBase.register_pane(
            New PaneDefinition(
                New ExamplePane(Me), 100, 227,
                "PowerMILL WinTool Interface", ""))
    End Sub

    Public Overrides Sub setup_framework(token As String, services As PowerMILL.PluginServices, parent_window_hwnd As Integer)
        MyBase.setup_framework(token, services, parent_window_hwnd)
    End Sub

    Public Sub EventProcessed(ByVal event_name As String,
                              ByVal event_arguments As Dictionary(Of String, String))
        If event_arguments.Count < 1 Then Return
    End Sub
End Class
