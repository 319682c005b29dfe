' Collects the helpers used when exporting job data to other formats. ReadJPGOptions or
' SetKMLJPGOptions must run first, because they set the private fields that ExpandPathToJPG reads
' to decide whether to copy each photo and how to write its name. ExtractClassList counts the
' _CLASS values in a file of one record per line. LoadFormDefinition turns a class's form file
' into field definitions. Shared helpers build a job header, choose the export folder and read
' styles from form files.
Imports System.IO
Public Class ExportHelper
    ''' <summary>
    ''' Folder where photos are copied to, and the prefix written before each photo name when
    ''' _bIncludePath is set.
    ''' </summary>
    Private _sJPGTargetFolder As String = ""
    Private _sJPGSourceFolder As String = ""
    ''' <summary>
    ''' When True, ExpandPathToJPG copies each named photo from _sJPGSourceFolder into
    ''' _sJPGTargetFolder.
    ''' </summary>
    Private _bCopyJPGs As Boolean = False
    Private _bIncludePath As Boolean = False
    ''' <summary>
    ''' Returns the bare name, or the target folder joined to it: target "C:\Out" and name "a.jpg"
    ''' give "C:\Out\a.jpg". Before either options method has run, the name is returned unchanged
    ''' and nothing is copied.
    ''' </summary>
    Public Function ExpandPathToJPG(sJPGName As String) As String
        Dim sPhotoSource As String
        Dim sRet As String

        sRet = sJPGName

        If _bIncludePath Then
            'Include path in JPG entry
            sRet = _sJPGTargetFolder & "\" & sJPGName
        End If

        If _bCopyJPGs Then
            sPhotoSource = _sJPGSourceFolder & "\" & sJPGName
            ' A missing source photo is skipped without error, but the path returned still points
            ' at the target folder. An existing copy in the target is overwritten.
            If System.IO.File.Exists(sPhotoSource) Then
                'Copy JPG into the folder holding the output
                System.IO.File.Copy(sPhotoSource, _sJPGTargetFolder & "\" & sJPGName, True)
            End If
        End If

        Return sRet

    End Function

    Public Sub ReadJPGOptions(sTargetFolder As String)
        Dim sExportPhoto As String
        Dim sExportCopyFolder As String

        sExportPhoto = pelritoUtils.GetConfigSetting("EXPORTPHOTO")

        _sJPGSourceFolder = pelritoUtils.GetMyDaldarixDesktopImageLibraryFolder

        ' In library mode nothing is copied, and any included path points at the library itself. A
        ' value matching none of these three branches leaves _bCopyJPGs and _sJPGTargetFolder as
        ' an earlier call or the defaults left them.
        If sExportPhoto = "LIBRARY" Or sExportPhoto = "" Then
            _bCopyJPGs = False
            _sJPGTargetFolder = _sJPGSourceFolder
        ElseIf sExportPhoto = "WITHJOB" Then
            _bCopyJPGs = True
            _sJPGTargetFolder = sTargetFolder
        ElseIf sExportPhoto = "SPECIFIC" Then
            _bCopyJPGs = True
            _sJPGTargetFolder = pelritoUtils.GetConfigSetting("EXPORTPHOTOSPECIFIC")
            If _sJPGTargetFolder = "" Then
                ' An empty specific-folder setting falls back to a PhotoStore folder under the
                ' data folder.
                _sJPGTargetFolder = pelritoUtils.GetMyDaldarixDesktopDataFolder() & "\PhotoStore"
            End If
            ' The target folder is created here so that later copies in ExpandPathToJPG have
            ' somewhere to go.
            System.IO.Directory.CreateDirectory(_sJPGTargetFolder)

        End If

        sExportCopyFolder = pelritoUtils.GetConfigSetting("EXPORTPHOTOPATH")
        ' Only the exact text "1" turns path prefixing on; any other value, including empty, turns
        ' it off.
        If sExportCopyFolder = "1" Then
            _bIncludePath = True
        Else
            _bIncludePath = False
        End If

    End Sub

    ''' <summary>
    ''' Used in place of ReadJPGOptions for KML output, ignoring the photo settings. With
    ''' _bIncludePath False, entries hold bare file names although the files are copied into the
    ''' images subfolder.
    ''' </summary>
    Public Sub SetKMLJPGOptions(sTargetFolder As String)

        'Intialise so that we always copy JPGs to the kml output folder
        'For ease of KMZ distribution

        _sJPGSourceFolder = pelritoUtils.GetMyDaldarixDesktopImageLibraryFolder

        _bCopyJPGs = True
        ' Job folder "C:\Job" gives "C:\Job\images".
        _sJPGTargetFolder = sTargetFolder & "\images"
        System.IO.Directory.CreateDirectory(_sJPGTargetFolder)
        _bIncludePath = False

    End Sub

    ''' <summary>
    ''' One entry per distinct class. Only ExtractClassList fills it, and it always sets iDelCount
    ''' to 0.
    ''' </summary>
    Public Structure ClassSummaryType
        Public sClass As String
        Public iCount As Integer
        Public iDelCount As Integer
    End Structure
    ''' <summary>
    ''' Classes are matched ignoring case, and each entry keeps the spelling of its first
    ''' occurrence, in order of first appearance. Lines "Tree", "TREE", "Pole" give Tree=2 and
    ''' Pole=1. Lines with no _CLASS are skipped.
    ''' </summary>
    Public Function ExtractClassList(sJFL As String) As List(Of ClassSummaryType)
        'Read JFL file and extract the list of unique classes and counts
        Dim myCSL As New List(Of ClassSummaryType)
        Dim [MyClass] As New ClassSummaryType
        Dim sLine As String
        Dim sClass As String
        Dim strRead As New StreamReader(sJFL)
        Dim iIndex As Integer
        Dim bFound As Boolean

        Do
            sLine = strRead.ReadLine()
            If sLine Is Nothing Then
                Exit Do
            End If
            sClass = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
            If sClass <> "" Then
                bFound = False
                For iIndex = 0 To myCSL.Count - 1
                    ' ClassSummaryType is a structure, so this is a copy. The write-back two lines
                    ' down is what stores the incremented count in the list.
                    [MyClass] = myCSL(iIndex)
                    If [MyClass].sClass.ToUpper = sClass.ToUpper Then
                        [MyClass].iCount += 1
                        myCSL(iIndex) = [MyClass]
                        bFound = True
                    End If
                Next
                If Not bFound Then
                    Dim NewClass As New ClassSummaryType
                    NewClass.sClass = sClass
                    NewClass.iCount = 1
                    NewClass.iDelCount = 0
                    myCSL.Add(NewClass)
                End If

            End If
        Loop

        strRead.Close()

        Return myCSL
    End Function


    ''' <summary>
    ''' The caller's list is cleared, then always starts with the _FOID and _EDITTED entries, even
    ''' when no form file exists. Photo and Sketch become C/99. Numeric becomes N with its
    ''' FieldDecimals. Date/Time becomes C/20, or D/10 when its Default is !DE or !D. Any other type
    ''' keeps its own text and FieldLength.
    ''' </summary>
    Public Sub LoadFormDefinition(sClass As String, myATP As List(Of ExportHelper.FieldDefEntry))
        ' Read a CLASS.FRM definition file and populate the FieldDefEntry list with the relevent fields from a .FRM file
        ' along with an entry for _FOID/1/32 "Feature GUID"
        '
        Dim sFormName As String = pelritoUtils.GetFormFilePath(sClass)
        Dim sLine As String
        Dim sFieldName As String
        Dim sFieldType As String
        Dim iFieldLength As Integer
        Dim iFieldDecs As Integer
        Dim strFD As StreamReader

        myATP.Clear()
        'Add in Feature GUID for identification
        myATP.Add(New FieldDefEntry("_FOID", "C", 32, 0))
        myATP.Add(New FieldDefEntry("_EDITTED", "C", 20, 0))

        If File.Exists(sFormName) Then
            sLine = ""
            sFieldName = ""
            iFieldDecs = 0

            strFD = New System.IO.StreamReader(sFormName)
            Do
                sLine = strFD.ReadLine
                If sLine Is Nothing Then
                    Exit Do
                End If
                sFieldName = pelritoUtils.ExtractJSONfield("FieldName", sLine)
                If sFieldName <> "" Then
                    ' Reset for every field so that only Numeric fields carry decimals.
                    iFieldDecs = 0
                    sFieldType = pelritoUtils.ExtractJSONfield("FieldType", sLine)
                    iFieldLength = pelritoUtils.toInt(pelritoUtils.ExtractJSONfield("FieldLength", sLine))
                    If (sFieldType = "Photo") Or (sFieldType = "Sketch") Then
                        sFieldType = "C"
                        iFieldLength = 99
                    ElseIf sFieldType = "Numeric" Then
                        sFieldType = "N"
                        iFieldDecs = pelritoUtils.toInt(pelritoUtils.ExtractJSONfield("FieldDecimals", sLine))
                    ElseIf sFieldType = "Date/Time" Then
                        sFieldType = "C"
                        iFieldLength = 20
                        If (pelritoUtils.ExtractJSONfield("Default", sLine) = "!DE") Or (pelritoUtils.ExtractJSONfield("Default", sLine) = "!D") Then
                            sFieldType = "D"
                            iFieldLength = 10
                        End If
                    End If

                    ' A field whose length comes out as 0 falls back to EstimateFieldLength. A
                    ' Numeric field with no length becomes N with length 32.
                    If iFieldLength = 0 Then
                        iFieldLength = EstimateFieldLength(sLine)
                    End If
                    myATP.Add(New FieldDefEntry(sFieldName, sFieldType, iFieldLength, iFieldDecs))
                End If
            Loop
            strFD.Close()

        End If

    End Sub

    Public Class FieldDefEntry
        Public sFieldName As String
        Public sFieldType As String
        Public iFieldLength As Integer
        Public iFieldDecs As Integer

        Sub New(sFieldName As String, sFieldType As String, iFieldLength As Integer, iFieldDecs As Integer)
            Me.sFieldName = sFieldName
            Me.sFieldType = sFieldType
            Me.iFieldLength = iFieldLength
            Me.iFieldDecs = iFieldDecs
        End Sub
    End Class
    ''' <summary>
    ''' Ignores the line and always returns 32.
    ''' </summary>
    Private Function EstimateFieldLength(sLine As String) As Integer
        'Come one - work it out anyway
        Dim iRet As Integer

        iRet = 32
        Return iRet
    End Function

    ''' <summary>
    ''' Fills each placeholder in turn and ends with a comma. The time is in 24-hour HH:mm form.
    ''' </summary>
    Public Shared Function mkJobHeader(sJobName As String, sUser As String) As String

        Dim sRet As String = "{Name:""!JOB"",User:""!USER"",DateCreated:""!DATE"",TimeCreated:""!TIME""},"
        sRet = sRet.Replace("!JOB", sJobName)
        sRet = sRet.Replace("!USER", sUser)
        sRet = sRet.Replace("!DATE", pelritoUtils.StandardDate(Now, False))
        sRet = sRet.Replace("!TIME", Now.ToString("HH:mm"))

        Return sRet

    End Function

    ''' <summary>
    ''' A configured folder wins; otherwise an Exports folder under the data folder is used. It is
    ''' created on every call.
    ''' </summary>
    Public Shared Function GetExportFolder() As String
        Dim sRet As String

        sRet = pelritoUtils.GetConfigSetting("EXPORTSPECIFIEDFOLDER")
        If sRet = "" Then
            sRet = pelritoUtils.GetMyDaldarixDesktopDataFolder & "\Exports"
        End If
        Directory.CreateDirectory(sRet)

        Return sRet
    End Function
    ''' <summary>
    ''' The form text of the last class is kept in Static variables across all calls. It is reread
    ''' only when the class name changes, compared case-sensitively. sRestyleField receives the
    ''' form's RestyleField, the field that RestyleOnAttribute restyles on, or "".
    ''' </summary>
    Public Shared Function FindAppropiateStyle(sClass As String, Optional ByRef sRestyleField As String = "") As String
        Static sFRM As String = ""
        Static sLastClass As String = ""

        Dim sStyling As String
        Dim sAnno As String
        Dim sFormName As String

        ' Cleared first so that the missing-file return below also hands back an empty field.
        sRestyleField = ""
        If sLastClass <> sClass Then
            sFormName = pelritoUtils.GetFormFilePath(sClass)
            ' A missing form file is still remembered as the last class with empty text. Later
            ' calls for the same class skip the file check and extract from that empty text.
            If Not File.Exists(sFormName) Then
                sLastClass = sClass
                sFRM = ""
                Return "Blue,3"
            End If
            sFRM = pelritoUtils.ReadCompleteFile(sFormName)
            sLastClass = sClass
        End If

        sStyling = pelritoUtils.ExtractJSONfield("FeatureStyling", sFRM)
        If sStyling = "" Then
            sStyling = "Blue,3"
        End If
        sRestyleField = pelritoUtils.ExtractJSONfield("RestyleField", sFRM)
        sAnno = pelritoUtils.ExtractJSONfield("MapAnno", sFRM)
        ' Styling "Red,2" with MapAnno "5" gives "Red,2,5"; an annotation value that does not
        ' convert above 0 adds nothing.
        If pelritoUtils.toInt(sAnno) > 0 Then
            sStyling = sStyling & "," & sAnno
        End If

        Return sStyling

    End Function

    ''' <summary>
    ''' Sets the line's _STYLE to the style that the class's form file gives, as
    ''' Restyle_value:"style", for the value the line holds in sRestyleField. A value that the
    ''' form gives no style for leaves the line as it was.
    ''' </summary>
    Public Shared Sub RestyleOnAttribute(ByRef sJFLline As String, sRestyleField As String, sClass As String)
        ' Rereads the form file on every call, unlike FindAppropiateStyle. A line whose field
        ' "Status" holds "Dead" looks up "Restyle_Dead".
        Dim sFRM As String = pelritoUtils.ReadCompleteFile(pelritoUtils.GetFormFilePath(sClass))
        Dim sStyle As String = pelritoUtils.ExtractJSONfield("Restyle_" & pelritoUtils.ExtractJSONfield(sRestyleField, sJFLline), sFRM)
        If sStyle <> "" Then sJFLline = pelritoUtils.ReplaceJSONfield("_STYLE", sStyle, sJFLline)
    End Sub

    ''' <summary>
    ''' mkJSONpair("Name", "Oak") returns Name:"Oak", with the field name unquoted and the value
    ''' wrapped in double quotes.
    ''' </summary>
    Public Shared Function mkJSONpair(sField As String, sValue As String) As String
        Return sField & ":""" & sValue & """"

    End Function


End Class
