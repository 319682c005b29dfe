' Moves feature records between line-based JSON files and the layers of an ArcGIS map document, in
' both directions. ConvertJFLtoMXD reads the input one line at a time and keeps the lines whose
' _CLASS matches the requested class. It opens the right map document, switching documents when a
' line's JobID remaps it, and passes each kept line to ApplyEntityToMXD. ConvertMXDtoJFL opens one
' document and calls FindAndConvertEsriLayer to write JSON lines from a layer. Both share the open
' document, its first map and a per-layer cache of classInfo. Every step reports through the
' progress event, and all severities except DEBUG are also appended to a daily log file.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS
Imports System.IO

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Partial Public Class clsJFLtoMXD

    ''' <summary>
    ''' Raised by the raise* helpers below, so a listener sees every message, warning and error in
    ''' the order they happen.
    ''' </summary>
    Public Event progress(ByVal sender As Object, ByVal e As ProgressEventArgs)
    Private _gsCompany As String

    ''' <summary>
    ''' First map of the open document, set by OpenMXD and cleared by closeMXD.
    ''' </summary>
    Private _map As ESRI.ArcGIS.Carto.Map = Nothing
    ''' <summary>
    ''' The one map document open at a time; OpenMXD closes any previous one before opening another.
    ''' </summary>
    Private _mxd As ESRI.ArcGIS.Carto.MapDocument = Nothing

    ''' <summary>
    ''' Keyed by the upper-cased layer name, so "Trees" and "TREES" share one entry. The cached
    ''' feature class in each entry is cleared whenever a different document is opened.
    ''' </summary>
    Private classDictionary As New Dictionary(Of String, classInfo)

    ''' <summary>
    ''' When True, a lookup value stored as "code|description" is committed as its code only.
    ''' </summary>
    Private _bCommitLookups As Boolean = True
    Private _bCommitOnlyEdits As Boolean = True
    ''' <summary>
    ''' Photo path template taken from EXPORTPHOTOSPECIFIC. When it is unset or empty, mkHyperLink
    ''' leaves values unchanged.
    ''' </summary>
    Private _sJPGHyperPath As String
    ''' <summary>
    ''' Writes to one log file per day in the temp folder, named by ddMMMyy. With bUnderline set, it
    ''' adds a row of dashes as long as the timestamped line.
    ''' </summary>
    Private Sub AddLogEntry(ByVal sMsg As String, Optional ByVal bUnderline As Boolean = False)
        Dim sPath As String = pelritoUtils.GetTempFolder() & "\" & Date.Now.ToString("ddMMMyy") & ".log"
        Dim sLine As String = Date.Now.ToString("HH:mm:ss") & " " & sMsg
        pelritoUtils.AppendToFile(sPath, sLine)
        If bUnderline Then pelritoUtils.AppendToFile(sPath, New String("-"c, sLine.Length))
    End Sub
    Private Sub raiseError(ByVal msg As String)
        AddLogEntry("ERROR :" & msg)
        RaiseEvent progress(Me, New ProgressEventArgs(ProgressEventArgs.enumSeverity.ERR, msg))
    End Sub
    Private Sub raiseWarning(ByVal msg As String)
        AddLogEntry("WARNING :" & msg)
        RaiseEvent progress(Me, New ProgressEventArgs(ProgressEventArgs.enumSeverity.WARNING, msg))
    End Sub

    Private Sub raiseMessage(ByVal msg As String)
        AddLogEntry(msg)
        RaiseEvent progress(Me, New ProgressEventArgs(ProgressEventArgs.enumSeverity.MESSAGE, msg))
    End Sub

    ''' <summary>
    ''' Debug text goes only to listeners, never to the log file.
    ''' </summary>
    Private Sub raiseDebug(ByVal msg As String)
        RaiseEvent progress(Me, New ProgressEventArgs(ProgressEventArgs.enumSeverity.DEBUG, msg))
    End Sub

    Private Sub raiseInfo(ByVal msg As String)
        AddLogEntry("INFO :" & msg)
        RaiseEvent progress(Me, New ProgressEventArgs(ProgressEventArgs.enumSeverity.INFO, msg))
    End Sub
    ''' <summary>
    ''' Any value containing ".jpg" in any case is rewritten, even when that text is not at the end.
    ''' With template "img ''$VALUE$''" and value "a.jpg", substitution gives img ''a.jpg'', and
    ''' each '' then becomes a double quote. Without $VALUE$, a template "pics" gives "pics/a.jpg".
    ''' </summary>
    Private Function mkHyperLink(sValue As String) As String
        'if this is a JPG and the JPG path is set, re-write the JPG path to be a hyper path
        If sValue.ToUpper.Contains(".JPG") = False Then Return sValue
        If _sJPGHyperPath = "" Then Return sValue

        If _sJPGHyperPath.Contains("$VALUE$") Then
            sValue = _sJPGHyperPath.Replace("$VALUE$", sValue)
            ' The replacement runs after substitution, so any '' already in the value also turns
            ' into a double quote.
            sValue = sValue.Replace("''", Chr(34))
        Else
            sValue = _sJPGHyperPath & "/" & sValue
        End If

        Return sValue

    End Function
    ''' <summary>
    ''' Finds or creates the feature for the FOID, then sets its shape from _GEOM and its attributes
    ''' from the other JSON fields. It saves the feature once at the end. Any exception is reported
    ''' as an error and the line is skipped.
    ''' </summary>
    Private Sub updateOrInsert(ByVal sClass As String, ByVal sFOID As String, ByVal sJSON As String, ByVal info As classInfo)

        Try
            Dim ESRIFC As IFeatureClass = info.ESRIFC

            ' With the default CreateNewFeature, an unmatched FOID yields a new feature that is
            ' already stored, so Nothing only arrives after a failed search or if creation yields
            ' nothing.
            Dim ESRIFeat As IFeature = FindESRI(info, sFOID) 'returns a cached feature if found - or searches the table 
            If ESRIFeat Is Nothing Then
                Exit Sub
            End If

            ' The class's shape type is passed so that point WKT is only applied to a point class.
            updateNonEventDataFields(sJSON, ESRIFeat, ESRIFC.ShapeType)

            'Now add event data fields
            Dim lsNames As List(Of String) = pelritoUtils.ExtractJSONFieldNames(sJSON)
            For Each sName As String In lsNames
                Dim sValue As String = pelritoUtils.ExtractJSONfield(sName, sJSON)
                'look for the _EDITTED field - leave this, as it may-well be used to set a system wide "EDITTED" status tick-box - useful for progress peers
                If sName = "_EDITTED" Then sName = "EDITTED"
                If Not sName.StartsWith("_") Then
                    ' JSON names may contain spaces, which field names cannot, so "Tree Height" is
                    ' matched to field Tree_Height.
                    Dim sFieldName As String = sName.Replace(" ", "_")
                    If _bCommitLookups Then
                        If sValue.Contains("|") Then
                            ' "A|Alpha" becomes "A", the first |-separated part.
                            sValue = pelritoUtils.getCSVField(0, sValue, "|")
                        End If
                    End If
                    ' Fields the layer lacks or that are read-only are skipped silently, so the
                    ' JSON can carry more names than the layer has.
                    updateEsriFeatureIfFieldExists(ESRIFeat, sFieldName, mkHyperLink(sValue))
                End If
            Next
            ' A single Store after all fields are set writes the shape and attributes together.
            ESRIFeat.Store()
        Catch ex As Exception
            raiseError(ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Chooses the builder by the WKT prefix. POINT text is only converted when the target class is
    ''' a point class, and otherwise yields Nothing. POLYGON and LINESTRING are built whatever the
    ''' class type, and a mismatch surfaces when the shape is assigned. Empty or unrecognised text
    ''' gives Nothing, which leaves the feature's shape unchanged.
    ''' </summary>
    Private Function makeEsriGeometry(ByVal sGEOM As String, ByVal esriGeomType As esriGeometryType) As IGeometry
        Dim ESRIGeom As IGeometry = Nothing
        If sGEOM.Length > 0 Then
            If sGEOM.StartsWith("POINT") Then
                raiseMessage("making point")
                If esriGeomType = esriGeometryType.esriGeometryPoint Then
                    ESRIGeom = makeEsriPoint(sGEOM)
                End If
            ElseIf sGEOM.StartsWith("POLYGON") Then
                raiseMessage("making poly")
                ESRIGeom = makeEsriPolygon(sGEOM)
            ElseIf sGEOM.StartsWith("LINESTRING") Then
                raiseMessage("making line")
                ESRIGeom = makeEsriPolyline(sGEOM)
            End If
        End If
        Return ESRIGeom
    End Function
    ''' <summary>
    ''' Builds the ring from the parsed vertices in order. An empty vertex list returns Nothing, and
    ''' any failure is reported and also returns Nothing.
    ''' </summary>
    Private Function makeEsriPolygon(ByVal sCoords As String) As ESRI.ArcGIS.Geometry.Polygon
        Dim poly As ESRI.ArcGIS.Geometry.Polygon = Nothing
        Try

            Dim lsPts As New List(Of pelritoMaths.dPT3d)
            pelritoMaths.WKTtoPTS(sCoords, lsPts)
            raiseMessage("Adding " & lsPts.Count.ToString & " nodes")
            If lsPts.Count > 0 Then
                poly = New Polygon
                For Each pt As pelritoMaths.dPT3d In lsPts
                    Dim esribPT As Point = makeEsriNode(pt)
                    poly.AddPoint(esribPT, Reflection.Missing.Value, Reflection.Missing.Value)
                Next
                If lsPts.Count > 1 Then
                    ' Only closes the ring when the ends are more than 0.005 coordinate units
                    ' apart. For example, first (0,0) and last (1,0) gives a repeated (0,0) at the
                    ' end, while ends 0.001 apart are left as they are.
                    If pelritoMaths.GetDist(lsPts.First.X, lsPts.First.Y, lsPts.Last.X, lsPts.Last.Y) > 0.005 Then
                        'close the polygon if necessary
                        Dim EsriBPT As Point = makeEsriNode(lsPts.First)
                        poly.AddPoint(EsriBPT, Reflection.Missing.Value, Reflection.Missing.Value)
                    End If
                End If
            End If
        Catch ex As Exception
            raiseError("Error Creating Polygon Geom:" & ex.Message)
            poly = Nothing
        End Try
        Return poly
    End Function
    ''' <summary>
    ''' Same vertex copying as makeEsriPolygon but without closing. Failures return Nothing without
    ''' any report.
    ''' </summary>
    Private Function makeEsriPolyline(ByVal sCoords As String) As ESRI.ArcGIS.Geometry.Polyline
        Dim Poly As ESRI.ArcGIS.Geometry.Polyline = Nothing
        Try
            Dim lsPts As New List(Of pelritoMaths.dPT3d)
            pelritoMaths.WKTtoPTS(sCoords, lsPts)
            If lsPts.Count > 0 Then
                Poly = New ESRI.ArcGIS.Geometry.Polyline
                For Each pt As pelritoMaths.dPT3d In lsPts
                    Dim esribPT As Point = makeEsriNode(pt)
                    Poly.AddPoint(esribPT, Reflection.Missing.Value, Reflection.Missing.Value)
                Next

            End If
        Catch ex As Exception
            Poly = Nothing
        End Try
        Return Poly
    End Function
    Private Function trimBracketsAndSpaces(s As String) As String
        ' Strips parentheses and spaces from both ends only, so "( 1 2 )" becomes "1 2".
        Return s.Trim("("c, ")"c, " "c)
    End Function
    ''' <summary>
    ''' Copies X, Y and Z from the parsed vertex into a new ArcObjects point.
    ''' </summary>
    Private Function makeEsriNode(ByVal ptNode As pelritoMaths.dPT3d) As Point
        Dim point As Point = Nothing
        Try
            point = New Point
            point.X = ptNode.X
            point.Y = ptNode.Y
            point.Z = ptNode.Z
        Catch ex As Exception
            point = Nothing
        End Try
        Return point
    End Function
    Private Function makeEsriPoint(ByVal sGEOM As String) As Point
        ' Parsing runs outside the Try, so bad point text throws to the caller.
        ' updateNonEventDataFields then reports it.
        Dim ptRaw As pelritoMaths.dPT3d = pelritoMaths.WKTtoPT(sGEOM)
        Dim point As Point = Nothing
        Try
            point = New Point
            point.X = ptRaw.X
            point.Y = ptRaw.Y
            point.Z = ptRaw.Z
        Catch ex As Exception
            point = Nothing
        End Try
        Return point
    End Function
    Private Sub updateNonEventDataFields(ByVal sJSON As String, ByVal ESRIFeat As IFeature, ByVal esriGeomType As esriGeometryType)
        'sets up the "non-event" fields of the ESRI feature

        'Update Geometry
        Try
            ' An empty or missing _GEOM yields no geometry, so the feature keeps its existing
            ' shape.
            Dim ESRIGeom As IGeometry = makeEsriGeometry(pelritoUtils.ExtractJSONfield("_GEOM", sJSON), esriGeomType)
            If Not ESRIGeom Is Nothing Then
                ESRIFeat.Shape = ESRIGeom
            End If
        Catch ex As Exception
            ' A shape the feature refuses leaves it the one it had.
            raiseError("Incorrect Geometry Type:" & pelritoUtils.ExtractJSONfield("_GEOM", sJSON) & " Error=" & ex.Message)
        End Try
    End Sub
    Private Sub updateEsriFeatureIfFieldExists(ByVal ESRIFeat As IFeature, ByVal key As String, ByVal value As String)
        'checks for the existence of a field and if so - updates it
        Dim fieldIndex As Integer = ESRIFeat.Class.FindField(key.Trim)
        If fieldIndex > -1 Then
            If ESRIFeat.Fields.Field(fieldIndex).Editable Then
                Try
                    raiseMessage("Appying " & key & "=" & value)
                    ' The value is always a string, and ArcObjects converts it to the field's
                    ' type. A value it cannot convert becomes a warning, and the other fields are
                    ' still applied.
                    ESRIFeat.Value(fieldIndex) = value
                Catch ex As Exception
                    raiseWarning(ex.Message)
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the first feature whose FOID equals sFOID. When there is none, it creates a feature,
    ''' tags it with the FOID and stores it, unless CreateNewFeature is False. An empty FOID skips
    ''' the search and always creates an untagged feature in the default case.
    ''' </summary>
    Private Function FindESRI(ByVal info As classInfo, ByVal sFOID As String, Optional ByVal CreateNewFeature As Boolean = True) As Feature
        Dim ESRIFC As IFeatureClass = info.ESRIFC

        Dim ESRIFeat As Feature = Nothing
        'first - look for a real FOID
        If sFOID.Length > 0 Then
            Try
                Dim ESRIQuery As IQueryFilter = New QueryFilter
                raiseMessage("Searching On FOID:" & sFOID & " in " & ESRIFC.AliasName)
                Dim ESRIFeatCursor As IFeatureCursor

                Dim FOIDfield As String = "FOID"
                ' The field name is wrapped in the class's delimiters, and single quotes in the
                ' value are doubled. With the default double-quote delimiters, FOID a'b gives
                ' "FOID" = 'a''b'.
                ESRIQuery.WhereClause = info.fieldPrefix & FOIDfield & info.fieldSuffix & " = '" & sFOID.Replace("'", "''") & "'"
                ESRIFeatCursor = ESRIFC.Search(ESRIQuery, False)
                ' Only the first match is used; other features with the same FOID are left as they
                ' are.
                ESRIFeat = ESRIFeatCursor.NextFeature
                If Not ESRIFeat Is Nothing Then
                    raiseMessage("Updating Feature:" & "'" & sFOID & "'" & ESRIFeat.OID)
                    Return ESRIFeat
                End If
            Catch ex As Exception
                ' After a search error no feature is created, as the FOID may already stand in the
                ' layer.
                raiseError("FOID Search Error:" & "'" & sFOID & "'" & ex.Message)
                Return Nothing
            End Try
        End If
        'No real FOID - create a new feature

        If CreateNewFeature Then
            raiseMessage("Create New FOID:" & sFOID)
            ESRIFeat = ESRIFC.CreateFeature
            If sFOID.Length > 0 Then
                Dim fieldIndex As Integer = ESRIFC.FindField("FOID")
                If fieldIndex > -1 Then
                    If ESRIFeat.Fields.Field(fieldIndex).Editable Then
                        Try
                            ' A FOID the field refuses is ignored, so the new feature is still
                            ' stored untagged.
                            ESRIFeat.Value(fieldIndex) = sFOID
                        Catch ex As Exception

                        End Try
                    End If
                End If
            End If
            ' Storing straight away gives the new feature its object ID before the attributes are
            ' filled in.
            ESRIFeat.Store()
            raiseMessage("New FOID Saved:" & sFOID)
            Return ESRIFeat
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Returns False, after reporting the error, when the document cannot be opened. When the
    ''' document has no maps, _map stays Nothing.
    ''' </summary>
    Private Function OpenMXD(ByVal sMXDfile As String) As Boolean

        Try
            If Not _mxd Is Nothing Then
                closeMXD()
            End If
            _mxd = New MapDocument
            raiseMessage("Opening:" & System.IO.Path.GetFileName(sMXDfile))
            raiseDebug("Opening:" & sMXDfile)
            _mxd.Open(sMXDfile)
            raiseDebug("Opened:" & sMXDfile)

            Dim MapCount As Integer = _mxd.MapCount

            'Get the first map from the document file 

            If MapCount > 0 Then
                ' Only map 0 is used; layers in any other map of the document are not seen.
                _map = _mxd.Map(0)
            End If
            If MapCount > 1 Then
                raiseWarning("Mxd contains more than one map - only 1st map will be used")
            End If
        Catch ex As Exception
            raiseError(ex.Message())
            Return False
        End Try
        Return True
    End Function
    Private Sub closeMXD()
        Try
            ' The map reference is dropped before the document closes, so no map from a closed
            ' document is kept.
            _map = Nothing
            If Not _mxd Is Nothing Then
                _mxd.Close()
                _mxd = Nothing
            End If
        Catch ex As Exception
            raiseError(ex.Message)
        End Try
    End Sub
    Private Sub initialise()

        ' Binds the Engine licence. This must happen before any ArcObjects geometry or document
        ' objects are created, so both public conversions call it first.
        RuntimeManager.BindLicense(ESRI.ArcGIS.ProductCode.Engine)

    End Sub

    Private Sub shutdown()
        closeMXD()
    End Sub

    ''' <summary>
    ''' Per-layer state: the document it belongs to, the cached feature class, and the characters
    ''' that wrap field names in query where-clauses.
    ''' </summary>
    Private Class classInfo
        Public mxdFile As String = ""
        Public ESRIFC As FeatureClass = Nothing
        Public fieldPrefix As String = """"
        Public fieldSuffix As String = """"

    End Class
    Public Function ConvertJFLtoMXD(ByVal sJFL As String, ByVal sMXDfile As String, ByVal sJFLClass As String, ByVal sESRILayer As String) As Integer
        raiseMessage("Starting ESRI commit of '" & sJFLClass & "' to " & sMXDfile)

        Dim iCount As Integer = 0

        ' Only an explicit "0" changes the field. The value lives on the instance, so it carries
        ' over to later calls.
        If pelritoUtils.GetConfigSetting("COMMITONLYEDITS") = "0" Then
            _bCommitOnlyEdits = False
        End If
        If pelritoUtils.GetConfigSetting("EXPORTPHOTOPATH") = "1" Then
            _sJPGHyperPath = pelritoUtils.GetConfigSetting("EXPORTPHOTOSPECIFIC")
        End If
        Dim bUpdateOSIDs As Boolean = False
        Dim sCompany As String = pelritoUtils.GetConfigSetting("COMPANY")
        ' For the Ordnance Survey configuration, FOIDs that start with "ESRI" are replaced by the
        ' record's FeatureID when it has one.
        If sCompany.ToUpper = "ORDNANCESURVEY" Then bUpdateOSIDs = True

        Dim sr As StreamReader = Nothing
        Try
            Dim sLastMXDfile As String = ""
            Dim info As classInfo = Nothing

            initialise()
            raiseMessage("Initialised OK")
            sr = New StreamReader(sJFL)
            Do
                Dim sLine As String = sr.ReadLine
                If sLine Is Nothing Then Exit Do
                Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
                Dim sJobID As String = pelritoUtils.ExtractJSONfield("JobID", sLine)
                Dim sFOID As String = pelritoUtils.ExtractJSONfield("_FOID", sLine)
                If bUpdateOSIDs And sFOID.StartsWith("ESRI") Then
                    Dim sOSID = pelritoUtils.ExtractJSONfield("FeatureID", sLine)
                    If sOSID <> "" Then sFOID = sOSID
                End If
                ' The class match ignores case. Lines of other classes are read and discarded
                ' without being counted.
                If sClass.ToUpper = sJFLClass.ToUpper Then
                    raiseMessage("Processing " & sClass & " " & sFOID)
                    If classDictionary.ContainsKey(sESRILayer.ToUpper) Then
                        info = classDictionary(sESRILayer.ToUpper)
                    Else
                        info = New classInfo
                        info.mxdFile = sMXDfile
                        classDictionary.Add(sESRILayer.ToUpper, info)
                    End If

                    ' A line with a JobID redirects the commit to the document named after that
                    ' job, in the same folder as the given document.
                    If sJobID <> "" Then

                        ' TrimEnd removes trailing lowercase "s", so "Trees" gives "CV_Tree" and
                        ' "sites" gives "CV_site". The layer and document stay remapped for all
                        ' later lines.
                        sESRILayer = "CV_" & sClass.TrimEnd("s"c)
                        ' With document "D:\maps\base.mxd" and JobID "J7", the target becomes
                        ' "D:\maps\J7.MXD".
                        sMXDfile = System.IO.Path.GetDirectoryName(sMXDfile) & "\" & sJobID & ".MXD"
                        info.mxdFile = sMXDfile
                        raiseMessage("Remapped MXD:" & sMXDfile & " layer " & sESRILayer)

                    End If
                    If info.mxdFile <> "" Then
                        ' When the target document changes, every cached feature class is dropped,
                        ' because it belongs to the old document. The old document is then closed
                        ' and the new one opened.
                        If sMXDfile <> sLastMXDfile Then
                            For Each i As classInfo In classDictionary.Values
                                i.ESRIFC = Nothing
                            Next
                            If sLastMXDfile <> "" Then
                                closeMXD()
                                sLastMXDfile = ""
                            End If
                            ' sLastMXDfile is only set when the open succeeds, so a document that
                            ' fails to open is tried again for the next line.
                            If OpenMXD(info.mxdFile) Then sLastMXDfile = info.mxdFile
                        End If
                        ApplyEntityToMXD(sESRILayer, sFOID, sLine, info)
                        ' Counts the lines handed to ApplyEntityToMXD, not features that were
                        ' written successfully.
                        iCount += 1
                    End If
                End If
            Loop
            sr.Close()
            If sLastMXDfile <> "" Then
                closeMXD()
                sLastMXDfile = ""
            End If
        Catch ex As Exception
            ' -1 signals failure to the caller. The exception text goes to the trace output only,
            ' not to the progress event or the log.
            iCount = -1
            Diagnostics.Trace.Write(ex.Message)
        Finally
            ' Runs even after an exception, so the input file and the document are always closed.
            If Not sr Is Nothing Then sr.Close()
            shutdown()
        End Try
        raiseMessage("ESRI Commit Completed")
        Return iCount
    End Function

    ''' <summary>
    ''' Exports the feature's shape as WKT according to the class's shape type. A missing Z (NaN on
    ''' shapes that carry no Z values) becomes 0. Shape types other than point, polygon and polyline
    ''' export as an empty string.
    ''' </summary>
    Private Function ESRIToWKT(ByVal ESRIFeature As IFeature, esriGeomType As esriGeometryType) As String
        Dim ESRIGeom As IGeometry = ESRIFeature.Shape
        ' A feature without a shape exports an empty one.
        If ESRIGeom Is Nothing Then Return ""
        If esriGeomType = esriGeometryType.esriGeometryPoint Then
            Dim ESRIPoint As Point = ESRIGeom
            Dim Z As Double = ESRIPoint.Z
            If Double.IsNaN(Z) Then Z = 0
            Dim ptNode As New pelritoMaths.dPT3d(ESRIPoint.X, ESRIPoint.Y, Z)
            Return ptNode.asWKT
        ElseIf esriGeomType = esriGeometryType.esriGeometryPolygon Or esriGeomType = esriGeometryType.esriGeometryPolyline Then
            Dim bPoly As Boolean = False
            If esriGeomType = esriGeometryType.esriGeometryPolygon Then bPoly = True
            Dim esriNodes As New List(Of pelritoMaths.dPT3d)
            ' The polygon or polyline is read through its point collection. Each vertex is copied
            ' into a fresh point with QueryPoint and added in order.
            Dim FLPoly As IPointCollection = ESRIGeom
            For i As Integer = 0 To FLPoly.PointCount - 1
                Dim point As ESRI.ArcGIS.Geometry.Point = New Point
                FLPoly.QueryPoint(i, point)
                Dim pt As New pelritoMaths.dPT3d(point.X, point.Y, point.Z)
                If Double.IsNaN(pt.Z) Then pt.Z = 0
                esriNodes.Add(pt)
            Next
            ' bPoly tells the writer to produce polygon rather than line WKT from the same vertex
            ' list.
            Dim sWKT As String = pelritoMaths.PolyLinetoWKT(esriNodes, bPoly)
            Return sWKT
        End If

        Return ""

    End Function
    ''' <summary>
    ''' Writes one JSON line per matching feature to sJFL, replacing the file. The line holds
    ''' _CLASS, _GEOM, every field except SHAPE and OBJECTID keyed by alias, and _FOID. It returns
    ''' the number of lines written. A search error is reported and stops the export, but the lines
    ''' already written are kept and counted.
    ''' </summary>
    Private Function ConvertEsriLayerToJFL(ByVal sJFLClass As String, ByVal sJFL As String, ByVal sFilter As String, info As classInfo) As Integer
        Dim iCount As Integer = 0

        ' The writer is created outside the Try, so a file that cannot be created throws to the
        ' caller.
        Dim sw As New StreamWriter(sJFL)
        'QueryFilter
        Try
            Dim ESRIFC As IFeatureClass = info.ESRIFC

            'first we query the DB for features with a blank lookup 
            Dim ESRIFeatX As Feature = Nothing
            'first - look for a real FOID
            Try
                Dim ESRIQuery As IQueryFilter = New QueryFilter
                raiseMessage("Searching On non blank FOID")
                Dim ESRIFeatCursor As IFeatureCursor

                If sFilter.StartsWith("SELECT") Then
                    Dim FOIDfield As String = "FOID"
                    ' A filter starting with SELECT exports only features whose FOID is not blank.
                    ESRIQuery.WhereClause = info.fieldPrefix & FOIDfield & info.fieldSuffix & " <> ''"
                ElseIf sFilter.StartsWith("WHERE") Then
                    ' Skips "WHERE " (six characters including the space), so "WHERE TYPE=1"
                    ' becomes the clause "TYPE=1". Any other filter leaves the clause empty, so
                    ' every feature is read.
                    ESRIQuery.WhereClause = sFilter.Substring(6)
                End If
                ESRIFeatCursor = ESRIFC.Search(ESRIQuery, False)
                ESRIFeatX = ESRIFeatCursor.NextFeature
                Do While Not ESRIFeatX Is Nothing
                    raiseMessage("Exporting Feature:" & "'" & ESRIFeatX.OID)
                    Dim sJSON As String = "{"
                    sJSON &= ExportHelper.mkJSONpair("_CLASS", sJFLClass) & ","
                    Dim sWKT As String = ESRIToWKT(ESRIFeatX, ESRIFC.ShapeType)
                    sJSON &= ExportHelper.mkJSONpair("_GEOM", sWKT) & ","
                    'now export all the fields in the class for which a corresponding JFL field can be found

                    Dim bGotFOID As Boolean = False
                    For i As Integer = 0 To ESRIFeatX.Fields.FieldCount - 1
                        Dim sAttName As String = ESRIFeatX.Fields.Field(i).AliasName
                        Dim sAttValue As String = ""
                        ' SHAPE and OBJECTID (in any case) are dropped. The geometry is already in
                        ' _GEOM, and the object ID is specific to this layer.
                        If sAttName.ToUpper = "SHAPE" Then
                            sAttName = ""
                        End If
                        If sAttName.ToUpper = "OBJECTID" Then
                            sAttName = ""
                        End If
                        If sAttName <> "" Then
                            If Not ESRIFeatX.Value(i) Is Nothing Then
                                Try
                                    ' A value that cannot be turned into a string, such as a
                                    ' database null, is exported as an empty string.
                                    sAttValue = ESRIFeatX.Value(i)
                                Catch
                                    sAttValue = ""
                                End Try
                            End If
                        End If
                        ' This comparison is case-sensitive: only a field whose alias is exactly
                        ' "FOID" becomes _FOID.
                        If sAttName = "FOID" Then
                            sAttName = "_FOID"
                            bGotFOID = True
                        End If
                        If sAttName <> "" Then
                            sJSON &= ExportHelper.mkJSONpair(sAttName, sAttValue) & ","
                        End If
                    Next
                    If Not bGotFOID Then
                        ' Features without a FOID field get a made-up FOID from the class and
                        ' object ID. For example, class Tree and object ID 42 give "Tree-42".
                        Dim sFAKEFOID As String = sJFLClass & "-" & ESRIFeatX.OID
                        sJSON &= ExportHelper.mkJSONpair("_FOID", sFAKEFOID) & ","
                    End If
                    ' The trailing comma after the last pair is removed, and "}," closes the
                    ' record, so every written line ends with "},".
                    sJSON = sJSON.Trim(","c) & "},"
                    iCount += 1
                    sw.WriteLine(sJSON)

                    ESRIFeatX = ESRIFeatCursor.NextFeature
                Loop

            Catch ex As Exception
                raiseError("Non Blank FOID Search Error:" & ex.Message)
                'we don't care

            End Try


        Catch ex As Exception
            raiseError("Error Setting Query up:" & ex.Message)
        End Try
        sw.Close()
        Return iCount
    End Function
    ''' <summary>
    ''' Loads one layer from one document into a JSON file. It returns the count from
    ''' FindAndConvertEsriLayer, or -1 when an exception escapes.
    ''' </summary>
    Public Function ConvertMXDtoJFL(ByVal sMXDfile As String, ByVal sESRILayer As String, ByVal sJFLClass As String, ByVal sFilter As String, ByVal sJFL As String) As Integer
        raiseMessage("Starting ESRI load of '" & sJFLClass & "' to " & sMXDfile)

        Dim iCount As Integer = 0

        Try
            Dim sLastMXDfile As String = ""
            Dim info As classInfo = Nothing

            initialise()
            raiseMessage("Initialised OK")
            info = New classInfo
            info.mxdFile = sMXDfile
            ' A layer name that an earlier call on this instance used takes the new info.
            classDictionary(sESRILayer.ToUpper) = info
            If info.mxdFile <> "" Then
                ' sLastMXDfile is always empty here, so a non-empty document name always opens the
                ' document.
                If sMXDfile <> sLastMXDfile Then
                    For Each i As classInfo In classDictionary.Values
                        i.ESRIFC = Nothing
                    Next
                    If sLastMXDfile <> "" Then
                        closeMXD()
                        sLastMXDfile = ""
                    End If
                    If OpenMXD(info.mxdFile) Then sLastMXDfile = info.mxdFile
                End If
            End If
            ' The conversion is attempted even when the open failed. Any resulting exception ends
            ' the call with -1.
            iCount += FindAndConvertEsriLayer(sESRILayer, info, sFilter, sJFLClass, sJFL)
            If sLastMXDfile <> "" Then
                closeMXD()
                sLastMXDfile = ""
            End If
        Catch ex As Exception
            iCount = -1
            Diagnostics.Trace.Write(ex.Message)
        Finally
            ' Runs after an exception too, so the document is always closed.
            shutdown()
        End Try
        raiseMessage("ESRI Commit Completed")
        Return iCount
    End Function
    ''' <summary>
    ''' Carries one progress message with its severity to listeners of the progress event.
    ''' </summary>
    Public Class ProgressEventArgs
        Inherits EventArgs
        Public message As String
        Public severity As enumSeverity
        ''' <summary>
        ''' Severities are numbered from MESSAGE (0) up to ERR (4).
        ''' </summary>
        Public Enum enumSeverity
            MESSAGE = 0
            DEBUG = 1
            INFO = 2
            WARNING = 3
            [ERR] = 4
        End Enum
        Public Sub New(ByVal sev As enumSeverity, ByVal msg As String)
            message = msg
            severity = sev
        End Sub
    End Class
End Class
