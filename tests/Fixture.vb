Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing

' Every test shares the app folders and their settings file, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Friend Module Fixture
    Friend ReadOnly Property Kmatic As String = pelritoUtils.GetMyKmaticFolder()
    Friend ReadOnly Property Forms As String = pelritoUtils.GetMyKmaticFormsFolder()
    Friend ReadOnly Property Data As String = pelritoUtils.GetMyDaldarixDesktopDataFolder()
    Friend ReadOnly Property Library As String = pelritoUtils.GetMyDaldarixDesktopImageLibraryFolder()
    Friend ReadOnly Property DayLog As String = pelritoUtils.GetTempFolder() & "/" & Date.Now.ToString("ddMMMyy") & ".log"

    ''' <summary>
    ''' Fresh app folders with these KEY=value settings; returns a new empty work folder.
    ''' </summary>
    Friend Function Reset(ParamArray sSettings() As String) As String
        For Each sFolder As String In {Kmatic, Data}
            If Directory.Exists(sFolder) Then Directory.Delete(sFolder, True)
        Next
        Directory.CreateDirectory(Forms & "/Templates")
        Directory.CreateDirectory(Library)
        Write(Kmatic & "/Settings.txt", sSettings.Select(Function(s) s.Replace("=", ":""") & """").ToArray)
        Dim sWork As String = Path.Combine(Path.GetTempPath, "pelrito-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(sWork)
        Return sWork
    End Function

    Friend Function Write(sPath As String, ParamArray sLines() As String) As String
        Directory.CreateDirectory(Path.GetDirectoryName(sPath))
        File.WriteAllLines(sPath, sLines)
        Return sPath
    End Function

    ''' <summary>
    ''' A .docx of one paragraph a line; "¦" splits a paragraph into runs, and lines starting
    ''' with "|" are the rows of a table, their cells split by "|".
    ''' </summary>
    Friend Sub MakeDocx(sPath As String, ParamArray sLines() As String)
        Directory.CreateDirectory(Path.GetDirectoryName(sPath))
        Using doc As WordprocessingDocument = WordprocessingDocument.Create(sPath, DocumentFormat.OpenXml.WordprocessingDocumentType.Document)
            Dim body As New W.Body
            Dim tbl As W.Table = Nothing
            For Each s As String In sLines
                If s.StartsWith("|") Then
                    If tbl Is Nothing Then tbl = body.AppendChild(New W.Table(New W.TableProperties, New W.TableGrid))
                    tbl.AppendChild(New W.TableRow(s.Trim("|"c).Split("|"c).Select(Function(c) New W.TableCell(Para(c)))))
                Else
                    tbl = Nothing
                    body.AppendChild(Para(s))
                End If
            Next
            doc.AddMainDocumentPart().Document = New W.Document(body)
        End Using
    End Sub

    Private Function Para(s As String) As W.Paragraph
        Return New W.Paragraph(s.Split("¦"c).Select(Function(r) New W.Run(New W.Text(r))))
    End Function

    ''' <summary>
    ''' The body's text: a line a paragraph, a table row's cells joined by "|".
    ''' </summary>
    Friend Function DocText(sPath As String) As String
        Using doc As WordprocessingDocument = WordprocessingDocument.Open(sPath, False)
            Return String.Join(vbLf, doc.MainDocumentPart.Document.Body.ChildElements.Select(Function(e) If(TypeOf e Is W.Table, String.Join(vbLf, e.Elements(Of W.TableRow).Select(Function(r) String.Join("|", r.Elements(Of W.TableCell).Select(Function(c) c.InnerText)))), e.InnerText)))
        End Using
    End Function

    ''' <summary>
    ''' Each picture whose image the document holds, as its width x height in points.
    ''' </summary>
    Friend Function Images(sPath As String) As IEnumerable(Of String)
        Using doc As WordprocessingDocument = WordprocessingDocument.Open(sPath, False)
            Return doc.MainDocumentPart.Document.Descendants(Of DocumentFormat.OpenXml.Drawing.Wordprocessing.Inline).
                Where(Function(i) doc.MainDocumentPart.GetPartById(i.Descendants(Of DocumentFormat.OpenXml.Drawing.Blip).First.Embed) IsNot Nothing).
                Select(Function(i) i.Extent.Cx.Value / 12700 & "x" & i.Extent.Cy.Value / 12700).ToList
        End Using
    End Function
End Module
