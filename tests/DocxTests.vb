Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing

Public Class DocxTests

    Private Const TreeT1 As String = "{_CLASS:""Tree"",_FOID:""A-B-T1"",_GEOM:""POINT(1 2 3)"",Height:""5"",Species:""Oak"",Photo:""p1.jpg""},"
    Private Const TreeT2 As String = "{_CLASS:""Tree"",_FOID:""A-B-T2"",_GEOM:""POINT(5000 5000 0)"",Height:""7"",Species:""Ash"",Photo:""p1.jpg""},"

    ''' <summary>
    ''' Writes the shared photo and the Tree template, then a job holding a header, one Tree record
    ''' and one Wall record, and returns the job's path; no Wall template is made here.
    ''' </summary>
    Private Function TreeJob(sWork As String) As String
        Write(Library & "/p1.jpg", "jpeg")
        ' The "¦" puts {Hei and ght} into separate runs, so the "Height: 5" assertion shows that a
        ' placeholder is still filled when it is split across runs.
        MakeDocx(Forms & "/Templates/Tree.docx", "Tree {FOID} at {X} {Y} {Z}", "Height: {Hei¦ght}", "{IMAGE:Photo:2}", "|Species|{Species}|")
        Return Write(sWork & "/job.jfl", ExportHelper.mkJobHeader("J1", "U1"), TreeT1, "{_CLASS:""Wall"",_FOID:""W1"",_GEOM:""POINT(0 0 0)""},")
    End Function

    <Fact>
    Public Sub OneDocumentPerRecordFromItsTemplate()
        ' Settings land in Settings.txt as KEY:"value" lines; Feature+ names each document
        ' class_FOID, as Tree_A-B-T1.docx shows.
        Dim sWork As String = Reset("EXPORTPHOTO=WITHJOB", "DOCXFILENAMEFIELD=Feature+")
        Dim sJFL As String = TreeJob(sWork)
        Assert.True(New clsJFLtoDOCX().ConvertJFLtoDOCX(sJFL, sWork & "/out.docx", False))
        ' Only the Tree record yields a document, since the Wall has no template.
        Assert.Equal({"Tree_A-B-T1.docx"}, Directory.GetFiles(sWork & "/out_Files", "*.docx").Select(Function(f) Path.GetFileName(f)))
        Dim sDoc As String = sWork & "/out_Files/Tree_A-B-T1.docx"
        ' Coordinates print with three decimals (1 becomes 1.000). The empty line is the image
        ' paragraph, which has no text once the picture replaces {IMAGE:Photo:2}. The table row
        ' reads as its cells joined by "|".
        Assert.Equal("Tree A-B-T1 at 1.000 2.000 3.000" & vbLf & "Height: 5" & vbLf & vbLf & "Species|Oak", DocText(sDoc))
        ' Scale 2 gives 128x96 points, twice the 64x48 that scale 1 gives in the master test.
        Assert.Equal({"128x96"}, Images(sDoc))
        ' EXPORTPHOTO=WITHJOB copies the photo into the output folder beside the documents.
        Assert.True(File.Exists(sWork & "/out_Files/p1.jpg"))

        ' Rewriting Settings.txt drops the earlier settings; now the Species value names the file,
        ' so the Tree record gives Oak.rtf.
        Write(Kmatic & "/Settings.txt", "DOCXFILENAMEFIELD:""Species""")
        ' An .rtf target turns the same .docx template into RTF, with paragraphs ending in \par
        ' and table cells in \cell.
        Call New clsJFLtoDOCX().ConvertJFLtoDOCX(sJFL, sWork & "/out.rtf", False)
        Dim sRtf As String = File.ReadAllText(sWork & "/out_Files/Oak.rtf")
        Assert.StartsWith("{\rtf1", sRtf)
        Assert.Contains("Height: 5\par", sRtf)
        Assert.Contains("Species\cell\pard\intbl Oak\cell\row", sRtf)
    End Sub

    <Fact>
    Public Sub MasterTemplateCompilesPartsWithPhotosAndPostcodes()
        ' With no settings, a MasterTemplate.docx makes the run compile every record into one
        ' Complete.docx.
        Dim sWork As String = Reset()
        ' Called only for the photo it writes; its job file is replaced below, and Tree.docx is
        ' overwritten on the next line.
        TreeJob(sWork)
        MakeDocx(Forms & "/Templates/Tree.docx", "{FOID} {POSTCODE}", "{IMAGE:Photo:1}")
        MakeDocx(Forms & "/Templates/MasterTemplate.docx", "Survey report")
        ' T1 at 1,2 is nearest the 0,0 of the first row and gets AB1 1AA, while T2 sits exactly on
        ' the second row's 5000,5000.
        Write(Data & "/PostCodes/a.csv", """AB1 1AA"",x,0,0", """AB1 2BB"",x,5000,5000")
        Dim sJFL As String = Write(sWork & "/job.jfl", TreeT1, TreeT2)
        Call New clsJFLtoDOCX().ConvertJFLtoDOCX(sJFL, sWork & "/out.docx", False)
        Assert.Equal({"Complete.docx"}, Directory.GetFiles(sWork & "/out_Files", "*.docx").Select(Function(f) Path.GetFileName(f)))
        Dim sDoc As String = sWork & "/out_Files/Complete.docx"
        ' The master's text comes first, then each record's part, T2 before T1 here; the empty
        ' line after each part is its image paragraph.
        Assert.Equal("Survey report" & vbLf & "A-B-T2 AB1 2BB" & vbLf & vbLf & "A-B-T1 AB1 1AA" & vbLf, DocText(sDoc))
        ' Both parts keep their picture, at scale 1.
        Assert.Equal({"64x48", "64x48"}, Images(sDoc))
    End Sub

    <Fact>
    Public Sub LineWalkingCompilesAppendicesByNamePrefix()
        ' DXFLINEWALKING=1 groups records by class into appendices, each headed "Appendix - " and
        ' the class name.
        Dim sWork As String = Reset("DXFLINEWALKING=1", "DOCXFILENAMEFIELD=Feature+")
        ' {FOID} prints T1 for A-B-T1 here.
        MakeDocx(Forms & "/Templates/Tree.docx", "Tree {FOID}")
        ' The trailing empty paragraph shows that a template's own blank lines carry into its
        ' appendix.
        MakeDocx(Forms & "/Templates/Wall.docx", "Wall {FOID}", "")
        MakeDocx(Forms & "/Templates/MasterTemplate.docx", "Line walk")
        Using doc As WordprocessingDocument = WordprocessingDocument.Open(Forms & "/Templates/MasterTemplate.docx", True)
            ' The master now ends in page size and margins that the section breaks must copy; the
            ' change is saved when the Using block disposes the document.
            doc.MainDocumentPart.Document.Body.AppendChild(New W.SectionProperties(New W.PageSize With {.Width = 11906UI, .Height = 16838UI}, New W.PageMargin With {.Top = 720, .Bottom = 720, .Left = 900UI, .Right = 900UI}))
        End Using
        ' The Wall lies between the two Trees in the job, yet both Trees share one appendix ahead
        ' of it; the Wall record has no _GEOM.
        Dim sJFL As String = Write(sWork & "/job.jfl", TreeT1, "{_CLASS:""Wall"",_FOID:""A-B-W1""},", TreeT2)
        Call New clsJFLtoDOCX().ConvertJFLtoDOCX(sJFL, sWork & "/out.docx", False)
        ' A section break is a paragraph of its own, and the new section starts with an empty one;
        ' the master's own section properties close the body.
        Assert.Equal({"Line walkAppendix - Tree", "Tree T1", "", "", "Tree T2", "", "Appendix - Wall", "Wall W1", "", "", ""},
                     DocText(sWork & "/out_Files/Complete.docx").Split(CChar(vbLf)))
        ' Every section break keeps the master's page size and margins.
        Using doc As WordprocessingDocument = WordprocessingDocument.Open(sWork & "/out_Files/Complete.docx", False)
            ' Only paragraph-level section properties are counted, which leaves out the master's
            ' closing body-level one; three records give three breaks, each compared as XML text,
            ' attribute order included.
            Assert.Equal(Enumerable.Repeat("<w:sectPr xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:type w:val=""nextPage"" /><w:pgSz w:w=""11906"" w:h=""16838"" /><w:pgMar w:top=""720"" w:right=""900"" w:bottom=""720"" w:left=""900"" /></w:sectPr>", 3),
                         doc.MainDocumentPart.Document.Body.Descendants(Of W.ParagraphProperties).Select(Function(p) p.SectionProperties?.OuterXml).Where(Function(x) x IsNot Nothing))
        End Using
    End Sub

    <Fact>
    Public Sub SummaryTemplatesGiveTableReports()
        Dim sWork As String = Reset()
        ' The second table row holds placeholder cells that the data rows replace, while the
        ' heading row stays.
        MakeDocx(Forms & "/Templates/DepthOfCoverExceptionReport.docx", "|X|Y|Level|Depth|Id|Map|", "|x|y|l|d|i|m|")
        MakeDocx(Forms & "/Templates/MarkerPostSummary.docx", "|What|CP|M4|AMP|Other|", "|w|a|b|c|d|")
        MakeDocx(Forms & "/Templates/MissingMarkerPostSummary.docx", "|X|Y|Class|Id|Map|", "|x|y|c|i|m|")
        ' Depth 0.75 comes out as a Warning, 0.5 as an Alert, and 0.9 is not listed.
        Dim sJFL As String = Write(sWork & "/job.jfl",
            "{_CLASS:""RD8K"",_FOID:""A-B-1"",_GEOM:""POINT(1 2 0)"",Depth:""0.75"",StripMapNo:""7""},",
            "{_CLASS:""RD8K"",_FOID:""A-B-2"",_GEOM:""POINT(3 4 0)"",Depth:""0.5"",StripMapNo:""7""},",
            "{_CLASS:""RD8K"",_FOID:""A-B-3"",_GEOM:""POINT(5 6 0)"",Depth:""0.9""},",
            "{_CLASS:""MarkerPostCP"",_FOID:""A-B-4"",_GEOM:""POINT(7 8 0)"",Present:""No"",StripMapNo:""8""},",
            "{_CLASS:""MarkerPostM4"",_FOID:""A-B-5"",_GEOM:""POINT(9 9 0)"",PostCondition:""Poor"",PlateCondition:""Poor""},")
        Call New clsJFLtoDOCX().ConvertJFLtoDOCX(sJFL, sWork & "/out.docx", False)
        ' X and Y print with one decimal, Id is the FOID's last part (A-B-1 gives 1), Map is
        ' StripMapNo, and each report gains a closing "This file has been updated" paragraph.
        Assert.Equal("X|Y|Level|Depth|Id|Map" & vbLf & "1.0|2.0|Warning|0.75|1|7" & vbLf & "3.0|4.0|Alert|0.5|2|7" & vbLf & "This file has been updated",
                     DocText(sWork & "/out_Files/DepthOfCoverExceptionReport.docx"))
        ' Only the CP post whose Present is No is listed as missing.
        Assert.Equal("X|Y|Class|Id|Map" & vbLf & "7.0|8.0|MarkerPostCP|4|8" & vbLf & "This file has been updated",
                     DocText(sWork & "/out_Files/MissingMarkerPostSummary.docx"))
        ' Counts go by post-type column: the CP post counts as missing, while the M4 post, poor in
        ' both post and plate, counts once as requiring action and once in the total.
        Assert.Equal({"What|CP|M4|AMP|Other", "Post Missing|1|0|0|0", "Poor Post Condition|0|1|0|0", "Poor Post Verticality|0|0|0|0", "Poor Post Visibility|0|0|0|0",
                      "Poor Plate Condition|0|1|0|0", "Total Requiring Action|0|1|0|0", "Total Number of Posts|0|1|0|0", "This file has been updated"},
                     DocText(sWork & "/out_Files/MarkerPostSummary.docx").Split(CChar(vbLf)))
    End Sub

    <Fact>
    Public Sub TitleBlockFromPrintTemplate()
        Dim sWork As String = Reset()
        ' The title-block template is Print.docx in the Resources folder, and its map picture
        ' comes from Print.JPG in the temp folder.
        MakeDocx(Kmatic & "/Resources/Print.docx", "Job {JOBLOADED} from {FIRSTPOINT} to {LASTPOINT} at {X} {Y}", "{IMAGE:MapJPG:1}")
        Write(pelritoUtils.GetTempFolder() & "/Print.JPG", "jpeg")
        ' T1 has a line and the later edit, T2 a point and the earlier edit.
        Dim sJFL As String = Write(sWork & "/Job9.jfl", "{_CLASS:""Tree"",_FOID:""T1"",_GEOM:""LINESTRING(0 0,1 1)"",_EDITTED:""02/03/2026 10:00:00""},",
                                   "{_CLASS:""Tree"",_FOID:""T2"",_GEOM:""POINT(4 5 6)"",_EDITTED:""01/03/2026 09:30:00""},")
        Assert.True(New clsJFLtoDOCX().ProduceTitleBlock(sWork & "/title.docx", sJFL))
        ' JOBLOADED is the job file's name without extension; FIRSTPOINT and LASTPOINT are the
        ' earliest and latest _EDITTED values, so T2's comes first; X and Y match T2's point.
        Assert.Equal("Job Job9 from 01/03/2026 09:30:00 to 02/03/2026 10:00:00 at 4.000 5.000" & vbLf, DocText(sWork & "/title.docx"))
        ' The map picture is 56x56 points at scale 1.
        Assert.Equal({"56x56"}, Images(sWork & "/title.docx"))
    End Sub
End Class
