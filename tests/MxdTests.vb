Imports System.Data
Imports System.Reflection

' The ArcGIS licence stays in force, so both public calls return -1 here. Each test checks that,
' then goes on behind the licence with the steps that the call runs after initialise().
Public Class MxdTests

    ''' <summary>
    ''' Calls a non-public instance method by name through reflection; an exception thrown inside it
    ''' arrives wrapped in a TargetInvocationException.
    ''' </summary>
    Private Shared Function CallPrivate(mxd As clsJFLtoMXD, sName As String, ParamArray args() As Object) As Object
        Return GetType(clsJFLtoMXD).GetMethod(sName, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(mxd, args)
    End Function

    ''' <summary>
    ''' Builds a new instance of the non-public nested classInfo type with its parameterless
    ''' constructor, so each applied record gets its own.
    ''' </summary>
    Private Shared Function NewInfo() As Object
        Return Activator.CreateInstance(GetType(clsJFLtoMXD).GetNestedType("classInfo", BindingFlags.NonPublic))
    End Function

    ''' <summary>
    ''' A stand-in map document: a point, a line and a polygon layer, SURVEYED read-only.
    ''' </summary>
    Private Shared Function MakeMap(sPath As String) As String
        ' The map is a DataSet saved as XML, with one table per layer and the layer's geometry
        ' type kept in the table's ExtendedProperties.
        Dim ds As New DataSet("Map")
        For Each sLayer As String In {"Trees:esriGeometryPoint", "Pipes:esriGeometryPolyline", "Plots:esriGeometryPolygon"}
            Dim t As DataTable = ds.Tables.Add(sLayer.Split(":"c)(0))
            t.ExtendedProperties("GeometryType") = sLayer.Split(":"c)(1)
            ' Every layer has the same six columns, and SHAPE holds "x y z" triples separated by
            ' ";".
            For Each sField As String In {"FOID", "Species", "Photo", "EDITTED", "SHAPE", "SURVEYED"}
                t.Columns.Add(sField)
            Next
        Next
        ' T1 starts as Elm with SURVEYED yes, so the update test can show which fields change.
        ds.Tables("Trees").Rows.Add("T1", "Elm", "", "", "1 2 3", "yes")
        ds.Tables("Pipes").Rows.Add("P1", "Clay", "", "", "0 0 0;10 0 1", "no")
        ' This pipe has an empty FOID, and the export leaves it out.
        ds.Tables("Pipes").Rows.Add("", "Iron", "", "", "0 5 0;10 5 0", "no")
        ds.Tables("Plots").Rows.Add("L1", "Ash", "", "", "0 0 0;4 0 0;4 4 0", "no")
        ' L2 is the only Elm plot, the one that the WHERE filter picks out in the export test.
        ds.Tables("Plots").Rows.Add("L2", "Elm", "", "", "9 9 0;8 8 0;9 8 0", "no")
        For Each t As DataTable In ds.Tables
            ' Read-only is set before WriteXml so that the written schema carries it and a reload
            ' keeps it.
            t.Columns("SURVEYED").ReadOnly = True
        Next
        ds.WriteXml(sPath, XmlWriteMode.WriteSchema)
        Return sPath
    End Function

    ''' <summary>
    ''' Reloads the file on each call and gives each row as its values joined by commas, with nulls
    ''' as empty text.
    ''' </summary>
    Private Shared Function Rows(sMap As String, sLayer As String) As IEnumerable(Of String)
        Dim ds As New DataSet
        ds.ReadXml(sMap, XmlReadMode.ReadSchema)
        Return ds.Tables(sLayer).Rows.Cast(Of DataRow).Select(Function(r) String.Join(",", r.ItemArray.Select(Function(v) v.ToString)))
    End Function

    <Fact>
    Public Sub ConvertJFLtoMXDAppliesRecordsToTheLayer()
        ' EXPORTPHOTOPATH=1 writes Photo through the EXPORTPHOTOSPECIFIC pattern, with $VALUE$
        ' taking the photo's name.
        Dim sWork As String = Reset("EXPORTPHOTOPATH=1", "EXPORTPHOTOSPECIFIC=http://photos/$VALUE$")
        Dim sMap As String = MakeMap(sWork & "/survey.mxd")
        ' T1 updates an existing row, T2 is new, and T3 has no _EDITTED; Species Oak|Quercus is
        ' stored as Oak, the part before "|".
        Dim sJFL As String = Write(sWork & "/job.jfl",
            "{_CLASS:""Tree"",_FOID:""T1"",_GEOM:""POINT(5 6 7)"",_EDITTED:""01/03/2026 10:00:00"",Species:""Oak|Quercus"",SURVEYED:""no""},",
            "{_CLASS:""Tree"",_FOID:""T2"",_GEOM:""POINT(8 9 0)"",_EDITTED:""01/03/2026 10:05:00"",Photo:""t2.jpg""},",
            "{_CLASS:""Tree"",_FOID:""T3"",_GEOM:""POINT(1 1 0)"",Species:""Yew""},")
        Dim mxd As New clsJFLtoMXD
        Dim sEvents As New List(Of String)
        ' Keeps each progress event as its severity and message, so the messages can be checked
        ' below.
        AddHandler mxd.progress, Sub(s, e) sEvents.Add(e.severity.ToString & " " & e.message)
        Assert.Equal(-1, mxd.ConvertJFLtoMXD(sJFL, sMap, "Tree", "Trees"))

        CallPrivate(mxd, "OpenMXD", sMap)
        For Each sLine As String In File.ReadAllLines(sJFL)
            ' Each job line is applied to the Trees layer, keyed by its _FOID.
            CallPrivate(mxd, "ApplyEntityToMXD", "Trees", pelritoUtils.ExtractJSONfield("_FOID", sLine), sLine, NewInfo())
        Next
        ' An unknown layer raises an ERR progress event and writes an ERROR line to the day's log.
        CallPrivate(mxd, "ApplyEntityToMXD", "Hedges", "H1", "{_CLASS:""Hedge"",_FOID:""H1"",_EDITTED:""x""},", NewInfo())
        ' In the rows read back after closing, T1's read-only SURVEYED stays yes although its
        ' record sent no.
        CallPrivate(mxd, "closeMXD")
        ' T3 has no _EDITTED, and COMMITONLYEDITS holds unless it is "0".
        Assert.Equal({"T1,Oak,,01/03/2026 10:00:00,5 6 7,yes", "T2,,http://photos/t2.jpg,01/03/2026 10:05:00,8 9 0,"}, Rows(sMap, "Trees"))
        Assert.Contains("MESSAGE Not edited, left out:T3", sEvents)
        Assert.Contains("ERR Layer not found:Hedges", sEvents)
        Assert.Contains("ERROR :Layer not found:Hedges", File.ReadAllText(DayLog))

        ' Replacing Settings.txt with COMMITONLYEDITS "0" lets a record with no _EDITTED through.
        Write(Kmatic & "/Settings.txt", "COMMITONLYEDITS:""0""")
        mxd = New clsJFLtoMXD
        Assert.Equal(-1, mxd.ConvertJFLtoMXD(sJFL, sMap, "Tree", "Trees"))
        CallPrivate(mxd, "OpenMXD", sMap)
        ' The lower-case layer name still finds the Trees layer.
        CallPrivate(mxd, "ApplyEntityToMXD", "trees", "T3", File.ReadAllLines(sJFL)(2), NewInfo())
        ' T3 is appended as a new row, with EDITTED empty.
        Assert.Equal("T3,Yew,,,1 1 0,", Rows(sMap, "Trees").Last)
        ' A shape of another type than the layer's is refused, and the feature keeps its own.
        CallPrivate(mxd, "ApplyEntityToMXD", "Trees", "T1", "{_CLASS:""Tree"",_FOID:""T1"",_GEOM:""POLYGON(0 0,1 1,1 0)""},", NewInfo())
        Assert.Equal("T1,Oak,,01/03/2026 10:00:00,5 6 7,yes", Rows(sMap, "Trees").First)
    End Sub

    <Fact>
    Public Sub ConvertMXDtoJFLExportsAFilteredLayer()
        Dim sWork As String = Reset()
        Dim sMap As String = MakeMap(sWork & "/survey.mxd")
        Dim mxd As New clsJFLtoMXD
        Assert.Equal(-1, mxd.ConvertMXDtoJFL(sMap, "Pipes", "Pipe", "SELECT", sWork & "/out.jfl"))

        CallPrivate(mxd, "OpenMXD", sMap)
        ' Returns the number of records written, 1 here because the empty-FOID pipe is left out.
        ' FOID and SHAPE become _FOID and _GEOM with three decimals, and the other columns follow
        ' in column order.
        Assert.Equal(1, CallPrivate(mxd, "FindAndConvertEsriLayer", "Pipes", NewInfo(), "SELECT", "Pipe", sWork & "/pipes.jfl"))
        Assert.Equal({"{_CLASS:""Pipe"",_GEOM:""LINESTRING(0.000 0.000 0.000,10.000 0.000 1.000)"",_FOID:""P1"",Species:""Clay"",Photo:"""",EDITTED:"""",SURVEYED:""no""},"},
                     File.ReadAllLines(sWork & "/pipes.jfl"))
        ' The filter keeps L2 alone; its three nodes are written as stored, without a closing
        ' node.
        Assert.Equal(1, CallPrivate(mxd, "FindAndConvertEsriLayer", "Plots", NewInfo(), "WHERE Species='Elm'", "Plot", sWork & "/plots.jfl"))
        Assert.StartsWith("{_CLASS:""Plot"",_GEOM:""POLYGON(9.000 9.000 0.000,8.000 8.000 0.000,9.000 8.000 0.000)"",_FOID:""L2""", File.ReadAllText(sWork & "/plots.jfl"))
        ' A layer that does not exist writes nothing and returns 0.
        Assert.Equal(0, CallPrivate(mxd, "FindAndConvertEsriLayer", "Hedges", NewInfo(), "", "Hedge", sWork & "/hedges.jfl"))
    End Sub
End Class
