' STAND-IN, not ArcObjects: the ArcGIS Engine runtime can't be had here. This plain replacement
' has only the members that clsJFLtoMXD calls. A map document is a System.Data DataSet saved as
' XML with its schema at the document's path: each table is a layer, its columns the fields, a
' text column SHAPE holds the shape as "x y z" points split by ";", and the table's extended
' property GeometryType names the layer's esriGeometryType. No licence can be bound.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS

    ''' <summary>
    ''' Has only the Engine member, while the ArcObjects ProductCode enumeration also lists other
    ''' products.
    ''' </summary>
    Public Enum ProductCode
        Engine
    End Enum

    Public Class RuntimeManager
        ''' <summary>
        ''' There is no ArcGIS licence on this machine, so binding one always fails, by throwing as
        ''' it does wherever no licence can be had.
        ''' </summary>
        Public Shared Function BindLicense(ByVal code As ProductCode) As Boolean
            Throw New InvalidOperationException("No ArcGIS " & code.ToString & " licence is available on this machine")
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.Geometry

    ''' <summary>
    ''' Holds four of the ArcObjects esriGeometryType values, with the same numbers. A GeometryType
    ''' property naming any other value, such as esriGeometryMultipoint, makes Enum.Parse in
    ''' FeatureClass.ShapeType throw.
    ''' </summary>
    Public Enum esriGeometryType
        esriGeometryNull = 0
        esriGeometryPoint = 1
        esriGeometryPolyline = 3
        esriGeometryPolygon = 4
    End Enum

    Public Interface IGeometry
    End Interface

    Public Interface IPointCollection
        ReadOnly Property PointCount As Integer
        Sub QueryPoint(ByVal i As Integer, ByVal outPoint As Point)
    End Interface

    Public Class Point
        Implements IGeometry
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double = Double.NaN
    End Class

    ''' <summary>
    ''' The points of a polygon or a polyline; the two stay distinct classes, as in ArcObjects.
    ''' </summary>
    Public MustInherit Class PointCollection
        Implements IGeometry, IPointCollection
        Friend ReadOnly Points As New List(Of Point)

        ''' <summary>
        ''' The before and after arguments are ignored and the point always goes at the end.
        ''' ArcObjects uses them to insert the point before or after a given index.
        ''' </summary>
        Public Sub AddPoint(ByVal inPoint As Point, Optional ByVal before As Object = Nothing, Optional ByVal after As Object = Nothing)
            Points.Add(New Point With {.X = inPoint.X, .Y = inPoint.Y, .Z = inPoint.Z})
        End Sub

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return Points.Count
            End Get
        End Property

        Public Sub QueryPoint(ByVal i As Integer, ByVal outPoint As Point) Implements IPointCollection.QueryPoint
            outPoint.X = Points(i).X
            outPoint.Y = Points(i).Y
            outPoint.Z = Points(i).Z
        End Sub
    End Class

    Public Class Polygon
        Inherits PointCollection
    End Class

    Public Class Polyline
        Inherits PointCollection
    End Class

End Namespace

Namespace ESRI.ArcGIS.Geodatabase

    Public Interface IQueryFilter
        Property WhereClause As String
    End Interface

    Public Class QueryFilter
        Implements IQueryFilter
        Public Property WhereClause As String = "" Implements IQueryFilter.WhereClause
    End Class

    Public Interface IFeatureCursor
        Function NextFeature() As IFeature
    End Interface

    Public Interface IFeatureClass
        ReadOnly Property ShapeType As esriGeometryType
        ReadOnly Property AliasName As String
        Function FindField(ByVal sName As String) As Integer
        Function Search(ByVal filter As IQueryFilter, ByVal bRecycling As Boolean) As IFeatureCursor
        Function CreateFeature() As IFeature
    End Interface

    Public Interface IFeature
        Property Shape As IGeometry
        Property Value(ByVal i As Integer) As Object
        ReadOnly Property Fields As Fields
        ReadOnly Property [Class] As IFeatureClass
        ReadOnly Property OID As Integer
        Sub Store()
    End Interface

    Public Class Field
        Private ReadOnly _col As DataColumn

        Friend Sub New(ByVal col As DataColumn)
            _col = col
        End Sub

        Public ReadOnly Property AliasName As String
            Get
                Return _col.Caption
            End Get
        End Property

        Public ReadOnly Property Editable As Boolean
            Get
                Return Not _col.ReadOnly
            End Get
        End Property
    End Class

    Public Class Fields
        Private ReadOnly _table As DataTable

        Friend Sub New(ByVal table As DataTable)
            _table = table
        End Sub

        Public ReadOnly Property FieldCount As Integer
            Get
                Return _table.Columns.Count
            End Get
        End Property

        Public ReadOnly Property Field(ByVal i As Integer) As Field
            Get
                Return New Field(_table.Columns(i))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A layer's table in the open document. Features are its rows; a feature's OID is its row
    ''' number from 1.
    ''' </summary>
    Public Class FeatureClass
        Implements IFeatureClass
        Friend ReadOnly Table As DataTable
        Friend ReadOnly Document As Carto.MapDocument

        Friend Sub New(ByVal t As DataTable, ByVal doc As Carto.MapDocument)
            Table = t
            Document = doc
        End Sub

        Public ReadOnly Property ShapeType As esriGeometryType Implements IFeatureClass.ShapeType
            Get
                Return [Enum].Parse(GetType(esriGeometryType), Table.ExtendedProperties("GeometryType"))
            End Get
        End Property

        Public ReadOnly Property AliasName As String Implements IFeatureClass.AliasName
            Get
                Return Table.TableName
            End Get
        End Property

        Public Function FindField(ByVal sName As String) As Integer Implements IFeatureClass.FindField
            Return Table.Columns.IndexOf(sName)
        End Function

        ''' <summary>
        ''' The where clause's "quoted" field names become DataTable [bracketed] ones.
        ''' </summary>
        Public Function Search(ByVal filter As IQueryFilter, ByVal bRecycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            Dim sWhere As String = Regex.Replace(If(filter Is Nothing, "", filter.WhereClause), """([^""]+)""", "[$1]")
            ' bRecycling is ignored, so every row gets a new Feature. In ArcObjects, a recycling
            ' cursor hands back one reused feature object on each NextFeature call.
            Return New FeatureCursor(Table.Select(sWhere).Select(Function(r) New Feature(Me, r)))
        End Function

        Public Function CreateFeature() As IFeature Implements IFeatureClass.CreateFeature
            Dim row As DataRow = Table.NewRow
            Table.Rows.Add(row)
            Return New Feature(Me, row)
        End Function
    End Class

    Friend Class FeatureCursor
        Implements IFeatureCursor
        Private ReadOnly _features As IEnumerator(Of Feature)

        Friend Sub New(ByVal features As IEnumerable(Of Feature))
            _features = features.GetEnumerator
        End Sub

        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            If _features.MoveNext Then Return _features.Current
            Return Nothing
        End Function
    End Class

    Public Class Feature
        Implements IFeature
        Private ReadOnly _fc As FeatureClass
        Private ReadOnly _row As DataRow
        Private _shape As IGeometry

        Friend Sub New(ByVal fc As FeatureClass, ByVal row As DataRow)
            _fc = fc
            _row = row
            _shape = ParseShape(If(row.IsNull("SHAPE"), "", row("SHAPE")))
        End Sub

        Private Function ParseShape(ByVal sShape As String) As IGeometry
            If sShape = "" Then Return Nothing
            Dim pts As IEnumerable(Of Point) = sShape.Split(";"c).Select(Function(s) s.Split(" "c)).Select(Function(a) New Point With {.X = Double.Parse(a(0), CultureInfo.InvariantCulture), .Y = Double.Parse(a(1), CultureInfo.InvariantCulture), .Z = Double.Parse(a(2), CultureInfo.InvariantCulture)})
            If _fc.ShapeType = esriGeometryType.esriGeometryPoint Then Return pts.First
            Dim c As PointCollection = If(_fc.ShapeType = esriGeometryType.esriGeometryPolygon, New Polygon, New Polyline)
            For Each p As Point In pts
                c.AddPoint(p)
            Next
            Return c
        End Function

        Private Shared Function PointText(ByVal p As Point) As String
            Return String.Format(CultureInfo.InvariantCulture, "{0} {1} {2}", p.X, p.Y, p.Z)
        End Function

        Public Property Shape As IGeometry Implements IFeature.Shape
            Get
                Return _shape
            End Get
            Set(ByVal value As IGeometry)
                ' A layer holds shapes of its own geometry type alone.
                Dim tLayer As Type = If(_fc.ShapeType = esriGeometryType.esriGeometryPoint, GetType(Point), If(_fc.ShapeType = esriGeometryType.esriGeometryPolygon, GetType(Polygon), GetType(Polyline)))
                If value IsNot Nothing AndAlso value.GetType IsNot tLayer Then
                    Throw New ArgumentException("The shape's geometry type is not the layer's")
                End If
                _shape = value
            End Set
        End Property

        Public Property Value(ByVal i As Integer) As Object Implements IFeature.Value
            Get
                Return _row(i)
            End Get
            Set(ByVal v As Object)
                _row(i) = v
            End Set
        End Property

        Public ReadOnly Property Fields As Fields Implements IFeature.Fields
            Get
                Return New Fields(_fc.Table)
            End Get
        End Property

        Public ReadOnly Property [Class] As IFeatureClass Implements IFeature.Class
            Get
                Return _fc
            End Get
        End Property

        Public ReadOnly Property OID As Integer Implements IFeature.OID
            Get
                ' In ArcObjects an OID is stored with the row and stays fixed. Here it is the
                ' row's position, so removing an earlier row shifts it.
                Return _fc.Table.Rows.IndexOf(_row) + 1
            End Get
        End Property

        ''' <summary>
        ''' Writes the shape into the row and the whole document through to its file.
        ''' </summary>
        Public Sub Store() Implements IFeature.Store
            If TypeOf _shape Is Point Then
                _row("SHAPE") = PointText(_shape)
            ElseIf TypeOf _shape Is PointCollection Then
                _row("SHAPE") = String.Join(";", CType(_shape, PointCollection).Points.Select(AddressOf PointText))
            Else
                _row("SHAPE") = DBNull.Value
            End If
            _fc.Document.Save()
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.Carto

    Public Class MapDocument
        Private _sPath As String
        Private _map As Map

        Public Sub Open(ByVal sPath As String)
            Dim ds As New DataSet
            ds.ReadXml(sPath, XmlReadMode.ReadSchema)
            _sPath = sPath
            _map = New Map(ds, Me)
        End Sub

        Public Sub Close()
            _map = Nothing
            _sPath = Nothing
        End Sub

        ''' <summary>
        ''' An open document holds one map.
        ''' </summary>
        Public ReadOnly Property MapCount As Integer
            Get
                Return If(_map Is Nothing, 0, 1)
            End Get
        End Property

        Public ReadOnly Property Map(ByVal i As Integer) As Map
            Get
                If i <> 0 Then Throw New ArgumentOutOfRangeException("i")
                Return _map
            End Get
        End Property

        Friend Sub Save()
            _map.Data.WriteXml(_sPath, XmlWriteMode.WriteSchema)
        End Sub
    End Class

    Public Class Map
        Friend ReadOnly Data As DataSet
        Private ReadOnly _doc As MapDocument

        Friend Sub New(ByVal ds As DataSet, ByVal doc As MapDocument)
            Data = ds
            _doc = doc
        End Sub

        Public ReadOnly Property LayerCount As Integer
            Get
                Return Data.Tables.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal i As Integer) As FeatureLayer
            Get
                Return New FeatureLayer(New FeatureClass(Data.Tables(i), _doc))
            End Get
        End Property
    End Class

    Public Class FeatureLayer
        Public ReadOnly FeatureClass As FeatureClass

        Friend Sub New(ByVal fc As FeatureClass)
            FeatureClass = fc
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return FeatureClass.Table.TableName
            End Get
        End Property
    End Class

End Namespace
