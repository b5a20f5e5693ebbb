' Stand-in for the host CAM program's services. Each command is written to the console, and
' DoCommandEx answers from replies.txt beside the program, whose lines are command<TAB>reply;
' lines TOOL<TAB>name and TOOLPATH<TAB>name fill the project. It keeps no model of tools or
' patterns.
Imports System.IO

Namespace PowerMILL

    Public Class PluginServices

        Public ReadOnly Project As New Project
        Private ReadOnly m_replies As New Dictionary(Of String, String)

        Public Sub New()
            For Each line In File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "replies.txt"))
                Dim parts = line.Split(New Char() {ControlChars.Tab}, 2)
                If parts.Length < 2 Then Continue For
                Select Case parts(0)
                    Case "TOOL" : Project.Tools.Add(New Entity With {.name = parts(1)})
                    Case "TOOLPATH" : Project.Toolpaths.Add(New Entity With {.name = parts(1)})
                    Case Else : m_replies(parts(0)) = parts(1)
                End Select
            Next
        End Sub

        Public Sub DoCommand(token As String, command As String)
            Console.WriteLine(command)
        End Sub

        ' The reply ends with a line break, as the host's replies do; a command that replies.txt
        ' does not name gets "".
        Public Sub DoCommandEx(token As String, command As String, ByRef reply As String)
            Console.WriteLine(command)
            reply = If(m_replies.ContainsKey(command), m_replies(command) + vbCrLf, "")
        End Sub

    End Class

    Public Class Project
        Public ReadOnly Tools As New List(Of Entity)
        Public ReadOnly Toolpaths As New List(Of Entity)
    End Class

    Public Class Entity
        Public name As String
    End Class

End Namespace
