' Stand-in for the tool database's list program: it reads the tool list that the pane's Export
' writes and prints the list ident and, for each tool, its ident and operating time.
Imports System.IO

Module MakeList

    Function Main(args As String()) As Integer
        ' The pane passes the list's path unquoted, so a path with spaces arrives in pieces.
        Dim list_file = String.Join(" ", args)
        If Not File.Exists(list_file) Then
            Console.WriteLine("Usage: WTMakeList FILE.tls, the path of an existing tool list")
            Return 1
        End If

        Dim in_tools = False
        For Each line In File.ReadAllLines(list_file)
            If in_tools Then
                Dim fields = line.Split(";"c)
                Console.WriteLine("Tool " + fields(0) + ": " + fields(fields.Length - 1))
            ElseIf line.StartsWith("ToolListsIdent:") Then
                Console.WriteLine("List " + line.Substring(15).Trim(""""c))
            ElseIf line = "Tools:" Then
                in_tools = True
            End If
        Next
        Return 0
    End Function

End Module
