Imports System.IO
Imports PowerMILLWinToolInterface
Imports Xunit

' Import reads the tool database's exchange file with tool_from_XML; these tests write
' small files in that form and load them.
Public Class ToolFromXMLTests

    ''' <summary>
    ''' Writes the lines to a fresh temporary file, has loadXML read it and deletes the file after
    ''' loading returns, so each test gets its loader from real file contents and not from a string.
    ''' </summary>
    Private Shared Function Load(ParamArray lines As String()) As tool_from_XML
        Dim file_name = Path.GetTempFileName()
        File.WriteAllLines(file_name, lines)
        Dim loaded As New tool_from_XML
        loaded.loadXML(file_name)
        File.Delete(file_name)
        Return loaded
    End Function

    ''' <summary>
    ''' Builds one field element in the exchange file's form; the value goes in as it stands, with
    ''' no escaping, so the tests pass only plain text through it.
    ''' </summary>
    Private Shared Function Field(name As String, value As String) As String
        Return "<Field name=""" + name + """ value=""" + value + """ />"
    End Function

    <Fact>
    Public Sub ImportFileWithTwoAssembliesFillsOneSlotEach()
        ' The file's values take a dot as decimal separator, also on a machine whose culture uses
        ' a comma.
        Dim machine_culture = Threading.Thread.CurrentThread.CurrentCulture
        ' German culture reads a comma as the decimal separator, so values such as "1.5" and "2.5"
        ' would come out wrong if the loader parsed with the thread's culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Dim loaded As tool_from_XML
        Try
            loaded = Load("<?xml version=""1.0""?>", "<Export>",
                "<ToolAssembly>", Field("ToolTypeName", "endmill"), Field("ConfiguredDescription", "EM 10"),
                Field("ID", "A-1001"), Field("DMC", "10"), Field("CLength", "22"), Field("LColl", "40"), Field("TNumber", "3"),
                "<PartNG>", Field("Length", "60"), "</PartNG>",
                "<PartCut>", Field("ZNose", "1.5"), Field("CWidth", "2"), "</PartCut>",
                "<CutData>", Field("TypeOfCut", "Roughing"), Field("ap", "5"), Field("ae", "2.5"), Field("S", "8000"), Field("F", "1200"), "</CutData>",
                "</ToolAssembly>",
                "<ToolAssembly>", Field("ToolTypeName", "tap"), Field("ID", "1002"), Field("NonMetric", "True"), Field("p", "0.05"),
                "<CutData>", Field("TypeOfCut", "Finishing"), Field("S", "500"), "</CutData>",
                "</ToolAssembly>", "</Export>")
        Finally
            ' Restored in Finally so that a failing load does not leave the German culture on the
            ' thread for the tests that follow.
            Threading.Thread.CurrentThread.CurrentCulture = machine_culture
        End Try

        ' last_index is the zero-based index of the last assembly read, so two assemblies give 1.
        Assert.Equal(1, loaded.last_index)
        With loaded.ToolAssembly(0)
            Assert.Equal("endmill", .ToolTypeName)
            Assert.Equal("EM 10", .ConfiguredDescription)
            Assert.Equal("A-1001", .ID)
            ' The first assembly has no NonMetric field, so it keeps the default False.
            Assert.False(.NonMetric)
            Assert.Equal(10.0, .DMC)
            Assert.Equal(22.0, .CLength)
            Assert.Equal(40.0, .LColl)
            ' TNumber comes before the assembly's first child section here, so it is read;
            ' SectionRulesOfTheLoader checks the opposite case.
            Assert.Equal(3, .TNumber)
        End With
        ' Child sections are stored at the index of the assembly that holds them, so PartNG(0) and
        ' PartCut(0) belong to ToolAssembly(0).
        Assert.Equal(60.0, loaded.PartNG(0).Length)
        Assert.Equal(1.5, loaded.PartCut(0).ZNose)
        Assert.Equal(2.0, loaded.PartCut(0).CWidth)
        With loaded.CutData(0)
            Assert.Equal("Roughing", .TypeOfCut)
            ' The file's short names map to these properties: ap to AxialDepth, ae to
            ' RadialEngagement, S to SpindleSpeed and F to FeedRate.
            Assert.Equal(5.0, .AxialDepth)
            Assert.Equal(2.5, .RadialEngagement)
            Assert.Equal(8000.0, .SpindleSpeed)
            Assert.Equal(1200.0, .FeedRate)
        End With
        With loaded.ToolAssembly(1)
            Assert.Equal("tap", .ToolTypeName)
            Assert.Equal("1002", .ID)
            Assert.True(.NonMetric)
            ' The file's field p fills Pitch.
            Assert.Equal(0.05, .Pitch)
        End With
        Assert.Equal("Finishing", loaded.CutData(1).TypeOfCut)
        Assert.Equal(500.0, loaded.CutData(1).SpindleSpeed)
        ' The second assembly's CutData has no F field, so FeedRate stays 0.
        Assert.Equal(0.0, loaded.CutData(1).FeedRate)
    End Sub

    <Fact>
    Public Sub SectionRulesOfTheLoader()
        Dim loaded = Load("<ToolAssembly>", Field("ToolTypeName", "drill"), Field("Descript", ""), Field("DMC", ""), Field("CenterC", ""), Field("MDate", ""),
            "<PartCut>", Field("DMC", "8"),
            "<CutData>", Field("DMC", "D8 h6"), "</CutData>",
            Field("CLength", "30"), "</PartCut>",
            Field("TNumber", "7"),
            "</ToolAssembly>")

        ' A CutData section, also inside a PartCut section, fills CutData alone.
        Assert.Equal("D8 h6", loaded.CutData(0).DMC)
        ' DMC 8 comes before the nested CutData, so it lands in PartCut.
        Assert.Equal(8.0, loaded.PartCut(0).DMC)
        ' CLength comes after the nested CutData closes, yet it still fills PartCut, so closing a
        ' CutData returns to the enclosing PartCut.
        Assert.Equal(30.0, loaded.PartCut(0).CLength)
        ' An empty value reads as 0 or False, as "0" in a text field, and leaves a date unset.
        Assert.Equal("0", loaded.ToolAssembly(0).Descript)
        Assert.Equal(0.0, loaded.ToolAssembly(0).DMC)
        Assert.False(loaded.ToolAssembly(0).CenterC)
        Assert.Equal(New Date, loaded.ToolAssembly(0).MDate)
        ' An assembly-level field after a child section is ignored.
        Assert.Equal(0, loaded.ToolAssembly(0).TNumber)

        ' A file with no assembly gives last_index -1.
        Assert.Equal(-1, Load("<Export>", "</Export>").last_index)
        ' An assembly cut off before its closing tag keeps what was read.
        Dim truncated = Task.Run(Function() Load("<ToolAssembly>", Field("ToolTypeName", "tap")))
        ' The load runs on a task with a ten-second limit, so a loader that keeps waiting for the
        ' missing closing tag fails this assertion instead of blocking the test run.
        Assert.True(truncated.Wait(10000))
        Assert.Equal("tap", truncated.Result.ToolAssembly(0).ToolTypeName)
    End Sub

    <Fact>
    Public Sub BadValuesRaiseAnException()
        ' A PartHold section inside an assembly makes loading throw; ThrowsAny accepts any
        ' exception type, so the test does not fix which one.
        Assert.ThrowsAny(Of Exception)(Function() Load("<ToolAssembly>", "<PartHold>", Field("ID", "H-7"), "</PartHold>", "</ToolAssembly>"))
        ' The Descript value's quote is never closed, so the line is not a well-formed field and
        ' loading throws.
        Assert.ThrowsAny(Of Exception)(Function() Load("<ToolAssembly>", "<Field name=""Descript"" value=""open />", "</ToolAssembly>"))
    End Sub

End Class
