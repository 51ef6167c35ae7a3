' Stand-in for ArcObjects (ESRI.ArcGIS.Geometry): the ArcGIS engine can't be had here. ESRI's
' geometry model (points, parts, segments, rings, Z) in plain classes; WKT, buffer, union and the
' spatial relations hand on to NetTopologySuite.
Imports NTS = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geometry

    Public Enum esriGeometryType
        esriGeometryPoint = 1
        esriGeometryMultipoint = 2
        esriGeometryPolyline = 3
        esriGeometryPolygon = 4
        esriGeometryEnvelope = 5
        esriGeometryPath = 6
        esriGeometryRing = 11
        esriGeometryBag = 17
    End Enum

    Public Interface ISpatialReference
    End Interface

    Public Interface IGeometry
        ReadOnly Property GeometryType As esriGeometryType
        ReadOnly Property IsEmpty As Boolean
        Property SpatialReference As ISpatialReference
    End Interface

    Public Interface IZAware
        Property ZAware As Boolean
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X As Double
        Property Y As Double
        Property Z As Double
        Sub PutCoords(X As Double, Y As Double)
        Function Compare(otherPoint As IPoint) As Integer
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
    End Interface

    Public Interface ISegment
        ReadOnly Property FromPoint As IPoint
        ReadOnly Property ToPoint As IPoint
        ReadOnly Property Length As Double
    End Interface

    Public Interface ILine
        Inherits ISegment
        ReadOnly Property Angle As Double
        Sub ReverseOrientation()
    End Interface

    Public Interface ICurve
        Inherits IGeometry
        ReadOnly Property IsClosed As Boolean
    End Interface

    Public Interface IPointCollection
        ReadOnly Property PointCount As Integer
        ReadOnly Property Point(i As Integer) As IPoint
        Sub AddPointCollection(newPoints As IPointCollection)
    End Interface

    Public Interface IPointCollection4
        Inherits IPointCollection
    End Interface

    Public Interface ISegmentCollection
        ReadOnly Property SegmentCount As Integer
        ReadOnly Property Segment(i As Integer) As ISegment
        Sub HasNonLinearSegments(ByRef nonLinearSegments As Boolean)
        Sub SetRectangle(envelope As IEnvelope)
    End Interface

    Public Interface IGeometryCollection
        ReadOnly Property GeometryCount As Integer
        ReadOnly Property Geometry(i As Integer) As IGeometry
        Sub AddGeometry(inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
    End Interface

    Public Interface IPolygon
        Inherits IGeometry
        ReadOnly Property ExteriorRingCount As Integer
    End Interface

    Public Interface IEnumGeometry
        Sub Reset()
        Function [Next]() As IGeometry
    End Interface

    Public Interface ITopologicalOperator
        Function Buffer(distance As Double) As IGeometry
        Sub ConstructUnion(geometries As IEnumGeometry)
        Sub Simplify()
    End Interface

    ''' <summary>Common part of every geometry: its spatial reference is only carried along.</summary>
    Public MustInherit Class GeometryBase
        Implements IGeometry
        Private SR As ISpatialReference

        Public MustOverride ReadOnly Property GeometryType As esriGeometryType Implements IGeometry.GeometryType
        Public MustOverride ReadOnly Property IsEmpty As Boolean Implements IGeometry.IsEmpty
        Friend MustOverride Function ToNts() As NTS.Geometry

        Public Property SpatialReference As ISpatialReference Implements IGeometry.SpatialReference
            Get
                Return SR
            End Get
            Set(value As ISpatialReference)
                SR = value
            End Set
        End Property

        Public Function Buffer(distance As Double) As IGeometry
            Return Wkt.FromNts(ToNts().Buffer(distance))
        End Function
    End Class

    Public Class Point
        Inherits GeometryBase
        Implements IPoint, IZAware, ITopologicalOperator
        Private PX As Double = Double.NaN, PY As Double = Double.NaN, PZ As Double = Double.NaN
        Private HasZ As Boolean

        Public Sub New()
        End Sub

        Friend Sub New(c As NTS.Coordinate)
            PX = c.X : PY = c.Y : PZ = c.Z
            HasZ = Not Double.IsNaN(c.Z)
        End Sub

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPoint
            End Get
        End Property

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Double.IsNaN(PX) OrElse Double.IsNaN(PY)
            End Get
        End Property

        Public Property X As Double Implements IPoint.X
            Get
                Return PX
            End Get
            Set(value As Double)
                PX = value
            End Set
        End Property

        Public Property Y As Double Implements IPoint.Y
            Get
                Return PY
            End Get
            Set(value As Double)
                PY = value
            End Set
        End Property

        Public Property Z As Double Implements IPoint.Z
            Get
                Return PZ
            End Get
            Set(value As Double)
                PZ = value
            End Set
        End Property

        Public Property ZAware As Boolean Implements IZAware.ZAware
            Get
                Return HasZ
            End Get
            Set(value As Boolean)
                HasZ = value
            End Set
        End Property

        Public Sub PutCoords(X As Double, Y As Double) Implements IPoint.PutCoords
            PX = X : PY = Y
        End Sub

        ''' <summary>Orders points by X, then by Y.</summary>
        Public Function Compare(otherPoint As IPoint) As Integer Implements IPoint.Compare
            If PX <> otherPoint.X Then Return If(PX < otherPoint.X, -1, 1)
            If PY <> otherPoint.Y Then Return If(PY < otherPoint.Y, -1, 1)
            Return 0
        End Function

        Friend Function Copy() As Point
            Dim p As New Point
            p.PX = PX : p.PY = PY : p.PZ = PZ : p.HasZ = HasZ
            p.SpatialReference = SpatialReference
            Return p
        End Function

        Friend Function Coord() As NTS.Coordinate
            If Double.IsNaN(PZ) Then Return New NTS.Coordinate(PX, PY)
            Return New NTS.CoordinateZ(PX, PY, PZ)
        End Function

        Friend Overrides Function ToNts() As NTS.Geometry
            If IsEmpty Then Return Wkt.Factory.CreatePoint()
            Return Wkt.Factory.CreatePoint(Coord())
        End Function

        Private Function Buffer1(distance As Double) As IGeometry Implements ITopologicalOperator.Buffer
            Return Buffer(distance)
        End Function

        Private Sub ConstructUnion(geometries As IEnumGeometry) Implements ITopologicalOperator.ConstructUnion
            Throw New NotSupportedException("ConstructUnion of points")
        End Sub

        Private Sub Simplify() Implements ITopologicalOperator.Simplify
        End Sub
    End Class

    Public Class PointClass
        Inherits Point
    End Class

    Public Class Envelope
        Inherits GeometryBase
        Implements IEnvelope
        Friend XMin, YMin, XMax, YMax As Double

        Friend Sub New(e As NTS.Envelope)
            XMin = e.MinX : YMin = e.MinY : XMax = e.MaxX : YMax = e.MaxY
        End Sub

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryEnvelope
            End Get
        End Property

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return XMax < XMin
            End Get
        End Property

        Friend Overrides Function ToNts() As NTS.Geometry
            Return Wkt.Factory.ToGeometry(New NTS.Envelope(XMin, XMax, YMin, YMax))
        End Function
    End Class

    ''' <summary>A straight segment.</summary>
    Public Class Line
        Implements ILine
        Private P1, P2 As Point

        Friend Sub New(FromPt As Point, ToPt As Point)
            P1 = FromPt : P2 = ToPt
        End Sub

        Public ReadOnly Property FromPoint As IPoint Implements ISegment.FromPoint
            Get
                Return P1.Copy()
            End Get
        End Property

        Public ReadOnly Property ToPoint As IPoint Implements ISegment.ToPoint
            Get
                Return P2.Copy()
            End Get
        End Property

        Public ReadOnly Property Length As Double Implements ISegment.Length
            Get
                Return Math.Sqrt((P2.X - P1.X) ^ 2 + (P2.Y - P1.Y) ^ 2)
            End Get
        End Property

        ''' <summary>Direction from the start to the end, in radians (-π, π].</summary>
        Public ReadOnly Property Angle As Double Implements ILine.Angle
            Get
                Return Math.Atan2(P2.Y - P1.Y, P2.X - P1.X)
            End Get
        End Property

        Public Sub ReverseOrientation() Implements ILine.ReverseOrientation
            Dim p = P1
            P1 = P2 : P2 = p
        End Sub
    End Class

    ''' <summary>A non-linear segment: the arc of the circle through its start, middle and end.</summary>
    Public Class CircularArc
        Implements ISegment
        Private P1, PM, P2 As Point

        Friend Sub New(FromPt As Point, MidPt As Point, ToPt As Point)
            P1 = FromPt : PM = MidPt : P2 = ToPt
        End Sub

        Public ReadOnly Property FromPoint As IPoint Implements ISegment.FromPoint
            Get
                Return P1.Copy()
            End Get
        End Property

        Public ReadOnly Property ToPoint As IPoint Implements ISegment.ToPoint
            Get
                Return P2.Copy()
            End Get
        End Property

        Public ReadOnly Property Length As Double Implements ISegment.Length
            Get
                ' The length is summed over 64 chords, so it comes out a little short of the true
                ' arc, which ArcObjects measures exactly; for a half circle of radius 1 the chords
                ' give 128·sin(π/128) ≈ 3.1413 instead of π ≈ 3.1416.
                Dim c = Densify(64)
                Dim l As Double = 0
                For i = 1 To c.Count - 1
                    l += c(i - 1).Distance(c(i))
                Next
                Return l
            End Get
        End Property

        ''' <summary>The arc as n chords (its two ends when the three points lie on a line).</summary>
        Friend Function Densify(n As Integer) As List(Of NTS.Coordinate)
            Dim d = 2 * (P1.X * (PM.Y - P2.Y) + PM.X * (P2.Y - P1.Y) + P2.X * (P1.Y - PM.Y))
            If d = 0 Then Return New List(Of NTS.Coordinate) From {P1.Coord(), P2.Coord()}
            Dim s1 = P1.X ^ 2 + P1.Y ^ 2, sm = PM.X ^ 2 + PM.Y ^ 2, s2 = P2.X ^ 2 + P2.Y ^ 2
            Dim cx = (s1 * (PM.Y - P2.Y) + sm * (P2.Y - P1.Y) + s2 * (P1.Y - PM.Y)) / d
            Dim cy = (s1 * (P2.X - PM.X) + sm * (P1.X - P2.X) + s2 * (PM.X - P1.X)) / d
            Dim r = Math.Sqrt((P1.X - cx) ^ 2 + (P1.Y - cy) ^ 2)
            Dim a1 = Math.Atan2(P1.Y - cy, P1.X - cx), am = Math.Atan2(PM.Y - cy, PM.X - cx), a2 = Math.Atan2(P2.Y - cy, P2.X - cx)
            ' Counter-clockwise sweep from the start to the end; clockwise when the middle isn't on it.
            Dim ccw = (a2 - a1 + 4 * Math.PI) Mod (2 * Math.PI)
            Dim sweep = If((am - a1 + 4 * Math.PI) Mod (2 * Math.PI) <= ccw, ccw, ccw - 2 * Math.PI)
            Dim c As New List(Of NTS.Coordinate)
            For i = 0 To n
                Dim a = a1 + sweep * i / n
                c.Add(New NTS.Coordinate(cx + r * Math.Cos(a), cy + r * Math.Sin(a)))
            Next
            Return c
        End Function
    End Class

    ''' <summary>
    ''' A part of a polyline (path) or polygon (ring): its vertices and, for each segment, the middle
    ''' point of a circular arc or Nothing for a straight line.
    ''' </summary>
    Public Class Part
        Inherits GeometryBase
        Implements ICurve, IPointCollection4, ISegmentCollection
        Friend Pts As New List(Of Point)
        Friend Mids As New List(Of Point)
        Friend IsRing As Boolean
        Friend IsExterior As Boolean

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return If(IsRing, esriGeometryType.esriGeometryRing, esriGeometryType.esriGeometryPath)
            End Get
        End Property

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Pts.Count = 0
            End Get
        End Property

        Public ReadOnly Property IsClosed As Boolean Implements ICurve.IsClosed
            Get
                Return Pts.Count > 2 AndAlso Pts(0).Compare(Pts(Pts.Count - 1)) = 0
            End Get
        End Property

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return Pts.Count
            End Get
        End Property

        Public ReadOnly Property Point(i As Integer) As IPoint Implements IPointCollection.Point
            Get
                Return Pts(i).Copy()
            End Get
        End Property

        Friend Sub Add(p As Point, Optional MidPt As Point = Nothing)
            If Pts.Count > 0 Then Mids.Add(MidPt)
            Pts.Add(p)
        End Sub

        Public Sub AddPointCollection(newPoints As IPointCollection) Implements IPointCollection.AddPointCollection
            For i = 0 To newPoints.PointCount - 1
                Add(CType(newPoints.Point(i), Point))
            Next
        End Sub

        Public ReadOnly Property SegmentCount As Integer Implements ISegmentCollection.SegmentCount
            Get
                Return Mids.Count
            End Get
        End Property

        Public ReadOnly Property Segment(i As Integer) As ISegment Implements ISegmentCollection.Segment
            Get
                ' A new segment built from copied vertices is returned, so changing it, for
                ' example with ReverseOrientation, leaves the part as it was; ArcObjects hands
                ' back the segment that lives in the collection, and changes to it show in the
                ' geometry.
                If Mids(i) Is Nothing Then Return New Line(Pts(i).Copy(), Pts(i + 1).Copy())
                Return New CircularArc(Pts(i).Copy(), Mids(i).Copy(), Pts(i + 1).Copy())
            End Get
        End Property

        Public Sub HasNonLinearSegments(ByRef nonLinearSegments As Boolean) Implements ISegmentCollection.HasNonLinearSegments
            nonLinearSegments = Mids.Any(Function(m) m IsNot Nothing)
        End Sub

        Public Sub SetRectangle(envelope As IEnvelope) Implements ISegmentCollection.SetRectangle
            ' Setting a single part to a rectangle throws in this stub, whereas an ArcObjects ring
            ' accepts an envelope and becomes its four sides.
            Throw New NotSupportedException("SetRectangle of a part")
        End Sub

        ''' <summary>The vertices, with each arc replaced by chords.</summary>
        Friend Function Coords() As NTS.Coordinate()
            Dim c As New List(Of NTS.Coordinate)
            For i = 0 To Pts.Count - 1
                If i > 0 AndAlso Mids(i - 1) IsNot Nothing Then
                    ' Each arc becomes 16 chords: Densify(16) gives 17 points, the first is
                    ' skipped and the next 15 are taken, and the arc's end is then added as
                    ' Pts(i). Buffer, union, Simplify, the spatial relations and WKT output in
                    ' this stub therefore all see an approximated curve, where ArcObjects works on
                    ' the true arc.
                    c.AddRange(New CircularArc(Pts(i - 1), Mids(i - 1), Pts(i)).Densify(16).Skip(1).Take(15))
                End If
                c.Add(Pts(i).Coord())
            Next
            Return c.ToArray()
        End Function

        Friend Overrides Function ToNts() As NTS.Geometry
            If IsRing Then Return Wkt.Factory.CreateLinearRing(Coords())
            Return Wkt.Factory.CreateLineString(Coords())
        End Function
    End Class

    ''' <summary>Polyline and polygon: a list of parts.</summary>
    Public MustInherit Class MultiPart
        Inherits GeometryBase
        Implements IGeometryCollection, IPointCollection, ISegmentCollection, ITopologicalOperator
        Friend Parts As New List(Of Part)

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Parts.All(Function(p) p.IsEmpty)
            End Get
        End Property

        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return Parts.Count
            End Get
        End Property

        Public ReadOnly Property Geometry(i As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Return Parts(i)
            End Get
        End Property

        Public Sub AddGeometry(inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            ' The before and after arguments are ignored and the part is always appended, whereas
            ' ArcObjects inserts it at the position given by either of them when one is passed.
            Parts.Add(CType(inGeometry, Part))
        End Sub

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return Parts.Sum(Function(p) p.PointCount)
            End Get
        End Property

        Public ReadOnly Property Point(i As Integer) As IPoint Implements IPointCollection.Point
            Get
                For Each p In Parts
                    If i < p.PointCount Then Return p.Point(i)
                    i -= p.PointCount
                Next
                Throw New ArgumentOutOfRangeException("i")
            End Get
        End Property

        ''' <summary>Adds the points to the last part, or to a new one when there is none.</summary>
        Public Sub AddPointCollection(newPoints As IPointCollection) Implements IPointCollection.AddPointCollection
            If Parts.Count = 0 Then Parts.Add(New Part With {.IsRing = TypeOf Me Is Polygon, .IsExterior = True})
            Parts(Parts.Count - 1).AddPointCollection(newPoints)
        End Sub

        Public ReadOnly Property SegmentCount As Integer Implements ISegmentCollection.SegmentCount
            Get
                Return Parts.Sum(Function(p) p.SegmentCount)
            End Get
        End Property

        Public ReadOnly Property Segment(i As Integer) As ISegment Implements ISegmentCollection.Segment
            Get
                For Each p In Parts
                    If i < p.SegmentCount Then Return p.Segment(i)
                    i -= p.SegmentCount
                Next
                Throw New ArgumentOutOfRangeException("i")
            End Get
        End Property

        Public Sub HasNonLinearSegments(ByRef nonLinearSegments As Boolean) Implements ISegmentCollection.HasNonLinearSegments
            nonLinearSegments = False
            For Each p In Parts
                Dim nl As Boolean
                p.HasNonLinearSegments(nl)
                nonLinearSegments = nonLinearSegments Or nl
            Next
        End Sub

        ''' <summary>Makes the geometry one closed ring around the envelope.</summary>
        Public Sub SetRectangle(envelope As IEnvelope) Implements ISegmentCollection.SetRectangle
            ' The envelope becomes an NTS polygon, or a line or point when it has no width or
            ' height, and Load keeps only polygons for a Polygon and only lines for a Polyline. So
            ' a Polyline ends up with no parts at all, and a flat envelope leaves a Polygon empty;
            ' in ArcObjects a Polyline becomes the closed rectangular path.
            Load(CType(envelope, Envelope).ToNts())
        End Sub

        Private Function Buffer1(distance As Double) As IGeometry Implements ITopologicalOperator.Buffer
            Return Buffer(distance)
        End Function

        ''' <summary>Becomes the union of the geometries in the enumeration.</summary>
        Public Sub ConstructUnion(geometries As IEnumGeometry) Implements ITopologicalOperator.ConstructUnion
            Dim all As New List(Of NTS.Geometry)
            geometries.Reset()
            Dim g = geometries.Next()
            Do While g IsNot Nothing
                all.Add(CType(g, GeometryBase).ToNts())
                g = geometries.Next()
            Loop
            Load(NetTopologySuite.Operation.Union.UnaryUnionOp.Union(all, Wkt.Factory))
        End Sub

        Public Sub Simplify() Implements ITopologicalOperator.Simplify
            Dim g = ToNts()
            ' Only a geometry that NTS finds invalid is rebuilt, and then from the repaired NTS
            ' geometry, so its arcs turn into plain vertices and its rings follow NTS order;
            ' ArcObjects' Simplify keeps true curves and also works on geometries NTS would accept
            ' as valid.
            If Not g.IsValid Then Load(NetTopologySuite.Geometries.Utilities.GeometryFixer.Fix(g))
        End Sub

        ''' <summary>Replaces the parts with those of an NTS geometry of the same dimension.</summary>
        Friend Sub Load(g As NTS.Geometry)
            Parts.Clear()
            For i = 0 To g.NumGeometries - 1
                Dim gi = g.GetGeometryN(i)
                If TypeOf Me Is Polygon AndAlso TypeOf gi Is NTS.Polygon Then
                    Dim pg = CType(gi, NTS.Polygon)
                    If pg.IsEmpty Then Continue For
                    Parts.Add(Wkt.MakePart(pg.Shell.Coordinates, True, True))
                    For Each h In pg.Holes
                        Parts.Add(Wkt.MakePart(h.Coordinates, True, False))
                    Next
                ElseIf TypeOf Me Is Polyline AndAlso TypeOf gi Is NTS.LineString AndAlso Not gi.IsEmpty Then
                    Parts.Add(Wkt.MakePart(gi.Coordinates, False, False))
                End If
            Next
        End Sub
    End Class

    Public Class Polyline
        Inherits MultiPart

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolyline
            End Get
        End Property

        Friend Overrides Function ToNts() As NTS.Geometry
            Return Wkt.Factory.CreateMultiLineString(Parts.Select(Function(p) CType(p.ToNts(), NTS.LineString)).ToArray())
        End Function
    End Class

    Public Class Polygon
        Inherits MultiPart
        Implements IPolygon

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryPolygon
            End Get
        End Property

        Public ReadOnly Property ExteriorRingCount As Integer Implements IPolygon.ExteriorRingCount
            Get
                ' The count comes from the IsExterior flag set when each part was made, not from
                ' ring orientation as in ArcObjects; a part handed to AddGeometry counts only if
                ' it already carries the flag.
                Return Parts.Where(Function(p) p.IsExterior).Count()
            End Get
        End Property

        ''' <summary>Each exterior ring with the interior rings that follow it.</summary>
        Friend Overrides Function ToNts() As NTS.Geometry
            Dim polys As New List(Of NTS.Polygon)
            Dim i = 0
            Do While i < Parts.Count
                Dim shell = CType(Parts(i).ToNts(), NTS.LinearRing)
                Dim holes As New List(Of NTS.LinearRing)
                i += 1
                Do While i < Parts.Count AndAlso Not Parts(i).IsExterior
                    holes.Add(CType(Parts(i).ToNts(), NTS.LinearRing))
                    i += 1
                Loop
                polys.Add(Wkt.Factory.CreatePolygon(shell, holes.ToArray()))
            Loop
            If polys.Count = 1 Then Return polys(0)
            Return Wkt.Factory.CreateMultiPolygon(polys.ToArray())
        End Function
    End Class

    Public Class PolygonClass
        Inherits Polygon
    End Class

    Public Class Multipoint
        Inherits GeometryBase
        Implements IGeometryCollection, IPointCollection
        Friend Pts As New List(Of Point)

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryMultipoint
            End Get
        End Property

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Pts.Count = 0
            End Get
        End Property

        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return Pts.Count
            End Get
        End Property

        Public ReadOnly Property Geometry(i As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Return Pts(i).Copy()
            End Get
        End Property

        Public Sub AddGeometry(inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            ' As in MultiPart, before and after are ignored here and the point is always appended.
            Pts.Add(CType(inGeometry, Point))
        End Sub

        Public ReadOnly Property PointCount As Integer Implements IPointCollection.PointCount
            Get
                Return Pts.Count
            End Get
        End Property

        Public ReadOnly Property Point(i As Integer) As IPoint Implements IPointCollection.Point
            Get
                Return Pts(i).Copy()
            End Get
        End Property

        Public Sub AddPointCollection(newPoints As IPointCollection) Implements IPointCollection.AddPointCollection
            For i = 0 To newPoints.PointCount - 1
                Pts.Add(CType(newPoints.Point(i), Point))
            Next
        End Sub

        Friend Overrides Function ToNts() As NTS.Geometry
            Return Wkt.Factory.CreateMultiPoint(Pts.Select(Function(p) CType(p.ToNts(), NTS.Point)).ToArray())
        End Function
    End Class

    Public Class GeometryBag
        Inherits GeometryBase
        Implements IGeometryCollection, IEnumGeometry
        Private Items As New List(Of IGeometry)
        Private Pos As Integer

        Public Overrides ReadOnly Property GeometryType As esriGeometryType
            Get
                Return esriGeometryType.esriGeometryBag
            End Get
        End Property

        Public Overrides ReadOnly Property IsEmpty As Boolean
            Get
                Return Items.Count = 0
            End Get
        End Property

        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return Items.Count
            End Get
        End Property

        Public ReadOnly Property Geometry(i As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Return Items(i)
            End Get
        End Property

        Public Sub AddGeometry(inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IGeometryCollection.AddGeometry
            ' As in MultiPart, before and after are ignored here and the geometry is always
            ' appended.
            Items.Add(inGeometry)
        End Sub

        Public Sub Reset() Implements IEnumGeometry.Reset
            Pos = 0
        End Sub

        Public Function [Next]() As IGeometry Implements IEnumGeometry.Next
            If Pos >= Items.Count Then Return Nothing
            Pos += 1
            Return Items(Pos - 1)
        End Function

        Friend Overrides Function ToNts() As NTS.Geometry
            Return Wkt.Factory.BuildGeometry(Items.Select(Function(g) CType(g, GeometryBase).ToNts()))
        End Function
    End Class

    Public Class GeometryBagClass
        Inherits GeometryBag
    End Class

    ''' <summary>Geometries to and from WKT text (Z allowed) and NTS geometries.</summary>
    Friend Module Wkt
        Friend ReadOnly Factory As New NTS.GeometryFactory()

        ''' <summary>
        ''' A CIRCULARSTRING is read as one path of circular arcs, each through three points: start,
        ''' middle and end.
        ''' </summary>
        Friend Function FromWkt(Text As String) As IGeometry
            Dim t = Text.Trim()
            If t.StartsWith("CIRCULARSTRING", StringComparison.OrdinalIgnoreCase) Then
                Dim c = New NetTopologySuite.IO.WKTReader().Read("LINESTRING" & t.Substring(14)).Coordinates
                Dim part As New Part
                part.Add(New Point(c(0)))
                For i = 2 To c.Length - 1 Step 2
                    part.Add(New Point(c(i)), New Point(c(i - 1)))
                Next
                Dim pl As New Polyline
                pl.Parts.Add(part)
                Return pl
            End If
            Return FromNts(New NetTopologySuite.IO.WKTReader().Read(t))
        End Function

        Friend Function ToWkt(g As IGeometry) As String
            Dim w As New NetTopologySuite.IO.WKTWriter(3)
            Return w.Write(CType(g, GeometryBase).ToNts())
        End Function

        Friend Function FromNts(g As NTS.Geometry) As IGeometry
            Select Case True
                Case TypeOf g Is NTS.Point
                    If g.IsEmpty Then Return New Point()
                    Return New Point(g.Coordinate)
                Case TypeOf g Is NTS.MultiPoint
                    Dim mp As New Multipoint
                    mp.Pts.AddRange(g.Coordinates.Select(Function(c) New Point(c)))
                    Return mp
                Case TypeOf g Is NTS.LineString, TypeOf g Is NTS.MultiLineString
                    Dim pl As New Polyline
                    pl.Load(g)
                    Return pl
                Case Else
                    Dim pg As New Polygon
                    pg.Load(g)
                    Return pg
            End Select
        End Function

        Friend Function MakePart(c As NTS.Coordinate(), Ring As Boolean, Exterior As Boolean) As Part
            Dim p As New Part With {.IsRing = Ring, .IsExterior = Exterior}
            For Each ci In c
                p.Add(New Point(ci))
            Next
            Return p
        End Function

        ''' <summary>True when the filter geometry is in the given relation to the other one.</summary>
        Friend Function Relate(Filter As IGeometry, Other As IGeometry, Rel As Integer) As Boolean
            Dim f = CType(Filter, GeometryBase).ToNts(), o = CType(Other, GeometryBase).ToNts()
            Select Case Rel
                Case 1 ' esriSpatialRelIntersects
                    Return f.Intersects(o)
                Case 8 ' esriSpatialRelContains
                    Return f.Contains(o)
            End Select
            ' Only the intersects and contains codes are handled, and any other relation throws,
            ' whereas an ArcObjects spatial filter also accepts touches, overlaps, crosses, within
            ' and the other relations.
            Throw New NotSupportedException("Spatial relation " & Rel)
        End Function
    End Module

End Namespace
