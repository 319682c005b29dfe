' Shared geometry routines for points, polylines and polygons held as lists of dPT3d, plus
' Well-Known Text (WKT) reading and writing. Bearings are in radians, measured clockwise from the
' +Y axis (north), so an offset is sin(bearing) in X and cos(bearing) in Y. Most routines parse
' WKT into a list with WKTtoPTS, work with GetBearing, BrgDistCalc2D and GetDist, then write the
' result back with PolyLinetoWKT. Z is carried through, but nearly every calculation uses only X
' and Y. The point-in-polygon routines add a file layer: an index of extents, then JSON-line files
' whose records hold _EXTENTS and _GEOM WKT.
Imports System.IO

Public Class pelritoMaths
    ' centralised maths routines that define points

    Public Class dPT
        Public X As Double
        Public Y As Double

        Public Sub New(ByVal Xin As Double, ByVal Yin As Double)
            X = Xin
            Y = Yin
        End Sub

        Public Sub New()
            X = 0
            Y = 0
        End Sub
    End Class

    ''' <summary>
    ''' Axis-aligned box given by its lower-left and upper-right corners; GetNodeListRectangle and
    ''' GetRectUnion grow these corners in place.
    ''' </summary>
    Public Class dRECT3d
        Public pLL As dPT3d
        Public pUR As dPT3d

        Public Sub New(ByVal pLL As dPT3d, ByVal pUR As dPT3d)
            ' Copies both corners, so growing the box never moves the points the caller passed in.
            Me.pLL = New dPT3d(pLL.X, pLL.Y, pLL.Z)
            Me.pUR = New dPT3d(pUR.X, pUR.Y, pUR.Z)
        End Sub
    End Class

    ''' <summary>
    ''' Mutable X/Y/Z point used by every routine in the class; both parameterless and explicit
    ''' constructors start from known values.
    ''' </summary>
    Public Class dPT3d
        Public X As Double
        Public Y As Double
        Public Z As Double

        Public Sub New(ByVal Xin As Double, ByVal Yin As Double, ByVal Zin As Double)
            X = Xin
            Y = Yin
            Z = Zin
        End Sub

        Public Sub New()
            X = 0
            Y = 0
            Z = 0
        End Sub

        ''' <summary>
        ''' Fixed three decimals, so 1.23456 gives "1.235"; the decimal separator comes from the
        ''' current culture.
        ''' </summary>
        Public Function asXY() As String
            Return X.ToString("0.000") & "," & Y.ToString("0.000")
        End Function

        Public Function asXYZ() As String
            Return Me.asXY & "," & Me.Z.ToString("0.000")
        End Function

        ''' <summary>
        ''' (1, 2, 3) gives "POINT(1.000 2.000 3.000)".
        ''' </summary>
        Public Function asWKT() As String
            Return PTtoWKT(Me)
        End Function

        ''' <summary>
        ''' Overwrites this instance's coordinates with the other point's values; it does not return
        ''' a new point.
        ''' </summary>
        Sub clone(ByVal dPtCopy As dPT3d)
            X = dPtCopy.X
            Y = dPtCopy.Y
            Z = dPtCopy.Z
        End Sub

        Sub New(ByVal dPtCopy As dPT3d)
            Me.clone(dPtCopy)
        End Sub

        ''' <summary>
        ''' Reads the point from WKT; for a LINESTRING or POLYGON this is the first vertex, and for
        ''' any other text WKTtoPT returns Nothing, so the point keeps the zero defaults of its
        ''' Double fields.
        ''' </summary>
        Sub New(ByVal sWKT As String)
            Dim dpt As dPT3d = pelritoMaths.WKTtoPT(sWKT)

            If Not (dpt Is Nothing) Then
                X = dpt.X
                Y = dpt.Y
                Z = dpt.Z
            End If

        End Sub

    End Class

    ''' <summary>
    ''' Moves hdist from (e1, n1) along bearing radha; e.g. radha = PI/2, hdist = 10 from (0, 0)
    ''' gives (10, ~0). Callers may pass the same fields for input and output because e1 and n1 are
    ''' ByVal copies taken before the outputs are written.
    ''' </summary>
    Public Shared Sub BrgDistCalc2D(ByVal e1 As Double, ByVal n1 As Double, ByVal radha As Double, ByVal hdist As Double, ByRef nE As Double, ByRef nN As Double)
        nE = e1 + Math.Sin(radha) * hdist
        nN = n1 + Math.Cos(radha) * hdist
    End Sub
    ' graphics pic is rotated 180 degrees, which means we invert sign of Y!
    Public Shared Sub pixBrgDistCalc2D(ByVal e1 As Integer, ByVal n1 As Integer, ByVal radha As Double, ByVal hdist As Double, ByRef nE As Double, ByRef nN As Double)
        ' e.g. from (100, 100) with radha = 0 and hdist = 5 the result is (100, 95), one step up
        ' the screen.
        nE = e1 + Math.Sin(radha) * hdist
        nN = n1 - Math.Cos(radha) * hdist
    End Sub

    Public Shared Function asRads(ByVal dDegs As Double) As Double
        ' 57.29577951308232 is 180/PI, the number of degrees in one radian.
        asRads = dDegs / 57.29577951308232
    End Function

    Public Shared Function asDegs(ByVal dRads As Double) As Double
        asDegs = dRads * 57.29577951308232
    End Function

    ''' <summary>
    ''' Returns the POINT's coordinates, or the first vertex of a LINESTRING or POLYGON, or Nothing
    ''' for any other prefix; the dPT3d(String) constructor relies on that Nothing.
    ''' </summary>
    Public Shared Function WKTtoPT(ByVal sGeom As String) As pelritoMaths.dPT3d
        WKTtoPT = New pelritoMaths.dPT3d
        Dim iPos As Integer
        If sGeom.StartsWith("POINT") Then
            sGeom = sGeom.Replace("POINT(", "")
            sGeom = sGeom.Replace(")", "")
            WKTtoPT.X = pelritoUtils.getCSVFieldN(0, sGeom, " ")
            WKTtoPT.Y = pelritoUtils.getCSVFieldN(1, sGeom, " ")
            WKTtoPT.Z = pelritoUtils.getCSVFieldN(2, sGeom, " ")
            Exit Function
        ElseIf sGeom.StartsWith("LINESTRING") Or sGeom.StartsWith("POLYGON") Then
            ' Skips past the first "(" and keeps only the text before the first comma, which is
            ' the first vertex's space-separated coordinates.
            iPos = sGeom.IndexOf("(")
            sGeom = sGeom.Substring(iPos + 1)
            sGeom = pelritoUtils.getCSVField(0, sGeom, ",")
            WKTtoPT.X = pelritoUtils.getCSVFieldN(0, sGeom, " ")
            WKTtoPT.Y = pelritoUtils.getCSVFieldN(1, sGeom, " ")
            WKTtoPT.Z = pelritoUtils.getCSVFieldN(2, sGeom, " ")
            Exit Function
        End If
        WKTtoPT = Nothing
    End Function

    ''' <summary>
    ''' Clears the caller's list first, so it holds only this geometry's vertices. Returns the
    ''' vertex count, or 0 for other types or for an empty body. e.g. "LINESTRING(0 0,10 0 5)" gives
    ''' (0,0,0) and (10,0,5).
    ''' </summary>
    Public Shared Function WKTtoPTS(ByVal sGeom As String, ByVal dptArray As List(Of pelritoMaths.dPT3d)) As Integer
        dptArray.Clear()
        ' The looser "POLY"/"LINE" test is what lets PointInPolygon pass extents renamed from
        ' RECTANGLE to LINESTRING.
        If Not (sGeom.StartsWith("POLY") Or sGeom.StartsWith("LINE")) Then Return 0
        sGeom = sGeom.Replace("LINESTRING(", "")
        sGeom = sGeom.Replace("POLYGON(", "")
        sGeom = sGeom.Replace(")", "")
        If sGeom = "" Then Return 0
        Dim atemp() As String = sGeom.Split(",")
        Dim i, len As Integer
        len = atemp.Length
        Dim dptPtr As pelritoMaths.dPT3d
        For i = 0 To len - 1
            dptPtr = New pelritoMaths.dPT3d
            Dim gtemp() As String = atemp(i).Split(" ")
            dptPtr.X = pelritoUtils.ToDouble(gtemp(0))
            dptPtr.Y = pelritoUtils.ToDouble(gtemp(1))
            ' Two-value vertices keep Z = 0.
            If gtemp.Length >= 3 Then dptPtr.Z = pelritoUtils.ToDouble(gtemp(2))
            dptArray.Add(dptPtr)
        Next i

        WKTtoPTS = dptArray.Count

    End Function

    Public Shared Function PTtoWKT(ByVal pt As pelritoMaths.dPT3d) As String
        PTtoWKT = "POINT(" & pt.X.ToString("0.000") & " " & pt.Y.ToString("0.000") & " " & pt.Z.ToString("0.000") & ")"
    End Function

    ''' <summary>
    ''' POLYGON output is not closed: no repeated first vertex and no inner ring brackets. An empty
    ''' list gives "LINESTRING()", which WKTtoPTS reads back as 0 vertices.
    ''' </summary>
    Public Shared Function PolyLinetoWKT(ByVal pts As List(Of pelritoMaths.dPT3d), ByVal bIsPolyGon As Boolean) As String
        Dim sWKT As String = "LINESTRING("
        If bIsPolyGon Then sWKT = "POLYGON("
        For Each pt In pts
            sWKT = sWKT & pt.X.ToString("0.000") & " " & pt.Y.ToString("0.000") & " " & pt.Z.ToString("0.000") & ","
        Next
        ' Removes the comma left after the last vertex.
        sWKT = sWKT.TrimEnd(",")
        sWKT = sWKT & ")"
        Return sWKT
    End Function

    ''' <summary>
    ''' Planar distance; e.g. (0,0) to (3,4) is 5.
    ''' </summary>
    Public Shared Function GetDist(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
        Dim dX, dY As Double
        dX = x1 - x2
        dY = y1 - y2
        GetDist = Math.Sqrt(dX * dX + dY * dY)
    End Function
    Public Shared Function GetDist3d(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double) As Double
        Dim dX, dY, dZ As Double
        dX = x1 - x2
        dY = y1 - y2
        dZ = z1 - z2
        GetDist3d = Math.Sqrt(dX * dX + dY * dY + dZ * dZ)
    End Function
    ''' <summary>
    ''' Bearing from point 1 to point 2 in radians in [0, 2*PI), clockwise from +Y. Coincident
    ''' points give 0, the same as due north.
    ''' </summary>
    Public Shared Function GetBearing(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
        Dim dX, dY As Double
        dX = x2 - x1
        dY = y2 - y1
        Try
            Dim b As Double
            ' Axis-aligned cases are settled here so the Atan below never divides by a zero dY.
            If dX = 0 Then
                If dY = 0 Then GetBearing = 0 : Exit Function
                If dY > 0 Then GetBearing = 0 : Exit Function
                If dY < 0 Then GetBearing = 180 / 57.29577951308232 : Exit Function
            End If
            If dY = 0 Then
                If dX > 0 Then GetBearing = 90 / 57.29577951308232 : Exit Function
                If dX < 0 Then GetBearing = 270 / 57.29577951308232 : Exit Function
            End If

            ' Abs of Atan(dX/dY) is the acute angle from the Y axis. The quadrant tests then
            ' rebuild the full bearing; e.g. dX = 1, dY = -1 gives PI/4, then PI - PI/4 = 3*PI/4
            ' (135 degrees).
            b = Math.Abs(Math.Atan(dX / dY))

            If dX > 0 Then
                If dY < 0 Then b = Math.PI - b
            End If
            If dX < 0 Then
                If dY < 0 Then b = Math.PI + b
                If dY > 0 Then b = (2 * Math.PI) - b
            End If
            GetBearing = b
        Catch
            GetBearing = 0 : Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Shoelace formula, signed: positive when the vertices run anticlockwise with Y north,
    ''' negative when clockwise. e.g. (0,0),(1,0),(1,1),(0,1) gives terms 0 + 0.5 + 0.5 + 0 = 1.
    ''' </summary>
    Public Shared Function CalcTotalArea(ByVal pts As List(Of pelritoMaths.dPT3d)) As Double
        CalcTotalArea = 0
        Dim sA As Double
        Dim i, iPts As Integer
        iPts = pts.Count

        If iPts < 2 Then Return 0

        For i = 1 To pts.Count - 1
            sA = (pts(i - 1).X * pts(i).Y - pts(i - 1).Y * pts(i).X) / 2
            CalcTotalArea = CalcTotalArea + sA
        Next

        ' Closing term from the last vertex back to the first, so the ring need not repeat its
        ' first vertex; if it does, this term is 0.
        sA = (pts(iPts - 1).X * pts(0).Y - pts(iPts - 1).Y * pts(0).X) / 2
        CalcTotalArea = CalcTotalArea + sA

    End Function

    ''' <summary>
    ''' Planar length of the vertex chain, with the last-to-first edge added when bClosed; Z is
    ''' ignored.
    ''' </summary>
    Public Shared Function CalcTotalLength(ByVal pts As List(Of pelritoMaths.dPT3d), ByVal bClosed As Boolean) As Double
        CalcTotalLength = 0
        Dim i, iPts As Integer
        iPts = pts.Count
        If iPts < 2 Then Return 0

        For i = 1 To iPts - 1
            CalcTotalLength = CalcTotalLength + GetDist(pts(i - 1).X, pts(i - 1).Y, pts(i).X, pts(i).Y)
        Next
        If bClosed Then
            CalcTotalLength = CalcTotalLength + GetDist(pts(iPts - 1).X, pts(iPts - 1).Y, pts(0).X, pts(0).Y)
        End If
    End Function

    ''' <summary>
    ''' The size of a POLYGON's area, whichever way its ring runs.
    ''' </summary>
    Public Shared Function CalcTotalAreaFromWkt(ByVal sWKT As String) As Double
        Dim pts As New List(Of pelritoMaths.dPT3d)
        ' Unsupported WKT leaves the list empty, so the area is 0.
        WKTtoPTS(sWKT, pts)
        Return Math.Abs(CalcTotalArea(pts))
    End Function

    ''' <summary>
    ''' A LINESTRING's length, or a POLYGON's perimeter with its closing edge.
    ''' </summary>
    Public Shared Function CalcTotalLengthFromWkt(ByVal sWKT As String) As Double
        Dim pts As New List(Of pelritoMaths.dPT3d)
        WKTtoPTS(sWKT, pts)
        Return CalcTotalLength(pts, sWKT.StartsWith("POLYGON"))
    End Function

    ''' <summary>
    ''' Takes the first vertex as the centre. Builds one LINESTRING that starts there and traces
    ''' iRings circles of radius 0, dSpacing, 2*dSpacing and so on. The input needs at least one
    ''' vertex, because pts(0) throws on an empty list.
    ''' </summary>
    Public Shared Function ConvertGeomtoGridCircles(ByVal sInitialGeom As String, ByVal iRings As Integer, ByVal dSpacing As Double) As String
        Dim pts As New List(Of pelritoMaths.dPT3d)
        Dim i As Integer

        i = pelritoMaths.WKTtoPTS(sInitialGeom, pts)
        Dim dCentre As New pelritoMaths.dPT3d(pts(0))
        Dim newgeom As New List(Of pelritoMaths.dPT3d)

        pts.Clear()
        newgeom.Add(New pelritoMaths.dPT3d(dCentre))

        Dim dRad As Double
        Dim j As Integer
        Dim pLine As pelritoMaths.dPT3d
        For i = 0 To iRings - 1
            dRad = dSpacing * i
            ' 0 to 360 inclusive in 5-degree steps is 73 points, so each circle ends where it
            ' began. The next circle's 0-degree point lies due north of that, so rings are joined
            ' by a short radial segment. Ring 0 has radius 0, so all its points sit on the centre.
            For j = 0 To 360 Step 5
                pLine = New pelritoMaths.dPT3d(0, 0, 0)
                pelritoMaths.BrgDistCalc2D(dCentre.X, dCentre.Y, pelritoMaths.asRads(j), dRad, pLine.X, pLine.Y)
                newgeom.Add(New pelritoMaths.dPT3d(pLine))
            Next j
        Next i
        ConvertGeomtoGridCircles = pelritoMaths.PolyLinetoWKT(newgeom, False)
    End Function

    ''' <summary>
    ''' Draws a rectangular grid as one continuous LINESTRING. The first two vertices set the
    ''' direction of the column lines (dBrngBase). Columns step to the left of that direction
    ''' (bearing - PI/2). e.g. base (0,0) facing north, iRows = 2, iCols = 3, dSpacing = 10,
    ''' iCentred = 0: columns at X = 0, -10, -20, -30 running from Y = 0 to 20, and rows at Y = 10
    ''' and 20.
    ''' </summary>
    Public Shared Function ConvertGeomtoGrid(ByVal sInitialGeom As String, ByVal iRows As Integer, ByVal iCols As Integer, ByVal dSpacing As Double, ByVal iCentred As Integer) As String
        Dim ipts, i As Integer
        Dim dBrngBase As Double
        Dim dGridWidth As Double
        Dim pBase As pelritoMaths.dPT3d
        Dim pt As pelritoMaths.dPT3d
        Dim pts As New List(Of pelritoMaths.dPT3d)
        Dim newGeom As New List(Of pelritoMaths.dPT3d)
        ipts = pelritoMaths.WKTtoPTS(sInitialGeom, pts)
        ' Fewer than two vertices give no direction, so the input is returned unchanged.
        If ipts < 2 Then Return sInitialGeom

        dBrngBase = pelritoMaths.GetBearing(pts(0).X, pts(0).Y, pts(1).X, pts(1).Y)
        dGridWidth = dSpacing * iCols

        pt = New pelritoMaths.dPT3d(0, 0, 0)

        pBase = New pelritoMaths.dPT3d(pts(0))
        ' The path starts by running along the input baseline and back to its first vertex, before
        ' any shift of pBase.
        newGeom.Add(New pelritoMaths.dPT3d(pts(0)))
        newGeom.Add(New pelritoMaths.dPT3d(pts(1)))
        newGeom.Add(New pelritoMaths.dPT3d(pts(0)))
        ' 1 shifts the base right by half the grid width so the grid straddles the baseline; 2
        ' shifts it a full width so the grid lies right of it; 3 swaps rows and columns. Any other
        ' value leaves the grid to the left, starting at the first vertex.
        If iCentred = 1 Then
            'centre at base of polygon
            'shift base point onto long grid line
            pelritoMaths.BrgDistCalc2D(pBase.X, pBase.Y, dBrngBase + Math.PI / 2, dGridWidth / 2, pBase.X, pBase.Y)
        ElseIf iCentred = 2 Then
            'shift base point onto long grid line off the side of polygon
            pelritoMaths.BrgDistCalc2D(pBase.X, pBase.Y, dBrngBase + Math.PI / 2, dGridWidth, pBase.X, pBase.Y)
        ElseIf iCentred = 3 Then
            'swap rows an colums and we shoud be done
            i = iRows
            iRows = iCols
            iCols = i
            dGridWidth = dSpacing * iCols
        End If
        ' Each column line is walked from its foot out to iRows*dSpacing and then back to its
        ' foot. Consecutive feet are joined along the base, so the path never lifts.
        For i = 0 To iCols
            pelritoMaths.BrgDistCalc2D(pBase.X, pBase.Y, dBrngBase - Math.PI / 2, dSpacing * i, pt.X, pt.Y)
            Dim ptA As New pelritoMaths.dPT3d(0, 0, 0)
            For j = 0 To iRows
                pelritoMaths.BrgDistCalc2D(pt.X, pt.Y, dBrngBase, j * dSpacing, ptA.X, ptA.Y)
                newGeom.Add(New pelritoMaths.dPT3d(ptA.X, ptA.Y, 0))
            Next j
            ' Back to the foot of this column, ready to step sideways to the next one.
            newGeom.Add(New pelritoMaths.dPT3d(pt.X, pt.Y, 0))
        Next i
        ' Returns along the base from the last column's foot to the first column, so the row lines
        ' can start there.
        newGeom.Add(New pelritoMaths.dPT3d(pBase.X, pBase.Y, 0))
        ' Row 0 is already drawn by the base walk. Each remaining row goes out across the full
        ' width and back to the first column.
        For j = 1 To iRows
            Dim ptA As New pelritoMaths.dPT3d(0, 0, 0)
            Dim ptB As New pelritoMaths.dPT3d(0, 0, 0)
            pelritoMaths.BrgDistCalc2D(pBase.X, pBase.Y, dBrngBase, dSpacing * j, ptA.X, ptA.Y)
            newGeom.Add(New pelritoMaths.dPT3d(ptA.X, ptA.Y, 0))
            pelritoMaths.BrgDistCalc2D(ptA.X, ptA.Y, dBrngBase - Math.PI / 2, dGridWidth, ptB.X, ptB.Y)
            newGeom.Add(New pelritoMaths.dPT3d(ptB.X, ptB.Y, 0))
            newGeom.Add(New pelritoMaths.dPT3d(ptA.X, ptA.Y, 0))
        Next j
        ConvertGeomtoGrid = pelritoMaths.PolyLinetoWKT(newGeom, False)

    End Function

    ''' <summary>
    ''' Bounding box of the nodes in X and Y. The starting corners are copies of the first and last
    ''' nodes, so the nodes themselves are never changed. Z of each corner stays as copied and is
    ''' not bounded. An empty list gives a zero box at the origin.
    ''' </summary>
    Public Shared Function GetNodeListRectangle(ByVal myNodes As List(Of pelritoMaths.dPT3d)) As pelritoMaths.dRECT3d

        If myNodes.Count < 1 Then Return New pelritoMaths.dRECT3d(New pelritoMaths.dPT3d(0, 0, 0), New pelritoMaths.dPT3d(0, 0, 0))
        GetNodeListRectangle = New pelritoMaths.dRECT3d(myNodes.First, myNodes.Last)

        For Each pLine As pelritoMaths.dPT3d In myNodes
            If pLine.X < GetNodeListRectangle.pLL.X Then GetNodeListRectangle.pLL.X = pLine.X
            If pLine.Y < GetNodeListRectangle.pLL.Y Then GetNodeListRectangle.pLL.Y = pLine.Y

            If pLine.X > GetNodeListRectangle.pUR.X Then GetNodeListRectangle.pUR.X = pLine.X
            If pLine.Y > GetNodeListRectangle.pUR.Y Then GetNodeListRectangle.pUR.Y = pLine.Y
        Next pLine

    End Function

    ''' <summary>
    ''' The union starts from a copy of r1, so neither input is modified; Z comes from r1.
    ''' </summary>
    Public Shared Function GetRectUnion(ByVal r1 As pelritoMaths.dRECT3d, ByVal r2 As pelritoMaths.dRECT3d) As pelritoMaths.dRECT3d

        GetRectUnion = New pelritoMaths.dRECT3d(r1.pLL, r1.pUR)

        If r2.pLL.X < GetRectUnion.pLL.X Then GetRectUnion.pLL.X = r2.pLL.X
        If r2.pLL.Y < GetRectUnion.pLL.Y Then GetRectUnion.pLL.Y = r2.pLL.Y

        If r2.pUR.X > GetRectUnion.pUR.X Then GetRectUnion.pUR.X = r2.pUR.X
        If r2.pUR.Y > GetRectUnion.pUR.Y Then GetRectUnion.pUR.Y = r2.pUR.Y

    End Function

    ''' <summary>
    ''' Point halfway along the open chain, with zero offset.
    ''' </summary>
    Public Shared Function PolyLineMidPoint(ByVal pts As List(Of pelritoMaths.dPT3d)) As pelritoMaths.dPT3d
        Dim dTotLength As Double
        dTotLength = pelritoMaths.CalcTotalLength(pts, False)
        PolyLineMidPoint = pelritoMaths.CalcXYDownLine(pts, dTotLength / 2, 0)

    End Function

    ''' <summary>
    ''' Treats each pair of points as an infinite line through its first point, with unit direction
    ''' (sin, cos) of its bearing; sin(PI/2) = 1, so the two constants scale by 1. Finds the closest
    ''' point on each line and writes their midpoint to pipt; for crossing lines the two points
    ''' coincide. e.g. (0,0)-(0,10) with (-5,5)-(5,5) gives C = 0, C1 = C2 = 5 and pipt = (0,5).
    ''' pipt.Z is not touched.
    ''' </summary>
    Public Shared Function int2l(ByVal pl1a As pelritoMaths.dPT3d, ByVal pl1b As pelritoMaths.dPT3d, ByVal pl2a As pelritoMaths.dPT3d, ByVal pl2b As pelritoMaths.dPT3d, ByVal pipt As pelritoMaths.dPT3d) As Boolean

        Dim C, C1, C2, num1, num2 As Double
        Const dPrec As Double = 0.00001

        ' Get the lines
        Const dNorth = 1.5707963267948966
        Const dSouth = 1.5707963267948966
        Dim dLine1bearing As Double
        Dim dLine2bearing As Double
        Dim aSinAL1 As Double
        Dim aCosAL1 As Double
        Dim aSinAL2 As Double
        Dim aCosAL2 As Double

        dLine1bearing = pelritoMaths.GetBearing(pl1a.X, pl1a.Y, pl1b.X, pl1b.Y)
        dLine2bearing = pelritoMaths.GetBearing(pl2a.X, pl2a.Y, pl2b.X, pl2b.Y)

        aSinAL1 = Math.Sin(dNorth) * Math.Sin(dLine1bearing)
        aCosAL1 = Math.Sin(dNorth) * Math.Cos(dLine1bearing)
        aSinAL2 = Math.Sin(dSouth) * Math.Sin(dLine2bearing)
        aCosAL2 = Math.Sin(dSouth) * Math.Cos(dLine2bearing)

        ' C is the cosine of the angle between the lines. C1 and C2 project the start-point offset
        ' onto each direction, and the parameters come from solving s - C*t = C1 and t - C*s = C2.
        C = aSinAL1 * aSinAL2 + aCosAL1 * aCosAL2
        C1 = aSinAL1 * (pl2a.X - pl1a.X) + aCosAL1 * (pl2a.Y - pl1a.Y)
        C2 = aSinAL2 * (pl1a.X - pl2a.X) + aCosAL2 * (pl1a.Y - pl2a.Y)

        ' 1 - C*C is sin squared of the angle between the lines. Under 1e-5, an angle of about
        ' 0.18 degrees or less, the lines count as parallel and no point is produced.
        If (1.0 - C * C) < dPrec Then Return False

        num1 = (C * C2 + C1) / (1.0 - C * C)
        num2 = (C * C1 + C2) / (1.0 - C * C)

        Dim p1x, p1y, p2x, p2y As Double
        p1x = pl1a.X + aSinAL1 * num1
        p1y = pl1a.Y + aCosAL1 * num1
        p2x = pl2a.X + aSinAL2 * num2
        p2y = pl2a.Y + aCosAL2 * num2

        pipt.X = (p1x + p2x) * 0.5
        pipt.Y = (p1y + p2y) * 0.5
        int2l = True

    End Function

    ''' <summary>
    ''' Box test with a 0.001 tolerance, not a collinearity test. It is only meaningful for a point
    ''' already on the line through p1 and p2.
    ''' </summary>
    Public Shared Function is_between(ByVal t As pelritoMaths.dPT3d, ByVal p1 As pelritoMaths.dPT3d, ByVal p2 As pelritoMaths.dPT3d) As Boolean
        If t.X < Math.Min(p1.X, p2.X) - 0.001 Then Return False
        If t.X > Math.Max(p1.X, p2.X) + 0.001 Then Return False
        If t.Y < Math.Min(p1.Y, p2.Y) - 0.001 Then Return False
        If t.Y > Math.Max(p1.Y, p2.Y) + 0.001 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Intersection of the infinite lines, then both bounding-box checks, which together make a
    ''' segment-against-segment test. pipt is written even when a box check then returns False.
    ''' </summary>
    Public Shared Function real_intersect(ByVal pl1a As pelritoMaths.dPT3d, ByVal pl1b As pelritoMaths.dPT3d, ByVal pl2a As pelritoMaths.dPT3d, ByVal pl2b As pelritoMaths.dPT3d, ByVal pipt As pelritoMaths.dPT3d) As Boolean

        If Not int2l(pl1a, pl1b, pl2a, pl2b, pipt) Then Return False

        If Not is_between(pipt, pl2a, pl2b) Then Return False
        If Not is_between(pipt, pl1a, pl1b) Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Ray casting: counts the polygon edges crossed by a segment running 10,000,000 units north
    ''' from the point; an odd count means inside. The bounding-box test first rejects outside
    ''' points cheaply. Edges parallel to the ray are never counted, because int2l rejects them.
    ''' </summary>
    Public Shared Function PointInActualPolygon(ByVal dPT As pelritoMaths.dPT3d, ByVal pts As List(Of pelritoMaths.dPT3d)) As Boolean
        Dim i As Integer
        Dim pLine As New pelritoMaths.dPT3d(dPT)
        Dim pNorthLine As New pelritoMaths.dPT3d(dPT.X, dPT.Y + 10000000, dPT.Z)
        Dim aRef, bRef As New pelritoMaths.dPT3d
        Dim p As New pelritoMaths.dPT3d
        Dim sXingPts As Integer = 0
        Dim bFoundIt As Boolean = False
        Dim extent As pelritoMaths.dRECT3d = pelritoMaths.GetNodeListRectangle(pts)

        'faster to check if bounds of pts are less than extent!
        'quick check.

        If dPT.X < extent.pLL.X Then Return False
        If dPT.X > extent.pUR.X Then Return False
        If dPT.Y < extent.pLL.Y Then Return False
        If dPT.Y > extent.pUR.Y Then Return False

        For i = 1 To pts.Count - 1
            aRef = pts(i - 1)
            bRef = pts(i)
            If pelritoMaths.real_intersect(pLine, pNorthLine, aRef, bRef, p) = True Then
                sXingPts = sXingPts + 1
            End If
        Next i
        'closing line
        aRef = pts(pts.Count - 1)
        ' Edge from the last vertex back to the first, so the ring need not be explicitly closed.
        bRef = pts(0)
        If pelritoMaths.real_intersect(pLine, pNorthLine, aRef, bRef, p) = True Then
            sXingPts = sXingPts + 1
        End If

        If pelritoUtils.isOdd(sXingPts) = True Then bFoundIt = True

        Return bFoundIt

    End Function

    ''' <summary>
    ''' Reads a file of one JSON record per line and returns every record whose _GEOM polygon
    ''' contains dPT, each followed by a new line. A missing file gives "". Records with an empty
    ''' _EXTENTS are skipped.
    ''' </summary>
    Public Shared Function PointInPolygon(ByVal sJFL As String, ByVal dPT As pelritoMaths.dPT3d) As String

        PointInPolygon = ""
        If Not File.Exists(sJFL) Then Return ""
        Using myReader As IO.StreamReader = New IO.StreamReader(sJFL)
            Do
                Dim sJSON As String = myReader.ReadLine
                If sJSON Is Nothing Then Exit Do
                Dim sEXTENT As String = pelritoUtils.ExtractJSONfield("_EXTENTS", sJSON)

                If sEXTENT <> "" Then

                    ' Renaming lets WKTtoPTS parse the extent. Its first and last vertices are
                    ' then used as the min and max corners.
                    sEXTENT = sEXTENT.Replace("RECTANGLE", "LINESTRING")
                    Dim bounds As New List(Of dPT3d)
                    pelritoMaths.WKTtoPTS(sEXTENT, bounds)
                    ' Strict comparisons reject points lying exactly on the extent's edge before
                    ' the full polygon test.
                    If dPT.X > bounds.First.X And dPT.X < bounds.Last.X Then
                        If dPT.Y > bounds.First.Y And dPT.Y < bounds.Last.Y Then

                            Dim sGEOM As String = pelritoUtils.ExtractJSONfield("_GEOM", sJSON)
                            Dim pts As New List(Of pelritoMaths.dPT3d)
                            pelritoMaths.WKTtoPTS(sGEOM, pts)
                            If pelritoMaths.PointInActualPolygon(dPT, pts) Then

                                PointInPolygon &= sJSON & Environment.NewLine

                            End If
                        End If

                    End If
                End If


            Loop While True
        End Using

    End Function


    ''' <summary>
    ''' Each index line holds a file name and its extent: min X, min Y, max X, max Y. The named
    ''' .JFL file in the index's folder is searched only when dPT lies strictly inside that extent.
    ''' </summary>
    Public Shared Function PointInPolygonGroup(ByVal sINX As String, ByVal dPT As pelritoMaths.dPT3d) As String

        PointInPolygonGroup = ""
        If Not File.Exists(sINX) Then Return ""

        Dim slines As List(Of String) = pelritoUtils.ReadAllLines(sINX)
        For Each sline As String In slines
            Dim sJFL As String = pelritoUtils.getCSVField(0, sline, ",")
            Dim dMin As New dPT3d(pelritoUtils.getCSVFieldN(1, sline, ","), pelritoUtils.getCSVFieldN(2, sline, ","), 0)
            Dim dMax As New dPT3d(pelritoUtils.getCSVFieldN(3, sline, ","), pelritoUtils.getCSVFieldN(4, sline, ","), 0)

            If dPT.X > dMin.X And dPT.X < dMax.X Then
                If dPT.Y > dMin.Y And dPT.Y < dMax.Y Then
                    Dim strFullPolyGonFiles As String
                    ' The record file sits beside the index file, named by field 0 of the index
                    ' line plus ".JFL".
                    strFullPolyGonFiles = Path.GetDirectoryName(sINX) & "\" & sJFL & ".JFL"
                    Dim sShape As String = PointInPolygon(strFullPolyGonFiles, dPT)
                    If sShape <> "" Then
                        ' Each file's result already ends in a new line, so groups are separated
                        ' by a blank line.
                        PointInPolygonGroup &= sShape & Environment.NewLine
                    End If
                End If
            End If
        Next sline
    End Function

    ''' <summary>
    ''' Rotates p - p1 into the frame of the direction p1 to p2. dChn is the distance along that
    ''' direction and dOffset the signed perpendicular distance, positive to the right. e.g. p1 =
    ''' (0,0), p2 = (0,10), p = (3,4) gives dChn = 4, dOffset = 3. Neither value is limited to the
    ''' segment's length.
    ''' </summary>
    Public Shared Sub CalcChainageBetween2points(ByVal p As pelritoMaths.dPT3d, ByVal p1 As pelritoMaths.dPT3d, ByVal p2 As pelritoMaths.dPT3d, ByRef dChn As Double, ByRef dOffset As Double)
        Dim X As Double
        Dim Y As Double
        Dim b As Double
        Dim dSin As Double
        Dim dCos As Double

        X = p.X - p1.X
        Y = p.Y - p1.Y
        b = pelritoMaths.GetBearing(p1.X, p1.Y, p2.X, p2.Y)

        dSin = Math.Sin(b)
        dCos = Math.Cos(b)

        dChn = X * dSin + Y * dCos
        dOffset = X * dCos - Y * dSin
    End Sub


    ''' <summary>
    ''' Finds the segment whose perpendicular foot lies within it and whose offset is smallest in
    ''' size. Chainage is the length of the earlier segments plus the projection. e.g. pts
    ''' (0,0),(0,10),(10,10) and pt (2,15): segment 0 rejects chainage 15, and segment 1 gives 10 +
    ''' 2 = 12 with offset -5. dChn and dOff serve as scratch until the final assignment.
    ''' </summary>
    Public Shared Function CalcChainageDownLine(ByVal pts As List(Of pelritoMaths.dPT3d), ByVal pt As pelritoMaths.dPT3d, ByRef dChn As Double, ByRef dOff As Double) As Boolean
        ' returns pt range from line of points, with offset
        Dim i, j As Integer
        Dim dChainageAtNearestPt As Double
        Dim dChainageAtChosenPt As Double
        Dim dChnSum As Double

        ' 9999.9 marks "not found" and also caps accepted offsets.
        dChainageAtNearestPt = 9999.9
        dChnSum = 0

        Dim dl, dlen As Double


        For i = 0 To pts.Count - 2 ' there is one less segment than nodes

            CalcChainageBetween2points(pt, pts(i), pts(i + 1), dChn, dOff)

            dlen = GetDist(pts(i).X, pts(i).Y, pts(i + 1).X, pts(i + 1).Y)

            If dChn >= 0 And dChn < dlen Then 'projection is within segment
                If Math.Abs(dOff) < Math.Abs(dChainageAtNearestPt) Then 'chainage is smaller offset
                    dChainageAtChosenPt = dChnSum + dChn
                    dChainageAtNearestPt = dOff
                End If
            End If
            dChnSum = dChnSum + dlen

        Next i

        ' No perpendicular foot was found, so the nearest vertex among indices 1 to Count-1 within
        ' 9999.9 is used instead. Its chainage is the summed length up to it, and dOff becomes its
        ' unsigned distance. Returns False if no vertex is that close.
        If dChainageAtNearestPt > 9999 Then
            ' cant find the nearest pt to this road
            dChnSum = 0
            j = -1
            'if failed assume its the shortest dist point and see if this works

            For i = 1 To pts.Count - 1
                dl = GetDist(pt.X, pt.Y, pts(i).X, pts(i).Y)
                If dl < dChainageAtNearestPt Then
                    dChainageAtNearestPt = dl
                    j = i
                End If
            Next i
            If j < 0 Then
                Return False
            End If
            For i = 1 To j
                dlen = GetDist(pts(i - 1).X, pts(i - 1).Y, pts(i).X, pts(i).Y)
                dChnSum = dChnSum + dlen
            Next i
            dChainageAtChosenPt = dChnSum
            dChainageAtNearestPt = GetDist(pt.X, pt.Y, pts(j).X, pts(j).Y)
        End If
        ' this is the distance along to the offset pt
        dChn = dChainageAtChosenPt
        ' this is the offset perp dist to the pt
        dOff = dChainageAtNearestPt
        Return True

    End Function


    ''' <summary>
    ''' Inverse of CalcChainageDownLine: finds the segment containing dChn, moves the remainder
    ''' along it, then moves dOff to the right. e.g. pts (0,0),(0,10),(10,10), dChn 12, dOff -5:
    ''' segment 1, remainder 2 gives (2,10), then the offset gives (2,15). dChn past the end extends
    ''' the last segment; a negative dChn runs back past the first vertex.
    ''' </summary>
    Public Shared Function CalcXYDownLine(ByVal pts As List(Of pelritoMaths.dPT3d), ByVal dChn As Double, ByVal dOff As Double) As pelritoMaths.dPT3d
        ' this function will compute the XY of a point down a line given a perp offset.
        Dim i As Integer

        Dim pRet As New pelritoMaths.dPT3d(0, 0, 0)
        Dim bRemainderLen As Double
        Dim bRetBrng As Double
        Dim dChnSum As Double = 0
        Dim sSegLen As Double = 0
        For i = 0 To pts.Count - 2
            sSegLen = GetDist(pts(i).X, pts(i).Y, pts(i + 1).X, pts(i + 1).Y)
            If (dChnSum + sSegLen) > dChn Then Exit For
            dChnSum = dChnSum + sSegLen
        Next i

        ' A completed For loop leaves i at Count - 1, one past the last segment, and has counted that
        ' segment's length: step back onto its start.
        If i > pts.Count - 2 Then i = pts.Count - 2 : dChnSum = dChnSum - sSegLen ' safety for the use of the right hand most seg.

        pRet.X = pts(i).X
        pRet.Y = pts(i).Y

        ' Distance still to go beyond the start of the chosen segment.
        bRemainderLen = dChn - dChnSum

        bRetBrng = GetBearing(pts(i).X, pts(i).Y, pts(i + 1).X, pts(i + 1).Y)

        ' move up the line the remainder doesnt exactly land on a vertex
        BrgDistCalc2D(pRet.X, pRet.Y, bRetBrng, bRemainderLen, pRet.X, pRet.Y)

        'move along normal
        BrgDistCalc2D(pRet.X, pRet.Y, bRetBrng + Math.PI / 2, dOff, pRet.X, pRet.Y)

        CalcXYDownLine = pRet

    End Function

    ''' <summary>
    ''' Returns the list's own element, not a copy, so changing the result changes the list. Ties
    ''' keep the earliest node. An empty list gives a new (0,0,0).
    ''' </summary>
    Public Shared Function FindClosestNode(ByVal pts As List(Of pelritoMaths.dPT3d), ByVal pt As pelritoMaths.dPT3d) As pelritoMaths.dPT3d

        Dim i As Integer
        Dim d, dMin As Double
        dMin = 99999999.9
        FindClosestNode = New pelritoMaths.dPT3d(0, 0, 0)
        For i = 0 To pts.Count - 1

            d = GetDist(pt.X, pt.Y, pts(i).X, pts(i).Y)

            If d < dMin Then
                dMin = d
                FindClosestNode = pts(i)

            End If

        Next i

        Return FindClosestNode

    End Function

    ''' <summary>
    ''' Plain mean of the vertices, not the area centroid, so a repeated closing vertex is counted
    ''' twice. An empty list gives the origin.
    ''' </summary>
    Public Shared Function PolyCentre(ByVal pts As List(Of pelritoMaths.dPT3d)) As pelritoMaths.dPT3d
        Dim pMean As New pelritoMaths.dPT3d(0, 0, 0)
        If pts.Count = 0 Then Return pMean


        For Each pt As pelritoMaths.dPT3d In pts
            pMean.X += pt.X
            pMean.Y += pt.Y
            pMean.Z += pt.Z
        Next pt

        pMean.X /= pts.Count
        pMean.Y /= pts.Count
        pMean.Z /= pts.Count
        Return pMean

    End Function


    ''' <summary>
    ''' Drops Z from the WKT. For non-POINT text, the part before "(" as split by getCSVField is
    ''' kept, and each vertex is rewritten with three decimals.
    ''' </summary>
    Public Shared Function To2D(ByVal sGEOM As String) As String
        To2D = ""
        If sGEOM.StartsWith("POINT") Then
            Dim dPT As New dPT3d(sGEOM)
            To2D = "POINT(" & dPT.X & " " & dPT.Y.ToString("0.000") & ")"
        Else
            Dim dPTS As New List(Of dPT3d)
            WKTtoPTS(sGEOM, dPTS)
            To2D = pelritoUtils.getCSVField(0, sGEOM, "(")
            To2D &= "("
            For Each dPT As dPT3d In dPTS
                To2D &= dPT.X.ToString("0.000") & " " & dPT.Y.ToString("0.000") & ","
            Next
            ' Trim removes the comma left after the last vertex.
            To2D = To2D.Trim(",") & ")"
        End If

    End Function

    ''' <summary>
    ''' Builds a line parallel to nodes, dOffset to the right of each segment; a negative dOffset
    ''' goes left. Each segment is first shifted on its own, giving two points per segment with Z =
    ''' 0. Fewer than two nodes return False with newnodes empty.
    ''' </summary>
    Public Shared Function ApplyOffset(ByVal nodes As List(Of pelritoMaths.dPT3d), ByVal dOffset As Double, ByVal newnodes As List(Of pelritoMaths.dPT3d)) As Boolean
        newnodes.Clear()
        Dim i As Integer = 1

        If nodes.Count < 2 Then Return False

        Dim ptA As New dPT3d
        Dim ptB As New dPT3d
        Dim b As Double
        For i = 1 To nodes.Count - 1
            ptA = nodes(i - 1)
            ptB = nodes(i)

            b = GetBearing(ptA.X, ptA.Y, ptB.X, ptB.Y)

            Dim nA As New dPT3d
            Dim nB As New dPT3d
            BrgDistCalc2D(ptA.X, ptA.Y, b + Math.PI / 2, dOffset, nA.X, nA.Y)
            BrgDistCalc2D(ptB.X, ptB.Y, b + Math.PI / 2, dOffset, nB.X, nB.Y)
            newnodes.Add(nA)
            newnodes.Add(nB)

        Next i

        Dim n1A As New dPT3d
        Dim n1B As New dPT3d
        i = 1
        ' Where a shifted edge crosses the edge after the next one, as at an inner bend, the two
        ' points between them are replaced by the crossing point. e.g. (0,0),(0,10),(10,10) at
        ' offset 1 gives (1,0),(1,10),(0,9),(10,9), which becomes (1,0),(1,9),(10,9).
        Do While i <= newnodes.Count - 3
            ptA = newnodes(i - 1)
            ptB = newnodes(i)
            n1A = newnodes(i + 1)
            n1B = newnodes(i + 2)

            Dim pipt As New dPT3d
            If real_intersect(ptA, ptB, n1A, n1B, pipt) = True Then
                newnodes.RemoveAt(i + 1)
                newnodes.RemoveAt(i)
                newnodes.Insert(i, pipt)
            End If
            i = i + 1
        Loop

        Return True

    End Function
End Class
