' Turns a file of one-JSON-record-per-line data into Word documents. ConvertJFLtoDOCX picks a
' template for each record by its _CLASS value. It fills the template's {field} placeholders
' through UpDateParagraphText and writes one document per record into a "_Files" folder. It can
' then merge those documents into Complete.docx in ordered or line-walking mode, and it ends by
' building summary tables from the same input. _sSource, _gLineWalking and _myPostCoder are set by
' ConvertJFLtoDOCX before any template is filled, and the filling code reads all three. Images are
' either embedded at once or left as <LINK|file|scale|> markers that ReplaceLinkWithImage turns
' into pictures during the merge.
Option Explicit On

Imports Docs
Imports System.IO

Public Class clsJFLtoDOCX
    Private _myExportHelper As New ExportHelper
    ''' <summary>
    ''' Stays Nothing unless ConvertJFLtoDOCX finds a master template and a postcode data folder;
    ''' LookUpPostcode returns "" while it is Nothing.
    ''' </summary>
    Private _myPostCoder As clsPostCodeFinder
    ''' <summary>
    ''' Set True when the DXFLINEWALKING setting is "1". It shortens {FOID} values and selects the
    ''' line-walking merge, and it is never set back to False, so it lasts for the life of the
    ''' instance.
    ''' </summary>
    Private _gLineWalking As Boolean
    ''' <summary>
    ''' Path of the input file being converted; its folder is the second place searched for {IMAGE}
    ''' files.
    ''' </summary>
    Private _sSource As String

    Sub New()
        _gLineWalking = False
        _sSource = ""
    End Sub

    ''' <summary>
    ''' Checks that sPath resolves to a location under sBase. A separator is appended to the base so
    ''' that "C:\Lib" does not match "C:\Library\x.jpg" while "C:\Lib\x.jpg" does. An empty base
    ''' means the current directory, and any path error gives False.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal sBase As String, ByVal sPath As String) As Boolean
        Try
            If sBase = "" Then sBase = "."
            Dim sFullBase As String = Path.GetFullPath(sBase).TrimEnd("\"c, "/"c) & Path.DirectorySeparatorChar
            Dim sFull As String = Path.GetFullPath(sPath)
            Return sFull.StartsWith(sFullBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns X, Y or Z of a POINT geometry formatted to three decimals (for example 412345.5
    ''' becomes "412345.500"), and "" for any other geometry or field name.
    ''' </summary>
    Private Shared Function GetFromGeomtry(ByVal sFieldName As String, ByVal sGEOM As String)
        Dim Pt As New pelritoMaths.dPT3d

        If sGEOM.StartsWith("POINT") Then
            Pt = pelritoMaths.WKTtoPT(sGEOM)
            If sFieldName = "X" Then Return Pt.X.ToString("0.000")
            If sFieldName = "Y" Then Return Pt.Y.ToString("0.000")
            If sFieldName = "Z" Then Return Pt.Z.ToString("0.000")
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Turns a deferred "&lt;LINK|file|scale|&gt;" marker paragraph into the picture. The file is
    ''' the field after the first bar, and the scale is the next field. Every link gets a 64x48 base
    ''' size, so a scale of 4 gives 256x192. The marker text is cleared only when the file exists;
    ''' otherwise the marker stays in the document.
    ''' </summary>
    Private Sub ReplaceLinkWithImage(ByVal Par As Word.Paragraph)
        Dim sText As String = Par.Text
        If Not sText.StartsWith("<LINK|") Then Exit Sub

        Dim sPhoto As String = pelritoUtils.getCSVField(1, sText, "|")

        If System.IO.File.Exists(sPhoto) Then
            Dim iMG As Word.Image = Par.InsertImage(sPhoto)
            Dim Scale As Double = pelritoUtils.getCSVFieldN(2, sText, "|")

            iMG.DesiredWidth = 64 * Scale
            iMG.DesiredHeight = 48 * Scale

            Par.Textruns(0).Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Looks up a postcode for the X/Y of the record's geometry, or gives "" when no postcode
    ''' finder was created.
    ''' </summary>
    Private Function LookUpPostcode(ByVal sGEOM As String) As String
        If _myPostCoder Is Nothing Then Return ""
        Dim Pt As pelritoMaths.dPT3d = pelritoMaths.WKTtoPT(sGEOM)
        Return _myPostCoder.FindPostCode(Pt.X, Pt.Y)
    End Function

    ''' <summary>
    ''' Replaces the {field} placeholders in one paragraph with values from the JSON record. Only
    ''' the first text run is kept, so the rewritten text takes that run's formatting. A paragraph
    ''' holding {IMAGE...} becomes an image (or a LINK marker), and any other text in it is dropped.
    ''' bPageBreakNeeded is set only when an image is embedded.
    ''' </summary>
    Private Sub UpDateParagraphText(ByVal Par As Word.Paragraph, ByVal sJSON As String, ByVal bProcessImages As Boolean, ByRef bPageBreakNeeded As Boolean)
        Dim bBordered As Boolean
        Dim sText As String = Par.Text
        Dim Scale As Double = 4
        Dim iRecursive As Integer = 0

        If Not sText.Contains("{") Then Exit Sub

        Debug.Print(sText)
        ' Par.Text was read above, so the full text survives dropping the extra runs.
        While Par.Textruns.Count > 1
            Par.Textruns.RemoveAt(1)
        End While

        ' Form is "{IMAGE:field:scale}". The second colon-separated part names the JSON field that
        ' holds the file name, and the third part is the scale.
        If sText.Contains("{IMAGE") Then
            Dim baseW As Integer = 64
            Dim baseH As Integer = 48
            Dim sField As String = pelritoUtils.getCSVField(1, sText, ":").Trim
            Dim sLibrary As String = pelritoUtils.GetMyDaldarixDesktopImageLibraryFolder()
            Dim sFile As String = sLibrary & "\" & pelritoUtils.ExtractJSONfield(sField, sJSON)
            ' The image is first looked for in the image library, then in the folder of the input
            ' file. Either path is discarded if it resolves outside its folder.
            If Not IsInsideFolder(sLibrary, sFile) Then sFile = ""
            If Not System.IO.File.Exists(sFile) And _sSource <> "" Then
                Dim sSourceFolder As String = System.IO.Path.GetDirectoryName(_sSource)
                sFile = sSourceFolder & "\" & pelritoUtils.ExtractJSONfield(sField, sJSON)
                If Not IsInsideFolder(sSourceFolder, sFile) Then sFile = ""
            End If
            ' MapJPG ignores the record's value and always uses Print.JPG in the temp folder, with
            ' a square 56x56 base.
            If sField = "MapJPG" Then
                sFile = pelritoUtils.GetTempFolder() & "\Print.JPG"
                baseW = 56
                baseH = 56
            End If
            If System.IO.File.Exists(sFile) Then
                ' Size is the base times the scale, so with scale 4 an ordinary image becomes
                ' 256x192 and the map becomes 224x224.
                Scale = pelritoUtils.getCSVFieldN(2, sText, ":")
                If bProcessImages Then
                    Dim iMG As Word.Image
                    iMG = Par.InsertImage(sFile)
                    iMG.DesiredWidth = baseW * Scale
                    iMG.DesiredHeight = baseH * Scale
                    If bBordered Then
                        iMG.Borders.Top = New Word.Border(2, Drawing.Color.Yellow)
                        iMG.Borders.Bottom = New Word.Border(2, Drawing.Color.Yellow)
                    End If
                    Par.Textruns(0).Text = ""
                    bPageBreakNeeded = True
                Else
                    Par.Textruns(0).Text = "<LINK|" & sFile & "|" & Scale & "|>"
                End If
            End If
            sText = ""
            iRecursive = 0
        Else
            ' Each pass replaces the first {...} pair with its value. The loop stops when an
            ' opening brace has no closing brace after it, so "{abc" is left as it is.
            While True
                Dim iStartBrace As Integer = sText.IndexOf("{")
                Dim iEndBrace As Integer = sText.IndexOf("}", iStartBrace + 1)
                If iStartBrace = -1 Or iEndBrace = -1 Then Exit While

                Dim sField As String = sText.Substring(iStartBrace + 1, iEndBrace - iStartBrace - 1)
                Dim sValue As String = pelritoUtils.ExtractJSONfield(sField, sJSON)

                ' X, Y and Z are taken from the _GEOM point, not from fields of those names. For
                ' example, "{X}" with a point at X=1.5 becomes "1.500".
                If sField = "X" Or sField = "Y" Or sField = "Z" Then
                    sValue = GetFromGeomtry(sField, pelritoUtils.ExtractJSONfield("_GEOM", sJSON))
                End If
                ' {FOID} reads _FOID. In line-walking mode only the third dash-separated part is
                ' kept, so "A-B-123" becomes "123".
                If sField = "FOID" Then
                    sValue = pelritoUtils.ExtractJSONfield("_FOID", sJSON)
                    If _gLineWalking Then sValue = pelritoUtils.getCSVField(2, sValue, "-")
                End If

                If sField = "POSTCODE" Then sValue = LookUpPostcode(pelritoUtils.ExtractJSONfield("_GEOM", sJSON))

                sText = sText.Substring(0, iStartBrace) & sValue & sText.Substring(iEndBrace + 1)
            End While
            Par.Textruns(0).Text = sText
        End If
    End Sub

    ''' <summary>
    ''' The output format comes from the file name. Names containing .DOCX or .DOC are written as
    ''' DOCX, and all others as RTF. The file is opened with its associated program only when asked
    ''' and when it exists.
    ''' </summary>
    Friend Sub WriteResults(ByVal Doc As Word.Document, ByVal FileName As String, ByVal OpenResultFile As Boolean)
        Dim sFile As String = FileName

        If FileName.ToUpper.Contains(".DOCX") Then
            Doc.WriteDOCX(sFile)
        ElseIf FileName.ToUpper.Contains(".DOC") Then
            Doc.WriteDOCX(sFile)
        Else
            Doc.WriteRTF(sFile)
        End If
        If OpenResultFile Then
            If System.IO.File.Exists(sFile) Then Process.Start(sFile)
        End If
    End Sub

    ''' <summary>
    ''' Hides a table's borders by setting every outer and inner border to a 1-width white line.
    ''' </summary>
    Private Sub RemoveBorders(ByVal t As Word.Table)
        Dim weeB As Word.Border = New Word.Border(1, Drawing.Color.White)

        t.Style.Borders.Top = weeB
        t.Style.Borders.Left = weeB
        t.Style.Borders.Right = weeB
        t.Style.Borders.Bottom = weeB
        t.Style.Borders.HorizontalInside = weeB
        t.Style.Borders.VerticalInside = weeB
    End Sub

    ''' <summary>
    ''' Fills one template from a single JSON record and writes the result to sDOCX. The template
    ''' name must contain .DOCX, .DOC or .RTF in any case. .DOCX is tested first because every .DOCX
    ''' name also contains .DOC.
    ''' </summary>
    Private Sub ConvertSingleLineJSONtoDOCX(ByVal sJSON As String, ByVal sTemplate As String, ByVal sDOCX As String, ByVal bProcessPhotos As Boolean)
        Dim DocTemp As Word.Document = Nothing
        Word.Document.SetLicenseCode("<LICENSE-CODE>")

        If sTemplate.ToUpper.Contains(".DOCX") Then DocTemp = Word.Document.ReadDOCX(sTemplate) Else If sTemplate.ToUpper.Contains(".DOC") Then DocTemp = Word.Document.ReadDOC(sTemplate) Else If sTemplate.ToUpper.Contains(".RTF") Then DocTemp = Word.Document.ReadRTF(sTemplate)

        Dim nodes As Word.NodeList = DocTemp.Sections.GetNodes()
        ' Paragraphs at the top level and paragraphs inside tables are filled the same way; tables
        ' also lose their visible borders.
        For Each Node As Word.Node In nodes
            Dim PageBreakNeeded As Boolean = False

            If Node.Type = Word.NodeType.Paragraph Then
                Dim Par As Word.Paragraph = Node
                UpDateParagraphText(Par, sJSON, bProcessPhotos, PageBreakNeeded)
            Else If Node.Type = Word.NodeType.Table Then
                Dim Tab As Word.Table = Node
                For Each Par As Word.Paragraph In Tab.GetAllParagraphs
                    UpDateParagraphText(Par, sJSON, bProcessPhotos, PageBreakNeeded)
                Next
                RemoveBorders(Tab)
            End If
        Next

        WriteResults(DocTemp, sDOCX, False)
    End Sub

    ''' <summary>
    ''' Overwrites the first text run of the cell's first paragraph, so the cell keeps that run's
    ''' formatting. The cell must already hold a paragraph with at least one run.
    ''' </summary>
    Private Sub ChangeCellText(ByVal c As Word.Cell, ByVal sNewText As String)
        Dim PP As Word.Paragraph = c.GetParagraphs()(0)
        PP.Textruns(0).Text = sNewText
    End Sub

    ''' <summary>
    ''' Fills the first table of a template from a comma-separated file, one table row per line. Row
    ''' 1 (the second row) is the pattern: each line gets a copy of it with field i placed in cell
    ''' i. The pattern row is removed at the end, so an empty file leaves only the rows above it.
    ''' </summary>
    Private Sub ConvertTabletoDOCX(ByVal sRPT, ByVal sTemplate, ByVal sDOCX)
        Dim DocTemp As Word.Document = Nothing
        Dim T As Word.Table
        Dim ta As List(Of String) = pelritoUtils.ReadAllLines(sRPT)

        Word.Document.SetLicenseCode("<LICENSE-CODE>")

        If sTemplate.ToUpper.Contains(".DOCX") Then DocTemp = Word.Document.ReadDOCX(sTemplate) Else If sTemplate.ToUpper.Contains(".DOC") Then DocTemp = Word.Document.ReadDOC(sTemplate) Else If sTemplate.ToUpper.Contains(".RTF") Then DocTemp = Word.Document.ReadRTF(sTemplate)
        If DocTemp.Sections.GetTables.Count > 0 Then
            T = DocTemp.Sections.GetTables(0)
            For Each Line As String In ta
                Dim R As Word.Row = T.Rows(1).Copy()
                For i As Integer = 0 To R.Cells.Count - 1
                    ChangeCellText(R.Cells(i), pelritoUtils.getCSVField(i, Line, ","))
                Next
                T.Rows.Add(R)
            Next
            ' Copies were appended after the pattern row, so index 1 is still the pattern itself.
            T.Rows.RemoveAt(1)
        End If
        ' The closing paragraph is added even when the template has no table.
        DocTemp.AddParagraph("This file has been updated")
        WriteResults(DocTemp, sDOCX, False)
    End Sub

    ''' <summary>
    ''' Runs each field value whose name has ".JPG" after its first character through the export
    ''' helper's path expansion.
    ''' </summary>
    Private Sub CopyAnyPhotos(ByVal sJSON As String)
        Dim ta As List(Of String) = pelritoUtils.ExtractJSONFieldNames(sJSON)
        For Each sVar As String In ta
            Dim sF As String = pelritoUtils.ExtractJSONfield(sVar, sJSON)
            If sF.ToUpper.IndexOf(".JPG") > 0 Then sF = _myExportHelper.ExpandPathToJPG(sF)
        Next
    End Sub

    ''' <summary>
    ''' Adds large dark orange text to the end of the document's last paragraph; it serves as an
    ''' appendix heading.
    ''' </summary>
    Private Sub AddTextNow(ByVal Doc As Word.Document, ByVal sText As String)
        Dim PP As Word.Paragraph = Doc.Sections.GetParagraphs(Doc.Sections.GetParagraphs.Count - 1)
        Dim TR As New Word.Textrun(sText)

        TR.Style.FontSize = 24
        TR.Style.TextColor = Drawing.Color.DarkOrange
        PP.AddTextrun(TR)
    End Sub

    ''' <summary>
    ''' Merges every per-record .docx in the folder into Complete.docx, in descending file name
    ''' order. LINK markers become images, and table borders are hidden. Each source file is deleted
    ''' once its content has been added.
    ''' </summary>
    Private Sub CompileMasterOrderedDocument(ByVal sfolder As String)
        Dim sAllDOCX As String = sfolder & "\Complete.docx"

        ' The old Complete.docx is removed before the folder is listed. The fresh copy of the
        ' master template is made after the listing, so the output never merges into itself.
        pelritoUtils.DeleteFile(sAllDOCX)
        Dim ta As String() = Directory.GetFiles(sfolder, "*.docx")
        Dim ctemp As List(Of String) = ta.ToList
        Dim idoc As Word.Document = Nothing

        ' Sorting and then reversing gives descending order; for example "b.docx" is merged before
        ' "a.docx".
        ctemp.Sort()
        ctemp.Reverse()

        Dim itemplate As String = pelritoUtils.GetMyKmaticFormsFolder() & "\Templates\MasterTemplate.docx"
        Word.Document.SetLicenseCode("<LICENSE-CODE>")
        IO.File.Copy(itemplate, sAllDOCX, True)
        idoc = Word.Document.ReadDocument(sAllDOCX)

        Dim sCurrentSection As String = ""
        Dim sPARA_ID As String = ""

        For Each sOneDoc As String In ctemp
            Dim sOne As String = System.IO.Path.GetFileName(sOneDoc)
            Dim inDoc As Word.Document = Word.Document.ReadDOCX(sOneDoc)

            For Each pNode As Word.Node In inDoc.Sections.GetNodes
                Dim bSkipAdd As Boolean = False

                If pNode.Type = Word.NodeType.Paragraph Then
                    Dim P As Word.Paragraph = pNode
                    Debug.Print("Para <" & P.Text & ">")
                    If P.Text.StartsWith("<LINK") Then ReplaceLinkWithImage(P)
                ElseIf pNode.Type = Word.NodeType.Table Then
                    Dim t As Word.Table = pNode
                    Debug.Print("table <" & t.TableText & ">")
                    For Each P As Word.Paragraph In t.GetAllParagraphs
                        If P.Text.StartsWith("<LINK") Then ReplaceLinkWithImage(P)
                    Next
                    RemoveBorders(t)
                End If
                If Not bSkipAdd Then idoc.AddNode(pNode)
            Next
            pelritoUtils.DeleteFile(sOneDoc)
        Next
        WriteResults(idoc, sAllDOCX, False)
    End Sub


    ''' <summary>
    ''' Merges per-record documents grouped by the prefix before the first underscore in each file
    ''' name, in ascending order. Each new prefix gets its own section and an "Appendix - prefix"
    ''' heading. Files without an underscore are neither merged nor deleted.
    ''' </summary>
    Private Sub CompileMasterLineWalkingDocument(ByVal sfolder As String)
        Dim sAllDOCX As String = sfolder & "\Complete.docx"

        pelritoUtils.DeleteFile(sAllDOCX)
        Dim ta As String() = Directory.GetFiles(sfolder, "*.docx")
        Dim ctemp As List(Of String) = ta.ToList
        Dim idoc As Word.Document = Nothing

        ctemp.Sort()

        Dim itemplate As String = pelritoUtils.GetMyKmaticFormsFolder() & "\Templates\MasterTemplate.docx"
        Word.Document.SetLicenseCode("<LICENSE-CODE>")
        IO.File.Copy(itemplate, sAllDOCX, True)
        idoc = Word.Document.ReadDocument(sAllDOCX)

        Dim sLastSig As String = ""
        Dim sPARA_ID As String = ""
        Dim iAppendixCounter As Integer

        For Each sOneDoc As String In ctemp
            Dim sOne As String = System.IO.Path.GetFileName(sOneDoc)

            If sOne.Contains("_") Then
                sPARA_ID = pelritoUtils.getCSVField(0, sOne, "_")
            Else
                sPARA_ID = ""
            End If
            If sPARA_ID <> "" Then
                If sLastSig <> sPARA_ID Then
                    ' A new section opens only between groups, so the first appendix heading lands
                    ' in the master template's existing last section.
                    If sLastSig <> "" Then idoc.Sections.AddSection()
                    AddTextNow(idoc, "Appendix - " & sPARA_ID)
                    iAppendixCounter = 0
                End If
                Dim inDoc As Word.Document = Word.Document.ReadDOCX(sOneDoc)

                For Each pNode As Word.Node In inDoc.Sections.GetNodes
                    Dim bSkipAdd As Boolean = False

                    If pNode.Type = Word.NodeType.Paragraph Then
                        Dim P As Word.Paragraph = pNode
                        Debug.Print("Para <" & P.Text & ">")
                        If P.Text.StartsWith("<LINK") Then
                            ReplaceLinkWithImage(P)
                        Else
                            ' Empty paragraphs are dropped from line-walking documents to save
                            ' space.
                            If P.Text = "" Then bSkipAdd = True
                        End If
                    Else
                        Debug.Print("table <" & ">")
                    End If
                    If Not bSkipAdd Then idoc.AddNode(pNode)
                Next
                ' A section break follows a document when the counter is even. Breaks therefore
                ' come after the 1st, 3rd, 5th... document of a group, so the first document
                ' stands alone and later ones share sections in pairs.
                If Not pelritoUtils.isOdd(iAppendixCounter) Then idoc.Sections.AddSection()
                iAppendixCounter = iAppendixCounter + 1
                pelritoUtils.DeleteFile(sOneDoc)
            End If
            sLastSig = sPARA_ID
        Next
        WriteResults(idoc, sAllDOCX, False)
    End Sub

    ''' <summary>
    ''' Lists every MarkerPost record whose Present value is "No". Each row holds X, Y, class, the
    ''' third dash part of the FOID and the strip map number. The rows go to a .sum file next to the
    ''' input, which then fills the template's table in the export folder.
    ''' </summary>
    Private Function GenerateMissingMarkerPostSummary(ByVal sJFL As String, ByVal sTemplateDOCX As String, ByVal sExportFolder As String) As Integer
        Dim rtnV As Integer = 0
        Dim sDOCX As String
        Dim srJFL As IO.StreamReader
        Dim sSUMFile As String = Path.GetDirectoryName(sJFL) & "\MissingMarkerPostSummary.sum"
        Dim swSUM As StreamWriter

        srJFL = New IO.StreamReader(sJFL)
        swSUM = New StreamWriter(sSUMFile)
        While True
            Dim sLine As String = srJFL.ReadLine
            If sLine Is Nothing Then Exit While
            Dim sCLASS As String = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
            If sCLASS.StartsWith("MarkerPost") Then
                If pelritoUtils.ExtractJSONfield("Present", sLine) = "No" Then
                    Dim sGEOM As String = pelritoUtils.ExtractJSONfield("_GEOM", sLine)
                    Dim Pt As pelritoMaths.dPT3d = pelritoMaths.WKTtoPT(sGEOM)
                    Dim sSMapNo As String = pelritoUtils.ExtractJSONfield("StripMapNo", sLine)
                    Dim sFOID As String = pelritoUtils.ExtractJSONfield("_FOID", sLine)

                    sFOID = pelritoUtils.getCSVField(2, sFOID, "-")
                    Dim sExcept As String = Pt.X.ToString("0.0") & "," & Pt.Y.ToString("0.0") & "," & sCLASS & "," & sFOID & "," & sSMapNo
                    swSUM.WriteLine(sExcept)
                End If
            End If
        End While
        srJFL.Close()
        swSUM.Close()
        sDOCX = sExportFolder & "\" & System.IO.Path.GetFileName(sTemplateDOCX)
        ConvertTabletoDOCX(sSUMFile, sTemplateDOCX, sDOCX)
        Return rtnV
    End Function

    ''' <summary>
    ''' Lists RD8K records with a shallow Depth. Below 0.9 is a Warning and below 0.6 an Alert, so
    ''' 0.75 gives Warning, 0.5 gives Alert and 0.9 is not listed. Records with no depth are
    ''' skipped.
    ''' </summary>
    Private Function GenerateDepthOfCoverReport(ByVal sJFL As String, ByVal sTemplateDOCX As String, ByVal sExportFolder As String) As Integer
        Dim rtnV As Integer = 0
        Dim sDOCX As String
        Dim srJFL As IO.StreamReader
        Dim sSUMFile As String = Path.GetDirectoryName(sJFL) & "\DepthOfCoverExceptionReport.sum"
        Dim swSUM As StreamWriter

        srJFL = New IO.StreamReader(sJFL)
        swSUM = New StreamWriter(sSUMFile)
        While True
            Dim sLine As String = srJFL.ReadLine
            If sLine Is Nothing Then Exit While
            Dim sCLASS As String = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
            If sCLASS = "RD8K" Then
                Dim sGEOM As String = pelritoUtils.ExtractJSONfield("_GEOM", sLine)
                Dim Pt As pelritoMaths.dPT3d = pelritoMaths.WKTtoPT(sGEOM)
                Dim sDepth As String = pelritoUtils.ExtractJSONfield("Depth", sLine)
                Dim sFOID As String = pelritoUtils.ExtractJSONfield("_FOID", sLine)
                Dim sSMapNo As String = pelritoUtils.ExtractJSONfield("StripMapNo", sLine)

                sFOID = pelritoUtils.getCSVField(2, sFOID, "-")
                Dim sExcept As String = ""
                If sDepth <> "" Then
                    Dim d As Double = pelritoUtils.ToDouble(sDepth)
                    ' Alert is tested second so that it overrides Warning for depths under 0.6.
                    If d < 0.9 Then sExcept = "Warning"
                    If d < 0.6 Then sExcept = "Alert"
                End If
                If sExcept <> "" Then
                    sExcept = Pt.X.ToString("0.0") & "," & Pt.Y.ToString("0.0") & "," & sExcept & "," & sDepth & "," & sFOID & "," & sSMapNo
                    swSUM.WriteLine(sExcept)
                End If
            End If
        End While
        srJFL.Close()
        swSUM.Close()
        sDOCX = sExportFolder & "\" & System.IO.Path.GetFileName(sTemplateDOCX)
        ConvertTabletoDOCX(sSUMFile, sTemplateDOCX, sDOCX)
        Return rtnV
    End Function

    ''' <summary>
    ''' Counts marker post problems into a 7x4 grid, with one row per problem and one column per
    ''' post type. It writes the grid as seven labelled comma-separated lines, each with a trailing
    ''' comma, and fills the template table with them.
    ''' </summary>
    Private Function GenerateMarkerPostSummary(ByVal sJFL As String, ByVal sTemplateDOCX As String, ByVal sExportFolder As String) As Integer
        Dim rtnV As Integer = 0
        Dim MPType(6, 4) As Integer
        Dim sDOCX As String
        Dim srJFL As IO.StreamReader
        Dim sSUMFile As String = Path.GetDirectoryName(sJFL) & "\MarkerPostSummary.sum"

        srJFL = New IO.StreamReader(sJFL)
        While True
            Dim sLine As String = srJFL.ReadLine
            If sLine Is Nothing Then Exit While
            Dim sCLASS As String = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
            If sCLASS.StartsWith("MarkerPost") Then
                ' The type is chosen by substrings of the class. A later match wins, and a class
                ' with none of them counts as type 0.
                Dim MPT As Integer, bMPscoring As Boolean = True, bException As Boolean = False
                If sCLASS.Contains("CP") Then MPT = 0
                If sCLASS.Contains("M4") Then MPT = 1
                If sCLASS.Contains("AMP") Then MPT = 2
                If sCLASS.Contains("Other") Then MPT = 3
                ' A missing post counts only in row 0 and is left out of the post total in row 6.
                ' A present post adds 1 to each Poor row it has, and adds 1 to row 5 only once
                ' however many Poor ratings it has. For example, poor condition and poor
                ' visibility add 1 to rows 1, 3, 5 and 6.
                If pelritoUtils.ExtractJSONfield("Present", sLine) = "No" Then
                    MPType(0, MPT) = MPType(0, MPT) + 1
                    bMPscoring = False
                Else
                    If pelritoUtils.ExtractJSONfield("PostCondition", sLine) = "Poor" Then MPType(1, MPT) = MPType(1, MPT) + 1 : bException = True
                    If pelritoUtils.ExtractJSONfield("PostVerticality", sLine) = "Poor" Then MPType(2, MPT) = MPType(2, MPT) + 1 : bException = True
                    If pelritoUtils.ExtractJSONfield("PostVisibility", sLine) = "Poor" Then MPType(3, MPT) = MPType(3, MPT) + 1 : bException = True
                    If pelritoUtils.ExtractJSONfield("PlateCondition", sLine) = "Poor" Then MPType(4, MPT) = MPType(4, MPT) + 1 : bException = True
                End If
                If bMPscoring Then MPType(6, MPT) = MPType(6, MPT) + 1
                If bException Then MPType(5, MPT) = MPType(5, MPT) + 1
            End If
        End While
        srJFL.Close()

        Dim swSUM As New StreamWriter(sSUMFile)
        For i As Integer = 0 To 6
            Dim sAll As String = ""
            If i = 0 Then sAll = "Post Missing,"
            If i = 1 Then sAll = "Poor Post Condition,"
            If i = 2 Then sAll = "Poor Post Verticality,"
            If i = 3 Then sAll = "Poor Post Visibility,"
            If i = 4 Then sAll = "Poor Plate Condition,"
            If i = 5 Then sAll = "Total Requiring Action,"
            If i = 6 Then sAll = "Total Number of Posts,"
            For j As Integer = 0 To 3
                sAll = sAll & MPType(i, j) & ","
            Next
            swSUM.WriteLine(sAll)
        Next
        swSUM.Close()
        sDOCX = sExportFolder & "\" & System.IO.Path.GetFileName(sTemplateDOCX)
        ConvertTabletoDOCX(sSUMFile, sTemplateDOCX, sDOCX)

        Return rtnV
    End Function
    ''' <summary>
    ''' Runs each of the three summary reports whose template exists in the forms templates folder.
    ''' Each report writes its .sum beside the input and its document into the export folder.
    ''' </summary>
    Private Function GenerateSummaryFiles(ByVal sJFL As String, ByVal sExportFolder As String) As Boolean
        Dim rtnV As Boolean
        Dim sTemplateDOCX As String
        Dim iRets As Integer

        sTemplateDOCX = pelritoUtils.GetMyKmaticFormsFolder() & "\Templates\DepthOfCoverExceptionReport.docx"
        If System.IO.File.Exists(sTemplateDOCX) Then
            iRets = GenerateDepthOfCoverReport(sJFL, sTemplateDOCX, sExportFolder)
            If iRets > 0 Then rtnV = True
        End If
        sTemplateDOCX = pelritoUtils.GetMyKmaticFormsFolder() & "\Templates\MarkerPostSummary.docx"
        If System.IO.File.Exists(sTemplateDOCX) Then
            iRets = GenerateMarkerPostSummary(sJFL, sTemplateDOCX, sExportFolder)
            If iRets > 0 Then rtnV = True
        End If
        sTemplateDOCX = pelritoUtils.GetMyKmaticFormsFolder() & "\Templates\MissingMarkerPostSummary.docx"
        If System.IO.File.Exists(sTemplateDOCX) Then
            iRets = GenerateMissingMarkerPostSummary(sJFL, sTemplateDOCX, sExportFolder)
            If iRets > 0 Then rtnV = True
        End If

        Return rtnV
    End Function

    ''' <summary>
    ''' Reads the document at a fixed path and writes it unchanged as a0.docx in the folder.
    ''' </summary>
    Private Sub MergeAllDocuments(ByVal sfolder As String)
        Dim sAllDOCX As String = sfolder & "\a0.docx"
        Word.Document.SetLicenseCode("<LICENSE-CODE>")
        Dim mDoc As Word.Document = Word.Document.ReadDocument("C:\Users\jsmith\Documents\K-matic\Forms\templates\Print.docx")
        WriteResults(mDoc, sAllDOCX, False)
    End Sub


    ''' <summary>
    ''' Main entry point. It prepares the output folder, reads the settings, and writes one document
    ''' per record whose class has a template. It then merges the documents according to iFileFlag
    ''' and writes the summaries. It returns True once the whole input has been read.
    ''' </summary>
    Public Function ConvertJFLtoDOCX(ByVal sJFL As String, ByVal sDOCX As String, ByVal bOpen As Boolean) As Boolean
        Dim srJFL As IO.StreamReader
        Dim sTemplateDOCX As String
        Dim sSpecial As String
        ' Per-record documents go into a folder named after the output file plus "_Files", and any
        ' .docx files left there from earlier runs are deleted first.
        Dim sJPhotos As String = System.IO.Path.GetDirectoryName(sDOCX) & "\" & System.IO.Path.GetFileNameWithoutExtension(sDOCX) & "_Files"
        Dim iFileFlag As Integer = 0
        Dim bProcessPhotos As Boolean = True, bFeaturePlusLabel As Boolean

        _sSource = sJFL
        srJFL = New IO.StreamReader(sJFL)
        System.IO.Directory.CreateDirectory(sJPhotos)

        pelritoUtils.DeleteFiles(sJPhotos, "*.docx")
        sTemplateDOCX = pelritoUtils.GetMyKmaticFormsFolder() & "\Templates\MasterTemplate.docx"
        ' With a master template present, the per-record documents are merged later, so photo
        ' embedding is deferred to LINK markers and postcode lookup is enabled. The postcode data
        ' is looked for under the data folder first, then in a fixed fallback folder.
        If System.IO.File.Exists(sTemplateDOCX) Then
            iFileFlag = 2
            bProcessPhotos = False
            Dim sod As String = pelritoUtils.GetMyDaldarixDesktopDataFolder() & "\PostCodes"

            If Not System.IO.Directory.Exists(sod) Then sod = "E:\OS\Downloaded PostCodes"
            If System.IO.Directory.Exists(sod) Then _myPostCoder = New clsPostCodeFinder(sod)
        End If

        ' Line-walking mode takes precedence over ordered merging. With neither mode set, the
        ' per-record documents are left in the folder without a merged document.
        If pelritoUtils.GetConfigSetting("DXFLINEWALKING") = "1" Then
            _gLineWalking = True
            iFileFlag = 1
        End If

        bFeaturePlusLabel = False
        sSpecial = pelritoUtils.GetConfigSetting("DOCXFILENAMEFIELD")
        ' Only the exact value "Feature+" is handled here. It becomes an empty field name, so
        ' documents are named as class_FOID.
        If sSpecial = "Feature+" Then
            bFeaturePlusLabel = True
            sSpecial = sSpecial.Replace("Feature+", "")
        End If

        _myExportHelper.ReadJPGOptions(sJPhotos)
        While True
            Dim sLine As String = srJFL.ReadLine
            If sLine Is Nothing Then Exit While
            Dim sCLASS As String = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
            Dim sFOID As String = ""
            ' Records without _CLASS are treated as JobCard records and named by their NAME field.
            If sCLASS <> "" Then
                sFOID = pelritoUtils.ExtractJSONfield("_FOID", sLine)
            Else
                sCLASS = "JobCard"
                sFOID = pelritoUtils.ExtractJSONfield("NAME", sLine)
            End If

            Dim sDocName As String = sFOID
            ' A non-empty value of the configured field replaces the FOID as the document name.
            If sSpecial <> "" And pelritoUtils.ExtractJSONfield(sSpecial, sLine) <> "" Then sDocName = pelritoUtils.ExtractJSONfield(sSpecial, sLine)
            If bFeaturePlusLabel Then sDocName = sCLASS & "_" & sDocName
            Dim sTemplateFolder As String = pelritoUtils.GetMyKmaticFormsFolder() & "\Templates"
            Dim sTemplate As String = sTemplateFolder & "\" & sCLASS & ".docx"
            ' The class value becomes part of a template path and the output name becomes part of
            ' a file path. Both are skipped if they resolve outside their folders, as well as when
            ' no template exists.
            If IsInsideFolder(sTemplateFolder, sTemplate) AndAlso System.IO.File.Exists(sTemplate) Then
                Dim sDOUT As String = sJPhotos & "\" & sDocName & System.IO.Path.GetExtension(sDOCX)
                If IsInsideFolder(sJPhotos, sDOUT) Then
                    ConvertSingleLineJSONtoDOCX(sLine, sTemplate, sDOUT, bProcessPhotos)
                    CopyAnyPhotos(sLine)
                End If
            End If
        End While
        srJFL.Close()

        If iFileFlag = 1 Then
            CompileMasterLineWalkingDocument(sJPhotos)
        ElseIf iFileFlag = 2 Then
            CompileMasterOrderedDocument(sJPhotos)
        End If

        GenerateSummaryFiles(sJFL, sJPhotos)

        Return True
    End Function

    ''' <summary>
    ''' Scans every record for the earliest and latest _EDITTED dates and the first POINT geometry.
    ''' If no record has a date, the starting values of 2099 and 2000 are what get returned.
    ''' sFirstGeom must be empty on entry for a point to be taken.
    ''' </summary>
    Private Sub ExtractJobSummary(ByVal sJFL As String, ByRef sFirstPoint As String, ByRef sLastPoint As String, ByRef sFirstGeom As String)
        Dim jfl As IO.StreamReader = New IO.StreamReader(sJFL)
        Dim dEarliest As Date = DateSerial(2099, 1, 1)
        Dim dLatest As Date = DateSerial(2000, 1, 1)

        While True
            Dim sLine As String = jfl.ReadLine
            If sLine Is Nothing Then Exit While
            Dim sEDITTED As String = pelritoUtils.ExtractJSONfield("_EDITTED", sLine)
            If sEDITTED <> "" Then
                Dim dEDITTED As Date = pelritoUtils.ToDate(sEDITTED)
                If dEDITTED < dEarliest Then dEarliest = dEDITTED
                If dEDITTED > dLatest Then dLatest = dEDITTED
            End If
            Dim sGEOM As String = pelritoUtils.ExtractJSONfield("_GEOM", sLine)
            If sGEOM.StartsWith("POINT") And sFirstGeom = "" Then sFirstGeom = sGEOM
        End While
        jfl.Close()

        sFirstPoint = pelritoUtils.StandardDate(dEarliest, True)
        sLastPoint = pelritoUtils.StandardDate(dLatest, True)
    End Sub

    ''' <summary>
    ''' Builds a title-block document from the Print.docx resource. It creates a one-record JSON
    ''' with the first point, the map image, the job name, the current time and the first and last
    ''' edit dates, and it embeds images directly. It returns False when the resource is missing.
    ''' </summary>
    Public Function ProduceTitleBlock(ByVal sDOCX As String, ByVal sLoadedJFL As String) As Boolean
        Dim sTemplate As String = pelritoUtils.GetMyKmaticFolder() & "\Resources\Print.docx"
        Dim sGeom As String
        Dim sFIRSTPOINT, sLASTPOINT As String
        sFIRSTPOINT = ""
        sLASTPOINT = ""
        ExtractJobSummary(sLoadedJFL, sFIRSTPOINT, sLASTPOINT, sGeom)

        If System.IO.File.Exists(sTemplate) Then
            Dim sJSON As String = ""

            sJSON = sJSON & ExportHelper.mkJSONpair("_GEOM", sGeom) & ","
            ' The MapJPG field name triggers the map case in UpDateParagraphText, which takes
            ' Print.JPG from the temp folder.
            sJSON = sJSON & ExportHelper.mkJSONpair("MapJPG", "Print.JPG") & ","
            sJSON = sJSON & ExportHelper.mkJSONpair("JOBLOADED", System.IO.Path.GetFileNameWithoutExtension(sLoadedJFL)) & ","
            sJSON = sJSON & ExportHelper.mkJSONpair("TIMENOW", pelritoUtils.StandardDate(Now, True)) & ","
            sJSON = sJSON & ExportHelper.mkJSONpair("FIRSTPOINT", sFIRSTPOINT) & ","
            sJSON = sJSON & ExportHelper.mkJSONpair("LASTPOINT", sLASTPOINT)
            ConvertSingleLineJSONtoDOCX(sJSON, sTemplate, sDOCX, True)
            Return True
        End If
        Return False
    End Function

End Class
