Imports P = pelrito.pelritoMaths.dPT3d

Public Class CoreTests

    ''' <summary>
    ''' Turns WKT text into a fresh point list through WKTtoPTS, so later tests can build rings and
    ''' lines in one call.
    ''' </summary>
    Private Shared Function Pts(sWKT As String) As List(Of P)
        Dim l As New List(Of P)
        pelritoMaths.WKTtoPTS(sWKT, l)
        Return l
    End Function

    <Fact>
    Public Sub JFLFieldsMatchWholeKeysWithoutCase()
        ' The line holds both _FOID and FOID and a key ending in Name. So "foid" must find FOID
        ' whole and without case, not _FOID, and "Name" must not match FieldName. Note's value
        ' keeps its comma and colon.
        Dim sLine As String = "{_CLASS:""Tree"",_FOID:""T1"",FOID:""X"",FieldName:""F"",Note:""a,b:c"",_STYLE:""Blue,3""},"
        Assert.Equal("T1", pelritoUtils.ExtractJSONfield("_FOID", sLine))
        Assert.Equal("X", pelritoUtils.ExtractJSONfield("foid", sLine))
        Assert.Equal("", pelritoUtils.ExtractJSONfield("Name", sLine))
        Assert.Equal("a,b:c", pelritoUtils.ExtractJSONfield("Note", sLine))
        Assert.Equal({"_CLASS", "_FOID", "FOID", "FieldName", "Note", "_STYLE"}, pelritoUtils.ExtractJSONFieldNames(sLine))
        ' Removing the last pair drops its leading comma but keeps the closing "},". Replacing
        ' changes only the value text.
        Assert.Equal("{_CLASS:""Tree"",_FOID:""T1"",FOID:""X"",FieldName:""F"",Note:""a,b:c""},", pelritoUtils.RemoveJSONfield("_STYLE", sLine))
        Assert.Equal("{_CLASS:""Tree"",_FOID:""T1"",FOID:""X"",FieldName:""F"",Note:""a,b:c"",_STYLE:""Gray,3""},", pelritoUtils.ReplaceJSONfield("_STYLE", "Gray,3", sLine))
    End Sub

    <Fact>
    Public Sub ExtractClassListCountsEachClassOnce()
        Dim sWork As String = Reset()
        ' "Tree" and "tree" count as one class, so the expected list is Tree:2 then Wall:1, and
        ' the header line adds no class.
        Dim sJFL As String = Write(sWork & "/job.jfl", ExportHelper.mkJobHeader("J1", "U1"), "{_CLASS:""Tree"",_FOID:""T1""},", "{_CLASS:""Wall"",_FOID:""W1""},", "{_CLASS:""tree"",_FOID:""T2""},")
        Dim l As List(Of ExportHelper.ClassSummaryType) = New ExportHelper().ExtractClassList(sJFL)
        Assert.Equal({"Tree:2", "Wall:1"}, l.Select(Function(c) c.sClass & ":" & c.iCount))
    End Sub

    <Fact>
    Public Sub LoadFormDefinitionMapsFieldTypes()
        Reset()
        ' The first line is the form's own record (Name). The field records follow it.
        Write(pelritoUtils.GetFormFilePath("Survey"), "{Name:""Survey form""},", "{FieldName:""Photo1"",FieldType:""Photo""},", "{FieldName:""Height"",FieldType:""Numeric"",FieldDecimals:""2""},",
              "{FieldName:""Seen"",FieldType:""Date/Time"",Default:""!D""},", "{FieldName:""At"",FieldType:""Date/Time""},", "{FieldName:""Note"",FieldType:""C"",FieldLength:""40""},")
        Dim l As New List(Of ExportHelper.FieldDefEntry)
        Call New ExportHelper().LoadFormDefinition("Survey", l)
        ' Two fields the form doesn't list, _FOID C 32 and _EDITTED C 20, lead the list. Then
        ' Photo maps to C 99, Numeric with FieldDecimals 2 to N 32 2, and Date/Time with Default
        ' "!D" to D 10. Date/Time without a default maps to C 20, and C with FieldLength 40 keeps
        ' length 40.
        Assert.Equal({"_FOID C 32 0", "_EDITTED C 20 0", "Photo1 C 99 0", "Height N 32 2", "Seen D 10 0", "At C 20 0", "Note C 40 0"},
                     l.Select(Function(f) f.sFieldName & " " & f.sFieldType & " " & f.iFieldLength & " " & f.iFieldDecs))
    End Sub

    <Fact>
    Public Sub PhotoOptionsRewriteAndCopyPerMode()
        Dim sWork As String = Reset("EXPORTPHOTO=WITHJOB")
        Write(Library & "/p1.jpg", "jpeg")
        Dim eh As New ExportHelper
        ' Before ReadJPGOptions runs, the name comes back unchanged and no photo is copied.
        Assert.Equal("p1.jpg", eh.ExpandPathToJPG("p1.jpg"))
        Assert.False(File.Exists(sWork & "/p1.jpg"))
        ' With the WITHJOB option read, the name stays relative and the library photo is copied
        ' into the given folder.
        eh.ReadJPGOptions(sWork)
        Assert.Equal("p1.jpg", eh.ExpandPathToJPG("p1.jpg"))
        Assert.True(File.Exists(sWork & "/p1.jpg"))

        Write(Kmatic & "/Settings.txt", "{EXPORTPHOTO:""SPECIFIC"",EXPORTPHOTOPATH:""1""},")
        eh.ReadJPGOptions(sWork)
        ' With SPECIFIC in the settings file, the path becomes the PhotoStore folder under Data,
        ' written with a backslash, and the photo is copied there.
        Assert.Equal(Data & "\PhotoStore\p1.jpg", eh.ExpandPathToJPG("p1.jpg"))
        Assert.True(File.Exists(Data & "/PhotoStore/p1.jpg"))

        Write(Kmatic & "/Settings.txt", "{EXPORTPHOTO:""LIBRARY"",EXPORTPHOTOPATH:""1""},")
        eh.ReadJPGOptions(sWork & "/none")
        ' LIBRARY mode gives the photo's full library path, whatever folder ReadJPGOptions was
        ' given.
        Assert.Equal(Library & "\p1.jpg", eh.ExpandPathToJPG("p1.jpg"))

        eh.SetKMLJPGOptions(sWork)
        ' SetKMLJPGOptions keeps names relative and copies photos into an images subfolder of the
        ' given folder.
        Assert.Equal("p1.jpg", eh.ExpandPathToJPG("p1.jpg"))
        Assert.True(File.Exists(sWork & "/images/p1.jpg"))
    End Sub

    <Fact>
    Public Sub JobHeaderExportFolderAndStyle()
        Dim sWork As String = Reset()
        ' The date is written dd/MM/yyyy with literal slashes and the time HH:mm, both taken at
        ' the moment of the call.
        Assert.Equal("{Name:""J1"",User:""U1"",DateCreated:""" & Date.Now.ToString("dd'/'MM'/'yyyy") & """,TimeCreated:""" & Date.Now.ToString("HH:mm") & """},", ExportHelper.mkJobHeader("J1", "U1"))
        ' With no specified folder the export folder is Exports under Data, and it is created if
        ' absent.
        Assert.Equal(Data & "\Exports", ExportHelper.GetExportFolder())
        Assert.True(Directory.Exists(Data & "/Exports"))
        ' The settings line here has no braces or trailing comma, yet EXPORTSPECIFIEDFOLDER must
        ' still be found and override the default.
        Write(Kmatic & "/Settings.txt", "EXPORTSPECIFIEDFOLDER:""" & sWork & "/out""")
        Assert.Equal(sWork & "/out", ExportHelper.GetExportFolder())

        Write(pelritoUtils.GetFormFilePath("Hedge"), "{FeatureStyling:""Red,2"",MapAnno:""5"",RestyleField:""Kind""},")
        Dim sRestyle As String = "?"
        ' The style is FeatureStyling with MapAnno appended after a comma, giving "Red,2" plus
        ' ",5". RestyleField comes back through the ByRef argument.
        Assert.Equal("Red,2,5", ExportHelper.FindAppropiateStyle("Hedge", sRestyle))
        Assert.Equal("Kind", sRestyle)
        ' A missing form gives "Blue,3" and clears sRestyle. The loop checks that a repeated
        ' lookup for the same missing form gives the same result.
        For i As Integer = 1 To 2
            Assert.Equal("Blue,3", ExportHelper.FindAppropiateStyle("NoFormHere", sRestyle))
            Assert.Equal("", sRestyle)
        Next
        ' The key is written bare and the value in double quotes.
        Assert.Equal("A:""b""", ExportHelper.mkJSONpair("A", "b"))
    End Sub

    <Fact>
    Public Sub PostCodeIsNearestAndRemembersItsFile()
        Dim sWork As String = Reset()
        ' Each row is a quoted postcode, one more column, then x and y.
        Write(sWork & "/a.csv", """AB1 1AA"",x,100,100", """AB1 2BB"",x,5000,5000")
        Write(sWork & "/b.csv", """ZZ9 9ZZ"",x,90000,90000")
        Dim pc As New clsPostCodeFinder(sWork)
        ' From (4900,4900), AB1 2BB at (5000,5000) is about 141 away. The other rows are thousands
        ' away.
        Assert.Equal("AB1 2BB", pc.FindPostCode(4900, 4900))
        ' Near the remembered file's match, the closer entry added elsewhere is not read.
        Write(sWork & "/c.csv", """CC1 1CC"",x,4950,4950")
        Assert.Equal("AB1 2BB", pc.FindPostCode(4950, 4950))
        ' The match is in b.csv, which becomes the remembered file for the next lookup.
        Assert.Equal("ZZ9 9ZZ", pc.FindPostCode(89000, 89000))
        ' A remembered file that holds no lines any more sends the lookup back to the folder.
        Write(sWork & "/b.csv")
        Assert.Equal("CC1 1CC", pc.FindPostCode(4950, 4950))
        ' A file with no lines gives no postcode, whichever way the folder lists it.
        For Each sEmpty As String In {"a", "b"}
            For Each sName As String In {"a", "b"}
                Write(sWork & "/e/" & sName & ".csv", If(sName = sEmpty, {}, {"""EE1 1EE"",x,0,0"}))
            Next
            Assert.Equal("EE1 1EE", New clsPostCodeFinder(sWork & "/e").FindPostCode(1, 1))
        Next
    End Sub

    <Fact>
    Public Sub WKTReadsAndWrites()
        ' asXYZ gives three decimals split by commas, while PTtoWKT writes them split by spaces
        ' inside POINT().
        Dim pt As P = pelritoMaths.WKTtoPT("POINT(1.5 2 3)")
        Assert.Equal("1.500,2.000,3.000", pt.asXYZ)
        Assert.Equal("POINT(1.500 2.000 3.000)", pelritoMaths.PTtoWKT(pt))
        ' For a LINESTRING, WKTtoPT gives the first vertex, so X is 4.
        Assert.Equal(4, pelritoMaths.WKTtoPT("LINESTRING(4 5 6,7 8 9)").X)
        ' An unknown geometry keyword gives Nothing.
        Assert.Null(pelritoMaths.WKTtoPT("CIRCLE(1 1)"))
        Dim l As List(Of P) = Pts("LINESTRING(0 0,1 2 3)")
        ' The vertex "0 0" has no Z, and it is written with Z as 0.000.
        Assert.Equal("LINESTRING(0.000 0.000 0.000,1.000 2.000 3.000)", pelritoMaths.PolyLinetoWKT(l, False))
        ' To2D drops each vertex's third value and rewrites the rest to three decimals.
        Assert.Equal("POLYGON(0.000 0.000,1.000 2.000)", pelritoMaths.To2D("POLYGON(0 0 0,1 2 3)"))
        Assert.Equal("POINT(1 2.000)", pelritoMaths.To2D("POINT(1 2 3)"))
        Assert.Equal(0, pelritoMaths.WKTtoPTS("POINT(1 2)", l))
        Assert.Equal(3, New P("POINT(1 2 3)").Z)
    End Sub

    <Fact>
    Public Sub MeasuresOfPointsAndRings()
        ' The ring runs (0,0), (0,2), (2,2), (2,0), which is clockwise.
        Dim sq As List(Of P) = Pts("POLYGON(0 0,0 2,2 2,2 0)")
        Assert.Equal(5, pelritoMaths.GetDist(0, 0, 3, 4))
        Assert.Equal(13, pelritoMaths.GetDist3d(0, 0, 0, 3, 4, 12))
        ' The bearing to (1,-1) is 3π/4, that is 135°, measured clockwise from the +y direction.
        Assert.Equal(3 * Math.PI / 4, pelritoMaths.GetBearing(0, 0, 1, -1), 9)
        ' For the clockwise ring the signed area is -4, while the WKT form below reports the plain
        ' area 4.
        Assert.Equal(-4, pelritoMaths.CalcTotalArea(sq))
        Assert.Equal(4, pelritoMaths.CalcTotalAreaFromWkt("POLYGON(0 0,0 2,2 2,2 0)"))
        ' The polygon's length 8 includes the closing edge from (2,0) back to (0,0). The same
        ' vertices as a LINESTRING give 6.
        Assert.Equal(8, pelritoMaths.CalcTotalLengthFromWkt("POLYGON(0 0,0 2,2 2,2 0)"))
        Assert.Equal(6, pelritoMaths.CalcTotalLengthFromWkt("LINESTRING(0 0,0 2,2 2,2 0)"))
        Assert.Equal("1.000,1.000", pelritoMaths.PolyCentre(sq).asXY)
        Dim r As pelritoMaths.dRECT3d = pelritoMaths.GetNodeListRectangle(sq)
        Dim u As pelritoMaths.dRECT3d = pelritoMaths.GetRectUnion(r, New pelritoMaths.dRECT3d(New P(-1, 1, 0), New P(1, 5, 0)))
        ' The square's box is (0,0)-(2,2). Its union with (-1,1)-(1,5) takes each smallest and
        ' largest coordinate, giving (-1,0)-(2,5).
        Assert.Equal("0.000,0.000 2.000,2.000 -1.000,0.000 2.000,5.000", r.pLL.asXY & " " & r.pUR.asXY & " " & u.pLL.asXY & " " & u.pUR.asXY)
        ' (2,2) is the nearest vertex, and the very list element is expected back, not a copy.
        Assert.Same(sq(2), pelritoMaths.FindClosestNode(sq, New P(1.9, 1.8, 0)))
    End Sub

    <Fact>
    Public Sub SurveyGrids()
        Assert.Equal(1 + 73 * 2, Pts(pelritoMaths.ConvertGeomtoGridCircles("LINESTRING(0 0,1 1)", 2, 5)).Count)
        Dim grid As List(Of P) = Pts(pelritoMaths.ConvertGeomtoGrid("LINESTRING(0 0,0 10)", 2, 3, 10, 0))
        ' Base edge, 4 column lines of 3 points and a step back each, back to base, 2 rows of 3.
        Assert.Equal(3 + 4 * 4 + 1 + 2 * 3, grid.Count)
        Assert.Equal("-30.000,0.000", grid(3 + 3 * 4 + 3).asXY)
        ' A line of one vertex comes back unchanged.
        Assert.Equal("LINESTRING(5 5)", pelritoMaths.ConvertGeomtoGrid("LINESTRING(5 5)", 2, 3, 10, 0))
    End Sub

    <Fact>
    Public Sub PointInPolygonHitsAndMisses()
        Dim sWork As String = Reset()
        ' The ring is a 10 by 10 square with a notch cut down from the top edge to (6,4). At y=8
        ' the notch spans x from 2 to about 8.67, so (5,8) lies outside the ring.
        Dim ring As List(Of P) = Pts("POLYGON(0 0,10 0,10 10,6 4,0 10)")
        Assert.True(pelritoMaths.PointInActualPolygon(New P(5, 2, 0), ring))
        Assert.False(pelritoMaths.PointInActualPolygon(New P(5, 8, 0), ring))
        Assert.False(pelritoMaths.PointInActualPolygon(New P(11, 2, 0), ring))
        ' Each record carries an _EXTENTS box and a _GEOM ring.
        Write(sWork & "/Zones.JFL", "{_CLASS:""Zone"",_FOID:""Z1"",_EXTENTS:""RECTANGLE(0 0,10 10)"",_GEOM:""POLYGON(0 0,10 0,10 10,6 4,0 10)""},",
              "{_CLASS:""Zone"",_FOID:""Z2"",_EXTENTS:""RECTANGLE(20 20,30 30)"",_GEOM:""POLYGON(20 20,30 20,30 30,20 30)""},")
        Assert.Contains("Z1", pelritoMaths.PointInPolygon(sWork & "/Zones.JFL", New P(5, 2, 0)))
        ' The point (5,8) is inside Z1's extents but in the notch, so no record matches.
        Assert.Equal("", pelritoMaths.PointInPolygon(sWork & "/Zones.JFL", New P(5, 8, 0)))
        ' Each index line names a JFL file beside it (here Zones.JFL) and a box.
        Dim sIndex As String = Write(sWork & "/zones.inx", "Zones,0,0,40,40", "Other,100,100,140,140")
        ' (25,25) falls in the Zones box and inside Z2, whose whole record line is returned.
        Assert.StartsWith("{_CLASS:""Zone"",_FOID:""Z2""", pelritoMaths.PointInPolygonGroup(sIndex, New P(25, 25, 0)))
        ' (50,25) lies in no listed box, so the result is empty.
        Assert.Equal("", pelritoMaths.PointInPolygonGroup(sIndex, New P(50, 25, 0)))
    End Sub

    <Fact>
    Public Sub ChainageAndOffsetAlongALine()
        Dim line As List(Of P) = Pts("LINESTRING(0 0,0 10,10 10)")
        Dim dChn, dOff As Double
        ' The foot of (2,5) on the first segment is (0,5), giving chainage 5. The point lies 2 to
        ' the right of the line's direction, giving offset 2.
        Assert.True(pelritoMaths.CalcChainageDownLine(line, New P(2, 5, 0), dChn, dOff))
        Assert.Equal({5.0, 2.0}, {Math.Round(dChn, 6), Math.Round(dOff, 6)})
        ' Beyond the corner no segment holds the foot: the nearest vertex is taken.
        Assert.True(pelritoMaths.CalcChainageDownLine(line, New P(-3, 14, 0), dChn, dOff))
        ' The corner (0,10) is taken as the foot, giving chainage 10. The offset is the distance
        ' √(3²+4²) = 5.
        Assert.Equal({10.0, 5.0}, {Math.Round(dChn, 6), Math.Round(dOff, 6)})
        ' Chainage 4 gives (0,4) on the first segment, and offset 3 to the right moves it to
        ' (3,4).
        Assert.Equal("3.000,4.000", pelritoMaths.CalcXYDownLine(line, 4, 3).asXY)
        ' Chainage 23 is 3 past the line's length of 20, so the last segment is extended to
        ' (13,10).
        Assert.Equal("13.000,10.000", pelritoMaths.CalcXYDownLine(line, 23, 0).asXY)
        ' Half of the length 20 is chainage 10, which is the corner.
        Assert.Equal("0.000,10.000", pelritoMaths.PolyLineMidPoint(line).asXY)
    End Sub

    <Fact>
    Public Sub ParallelLineMeetsAtCorners()
        Dim newLine As New List(Of P)
        Assert.True(pelritoMaths.ApplyOffset(Pts("LINESTRING(0 0,0 10,10 10)"), 1, newLine))
        ' Both segments move 1 to the right, to x=1 and y=9, and they are joined where they meet
        ' at (1,9).
        Assert.Equal({"1.000,0.000", "1.000,9.000", "10.000,9.000"}, newLine.Select(Function(p) p.asXY))
        ' A single vertex has no segment to offset, so the call returns False.
        Assert.False(pelritoMaths.ApplyOffset(Pts("LINESTRING(0 0)"), 1, newLine))
    End Sub
End Class
