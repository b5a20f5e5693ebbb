' Hosts a plugin pane inside PowerMILL that moves tool data between the open project and external
' helper programs, and runs a license check when the pane is built. Import runs a helper, waits
' for it, and then createPMtool reads the XML left in the output folder. For each assembly it
' sends macro commands that create the tool, size it, tag it with a TOOL_ID user parameter and
' build holder, shank or form profile from a per-tool DXF through read_holder_new or
' read_form_tool. Export reads those TOOL_ID tags back, adds up toolpath times per tool and writes
' a list file for a second helper. All host work is text commands sent through m_comms, and
' replies are cut apart by fixed character offsets. OutputPath and UserModelsPath are fields set
' from the registry by the click handlers, so createPMtool and the DXF readers depend on
' Import_Click having set them first.
Imports System.IO.Ports
Imports System.Windows
Imports System.Windows.Threading
Imports Delcam.Plugins.Events
Imports System.Xml
Imports System.IO
Imports System.Net.NetworkInformation

Public Class ExamplePane

    Dim eventSub As EventSubscription
    ''' <summary>
    ''' Connection to the host. Every command goes through its Services with Token. DoCommandEx
    ''' returns the host's printed reply in its last argument, and the code then trims that reply by
    ''' fixed character counts.
    ''' </summary>
    Dim m_comms As PowerMILLPluginMain
    ''' <summary>
    ''' Folder holding the exchange files. Import_Click and Export_Click fill it from the registry,
    ''' or with a default, and createPMtool reads it later, so createPMtool sees whatever value the
    ''' last click handler left.
    ''' </summary>
    Dim OutputPath As String = ""
    ''' <summary>
    ''' Folder of per-tool DXF profiles named by assembly ID. Only Import_Click fills it and gives
    ''' it a default. read_holder, read_holder_new and read_form_tool build their file names from
    ''' it.
    ''' </summary>
    Dim UserModelsPath As String = ""
    ''' <summary>
    ''' Folder of the helper executables. It ends with a backslash because file names are appended
    ''' to it directly.
    ''' </summary>
    Dim PluginPath As String = "C:\Program Files\Syrivex\WT-PowerMILL-Interface\"
    ''' <summary>
    ''' Key that licenciamento searches for in the license file's product list. The expiry is read
    ''' at a fixed offset from where this text starts, so changing the key's length changes which
    ''' characters are read as the date.
    ''' </summary>
    Dim product As String = "PM2WinTool"

    Public Sub New(comms As PowerMILLPluginMain)

        MyBase.New()

        'This call is required by the designer.
        InitializeComponent()

        'This call must be included if you need to know the contents of the command file (e.g. to check for new files or get the current job name).
        m_comms = comms

        Dim licenca As String
        ' licenciamento reads the license file and a registry value and returns a status text
        ' whose first two characters are a result code.
        licenca = licenciamento(product)

        ' InStr returns 1 only when the text starts with 00, so a valid result passes. Any other
        ' code, such as 05 or 08, gives 0 and disables both buttons.
        If InStr(licenca, "00") <> 1 Then
            ButtonImport.IsEnabled = False
            ButtonExport.IsEnabled = False
        End If

    End Sub


    ''' <summary>
    ''' Refreshes the exchange folders, runs the export helper and then imports its results with
    ''' createPMtool. The order matters: the folders are emptied before the helper writes into them,
    ''' and createPMtool reads only after WaitForExit returns.
    ''' </summary>
    Private Sub Import_Click(sender As Object, e As RoutedEventArgs)

        ' Any failing statement is skipped and the next one runs. This way the host dialogs
        ' switched off below are still switched back on at the end, even if a folder or the helper
        ' is missing.
        On Error Resume Next

        ' Host message and error dialogs stay off while the batch of commands runs, and they are
        ' restored at the end of the handler.
        m_comms.Services.DoCommand(m_comms.Token, "DIALOGS MESSAGE OFF")
        m_comms.Services.DoCommand(m_comms.Token, "DIALOGS ERROR OFF")

        ' GetValue gives Nothing when the key is absent. VB's = operator treats Nothing as equal
        ' to an empty string, so the defaults below apply in that case too.
        OutputPath = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WinTool\WT-PowerMILL-Interface", "OutputPath", Nothing)
        UserModelsPath = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WinTool\WT-PowerMILL-Interface", "UserModelsPath", Nothing)

        If OutputPath = "" Then
            OutputPath = "C:\Users\Public\Documents\WT-PowerMILL-Interface\Exchange"
        End If

        If UserModelsPath = "" Then
            UserModelsPath = "C:\Users\Public\Documents\WT-PowerMILL-Interface\UserModels"
        End If

        ' Writing and closing an empty file in each folder means the wildcard delete below finds
        ' at least one match. Kill raises an error when no file matches its pattern.
        Dim Sw As New StreamWriter(OutputPath + "\test")
        Sw.Close()

        Sw = New StreamWriter(UserModelsPath + "\test")
        Sw.Close()

        ' Deletes every file in both folders, so createPMtool and the DXF readers see only what
        ' the helper writes during this run and nothing left from an earlier import.
        Kill(OutputPath + "\*.*")
        Kill(UserModelsPath + "\*.*")

        ' The helper is started with a blank argument.
        Dim Myprocinfo As New ProcessStartInfo(PluginPath + "WT-ToolExport.exe", " ")
        Dim Myproc As Process

        Myproc = New Process
        Myproc.StartInfo = Myprocinfo
        Myproc.Start()

        ' Blocks the pane's thread until the helper closes. Only then are its output files read.
        Myproc.WaitForExit()

        ' Reads the XML that the helper left in OutputPath and creates the tools in the open
        ' project.
        createPMtool()

        ' Re-enables the dialogs switched off at the start. Because of On Error Resume Next, this
        ' is reached even when earlier steps failed.
        m_comms.Services.DoCommand(m_comms.Token, "DIALOGS MESSAGE ON")
        m_comms.Services.DoCommand(m_comms.Token, "DIALOGS ERROR ON")

    End Sub

    Private Sub Export_Click(sender As Object, e As RoutedEventArgs)

        ' As in Import_Click, a failing step does not stop the handler, so the list file is still
        ' closed and the dialogs are switched back on.
        On Error Resume Next

        m_comms.Services.DoCommand(m_comms.Token, "DIALOGS MESSAGE OFF")
        m_comms.Services.DoCommand(m_comms.Token, "DIALOGS ERROR OFF")

        ' Only OutputPath gets a default here. Export never reads DXF files, so UserModelsPath
        ' keeps whatever the registry gives.
        OutputPath = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WinTool\WT-PowerMILL-Interface", "OutputPath", Nothing)
        UserModelsPath = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\WinTool\WT-PowerMILL-Interface", "UserModelsPath", Nothing)

        If OutputPath = "" Then
            OutputPath = "C:\Users\Public\Documents\WT-PowerMILL-Interface\Exchange"
        End If

        ' Starts as '#' so that, if the first TOOL_ID query fails and leaves tool unchanged, the
        ' test below rejects it. Later iterations overwrite it with each reply.
        Dim tool As String = "#"
        Dim pj As String = "Unsaved Project"

        ' The host prints the project path into pj with a trailing CRLF, which the next line
        ' removes. An empty reply falls back to the placeholder text.
        m_comms.Services.DoCommandEx(m_comms.Token, " Print $project_pathname(1)", pj)

        pj = Replace(pj, vbCrLf, "")

        If pj = "" Then
            pj = "Unsaved Project"
        End If

        ' Writes the list file as plain lines: format header, tool-list identity taken from the
        ' project path, empty descriptive fields, then one line per tool after 'Tools:'.
        Dim Sw As New StreamWriter(OutputPath + "\WTPowerMILLNGList.tls")
        Sw.WriteLine("*------- WinTool MakeList File -------")
        Sw.WriteLine("FileVersion:""2.3.0""")

        Sw.WriteLine("*------- WinTool tool list -------")
        Sw.WriteLine("ToolListsIdent:""" & pj & """")
        Sw.WriteLine("ToolListVersion:")
        Sw.WriteLine("ToolListsDescript:""""")
        Sw.WriteLine("DATOSMaterialCode:""""")
        Sw.WriteLine("MachineName:""""")
        Sw.WriteLine("MachineNr:""""")
        Sw.WriteLine("ToolListsWho:""""")
        Sw.WriteLine("ToolListsNCP:""""")

        Sw.WriteLine("*------- WinTool tool assemblies -------")
        Sw.WriteLine("* Ident; Ver; T; D1; D2; D3; H1; H2; H3; Turret No; Operating Time")
        Sw.WriteLine("Tools:")

        ' Each project tool is matched by its TOOL_ID user parameter, which createPMtool sets when
        ' it creates a tool. Tools whose reply fails the test below get no line.
        For Each tl In m_comms.Services.Project.Tools
            m_comms.Services.DoCommandEx(m_comms.Token, "print $entity('tool','" + tl.name + "').userparameters.tool_id", tool)

            ' A usable reply is longer than two characters and does not start with '#'. Its last
            ' two characters are the CRLF the host appends, removed on the next line; for example,
            ' 'T1234' followed by CRLF, seven characters, becomes 'T1234'.
            If Left(tool, 1) <> "#" And Len(tool) > 2 Then


                tool = Left(tool, Len(tool) - 2)


                ' The total is reset for each tool and collects the times of every toolpath whose
                ' tool name matches.
                Dim mytotaltime As Double

                mytotaltime = 0

                ' Every toolpath is queried for every qualifying tool, so the number of host
                ' commands grows with tools times toolpaths.
                For Each mytp In m_comms.Services.Project.Toolpaths

                    Dim mytpresult As String = ""

                    m_comms.Services.DoCommandEx(m_comms.Token, "PRINT PAR " + Chr(34) + "ENTITY('TOOLPATH','" + mytp.name + "').tool.identifier " + Chr(34), mytpresult)

                    ' The reply is reduced by fixed offsets: Mid from position 10 drops the first
                    ' nine characters and Left drops the last four, leaving the text compared with
                    ' tl.name. For example, a 20-character reply keeps characters 10 to 16, seven
                    ' characters in all. A reply of another shape matches no tool, so its time is
                    ' not counted.
                    mytpresult = Mid(mytpresult, 10)
                    mytpresult = Left(mytpresult, Len(mytpresult) - 4)

                    If mytpresult = tl.name Then

                        Dim mytptime As String = ""

                        m_comms.Services.DoCommandEx(m_comms.Token, "PRINT PAR " + Chr(34) + "ENTITY('TOOLPATH','" + mytp.name + "').statistics.totaltime " + Chr(34), mytptime)

                        ' Drops the first seven characters. Val then reads the leading number and
                        ' stops at the first character it cannot parse, so the trailing CRLF is
                        ' ignored, and a reply without a number adds 0.
                        mytptime = Mid(mytptime, 8)
                        mytotaltime = mytotaltime + Val(mytptime)

                    End If

                Next

                ' Only tools with a positive total get a line: the ident, twelve semicolons
                ' leaving the middle fields empty, then the time rounded to two decimals (3.456
                ' becomes 3.46). Format uses the current culture's decimal separator.
                If mytotaltime > 0 Then Sw.WriteLine(tool + ";;;;;;;;;;;;" + Format(mytotaltime, "0.00"))

            End If

        Next

        ' The file is closed before the helper starts, so all lines are flushed to disk when the
        ' helper opens it.
        Sw.Close()

        ' The list file's path is passed as the helper's argument. The handler waits for the
        ' helper to exit before restoring the host dialogs.
        Dim Myprocinfo As New ProcessStartInfo(PluginPath + "WTMakeList.exe", " " + OutputPath + "\WTPowerMILLNGList.tls")
        Dim Myproc As Process

        Myproc = New Process
        Myproc.StartInfo = Myprocinfo
        Myproc.Start()

        Myproc.WaitForExit()

        m_comms.Services.DoCommand(m_comms.Token, "DIALOGS MESSAGE ON")
        m_comms.Services.DoCommand(m_comms.Token, "DIALOGS ERROR ON")

    End Sub

    Private Sub About_Click(sender As Object, e As RoutedEventArgs)

        ' Calls licenciamento again, so the status shown is worked out fresh on each click,
        ' including its registry read and write.
        MsgBox("PowerMILL WinTool Plugin" + vbCrLf + vbCrLf + "(C)2020 Syrivex" + vbCrLf + "www.syrivex.example - info@syrivex.example" + vbCrLf + vbCrLf + "License status:" + vbCrLf + licenciamento(product))

    End Sub

    ''' <summary>
    ''' Creates host tools from the XML in OutputPath, one per assembly. Each gets sizes converted
    ''' to project units, a TOOL_ID user parameter, holder and shank (or a form profile) from the
    ''' DXF, then overhang, number and optional feed-speed data. The 'EDIT TOOL ;' commands act on
    ''' the tool that CREATE TOOL has just made, so each assembly's edits follow its create. Nothing
    ''' happens when the XML file is absent. An exception ends the loop with one message, and tools
    ''' already created stay in the project.
    ''' </summary>
    Public Sub createPMtool()

        Dim i As Integer

        Try
            ' tool_from_XML holds parallel arrays indexed from 0 to last_index. The ToolAssembly,
            ' CutData, PartNG and PartCut entries with the same index describe one tool.
            Dim mytool As New tool_from_XML

            Dim mymetric As String = "mm"
            Dim myconv As Double = 1

            Dim myworkplane As String = ""

            If File.Exists(OutputPath + "\WT-PowerMILL-Interface.xml") Then

                mytool.loadXML(OutputPath + "\WT-PowerMILL-Interface.xml")

                Dim currentWP As String = ""

                ' The workplane listing is split into lines. The line containing '*' marks the
                ' active workplane, and Mid from position 3 drops its first two characters to
                ' leave the name.
                m_comms.Services.DoCommandEx(m_comms.Token, "Print Entity Workplane", currentWP)

                Dim sdata() As String
                sdata = Split(currentWP, vbCrLf)

                myworkplane = ""
                For Each stp In sdata
                    ' If several lines contain '*', the last one wins. With none, myworkplane
                    ' stays empty and nothing is deactivated or restored.
                    If InStr(stp, "*") > 0 Then myworkplane = Mid(stp, 3)
                Next

                ' The active workplane is switched off while tools and profile patterns are built,
                ' and reactivated by name after the loop.
                If myworkplane <> "" Then m_comms.Services.DoCommand(m_comms.Token, "deactivate workplane")

                ' Reads the unit text shown in the status bar and strips its trailing CRLF. Any
                ' value other than 'mm' is treated as inches below.
                m_comms.Services.DoCommandEx(m_comms.Token, "print formvalue MainStatusBar.StatusBarShell.StatusBarInfo.Units", mymetric)
                mymetric = Left(mymetric, Len(mymetric) - 2)

                For i = 0 To mytool.last_index

                    ' Picks the factor from project units and the assembly's NonMetric flag.
                    ' 1/0.03937007874015748 is 25.4 (inch data into a mm project),
                    ' 0.03937007874015748 is 1/25.4 (mm data into an inch project), and matching
                    ' units give 1. For example, a 10 mm diameter in an inch project is written as
                    ' 0.3937007874015748. The same factor is passed to the profile readers.
                    If mymetric = "mm" And mytool.ToolAssembly(i).NonMetric = False Then myconv = 1
                    If mymetric = "mm" And mytool.ToolAssembly(i).NonMetric = True Then myconv = 1 / 0.03937007874015748
                    If mymetric <> "mm" And mytool.ToolAssembly(i).NonMetric = False Then myconv = 0.03937007874015748
                    If mymetric <> "mm" And mytool.ToolAssembly(i).NonMetric = True Then myconv = 1

                    ' Takes a name based on the assembly's description that no project tool uses
                    ' yet, so repeated imports add numbered copies instead of clashing.
                    Dim mytoolname As String = NewToolName(mytool.ToolAssembly(i).ConfiguredDescription)

                    ' Only the listed type names create a tool. Starred labels only match a type
                    ' name that itself starts with '*'; such an assembly gets a message and no
                    ' tool. Names not listed create nothing.
                    Select Case mytool.ToolAssembly(i).ToolTypeName
                        Case "endmill"
                            m_comms.Services.DoCommand(m_comms.Token, "CREATE TOOL  '" + mytoolname + "' " + mytool.ToolAssembly(i).ToolTypeName)
                            ' Str always writes a period as the decimal separator and puts a space
                            ' before non-negative numbers, which Trim removes. Values therefore
                            ' read the same under any regional setting, e.g. 12.5 becomes '12.5'.
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; DIAMETER '" + Trim(Str(mytool.ToolAssembly(i).DMC * myconv)) + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; LENGTH '" + Trim(Str(mytool.ToolAssembly(i).CLength * myconv)) + "'")

                            ' The TOOL_ID user parameter carries the assembly ID on the tool just
                            ' created. Export_Click reads it back to write the list ident.
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool '" + mytoolname + "' NAME 'TOOL_ID'")
                            ' The parameter is named and typed before CREATE USERPAR, and only
                            ' after that is it given the assembly ID as its value.
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool '" + mytoolname + "' TYPE 'String'")
                            m_comms.Services.DoCommand(m_comms.Token, "CREATE USERPAR tool '" + mytoolname + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool  '" + mytoolname + "' 'TOOL_ID' '" + mytool.ToolAssembly(i).ID + "'")

                            ' Builds holder and shank on the active tool from the assembly's DXF,
                            ' scaled by the same factor as the tool sizes. A failed build deletes
                            ' the tool, and the assembly's remaining steps are skipped.
                            If read_holder_new(mytool.ToolAssembly(i).ID, myconv) Then Continue For

                            ' Overhang, number and the cut data below are applied only when the
                            ' holder build returned False. A True result jumps to the next
                            ' assembly through Continue For.
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; OVERHANG  '" + Trim(Str(mytool.ToolAssembly(i).LColl * myconv)) + "'")

                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; NUMBER '" + mytool.ToolAssembly(i).TNumber.ToString() + "'")

                        Case "ballnosed"
                            m_comms.Services.DoCommand(m_comms.Token, "CREATE TOOL  '" + mytoolname + "' " + mytool.ToolAssembly(i).ToolTypeName)
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; DIAMETER '" + Trim(Str(mytool.ToolAssembly(i).DMC * myconv)) + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; LENGTH '" + Trim(Str(mytool.ToolAssembly(i).CLength * myconv)) + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool '" + mytoolname + "' NAME 'TOOL_ID'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool '" + mytoolname + "' TYPE 'String'")
                            m_comms.Services.DoCommand(m_comms.Token, "CREATE USERPAR tool '" + mytoolname + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool  '" + mytoolname + "' 'TOOL_ID' '" + mytool.ToolAssembly(i).ID + "'")

                            If read_holder_new(mytool.ToolAssembly(i).ID, myconv) Then Continue For

                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; OVERHANG  '" + Trim(Str(mytool.ToolAssembly(i).LColl * myconv)) + "'")

                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; NUMBER '" + mytool.ToolAssembly(i).TNumber.ToString() + "'")

                        Case "tipradiused"
                            m_comms.Services.DoCommand(m_comms.Token, "CREATE TOOL  '" + mytoolname + "' " + mytool.ToolAssembly(i).ToolTypeName)
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; DIAMETER '" + Trim(Str(mytool.ToolAssembly(i).DMC * myconv)) + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; LENGTH '" + Trim(Str(mytool.ToolAssembly(i).CLength * myconv)) + "'")
                            ' A tip-radiused tool also takes CRadius, scaled like the other
                            ' lengths.
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; TIPRADIUS '" + Trim(Str(mytool.ToolAssembly(i).CRadius * myconv)) + "'")

                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool '" + mytoolname + "' NAME 'TOOL_ID'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool '" + mytoolname + "' TYPE 'String'")
                            m_comms.Services.DoCommand(m_comms.Token, "CREATE USERPAR tool '" + mytoolname + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool  '" + mytoolname + "' 'TOOL_ID' '" + mytool.ToolAssembly(i).ID + "'")

                            If read_holder_new(mytool.ToolAssembly(i).ID, myconv) Then Continue For

                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; OVERHANG  '" + Trim(Str(mytool.ToolAssembly(i).LColl * myconv)) + "'")

                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; NUMBER '" + mytool.ToolAssembly(i).TNumber.ToString() + "'")

                        Case "drill"
                            m_comms.Services.DoCommand(m_comms.Token, "CREATE TOOL  '" + mytoolname + "' " + mytool.ToolAssembly(i).ToolTypeName)
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; DIAMETER '" + Trim(Str(mytool.ToolAssembly(i).DMC * myconv)) + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; LENGTH '" + Trim(Str(mytool.ToolAssembly(i).CLength * myconv)) + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool '" + mytoolname + "' NAME 'TOOL_ID'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool '" + mytoolname + "' TYPE 'String'")
                            m_comms.Services.DoCommand(m_comms.Token, "CREATE USERPAR tool '" + mytoolname + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool  '" + mytoolname + "' 'TOOL_ID' '" + mytool.ToolAssembly(i).ID + "'")

                            If read_holder_new(mytool.ToolAssembly(i).ID, myconv) Then Continue For

                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; OVERHANG  '" + Trim(Str(mytool.ToolAssembly(i).LColl * myconv)) + "'")

                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; NUMBER '" + mytool.ToolAssembly(i).TNumber.ToString() + "'")

                        Case "tap"
                            m_comms.Services.DoCommand(m_comms.Token, "CREATE TOOL  '" + mytoolname + "' " + mytool.ToolAssembly(i).ToolTypeName)
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; DIAMETER '" + Trim(Str(mytool.ToolAssembly(i).DMC * myconv)) + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; LENGTH '" + Trim(Str(mytool.ToolAssembly(i).CLength * myconv)) + "'")
                            ' Pitch is scaled with myconv like a length.
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; TAP_PITCH '" + Trim(Str(mytool.ToolAssembly(i).Pitch * myconv)) + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool '" + mytoolname + "' NAME 'TOOL_ID'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool '" + mytoolname + "' TYPE 'String'")
                            m_comms.Services.DoCommand(m_comms.Token, "CREATE USERPAR tool '" + mytoolname + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool  '" + mytoolname + "' 'TOOL_ID' '" + mytool.ToolAssembly(i).ID + "'")

                            If read_holder_new(mytool.ToolAssembly(i).ID, myconv) Then Continue For

                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; OVERHANG  '" + Trim(Str(mytool.ToolAssembly(i).LColl * myconv)) + "'")

                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; NUMBER '" + mytool.ToolAssembly(i).TNumber.ToString() + "'")

                        Case "threadmill"
                            m_comms.Services.DoCommand(m_comms.Token, "CREATE TOOL  '" + mytoolname + "' " + mytool.ToolAssembly(i).ToolTypeName)
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; DIAMETER '" + Trim(Str(mytool.ToolAssembly(i).DMC * myconv)) + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; LENGTH '" + Trim(Str(mytool.ToolAssembly(i).CLength * myconv)) + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; TAP_PITCH '" + Trim(Str(mytool.ToolAssembly(i).Pitch * myconv)) + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool '" + mytoolname + "' NAME 'TOOL_ID'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool '" + mytoolname + "' TYPE 'String'")
                            m_comms.Services.DoCommand(m_comms.Token, "CREATE USERPAR tool '" + mytoolname + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool  '" + mytoolname + "' 'TOOL_ID' '" + mytool.ToolAssembly(i).ID + "'")

                            If read_holder_new(mytool.ToolAssembly(i).ID, myconv) Then Continue For

                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; OVERHANG  '" + Trim(Str(mytool.ToolAssembly(i).LColl * myconv)) + "'")

                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; NUMBER '" + mytool.ToolAssembly(i).TNumber.ToString() + "'")

                        Case "tippeddisc"
                            m_comms.Services.DoCommand(m_comms.Token, "CREATE TOOL  '" + mytoolname + "' " + mytool.ToolAssembly(i).ToolTypeName)
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; DIAMETER '" + Trim(Str(mytool.ToolAssembly(i).DMC * myconv)) + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; LENGTH '" + Trim(Str(mytool.ToolAssembly(i).CLength * myconv)) + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; TIPRADIUS '" + Trim(Str(mytool.ToolAssembly(i).CRadius * myconv)) + "'")
                            ' The same CRadius is written as both the lower and the upper tip
                            ' radius.
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; UPPER TIPRADIUS '" + Trim(Str(mytool.ToolAssembly(i).CRadius * myconv)) + "'")

                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool '" + mytoolname + "' NAME 'TOOL_ID'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool '" + mytoolname + "' TYPE 'String'")
                            m_comms.Services.DoCommand(m_comms.Token, "CREATE USERPAR tool '" + mytoolname + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool  '" + mytoolname + "' 'TOOL_ID' '" + mytool.ToolAssembly(i).ID + "'")

                            If read_holder_new(mytool.ToolAssembly(i).ID, myconv) Then Continue For
                            ' When LColl is 0 or less, the overhang falls back to PartNG(i).Length
                            ' at the same index. Only tippeddisc, form and routing have this
                            ' fallback.
                            If mytool.ToolAssembly(i).LColl > 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; OVERHANG  '" + Trim(Str(mytool.ToolAssembly(i).LColl * myconv)) + "'") Else _
                                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; OVERHANG  '" + Trim(Str(mytool.PartNG(i).Length * myconv)) + "'")

                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; NUMBER '" + mytool.ToolAssembly(i).TNumber.ToString() + "'")

                        Case "*offcentretip rad"
                            MsgBox("Sorry!" + vbCrLf + "Offcentretip rad tools are not supported,yet!")

                        Case "barrel"
                            m_comms.Services.DoCommand(m_comms.Token, "CREATE TOOL  '" + mytoolname + "' " + mytool.ToolAssembly(i).ToolTypeName)
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; DIAMETER '" + Trim(Str(mytool.ToolAssembly(i).DMC * myconv)) + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; LENGTH '" + Trim(Str(mytool.ToolAssembly(i).CLength * myconv)) + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; TIPRADIUS '" + Trim(Str(mytool.ToolAssembly(i).CRadius * myconv)) + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; UPPER TIPRADIUS '" + Trim(Str(mytool.ToolAssembly(i).CRadius * myconv)) + "'")
                            ' The barrel radius and the Y tip radius come from the cutting-part
                            ' data, PartCut(i).ZNose and PartCut(i).CWidth, not from the assembly.
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; BARRELRADIUS '" + Trim(Str(mytool.PartCut(i).ZNose * myconv)) + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; TIPRADIUSY  '" + Trim(Str(mytool.PartCut(i).CWidth * myconv)) + "'")

                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool '" + mytoolname + "' NAME 'TOOL_ID'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool '" + mytoolname + "' TYPE 'String'")
                            m_comms.Services.DoCommand(m_comms.Token, "CREATE USERPAR tool '" + mytoolname + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool  '" + mytoolname + "' 'TOOL_ID' '" + mytool.ToolAssembly(i).ID + "'")

                            If read_holder_new(mytool.ToolAssembly(i).ID, myconv) Then Continue For

                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; OVERHANG  '" + Trim(Str(mytool.ToolAssembly(i).LColl * myconv)) + "'")

                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; NUMBER '" + mytool.ToolAssembly(i).TNumber.ToString() + "'")

                        Case "*taperedspherical"
                            MsgBox("Sorry!" + vbCrLf + "Taperedspherical tools are not supported,yet!")

                        Case "*taperedtipped"
                            MsgBox("Sorry!" + vbCrLf + "Taperedtipped tools are not supported,yet!")

                        Case "dovetail"
                            m_comms.Services.DoCommand(m_comms.Token, "CREATE TOOL  '" + mytoolname + "' " + mytool.ToolAssembly(i).ToolTypeName)
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; DIAMETER '" + Trim(Str(mytool.ToolAssembly(i).DMC * myconv)) + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; LENGTH '" + Trim(Str(mytool.ToolAssembly(i).CLength * myconv)) + "'")
                            ' The host angle is 180 minus CMainArc; for example, 135 gives 45.
                            ' Angles are not scaled by myconv.
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; TAPERANGLE '" + Trim(Str(180 - mytool.ToolAssembly(i).CMainArc)) + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; TIPRADIUS '" + Trim(Str(mytool.ToolAssembly(i).CRadius * myconv)) + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool '" + mytoolname + "' NAME 'TOOL_ID'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool '" + mytoolname + "' TYPE 'String'")
                            m_comms.Services.DoCommand(m_comms.Token, "CREATE USERPAR tool '" + mytoolname + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool  '" + mytoolname + "' 'TOOL_ID' '" + mytool.ToolAssembly(i).ID + "'")

                            If read_holder_new(mytool.ToolAssembly(i).ID, myconv) Then Continue For

                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; OVERHANG  '" + Trim(Str(mytool.ToolAssembly(i).LColl * myconv)) + "'")

                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; NUMBER '" + mytool.ToolAssembly(i).TNumber.ToString() + "'")

                        Case "form"
                            m_comms.Services.DoCommand(m_comms.Token, "CREATE TOOL  '" + mytoolname + "' " + mytool.ToolAssembly(i).ToolTypeName)
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; DIAMETER '" + Trim(Str(mytool.ToolAssembly(i).DMC * myconv)) + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; LENGTH '" + Trim(Str(mytool.ToolAssembly(i).CLength * myconv)) + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool '" + mytoolname + "' NAME 'TOOL_ID'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool '" + mytoolname + "' TYPE 'String'")
                            m_comms.Services.DoCommand(m_comms.Token, "CREATE USERPAR tool '" + mytoolname + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool  '" + mytoolname + "' 'TOOL_ID' '" + mytool.ToolAssembly(i).ID + "'")

                            ' Form tools also take their cutting profile from the DXF, so
                            ' read_form_tool replaces read_holder_new here. A True result means
                            ' the tool was deleted, and the remaining steps are skipped.
                            If read_form_tool(mytool.ToolAssembly(i).ID, myconv) Then Continue For
                            If mytool.ToolAssembly(i).LColl > 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; OVERHANG  '" + Trim(Str(mytool.ToolAssembly(i).LColl * myconv)) + "'") Else _
                                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; OVERHANG  '" + Trim(Str(mytool.PartNG(i).Length * myconv)) + "'")

                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; NUMBER '" + mytool.ToolAssembly(i).TNumber.ToString() + "'")

                        Case "routing"
                            m_comms.Services.DoCommand(m_comms.Token, "CREATE TOOL  '" + mytoolname + "' " + mytool.ToolAssembly(i).ToolTypeName)
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; DIAMETER '" + Trim(Str(mytool.ToolAssembly(i).DMC * myconv)) + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; LENGTH '" + Trim(Str(mytool.ToolAssembly(i).CLength * myconv)) + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool '" + mytoolname + "' NAME 'TOOL_ID'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool '" + mytoolname + "' TYPE 'String'")
                            m_comms.Services.DoCommand(m_comms.Token, "CREATE USERPAR tool '" + mytoolname + "'")
                            m_comms.Services.DoCommand(m_comms.Token, "EDIT USERPAR tool  '" + mytoolname + "' 'TOOL_ID' '" + mytool.ToolAssembly(i).ID + "'")

                            If read_holder_new(mytool.ToolAssembly(i).ID, myconv) Then Continue For
                            If mytool.ToolAssembly(i).LColl > 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; OVERHANG  '" + Trim(Str(mytool.ToolAssembly(i).LColl * myconv)) + "'") Else _
                                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; OVERHANG  '" + Trim(Str(mytool.PartNG(i).Length * myconv)) + "'")

                            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; NUMBER '" + mytool.ToolAssembly(i).TNumber.ToString() + "'")

                    End Select

                    ' Cut data is applied only when a type of cut is given. Each type sends its
                    ' own ROW and SELECT pair before the values. Zero values are not sent, so the
                    ' host keeps what it had for those fields. The values are written as given,
                    ' without myconv.
                    If mytool.CutData(i).TypeOfCut <> "" Then
                        Select Case mytool.CutData(i).TypeOfCut
                            Case "Finishing"
                                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; FEEDSPEED ROW 0")
                                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL FEEDSPEED SELECT 0 0")

                                If mytool.CutData(i).AxialDepth <> 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; AXIAL DOC '" + Trim(Str(mytool.CutData(i).AxialDepth)) + "'")
                                If mytool.CutData(i).RadialEngagement <> 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; RADIAL DOC '" + Trim(Str(mytool.CutData(i).RadialEngagement)) + "'")
                                If mytool.CutData(i).SpindleSpeed <> 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; SPINDLE_SPEED_REC '" + Trim(Str(mytool.CutData(i).SpindleSpeed)) + "'")
                                If mytool.CutData(i).FeedRate <> 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; FEED_RATE_REC '" + Trim(Str(mytool.CutData(i).FeedRate)) + "'")

                            Case "Roughing"
                                ' Roughing and Plunge use ROW and SELECT values different from
                                ' Finishing, so the same four inputs land in a different set.
                                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; FEEDSPEED ROW 7")
                                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL FEEDSPEED SELECT 1 0")

                                If mytool.CutData(i).AxialDepth <> 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; AXIAL DOC '" + Trim(Str(mytool.CutData(i).AxialDepth)) + "'")
                                If mytool.CutData(i).RadialEngagement <> 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; RADIAL DOC '" + Trim(Str(mytool.CutData(i).RadialEngagement)) + "'")
                                If mytool.CutData(i).SpindleSpeed <> 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; SPINDLE_SPEED_REC '" + Trim(Str(mytool.CutData(i).SpindleSpeed)) + "'")
                                If mytool.CutData(i).FeedRate <> 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; FEED_RATE_REC '" + Trim(Str(mytool.CutData(i).FeedRate)) + "'")

                            Case "Plunge"
                                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; FEEDSPEED ROW 12")
                                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL FEEDSPEED SELECT 1 5")

                                If mytool.CutData(i).AxialDepth <> 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; AXIAL DOC '" + Trim(Str(mytool.CutData(i).AxialDepth)) + "'")
                                If mytool.CutData(i).RadialEngagement <> 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; RADIAL DOC '" + Trim(Str(mytool.CutData(i).RadialEngagement)) + "'")
                                If mytool.CutData(i).SpindleSpeed <> 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; SPINDLE_SPEED_REC '" + Trim(Str(mytool.CutData(i).SpindleSpeed)) + "'")
                                If mytool.CutData(i).FeedRate <> 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; FEED_RATE_REC '" + Trim(Str(mytool.CutData(i).FeedRate)) + "'")

                            ' Standard writes the same four values twice, once after Finishing's
                            ' ROW and SELECT pair and once after Roughing's, so both sets receive
                            ' them.
                            Case "Standard"
                                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; FEEDSPEED ROW 0")
                                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL FEEDSPEED SELECT 0 0")

                                If mytool.CutData(i).AxialDepth <> 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; AXIAL DOC '" + Trim(Str(mytool.CutData(i).AxialDepth)) + "'")
                                If mytool.CutData(i).RadialEngagement <> 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; RADIAL DOC '" + Trim(Str(mytool.CutData(i).RadialEngagement)) + "'")
                                If mytool.CutData(i).SpindleSpeed <> 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; SPINDLE_SPEED_REC '" + Trim(Str(mytool.CutData(i).SpindleSpeed)) + "'")
                                If mytool.CutData(i).FeedRate <> 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; FEED_RATE_REC '" + Trim(Str(mytool.CutData(i).FeedRate)) + "'")

                                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; FEEDSPEED ROW 7")
                                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL FEEDSPEED SELECT 1 0")

                                If mytool.CutData(i).AxialDepth <> 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; AXIAL DOC '" + Trim(Str(mytool.CutData(i).AxialDepth)) + "'")
                                If mytool.CutData(i).RadialEngagement <> 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; RADIAL DOC '" + Trim(Str(mytool.CutData(i).RadialEngagement)) + "'")
                                If mytool.CutData(i).SpindleSpeed <> 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; SPINDLE_SPEED_REC '" + Trim(Str(mytool.CutData(i).SpindleSpeed)) + "'")
                                If mytool.CutData(i).FeedRate <> 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; FEED_RATE_REC '" + Trim(Str(mytool.CutData(i).FeedRate)) + "'")

                            ' Any other type of cut is handled the same way as Finishing.
                            Case Else
                                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; FEEDSPEED ROW 0")
                                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL FEEDSPEED SELECT 0 0")

                                If mytool.CutData(i).AxialDepth <> 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; AXIAL DOC '" + Trim(Str(mytool.CutData(i).AxialDepth)) + "'")
                                If mytool.CutData(i).RadialEngagement <> 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; RADIAL DOC '" + Trim(Str(mytool.CutData(i).RadialEngagement)) + "'")
                                If mytool.CutData(i).SpindleSpeed <> 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; SPINDLE_SPEED_REC '" + Trim(Str(mytool.CutData(i).SpindleSpeed)) + "'")
                                If mytool.CutData(i).FeedRate <> 0 Then m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; FEED_RATE_REC '" + Trim(Str(mytool.CutData(i).FeedRate)) + "'")

                        End Select

                    End If

                Next

                ' Restores the workplane found before the loop, by its name.
                If myworkplane <> "" Then m_comms.Services.DoCommand(m_comms.Token, "activate workplane " + myworkplane)

            End If

        Catch ex As Exception

            ' Catches failures from loading the XML, from indexing the arrays or from host
            ' commands. The message is shown once, and the remaining assemblies are not processed.
            MsgBox("An error occured: " + ex.Message + vbCrLf + vbCrLf + "Please verify if tool is compatible with PowerMILL!", MsgBoxStyle.Critical)

        End Try

    End Sub

    ''' <summary>
    ''' Returns toolname unchanged if no tool has that name; otherwise it returns the first free
    ''' name of the form toolname_1, toolname_2 and so on. Names are matched with their single
    ''' quotes, so 'Mill' does not match 'Mill_1'. For example, with 'Mill' and 'Mill_1' present,
    ''' the loop tries 'Mill_1', finds it taken, then returns 'Mill_2'.
    ''' </summary>
    Function NewToolName(toolname As String) As String

        Dim nname As String
        Dim ctrl As Integer
        Dim listtool As String = ""

        ' Relies on the listing printing each tool name inside single quotes. It is fetched once
        ' per call, and each call sees the tools created by earlier assemblies.
        m_comms.Services.DoCommandEx(m_comms.Token, "PRINT ENTITY TOOL", listtool)

        nname = toolname
        ctrl = 1
        If InStr(listtool, "'" + nname + "'") > 0 Then

            Do While InStr(listtool, "'" + nname + "'") > 0
                nname = toolname + "_" + Trim(Str(ctrl))
                ctrl = ctrl + 1
            Loop

        End If

        NewToolName = nname
    End Function

    ''' <summary>
    ''' Builds a holder on the active tool from the assembly's DXF in one pass. A helper converts
    ''' the DXF to a GEO text file. After the first two kept entities, every entity not marked
    ''' ISCUT=1 becomes a line or arc in pattern TEMP_TOOL. That pattern becomes the holder and is
    ''' then deleted. Coordinates are not scaled, and the function returns False.
    ''' </summary>
    Function read_holder(id As String) As Boolean

        Dim mydxf As String
        Dim data As String

        'XY From
        Dim x1 As Single
        Dim y1 As Single
        'XY To
        Dim x2 As Single
        Dim y2 As Single
        'Middle
        Dim cx As Single
        Dim cy As Single
        Dim midx As Single
        Dim midy As Single

        mydxf = UserModelsPath + "\" + id + ".dxf"

        If mydxf <> "" Then

            ' The converter reads the .dxf and writes a file with .GEO appended to the same name.
            ' WaitForExit ensures that file is complete before it is opened.
            Dim Myprocinfo As New ProcessStartInfo(PluginPath + "WT-DXF2GEOApp.exe", "-d " + mydxf + " -g " + mydxf + ".GEO")
            Dim Myproc As Process

            Myproc = New Process
            Myproc.StartInfo = Myprocinfo
            Myproc.Start()

            Myproc.WaitForExit()

            Dim myrad As Single


            Dim georeader As New StreamReader(mydxf + ".GEO")

            ' Turns the view to the front and locks graphics while the curve is drawn. The new
            ' pattern is renamed so that later commands, including the final delete, can address
            ' it by name.
            m_comms.Services.DoCommand(m_comms.Token, "ROTATE TRANSFORM FRONT")
            m_comms.Services.DoCommand(m_comms.Token, "GRAPHICS LOCK")
            m_comms.Services.DoCommand(m_comms.Token, "CREATE PATTERN ;")
            m_comms.Services.DoCommand(m_comms.Token, "RENAME PATTERN ; 'TEMP_TOOL'")
            m_comms.Services.DoCommand(m_comms.Token, "EDIT PATTERN 'TEMP_TOOL' CURVEEDITOR START")
            ' ctrl is a Byte that counts kept entities, so only the third and later ones are
            ' drawn.
            Dim ctrl As Byte = 0
            Do While Not georeader.EndOfStream

                data = georeader.ReadLine()
                ' An entity starts with a 'TYPE=1' or 'TYPE=2' line, followed by key=value lines
                ' up to one containing 'ENDEntity'. Lines outside entities are ignored.
                If data = "TYPE=1" Or data = "TYPE=2" Then

                    Dim myentityend As Boolean = False
                    Dim myline As Boolean = True

                    ' -1 marks the entity as a line; a RAD= line in the entity replaces it and
                    ' makes the entity an arc.
                    myrad = -1

                    Do While Not myentityend

                        data = georeader.ReadLine()

                        ' Mid from position 5 drops the four-character key, so 'P1X=12.5' gives
                        ' 12.5. X values are negated and Y values kept. The tests match
                        ' substrings, and a key missing from an entity leaves the previous
                        ' entity's value in place.
                        If InStr(data, "P1X=") > 0 Then x1 = Val(Mid(data, 5)) * -1
                        If InStr(data, "P2X=") > 0 Then x2 = Val(Mid(data, 5)) * -1
                        If InStr(data, "P1Y=") > 0 Then y1 = Val(Mid(data, 5))
                        If InStr(data, "P2Y=") > 0 Then y2 = Val(Mid(data, 5))

                        If InStr(data, "PMIDX=") > 0 Then cx = Val(Mid(data, 7)) * -1
                        If InStr(data, "PMIDY=") > 0 Then cy = Val(Mid(data, 7)) * -1

                        If InStr(data, "MIDX=") > 0 Then midx = Val(Mid(data, 6)) * -1
                        If InStr(data, "MIDY=") > 0 Then midy = Val(Mid(data, 6))

                        If InStr(data, "RAD=") > 0 Then myrad = Val(Mid(data, 5))

                        If InStr(data, "ENDEntity") > 0 Then myentityend = True
                        ' Entities marked ISCUT=1 are left out of the holder.
                        If InStr(data, "ISCUT=1") > 0 Then myline = False

                    Loop

                    If myline = True Then

                        ctrl = ctrl + 1

                        If ctrl > 2 Then

                            If myrad = -1 Then

                                m_comms.Services.DoCommand(m_comms.Token, "CURVEEDITOR MODE LINE_SINGLE") ' Acrescentei o single, Esta "accao" como deve se fazer
                                ' Points are sent as (Y, 0, X): the profile's Y becomes the first
                                ' coordinate and its negated X the third.
                                m_comms.Services.DoCommand(m_comms.Token, "MODE COORDINPUT COORDINATES " + Str(y1) + " 0" + Str(x1))
                                m_comms.Services.DoCommand(m_comms.Token, "MODE COORDINPUT COORDINATES " + Str(y2) + " 0" + Str(x2))

                            Else

                                ' An arc is entered by its two ends and its PMID point, then its
                                ' radius. The editor then steps through its solutions three times
                                ' before CONFIRM.
                                m_comms.Services.DoCommand(m_comms.Token, "CURVEEDITOR MODE ARC_THREE_ITEMS")
                                m_comms.Services.DoCommand(m_comms.Token, "MODE COORDINPUT COORDINATES " + Str(y1) + " 0" + Str(x1))
                                m_comms.Services.DoCommand(m_comms.Token, "MODE COORDINPUT COORDINATES " + Str(y2) + " 0" + Str(x2))
                                m_comms.Services.DoCommand(m_comms.Token, "MODE COORDINPUT COORDINATES " + Str(cy) + " 0" + Str(cx))
                                m_comms.Services.DoCommand(m_comms.Token, "CURVEEDITOR ARC_THREE_ITEMS RADIUS " + Str(myrad))
                                m_comms.Services.DoCommand(m_comms.Token, "CURVEEDITOR ARC_THREE_ITEMS NEXT_SOLUTION")
                                m_comms.Services.DoCommand(m_comms.Token, "CURVEEDITOR ARC_THREE_ITEMS NEXT_SOLUTION")
                                m_comms.Services.DoCommand(m_comms.Token, "CURVEEDITOR ARC_THREE_ITEMS NEXT_SOLUTION")
                                m_comms.Services.DoCommand(m_comms.Token, "CURVEEDITOR ARC_THREE_ITEMS CONFIRM")

                            End If

                        End If

                    End If

                End If

            Loop
            ' The reader is closed before the pattern is turned into the holder.
            georeader.Close()

            ' Closes the curve editor, makes the holder from the pattern, then deletes the pattern
            ' and unlocks graphics.
            m_comms.Services.DoCommand(m_comms.Token, "CURVEEDITOR FINISH ACCEPT")
            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; HOLDERFROM PATTERN 'TEMP_TOOL'")
            m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; HOLDERFROM CREATE")
            m_comms.Services.DoCommand(m_comms.Token, "DELETE PATTERN 'TEMP_TOOL'")
            m_comms.Services.DoCommand(m_comms.Token, "GRAPHICS UNLOCK")
        End If

        Return False

    End Function

    ''' <summary>
    ''' Builds shank and holder on the active tool from the assembly's DXF in three passes, one per
    ''' ISCUT value. Pass 1 draws ISCUT=1 entities into TEMP_TOOL_1 and records their largest X.
    ''' Pass 2 draws ISCUT=2 entities into TEMP_TOOL_2, trimmed against that X. Pass 3 draws ISCUT=3
    ''' entities into TEMP_TOOL_3. All coordinates are multiplied by mm_in. It returns False on
    ''' success; after any exception it deletes the tool and returns True.
    ''' </summary>
    Function read_holder_new(id As String, mm_in As Double) As Boolean

        ' Declared outside the Try so that the Catch can close a GEO file left open.
        Dim georeader As StreamReader = Nothing
        Try
            Dim mydxf As String
            Dim data As String
            Dim mylinetyp As String

            ' Pass-1 segments are stored at row ctrl after it is incremented, so rows 1 to 20 are
            ' used. A 21st kept pass-1 entity raises an index error and goes to the Catch.
            Dim mysegments(20, 3) As Double
            Dim insidetipradius As Boolean

            'XY From
            Dim x1 As Single
            Dim y1 As Single
            'XY To
            Dim x2 As Single
            Dim y2 As Single
            'Middle
            Dim cx As Single
            Dim cy As Single
            Dim midx As Single
            Dim midy As Single
            ' Largest X among pass-1 endpoints after negation and scaling. It starts at 0, so it
            ' stays 0 when every such X is negative.
            Dim maxtipradius As Double

            mydxf = UserModelsPath + "\" + id + ".dxf"

            If mydxf <> "" Then

                mylinetyp = ""

                insidetipradius = False

                ' insidetipradius is cleared before the passes and again after each kept entity,
                ' so it only affects the entity that set it.
                For i = 1 To 3

                    If i = 1 Then
                        mylinetyp = "ISCUT=1"
                    End If

                    If i = 2 Then
                        mylinetyp = "ISCUT=2"
                    End If

                    If i = 3 Then
                        mylinetyp = "ISCUT=3"
                    End If

                    ' The converter runs again on every pass and rewrites the same .GEO file,
                    ' which is then reopened from its start.
                    Dim Myprocinfo As New ProcessStartInfo(PluginPath + "WT-DXF2GEOApp.exe", "-d " + mydxf + " -g " + mydxf + ".GEO")
                    Dim Myproc As Process

                    Myproc = New Process
                    Myproc.StartInfo = Myprocinfo
                    Myproc.Start()

                    Myproc.WaitForExit()

                    Dim myrad As Single

                    georeader = New StreamReader(mydxf + ".GEO")

                    m_comms.Services.DoCommand(m_comms.Token, "ROTATE TRANSFORM FRONT")
                    m_comms.Services.DoCommand(m_comms.Token, "GRAPHICS LOCK")
                    ' Each pass creates and names its own pattern, TEMP_TOOL_1, _2 or _3, which
                    ' the commands after the loop address by name.
                    m_comms.Services.DoCommand(m_comms.Token, "CREATE PATTERN ;")

                    m_comms.Services.DoCommand(m_comms.Token, "RENAME PATTERN ; 'TEMP_TOOL_" + Trim(Str(i)) + "'")
                    m_comms.Services.DoCommand(m_comms.Token, "EDIT PATTERN ; CURVEEDITOR START")

                    Dim ctrl As Byte = 0
                    Do While Not georeader.EndOfStream

                        data = georeader.ReadLine()
                        If data = "TYPE=1" Or data = "TYPE=2" Then

                            Dim myentityend As Boolean = False
                            ' Unlike read_holder, an entity is kept only when one of its lines
                            ' equals the current pass's ISCUT text exactly.
                            Dim myline As Boolean = False

                            myrad = -1

                            Do While Not myentityend

                                data = georeader.ReadLine()

                                ' Each value is read as in read_holder and then multiplied by
                                ' mm_in, so the profile uses the same units as the tool's diameter
                                ' and length.
                                If InStr(data, "P1X=") > 0 Then x1 = Val(Mid(data, 5)) * -1 * mm_in
                                If InStr(data, "P2X=") > 0 Then x2 = Val(Mid(data, 5)) * -1 * mm_in
                                If InStr(data, "P1Y=") > 0 Then y1 = Val(Mid(data, 5)) * mm_in
                                If InStr(data, "P2Y=") > 0 Then y2 = Val(Mid(data, 5)) * mm_in

                                If InStr(data, "PMIDX=") > 0 Then cx = Val(Mid(data, 7)) * -1 * mm_in
                                If InStr(data, "PMIDY=") > 0 Then cy = Val(Mid(data, 7)) * -1 * mm_in

                                If InStr(data, "MIDX=") > 0 Then midx = Val(Mid(data, 6)) * -1 * mm_in
                                If InStr(data, "MIDY=") > 0 Then midy = Val(Mid(data, 6)) * mm_in

                                If InStr(data, "RAD=") > 0 Then myrad = Val(Mid(data, 5)) * mm_in

                                If InStr(data, "ENDEntity") > 0 Then myentityend = True
                                If data = mylinetyp Then myline = True

                            Loop

                            If myline = True Then

                                ctrl = ctrl + 1
                                ' Only pass 1 stores segments and raises maxtipradius.
                                If i = 1 Then
                                    mysegments(ctrl, 0) = x1
                                    mysegments(ctrl, 1) = x2
                                    mysegments(ctrl, 2) = y1
                                    mysegments(ctrl, 3) = y2

                                    If x1 > maxtipradius Then maxtipradius = x1
                                    If x2 > maxtipradius Then maxtipradius = x2
                                End If

                                If i = 2 Then
                                    ' In pass 2, a segment with both ends at or below maxtipradius
                                    ' is flagged and not drawn. One that crosses the limit has its
                                    ' lower end moved onto it. With maxtipradius -5, a line from x
                                    ' -8 to -3 becomes -5 to -3, and one from -9 to -6 is dropped.
                                    ' Arcs change only at their ends; the centre stays.
                                    If x1 <= maxtipradius And x2 <= maxtipradius Then insidetipradius = True

                                    If x1 < maxtipradius And x2 > maxtipradius Then x1 = maxtipradius
                                    If x1 > maxtipradius And x2 < maxtipradius Then x2 = maxtipradius
                                End If


                                If ctrl >= 0 Then

                                    If myrad = -1 Then

                                        If insidetipradius = False Or i <> 2 Then
                                            ' Zero-length lines, such as one clipped down to a
                                            ' single point, are not sent.
                                            If Math.Abs(x1 - x2) > 0 Or Math.Abs(y1 - y2) > 0 Then
                                                m_comms.Services.DoCommand(m_comms.Token, "CURVEEDITOR MODE LINE_SINGLE") ' Acrescentei o single, Esta "accao" como deve se fazer
                                                m_comms.Services.DoCommand(m_comms.Token, "MODE COORDINPUT COORDINATES " + Str(y1) + " 0" + Str(x1))
                                                m_comms.Services.DoCommand(m_comms.Token, "MODE COORDINPUT COORDINATES " + Str(y2) + " 0" + Str(x2))
                                            End If
                                        End If

                                    Else

                                        If insidetipradius = False Or i <> 2 Then
                                            ' ARC_CENTRE takes the centre from MIDX and MIDY
                                            ' first, then the start and end points, all in the
                                            ' same (Y, 0, X) order as lines.
                                            m_comms.Services.DoCommand(m_comms.Token, "CURVEEDITOR MODE ARC_CENTRE")
                                            m_comms.Services.DoCommand(m_comms.Token, "MODE COORDINPUT COORDINATES " + Str(midy) + " 0" + Str(midx))
                                            m_comms.Services.DoCommand(m_comms.Token, "MODE COORDINPUT COORDINATES " + Str(y1) + " 0" + Str(x1))
                                            m_comms.Services.DoCommand(m_comms.Token, "MODE COORDINPUT COORDINATES " + Str(y2) + " 0" + Str(x2))
                                        End If

                                    End If
                                    ' Cleared for the next entity, so only the current entity's
                                    ' flag decides whether it is drawn.
                                    insidetipradius = False
                                End If

                            End If

                        End If

                    Loop
                    georeader.Close()

                    ' After each pass, all curves in the editor are selected and merged before the
                    ' pattern is accepted.
                    m_comms.Services.DoCommand(m_comms.Token, "CURVEEDITOR SELECT ALL")
                    m_comms.Services.DoCommand(m_comms.Token, "CURVEEDITOR MERGE SELECTED")
                    m_comms.Services.DoCommand(m_comms.Token, "CURVEEDITOR FINISH ACCEPT")

                Next

                ' Holder and shank are made from their patterns. TEMP_TOOL_1 is then deleted
                ' without being used for the tool; it only served to set maxtipradius.
                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; HOLDERFROM PATTERN 'TEMP_TOOL_3'")
                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; HOLDERFROM CREATE")
                m_comms.Services.DoCommand(m_comms.Token, "DELETE PATTERN 'TEMP_TOOL_3'")
                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; SHANKFROM PATTERN 'TEMP_TOOL_2'")
                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; SHANKFROM CREATE")
                m_comms.Services.DoCommand(m_comms.Token, "DELETE PATTERN 'TEMP_TOOL_2'")

                m_comms.Services.DoCommand(m_comms.Token, "DELETE PATTERN 'TEMP_TOOL_1'")
                m_comms.Services.DoCommand(m_comms.Token, "GRAPHICS UNLOCK")

            End If

            ' False tells createPMtool to continue with overhang, number and cut data.
            Return False
        Catch ex As Exception

            If georeader IsNot Nothing Then georeader.Close()
            MsgBox("An error occured: " + ex.Message + vbCrLf + vbCrLf + "Please verify if tool is compatible with PowerMILL!", MsgBoxStyle.Critical)
            ' Cancels any open curve edit and deletes whichever temporary patterns exist. It then
            ' deletes the active tool, the one createPMtool just created, so a failed build leaves
            ' no partial tool.
            m_comms.Services.DoCommand(m_comms.Token, "CURVEEDITOR FINISH CANCEL")
            m_comms.Services.DoCommand(m_comms.Token, "DELETE PATTERN 'TEMP_TOOL_3'")
            m_comms.Services.DoCommand(m_comms.Token, "DELETE PATTERN 'TEMP_TOOL_2'")
            m_comms.Services.DoCommand(m_comms.Token, "DELETE PATTERN 'TEMP_TOOL_1'")
            m_comms.Services.DoCommand(m_comms.Token, "DELETE TOOL ;")
            m_comms.Services.DoCommand(m_comms.Token, "GRAPHICS UNLOCK")
            ' True makes createPMtool move straight to the next assembly.
            Return True

        End Try

    End Function


    ''' <summary>
    ''' Uses the same three-pass reading, trimming and scaling as read_holder_new, with two
    ''' differences: each drawn line is coloured by pass, and TEMP_TOOL_1 becomes the tool's cutting
    ''' profile instead of being discarded. Graphics are not locked here. It returns False on
    ''' success, and True after deleting the tool on any exception.
    ''' </summary>
    Function read_form_tool(id As String, mm_in As Double) As Boolean

        ' Declared outside the Try so that the Catch can close a GEO file left open.
        Dim georeader As StreamReader = Nothing
        Try
            Dim mydxf As String
            Dim data As String
            Dim mylinetyp As String
            Dim mycolor As String

            Dim mysegments(20, 3) As Double
            Dim insidetipradius As Boolean


            'XY From
            Dim x1 As Single
            Dim y1 As Single
            'XY To
            Dim x2 As Single
            Dim y2 As Single
            'Middle
            Dim cx As Single
            Dim cy As Single
            Dim midx As Single
            Dim midy As Single
            Dim maxtipradius As Double
            mydxf = UserModelsPath + "\" + id + ".dxf"

            If mydxf <> "" Then

                mylinetyp = ""
                mycolor = ""

                insidetipradius = False

                For i = 1 To 3

                    If i = 1 Then
                        mylinetyp = "ISCUT=1"
                        ' Each pass has its own colour value, applied to each line right after it
                        ' is drawn. Arcs are not given a colour.
                        mycolor = "1 0 0"
                    End If

                    If i = 2 Then
                        mylinetyp = "ISCUT=2"
                        mycolor = "0 1 0"
                    End If

                    If i = 3 Then
                        mylinetyp = "ISCUT=3"
                        mycolor = "0 0 1"
                    End If

                    Dim Myprocinfo As New ProcessStartInfo(PluginPath + "WT-DXF2GEOApp.exe", "-d " + mydxf + " -g " + mydxf + ".GEO")
                    Dim Myproc As Process

                    Myproc = New Process
                    Myproc.StartInfo = Myprocinfo
                    Myproc.Start()

                    Myproc.WaitForExit()

                    Dim myrad As Single

                    georeader = New StreamReader(mydxf + ".GEO")

                    m_comms.Services.DoCommand(m_comms.Token, "ROTATE TRANSFORM FRONT")

                    ' The pattern is created without GRAPHICS LOCK, unlike read_holder_new.
                    m_comms.Services.DoCommand(m_comms.Token, "CREATE PATTERN ;")

                    m_comms.Services.DoCommand(m_comms.Token, "RENAME PATTERN ; 'TEMP_TOOL_" + Trim(Str(i)) + "'")
                    m_comms.Services.DoCommand(m_comms.Token, "EDIT PATTERN ; CURVEEDITOR START")

                    Dim ctrl As Byte = 0
                    Do While Not georeader.EndOfStream

                        data = georeader.ReadLine()
                        If data = "TYPE=1" Or data = "TYPE=2" Then

                            Dim myentityend As Boolean = False
                            Dim myline As Boolean = False

                            myrad = -1

                            Do While Not myentityend

                                data = georeader.ReadLine()

                                If InStr(data, "P1X=") > 0 Then x1 = Val(Mid(data, 5)) * -1 * mm_in
                                If InStr(data, "P2X=") > 0 Then x2 = Val(Mid(data, 5)) * -1 * mm_in
                                If InStr(data, "P1Y=") > 0 Then y1 = Val(Mid(data, 5)) * mm_in
                                If InStr(data, "P2Y=") > 0 Then y2 = Val(Mid(data, 5)) * mm_in

                                If InStr(data, "PMIDX=") > 0 Then cx = Val(Mid(data, 7)) * -1 * mm_in
                                If InStr(data, "PMIDY=") > 0 Then cy = Val(Mid(data, 7)) * -1 * mm_in

                                If InStr(data, "MIDX=") > 0 Then midx = Val(Mid(data, 6)) * -1 * mm_in
                                If InStr(data, "MIDY=") > 0 Then midy = Val(Mid(data, 6)) * mm_in

                                If InStr(data, "RAD=") > 0 Then myrad = Val(Mid(data, 5)) * mm_in

                                If InStr(data, "ENDEntity") > 0 Then myentityend = True
                                If data = mylinetyp Then myline = True

                            Loop

                            If myline = True Then

                                ctrl = ctrl + 1
                                If i = 1 Then
                                    mysegments(ctrl, 0) = x1
                                    mysegments(ctrl, 1) = x2
                                    mysegments(ctrl, 2) = y1
                                    mysegments(ctrl, 3) = y2

                                    If x1 > maxtipradius Then maxtipradius = x1
                                    If x2 > maxtipradius Then maxtipradius = x2
                                End If

                                If i = 2 Then
                                    If x1 <= maxtipradius And x2 <= maxtipradius Then insidetipradius = True

                                    If x1 < maxtipradius And x2 > maxtipradius Then x1 = maxtipradius
                                    If x1 > maxtipradius And x2 < maxtipradius Then x2 = maxtipradius
                                End If


                                If ctrl >= 0 Then

                                    If myrad = -1 Then

                                        If insidetipradius = False Or i <> 2 Then
                                            If Math.Abs(x1 - x2) > 0 Or Math.Abs(y1 - y2) > 0 Then
                                                m_comms.Services.DoCommand(m_comms.Token, "CURVEEDITOR MODE LINE_SINGLE") ' Acrescentei o single, Esta "accao" como deve se fazer
                                                m_comms.Services.DoCommand(m_comms.Token, "MODE COORDINPUT COORDINATES " + Str(y1) + " 0" + Str(x1))
                                                m_comms.Services.DoCommand(m_comms.Token, "MODE COORDINPUT COORDINATES " + Str(y2) + " 0" + Str(x2))
                                                m_comms.Services.DoCommand(m_comms.Token, "CURVEEDITOR COLOUR SELECTED " + mycolor)
                                            End If
                                        End If

                                    Else

                                        If insidetipradius = False Or i <> 2 Then
                                            m_comms.Services.DoCommand(m_comms.Token, "CURVEEDITOR MODE ARC_CENTRE")
                                            m_comms.Services.DoCommand(m_comms.Token, "MODE COORDINPUT COORDINATES " + Str(midy) + " 0" + Str(midx))
                                            m_comms.Services.DoCommand(m_comms.Token, "MODE COORDINPUT COORDINATES " + Str(y1) + " 0" + Str(x1))
                                            m_comms.Services.DoCommand(m_comms.Token, "MODE COORDINPUT COORDINATES " + Str(y2) + " 0" + Str(x2))
                                        End If

                                    End If
                                    insidetipradius = False
                                End If

                            End If

                        End If

                    Loop
                    georeader.Close()

                    m_comms.Services.DoCommand(m_comms.Token, "CURVEEDITOR SELECT ALL")
                    m_comms.Services.DoCommand(m_comms.Token, "CURVEEDITOR MERGE SELECTED")
                    m_comms.Services.DoCommand(m_comms.Token, "CURVEEDITOR FINISH ACCEPT")

                Next

                ' The ISCUT=3 pattern gives the holder, ISCUT=2 the shank, and ISCUT=1 the cutting
                ' profile; each pattern is deleted once used.
                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; HOLDERFROM PATTERN 'TEMP_TOOL_3'")
                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; HOLDERFROM CREATE")
                m_comms.Services.DoCommand(m_comms.Token, "DELETE PATTERN 'TEMP_TOOL_3'")
                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; SHANKFROM PATTERN 'TEMP_TOOL_2'")
                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; SHANKFROM CREATE")
                m_comms.Services.DoCommand(m_comms.Token, "DELETE PATTERN 'TEMP_TOOL_2'")


                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; PROFILEFROM PATTERN 'TEMP_TOOL_1'")
                m_comms.Services.DoCommand(m_comms.Token, "EDIT TOOL ; PROFILEFROM CREATE")
                m_comms.Services.DoCommand(m_comms.Token, "DELETE PATTERN 'TEMP_TOOL_1'")

            End If

            ' False lets createPMtool go on to overhang, number and cut data.
            Return False
        Catch ex As Exception

            If georeader IsNot Nothing Then georeader.Close()
            MsgBox("An error occured: " + ex.Message + vbCrLf + vbCrLf + "Please verify if tool is compatible with PowerMILL!", MsgBoxStyle.Critical)
            ' Cancels the edit, removes the temporary patterns and deletes the active tool, so a
            ' failed form build leaves no partial tool.
            m_comms.Services.DoCommand(m_comms.Token, "CURVEEDITOR FINISH CANCEL")
            m_comms.Services.DoCommand(m_comms.Token, "DELETE PATTERN 'TEMP_TOOL_3'")
            m_comms.Services.DoCommand(m_comms.Token, "DELETE PATTERN 'TEMP_TOOL_2'")
            m_comms.Services.DoCommand(m_comms.Token, "DELETE PATTERN 'TEMP_TOOL_1'")
            m_comms.Services.DoCommand(m_comms.Token, "DELETE TOOL ;")
            m_comms.Services.DoCommand(m_comms.Token, "GRAPHICS UNLOCK")
            Return True
        End Try

    End Function

    ''' <summary>
    ''' Returns a status text whose first two characters are a code: 00 valid, 01 customer checksum
    ''' mismatch, 03 product checksum mismatch, 04 no matching network address, 05 expired, 06
    ''' product not listed, 07 stored run day later than today, 08 no license file, 99 otherwise.
    ''' About shows the text, and the constructor tests it for 00.
    ''' </summary>
    Function licenciamento(produto As String) As String

        ' Errors are skipped statement by statement, so a short or malformed file does not throw,
        ' and values that fail to read keep their earlier contents.
        On Error Resume Next

        Dim txtreturn As String

        If File.Exists("c:\program files\syrivex\license.txt") = True Then
            'Syrivex Licensing Shell Code
            Dim lfr As New StreamReader("c:\program files\syrivex\license.txt")
            Dim mygeo As String = ""
            Dim mysecuritycode1 As String = ""
            Dim mysecuritycode2 As String = ""

            Dim Customer_Name As String
            Dim Customer_Code As String
            Dim Customer_Email As String
            Dim Machine_MAC As String
            Dim Machine_HD As String

            Dim ctrlchkproducts As String = ""
            Dim currentdate As String = ""

            mygeo = lfr.ReadLine()
            Customer_Name = mygeo
            mygeo = lfr.ReadLine()
            Customer_Email = mygeo
            mygeo = lfr.ReadLine()
            Machine_HD = mygeo
            mygeo = lfr.ReadLine()
            Customer_Code = mygeo
            mygeo = lfr.ReadLine()
            mygeo = lfr.ReadLine()
            Machine_MAC = mygeo

            mygeo = lfr.ReadLine()
            mysecuritycode1 = lfr.ReadLine()
            ' Mid from position 7 drops the six-character 'CODE: ' prefix, the same prefix the
            ' loop below looks for.
            mysecuritycode1 = Mid(mysecuritycode1, 7)
            mygeo = lfr.ReadLine()
            mygeo = lfr.ReadLine()
            mygeo = lfr.ReadLine()
            Dim Mystring As String = ""

            Do Until mygeo = "END"
                mygeo = lfr.ReadLine()
                If mygeo <> "END" And mygeo <> "----------------------------------------" Then
                    If InStr(mygeo, "CODE: ") > 0 Then
                        'encode syrivex code
                        mysecuritycode2 = mygeo
                        mysecuritycode2 = Mid(mysecuritycode2, 7)
                    Else
                        'read string of product codes
                        ctrlchkproducts = ctrlchkproducts + mygeo + vbCrLf
                        Mystring = Mystring + mygeo + vbCrLf
                    End If
                End If
            Loop
            ' The reader is closed once 'END' is reached, before any checksum is computed.
            lfr.Close()

            Dim summarytxt As String = ""

            ' Each field is padded with 20 spaces and then cut to 20 characters, so it is exactly
            ' 20 wide. 'abc' becomes 'abc' plus 17 spaces, and a 25-character value loses its last
            ' 5.
            Customer_Name = Customer_Name & "                    "
            Customer_Email = Customer_Email & "                    "
            Machine_HD = Machine_HD & "                    "
            Customer_Code = Customer_Code & "                    "
            Machine_MAC = Machine_MAC & "                    "

            If Len(Customer_Name) > 20 Then Customer_Name = Left(Customer_Name, 20)
            If Len(Customer_Email) > 20 Then Customer_Email = Left(Customer_Email, 20)
            If Len(Machine_HD) > 20 Then Machine_HD = Left(Machine_HD, 20)
            If Len(Customer_Code) > 20 Then Customer_Code = Left(Customer_Code, 20)
            If Len(Machine_MAC) > 20 Then Machine_MAC = Left(Machine_MAC, 20)

            ' The summary holds four fields, a dashed line, the address field and another dashed
            ' line, each ending with CRLF. Its exact characters decide the first checksum.
            summarytxt = summarytxt + Customer_Name + vbCrLf
            summarytxt = summarytxt + Customer_Email + vbCrLf
            summarytxt = summarytxt + Machine_HD + vbCrLf
            summarytxt = summarytxt + Customer_Code + vbCrLf
            summarytxt = summarytxt + "----------------------------------------" + vbCrLf
            summarytxt = summarytxt + Machine_MAC + vbCrLf
            summarytxt = summarytxt + "----------------------------------------" + vbCrLf

            Dim mydecodenumber As Single
            Dim myts As String

            ' Starts the sum at 1. For each position it adds (summary code Xor key code at that
            ' position) times the summary code squared; if those codes were 65 and 66, the step
            ' would add 3 * 4225 = 12675. The sum is a Single, and Hex rounds it to a whole
            ' number. A stored code matches only if it was computed with the same key and the same
            ' rounding.
            mydecodenumber = 1
            myts = "KLJSUIPGsdflkhOÇIhOIHUIgg6767RtHoiy896(YiHiuT87%LKHOPIUT87%LKHOPIUGvbH()67FVuyGo75E543WSueDRCOYULIHo8it%7dYKgVIPutO&FIOHo9=Yp0JIOGUTDrDKYGIUr&rfYTI36Y1KLJSUIPGsdfGvbH()67FVuyGo75E543WSueDRCOYULIHo8it%7dYKgVIPutO&FIOHo9=Yp0JIOGUTDrDKYGIUr&rfYTI36Y1KLJSUIPGsdflkhOÇIhOIHUIgg6767RtHoiy896"

            For td = 1 To Len(summarytxt)
                mydecodenumber = mydecodenumber + ((Asc(Mid(summarytxt, td, 1))) Xor Asc(Mid(myts, td, 1))) * Asc(Mid(summarytxt, td, 1)) ^ 2
            Next

            Dim mydecodenumber2 As Single
            Dim myts2 As String

            mydecodenumber2 = 1
            myts2 = "KLJSUIPGsdflkhOÇIhOIHUIgg6767RtT87%LKHOPIUGvbH()67FVuyGo75E543WSueDRCOYULIHo8it%7dYKgVIPutO&FIOHo9=Yp0JIOGUTDrDKYGIUr&rfYTI36Y1KLJSUIPGsdfHoiy896(YiHiuT87%LKHOPIUGvbH()67FVuyGo75E543WSueDRCOYULIHo8it%7dYKgVIPutO&FIOHo9=Yp0JIOGUTDrDKYGIUr&rfYTI36Y1KLJSUIPGsdflkhOÇIhOIHUIgg6767RtHoiy896"

            ' The product checksum covers the product lines plus the padded address. Trim removes
            ' the leading and trailing spaces, including the address padding, before the sum is
            ' taken with the second key.
            ctrlchkproducts = ctrlchkproducts + Machine_MAC
            ctrlchkproducts = Trim(ctrlchkproducts)
            For td = 1 To Len(ctrlchkproducts)
                mydecodenumber2 = mydecodenumber2 + ((Asc(Mid(ctrlchkproducts, td, 1))) Xor Asc(Mid(myts2, td, 1))) * Asc(Mid(ctrlchkproducts, td, 1)) ^ 2
            Next


            Dim yy, ms, ss As String

            currentdate = ""
            Dim marcha As Boolean = False
            ' Compares each interface's address, which PhysicalAddress.ToString writes as hex
            ' digits without separators, with the first 12 characters of the address field. One
            ' match on any interface is enough. currentdate is reused here as a scratch string.
            For Each networkInterface As NetworkInterface In NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                currentdate = networkInterface.GetPhysicalAddress().ToString()
                If currentdate <> "" Then
                    If currentdate = Left(Machine_MAC, 12) Then marcha = True
                End If
            Next

            yy = ""
            ms = ""
            ss = ""
            Dim chkproducts As Boolean = False

            ' Builds today as year/month/day with a zero-padded month and day, so the text
            ' compares in date order; without padding, month 9 would sort after 10.
            currentdate = Date.Now().Day.ToString()
            ms = Date.Now().Month.ToString()
            yy = Date.Now().Year.ToString()
            If Len(currentdate) = 1 Then
                currentdate = "0" & currentdate
            End If
            If Len(ms) = 1 Then
                ms = "0" & ms
            End If
            If Len(yy) = 1 Then
                yy = "0" & yy
            End If
            ss = yy & "/" & ms & "/" & currentdate

            If InStr(Mystring, produto) > 0 Then
                ' The expiry is the 10 characters starting 12 positions after the product key's
                ' first character. For the 10-character key used here, that is two characters past
                ' its end. It must use the same zero-padded year/month/day layout, because the
                ' check below compares the two as strings.
                yy = Mid(Mystring, InStr(Mystring, produto) + 12, 10)
                chkproducts = True
            End If

            txtreturn = ""

            ' The checks run in a fixed order, and the first failing one sets the result: product
            ' listed, then not expired, then all three checks together, then each checksum and the
            ' address separately to name the failure.
            If chkproducts = False Then
                txtreturn = "06 - Product not authorized"
                GoTo saidadaroutine
            End If

            ' The string comparison works only because both sides are zero-padded, year-first text
            ' of the same length.
            If ss > yy Then
                txtreturn = "05 - License expired!"
                GoTo saidadaroutine
            End If

            ' Hex writes each rounded Single sum as uppercase hexadecimal. Code 00 needs both
            ' stored codes to match and at least one matching address.
            If mysecuritycode1 = Hex(mydecodenumber) And mysecuritycode2 = Hex(mydecodenumber2) And marcha = True Then
                txtreturn = "00 - Valid license!"
                GoTo saidadaroutine
            End If

            ' Reached only when the combined test failed: the customer checksum is reported first,
            ' then the product checksum, then the address.
            If mysecuritycode1 <> Hex(mydecodenumber) Then
                txtreturn = "01 - License error in customer details!"
                GoTo saidadaroutine
            End If

            If mysecuritycode1 = Hex(mydecodenumber) And mysecuritycode2 <> Hex(mydecodenumber2) Then
                txtreturn = "03 - License error in product section!"
                GoTo saidadaroutine
            End If

            If marcha = False Then
                txtreturn = "04 - Invalid MAC Address!"
                GoTo saidadaroutine
            End If

            txtreturn = "99 - Unknown error!"

saidadaroutine:

            Dim myverifydate As String

            ' Today as the eight digits yyyyMMdd. The registry stores it as the hex of that
            ' number, which fits in an Int32.
            myverifydate = Format(Now.Year, "0000") & Format(Now.Month, "00") & Format(Now.Day, "00")

            Dim mydateverification As String
            ' If the value is missing, the default is today's own hex, so a first run passes the
            ' comparison. If the whole key is missing, GetValue yields Nothing, which equals ""
            ' and becomes "0" on the next line.
            mydateverification = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Syrivex", "1", Hex(Val(myverifydate)))

            If mydateverification = "" Then mydateverification = "0"
            ' Converts the hex text back to decimal digits. A stored "0" gives 0, which is never
            ' later than today.
            mydateverification = Trim(Str(System.Convert.ToInt32(mydateverification, 16)))

            ' A stored day later than today replaces whatever result was reached with 07 and
            ' leaves the stored value unchanged. Otherwise today is stored, so the value tracks
            ' the latest day the check ran. This runs for every code reached through the label.
            If Val(mydateverification) > Val(myverifydate) Then
                txtreturn = "07 - Date manipulation!"
            Else
                My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Syrivex", "1", Hex(Val(myverifydate)))
            End If
            'Syrivex Licensing Shell Code (END)
        Else
            ' Without the file, none of the checks above run and the registry is not read or
            ' written.
            txtreturn = "08 - License file not found!"
        End If

        Return txtreturn

    End Function


    'This function checks whether two line segments intersect, or not
    Private Function SegmentsIntersect(ByVal X1 As Single,
                                       ByVal Y1 As Single,
                                       ByVal X2 As Single,
                                       ByVal Y2 As Single,
                                       ByVal A1 As Single,
                                       ByVal B1 As Single,
                                       ByVal A2 As Single,
                                       ByVal B2 As Single) As Boolean

        'building the auxiliary vectors
        Dim U1, V1, U2, V2 As Single
        U1 = X2 - X1
        V1 = Y2 - Y1
        U2 = A2 - A1
        V2 = B2 - B1

        'if the denominator of the solutions below is zero, 
        'then there are either 0, or infinite solutions 
        '(i.e. segments are either collinear, or parallel), 
        'anyway, so no conventional single intersection point exists
        If U2 * V1 - V2 * U1 = 0 Then
            Return False
        End If

        'solving the intersection point for both segments 
        Dim t, s As Single
        ' t is the position along the second segment (A,B) and s the position along the first
        ' (X,Y); each is 0 at its segment's start and 1 at its end. For (0,0)-(2,2) against
        ' (0,2)-(2,0), the denominators are 8 and -8, so t = 4/8 = 0.5 and s = -4/-8 = 0.5, and
        ' the segments cross at (1,1). Touching at an end gives 0 or 1, which counts as
        ' intersecting.
        t = ((U1 * (B1 - Y1)) + (V1 * (X1 - A1))) / (U2 * V1 - V2 * U1)
        s = ((U2 * (Y1 - B1)) + (V2 * (A1 - X1))) / (V2 * U1 - U2 * V1)

        'if the intersection point lies inside both segments, 
        'then they intersect each other, otherwise NOT 
        Return ((t >= 0.0F) And (t <= 1.0F) And (s >= 0.0F) And (s <= 1.0F))

    End Function

End Class
