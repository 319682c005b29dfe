Option Explicit On
Imports Npgsql

''' <summary>
''' Moves features between JFL text files (one JSON-like object per line) and PostGIS tables, in
''' both directions. The export methods read lines, normalise the geometry text, write the geometry
''' with CreateRecord and then write the attributes. RebuildJFLfromPostGISDBquery runs a query and
''' writes one line per row. Each public entry point reads a connection file, opens the shared
''' _myConnection through ConnectNow and closes it at the end. The private helpers build commands on
''' that connection and expect it to be open already.
''' </summary>
Public Class clsJFLtoPostGIS
    ''' <summary>
    ''' Set by ConnectNow and cleared by DisconnectNow. Every NpgsqlCommand in the class runs on
    ''' this single connection, so the public methods must not overlap on one instance.
    ''' </summary>
    Private _myConnection As NpgsqlConnection = Nothing
    ''' <summary>
    ''' Refilled with the f_table_name values from geometry_columns on each successful connect.
    ''' </summary>
    Private _sGeomtryTables As New List(Of String)
    ''' <summary>
    ''' Folder prefix added to attribute values ending in .JPG. It stays empty, and values pass
    ''' through unchanged, unless the EXPORTPHOTOPATH setting is "1".
    ''' </summary>
    Private _sJPGfullPath As String = ""
    ''' <summary>
    ''' When not empty, passed as the second argument of ST_GeomFromText. It is set by SetSRID, and
    ''' overwritten by ConnectNow when the SRID config setting contains a "-".
    ''' </summary>
    Private _sSpecificSRID As String = ""
    Private _sLatestInspectionDetails As String
    ''' <summary>
    ''' When True, the colour of every line written by RebuildJFLfromDBquery is replaced with Gray,
    ''' after any attribute restyling.
    ''' </summary>
    Private _bAlwaysSendGray As Boolean = False
    ''' <summary>
    ''' When True, a row with a non-empty inspectjson column counts as a parent, which makes
    ''' ModifyClassName append "Plus" to its class name.
    ''' </summary>
    Private _bAutoDetectParents As Boolean = True


    Public Sub SetToGrayExport(bSet As Boolean)
        _bAlwaysSendGray = bSet
    End Sub
    Public Sub SetAutoDetectParentClass(bSet As Boolean)
        _bAutoDetectParents = bSet
    End Sub
    ''' <summary>
    ''' Echoes to the console and appends a time-stamped line to a log file in the temp folder. The
    ''' file is named by day, month and year, so each day gets a new file.
    ''' </summary>
    Private Sub AddLog(sMsg As String)
        Console.WriteLine(sMsg)
        Dim sLogfile = pelritoUtils.GetTempFolder & "\" & Date.Now.ToString("ddMMMyy") & ".log"
        Dim sLine = Date.Now.ToString("HH:mm:ss") & " " & sMsg
        pelritoUtils.AppendToFile(sLogfile, sLine)
    End Sub
    ''' <summary>
    ''' Returns False when no connection is set, because Exit Function leaves the Boolean at its
    ''' default. It also returns False after showing the error when the query fails. The list is
    ''' cleared first so that repeated connects do not pile up duplicate names.
    ''' </summary>
    Private Function GetGeometryTables() As Boolean
        'GET TABLE NAMES FOR FUTURE USE
        _sGeomtryTables.Clear()
        If _myConnection Is Nothing Then Exit Function
        Dim sSQL As String = "SELECT f_table_name FROM geometry_columns"
        Dim da As IDbDataAdapter
        da = New NpgsqlDataAdapter(sSQL, _myConnection)
        Dim ds As New DataSet
        Try
            da.Fill(ds)
            Dim dt As DataTable = ds.Tables(0)
            For x = 0 To dt.Rows.Count - 1
                _sGeomtryTables.Add(dt.Rows(x).Item(0))
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Builds a key=value Npgsql connection string. With SSL, encryption is required but any server
    ''' certificate is accepted. If Open fails, the message is shown and False is returned, while
    ''' _myConnection still refers to the unopened connection.
    ''' </summary>
    Private Function ConnectNow(sHost As String, iPort As Integer, sDB As String, sUser As String, sPass As String, bSSL As Boolean) As Boolean
        Dim sConstr As String = "Server=" & sHost & ";UID=" & sUser & ";PWD=" & sPass & ";Database=" & sDB & ";Port=" & iPort.ToString & ";"
        If bSSL Then
            sConstr = sConstr & "SSL Mode=Require;Trust Server Certificate=true;"
        End If
        ' Takes the text after the first "-" and trims it, so a setting like "abc - 123" gives
        ' "123". Without a "-", _sSpecificSRID keeps whatever SetSRID stored earlier.
        Dim sSpecificSRID As String = pelritoUtils.GetConfigSetting("SRID")
        If sSpecificSRID.Contains("-") Then
            _sSpecificSRID = pelritoUtils.getCSVField(1, sSpecificSRID, "-").Trim
        End If

        _myConnection = New NpgsqlConnection(sConstr)
        Try
            _myConnection.Open()
            ' The Boolean result is ignored. A failed table lookup shows its own message, but the
            ' connect still reports success.
            GetGeometryTables()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Errors from Close are swallowed. In that case _myConnection is left set, because the Nothing
    ''' assignment comes after Close.
    ''' </summary>
    Private Sub DisconnectNow()
        Try
            If _myConnection Is Nothing Then Exit Sub
            _myConnection.Close()
            _myConnection = Nothing
        Catch
        End Try
    End Sub
    Private Sub ReadDBeg()
    End Sub
    ''' <summary>
    ''' Turns bracket-quoted identifiers into double-quoted ones, so [My Table] becomes "My Table".
    ''' Every bracket in the string is converted, so callers apply this only to the identifier part,
    ''' before they append quoted values. That way brackets inside a FOID or geometry literal
    ''' survive.
    ''' </summary>
    Private Function PostGISizeSQL(sSql As String) As String
        Return sSql.Replace("[", Chr(34)).Replace("]", Chr(34))

    End Function
    ''' <summary>
    ''' Doubles single quotes for use inside a '...' literal, so O'Neil becomes O''Neil. Nothing is
    ''' returned unchanged.
    ''' </summary>
    Private Function PGquote(sVal As String) As String
        If sVal Is Nothing Then Return sVal
        Return sVal.Replace("'", "''")
    End Function
    ''' <summary>
    ''' A name that is already lower-case with no spaces stays bare, such as foid. Anything else is
    ''' wrapped in double quotes so its case is kept: FOID becomes "FOID" and My Field becomes "My
    ''' Field". Embedded double quotes are not doubled here.
    ''' </summary>
    Private Function PGsafeFieldName(sField As String) As String
        'make safe if special character/caps
        Dim sSafe = sField.ToLower.Replace(" ", "")
        If sSafe = sField Then Return sField
        Return Chr(34) & sField & Chr(34)
    End Function
    ''' <summary>
    ''' Always wraps the name in double quotes and doubles any quote inside it, so a"b becomes
    ''' "a""b". Column names are therefore matched with their exact case.
    ''' </summary>
    Private Function PGquoteIdentifier(sField As String) As String
        Return Chr(34) & sField.Replace(Chr(34), Chr(34) & Chr(34)) & Chr(34)
    End Function
    ''' <summary>
    ''' Appends the first vertex to the end and writes the points back as closed WKT. With no parsed
    ''' points, nothing is appended.
    ''' </summary>
    Private Function ForceClosed(sGEOM As String) As String
        Dim pts As New List(Of pelritoMaths.dPT3d)
        pelritoMaths.WKTtoPTS(sGEOM, pts)
        If pts.Count > 0 Then pts.Add(pts.First)
        Return pelritoMaths.PolyLinetoWKT(pts, True)
    End Function
    ''' <summary>
    ''' Geometries with two or more points, or with none, come back as they were. A single point is
    ''' duplicated so the line or ring has two nodes. For example, LINESTRING(1 2) is rebuilt from
    ''' the points (1 2),(1 2).
    ''' </summary>
    Private Function EnsureMultipleNodes(sGEOM As String) As String
        'to avoid the strange case of a single pt line or polygon - which pgRouting playes up with.
        Dim pts As New List(Of pelritoMaths.dPT3d)
        pelritoMaths.WKTtoPTS(sGEOM, pts)
        ' Returning here keeps the original text, including its dimensionality, for the normal
        ' case.
        If pts.Count > 1 Then Return sGEOM
        If pts.Count = 1 Then
            pts.Add(pts.First)
            If sGEOM.StartsWith("POLYGON") Then sGEOM = pelritoMaths.PolyLinetoWKT(pts, True)
            If sGEOM.StartsWith("LINESTRING") Then sGEOM = pelritoMaths.PolyLinetoWKT(pts, False)
        End If
        Return sGEOM
    End Function
    ''' <summary>
    ''' Upserts the geometry by FOID. A count of 0 inserts the FOID and geometry, and a count of 1
    ''' updates the geometry. A count above 1 writes nothing and still returns True. Attributes are
    ''' written afterwards by AddAttributes. A False result stops the caller's import.
    ''' </summary>
    Private Function CreateRecord(sSourceTable As String, sFOIDField As String, sFOID As String, sGEOMfield As String, sGEOM As String) As Boolean
        Dim sSRID As String = ""
        ' The closing parenthesis of PostGISizeSQL comes before the FOID literal is appended, so
        ' brackets inside the FOID value are not turned into quotes.
        Dim sSql As String = PostGISizeSQL("SELECT COUNT(*) FROM " & sSourceTable & " WHERE " & PGsafeFieldName(sFOIDField)) & "='" & PGquote(sFOID) & "' LIMIT 1"
        AddLog(" " & sSql)
        Dim iCount As Integer = 0
        Try
            Dim cmd As New NpgsqlCommand(sSql, _myConnection)
            iCount = CInt(cmd.ExecuteScalar)
        Catch ex As Exception
            pelritoUtils.ShowError("UNABLE TO DECIDE CreateRecord:" & ex.Message & Environment.NewLine & sSql)
            Return False
        End Try
#Region "clean geomary"
        ' With an SRID of 1234 the call becomes ST_GeomFromText('...',1234). With none, PostGIS
        ' uses its default SRID.
        If _sSpecificSRID <> "" Then sSRID = "," & _sSpecificSRID
        If sGEOM.StartsWith("POLYGON") Then
            ' Every parenthesis is doubled, so POLYGON(0 0,1 0,1 1,0 0) becomes POLYGON((0 0,1 0,1
            ' 1,0 0)). RebuildJFLfromDBquery undoes this on the way back.
            sGEOM = sGEOM.Replace("(", "((").Replace(")", "))")
        End If
#End Region

        If iCount = 0 Then
            sSql = PostGISizeSQL("INSERT INTO " & sSourceTable & "(" & PGsafeFieldName(sFOIDField) & "," & PGsafeFieldName(sGEOMfield) & ")") & " values ('" & PGquote(sFOID) & "',ST_GeomFromText('" & PGquote(sGEOM) & "'" & sSRID & "))"
            AddLog(" " & sSql)
            Dim cmd As New NpgsqlCommand(sSql, _myConnection)
            Try
                Dim iCt = cmd.ExecuteNonQuery
                ' An insert that affects anything other than one row counts as a failure, so the
                ' caller stops.
                If iCt <> 1 Then Return False
            Catch ex As Exception
                AddLog("CREATERECORD ERR:" & ex.Message)
                pelritoUtils.ShowError("UNABLE TO CREATE:" & ex.Message)
                Return False
            End Try
        ElseIf iCount = 1 Then
            sSql = PostGISizeSQL("UPDATE " & sSourceTable & " SET " & PGsafeFieldName(sGEOMfield)) & " = ST_GeomFromText('" & PGquote(sGEOM) & "'" & sSRID & ") WHERE " & PostGISizeSQL(PGsafeFieldName(sFOIDField)) & "='" & PGquote(sFOID) & "'"
            AddLog(" " & sSql)
            Dim cmd As New NpgsqlCommand(sSql, _myConnection)
            Try
                Dim iCt = cmd.ExecuteNonQuery
                If iCt <> 1 Then Return False
            Catch ex As Exception
                AddLog("UPDATE GEOM ERR:" & ex.Message)
                pelritoUtils.ShowError("UNABLE TO UPDATE GEOM:" & ex.Message)
                Return False
            End Try
        End If
        Return True
    End Function
    Private Function LooksLikeADate(sValue As String) As Boolean
        If pelritoUtils.getCharCount(sValue, "/") <> 2 Then Return False
        If sValue.Substring(2, 1) <> "/" Then Return False
        If sValue.Substring(5, 1) <> "/" Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Runs one parameterised UPDATE per JSON key that does not start with "_", which skips system
    ''' keys such as _FOID and _GEOM. A field whose statement throws is logged and counted, and the
    ''' loop goes on. A statement that affects other than exactly one row returns False at once and
    ''' abandons the remaining fields. The caller ignores the result.
    ''' </summary>
    Private Function AddAttributes(sSourceTable As String, sFOIDField As String, sFOID As String, sJSON As String) As Boolean
        Dim iErrs As Integer = 0

        Dim lsNames = pelritoUtils.ExtractJSONFieldNames(sJSON)
        Dim sReport As String = ""
        For Each sField In lsNames
            If sField.StartsWith("_") Then Continue For
            Dim sVal = pelritoUtils.ExtractJSONfield(sField, sJSON)
            ' With the prefix C:\lib, the value pic1.jpg becomes C:\lib\pic1.jpg. The check does
            ' not depend on case.
            If sVal.ToUpper.EndsWith(".JPG") Then
                If _sJPGfullPath <> "" Then sVal = _sJPGfullPath & "\" & sVal
            End If

            ' The JSON key is always fully quoted, so it must match the column name exactly,
            ' including case.
            Dim sSql As String = PostGISizeSQL("UPDATE " & sSourceTable & " SET ") & PGquoteIdentifier(sField) & "=@val WHERE " & PostGISizeSQL(PGsafeFieldName(sFOIDField)) & "=@foid"
            AddLog(" " & sSql)
            Dim cmd As New NpgsqlCommand(sSql, _myConnection)
            ' The Unknown type sends the value untyped, so PostgreSQL converts the text to the
            ' target column's type. For example, "12" can go into an integer column.
            cmd.Parameters.Add(New NpgsqlParameter("val", NpgsqlTypes.NpgsqlDbType.Unknown) With {.Value = sVal})
            cmd.Parameters.Add(New NpgsqlParameter("foid", NpgsqlTypes.NpgsqlDbType.Unknown) With {.Value = sFOID})
            Try
                Dim iCt As Integer = cmd.ExecuteNonQuery
                If iCt <> 1 Then Return False
            Catch ex As Exception
                AddLog(" Err in SQL:" & ex.Message)
                sReport = sReport & sField
                iErrs = iErrs + 1
                'super resilience - continue processing other fields
            End Try
        Next
        AddLog("Finished Updating" & sFOID & " with " & iErrs & " errors (" & sReport & ")")
        Return True
    End Function
    ''' <summary>
    ''' The details are CSV text, "table,imagefield,keyfield". The value of imagefield is read from
    ''' the inspection line. The parent row whose imagefield holds that value then gets the
    ''' inspection FOID in keyfield. It returns False when other than one row changes. An SQL error
    ''' is only logged, and True is still returned.
    ''' </summary>
    Private Function UpdateParentWithFOID(sLATESTINSPECTIONdetails As String, sInspectionFOID As String, sJSONLine As String) As Boolean
        'find the photo name from json
        'find value in source table
        'update the value in a lookup table.
        Try

            ' getCSVField counts from 0, so field 0 is the table name.
            Dim sParentTable As String = pelritoUtils.getCSVField(0, sLATESTINSPECTIONdetails, ",")
            Dim sParentImageField As String = pelritoUtils.getCSVField(1, sLATESTINSPECTIONdetails, ",")
            Dim sParentForeignKeyField As String = pelritoUtils.getCSVField(2, sLATESTINSPECTIONdetails, ",")

            Dim sParentFOID As String = pelritoUtils.ExtractJSONfield(sParentImageField, sJSONLine)
            Dim sSql As String = PostGISizeSQL("UPDATE " & sParentTable & " SET " & PGsafeFieldName(sParentForeignKeyField)) & "='" & PGquote(sInspectionFOID) & "' WHERE " & PostGISizeSQL(PGsafeFieldName(sParentImageField)) & "='" & PGquote(sParentFOID) & "'"
            AddLog("INSPECTIONUPDATE: " & sSql)
            Dim cmd As New NpgsqlCommand(sSql, _myConnection)
            Try
                Dim iCt = cmd.ExecuteNonQuery
                If iCt <> 1 Then Return False
            Catch ex As Exception
                'SUPER RESILIENCE
                AddLog("Err updatingInspection: " & ex.Message)
            End Try
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' The connection file is one line, "server;port;db;user;pass;ssl". SSL is enabled only when
    ''' the sixth field is exactly "1", as in host;5432;gis;u;p;1.
    ''' </summary>
    Private Sub ReadConnectionSettings(sSourceFile As String, ByRef bSSL As Boolean, ByRef sConnection As String, ByRef sServer As String, ByRef sPort As String, ByRef sDB As String, ByRef sUser As String, ByRef sPass As String)
        bSSL = False
        sConnection = pelritoUtils.ReadCompleteFile(sSourceFile)
        sServer = pelritoUtils.getCSVField(0, sConnection, ";")
        sPort = pelritoUtils.getCSVField(1, sConnection, ";")
        sDB = pelritoUtils.getCSVField(2, sConnection, ";")
        sUser = pelritoUtils.getCSVField(3, sConnection, ";")
        sPass = pelritoUtils.getCSVField(4, sConnection, ";")
        If pelritoUtils.getCSVField(5, sConnection, ";") = "1" Then bSSL = True

    End Sub
    ''' <summary>
    ''' A POINT is rebuilt through dPT3d. Everything else is parsed into points and written back,
    ''' closed only when the text starts with POLYGON. The output form comes from those pelritoMaths
    ''' helpers.
    ''' </summary>
    Private Function Force3D(sGEOM As String) As String
        Dim sNew As String = ""

        If sGEOM.StartsWith("POINT") Then
            Dim pt = New pelritoMaths.dPT3d(sGEOM)
            sNew = pt.asWKT()
        Else
            Dim bClosed As Boolean = False
            Dim pts As New List(Of pelritoMaths.dPT3d)
            pelritoMaths.WKTtoPTS(sGEOM, pts)
            If sGEOM.StartsWith("POLYGON") Then bClosed = True
            sNew = pelritoMaths.PolyLinetoWKT(pts, bClosed)
        End If

        Return sNew
    End Function
    Private Function Force2D(sGEOM As String) As String
        Return pelritoMaths.To2D(sGEOM)
    End Function
    ''' <summary>
    ''' Exports every line whose _CLASS equals sCommitClass into one table. It returns -1 when the
    ''' connection fails or at the first failed CreateRecord. Otherwise it returns the number of
    ''' matching lines. Failures in attributes or in the parent update do not change the count. The
    ''' Finally block closes the file and the connection even when an exception is propagating.
    ''' </summary>
    Public Function clsJFLtoPOSTGIS(sJFL As String, sSourceFile As String, sCommitClass As String, sSourceTable As String, sFOIDField As String, sGEOMField As String, bIS3d As Boolean, sLATESTINSPECTIONdetails As String) As Integer


        Dim bSSL As Boolean = False
        Dim sConnection As String = ""
        Dim sServer As String = ""
        Dim sPort As String = ""
        Dim sDB As String = ""
        Dim sUser As String = ""
        Dim sPass As String = ""
        ReadConnectionSettings(sSourceFile, bSSL, sConnection, sServer, sPort, sDB, sUser, sPass)

        ' Each part of a schema-qualified name is quoted, so public.roads becomes
        ' "public"."roads". The table name is later concatenated into SQL as it stands.
        sSourceTable = Chr(34) & sSourceTable.Replace(".", Chr(34) & "." & Chr(34)) & Chr(34)
        If ConnectNow(sServer, pelritoUtils.ToInt(sPort), sDB, sUser, sPass, bSSL) = False Then Return -1
        If pelritoUtils.GetConfigSetting("EXPORTPHOTOPATH") = "1" Then
            _sJPGfullPath = pelritoUtils.GetMyDaldarixDesktopImageLibraryFolder
        End If
        Dim iCount As Integer = 0
        Dim sr As New IO.StreamReader(sJFL)
        Try
            Do
                Dim sLine As String = sr.ReadLine
                If sLine Is Nothing Then Exit Do
                Dim sFOID As String = pelritoUtils.ExtractJSONfield("_FOID", sLine)
                Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sLine)
                Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", sLine)
                ' A case-sensitive exact match. Lines of any other class are read and skipped
                ' without being counted.
                If sClass = sCommitClass Then
                    '20Apr17 ADD THIS LINE TO CAPTURE ANY 1 NODE POLYGONS OR LINES
                    If sGeom.StartsWith("POLYGON") Or sGeom.StartsWith("LINESTRING") Then sGeom = EnsureMultipleNodes(sGeom)
                    If sGeom.StartsWith("POLYGON") Then sGeom = ForceClosed(sGeom)
                    If bIS3d Then
                        sGeom = Force3D(sGeom)
                    Else

                        sGeom = Force2D(sGeom)
                    End If

                    AddLog("Add:" & sClass & " FOID:" & sFOID)
                    ' Statements run without a transaction, so records written before the failure
                    ' stay in the table while -1 is returned.
                    If CreateRecord(sSourceTable, sFOIDField, sFOID, sGEOMField, sGeom) = False Then
                        iCount = -1
                        Exit Do
                    End If
                    AddAttributes(sSourceTable, sFOIDField, sFOID, sLine)
                    ' The parent link is updated only when inspection details were supplied.
                    If sLATESTINSPECTIONdetails <> "" Then
                        UpdateParentWithFOID(sLATESTINSPECTIONdetails, sFOID, sLine)
                    End If
                    iCount = iCount + 1
                End If
            Loop
        Finally
            sr.Close()
            DisconnectNow()
        End Try
        Return iCount
    End Function
    ''' <summary>
    ''' A case-sensitive exact match against a fixed list of 21 class names.
    ''' </summary>
    Private Function IsGarroRexFeature(sFeatureClass As String) As Boolean

        'look for sFeatureClass amongst the following..
        If sFeatureClass = "carriageway_line" Then Return True
        If sFeatureClass = "carriageway_point" Then Return True
        If sFeatureClass = "carriageway_polygon" Then Return True
        If sFeatureClass = "gully_point" Then Return True
        If sFeatureClass = "marking_line" Then Return True
        If sFeatureClass = "marking_point" Then Return True
        If sFeatureClass = "marking_polygon" Then Return True
        If sFeatureClass = "miscellaneous_point" Then Return True
        If sFeatureClass = "parking_polygon" Then Return True
        If sFeatureClass = "planting_point" Then Return True
        If sFeatureClass = "planting_polygon" Then Return True
        If sFeatureClass = "refuse_point" Then Return True
        If sFeatureClass = "sign_point" Then Return True
        If sFeatureClass = "street_furniture_line" Then Return True
        If sFeatureClass = "street_furniture_point" Then Return True
        If sFeatureClass = "street_lighting" Then Return True
        If sFeatureClass = "transport_point" Then Return True
        If sFeatureClass = "utility_point" Then Return True
        If sFeatureClass = "lighting_columns" Then Return True
        If sFeatureClass = "service_covers" Then Return True
        If sFeatureClass = "kerb_drain" Then Return True
        Return False

    End Function
    ''' <summary>
    ''' A class from the list is renamed to a stub plus a geometry word. Contains is tested in the
    ''' order POINT, LINESTRING, POLYGON, so sign_point with POINT(1 2) gives the stub plus "Point",
    ''' and MULTIPOLYGON gives "Area". The parent flag is ignored for listed classes. Any other
    ''' featclass is returned, with "Plus" added when it is a parent.
    ''' </summary>
    Private Function ModifyClassName(sGeom As String, sJSON As String, bIsParent As Boolean) As String
        'as part of standardisation process 20Jun26
        'any recognised portal feature class is renamed to class; MXtrialXXXXX
        Dim sFeatClass As String = pelritoUtils.ExtractJSONfield("featclass", sJSON).Trim
        If IsGarroRexFeature(sFeatClass) Then
            Dim sNewStub As String = "MXTrial"
            If sGeom.Contains("POINT") Then Return sNewStub & "Point"
            If sGeom.Contains("LINESTRING") Then Return sNewStub & "Line"
            If sGeom.Contains("POLYGON") Then Return sNewStub & "Area"
            Return sNewStub & "Unk"
        End If
        If bIsParent Then
            sFeatClass = sFeatClass & "Plus"
        End If
        Return sFeatClass

    End Function
    ''' <summary>
    ''' Normalises loosely formatted JSON text into comma-joined pairs built with mkJSONpair, and
    ''' null becomes the string "null". If there is no CR and no quoted key:value pattern, the text
    ''' is returned as it is. Example: "a": "1", "b": "x:y" is split into a:1 and b:x:y, then the
    ''' field is the text before the first colon and the value is the rest, giving pairs a=1 and
    ''' b=x:y.
    ''' </summary>
    Private Function kmaticizeJSON(sOrigJSN As String)
        'JSON tagged data can easily contain useful empty data
        'all data appanded with comma - thus value can not contain comma
        'quotes usually contained in { } and has a colon assigning values
        If sOrigJSN.Contains("null") Then
            sOrigJSN = sOrigJSN.Replace(": null,", ":null,")
            sOrigJSN = sOrigJSN.Replace(":null,", ":" & Chr(34) & "null" & Chr(34) & ",")
        End If
        sOrigJSN = sOrigJSN.Replace(": " & Chr(34), ":" & Chr(34))
        If sOrigJSN.Contains(vbCr) = False And sOrigJSN.Contains(Chr(34) & ":" & Chr(34)) = False Then
            Return sOrigJSN
        End If
        sOrigJSN = sOrigJSN.Replace(vbCr, "")
        sOrigJSN = sOrigJSN.Replace(vbLf, "")
        sOrigJSN = sOrigJSN.Replace(",  " & Chr(34), "," & Chr(34))
        sOrigJSN = sOrigJSN.Replace(", " & Chr(34), "," & Chr(34))
        ' The boundary between pairs is marked with ^ so that Split can divide entries. A ^ inside
        ' a value also splits there.
        sOrigJSN = sOrigJSN.Replace(Chr(34) & "," & Chr(34), Chr(34) & "^" & Chr(34))
        'attempt to kmaticize
        Dim sAry() As String = sOrigJSN.Split("^")
        Dim sKmaticJSN As String = ""
        For Each sEntry In sAry
            sEntry = sEntry.Replace(Chr(34), "")
            Dim sField As String = pelritoUtils.getCSVField(0, sEntry, ":").Trim
            ' Taking the remaining fields after the first colon keeps values such as times, like
            ' 10:30, intact.
            Dim sVal As String = pelritoUtils.getCSVRemainingFields(1, sEntry, ":").Trim
            sVal = sVal.Trim(",")
            If sField <> "" Then
                sKmaticJSN = sKmaticJSN & ExportHelper.mkJSONpair(sField, sVal) & ","
            End If

        Next
        Return sKmaticJSN.Trim(",")

    End Function
    ''' <summary>
    ''' Removes braces and edge commas, then adds an mx prefix to some asset keys so they do not
    ''' clash with table columns written on the same line. Polygons get computed geomarea and
    ''' geomperim, and lines get geomlen, each to one decimal, so an area of 12.345 becomes "12.3".
    ''' </summary>
    Private Function SplitJSONIntoMultiFields(sValue As String, sGEOM As String) As String
        sValue = sValue.Replace("{", "").Replace("}", "").Trim(",")
        'prefix for asset fields to prevent being hoisted on the geometry tables
        sValue = sValue.Replace("_class:", "mxclass:")
        sValue = sValue.Replace(",company:", ",mxcompany:")
        sValue = sValue.Replace(",area:", ",mxarea:")
        sValue = sValue.Replace(",perimeter:", ",mxperimeter:")
        sValue = sValue.Replace(",length:", ",mxlength:")
        sValue = kmaticizeJSON(sValue)
        If sGEOM.StartsWith("POLYGON") Then
            Dim dArea = pelritoMaths.CalcTotalAreaFromWkt(sGEOM)
            sValue = sValue & "," & ExportHelper.mkJSONpair("geomarea", dArea.ToString("0.0"))
            Dim dPerim = pelritoMaths.CalcTotalLengthFromWkt(sGEOM)
            sValue = sValue & "," & ExportHelper.mkJSONpair("geomperim", dPerim.ToString("0.0"))
        ElseIf sGEOM.StartsWith("LINESTRING") Then
            Dim dLen = pelritoMaths.CalcTotalLengthFromWkt(sGEOM)
            sValue = sValue & "," & ExportHelper.mkJSONpair("geomlen", dLen.ToString("0.0"))
        End If
        ' Renames a featclass key that follows a comma, so it cannot be read in place of the row's
        ' own featclass column.
        sValue = sValue.Replace(",featclass:", ",exfeatclass:")

        Return sValue
    End Function
    ''' <summary>
    ''' Replaces the first comma-separated part of _STYLE, so Red,2,Solid with Gray becomes
    ''' Gray,2,Solid. String.Replace changes every occurrence of that text within the style.
    ''' </summary>
    Private Function UpdateStyleColor(sFullJSN As String, sColor As String) As String
        Dim sStyle As String = pelritoUtils.ExtractJSONfield("_STYLE", sFullJSN)
        sStyle = sStyle.Replace(pelritoUtils.getCSVField(0, sStyle, ","), sColor)
        sFullJSN = pelritoUtils.ReplaceJSONfield("_STYLE", sStyle, sFullJSN)
        Return sFullJSN
    End Function
    ''' <summary>
    ''' Column 0 of each row becomes _FOID and column 1 the geometry text. Every later column
    ''' becomes an attribute, and the json and inspectjson columns are expanded into many pairs.
    ''' Each row is written as "{...}," on its own line. It returns the row count, 0 with no
    ''' connection, or -1 after showing the error. A partial file may remain after an error.
    ''' </summary>
    Private Function RebuildJFLfromDBquery(sFile As String, sSQL As String, sClass As String) As Integer
        'output full JFL - create style if I know, as done in MXify
        'bootstrap as a non-optional step - style needs to read into the daldarix database first.
        Dim sDBstylename As String = ""
        Dim iCount As Integer = 0
        Dim bIsAnyClass As Boolean = False
        Dim bIsMXTrial As Boolean = False
        Dim bIsKGeneric As Boolean = False
        Dim sCustomStyle As String = ""

        ' A class of "x as Y" is reduced to Y, the part after the alias keyword.
        If sClass.Contains(" as ") Then
            sClass = sClass.Replace(" as ", "|")
            sClass = pelritoUtils.getCSVField(1, sClass, "|")
        End If
        ' Three class values switch modes: the stub name renames listed classes per row,
        ' GenericAssets takes the class from each row's featclass column, and "*" also restyles
        ' per row.
        If sClass = "MXTrial" Then bIsMXTrial = True
        If sClass = "GenericAssets" Then bIsKGeneric = True
        If sClass = "*" Then bIsAnyClass = True
        If sClass.EndsWith("_portal") Then sClass = sClass.Replace("_portal", "")

        Dim sRestyleField As String = ""
        ' FindAppropiateStyle may also return, through sRestyleField, the name of an attribute
        ' that drives restyling.
        Dim sStyle As String = "_STYLE:" & Chr(34) & ExportHelper.FindAppropiateStyle(sClass, sRestyleField) & Chr(34)

        If _myConnection Is Nothing Then Return 0
        Dim iRecordCount As Integer = 0
        Dim reader As NpgsqlDataReader = Nothing
        Dim swOutputfile As IO.StreamWriter = Nothing

        Try
            Console.WriteLine(" SSQL:" & sSQL)
            Dim cmd As New NpgsqlCommand(sSQL, _myConnection)
            ' 1200 seconds, so long queries are not cut off by the default timeout.
            cmd.CommandTimeout = 1200
            ' Execute the command and obtain a data reader 
            reader = cmd.ExecuteReader()
            swOutputfile = New IO.StreamWriter(sFile)
            Do While reader.Read
                Dim sFOID = ExportHelper.mkJSONpair("_FOID", reader.GetValue(0).ToString)
                Dim sGEOM As String = reader.GetValue(1).ToString
                '20Sep15 1 sw polygons from AD
                If sGEOM.StartsWith("POLYGON") Then sGEOM = sGEOM.Replace("((", "(").Replace("))", ")")
                ' POINT Z (1 2 3) becomes POINT(1 2 3). The Z tag is dropped and the coordinates
                ' are kept.
                If sGEOM.StartsWith("POINT Z") Then sGEOM = sGEOM.Replace("POINT Z ", "POINT")
                If sGEOM.StartsWith("POLYGON Z") Then sGEOM = sGEOM.Replace("POLYGON Z ", "POLYGON")
                If sGEOM.StartsWith("LINESTRING Z") Then sGEOM = sGEOM.Replace("LINESTRING Z ", "LINESTRING")
                Dim sGEOMpair As String = ExportHelper.mkJSONpair("_GEOM", sGEOM)
                Dim sGeomVal As String = ""
                Dim sb As New Text.StringBuilder
                Dim bParent As Boolean = False
                'strip out crap from AD

                For iCol = 2 To reader.FieldCount - 1
                    Dim sField As String = reader.GetName(iCol)
                    Dim sVal As String = reader.Item(iCol).ToString.Trim
                    ' Removes a midnight time from date values, so 01/02/2020 00:00:00 becomes
                    ' 01/02/2020.
                    sVal = sVal.Replace(" 00:00:00", "")
                    If sField = "json" Then
                        Dim sJSONexpansion = SplitJSONIntoMultiFields(sVal, sGEOM)
                        sb.Append(sJSONexpansion & ",")
                    ElseIf sField = "inspectjson" Then
                        If sVal <> "" Then
                            Dim sJSONexpansion = SplitJSONIntoMultiFields(sVal, sGEOM)
                            sb.Append(sJSONexpansion & ",")
                            ' A row is a parent only when its inspectjson is not empty and
                            ' auto-detect is on.
                            If _bAutoDetectParents Then bParent = True
                        End If
                    Else
                        sb.Append(ExportHelper.mkJSONpair(sField, sVal) & ",")
                        ' sClass keeps this value for the rows that follow, until another
                        ' featclass column replaces it.
                        If bIsKGeneric And sField = "featclass" Then sClass = sVal
                    End If
                Next
                If bIsMXTrial Then
                    Dim sOldClass = sClass
                    sClass = ModifyClassName(sGEOM, sb.ToString, bParent)
                    ' The style is looked up again only when the name changes. sClass carries over
                    ' between rows, so a run of same-class rows reuses the style.
                    If sClass <> sOldClass Then
                        sCustomStyle = ExportHelper.FindAppropiateStyle(sClass, sRestyleField)
                        sStyle = "_STYLE:" & Chr(34) & sCustomStyle & Chr(34)
                    End If

                End If

                ' In "*" mode every row takes its class and style from its featclass attribute.
                If bIsAnyClass Then
                    sClass = pelritoUtils.ExtractJSONfield("featclass", sb.ToString).Trim
                    sCustomStyle = ExportHelper.FindAppropiateStyle(sClass, sRestyleField)
                    sStyle = "_STYLE:" & Chr(34) & sCustomStyle & Chr(34)
                End If

                Dim sAttributes = sb.ToString

                ' Any _STYLE key that came from the stored attributes is renamed, so the line has
                ' only the _STYLE built here.
                sAttributes = sAttributes.Replace("_STYLE", "_OLDSTYLE")

                Dim sJFLline As String = "{" & ExportHelper.mkJSONpair("_CLASS", sClass) & "," & sFOID & "," & sGEOMpair & "," & sStyle & "," & sAttributes & "},"

                If sRestyleField <> "" Then ExportHelper.RestyleOnAttribute(sJFLline, sRestyleField, sClass)
                ' This runs after RestyleOnAttribute, so the Gray colour wins.
                If _bAlwaysSendGray Then sJFLline = UpdateStyleColor(sJFLline, "Gray")
                swOutputfile.WriteLine(sJFLline)
                iRecordCount = iRecordCount + 1
            Loop
            reader.Close()
            swOutputfile.Close()
        Catch ex As Exception
            If Not swOutputfile Is Nothing Then swOutputfile.Close()
            If Not reader Is Nothing Then reader.Close()
            pelritoUtils.ShowError("POSTGIS Error:" & ex.Message & ":" & sSQL)
            Return -1
        End Try
        Return iRecordCount

    End Function
    ''' <summary>
    ''' Quotes the table name, puts it in place of &lt;TABLE&gt; and converts brackets. For example,
    ''' SELECT foid, ST_AsText(geom), [Name] FROM &lt;TABLE&gt; with public.roads becomes ... "Name"
    ''' FROM "public"."roads". An empty sJFL only tests the connection and returns 0. It returns -1
    ''' on a connect or query failure.
    ''' </summary>
    Public Function RebuildJFLfromPostGISDBquery(sSourceDefinitionFile As String, sSourceTable As String, sClass As String, sQuery As String, sJFL As String) As Integer
        Dim iRecordCount As Integer = 0

        Dim bSSL As Boolean = False
        Dim sConnection As String = ""
        Dim sServer As String = ""
        Dim sPort As String = ""
        Dim sDB As String = ""
        Dim sUser As String = ""
        Dim sPass As String = ""
        ReadConnectionSettings(sSourceDefinitionFile, bSSL, sConnection, sServer, sPort, sDB, sUser, sPass)

        sSourceTable = Chr(34) & sSourceTable.Replace(".", Chr(34) & "." & Chr(34)) & Chr(34)
        sQuery = sQuery.Replace("<TABLE>", sSourceTable)
        sQuery = PostGISizeSQL(sQuery)

        If ConnectNow(sServer, pelritoUtils.ToInt(sPort), sDB, sUser, sPass, bSSL) = False Then Return -1
        If sJFL = "" Then
            'just testing
        Else
            iRecordCount = RebuildJFLfromDBquery(sJFL, sQuery, sClass)
        End If
        DisconnectNow()
        Return iRecordCount
    End Function
    ''' <summary>
    ''' Runs SQL that returns one scalar and converts it to Integer implicitly. A NULL or
    ''' non-numeric result throws, which leads to -1 after a message.
    ''' </summary>
    Public Function SimpleQuery(sSourceDefinitionFile As String, sSourceTable As String, sSQL As String) As Integer
        Dim iCount As Integer = 0

        Dim bSSL As Boolean = False
        Dim sConnection As String = ""
        Dim sServer As String = ""
        Dim sPort As String = ""
        Dim sDB As String = ""
        Dim sUser As String = ""
        Dim sPass As String = ""
        Try
            ReadConnectionSettings(sSourceDefinitionFile, bSSL, sConnection, sServer, sPort, sDB, sUser, sPass)
            sSQL = PostGISizeSQL(sSQL)
            If ConnectNow(sServer, pelritoUtils.ToInt(sPort), sDB, sUser, sPass, bSSL) = False Then Return -1
            Dim cmd As New NpgsqlCommand(sSQL, _myConnection)
            cmd.CommandTimeout = 1200
            iCount = cmd.ExecuteScalar
            DisconnectNow()
        Catch ex As Exception
            pelritoUtils.ShowError("Test Failed:" & sSQL & Environment.NewLine & ex.Message)
            DisconnectNow()
            Return -1
        End Try
        Return iCount
    End Function
    ''' <summary>
    ''' Returns rows as text, each column as name+sep+value+tab and a newline after each row. For
    ''' example, foid='a1' and n=5 give foid:a1&lt;tab&gt;n:5&lt;tab&gt;. GetString throws for
    ''' non-text columns, so GetValue(...).ToString is used as the fallback. If both fail, "err&gt;"
    ''' is written.
    ''' </summary>
    Public Function Query(sSourceDefinitionFile As String, sSourceTable As String, sSQL As String, Optional sSep As String = ":") As String
        Dim sb As New System.Text.StringBuilder
        Dim iCount As Integer = 0
        Dim bSSL As Boolean = False
        Dim sConnection As String = ""
        Dim sServer As String = ""
        Dim sPort As String = ""
        Dim sDB As String = ""
        Dim sUser As String = ""
        Dim sPass As String = ""
        Dim sMark As Integer
        Try

            ReadConnectionSettings(sSourceDefinitionFile, bSSL, sConnection, sServer, sPort, sDB, sUser, sPass)
            sSQL = PostGISizeSQL(sSQL)
            ' The Integer -1 is converted to the String "-1" because of the return type.
            If ConnectNow(sServer, pelritoUtils.ToInt(sPort), sDB, sUser, sPass, bSSL) = False Then Return -1

            Dim cmd As New NpgsqlCommand(sSQL, _myConnection)
            cmd.CommandTimeout = 600
            Dim reader As NpgsqlDataReader = cmd.ExecuteReader()
            Do While reader.Read
                For x = 0 To reader.FieldCount - 1
                    Try
                        'DateTiem /coordinate error control
                        sb.Append(reader.GetName(x) & sSep)

                        sb.Append(reader.GetString(x) & vbTab)
                    Catch ex As Exception
                        Try
                            sb.Append(reader.GetValue(x).ToString & vbTab)
                        Catch
                            sb.Append("err>")
                            ' sMark is 0 at the start, 7 once a cell fails both reads and 8 after
                            ' the read loop finishes. The error message shows it so the failing
                            ' stage can be seen.
                            sMark = 7
                        End Try


                    End Try

                Next
                sb.Append(Environment.NewLine)
            Loop
            reader.Close()
            iCount = iCount + 1
            sMark = 8
        Catch ex As Exception
            pelritoUtils.ShowError("Generic Query Err:" & sSQL & " (" & ex.Message & ") at " & sMark)
        End Try
        ' The connection is closed but not set to Nothing, unlike DisconnectNow.
        _myConnection.Close()
        Return sb.ToString

    End Function
    ''' <summary>
    ''' Single quotes in the value are doubled. The table and field names go in as given, with no
    ''' quoting or bracket conversion, so callers pass plain lower-case names. It returns False
    ''' unless exactly one row changes or if the SQL throws.
    ''' </summary>
    Private Function UpdateSingleField(sSourceTable As String, sFOIDField As String, sFOID As String, sField As String, sVal As String) As Boolean
        If sVal.Contains("'") Then sVal = sVal.Replace("'", "''")


        Dim sSql As String = "UPDATE " & sSourceTable & " SET " & sField & "='" & sVal & "' WHERE " & sFOIDField & "='" & PGquote(sFOID) & "'"
        AddLog(" " & sSql)
        Dim cmd As New NpgsqlCommand(sSql, _myConnection)
        Try
            Dim iCt As Integer = cmd.ExecuteNonQuery
            If iCt <> 1 Then
                Return False
            End If
        Catch ex As Exception
            AddLog(" Err in SQL:" & ex.Message)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' SignInspect gives the parent class Sign and the key field SignID, whose value is read from
    ''' the JSON. The inspection JSON, with its system keys renamed, is stored in the parent row's
    ''' inspectjson. RebuildJFLfromDBquery later expands that column into the parent's line, so the
    ''' renamed keys do not clash. It returns True when the class is not an inspection or has no
    ''' parent key.
    ''' </summary>
    Private Function UpdateGlobalParent(sSourceTable As String, sCLASS As String, sOriginalJSON As String) As Boolean
        'return true if not inspection - OR NOT CONNECTED IN SOME WAY
        If sCLASS.Contains("Inspect") = False Then Return True
        Dim sParentClass As String = sCLASS.Replace("Inspect", "")
        Dim sParentFOIDfield As String = sParentClass & "ID"

        Dim sParentFOID As String = pelritoUtils.ExtractJSONfield(sParentFOIDfield, sOriginalJSON)
        If sParentFOID = "" Then Return True

        Dim sNewJson As String = sOriginalJSON
        sNewJson = sNewJson.Replace("_FOID", "_INSFOID")
        sNewJson = sNewJson.Replace("_STYLE", "_INSSTYLE")
        sNewJson = sNewJson.Replace("_GEOM", "_INSGEOM")

        If UpdateSingleField(sSourceTable, "foid", sParentFOID, "inspectjson", sNewJson) = False Then Return False
        Return True
    End Function
    ''' <summary>
    ''' ByRef: rewrites the caller's line, with ",FOID:" renamed to ",nuKey:". For two classes with
    ''' an ESRI-prefixed FOID, a new FOID is derived and put in place of the old one throughout the
    ''' line. Image_12-3 a.jpg becomes 123a, and a Date of 01/02/2020 10:30:15.5 becomes
    ''' 010220201030155. Otherwise the original FOID is returned.
    ''' </summary>
    Private Function KellysFOID(ByRef sJSON As String) As String
        Dim sFOID As String = pelritoUtils.ExtractJSONfield("_FOID", sJSON)
        Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sJSON).Trim
        'rename system foid to something else
        sJSON = sJSON.Replace(",FOID:", ",nuKey:")
        If sClass = "CatsEyeRating" Then
            'way overkill - kept in case we need to use another scheme in the future.
            If sFOID.StartsWith("ESRI") Then
                Dim sImage As String = pelritoUtils.ExtractJSONfield("Image", sJSON).Trim
                If sImage.StartsWith("Image") Then
                    sImage = sImage.Replace("Image_", "")
                    sImage = sImage.Replace("_", "")
                    sImage = sImage.Replace("-", "")
                    sImage = sImage.Replace(" ", "")
                    sImage = sImage.Replace(",", "")
                    sImage = IO.Path.GetFileNameWithoutExtension(sImage)
                    'update json to remove imageref from the string.
                    sJSON = sJSON.Replace(sFOID, sImage)
                    Return sImage
                End If
            End If
        ElseIf sClass = "ReflectReading" Then
            If sFOID.StartsWith("ESRI") Then
                Dim sDateTime As String = pelritoUtils.ExtractJSONfield("Date", sJSON).Trim
                If sDateTime <> "" Then
                    Dim sImage As String = sDateTime
                    sImage = sImage.Replace("/", "")
                    sImage = sImage.Replace(" ", "")
                    sImage = sImage.Replace(":", "")
                    sImage = sImage.Replace(".", "")
                    sJSON = sJSON.Replace(sFOID, sImage)
                    Return sImage
                End If
            End If
        End If
        Return sFOID
    End Function

    ''' <summary>
    ''' Writes every class into one table with the fixed columns foid, geom, featclass, company,
    ''' fielduser, jobname, project, lastedit and json. Job-card lines are remembered and apply to
    ''' every later line in the file. It returns the number of records written, or -1 at the first
    ''' failed required write.
    ''' </summary>
    Public Function clsJFLtoGlobalPOSTGIS(sCompany As String, sFieldUser As String, sJFL As String, sSourceFile As String, sSourceTable As String) As Integer
        Dim bSSL As Boolean = False
        Dim sConnection As String = ""
        Dim sServer As String = ""
        Dim sPort As String = ""
        Dim sDB As String = ""
        Dim sUser As String = ""
        Dim sPass As String = ""
        ' This is not set anywhere in this method, so geometries here always take the 2D branch.
        Dim bIsCoordinateSystemK2Shared As Boolean = False
        Dim bIsMobileDeviceCapture As Boolean = False
        ReadConnectionSettings(sSourceFile, bSSL, sConnection, sServer, sPort, sDB, sUser, sPass)

        If ConnectNow(sServer, pelritoUtils.ToInt(sPort), sDB, sUser, sPass, bSSL) = False Then Return -1
        Dim iCount As Integer = 0
        Dim sr As New IO.StreamReader(sJFL)
        ' C:\jobs\A12.jfl gives the job name A12.
        Dim JobNameFromFN As String = IO.Path.GetFileNameWithoutExtension(sJFL)
        Dim sJobCardJSN = ""
        Dim sSpecificProject As String = ""
        Do
            Dim sLine As String = sr.ReadLine
            If sLine Is Nothing Then Exit Do
            Dim sFOID As String = pelritoUtils.ExtractJSONfield("_FOID", sLine)
            Dim sClass As String = pelritoUtils.ExtractJSONfield("_CLASS", sLine).Trim
            Dim sGeom As String = pelritoUtils.ExtractJSONfield("_GEOM", sLine)
            Dim sEditted As String = pelritoUtils.ExtractJSONfield("_EDITTED", sLine)
            Dim sLineProject As String = pelritoUtils.ExtractJSONfield("Project", sLine)
            ' For this one company value, the ByRef FOID helper may replace both sFOID and the
            ' whole line before any field is used.
            If sCompany = "Kellys" Then
                'change foid to something I can inderstand.
                sFOID = KellysFOID(sLine)
                'Note field staff can eliminate an an entire line of data to remove it
                'This is a trial version
                '1. No CatsEyeRatings pending changed to a system key I recognised
                '2. Jobcards captured with all the data - but no class defined.` Generate a class name from the filename
            End If
            ' A line counts as a job card when its class is JOBCARD, or when it has no class but
            ' has a Name. Its trimmed JSON, its mobile flag and its project then stay in force for
            ' all following lines.
            If sClass = "JOBCARD" Or (sClass = "" And pelritoUtils.ExtractJSONfield("Name", sLine) <> "") Then
                '2017/02/02 KEEP ALL THE JSON FROM THE JOBCARD - there we go - we have unambiguous evidence of name, project dateline etc.
                sJobCardJSN = sLine
                'NOTE We don't seed the name for mobiles with the name from the filename.
                'NOTE THE CURRENT JOBCARD JSON IS CHUCKED IN EVERY LINE - NOW AND THEN THROW OUT COLUMNS.
                sJobCardJSN = pelritoUtils.RemoveJSONfield("DateCreated", sJobCardJSN)
                sJobCardJSN = pelritoUtils.RemoveJSONfield("_CLASS", sJobCardJSN)
                sJobCardJSN = pelritoUtils.RemoveJSONfield("Name", sJobCardJSN)
                sJobCardJSN = pelritoUtils.RemoveJSONfield("TimeCreated", sJobCardJSN)

                sJobCardJSN = pelritoUtils.RemoveJSONfield("COMPANY", sJobCardJSN)
                'SOME JOBCARDS DONT HAVE A "_CLASS" BUT HAVE A _NAME
                If sJobCardJSN.Contains("DeviceID") Then bIsMobileDeviceCapture = True
                If sJobCardJSN.Contains("Project") Then sSpecificProject = pelritoUtils.ExtractJSONfield("Project", sJobCardJSN)
            End If
            ' Lines that lack a FOID, a class or a geometry are skipped and not counted. This
            ' includes class-less job cards.
            If (sFOID = "" Or sClass = "" Or sGeom = "") Then
                'do not process
            Else
                If sGeom.StartsWith("POLYGON") Or sGeom.StartsWith("LINESTRING") Then sGeom = EnsureMultipleNodes(sGeom)

                If sGeom.StartsWith("POLYGON") Then sGeom = ForceClosed(sGeom)
                If bIsCoordinateSystemK2Shared Then
                    sGeom = Force3D(sGeom)
                Else

                    sGeom = Force2D(sGeom)
                End If
                ' A project from the job card overrides each line's own Project value.
                If sSpecificProject <> "" Then
                    sLineProject = sSpecificProject
                End If
                AddLog("Add:" & sClass & " FOID:" & sFOID)
                If CreateRecord(sSourceTable, "foid", sFOID, "geom", sGeom) = False Then
                    iCount = -1
                    Exit Do
                End If
                'set up a few common fields
                If UpdateSingleField(sSourceTable, "foid", sFOID, "featclass", sClass) = False Then
                    iCount = -1
                    Exit Do
                End If
                If UpdateSingleField(sSourceTable, "foid", sFOID, "company", sCompany) = False Then
                    iCount = -1
                    Exit Do
                End If
                If UpdateSingleField(sSourceTable, "foid", sFOID, "fielduser", sFieldUser) = False Then
                    iCount = -1
                    Exit Do
                End If
                If UpdateSingleField(sSourceTable, "foid", sFOID, "jobname", JobNameFromFN) = False Then
                    iCount = -1
                    Exit Do
                End If
                ' A failure here is ignored, unlike the required fields above.
                If sLineProject <> "" Then UpdateSingleField(sSourceTable, "foid", sFOID, "project", sLineProject)
                If sEditted <> "" Then
                    Dim SQLdate = pelritoUtils.SQLDate(pelritoUtils.ToDate(sEditted), True)
                    If UpdateSingleField(sSourceTable, "foid", sFOID, "lastedit", SQLdate) = False Then
                        iCount = -1
                        Exit Do
                    End If
                End If
                'change the JSON as needed
                sLine = pelritoUtils.RemoveJSONfield("_FOID", sLine)
                sLine = pelritoUtils.RemoveJSONfield("_GEOM", sLine)
                sLine = pelritoUtils.RemoveJSONfield("_CLASS", sLine)
                sLine = pelritoUtils.RemoveJSONfield("_EDITTED", sLine)

                If bIsMobileDeviceCapture Then
                    ' Merges the job-card fields into the line: {a:1}, with the job card {p:2}
                    ' gives {a:1,p:2}. This relies on the line ending with "}," and the job card
                    ' starting with "{".
                    sLine = sLine.Replace("},", "") & "," & sJobCardJSN.Replace("{", "")
                End If
                If UpdateSingleField(sSourceTable, "foid", sFOID, "json", sLine) = False Then
                    iCount = -1
                    Exit Do
                End If

                'update the latest inspection column (if a value exists)
                UpdateGlobalParent(sSourceTable, sClass, sLine)
                iCount = iCount + 1
            End If
        Loop
        sr.Close()
        DisconnectNow()
        Return iCount
    End Function
    ''' <summary>
    ''' A later ConnectNow overwrites this when the SRID config setting contains a "-", so for the
    ''' config value to be ignored, it must not contain one.
    ''' </summary>
    Public Sub SetSRID(sSRID As String)
        _sSpecificSRID = sSRID
    End Sub


End Class
