' Stand-in for the host CAM program's plug-in framework: only the members that the plug-in uses.
Namespace Delcam.Plugins.Framework

    Public MustInherit Class PluginFrameworkWithPanes

        Friend ReadOnly Panes As New List(Of PaneDefinition)

        Public MustOverride ReadOnly Property PluginAssemblyName As String
        Public MustOverride ReadOnly Property PluginAuthor As String
        Public MustOverride ReadOnly Property PluginDescription As String
        Public MustOverride ReadOnly Property PluginGuid As Guid
        Public MustOverride ReadOnly Property PluginHasOptions As Boolean
        Public MustOverride ReadOnly Property PluginIconPath As String
        Public MustOverride ReadOnly Property PluginName As String
        Public MustOverride ReadOnly Property PluginVersion As Version
        Public MustOverride ReadOnly Property PowerMILLVersion As Version

        Public ReadOnly Property Services As PowerMILL.PluginServices
        Public ReadOnly Property Token As String

        Public Overridable Sub DisplayOptionsForm()
        End Sub

        Protected MustOverride Sub register_panes()

        Protected Sub register_pane(pane As PaneDefinition)
            Panes.Add(pane)
        End Sub

        Public Overridable Sub setup_framework(token As String, services As PowerMILL.PluginServices, parent_window_hwnd As Integer)
            _Token = token
            _Services = services
            register_panes()
        End Sub

    End Class

    Public Class PaneDefinition

        Public ReadOnly Control As Object
        Public ReadOnly Width As Integer
        Public ReadOnly Height As Integer
        Public ReadOnly Title As String
        Public ReadOnly IconPath As String

        Public Sub New(control As Object, width As Integer, height As Integer, title As String, icon_path As String)
            Me.Control = control
            Me.Width = width
            Me.Height = height
            Me.Title = title
            Me.IconPath = icon_path
        End Sub

    End Class

End Namespace

Namespace Delcam.Plugins.Events

    Public Class EventSubscription
    End Class

End Namespace
