' REPLACEMENT, not the real library: clsJFLtoDOCX imports a commercial Word document library as
' Docs, and no package registry serves it. This stand-in has only the members that clsJFLtoDOCX
' calls and does their work on the documents' own XML through DocumentFormat.OpenXml, so that a
' template's formatting stays as it was.
Imports System.Drawing
Imports System.IO
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports W = DocumentFormat.OpenXml.Wordprocessing
Imports A = DocumentFormat.OpenXml.Drawing
Imports DW = DocumentFormat.OpenXml.Drawing.Wordprocessing

Namespace Word

    Public Enum NodeType
        Paragraph
        Table
    End Enum

    Public Class Document
        Private Shared _sLicenseCode As String = ""
        Friend ReadOnly Package As WordprocessingDocument
        Public ReadOnly Sections As Sections

        Private Sub New(ByVal pkg As WordprocessingDocument)
            Package = pkg
            Sections = New Sections(Me)
        End Sub

        Friend ReadOnly Property Body As W.Body
            Get
                Return Package.MainDocumentPart.Document.Body
            End Get
        End Property

        ''' <summary>
        ''' Keeps the code it is given; this replacement checks no licence.
        ''' </summary>
        Public Shared Sub SetLicenseCode(ByVal sCode As String)
            _sLicenseCode = sCode
        End Sub

        Public Shared Function ReadDOCX(ByVal sPath As String) As Document
            Dim ms As New MemoryStream
            Dim bytes() As Byte = File.ReadAllBytes(sPath)
            ms.Write(bytes, 0, bytes.Length)
            Return New Document(WordprocessingDocument.Open(ms, True))
        End Function

        Public Shared Function ReadDOC(ByVal sPath As String) As Document
            Throw New NotSupportedException("This replacement reads .docx only, not " & sPath)
        End Function

        Public Shared Function ReadRTF(ByVal sPath As String) As Document
            Throw New NotSupportedException("This replacement reads .docx only, not " & sPath)
        End Function

        Public Shared Function ReadDocument(ByVal sPath As String) As Document
            Select Case Path.GetExtension(sPath).ToUpper
                Case ".DOC" : Return ReadDOC(sPath)
                Case ".RTF" : Return ReadRTF(sPath)
            End Select
            Return ReadDOCX(sPath)
        End Function

        Public Sub WriteDOCX(ByVal sPath As String)
            Package.MainDocumentPart.Document.Save()
            Package.Clone(sPath).Dispose()
        End Sub

        ''' <summary>
        ''' Writes the paragraphs' text and the tables' cells as RTF.
        ''' </summary>
        Public Sub WriteRTF(ByVal sPath As String)
            Dim sb As New System.Text.StringBuilder("{\rtf1\ansi\deff0{\fonttbl{\f0 Calibri;}}" & vbCrLf)
            For Each n As Node In Sections.GetNodes
                If n.Type = NodeType.Table Then
                    For Each r As W.TableRow In n.Element.Elements(Of W.TableRow)
                        Dim cells As List(Of W.TableCell) = r.Elements(Of W.TableCell).ToList
                        sb.Append("\trowd")
                        For i As Integer = 1 To cells.Count
                            sb.Append("\cellx" & i * 2000)
                        Next
                        For Each c As W.TableCell In cells
                            sb.Append("\pard\intbl " & RtfText(String.Join(" ", c.Elements(Of W.Paragraph).Select(Function(p) TextOf(p)))) & "\cell")
                        Next
                        sb.AppendLine("\row")
                    Next
                Else
                    sb.AppendLine("\pard " & RtfText(TextOf(n.Element)) & "\par")
                End If
            Next
            File.WriteAllText(sPath, sb.Append("}").ToString)
        End Sub

        Private Shared Function RtfText(ByVal sText As String) As String
            Dim sb As New System.Text.StringBuilder
            For Each c As Char In sText
                If c = "\"c Or c = "{"c Or c = "}"c Then
                    sb.Append("\" & c)
                ElseIf AscW(c) > 127 Then
                    sb.Append("\u" & AscW(c) & "?")
                Else
                    sb.Append(c)
                End If
            Next
            Return sb.ToString
        End Function

        Friend Shared Function TextOf(ByVal e As OpenXmlElement) As String
            Return String.Concat(e.Descendants(Of W.Text).Select(Function(t) t.Text))
        End Function

        ''' <summary>
        ''' A drawing id that no picture in the document has yet.
        ''' </summary>
        Friend Function NextDrawingId() As UInteger
            Return Body.Descendants(Of DW.DocProperties).Select(Function(d) d.Id.Value).DefaultIfEmpty(0UI).Max + 1UI
        End Function

        ''' <summary>
        ''' Adds at the end of the body, before its closing section properties.
        ''' </summary>
        Friend Sub Append(ByVal e As OpenXmlElement)
            Dim sect As W.SectionProperties = Body.Elements(Of W.SectionProperties).LastOrDefault
            If sect Is Nothing Then Body.AppendChild(e) Else Body.InsertBefore(e, sect)
        End Sub

        Public Function AddParagraph(ByVal sText As String) As Paragraph
            Dim p As New W.Paragraph
            Append(p)
            Dim par As New Paragraph(p, Me)
            par.AddTextrun(New Textrun(sText))
            Return par
        End Function

        ''' <summary>
        ''' Copies a paragraph or table of another document here, with the pictures it shows.
        ''' </summary>
        Public Sub AddNode(ByVal n As Node)
            Dim e As OpenXmlElement = n.Element.CloneNode(True)
            Dim iId As UInteger = NextDrawingId()
            For Each dp As DW.DocProperties In e.Descendants(Of DW.DocProperties)
                dp.Id = iId
                iId += 1UI
            Next
            For Each blip As A.Blip In e.Descendants(Of A.Blip)
                Dim src As OpenXmlPart = n.Owner.Package.MainDocumentPart.GetPartById(blip.Embed)
                Dim dst As ImagePart = Package.MainDocumentPart.AddImagePart(src.ContentType)
                Using s As Stream = src.GetStream
                    dst.FeedData(s)
                End Using
                blip.Embed = Package.MainDocumentPart.GetIdOfPart(dst)
            Next
            Append(e)
        End Sub
    End Class

    Public Class Sections
        Private ReadOnly _doc As Document

        Friend Sub New(ByVal doc As Document)
            _doc = doc
        End Sub

        ''' <summary>
        ''' The body's paragraphs and tables, in order.
        ''' </summary>
        Public Function GetNodes() As NodeList
            Dim l As New NodeList
            For Each e As OpenXmlElement In _doc.Body.ChildElements
                If TypeOf e Is W.Table Then
                    l.Add(New Table(e, _doc))
                ElseIf TypeOf e Is W.Paragraph Then
                    l.Add(New Paragraph(e, _doc))
                End If
            Next
            Return l
        End Function

        Public Function GetTables() As List(Of Table)
            Return GetNodes.OfType(Of Table).ToList
        End Function

        Public Function GetParagraphs() As List(Of Paragraph)
            Return GetNodes.OfType(Of Paragraph).ToList
        End Function

        ''' <summary>
        ''' A page break into a new section, which starts with an empty paragraph. The section it
        ''' ends keeps the page setup of the document's last section.
        ''' </summary>
        Public Sub AddSection()
            Dim sect As W.SectionProperties = _doc.Body.Elements(Of W.SectionProperties).LastOrDefault
            sect = If(sect Is Nothing, New W.SectionProperties, sect.CloneNode(True))
            sect.RemoveAllChildren(Of W.SectionType)()
            sect.InsertAfter(New W.SectionType With {.Val = W.SectionMarkValues.NextPage}, sect.Elements.LastOrDefault(Function(e) TypeOf e Is W.HeaderReference OrElse TypeOf e Is W.FooterReference OrElse TypeOf e Is W.FootnoteProperties OrElse TypeOf e Is W.EndnoteProperties))
            _doc.Append(New W.Paragraph(New W.ParagraphProperties(sect)))
            _doc.Append(New W.Paragraph)
        End Sub
    End Class

    Public Class NodeList
        Inherits List(Of Node)
    End Class

    Public Class Node
        Friend ReadOnly Element As OpenXmlElement
        Friend ReadOnly Owner As Document
        Public ReadOnly Type As NodeType

        Friend Sub New(ByVal e As OpenXmlElement, ByVal doc As Document, ByVal t As NodeType)
            Element = e
            Owner = doc
            Type = t
        End Sub
    End Class

    Public Class Paragraph
        Inherits Node

        Friend Sub New(ByVal e As OpenXmlElement, ByVal doc As Document)
            MyBase.New(e, doc, NodeType.Paragraph)
        End Sub

        Public ReadOnly Property Text As String
            Get
                Return Document.TextOf(Element)
            End Get
        End Property

        Public ReadOnly Property Textruns As TextrunList
            Get
                Return New TextrunList(Element)
            End Get
        End Property

        Public Sub AddTextrun(ByVal tr As Textrun)
            Element.AppendChild(tr.Run)
        End Sub

        ''' <summary>
        ''' Adds the picture in a run of its own at the end of the paragraph.
        ''' </summary>
        Public Function InsertImage(ByVal sPath As String) As Image
            Dim main As MainDocumentPart = Owner.Package.MainDocumentPart
            Dim part As ImagePart = main.AddImagePart(If(Path.GetExtension(sPath).ToUpper = ".PNG", ImagePartType.Png, ImagePartType.Jpeg))
            Using s As New FileStream(sPath, FileMode.Open, FileAccess.Read)
                part.FeedData(s)
            End Using
            Dim iId As UInteger = Owner.NextDrawingId()
            Dim d As New W.Drawing(
                "<w:drawing xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main"" xmlns:wp=""http://schemas.openxmlformats.org/drawingml/2006/wordprocessingDrawing"" xmlns:a=""http://schemas.openxmlformats.org/drawingml/2006/main"" xmlns:pic=""http://schemas.openxmlformats.org/drawingml/2006/picture"" xmlns:r=""http://schemas.openxmlformats.org/officeDocument/2006/relationships"">" &
                "<wp:inline><wp:extent cx=""1219200"" cy=""914400""/><wp:docPr id=""" & iId & """ name=""Picture " & iId & """/>" &
                "<a:graphic><a:graphicData uri=""http://schemas.openxmlformats.org/drawingml/2006/picture""><pic:pic>" &
                "<pic:nvPicPr><pic:cNvPr id=""0"" name=""" & Security.SecurityElement.Escape(Path.GetFileName(sPath)) & """/><pic:cNvPicPr/></pic:nvPicPr>" &
                "<pic:blipFill><a:blip r:embed=""" & main.GetIdOfPart(part) & """/><a:stretch><a:fillRect/></a:stretch></pic:blipFill>" &
                "<pic:spPr><a:xfrm><a:off x=""0"" y=""0""/><a:ext cx=""1219200"" cy=""914400""/></a:xfrm><a:prstGeom prst=""rect""/></pic:spPr>" &
                "</pic:pic></a:graphicData></a:graphic></wp:inline></w:drawing>")
            Element.AppendChild(New W.Run(d))
            Return New Image(d)
        End Function
    End Class

    Public Class TextrunList
        Private ReadOnly _par As OpenXmlElement

        Friend Sub New(ByVal par As OpenXmlElement)
            _par = par
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _par.Elements(Of W.Run).Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal i As Integer) As Textrun
            Get
                Return New Textrun(_par.Elements(Of W.Run).ElementAt(i))
            End Get
        End Property

        ''' <summary>
        ''' Takes the run out of the document.
        ''' </summary>
        Public Sub RemoveAt(ByVal i As Integer)
            _par.Elements(Of W.Run).ElementAt(i).Remove()
        End Sub
    End Class

    Public Class Textrun
        Friend ReadOnly Run As W.Run
        Public ReadOnly Style As TextrunStyle

        Public Sub New(ByVal sText As String)
            Me.New(New W.Run)
            Text = sText
        End Sub

        Friend Sub New(ByVal r As W.Run)
            Run = r
            Style = New TextrunStyle(r)
        End Sub

        ''' <summary>
        ''' Setting it replaces the run's text and keeps its formatting.
        ''' </summary>
        Public Property Text As String
            Get
                Return Document.TextOf(Run)
            End Get
            Set(ByVal value As String)
                For Each e As OpenXmlElement In Run.ChildElements.Where(Function(c) TypeOf c Is W.Text Or TypeOf c Is W.TabChar Or TypeOf c Is W.Break).ToList
                    e.Remove()
                Next
                Run.AppendChild(New W.Text(value) With {.Space = SpaceProcessingModeValues.Preserve})
            End Set
        End Property
    End Class

    Public Class TextrunStyle
        Private ReadOnly _run As W.Run
        Private _dFontSize As Double
        Private _cTextColor As Color

        Friend Sub New(ByVal r As W.Run)
            _run = r
        End Sub

        Private Function Props() As W.RunProperties
            If _run.RunProperties Is Nothing Then _run.PrependChild(New W.RunProperties)
            Return _run.RunProperties
        End Function

        ''' <summary>
        ''' In points.
        ''' </summary>
        Public Property FontSize As Double
            Get
                Return _dFontSize
            End Get
            Set(ByVal value As Double)
                _dFontSize = value
                Props.FontSize = New W.FontSize With {.Val = CInt(value * 2).ToString}
            End Set
        End Property

        Public Property TextColor As Color
            Get
                Return _cTextColor
            End Get
            Set(ByVal value As Color)
                _cTextColor = value
                Props.Color = New W.Color With {.Val = Border.Hex(value)}
            End Set
        End Property
    End Class

    Public Class Image
        Private ReadOnly _drawing As W.Drawing
        Private _dWidth As Double
        Private _dHeight As Double
        Public ReadOnly Borders As Borders

        Friend Sub New(ByVal d As W.Drawing)
            _drawing = d
            Borders = New Borders(AddressOf ApplyBorder)
        End Sub

        ''' <summary>
        ''' The picture's outline; a picture has one outline for all its sides.
        ''' </summary>
        Private Sub ApplyBorder(ByVal sSide As String, ByVal b As Border)
            Dim spPr As OpenXmlElement = _drawing.Descendants.First(Function(e) e.LocalName = "spPr")
            spPr.RemoveAllChildren(Of A.Outline)()
            spPr.AppendChild(New A.Outline(New A.SolidFill(New A.RgbColorModelHex With {.Val = Border.Hex(b.Color)})) With {.Width = CInt(b.Width * 12700)})
        End Sub

        ''' <summary>
        ''' In points.
        ''' </summary>
        Public Property DesiredWidth As Double
            Get
                Return _dWidth
            End Get
            Set(ByVal value As Double)
                _dWidth = value
                Dim cx As Long = CLng(value * 12700)
                _drawing.Descendants(Of DW.Extent).First.Cx = cx
                _drawing.Descendants(Of A.Extents).First.Cx = cx
            End Set
        End Property

        Public Property DesiredHeight As Double
            Get
                Return _dHeight
            End Get
            Set(ByVal value As Double)
                _dHeight = value
                Dim cy As Long = CLng(value * 12700)
                _drawing.Descendants(Of DW.Extent).First.Cy = cy
                _drawing.Descendants(Of A.Extents).First.Cy = cy
            End Set
        End Property
    End Class

    Public Class Border
        Public ReadOnly Width As Double
        Public ReadOnly Color As Color

        ''' <summary>
        ''' Width in points.
        ''' </summary>
        Public Sub New(ByVal dWidth As Double, ByVal cColor As Color)
            Width = dWidth
            Color = cColor
        End Sub

        Friend Shared Function Hex(ByVal c As Color) As String
            Return c.R.ToString("X2") & c.G.ToString("X2") & c.B.ToString("X2")
        End Function
    End Class

    ''' <summary>
    ''' Each side set is handed to its owner, which writes it into the document.
    ''' </summary>
    Public Class Borders
        Private ReadOnly _apply As Action(Of String, Border)
        Private ReadOnly _sides As New Dictionary(Of String, Border)

        Friend Sub New(ByVal apply As Action(Of String, Border))
            _apply = apply
        End Sub

        Private Property Side(ByVal sSide As String) As Border
            Get
                Return If(_sides.ContainsKey(sSide), _sides(sSide), Nothing)
            End Get
            Set(ByVal value As Border)
                _sides(sSide) = value
                _apply(sSide, value)
            End Set
        End Property

        Public Property Top As Border
            Get
                Return Side("Top")
            End Get
            Set(ByVal value As Border)
                Side("Top") = value
            End Set
        End Property

        Public Property Left As Border
            Get
                Return Side("Left")
            End Get
            Set(ByVal value As Border)
                Side("Left") = value
            End Set
        End Property

        Public Property Right As Border
            Get
                Return Side("Right")
            End Get
            Set(ByVal value As Border)
                Side("Right") = value
            End Set
        End Property

        Public Property Bottom As Border
            Get
                Return Side("Bottom")
            End Get
            Set(ByVal value As Border)
                Side("Bottom") = value
            End Set
        End Property

        Public Property HorizontalInside As Border
            Get
                Return Side("HorizontalInside")
            End Get
            Set(ByVal value As Border)
                Side("HorizontalInside") = value
            End Set
        End Property

        Public Property VerticalInside As Border
            Get
                Return Side("VerticalInside")
            End Get
            Set(ByVal value As Border)
                Side("VerticalInside") = value
            End Set
        End Property
    End Class

    Public Class TableStyle
        Public ReadOnly Borders As Borders

        Friend Sub New(ByVal b As Borders)
            Borders = b
        End Sub
    End Class

    Public Class Table
        Inherits Node
        Public ReadOnly Style As TableStyle
        Public ReadOnly Rows As RowCollection

        Friend Sub New(ByVal e As OpenXmlElement, ByVal doc As Document)
            MyBase.New(e, doc, NodeType.Table)
            Style = New TableStyle(New Borders(AddressOf ApplyBorder))
            Rows = New RowCollection(e)
        End Sub

        Private Shared Function MakeBorder(Of T As {W.BorderType, New})(ByVal b As Border) As T
            Return New T With {.Val = W.BorderValues.Single, .Size = CUInt(b.Width * 8), .Color = Border.Hex(b.Color)}
        End Function

        Private Sub ApplyBorder(ByVal sSide As String, ByVal b As Border)
            Dim tblPr As W.TableProperties = Element.GetFirstChild(Of W.TableProperties)
            If tblPr Is Nothing Then tblPr = Element.PrependChild(New W.TableProperties)
            If tblPr.TableBorders Is Nothing Then tblPr.TableBorders = New W.TableBorders
            Dim tb As W.TableBorders = tblPr.TableBorders
            Select Case sSide
                Case "Top" : tb.TopBorder = MakeBorder(Of W.TopBorder)(b)
                Case "Left" : tb.LeftBorder = MakeBorder(Of W.LeftBorder)(b)
                Case "Right" : tb.RightBorder = MakeBorder(Of W.RightBorder)(b)
                Case "Bottom" : tb.BottomBorder = MakeBorder(Of W.BottomBorder)(b)
                Case "HorizontalInside" : tb.InsideHorizontalBorder = MakeBorder(Of W.InsideHorizontalBorder)(b)
                Case "VerticalInside" : tb.InsideVerticalBorder = MakeBorder(Of W.InsideVerticalBorder)(b)
            End Select
        End Sub

        Public Function GetAllParagraphs() As List(Of Paragraph)
            Return Element.Descendants(Of W.Paragraph).Select(Function(p) New Paragraph(p, Owner)).ToList
        End Function

        ''' <summary>
        ''' Cells split by tabs, rows by line ends.
        ''' </summary>
        Public ReadOnly Property TableText As String
            Get
                Return String.Join(vbCrLf, Element.Elements(Of W.TableRow).Select(Function(r) String.Join(vbTab, r.Elements(Of W.TableCell).Select(Function(c) Document.TextOf(c)))))
            End Get
        End Property
    End Class

    Public Class RowCollection
        Private ReadOnly _table As OpenXmlElement

        Friend Sub New(ByVal t As OpenXmlElement)
            _table = t
        End Sub

        Default Public ReadOnly Property Item(ByVal i As Integer) As Row
            Get
                Return New Row(_table.Elements(Of W.TableRow).ElementAt(i))
            End Get
        End Property

        Public Sub Add(ByVal r As Row)
            _table.AppendChild(r.Element)
        End Sub

        Public Sub RemoveAt(ByVal i As Integer)
            _table.Elements(Of W.TableRow).ElementAt(i).Remove()
        End Sub
    End Class

    Public Class Row
        Friend ReadOnly Element As W.TableRow

        Friend Sub New(ByVal e As W.TableRow)
            Element = e
        End Sub

        Public Function Copy() As Row
            Return New Row(CType(Element.CloneNode(True), W.TableRow))
        End Function

        Public ReadOnly Property Cells As List(Of Cell)
            Get
                Return Element.Elements(Of W.TableCell).Select(Function(c) New Cell(c)).ToList
            End Get
        End Property
    End Class

    Public Class Cell
        Private ReadOnly _cell As W.TableCell

        Friend Sub New(ByVal c As W.TableCell)
            _cell = c
        End Sub

        Public Function GetParagraphs() As List(Of Paragraph)
            Return _cell.Elements(Of W.Paragraph).Select(Function(p) New Paragraph(p, Nothing)).ToList
        End Function
    End Class

End Namespace
