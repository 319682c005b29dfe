' A caller of pelrito: prints the classes of a JFL job file, then writes a Word report for each
' record whose class has a template in the forms folder's Templates.
Module Program
    Function Main(args() As String) As Integer
        If args.Length = 0 Then
            Console.WriteLine("usage: example.exe job.jfl [report.docx]")
            Return 1
        End If
        Dim sJFL As String = Path.GetFullPath(args(0))
        Dim sDOCX As String = Path.GetFullPath(If(args.Length > 1, args(1), Path.ChangeExtension(sJFL, ".docx")))

        For Each c As ExportHelper.ClassSummaryType In New ExportHelper().ExtractClassList(sJFL)
            Console.WriteLine(c.sClass & ": " & c.iCount)
        Next

        Call New clsJFLtoDOCX().ConvertJFLtoDOCX(sJFL, sDOCX, False)
        Dim sParts As String = Path.Combine(Path.GetDirectoryName(sDOCX), Path.GetFileNameWithoutExtension(sDOCX) & "_Files")
        For Each sFile As String In Directory.GetFiles(sParts)
            Console.WriteLine("written: " & sFile)
        Next
        Return 0
    End Function
End Module
