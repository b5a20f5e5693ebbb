' Stand-in for the tool database's export program: it copies the export prepared in the folder
' Export beside it, each *.xml into the exchange folder and each *.dxf into the user-models
' folder that the registry names, with the pane's defaults.
Imports System.IO

Module ToolExport

    Sub Main()
        Dim OutputPath As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WinTool\WT-PowerMILL-Interface", "OutputPath", Nothing)
        Dim UserModelsPath As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WinTool\WT-PowerMILL-Interface", "UserModelsPath", Nothing)

        If OutputPath = "" Then
            OutputPath = "C:\Users\Public\Documents\WT-PowerMILL-Interface\Exchange"
        End If

        If UserModelsPath = "" Then
            UserModelsPath = "C:\Users\Public\Documents\WT-PowerMILL-Interface\UserModels"
        End If

        Dim export_folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Export")
        For Each xml_file In Directory.GetFiles(export_folder, "*.xml")
            CopyInto(xml_file, OutputPath)
        Next
        For Each dxf_file In Directory.GetFiles(export_folder, "*.dxf")
            CopyInto(dxf_file, UserModelsPath)
        Next
    End Sub

    Private Sub CopyInto(file_name As String, folder As String)
        Directory.CreateDirectory(folder)
        Dim target = Path.Combine(folder, Path.GetFileName(file_name))
        File.Copy(file_name, target, True)
        Console.WriteLine(target)
    End Sub

End Module
