Imports Npgsql

' These need PostgreSQL with PostGIS on 127.0.0.1:55432 (database, user and password pelrito),
' which .ci/run starts; without it they fail.
Public Class PostGisTests

    ''' <summary>
    ''' Opens a new connection for each statement and returns the first column of the first row as
    ''' text; no row and a NULL both give an empty string.
    ''' </summary>
    Private Shared Function Sql(sSQL As String) As String
        Using con As New NpgsqlConnection("Host=127.0.0.1;Port=55432;Database=pelrito;Username=pelrito;Password=pelrito")
            con.Open()
            Using cmd As New NpgsqlCommand(sSQL, con)
                Return If(cmd.ExecuteScalar, "").ToString
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Turns each row into its record text, sorts those and joins them with ";" so that one scalar
    ''' carries the whole result. Record text double-quotes values holding spaces, commas or quotes
    ''' and doubles any inner quote, which shapes the expected strings. No rows give one empty
    ''' string.
    ''' </summary>
    Private Shared Function Rows(sSQL As String) As String()
        Return Sql("SELECT string_agg(r::text, ';' ORDER BY r::text) FROM (" & sSQL & ") r").Split(";"c)
    End Function

    ''' <summary>
    ''' The connection file that ReadConnectionSettings reads: server;port;database;user;password;ssl.
    ''' </summary>
    Private Shared Function Connection(sWork As String, Optional sSSL As String = "0") As String
        ' The ssl field is 0 unless the caller passes another value.
        File.WriteAllText(sWork & "/pg.txt", "127.0.0.1;55432;pelrito;pelrito;pelrito;" & sSSL)
        Return sWork & "/pg.txt"
    End Function

    <Fact>
    Public Sub ClassRecordsIntoTheirTableThenUpdated()
        Dim sWork As String = Reset()
        ' Both tables are dropped and rebuilt on each run, and parents starts with P1 and no
        ' lastinspection.
        Sql("DROP TABLE IF EXISTS trees, parents; CREATE TABLE trees (foid text, geom geometry(Point,27700), ""Height"" text, ""Species"" text);" &
            "CREATE TABLE parents (""ParentID"" text, lastinspection text); INSERT INTO parents VALUES ('P1', NULL)")
        ' The Species value holds an apostrophe to exercise quoting; Girth and ParentID have no
        ' column in trees.
        Dim sTree As String = "{_CLASS:""Tree"",_FOID:""T1"",_GEOM:""POINT(1 2 3)"",Height:""5"",Species:""O'Neil oak"",Girth:""2"",ParentID:""P1""},"
        Dim sJFL As String = Write(sWork & "/job.jfl", sTree, "{_CLASS:""Wall"",_FOID:""W1"",_GEOM:""POINT(0 0 0)""},")
        Dim pg As New clsJFLtoPostGIS
        ' The column accepts only SRID 27700, which SetSRID supplies.
        pg.SetSRID("27700")
        ' The last argument names a table, its key field and a column: the parents row whose
        ' ParentID matches the record's gets lastinspection set to the record's FOID. The Wall
        ' record is not of class Tree and is skipped.
        Assert.Equal(1, pg.clsJFLtoPOSTGIS(sJFL, Connection(sWork), "Tree", "public.trees", "foid", "geom", False, "parents,ParentID,lastinspection"))
        ' The column is a 2D Point, so the Z value 3 is dropped.
        Assert.Equal({"(T1,""POINT(1 2)"",27700,5,""O'Neil oak"")"}, Rows("SELECT foid, ST_AsText(geom), ST_SRID(geom), ""Height"", ""Species"" FROM trees"))
        Assert.Equal("T1", Sql("SELECT lastinspection FROM parents"))
        ' Each field with no column counts as an error, and their names run together in the log
        ' line.
        Assert.Contains("Finished UpdatingT1 with 2 errors (GirthParentID)", File.ReadAllText(DayLog))

        ' The same FOID with a new point and Height updates the row rather than adding a second
        ' one.
        Write(sJFL, sTree.Replace("POINT(1 2 3)", "POINT(7 8 9)").Replace("""5""", """6"""))
        ' An empty last argument leaves parents alone.
        Assert.Equal(1, pg.clsJFLtoPOSTGIS(sJFL, Connection(sWork), "Tree", "public.trees", "foid", "geom", False, ""))
        Assert.Equal({"(T1,""POINT(7 8)"",27700,6,""O'Neil oak"")"}, Rows("SELECT foid, ST_AsText(geom), ST_SRID(geom), ""Height"", ""Species"" FROM trees"))
    End Sub

    <Fact>
    Public Sub ThreeDimensionsSingleNodeLinesAndFailure()
        ' The SRID setting, written with an EPSG prefix and spaces, supplies 27700 without
        ' SetSRID.
        Dim sWork As String = Reset("SRID=EPSG - 27700")
        Sql("DROP TABLE IF EXISTS trees3d, pipes; CREATE TABLE trees3d (foid text, geom geometry(PointZ,27700)); CREATE TABLE pipes (foid text, geom geometry(LineString,27700))")
        Dim sJFL As String = Write(sWork & "/job.jfl", "{_CLASS:""Tree"",_FOID:""T1"",_GEOM:""POINT(1 2 3)""},", "{_CLASS:""Pipe"",_FOID:""L1"",_GEOM:""LINESTRING(4 5)""},")
        Dim pg As New clsJFLtoPostGIS
        ' True keeps the Z value, which the PointZ column stores.
        Assert.Equal(1, pg.clsJFLtoPOSTGIS(sJFL, Connection(sWork), "Tree", "trees3d", "foid", "geom", True, ""))
        ' A line with a single node is stored with that node doubled, as the LINESTRING(4 5,4 5)
        ' below shows.
        Assert.Equal(1, pg.clsJFLtoPOSTGIS(sJFL, Connection(sWork), "Pipe", "pipes", "foid", "geom", False, ""))
        Assert.Equal({"(T1,""POINT Z (1 2 3)"",27700)"}, Rows("SELECT foid, ST_AsText(geom), ST_SRID(geom) FROM trees3d"))
        Assert.Equal({"(L1,""LINESTRING(4 5,4 5)"")"}, Rows("SELECT foid, ST_AsText(geom) FROM pipes"))
        ' A missing table makes the call return -1.
        Assert.Equal(-1, pg.clsJFLtoPOSTGIS(sJFL, Connection(sWork), "Tree", "nowhere", "foid", "geom", False, ""))
    End Sub

    <Fact>
    Public Sub WholeJobIntoTheGlobalAssetTable()
        Dim sWork As String = Reset()
        ' Every class goes into this one table, with job details, the record's JSON and an
        ' inspection's JSON.
        Sql("DROP TABLE IF EXISTS assets; CREATE TABLE assets (foid text, geom geometry, featclass text, company text, fielduser text, jobname text, project text, lastedit timestamp, json text, inspectjson text)")
        Dim sJFL As String = Write(sWork & "/Job7.jfl",
            "{_CLASS:""JOBCARD"",Name:""Job7"",Project:""PRJ1"",DeviceID:""D1"",DateCreated:""01/03/2026""},",
            "{_CLASS:""Pole"",_FOID:""P1"",_GEOM:""POINT(1 2 3)"",_EDITTED:""01/03/2026 10:00:00"",Height:""9""},",
            "{_CLASS:""PoleInspect"",_FOID:""I1"",_GEOM:""POINT(1 2 3)"",PoleID:""P1"",State:""Good""},",
            "{_CLASS:""CatsEyeRating"",_FOID:""ESRI77"",_GEOM:""POINT(3 3 0)"",Image:""Image_12-3.jpg"",FOID:""old""},",
            "{_CLASS:""Pole"",_FOID:"""",_GEOM:""POINT(0 0 0)""},")
        ' Returns 3. The JOBCARD supplies job name, project and device rather than a row of its
        ' own, and the Pole with an empty FOID is left out. The first two arguments land in
        ' company and fielduser.
        Assert.Equal(3, New clsJFLtoPostGIS().clsJFLtoGlobalPOSTGIS("Kellys", "U1", sJFL, Connection(sWork), "assets"))
        ' json leaves out the "_" fields and gains Project and DeviceID. The CatsEyeRating is
        ' stored under foid 123 instead of ESRI77, matching the digits in its Image value, and its
        ' own FOID field becomes nuKey. The inspection's JSON fills inspectjson on pole P1, whose
        ' lastedit comes from _EDITTED.
        Assert.Equal({"(123,""POINT(3 3)"",CatsEyeRating,Kellys,U1,Job7,PRJ1,,""{Image:""""Image_12-3.jpg"""",nuKey:""""old"""",Project:""""PRJ1"""",DeviceID:""""D1""""},"",)",
                      "(I1,""POINT(1 2)"",PoleInspect,Kellys,U1,Job7,PRJ1,,""{PoleID:""""P1"""",State:""""Good"""",Project:""""PRJ1"""",DeviceID:""""D1""""},"",)",
                      "(P1,""POINT(1 2)"",Pole,Kellys,U1,Job7,PRJ1,""2026-03-01 10:00:00"",""{Height:""""9"""",Project:""""PRJ1"""",DeviceID:""""D1""""},"",""{PoleID:""""P1"""",State:""""Good"""",Project:""""PRJ1"""",DeviceID:""""D1""""},"")"},
                     Rows("SELECT foid, ST_AsText(geom), featclass, company, fielduser, jobname, project, lastedit, json, inspectjson FROM assets"))
    End Sub

    Private Shared Function Rebuild(sWork As String, pg As clsJFLtoPostGIS, sClass As String) As String()
        ' <TABLE> in the query is replaced by the table name; each rebuild here expects two
        ' records.
        Assert.Equal(2, pg.RebuildJFLfromPostGISDBquery(Connection(sWork), "public.rb", sClass, "SELECT foid, ST_AsText(geom), featclass, json, inspectjson FROM <TABLE> ORDER BY foid", sWork & "/out.jfl"))
        Return File.ReadAllLines(sWork & "/out.jfl")
    End Function

    <Fact>
    Public Sub RebuildJFLWithStylesAndJsonExpanded()
        Dim sWork As String = Reset()
        ' The Field form styles features Green,2 unless Condition has a Restyle_ entry, so a
        ' Condition of Poor gives Red,5.
        Write(pelritoUtils.GetFormFilePath("Field"), "{FeatureStyling:""Green,2"",RestyleField:""Condition"",Restyle_Poor:""Red,5""},")
        ' A1 is a right triangle with sides 4, 3 and 5, so geomarea is 6.0 and geomperim is 12.0;
        ' L1 runs from 0,0 to 3,4, so geomlen is 5.0.
        Sql("DROP TABLE IF EXISTS rb; CREATE TABLE rb (foid text, geom geometry, featclass text, json text, inspectjson text);" &
            "INSERT INTO rb VALUES ('A1', 'POLYGON((0 0,4 0,4 3,0 0))', 'Field', '{""Condition"": ""Poor"", ""_STYLE"": ""x""}', NULL)," &
            "('L1', 'LINESTRING(0 0,3 4)', 'Fence', '{""length"": ""9""}', '{""State"": ""Bad""}')")
        ' The polygon loses its inner parentheses, and the stored _STYLE moves to _OLDSTYLE. A
        ' class with no form gets Blue,3. Inspection fields follow the json fields, and geomlen
        ' repeats after them.
        Assert.Equal({"{_CLASS:""Field"",_FOID:""A1"",_GEOM:""POLYGON(0 0,4 0,4 3,0 0)"",_STYLE:""Red,5"",featclass:""Field"",Condition:""Poor"",_OLDSTYLE:""x"",geomarea:""6.0"",geomperim:""12.0"",},",
                      "{_CLASS:""Fence"",_FOID:""L1"",_GEOM:""LINESTRING(0 0,3 4)"",_STYLE:""Blue,3"",featclass:""Fence"",length:""9"",geomlen:""5.0"",State:""Bad"",geomlen:""5.0"",},"},
                     Rebuild(sWork, New clsJFLtoPostGIS, "*"))
    End Sub

    <Fact>
    Public Sub RebuildJFLRenamesTrialAndGenericClasses()
        Dim sWork As String = Reset()
        Sql("DROP TABLE IF EXISTS rb; CREATE TABLE rb (foid text, geom geometry, featclass text, json text, inspectjson text);" &
            "INSERT INTO rb VALUES ('M1', 'POINT(1 2)', 'gully_point', '{}', NULL), ('M2', 'POINT(3 4)', 'Hydrant', '{}', '{""State"": ""ok""}')")
        Dim pg As New clsJFLtoPostGIS
        ' Under MXTrial, gully_point becomes MXTrialPoint, and Hydrant becomes HydrantPlus while
        ' parent-class detection is on.
        Assert.Equal({"MXTrialPoint Blue,3", "HydrantPlus Blue,3"}, Rebuild(sWork, pg, "MXTrial").Select(Function(s) pelritoUtils.ExtractJSONfield("_CLASS", s) & " " & pelritoUtils.ExtractJSONfield("_STYLE", s)))
        pg.SetAutoDetectParentClass(False)
        ' Gray export replaces the colour with Gray and keeps the width of 3.
        pg.SetToGrayExport(True)
        Assert.Equal({"MXTrialPoint Gray,3", "Hydrant Gray,3"}, Rebuild(sWork, pg, "MXTrial").Select(Function(s) pelritoUtils.ExtractJSONfield("_CLASS", s) & " " & pelritoUtils.ExtractJSONfield("_STYLE", s)))
        ' GenericAssets keeps the stored class names.
        Assert.Equal({"gully_point", "Hydrant"}, Rebuild(sWork, pg, "GenericAssets").Select(Function(s) pelritoUtils.ExtractJSONfield("_CLASS", s)))
    End Sub

    <Fact>
    Public Sub SimpleQueryGivesOneNumber()
        Dim sWork As String = Reset()
        ' The single value comes back as a number, and SQL that fails gives -1.
        Assert.Equal(42, New clsJFLtoPostGIS().SimpleQuery(Connection(sWork), "", "SELECT 6 * 7"))
        Assert.Equal(-1, New clsJFLtoPostGIS().SimpleQuery(Connection(sWork), "", "SELECT * FROM [no such table]"))
        ' ssl 1 asks for an encrypted connection; the server that .ci/run starts has ssl on.
        Const sSSLUsed As String = "SELECT count(*) FROM pg_stat_ssl WHERE pid = pg_backend_pid() AND ssl"
        ' Without the ssl flag the session is not encrypted, so the count is 0.
        Assert.Equal(0, New clsJFLtoPostGIS().SimpleQuery(Connection(sWork), "", sSSLUsed))
        Assert.Equal(1, New clsJFLtoPostGIS().SimpleQuery(Connection(sWork, "1"), "", sSSLUsed))
    End Sub

    <Fact>
    Public Sub QueryGivesRowsAsText()
        Dim sWork As String = Reset()
        ' Each row comes back as name:value pairs, each followed by a tab, with the row ending in
        ' a newline.
        Assert.Equal("x:a" & vbTab & "n:2" & vbTab & Environment.NewLine & "x:b" & vbTab & "n:3" & vbTab & Environment.NewLine,
                     New clsJFLtoPostGIS().Query(Connection(sWork), "", "SELECT * FROM (VALUES ('a', 2), ('b', 3)) AS v(x, n)"))
    End Sub
End Class
