' Reads tag-structured text describing tool assemblies into five parallel arrays, with one slot
' per <ToolAssembly> block: assembly-level values, the PartNG, PartCut and PartHold sections, and
' the CutData section. loadXML first counts the blocks in the whole text so that every array gets
' the same length. It then streams the file line by line, and a set of section flags decides which
' record each name/value line belongs to. Each match looks for an exact quoted name and passes the
' line to strip_value, which cuts out the text of the first value attribute before any CInt, CDbl,
' CBool or date conversion. The arrays and the index and last_index counters stay on the instance
' after the call, and each call to loadXML builds them again with ReDim.
Imports System.IO
''' <summary>
''' An instance holds the result of its most recent loadXML call. The five arrays are Nothing until
''' the first call, so reading an element before then throws a NullReferenceException.
''' </summary>
Public Class tool_from_XML
    ''' <summary>
    ''' Slot i holds the assembly-level values of the i-th &lt;ToolAssembly&gt; block in file order.
    ''' They are taken only from the lines that come before that block's first sub-section tag.
    ''' </summary>
    Public ToolAssembly() As ToolAssembly
    ''' <summary>
    ''' Slot i is filled from the PartNG section of assembly i. There is a single record per
    ''' assembly, so if one assembly holds two PartNG sections, the later section overwrites the
    ''' earlier one name by name, and names it lacks keep the first section's values.
    ''' </summary>
    Public PartNG() As PartNG
    ''' <summary>
    ''' Slot i receives the PartCut values of assembly i, except for lines that fall inside a
    ''' CutData section while the PartCut section is open.
    ''' </summary>
    Public PartCut() As PartCut
    ''' <summary>
    ''' Slot i receives the PartHold values of assembly i. As with PartNG, repeated sections in one
    ''' assembly merge into the same record, and the last value for each name wins.
    ''' </summary>
    Public PartHold() As PartHold
    ''' <summary>
    ''' Slot i receives the CutData values of assembly i whatever section encloses the CutData tags,
    ''' because the CutData flag is tested on its own.
    ''' </summary>
    Public CutData() As CutData
    ''' <summary>
    ''' This is the slot every field assignment writes to. loadXML starts it at zero, and it moves
    ''' forward once per assembly.
    ''' </summary>
    Public index As Integer = 0
    ''' <summary>
    ''' Holds the highest valid slot, not the number of assemblies. For example, a file with 3
    ''' assemblies gives last_index = 2, and a file with none gives -1.
    ''' </summary>
    Public last_index As Integer = 0
    ''' <summary>
    ''' Reads the whole file once to size the arrays, then reads it again line by line to fill them.
    ''' The parser expects one name/value element per line and the section tags on lines of their
    ''' own. Failures come out as exceptions from the file readers, from strip_value or from the
    ''' CInt, CDbl, CBool and date conversions.
    ''' </summary>
    Public Function loadXML(ByVal filename As String) As Boolean
        'parse the tool module format file into the various classes above.
        'The file structure is known, and is repeated for each module.

        Dim input$ = File.ReadAllText(filename)
        ' Split counts every occurrence of the opening tag in the whole text, while the line loop
        ' below advances index once per line that contains the tag. If two blocks open on one
        ' line, s has 3 pieces and the arrays get 2 slots, but index moves by only 1 for that
        ' line. The arrays can therefore be longer than the number of slots filled, but never
        ' shorter.
        Dim s() As String = Split(input$, "<ToolAssembly>")
        ' UBound of the pieces equals the number of assemblies. Subtracting one gives the last
        ' index, so ReDim(last_index) creates exactly one slot per assembly.
        last_index = UBound(s) - 1
        ' ReDim with last_index = -1 gives zero-length arrays, which is what an empty file
        ' produces. The line loop then never enters an assembly.
        ReDim ToolAssembly(last_index)
        ' All five arrays get the same bounds, so index is a valid slot in each of them for every
        ' block the line loop enters.
        ReDim PartNG(last_index)
        ReDim PartCut(last_index)
        ReDim PartHold(last_index)
        ReDim CutData(last_index)
        ' Resetting index here means a second loadXML on the same instance fills from slot 0 again
        ' and does not run past the new arrays.
        index = 0
        Dim stream_reader As System.IO.StreamReader
        Dim strdataline As String

        ' Each flag says which kind of section the current line lies in. The flags are declared
        ' once per call, not once per block, and a section flag is cleared only by its own closing
        ' tag. A section left unclosed therefore keeps sending lines into the next block's slot as
        ' well.
        Dim ToolAssemblyflg As Boolean = False
        Dim PartNGflg As Boolean = False
        Dim PartCutflg As Boolean = False
        Dim PartHoldflg As Boolean = False
        Dim CutDataflg As Boolean = False

        ' The file is opened a second time for the line pass, so it must not change between the
        ' two reads, or the counted sizes no longer match the blocks found. If opening fails here,
        ' the thread culture has not yet been touched.
        stream_reader = New System.IO.StreamReader(filename)
        ' Values are read with the invariant culture, a dot as decimal separator, whatever the
        ' machine's culture, which is set back when the reading ends.
        Dim machine_culture = Threading.Thread.CurrentThread.CurrentCulture
        ' The switch applies to the current thread only, so any other code that runs on this
        ' thread before the Finally block also parses and formats with the invariant culture.
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.InvariantCulture
        ' Only the line pass is guarded. The Try starts after the reader exists, so the Finally
        ' block always has a reader to close.
        Try

        ' Lines outside any <ToolAssembly> block, such as a header or a root element, are read
        ' here and dropped without any test other than the one for the opening tag.
        While (stream_reader.EndOfStream = False)
            ' ReadLine removes the line ending, so every test below sees one physical line of the
            ' file.
            strdataline = stream_reader.ReadLine()
            ' InStr is 1-based and returns 0 when the tag is absent, hence the > 0 test. The rest
            ' of this line is never checked for fields, so a name/value element written on the
            ' same line as <ToolAssembly> is lost.
            If InStr(strdataline, "<ToolAssembly>") > 0 Then
                ' Only this flag is reset for each block. The section flags keep whatever state
                ' the previous block left them in.
                ToolAssemblyflg = True
                ' The loop ends after processing the line that holds "</ToolAssembly>", or the
                ' last line of a file cut off before it. If the opening and closing tags share
                ' one line, the body never runs but index still advances, leaving that slot at
                ' its defaults.
                Do Until InStr(strdataline, "</ToolAssembly>") <> 0 Or stream_reader.EndOfStream
                    ' Each pass reads before testing, so the first line examined is the one after
                    ' <ToolAssembly>. The closing-tag line is itself run through every test before
                    ' the loop condition sees it.
                    strdataline = stream_reader.ReadLine()

                    ' The tag tests run before the field tests. An opening tag therefore turns its
                    ' section on for its own line, and a closing tag turns it off for its own
                    ' line. A field element sharing a line with <PartNG> is read; one sharing a
                    ' line with </PartNG> is not.
                    If InStr(strdataline, "<PartNG>") > 0 Then
                        PartNGflg = True
                        ' Nothing sets ToolAssemblyflg back to True until the next <ToolAssembly>
                        ' line. Assembly-level names that appear after the first sub-section, even
                        ' after it closes, are therefore ignored.
                        ToolAssemblyflg = False
                    End If
                    If InStr(strdataline, "</PartNG>") > 0 Then
                        PartNGflg = False
                    End If
                    ' PartCut opens and closes the same way as PartNG. Its field block also
                    ' requires CutDataflg to be off, so the position of the CutData tags within
                    ' PartCut decides which record a line reaches.
                    If InStr(strdataline, "<PartCut>") > 0 Then
                        PartCutflg = True
                        ToolAssemblyflg = False
                    End If
                    If InStr(strdataline, "</PartCut>") > 0 Then
                        PartCutflg = False
                    End If
                    ' The CutData tags drive CutDataflg alone and leave PartCutflg as it is, so
                    ' a CutData section inside a PartCut section does not end it.
                    If InStr(strdataline, "<CutData>") > 0 Then
                        ' Opening CutData clears ToolAssemblyflg too, so CutData ends the
                        ' assembly-level stretch just as the part sections do.
                        CutDataflg = True
                        ToolAssemblyflg = False
                    End If
                    If InStr(strdataline, "</CutData>") > 0 Then
                        CutDataflg = False
                    End If
                    ' PartHold follows the same pattern. No tag turns off another section's flag,
                    ' so if PartHold opens while PartNG is still open, each line goes to both
                    ' records.
                    If InStr(strdataline, "<PartHold>") > 0 Then
                        PartHoldflg = True
                        ToolAssemblyflg = False
                    End If
                    If InStr(strdataline, "</PartHold>") > 0 Then
                        PartHoldflg = False
                    End If

                    ' This is the second handler for the same CutData tags, with the same effect
                    ' as the one above.
                    If InStr(strdataline, "<CutData>") > 0 Then
                        CutDataflg = True
                        ToolAssemblyflg = False
                    End If
                    If InStr(strdataline, "</CutData>") > 0 Then
                        CutDataflg = False
                    End If


                    ' Assembly-level names are checked only between <ToolAssembly> and the first
                    ' sub-section tag of that block.
                    If ToolAssemblyflg = True Then


                        ' Each test searches for the name wrapped in its quotes, so it matches
                        ' only that exact name and not a longer name sharing a prefix or suffix.
                        ' For example, name="ID" is not found inside name="ToolTypeID", because in
                        ' that line name=" is followed by ToolTypeID, not by ID.
                        If InStr(strdataline, "name=" & Chr(34) & "ToolTypeID" & Chr(34)) > 0 Then
                            ' strip_value returns the first value attribute on the line as raw
                            ' text, so string fields keep it unconverted. An empty value arrives
                            ' as the text 0, not as an empty string.
                            Me.ToolAssembly(index).ToolTypeID = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ToolTypeName" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ToolTypeName = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ConfiguredDescription" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ConfiguredDescription = strip_value(strdataline)
                        End If
                        ' Here ID is kept as text, while the part sections convert their ID with
                        ' CInt. An ID such as A12 therefore loads at assembly level but throws
                        ' InvalidCastException inside PartNG, PartCut or PartHold.
                        If InStr(strdataline, "name=" & Chr(34) & "ID" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ID = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Nr" & Chr(34)) > 0 Then
                            ' CInt throws InvalidCastException on text that is not a number and
                            ' OverflowException on a number outside the Integer range. Either one
                            ' ends loadXML at once and leaves the later slots unfilled.
                            Me.ToolAssembly(index).Nr = CInt(strip_value(strdataline))
                        End If

                        If InStr(strdataline, "name=" & Chr(34) & "Descript" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).Descript = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Design" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).Design = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ClassesName" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ClassesName = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "TNumber" & Chr(34)) > 0 Then
                            ' TNumber and MachNr are whole numbers, so they go through CInt and
                            ' the same failures apply as for Nr.
                            Me.ToolAssembly(index).TNumber = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "MachNr" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).MachNr = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Machine" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).Machine = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ToolStyle" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ToolStyle = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "generateShape" & Chr(34)) > 0 Then
                            ' CBool accepts the words True or False, or numeric text where 0 is
                            ' False and any other number is True. The 0 that strip_value
                            ' substitutes for an empty value therefore reads as False.
                            Me.ToolAssembly(index).generateShape = CBool(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Sense" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).Sense = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Sort" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).Sort = strip_value(strdataline)
                        End If

                        If InStr(strdataline, "name=" & Chr(34) & "CenterC" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).CenterC = CBool(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "NonMetric" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).NonMetric = CBool(strip_value(strdataline))
                        End If
                        ' Length is matched exactly. CLength further down has its own test,
                        ' because name="Length" is not a substring of name="CLength".
                        If InStr(strdataline, "name=" & Chr(34) & "Length" & Chr(34)) > 0 Then
                            ' CDbl and CInt parse using the invariant culture set in loadXML,
                            ' so "125.5" reads as 125.5 on any machine.
                            Me.ToolAssembly(index).Length = CDbl(strip_value(strdataline))
                        End If
                        ' The closing quote keeps this test from firing on CoolentTypeName lines,
                        ' which fill their own string field further down.
                        If InStr(strdataline, "name=" & Chr(34) & "Coolent" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).Coolent = CBool(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "LColl" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).LColl = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CRadius" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).CRadius = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "DMC" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).DMC = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "X1" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).X1 = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Z1" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).Z1 = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Dp" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).Dp = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Width" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).Width = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CWidth" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).CWidth = CDbl(strip_value(strdataline))
                        End If
                        ' The one-letter name p fills Pitch. Because of the quotes, only an
                        ' element named exactly p matches, not any name that starts with p.
                        If InStr(strdataline, "name=" & Chr(34) & "p" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).Pitch = CDbl(strip_value(strdataline))
                        End If

                        If InStr(strdataline, "name=" & Chr(34) & "sumarcinflX" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).sumarcinflX = CDbl(strip_value(strdataline))
                        End If

                        If InStr(strdataline, "name=" & Chr(34) & "sumarcinflY" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).sumarcinflY = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "sumarcinflZ" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).sumarcinflZ = CDbl(strip_value(strdataline))
                        End If

                        If InStr(strdataline, "name=" & Chr(34) & "UserModelName" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).UserModelName = strip_value(strdataline)
                        End If
                        ' UserModel is tested after UserModelName, but the order does not matter:
                        ' name="UserModel" with its closing quote is not found in a UserModelName
                        ' line, so each line fills only its own field.
                        If InStr(strdataline, "name=" & Chr(34) & "UserModel" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).UserModel = CBool(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Transferred" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).Transferred = CBool(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Teeth" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).Teeth = CInt(strip_value(strdataline))
                        End If

                        ' The closing quote keeps C1 from matching C10 through C15. In name="C12"
                        ' the character after C1 is 2, not a quote, so only the C12 test fires.
                        If InStr(strdataline, "name=" & Chr(34) & "C1" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ComponentSlot1 = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "C2" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ComponentSlot2 = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "C3" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ComponentSlot3 = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "C4" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ComponentSlot4 = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "C5" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ComponentSlot5 = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "C6" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ComponentSlot6 = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "C7" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ComponentSlot7 = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "C8" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ComponentSlot8 = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "C9" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ComponentSlot9 = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "C10" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ComponentSlot10 = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "C11" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ComponentSlot11 = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "C12" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ComponentSlot12 = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "C13" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ComponentSlot13 = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "C14" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ComponentSlot14 = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "C15" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ComponentSlot15 = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "MaskNr" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).MaskNr = CInt(strip_value(strdataline))
                        End If
                        ' The ToolList names share a prefix, but each test needs its closing
                        ' quote. ToolListD, for example, does not fire on a ToolListIdent line.
                        If InStr(strdataline, "name=" & Chr(34) & "ToolListRevolver" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ToolListRevolver = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ToolListD" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ToolListD = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ToolListH" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ToolListH = CInt(strip_value(strdataline))
                        End If
                        ' CArc and CMainArc are separate names, and neither test matches the
                        ' other's line.
                        If InStr(strdataline, "name=" & Chr(34) & "CArc" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).CArc = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CMainArc" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).CMainArc = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "RColl" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).RColl = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CLength" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).CLength = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CoolantType" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).CoolantType = CInt(strip_value(strdataline))
                        End If
                        ' The single letter g fills GaugeLength, and the quoted match makes sure
                        ' only the element named g is taken.
                        If InStr(strdataline, "name=" & Chr(34) & "g" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).GaugeLength = CDbl(strip_value(strdataline))
                        End If
                        ' Da and La fill DiameterA and LengthA. Other names that start with D or
                        ' L, such as DMC, Dp or LColl, never match these tests.
                        If InStr(strdataline, "name=" & Chr(34) & "Da" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).DiameterA = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "La" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).LengthA = CDbl(strip_value(strdataline))
                        End If
                        ' v1 and v2 fill Variant1 and Variant2. The name in the file differs from
                        ' the field name, so a search by field name will not find this mapping.
                        If InStr(strdataline, "name=" & Chr(34) & "v1" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).Variant1 = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "v2" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).Variant2 = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "OldName" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).OldName = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ClassNr" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ClassNr = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ToolListPos" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ToolListPos = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ToolListIdent" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ToolListIdent = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ToolListNr" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ToolListNr = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CoolentTypeName" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).CoolentTypeName = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Weight" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).Weight = CDbl(strip_value(strdataline))
                        End If
                        ' The element Xc fills CenterX. As with v1 and v2, the name in the file
                        ' and the field name differ.
                        If InStr(strdataline, "name=" & Chr(34) & "Xc" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).CenterX = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "MSign" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).MSign = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ReplacedBy" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ReplacedBy = strip_value(strdataline)
                        End If
                        ' The empty-value test looks for value= followed by two quote marks, so
                        ' only a literally empty value is skipped. A value of a single space still
                        ' reaches Date.Parse and throws FormatException.
                        If InStr(strdataline, "name=" & Chr(34) & "MDate" & Chr(34)) > 0 And InStr(strdataline, "value=" & Chr(34) & Chr(34)) = 0 Then
                            ' The date is parsed with the machine's culture, saved before loadXML
                            ' sets the invariant one. An empty value leaves the date unset, since
                            ' strip_value's "0" is no date.
                            Me.ToolAssembly(index).MDate = Date.Parse(strip_value(strdataline), machine_culture)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Orientation" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).Orientation = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ToolShiftX" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ToolShiftX = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ToolShiftY" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ToolShiftY = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ToolShiftZ" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).ToolShiftZ = CDbl(strip_value(strdataline))
                        End If
                        ' SumArcInfluence is a different name from the sumarcinflX, sumarcinflY
                        ' and sumarcinflZ elements above, and each feeds its own field.
                        If InStr(strdataline, "name=" & Chr(34) & "SumArcInfluence" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).SumArcInfluence = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "MachineTRelation" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).MachineTRelation = CBool(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "IsMonoBlockTool" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).IsMonoBlockTool = CBool(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Size" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).Size = CDbl(strip_value(strdataline))
                        End If
                        ' StockState goes through CInt, so a missing value is stored as 0.
                        If InStr(strdataline, "name=" & Chr(34) & "StockState" & Chr(34)) > 0 Then
                            Me.ToolAssembly(index).StockState = CInt(strip_value(strdataline))
                        End If

                    End If

                    ' Lines within a CutData section set CutData fields only; the PartCut tests
                    ' further down skip them.
                    If CutDataflg = True Then

                        ' Nr is also an assembly-level name. It lands only here because
                        ' ToolAssemblyflg is already off when a CutData section runs; if both
                        ' flags were on, one line would set both fields.
                        If InStr(strdataline, "name=" & Chr(34) & "Nr" & Chr(34)) > 0 Then
                            Me.CutData(index).Nr = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "MatNr" & Chr(34)) > 0 Then
                            Me.CutData(index).MatNr = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "MatGroup1Nr" & Chr(34)) > 0 Then
                            Me.CutData(index).MatGroup1Nr = CInt(strip_value(strdataline))
                        End If
                        ' The short names here map to descriptive fields: ap to AxialDepth, ae to
                        ' RadialEngagement, S to SpindleSpeed, F to FeedRate, Vc to CuttingSpeed,
                        ' fz to FeedPerTooth and DM to ToolDiameter. Renaming a field does not
                        ' change the name that is read from the file.
                        If InStr(strdataline, "name=" & Chr(34) & "ap" & Chr(34)) > 0 Then
                            Me.CutData(index).AxialDepth = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ae" & Chr(34)) > 0 Then
                            Me.CutData(index).RadialEngagement = CDbl(strip_value(strdataline))
                        End If
                        ' S and F are single letters, so only the quoted exact match stops them
                        ' firing on names such as Sense or Sort. In name="Sense" the character
                        ' after S is e, not a quote.
                        If InStr(strdataline, "name=" & Chr(34) & "S" & Chr(34)) > 0 Then
                            Me.CutData(index).SpindleSpeed = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "F" & Chr(34)) > 0 Then
                            Me.CutData(index).FeedRate = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Vc" & Chr(34)) > 0 Then
                            Me.CutData(index).CuttingSpeed = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "fz" & Chr(34)) > 0 Then
                            Me.CutData(index).FeedPerTooth = CDbl(strip_value(strdataline))
                        End If
                        ' DM is tested exactly, so it does not catch DMC, which has its own test
                        ' below.
                        If InStr(strdataline, "name=" & Chr(34) & "DM" & Chr(34)) > 0 Then
                            Me.CutData(index).ToolDiameter = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Remark" & Chr(34)) > 0 Then
                            Me.CutData(index).Remark = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Metric" & Chr(34)) > 0 Then
                            Me.CutData(index).Metric = CBool(strip_value(strdataline))
                        End If
                        ' CoolentTypeNr and CoolentType are both tested on every CutData line, yet
                        ' each line fills only one of them, because name="CoolentType" with its
                        ' closing quote is absent from a CoolentTypeNr line.
                        If InStr(strdataline, "name=" & Chr(34) & "CoolentTypeNr" & Chr(34)) > 0 Then
                            Me.CutData(index).CoolentTypeNr = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CoolentType" & Chr(34)) > 0 Then
                            Me.CutData(index).CoolentType = strip_value(strdataline)
                        End If
                        ' In CutData, DMC is stored as text straight from strip_value, while the
                        ' assembly and part sections pass it through CDbl. A value that would not
                        ' parse as a number therefore loads here without error.
                        If InStr(strdataline, "name=" & Chr(34) & "DMC" & Chr(34)) > 0 Then
                            Me.CutData(index).DMC = strip_value(strdataline)
                        End If
                        ' TypeOfCutNr and TypeOfCut work like the CoolentType pair: the numeric
                        ' code and the text are separate elements, and each test matches only its
                        ' own name.
                        If InStr(strdataline, "name=" & Chr(34) & "TypeOfCutNr" & Chr(34)) > 0 Then
                            Me.CutData(index).TypeOfCutNr = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "TypeOfCut" & Chr(34)) > 0 Then
                            Me.CutData(index).TypeOfCut = strip_value(strdataline)
                        End If

                    End If

                    ' Unlike the PartCut block, this test does not check CutDataflg. A CutData
                    ' section nested in PartHold therefore sends its lines to both records, and a
                    ' DMC line there fills CutData.DMC as text and PartHold.DMC through CDbl.
                    If PartHoldflg = True Then

                        ' In the part sections ID goes through CInt, so a non-numeric ID stops the
                        ' whole load with InvalidCastException.
                        If InStr(strdataline, "name=" & Chr(34) & "ID" & Chr(34)) > 0 Then
                            Me.PartHold(index).ID = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Descript" & Chr(34)) > 0 Then
                            Me.PartHold(index).Descript = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Design" & Chr(34)) > 0 Then
                            Me.PartHold(index).Design = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "DMC" & Chr(34)) > 0 Then
                            Me.PartHold(index).DMC = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "DMNose" & Chr(34)) > 0 Then
                            Me.PartHold(index).DMNose = CDbl(strip_value(strdataline))
                        End If
                        ' MID is kept as text. The quotes stop the ID test above from matching
                        ' this line, and the MID test from matching an ID line.
                        If InStr(strdataline, "name=" & Chr(34) & "MID" & Chr(34)) > 0 Then
                            Me.PartHold(index).MID = strip_value(strdataline)
                        End If
                        ' Length here and CLength and UseLength below are three separate elements,
                        ' and each quoted test matches only its own name.
                        If InStr(strdataline, "name=" & Chr(34) & "Length" & Chr(34)) > 0 Then
                            Me.PartHold(index).Length = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "DMConflict" & Chr(34)) > 0 Then
                            Me.PartHold(index).DMConflict = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "DMMin" & Chr(34)) > 0 Then
                            Me.PartHold(index).DMMin = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "DMMax" & Chr(34)) > 0 Then
                            Me.PartHold(index).DMMax = CDbl(strip_value(strdataline))
                        End If
                        ' MatchM1 and MatchMMode1 share the prefix MatchM. The closing quote after
                        ' 1 keeps MatchM1 from matching MatchMMode1 lines.
                        If InStr(strdataline, "name=" & Chr(34) & "MatchM1" & Chr(34)) > 0 Then
                            Me.PartHold(index).MatchM1 = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "MatchMMode1" & Chr(34)) > 0 Then
                            Me.PartHold(index).MatchMMode1 = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "MatchSize1" & Chr(34)) > 0 Then
                            Me.PartHold(index).MatchSize1 = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CFreeArc" & Chr(34)) > 0 Then
                            Me.PartHold(index).CFreeArc = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "NeckDia" & Chr(34)) > 0 Then
                            Me.PartHold(index).NeckDia = CDbl(strip_value(strdataline))
                        End If

                        If InStr(strdataline, "name=" & Chr(34) & "UseLength" & Chr(34)) > 0 Then
                            Me.PartHold(index).UseLength = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ZNose" & Chr(34)) > 0 Then
                            Me.PartHold(index).ZNose = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Sort" & Chr(34)) > 0 Then
                            Me.PartHold(index).Sort = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CLength" & Chr(34)) > 0 Then
                            Me.PartHold(index).CLength = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CArc" & Chr(34)) > 0 Then
                            Me.PartHold(index).CArc = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CMainArc" & Chr(34)) > 0 Then
                            Me.PartHold(index).CMainArc = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CRadius" & Chr(34)) > 0 Then
                            Me.PartHold(index).CRadius = CDbl(strip_value(strdataline))
                        End If
                        ' ArcInfluence, ArcInfluenceX and ArcInfluenceZ each fill their own field.
                        ' An ArcInfluenceX line does not also overwrite ArcInfluence, because
                        ' after ArcInfluence comes X, not the closing quote.
                        If InStr(strdataline, "name=" & Chr(34) & "ArcInfluence" & Chr(34)) > 0 Then
                            Me.PartHold(index).ArcInfluence = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ArcInfluenceX" & Chr(34)) > 0 Then
                            Me.PartHold(index).ArcInfluenceX = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ArcInfluenceZ" & Chr(34)) > 0 Then
                            Me.PartHold(index).ArcInfluenceZ = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "XInfluence" & Chr(34)) > 0 Then
                            Me.PartHold(index).XInfluence = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "YInfluence" & Chr(34)) > 0 Then
                            Me.PartHold(index).YInfluence = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ZInfluence" & Chr(34)) > 0 Then
                            Me.PartHold(index).ZInfluence = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Sense" & Chr(34)) > 0 Then
                            Me.PartHold(index).Sense = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "UNr" & Chr(34)) > 0 Then
                            Me.PartHold(index).UNr = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CWidth" & Chr(34)) > 0 Then
                            Me.PartHold(index).CWidth = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ZConflict" & Chr(34)) > 0 Then
                            Me.PartHold(index).ZConflict = CDbl(strip_value(strdataline))
                        End If
                        ' ZMin, ZMax and ZConflict are stored as given, like DMMin, DMMax and
                        ' DMConflict above, with no check on how they relate to each other.
                        If InStr(strdataline, "name=" & Chr(34) & "ZMin" & Chr(34)) > 0 Then
                            Me.PartHold(index).ZMin = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ZMax" & Chr(34)) > 0 Then
                            Me.PartHold(index).ZMax = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ClassName" & Chr(34)) > 0 Then
                            Me.PartHold(index).ClassName = strip_value(strdataline)
                        End If
                        ' MaskNr and MasksSubNr go through CInt, so an empty value gives 0 and a
                        ' fractional or non-numeric one follows CInt's conversion rules.
                        If InStr(strdataline, "name=" & Chr(34) & "MaskNr" & Chr(34)) > 0 Then
                            Me.PartHold(index).MaskNr = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "MasksSubNr" & Chr(34)) > 0 Then
                            Me.PartHold(index).MasksSubNr = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Standard" & Chr(34)) > 0 Then
                            Me.PartHold(index).Standard = CBool(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "NonMetric" & Chr(34)) > 0 Then
                            Me.PartHold(index).NonMetric = CBool(strip_value(strdataline))
                        End If
                        ' DINNorm and ISONorm are kept as text, so an empty norm is stored as the
                        ' text 0.
                        If InStr(strdataline, "name=" & Chr(34) & "DINNorm" & Chr(34)) > 0 Then
                            Me.PartHold(index).DINNorm = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ISONorm" & Chr(34)) > 0 Then
                            Me.PartHold(index).ISONorm = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "SpinArc" & Chr(34)) > 0 Then
                            Me.PartHold(index).SpinArc = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "SpinDir" & Chr(34)) > 0 Then
                            Me.PartHold(index).SpinDir = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Clutch" & Chr(34)) > 0 Then
                            Me.PartHold(index).Clutch = CBool(strip_value(strdataline))
                        End If

                        If InStr(strdataline, "name=" & Chr(34) & "Keyword" & Chr(34)) > 0 Then
                            Me.PartHold(index).Keyword = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "AddOn" & Chr(34)) > 0 Then
                            Me.PartHold(index).AddOn = CBool(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Coolent" & Chr(34)) > 0 Then
                            Me.PartHold(index).Coolent = CBool(strip_value(strdataline))
                        End If

                    End If
                    ' PartNG uses the same list of names and the same conversions as PartHold, and
                    ' it also ignores CutDataflg, so a CutData section nested in PartNG writes to
                    ' both records.
                    If PartNGflg = True Then

                        ' As in PartHold, ID here must be numeric text or the load stops.
                        If InStr(strdataline, "name=" & Chr(34) & "ID" & Chr(34)) > 0 Then
                            Me.PartNG(index).ID = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Descript" & Chr(34)) > 0 Then
                            Me.PartNG(index).Descript = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Design" & Chr(34)) > 0 Then
                            Me.PartNG(index).Design = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "DMC" & Chr(34)) > 0 Then
                            Me.PartNG(index).DMC = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "DMNose" & Chr(34)) > 0 Then
                            Me.PartNG(index).DMNose = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "MID" & Chr(34)) > 0 Then
                            Me.PartNG(index).MID = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Length" & Chr(34)) > 0 Then
                            Me.PartNG(index).Length = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "DMConflict" & Chr(34)) > 0 Then
                            Me.PartNG(index).DMConflict = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "DMMin" & Chr(34)) > 0 Then
                            Me.PartNG(index).DMMin = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "DMMax" & Chr(34)) > 0 Then
                            Me.PartNG(index).DMMax = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "MatchM1" & Chr(34)) > 0 Then
                            Me.PartNG(index).MatchM1 = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "MatchMMode1" & Chr(34)) > 0 Then
                            Me.PartNG(index).MatchMMode1 = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "MatchSize1" & Chr(34)) > 0 Then
                            Me.PartNG(index).MatchSize1 = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CFreeArc" & Chr(34)) > 0 Then
                            Me.PartNG(index).CFreeArc = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "NeckDia" & Chr(34)) > 0 Then
                            Me.PartNG(index).NeckDia = CDbl(strip_value(strdataline))
                        End If

                        If InStr(strdataline, "name=" & Chr(34) & "UseLength" & Chr(34)) > 0 Then
                            Me.PartNG(index).UseLength = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ZNose" & Chr(34)) > 0 Then
                            Me.PartNG(index).ZNose = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Sort" & Chr(34)) > 0 Then
                            Me.PartNG(index).Sort = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CLength" & Chr(34)) > 0 Then
                            Me.PartNG(index).CLength = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CArc" & Chr(34)) > 0 Then
                            Me.PartNG(index).CArc = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CMainArc" & Chr(34)) > 0 Then
                            Me.PartNG(index).CMainArc = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CRadius" & Chr(34)) > 0 Then
                            Me.PartNG(index).CRadius = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ArcInfluence" & Chr(34)) > 0 Then
                            Me.PartNG(index).ArcInfluence = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ArcInfluenceX" & Chr(34)) > 0 Then
                            Me.PartNG(index).ArcInfluenceX = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ArcInfluenceZ" & Chr(34)) > 0 Then
                            Me.PartNG(index).ArcInfluenceZ = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "XInfluence" & Chr(34)) > 0 Then
                            Me.PartNG(index).XInfluence = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "YInfluence" & Chr(34)) > 0 Then
                            Me.PartNG(index).YInfluence = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ZInfluence" & Chr(34)) > 0 Then
                            Me.PartNG(index).ZInfluence = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Sense" & Chr(34)) > 0 Then
                            Me.PartNG(index).Sense = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "UNr" & Chr(34)) > 0 Then
                            Me.PartNG(index).UNr = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CWidth" & Chr(34)) > 0 Then
                            Me.PartNG(index).CWidth = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ZConflict" & Chr(34)) > 0 Then
                            Me.PartNG(index).ZConflict = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ZMin" & Chr(34)) > 0 Then
                            Me.PartNG(index).ZMin = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ZMax" & Chr(34)) > 0 Then
                            Me.PartNG(index).ZMax = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ClassName" & Chr(34)) > 0 Then
                            Me.PartNG(index).ClassName = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "MaskNr" & Chr(34)) > 0 Then
                            Me.PartNG(index).MaskNr = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "MasksSubNr" & Chr(34)) > 0 Then
                            Me.PartNG(index).MasksSubNr = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Standard" & Chr(34)) > 0 Then
                            Me.PartNG(index).Standard = CBool(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "NonMetric" & Chr(34)) > 0 Then
                            Me.PartNG(index).NonMetric = CBool(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "DINNorm" & Chr(34)) > 0 Then
                            Me.PartNG(index).DINNorm = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ISONorm" & Chr(34)) > 0 Then
                            Me.PartNG(index).ISONorm = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "SpinArc" & Chr(34)) > 0 Then
                            Me.PartNG(index).SpinArc = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "SpinDir" & Chr(34)) > 0 Then
                            Me.PartNG(index).SpinDir = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Clutch" & Chr(34)) > 0 Then
                            Me.PartNG(index).Clutch = CBool(strip_value(strdataline))
                        End If

                        If InStr(strdataline, "name=" & Chr(34) & "Keyword" & Chr(34)) > 0 Then
                            Me.PartNG(index).Keyword = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "AddOn" & Chr(34)) > 0 Then
                            Me.PartNG(index).AddOn = CBool(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Coolent" & Chr(34)) > 0 Then
                            Me.PartNG(index).Coolent = CBool(strip_value(strdataline))
                        End If

                    End If
                    ' This section is on inside "<PartCut>", except within a CutData section.
                    If PartCutflg = True And CutDataflg = False Then

                        ' These lines fill PartCut only while no CutData section is open. Once
                        ' </CutData> clears that flag, the rest of the PartCut section is read
                        ' here again.
                        If InStr(strdataline, "name=" & Chr(34) & "ID" & Chr(34)) > 0 Then
                            Me.PartCut(index).ID = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Descript" & Chr(34)) > 0 Then
                            Me.PartCut(index).Descript = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Design" & Chr(34)) > 0 Then
                            Me.PartCut(index).Design = strip_value(strdataline)
                        End If
                        ' Because this block is skipped inside CutData, a DMC line there reaches
                        ' only CutData.DMC as text, not PartCut.DMC through CDbl.
                        If InStr(strdataline, "name=" & Chr(34) & "DMC" & Chr(34)) > 0 Then
                            Me.PartCut(index).DMC = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "DMNose" & Chr(34)) > 0 Then
                            Me.PartCut(index).DMNose = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "MID" & Chr(34)) > 0 Then
                            Me.PartCut(index).MID = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Length" & Chr(34)) > 0 Then
                            Me.PartCut(index).Length = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "DMConflict" & Chr(34)) > 0 Then
                            Me.PartCut(index).DMConflict = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "DMMin" & Chr(34)) > 0 Then
                            Me.PartCut(index).DMMin = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "DMMax" & Chr(34)) > 0 Then
                            Me.PartCut(index).DMMax = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "MatchM1" & Chr(34)) > 0 Then
                            Me.PartCut(index).MatchM1 = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "MatchMMode1" & Chr(34)) > 0 Then
                            Me.PartCut(index).MatchMMode1 = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "MatchSize1" & Chr(34)) > 0 Then
                            Me.PartCut(index).MatchSize1 = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CFreeArc" & Chr(34)) > 0 Then
                            Me.PartCut(index).CFreeArc = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "NeckDia" & Chr(34)) > 0 Then
                            Me.PartCut(index).NeckDia = CDbl(strip_value(strdataline))
                        End If

                        If InStr(strdataline, "name=" & Chr(34) & "UseLength" & Chr(34)) > 0 Then
                            Me.PartCut(index).UseLength = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ZNose" & Chr(34)) > 0 Then
                            Me.PartCut(index).ZNose = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Sort" & Chr(34)) > 0 Then
                            Me.PartCut(index).Sort = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CLength" & Chr(34)) > 0 Then
                            Me.PartCut(index).CLength = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CArc" & Chr(34)) > 0 Then
                            Me.PartCut(index).CArc = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CMainArc" & Chr(34)) > 0 Then
                            Me.PartCut(index).CMainArc = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CRadius" & Chr(34)) > 0 Then
                            Me.PartCut(index).CRadius = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ArcInfluence" & Chr(34)) > 0 Then
                            Me.PartCut(index).ArcInfluence = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ArcInfluenceX" & Chr(34)) > 0 Then
                            Me.PartCut(index).ArcInfluenceX = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ArcInfluenceZ" & Chr(34)) > 0 Then
                            Me.PartCut(index).ArcInfluenceZ = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "XInfluence" & Chr(34)) > 0 Then
                            Me.PartCut(index).XInfluence = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "YInfluence" & Chr(34)) > 0 Then
                            Me.PartCut(index).YInfluence = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ZInfluence" & Chr(34)) > 0 Then
                            Me.PartCut(index).ZInfluence = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Sense" & Chr(34)) > 0 Then
                            Me.PartCut(index).Sense = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "UNr" & Chr(34)) > 0 Then
                            Me.PartCut(index).UNr = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "CWidth" & Chr(34)) > 0 Then
                            Me.PartCut(index).CWidth = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ZConflict" & Chr(34)) > 0 Then
                            Me.PartCut(index).ZConflict = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ZMin" & Chr(34)) > 0 Then
                            Me.PartCut(index).ZMin = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ZMax" & Chr(34)) > 0 Then
                            Me.PartCut(index).ZMax = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ClassName" & Chr(34)) > 0 Then
                            Me.PartCut(index).ClassName = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "MaskNr" & Chr(34)) > 0 Then
                            Me.PartCut(index).MaskNr = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "MasksSubNr" & Chr(34)) > 0 Then
                            Me.PartCut(index).MasksSubNr = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Standard" & Chr(34)) > 0 Then
                            Me.PartCut(index).Standard = CBool(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "NonMetric" & Chr(34)) > 0 Then
                            Me.PartCut(index).NonMetric = CBool(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "DINNorm" & Chr(34)) > 0 Then
                            Me.PartCut(index).DINNorm = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "ISONorm" & Chr(34)) > 0 Then
                            Me.PartCut(index).ISONorm = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "SpinArc" & Chr(34)) > 0 Then
                            Me.PartCut(index).SpinArc = CDbl(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "SpinDir" & Chr(34)) > 0 Then
                            Me.PartCut(index).SpinDir = CInt(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Clutch" & Chr(34)) > 0 Then
                            Me.PartCut(index).Clutch = CBool(strip_value(strdataline))
                        End If

                        If InStr(strdataline, "name=" & Chr(34) & "Keyword" & Chr(34)) > 0 Then
                            Me.PartCut(index).Keyword = strip_value(strdataline)
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "AddOn" & Chr(34)) > 0 Then
                            Me.PartCut(index).AddOn = CBool(strip_value(strdataline))
                        End If
                        If InStr(strdataline, "name=" & Chr(34) & "Coolent" & Chr(34)) > 0 Then
                            Me.PartCut(index).Coolent = CBool(strip_value(strdataline))
                        End If

                    End If

                Loop
                ' index advances once per opening-tag line, after the block's closing tag or the
                ' end of the file. After the outer loop it equals the number of block-opening
                ' lines read, which is last_index + 1 unless one line opened more than one block.
                index = index + 1
            End If

        End While
        Finally
            ' The file is closed, and the culture set back, also when a value fails.
            stream_reader.Close()
            Threading.Thread.CurrentThread.CurrentCulture = machine_culture
        End Try

        ' This line is reached only when the whole file has been read. The method returns False
        ' here whatever the content, and every failure leaves as an exception rather than as a
        ' return value.
        Return False
    End Function

    ''' <summary>
    ''' Extracts the text between value=" and the next quote mark on a line, and returns the text 0
    ''' when that text is empty. Only the first value= on the line counts, so a line holding two
    ''' elements gives every matching field the first element's value.
    ''' </summary>
    Private Function strip_value(ByVal inputstr As String) As String
        Dim return_str As String = ""
        ' value= is 6 characters, and +7 also skips the opening quote. In <F name="Nr"
        ' value="12"/>, InStr finds value= at position 14, so Mid starts at 21 and returns 12"/>.
        ' Without value= on the line, InStr gives 0 and the text starts at the line's seventh
        ' character.
        return_str = Mid(inputstr, InStr(inputstr, "value=") + 7)
        ' In 12"/> the first quote is at position 3, so Left keeps 2 characters and returns 12. If
        ' no quote remains, the length is -1, Left throws ArgumentException, and that ends
        ' loadXML.
        return_str = Left(return_str, InStr(return_str, Chr(34)) - 1)
        ' Empty text becomes 0, so the numeric and boolean conversions give 0 and False instead of
        ' failing, and string fields receive the text 0 instead of an empty string.
        If return_str = "" Then
            return_str = "0"
        End If
        Return return_str

    End Function

End Class
