''' <summary>Polygon geometry, its conversions, and curves cut into points.</summary>
Public Class GeomTests

    ''' <summary>
    ''' Pairs the flat arguments into points, so Ring(0, 0, 0, 10) gives (0,0) and (0,10); the
    ''' integer division drops a trailing unpaired value.
    ''' </summary>
    Private Shared Function Ring(ParamArray XY As Double()) As EGIS.ShapeFileLib.PointD()
        Return Enumerable.Range(0, XY.Length \ 2).Select(Function(i) New EGIS.ShapeFileLib.PointD(XY(2 * i), XY(2 * i + 1))).ToArray
    End Function

    ''' <summary>A clockwise square 0..10 with a counter-clockwise island 4..6.</summary>
    Private Shared Function SquareWithIsland() As TORTERIOGisGeom.GisPolygon
        ' Both rings go into one collection, outline first; the test below expects the second ring
        ' to be read as a hole, giving the area 10·10 − 2·2 = 96.
        Return New TORTERIOGisGeom.GisPolygon(New System.Collections.ObjectModel.ReadOnlyCollection(Of EGIS.ShapeFileLib.PointD())(
            {Ring(0, 0, 0, 10, 10, 10, 10, 0, 0, 0), Ring(4, 4, 6, 4, 6, 6, 4, 6, 4, 4)}))
    End Function

    ''' <summary>Largest distance of a chord's middle from a circle around Center.</summary>
    Private Shared Function ChordDeviation(Pnts As IEnumerable(Of Point3d), Center As Point3d, Radius As Double) As Double
        ' Materialized once so that the points can be indexed in consecutive pairs.
        Dim List As List(Of Point3d) = Pnts.ToList
        ' For each consecutive pair, the XY midpoint's distance from Center is subtracted from
        ' Radius. For a chord of angle θ this is Radius·(1 − cos(θ/2)); for example (10,0) to
        ' (0,10) round the origin gives 10 − 7.071 = 2.929. At least two points are needed, or Max
        ' gets an empty sequence and throws.
        Return Enumerable.Range(1, List.Count - 1).Max(Function(i) Radius - Center.DistanceTo(New Point3d((List(i - 1).X + List(i).X) / 2, (List(i - 1).Y + List(i).Y) / 2, 0)))
    End Function

    <Fact>
    Public Sub Polygon_AreaExtentsInsideAndLabelPoint()
        Dim Polygon As TORTERIOGisGeom.GisPolygon = SquareWithIsland()
        ' Compared to 9 decimal places.
        Assert.Equal(96.0, Polygon.Area, 9)
        ' The extents come from the outline alone, since the island lies within it.
        Assert.Equal({New Point2d(0, 0), New Point2d(10, 10)}, {Polygon.Extents2D.MinPoint, Polygon.Extents2D.MaxPoint})
        Assert.True(Polygon.isPointInside(New Point2d(2, 3)))
        ' (5,5) lies in the island, so it counts as outside the polygon.
        Assert.False(Polygon.isPointInside(New Point2d(5, 5)))
        Assert.False(Polygon.isPointInside(New Point2d(12, 5)))
        ' The square's centroid (5,5) falls in the island, so the label point has to be found
        ' elsewhere; the test only asks that it be inside.
        Dim Label As Point2d = Polygon.getCentroidPosition
        Assert.True(Polygon.isPointInside(Label))
        Dim MPoly As MPolygon = Polygon.getAsMPolygon
        Assert.Equal(2, MPoly.NumMPolygonLoops)
        ' Loops keep the ring order, and the island loop starts at its first given vertex.
        Assert.Equal(New Point2d(4, 4), MPoly.GetMPolygonLoopAt(1)(0).Vertex)
    End Sub

    ''' <summary>A polygon of several outlines has no label point; a message says so.</summary>
    <Fact>
    Public Sub Polygon_LabelPointOfTwoOutlines()
        ' Both rings run clockwise and do not touch, so the polygon has two outlines and no
        ' island.
        Dim Polygon As New TORTERIOGisGeom.GisPolygon(New System.Collections.ObjectModel.ReadOnlyCollection(Of EGIS.ShapeFileLib.PointD())(
            {Ring(0, 0, 0, 1, 1, 1, 1, 0, 0, 0), Ring(5, 5, 5, 6, 6, 6, 6, 5, 5, 5)}))
        ' The ID is read first, so that a new message shows up as a larger last ID.
        Dim Before As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID()
        ' The fallback label point is the origin.
        Assert.Equal(New Point2d(0, 0), Polygon.getCentroidPosition)
        Assert.True(TORTERIOTools.TORTERIOMessaging.MessagesLastID() > Before)
    End Sub

    ''' <summary>
    ''' Hatch loops become MPolygon loops: polyline loops as they are, edge loops of lines and arcs
    ''' (counter-clockwise and clockwise) cut into points along the edges in loop order.
    ''' </summary>
    <Fact>
    Public Sub HatchToMPolygon_PolylineAndEdgeLoops()
        NewDocument()
        Dim Fill As New Hatch
        ' A three-point polyline loop without bulges, which must come through with exactly these
        ' three vertices.
        Fill.AppendLoop(HatchLoopTypes.Outermost Or HatchLoopTypes.Polyline, New Point2dCollection From {New Point2d(0, 0), New Point2d(4, 0), New Point2d(4, 4)}, New DoubleCollection)
        Dim CcwLoop As New HatchLoop(HatchLoopTypes.Default)
        ' The arc is centred at (10,5) with radius 5 and measured from the reference (1,0), from
        ' −π/2 to π/2. It leads from (10,0) through (15,5) to (10,10), joining the lines before
        ' and after it.
        CcwLoop.Curves.AddRange({New LineSegment2d(New Point2d(0, 0), New Point2d(10, 0)),
                                 New CircularArc2d(New Point2d(10, 5), 5, -Math.PI / 2, Math.PI / 2, New Vector2d(1, 0), False),
                                 New LineSegment2d(New Point2d(10, 10), New Point2d(0, 10)), New LineSegment2d(New Point2d(0, 10), New Point2d(0, 0))})
        Fill.AppendLoop(CcwLoop)
        Dim CwLoop As New HatchLoop(HatchLoopTypes.Default)
        ' With reference (0,1), the arc's angle 0 lies at (10,10); turning clockwise to π, it
        ' passes (15,5) and ends at (10,0).
        CwLoop.Curves.AddRange({New LineSegment2d(New Point2d(0, 0), New Point2d(0, 10)), New LineSegment2d(New Point2d(0, 10), New Point2d(10, 10)),
                                New CircularArc2d(New Point2d(10, 5), 5, 0, Math.PI, New Vector2d(0, 1), True),
                                New LineSegment2d(New Point2d(10, 0), New Point2d(0, 0))})
        Fill.AppendLoop(CwLoop)

        Dim MPoly As MPolygon = TORTERIOGisGeom.GisPolygon.hatchToMPolygon(Fill)
        Assert.Equal(3, MPoly.NumMPolygonLoops)
        Assert.Equal(3, MPoly.GetMPolygonLoopAt(0).Count)
        For Each i As Integer In {1, 2}
            Dim Pnts As List(Of Point2d) = MPoly.GetMPolygonLoopAt(i).Select(Function(V) V.Vertex).ToList
            ' Straight edges and the arc's ends have X ≤ 10, so only interior arc points pass; the
            ' small margin keeps the ends out despite rounding.
            Dim ArcPnts As List(Of Point2d) = Pnts.Where(Function(P) P.X > 10.000001).ToList
            Assert.True(ArcPnts.Count > 5)
            Assert.True(ArcPnts.All(Function(P) Math.Abs(P.DistanceTo(New Point2d(10, 5)) - 5) < 0.000001))
            ' The arc runs from (10,0) up to (10,10) in the first loop and down in the second.
            Assert.Equal(i = 1, ArcPnts.First.Y < ArcPnts.Last.Y)
            ' All but one point are distinct, so joined edges do not add their shared end twice.
            Assert.Equal(Pnts.Count - 1, Pnts.Distinct.Count)
        Next
    End Sub

    ''' <summary>
    ''' Closed curves become MPolygons with their bulges; an open polyline whose ends meet goes through
    ''' a closed copy; an open curve gives Nothing and a message.
    ''' </summary>
    <Fact>
    Public Sub CurveToMPolygon_ClosedAndOpenCurves()
        Dim Bulged As New Polyline
        For Each V As Double() In {New Double() {0, 0, 0}, New Double() {10, 0, 0.5}, New Double() {10, 10, 0}, New Double() {0, 10, 0}}
            ' Appending at NumberOfVertices adds at the end. The third value is the bulge of the
            ' segment starting at that vertex, so only (10,0)→(10,10) bulges.
            Bulged.AddVertexAt(Bulged.NumberOfVertices, New Point2d(V(0), V(1)), V(2), 0, 0)
        Next
        Bulged.Closed = True
        Dim Loop1 As BulgeVertexCollection = TORTERIOGisGeom.GisPolygon.curveToMPolygon(Bulged).GetMPolygonLoopAt(0)
        ' Rounding to 9 places hides floating error in the copied bulges, whose order must follow
        ' the vertex order.
        Assert.Equal({0.0, 0.5, 0.0, 0.0}, Loop1.Select(Function(V) Math.Round(V.Bulge, 9)))
        Assert.Equal(New Point2d(10, 10), Loop1(2).Vertex)

        Dim Round As BulgeVertexCollection = TORTERIOGisGeom.GisPolygon.curveToMPolygon(New Circle(New Point3d(1, 1, 0), Vector3d.ZAxis, 2)).GetMPolygonLoopAt(0)
        ' A circle becomes two half-circle segments; a bulge is tan(θ/4), so θ = π gives 1.
        Assert.Equal({1.0, 1.0}, Round.Select(Function(V) V.Bulge))

        Dim Meeting As New Polyline
        For Each P As Point2d In {New Point2d(0, 0), New Point2d(5, 0), New Point2d(5, 5), New Point2d(0, 0)}
            Meeting.AddVertexAt(Meeting.NumberOfVertices, P, 0, 0, 0)
        Next
        ' The last point repeats the first while Closed is false, and one loop still results.
        Assert.Equal(1, TORTERIOGisGeom.GisPolygon.curveToMPolygon(Meeting).NumMPolygonLoops)
        ' The given polyline itself stays open.
        Assert.False(Meeting.Closed)

        Dim Before As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID()
        ' The new end (-3,0) no longer meets the start (0,0).
        Meeting.AddVertexAt(Meeting.NumberOfVertices, New Point2d(-3, 0), 0, 0, 0)
        Assert.Null(TORTERIOGisGeom.GisPolygon.curveToMPolygon(Meeting))
        Assert.Null(TORTERIOGisGeom.GisPolygon.curveToMPolygon(New Line(New Point3d(0, 0, 0), New Point3d(1, 1, 0))))
        ' Each of the two failed conversions adds exactly one message.
        Assert.Equal(Before + 2, TORTERIOTools.TORTERIOMessaging.MessagesLastID())
    End Sub

    ''' <summary>
    ''' Arcs and bulges are cut so that no chord strays further than the chord tolerance (0.01) from
    ''' the curve, while straight segments keep only their vertices; closed rings repeat their start.
    ''' </summary>
    <Fact>
    Public Sub Segmentation_ArcsAndBulges()
        ' A quarter arc of radius 10 round the origin, from angle 0 to π/2.
        Dim Quarter As New TORTERIOGisGeom.GisPolyline(New Arc(New Point3d(0, 0, 0), 10, 0, Math.PI / 2))
        Dim ArcPnts As List(Of Point3d) = Quarter.PolylineItems(0).Vertices.Select(Function(P) P.getAsPoint3D).ToList
        Assert.True(ArcPnts.First.DistanceTo(New Point3d(10, 0, 0)) < 0.000001 AndAlso ArcPnts.Last.DistanceTo(New Point3d(0, 10, 0)) < 0.000001)
        ' A chord of angle θ deviates 10·(1 − cos(θ/2)). Keeping the largest deviation between
        ' 0.001 and 0.01 puts θ between about 0.028 and 0.089, so the quarter needs at least 18
        ' chords, and with even chords at most 55.
        Assert.InRange(ChordDeviation(ArcPnts, Point3d.Origin, 10), 0.001, 0.01)

        Dim Pl As New Polyline
        Pl.AddVertexAt(0, New Point2d(0, 0), 0, 0, 0)
        ' Bulge 1 makes the segment from (20,0) to (20,10) a half circle round (20,5); being
        ' positive, it turns left, out through (25,5).
        Pl.AddVertexAt(1, New Point2d(20, 0), 1, 0, 0)
        Pl.AddVertexAt(2, New Point2d(20, 10), 0, 0, 0)
        Pl.Closed = True
        ' The cast selects the constructor that takes a Curve.
        Dim Item As New TORTERIOGisGeom.GisPolylineItem(CType(Pl, Curve))
        Dim Pnts As List(Of Point3d) = Item.Vertices.Select(Function(P) P.getAsPoint3D).ToList
        Assert.Equal({New Point3d(0, 0, 0), New Point3d(20, 0, 0)}, Pnts.Take(2))
        ' The closed ring ends at (20,10) and repeats the start (0,0); the straight closing edge
        ' adds no points of its own.
        Assert.Equal({New Point3d(20, 10, 0), New Point3d(0, 0, 0)}, Pnts.Skip(Pnts.Count - 2))
        ' Runs from (20,0) through the arc's interior points, leaving out (20,10) and the repeated
        ' start.
        Dim BulgePnts As List(Of Point3d) = Pnts.Skip(1).Take(Pnts.Count - 3).ToList
        ' Because of the left turn, every arc point lies on the circle of radius 5 on the side X ≥
        ' 20.
        Assert.True(BulgePnts.All(Function(P) Math.Abs(P.DistanceTo(New Point3d(20, 5, 0)) - 5) < 0.000001 AndAlso P.X >= 20))
        ' With radius 5, the same band puts the largest chord angle between about 0.04 and 0.127,
        ' so the half circle gets at least 25 chords.
        Assert.InRange(ChordDeviation(BulgePnts, New Point3d(20, 5, 0), 5), 0.001, 0.01)
    End Sub

End Class
