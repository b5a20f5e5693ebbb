' Replacement for the DXF-to-GEO converter that the profile readers start as
' "WT-DXF2GEOApp.exe -d file.dxf -g file.dxf.GEO". It reads the LINE and ARC entities of the DXF's
' ENTITIES section and writes a block of lines for each one, ending in the entity's layer as ISCUT
' and ENDEntity. The readers match lines with InStr, so PMIDX and PMIDY come before MIDX and MIDY.
Imports System.Globalization
Imports System.IO

Module DXF2GEO

    Function Main(args As String()) As Integer
        Dim dxf_file = ""
        Dim geo_file = ""
        For i = 0 To args.Length - 2
            If args(i) = "-d" Then dxf_file = args(i + 1)
            If args(i) = "-g" Then geo_file = args(i + 1)
        Next
        If dxf_file = "" Or geo_file = "" OrElse Not File.Exists(dxf_file) Then
            Console.WriteLine("Usage: WT-DXF2GEOApp -d FILE.dxf -g FILE.GEO, with an existing DXF file")
            Return 1
        End If

        ' A DXF is a list of group-code / value line pairs; an entity starts at code 0 and its
        ' codes follow it.
        Dim dxf = File.ReadAllLines(dxf_file)
        Dim geo As New List(Of String)
        Dim in_entities = False
        Dim entity_type = ""
        Dim entity As Dictionary(Of String, Double) = Nothing
        Dim layer = ""
        For i = 0 To dxf.Length - 2 Step 2
            Dim code = dxf(i).Trim()
            Dim value = dxf(i + 1).Trim()
            If code = "0" Then
                If entity IsNot Nothing Then WriteEntity(geo, entity_type, entity, layer)
                entity = Nothing
                If value = "ENDSEC" Then in_entities = False
                If in_entities And (value = "LINE" Or value = "ARC") Then
                    entity_type = value
                    entity = New Dictionary(Of String, Double)
                    layer = "0"
                End If
            ElseIf code = "2" And value = "ENTITIES" Then
                in_entities = True
            ElseIf entity IsNot Nothing And code = "8" Then
                layer = value
            ElseIf entity IsNot Nothing Then
                entity(code) = Val(value)
            End If
        Next

        File.WriteAllLines(geo_file, geo)
        Return 0
    End Function

    Private Sub WriteEntity(geo As List(Of String), entity_type As String, entity As Dictionary(Of String, Double), layer As String)
        Dim Coordinate = Function(code As String) If(entity.ContainsKey(code), entity(code), 0.0)
        If entity_type = "LINE" Then
            geo.Add("TYPE=1")
            geo.Add("P1X=" + Number(Coordinate("10")))
            geo.Add("P1Y=" + Number(Coordinate("20")))
            geo.Add("P2X=" + Number(Coordinate("11")))
            geo.Add("P2Y=" + Number(Coordinate("21")))
        Else
            ' Angles are in degrees, counter-clockwise from the start angle to the end angle.
            Dim cx = Coordinate("10")
            Dim cy = Coordinate("20")
            Dim radius = Coordinate("40")
            Dim start_angle = Coordinate("50") * Math.PI / 180
            Dim end_angle = Coordinate("51") * Math.PI / 180
            If end_angle < start_angle Then end_angle += 2 * Math.PI
            Dim mid_angle = (start_angle + end_angle) / 2
            geo.Add("TYPE=2")
            geo.Add("P1X=" + Number(cx + radius * Math.Cos(start_angle)))
            geo.Add("P1Y=" + Number(cy + radius * Math.Sin(start_angle)))
            geo.Add("P2X=" + Number(cx + radius * Math.Cos(end_angle)))
            geo.Add("P2Y=" + Number(cy + radius * Math.Sin(end_angle)))
            geo.Add("PMIDX=" + Number(cx + radius * Math.Cos(mid_angle)))
            geo.Add("PMIDY=" + Number(cy + radius * Math.Sin(mid_angle)))
            geo.Add("MIDX=" + Number(cx))
            geo.Add("MIDY=" + Number(cy))
            geo.Add("RAD=" + Number(radius))
        End If
        geo.Add("ISCUT=" + layer)
        geo.Add("ENDEntity")
    End Sub

    ' "." as the decimal separator whatever the locale, as the readers use Val.
    Private Function Number(value As Double) As String
        Return Math.Round(value, 6).ToString(CultureInfo.InvariantCulture)
    End Function

End Module
