Imports System.IO
Imports System.Globalization

''' <summary>
''' Shared helpers for every part: JFL key:"value" text, CSV fields, numbers and dates, settings,
''' the app folders, files and error reports.
''' </summary>
Public Class pelritoUtils

    ''' <summary>
    ''' Each key:"value" pair of a JFL line or form text as {key start, key end, value start,
    ''' value end, pair end}. Keys are unquoted; a quoted value runs to the quote that a comma, a
    ''' closing brace, a line end or the end of the text follows, so it may hold commas and colons.
    ''' </summary>
    Private Shared Function FindPairs(ByVal sText As String) As List(Of Integer())
        Dim lPairs As New List(Of Integer())
        Dim i As Integer = 0
        Dim n As Integer = sText.Length

        While i < n
            If "{},".IndexOf(sText(i)) >= 0 Or Char.IsWhiteSpace(sText(i)) Then
                i += 1
                Continue While
            End If
            Dim iColon As Integer = sText.IndexOf(":", i)
            If iColon < 0 Then Exit While
            ' Text with no colon on its line is not a pair: go on from the next line.
            Dim iBreak As Integer = sText.IndexOfAny({ControlChars.Cr, ControlChars.Lf}, i)
            If iBreak >= 0 And iBreak < iColon Then
                i = iBreak
                Continue While
            End If
            Dim iValStart As Integer = iColon + 1
            Dim iValEnd As Integer
            Dim iPairEnd As Integer
            If iValStart < n AndAlso sText(iValStart) = """" Then
                iValStart += 1
                iValEnd = iValStart
                Do
                    iValEnd = sText.IndexOf("""", iValEnd)
                    If iValEnd < 0 Then iValEnd = n : Exit Do
                    Dim k As Integer = iValEnd + 1
                    While k < n AndAlso sText(k) = " "c
                        k += 1
                    End While
                    If k >= n OrElse (",}" & vbCr & vbLf).IndexOf(sText(k)) >= 0 Then Exit Do
                    iValEnd += 1
                Loop
                iPairEnd = Math.Min(iValEnd + 1, n)
            Else
                iValEnd = sText.IndexOfAny({","c, "}"c, ControlChars.Cr, ControlChars.Lf}, iValStart)
                If iValEnd < 0 Then iValEnd = n
                iPairEnd = iValEnd
            End If
            lPairs.Add({i, iColon, iValStart, iValEnd, iPairEnd})
            i = iPairEnd
        End While
        Return lPairs
    End Function

    Private Shared Function FindPair(ByVal sKey As String, ByVal sText As String) As Integer()
        If sText Is Nothing Then Return Nothing
        For Each p As Integer() In FindPairs(sText)
            If String.Equals(sText.Substring(p(0), p(1) - p(0)).Trim, sKey, StringComparison.OrdinalIgnoreCase) Then Return p
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The value of a whole key, matched without regard to case; "" when absent.
    ''' </summary>
    Public Shared Function ExtractJSONfield(ByVal sKey As String, ByVal sText As String) As String
        Dim p As Integer() = FindPair(sKey, sText)
        If p Is Nothing Then Return ""
        Return sText.Substring(p(2), p(3) - p(2))
    End Function

    Public Shared Function ExtractJSONFieldNames(ByVal sText As String) As List(Of String)
        Return FindPairs(sText).Select(Function(p) sText.Substring(p(0), p(1) - p(0)).Trim).ToList
    End Function

    Public Shared Function ReplaceJSONfield(ByVal sKey As String, ByVal sValue As String, ByVal sText As String) As String
        Dim p As Integer() = FindPair(sKey, sText)
        If p Is Nothing Then Return sText
        Return sText.Substring(0, p(2)) & sValue & sText.Substring(p(3))
    End Function

    ''' <summary>
    ''' Removes the pair with the comma after it, or the one before it when it is the last pair.
    ''' </summary>
    Public Shared Function RemoveJSONfield(ByVal sKey As String, ByVal sText As String) As String
        Dim p As Integer() = FindPair(sKey, sText)
        If p Is Nothing Then Return sText
        Dim iStart As Integer = p(0)
        Dim iEnd As Integer = p(4)
        If iEnd < sText.Length AndAlso sText(iEnd) = ","c Then
            iEnd += 1
        ElseIf iStart > 0 AndAlso sText(iStart - 1) = ","c Then
            iStart -= 1
        End If
        Return sText.Remove(iStart, iEnd - iStart)
    End Function

    Public Shared Function getCSVField(ByVal iField As Integer, ByVal sText As String, ByVal sSep As String) As String
        Dim sFields() As String = sText.Split({sSep}, StringSplitOptions.None)
        If iField < 0 Or iField >= sFields.Length Then Return ""
        Return sFields(iField)
    End Function

    Public Shared Function getCSVFieldN(ByVal iField As Integer, ByVal sText As String, ByVal sSep As String) As Double
        Return toDouble(getCSVField(iField, sText, sSep))
    End Function

    Public Shared Function getCSVRemainingFields(ByVal iField As Integer, ByVal sText As String, ByVal sSep As String) As String
        Return String.Join(sSep, sText.Split({sSep}, StringSplitOptions.None).Skip(iField))
    End Function

    Public Shared Function getCharCount(ByVal sText As String, ByVal sChar As String) As Integer
        Return sText.Count(Function(c) c = sChar)
    End Function

    ''' <summary>
    ''' The number that the text starts with, as Val reads it: "." is the decimal point in any
    ''' culture, "2}" gives 2, and text that is not a number gives 0.
    ''' </summary>
    Public Shared Function toDouble(ByVal sText As String) As Double
        Return Val(sText)
    End Function

    Public Shared Function toInt(ByVal sText As String) As Integer
        Return CInt(Math.Truncate(toDouble(sText)))
    End Function

    ''' <summary>
    ''' dd/MM/yyyy, with HH:mm:ss after a space when bWithTime is set.
    ''' </summary>
    Public Shared Function StandardDate(ByVal dDate As Date, ByVal bWithTime As Boolean) As String
        Return dDate.ToString(If(bWithTime, "dd/MM/yyyy HH:mm:ss", "dd/MM/yyyy"), CultureInfo.InvariantCulture)
    End Function

    Public Shared Function ToDate(ByVal sText As String) As Date
        Dim d As Date
        Dim sFormats() As String = {"dd/MM/yyyy HH:mm:ss", "dd/MM/yyyy HH:mm", "dd/MM/yyyy"}
        If Date.TryParseExact(sText.Trim, sFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Date.TryParse(sText, CultureInfo.InvariantCulture, DateTimeStyles.None, d)
        Return d
    End Function

    Public Shared Function SQLDate(ByVal dDate As Date, ByVal bWithTime As Boolean) As String
        Return dDate.ToString(If(bWithTime, "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd"), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A key:"value" setting from Settings.txt in the app folder; "" when unset.
    ''' </summary>
    Public Shared Function GetConfigSetting(ByVal sKey As String) As String
        Return ExtractJSONfield(sKey, ReadCompleteFile(GetMyKmaticFolder() & "\Settings.txt"))
    End Function

    Public Shared Function GetMyKmaticFolder() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\K-matic"
    End Function

    Public Shared Function GetMyKmaticFormsFolder() As String
        Return GetMyKmaticFolder() & "\Forms"
    End Function

    Public Shared Function GetFormFilePath(ByVal sClass As String) As String
        Return GetMyKmaticFormsFolder() & "\" & sClass & ".FRM"
    End Function

    ''' <summary>
    ''' The desktop data folder, holding Exports, PhotoStore and PostCodes.
    ''' </summary>
    Public Shared Function GetMyDaldarixDesktopDataFolder() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Daldarix"
    End Function

    Public Shared Function GetMyDaldarixDesktopImageLibraryFolder() As String
        Return GetMyDaldarixDesktopDataFolder() & "\ImageLibrary"
    End Function

    Public Shared Function GetTempFolder() As String
        Return Path.GetTempPath.TrimEnd("\"c, "/"c)
    End Function

    Public Shared Sub AppendToFile(ByVal sPath As String, ByVal sLine As String)
        File.AppendAllText(sPath, sLine & Environment.NewLine)
    End Sub

    ''' <summary>
    ''' The whole text of a file, or "" when it does not exist.
    ''' </summary>
    Public Shared Function ReadCompleteFile(ByVal sPath As String) As String
        If Not File.Exists(sPath) Then Return ""
        Return File.ReadAllText(sPath)
    End Function

    Public Shared Function ReadAllLines(ByVal sPath As String) As List(Of String)
        Return File.ReadAllLines(sPath).ToList
    End Function

    Public Shared Sub DeleteFile(ByVal sPath As String)
        If File.Exists(sPath) Then File.Delete(sPath)
    End Sub

    Public Shared Sub DeleteFiles(ByVal sFolder As String, ByVal sPattern As String)
        For Each sFile As String In Directory.GetFiles(sFolder, sPattern)
            File.Delete(sFile)
        Next
    End Sub

    Public Shared Function isOdd(ByVal iValue As Integer) As Boolean
        Return iValue Mod 2 <> 0
    End Function

    ''' <summary>
    ''' Reports without a dialog, so unattended runs go on: the console and the day log.
    ''' </summary>
    Public Shared Sub ShowError(ByVal sMessage As String)
        Console.WriteLine(sMessage)
        AppendToFile(GetTempFolder() & "\" & Date.Now.ToString("ddMMMyy") & ".log", Date.Now.ToString("HH:mm:ss") & " " & sMessage)
    End Sub

End Class
