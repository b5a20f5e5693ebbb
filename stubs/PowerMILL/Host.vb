' Stand-in for the host CAM program's start: it loads the plug-in from its path as the host does,
' sets it up and shows each pane that it registers in a window of its own.
Imports System.IO
Imports System.Reflection
Imports System.Windows
Imports Delcam.Plugins.Framework

Module Host

    <STAThread>
    Sub Main(args As String())
        Dim plugin_path = If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..\..\..\..\..\src\bin\Debug\net48\PowerMILLWinToolInterface.dll"))
        Dim plugin_type = Assembly.LoadFrom(plugin_path).GetTypes().First(Function(t) t.IsSubclassOf(GetType(PluginFrameworkWithPanes)))
        Dim plugin As PluginFrameworkWithPanes = Activator.CreateInstance(plugin_type)
        Console.WriteLine(plugin.PluginName)
        Console.WriteLine(plugin.PluginVersion)
        Console.WriteLine(plugin.PluginDescription)

        Dim app As New Application
        plugin.setup_framework("token", New PowerMILL.PluginServices, 0)
        For Each pane In plugin.Panes
            Dim pane_window As New Window With {.Title = pane.Title, .Width = pane.Width, .Height = pane.Height, .Content = pane.Control}
            pane_window.Show()
        Next
        app.Run()
    End Sub

End Module
