' Converts geometry between shapefile coordinate arrays (EGIS PointD) and Teigha drawing entities,
' holding it as points, point sets, multi-part polylines and polygons with islands. GisGeomBase
' carries the Z/M flags and the two export shapes, and drawGeom passes any geometry to the display
' properties for drawing. GisPolylineItem is the shared path/ring type: polylines hold a list of
' them, polygons hold outline and island lists of them, and its signed Area decides which ring is
' an outline and which is an island. Curves, hatches and MPolygons are first reduced to point
' rings through the segmenting helper, and a polygon can be rebuilt as an MPolygon or as an
' outline polyline.
Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports EGIS.ShapeFileLib
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

Public Class TORTERIOGisGeom

    ''' <summary>
    ''' Shared default-constructed plane, passed to Convert2d to reduce 3D points to 2D in the hatch
    ''' and 3D-polyline conversions below.
    ''' </summary>
    Public Shared PlaneXY As New Teigha.Geometry.Plane


    ''' <summary>
    ''' Each concrete subclass implements exactly one of the two export functions and throws
    ''' NotImplementedException from the other: GisPoint gives a flat PointD array, while the point
    ''' set, polyline and polygon give a collection of PointD arrays.
    ''' </summary>
    Public MustInherit Class GisGeomBase
        Private pHasZ As Boolean = False
        Private pHasM As Boolean = False

        Public Property HasZ() As Boolean
            Get
                Return pHasZ
            End Get
            Set(ByVal value As Boolean)
                pHasZ = value
            End Set
        End Property

        Public Property HasM() As Boolean
            Get
                Return pHasM
            End Get
            Set(ByVal value As Boolean)
                pHasM = value
            End Set
        End Property

        Public Sub New(ByVal HasZ As Boolean, ByVal HasM As Boolean)
            pHasZ = HasZ
            pHasM = HasM
        End Sub
        Public MustOverride Function getGeomAsExternalStructure1() As EGIS.ShapeFileLib.PointD()
        Public MustOverride Function getGeomAsExternalStructure2() As System.Collections.ObjectModel.ReadOnlyCollection(Of EGIS.ShapeFileLib.PointD())
        ''' <summary>
        ''' Returns whatever ObjectIds GisEntDraw produces for this geometry and the given data row;
        ''' the row and the flag for extended entity data from the row are passed through unchanged.
        ''' </summary>
        Public Overridable Function drawGeom(ByRef TrAct As Transaction, ByRef ModSp As BlockTableRecord, ByRef DisplayProps As TORTERIOGisDisplay.GisDisplayProperties,
                                             ByVal Row As System.Data.DataRow,
                                             Optional ByVal createEEDfromRowData As Boolean = False) As ObjectId()
            Dim DispProp As TORTERIOGisDisplay.GisDisplayProperties = DisplayProps
            ' With no display properties, a one-item default is built with point display and fill
            ' hatch both switched on, so a caller can draw without configuring anything.
            If DispProp Is Nothing Then
                Dim Item As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
                Item.PointUse = True
                Item.FillHatchUse = True
                DispProp = New TORTERIOGisDisplay.GisDisplayProperties
                DispProp.Add(Item)
            End If
            Return DispProp.GisEntDraw(TrAct, ModSp, Me, Row, createEEDfromRowData)
        End Function
    End Class

    ''' <summary>
    ''' Keeps the 2D position in a PointD and Z and M in separate fields. Assigning Z or M through
    ''' their properties also raises HasZ or HasM, and most constructors rely on that instead of
    ''' passing the flag to the base.
    ''' </summary>
    Public Class GisPoint
        Inherits GisGeomBase
        Private pPnt2D As EGIS.ShapeFileLib.PointD
        Private pZ As Double = 0
        Private pM As Double = 0
        Private pHasRotation As Boolean = False
        Private pHasDeltaXY As Boolean = False
        Private pRotRad As Double = 0
        ''' <summary>
        ''' Defaults to a two-element array of zeros; the rotation constructor and the setter
        ''' replace it with the caller's array reference, so later changes to that array show here.
        ''' </summary>
        Private pDeltaXY() As Double = New Double(1) {}

        Public Sub New(ByVal Pnt As EGIS.ShapeFileLib.PointD)
            MyBase.New(False, False)
            pPnt2D = Pnt
        End Sub

        Public Sub New(ByVal Pnt As EGIS.ShapeFileLib.PointD, ByVal Value As Double, ByVal ValueIsZ As Boolean)
            ' Exactly one of HasZ and HasM ends up True, chosen by ValueIsZ, and Value is stored
            ' in the matching field.
            MyBase.New(ValueIsZ, Not ValueIsZ)
            pPnt2D = Pnt
            If ValueIsZ Then
                Me.pZ = Value
            Else
                Me.pM = Value
            End If
        End Sub

        Public Sub New(ByVal Pnt As Point3d)
            MyBase.New(False, False)
            pPnt2D = New EGIS.ShapeFileLib.PointD(Pnt.X, Pnt.Y)
            ' A Z of exactly 0 leaves HasZ False; any other Z goes through the Z setter and sets
            ' HasZ.
            If Pnt.Z <> 0 Then Me.Z = Pnt.Z
        End Sub

        Public Sub New(ByVal Pnt As Double())
            MyBase.New(False, False)
            pPnt2D = New EGIS.ShapeFileLib.PointD(Pnt(0), Pnt(1))
            ' An array of three or more elements sets Z from the third element even when it is 0,
            ' so HasZ becomes True; a two-element array leaves HasZ False, and fewer than two
            ' elements throw IndexOutOfRangeException.
            If Pnt.GetUpperBound(0) > 1 Then Me.Z = Pnt(2)
        End Sub

        Public Sub New(ByVal PntX As Double, ByVal PntY As Double)
            MyBase.New(False, False)
            pPnt2D = New EGIS.ShapeFileLib.PointD(PntX, PntY)
        End Sub

        Public Sub New(ByVal PntX As Double, ByVal PntY As Double, ByVal PntZ As Double)
            MyBase.New(True, False)
            pPnt2D = New EGIS.ShapeFileLib.PointD(PntX, PntY)
            Z = PntZ
        End Sub

        Public Sub New(ByRef Ent As Entity)
            MyBase.New(False, False)
            Dim Pnt As New Point3d
            Dim EntT As System.Type = Ent.GetType
            ' Types are compared exactly, so only DBPoint, DBText and BlockReference themselves
            ' are accepted and any other type throws. Z is kept only when its magnitude exceeds
            ' the global tolerance, so a near-zero elevation leaves HasZ False.
            If EntT = GetType(DBPoint) Then
                Pnt = CType(Ent, DBPoint).Position
            ElseIf EntT = GetType(DBText) Then
                Pnt = TORTERIOAcTools.getTextPositionPoint(CType(Ent, DBText))
            ElseIf EntT = GetType(BlockReference) Then
                Pnt = CType(Ent, BlockReference).Position
            Else
                Throw New Exception("Entity not supported (" & Ent.GetType.Name & ")")
            End If
            pPnt2D = New EGIS.ShapeFileLib.PointD(Pnt.X, Pnt.Y)
            If Math.Abs(Pnt.Z) > TORTERIOGisGlobals.Tolerance Then Me.Z = Pnt.Z
        End Sub

        ''' <summary>
        ''' The only constructor that turns on HasRotation and HasDeltaXY; RotRad is in radians and
        ''' DeltaXY is stored as given, without a length check.
        ''' </summary>
        Public Sub New(ByVal Pnt As Point3d, ByVal RotRad As Double, ByVal DeltaXY() As Double)
            MyBase.New(False, False)
            pPnt2D = New EGIS.ShapeFileLib.PointD(Pnt.X, Pnt.Y)
            If Pnt.Z <> 0 Then Me.Z = Pnt.Z
            Me.HasRotation = True
            Me.HasDeltaXY = True
            Me.pRotRad = RotRad
            Me.pDeltaXY = DeltaXY
        End Sub

        Public Property Pnt2D() As EGIS.ShapeFileLib.PointD
            Get
                Return pPnt2D
            End Get
            Set(ByVal value As EGIS.ShapeFileLib.PointD)
                pPnt2D = value
            End Set
        End Property

        Public Property X() As Double
            Get
                Return pPnt2D.X
            End Get
            Set(ByVal value As Double)
                pPnt2D.X = value
            End Set
        End Property

        Public Property Y() As Double
            Get
                Return pPnt2D.Y
            End Get
            Set(ByVal value As Double)
                pPnt2D.Y = value
            End Set
        End Property

        Public Property Z() As Double
            Get
                Return pZ
            End Get
            Set(ByVal value As Double)
                pZ = value
                Me.HasZ = True
            End Set
        End Property

        Public Property M() As Double
            Get
                Return pM
            End Get
            Set(ByVal value As Double)
                pM = value
                Me.HasM = True
            End Set
        End Property

        Public Property HasRotation() As Boolean
            Get
                Return pHasRotation
            End Get
            Set(ByVal value As Boolean)
                pHasRotation = value
            End Set
        End Property

        Public Property HasDeltaXY() As Boolean
            Get
                Return pHasDeltaXY
            End Get
            Set(ByVal value As Boolean)
                pHasDeltaXY = value
            End Set
        End Property

        Public Property RotRad() As Double
            Get
                Return pRotRad
            End Get
            Set(ByVal value As Double)
                pRotRad = value
            End Set
        End Property

        Public Property DeltaXY() As Double()
            Get
                Return pDeltaXY
            End Get
            Set(ByVal value As Double())
                pDeltaXY = value
            End Set
        End Property

        Public Function getDistance2D(ByVal Pnt2 As GisPoint) As Double
            Return Math.Sqrt((Me.X - Pnt2.X) ^ 2 + (Me.Y - Pnt2.Y) ^ 2)
        End Function

        Public Function getDistance3D(ByVal Pnt2 As GisPoint) As Double
            ' Uses Z even when HasZ is False; Z then reads as its default 0, so a 2D point and a
            ' 3D point at Z=5 are at least 5 apart.
            Return Math.Sqrt((Me.X - Pnt2.X) ^ 2 + (Me.Y - Pnt2.Y) ^ 2 + (Me.Z - Pnt2.Z) ^ 2)
        End Function

        Public Function getAsDBPoint(ByRef TrAct As Transaction, ByRef ModSP As BlockTableRecord) As DBPoint
            Dim DBPnt As DBPoint = Nothing
            ' The new point is appended to the given block record and registered with the
            ' transaction, so the caller must commit that transaction; Z is 0 when the point has
            ' none.
            DBPnt = New DBPoint(New Point3d(Me.X, Me.Y, Me.Z))
            ModSP.AppendEntity(DBPnt)
            TrAct.AddNewlyCreatedDBObject(DBPnt, True)
            Return DBPnt
        End Function

        Public Function getAsPoint2D() As Point2d
            Dim Pnt As New Point2d(Me.X, Me.Y)
            Return Pnt
        End Function

        Public Function getAsPoint3D() As Point3d
            Dim Pnt As New Point3d(Me.X, Me.Y, Me.Z)
            Return Pnt
        End Function

        Public Overrides Function getGeomAsExternalStructure1() As PointD()
            ' Returns a one-element array; M, Z and rotation are not part of this export.
            Return {Me.Pnt2D}
        End Function

        Public Overrides Function getGeomAsExternalStructure2() As System.Collections.ObjectModel.ReadOnlyCollection(Of PointD())
            Throw New NotImplementedException
        End Function
    End Class

    ''' <summary>
    ''' Set of independent points exported as one PointD array inside a single-element collection.
    ''' </summary>
    Public Class GisPointArr
        Inherits GisGeomBase
        Private pPnts As List(Of GisPoint) = Nothing

        Public Sub New(ByVal Pnts As List(Of GisPoint))
            MyBase.New(False, False)
            ' The caller's list is kept, not copied, so later changes to it change this object.
            pPnts = Pnts
        End Sub

        Public Sub New(ByVal Pnts As EGIS.ShapeFileLib.PointD())
            MyBase.New(False, False)
            Dim PntList As New List(Of GisPoint)
            For Each Pnt As EGIS.ShapeFileLib.PointD In Pnts
                PntList.Add(New GisPoint(Pnt))
            Next
            pPnts = PntList
        End Sub

        Public Sub New(ByVal Pnts As EGIS.ShapeFileLib.PointD(), ByVal Values As Double(), ByVal ValueIsZ As Boolean)
            MyBase.New(ValueIsZ, Not ValueIsZ)
            Dim PntList As New List(Of GisPoint)
            Dim i As Integer = 0
            For Each Pnt As EGIS.ShapeFileLib.PointD In Pnts
                ' Values is read in step with Pnts, so it must hold at least as many entries as
                ' there are points, otherwise the loop throws.
                PntList.Add(New GisPoint(Pnt, Values(i), ValueIsZ))
                i += 1
            Next
            pPnts = PntList
        End Sub

        ''' <summary>
        ''' Returns the live list, so callers in the assembly can change the stored points through
        ''' it.
        ''' </summary>
        Friend ReadOnly Property PntItems() As List(Of GisPoint)
            Get
                Return pPnts
            End Get
        End Property

        Public Overrides Function getGeomAsExternalStructure1() As PointD()
            Throw New NotImplementedException
        End Function

        Public Overrides Function getGeomAsExternalStructure2() As System.Collections.ObjectModel.ReadOnlyCollection(Of PointD())
            Dim AllPnts As New List(Of EGIS.ShapeFileLib.PointD())
            ' Sized from the point count; an empty list gives an upper bound of -1 and therefore a
            ' zero-length array rather than an error.
            Dim Pnts(pPnts.Count - 1) As EGIS.ShapeFileLib.PointD
            Dim i As Integer = 0
            For Each Pnt As GisPoint In pPnts
                Pnts(i) = Pnt.Pnt2D
                i += 1
            Next
            AllPnts.Add(Pnts)
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of EGIS.ShapeFileLib.PointD())(AllPnts)
        End Function
    End Class

    ''' <summary>
    ''' Multi-part polyline: each GisPolylineItem is one part, exported in order as one PointD array
    ''' per part. A single M value may apply to the whole polyline.
    ''' </summary>
    Public Class GisPolyline
        Inherits GisGeomBase
        Private pPolylines As List(Of GisPolylineItem) = Nothing
        Private pM As Double = 0
        Private pExtents2D As Teigha.DatabaseServices.Extents2d
        Private pExtents2D_isValid As Boolean = False

        Public Sub New(ByVal PntArrArr As List(Of List(Of GisPoint)))
            MyBase.New(False, False)
            pPolylines = New List(Of GisPolylineItem)
            For Each PntArr As List(Of GisPoint) In PntArrArr
                pPolylines.Add(New GisPolylineItem(PntArr))
            Next
        End Sub

        ''' <summary>
        ''' The caller's list of parts is kept as given, not copied.
        ''' </summary>
        Public Sub New(ByVal PolylineArr As List(Of GisPolylineItem))
            MyBase.New(False, False)
            pPolylines = PolylineArr
        End Sub

        Public Sub New(ByVal PntArrArr As List(Of List(Of GisPoint)), ByVal M As Double)
            ' Both base flags are set by MyBase.New and HasM is set again after pM is stored; HasZ
            ' stays False.
            MyBase.New(False, True)
            pPolylines = New List(Of GisPolylineItem)
            For Each PntArr As List(Of GisPoint) In PntArrArr
                pPolylines.Add(New GisPolylineItem(PntArr))
            Next
            Me.pM = M
            Me.HasM = True
        End Sub

        Public Sub New(ByVal PolylineArr As List(Of GisPolylineItem), ByVal M As Double)
            MyBase.New(False, True)
            pPolylines = PolylineArr
            Me.pM = M
            Me.HasM = True
        End Sub

        Public Sub New(ByVal PolylineArr As System.Collections.ObjectModel.ReadOnlyCollection(Of EGIS.ShapeFileLib.PointD()))
            MyBase.New(False, False)
            pPolylines = New List(Of GisPolylineItem)
            For Each Polyline As EGIS.ShapeFileLib.PointD() In PolylineArr
                pPolylines.Add(New GisPolylineItem(Polyline))
            Next
        End Sub

        ''' <summary>
        ''' A single curve becomes one part, segmented by the GisPolylineItem curve constructor,
        ''' which throws for zero-length curves.
        ''' </summary>
        Public Sub New(ByRef Curve As Curve)
            MyBase.New(False, False)
            pPolylines = New List(Of GisPolylineItem)
            pPolylines.Add(New GisPolylineItem(Curve))
        End Sub

        Public ReadOnly Property PolylineItems() As List(Of GisPolylineItem)
            Get
                Return pPolylines
            End Get
        End Property

        Public Overrides Function getGeomAsExternalStructure1() As PointD()
            Throw New NotImplementedException
        End Function

        Public Overrides Function getGeomAsExternalStructure2() As System.Collections.ObjectModel.ReadOnlyCollection(Of PointD())
            Dim AllPnts As New List(Of EGIS.ShapeFileLib.PointD())
            For Each Polyline As GisPolylineItem In pPolylines
                AllPnts.Add(Polyline.getAsPointD)
            Next
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of EGIS.ShapeFileLib.PointD())(AllPnts)
        End Function

        ''' <summary>
        ''' Computed once as the union of every part's extents and cached; later changes to the
        ''' parts or their vertices do not refresh the cached value.
        ''' </summary>
        Public ReadOnly Property Extents2D() As Teigha.DatabaseServices.Extents2d
            Get
                If pExtents2D_isValid = False Then
                    Dim minX As Double = Double.MaxValue
                    Dim minY As Double = Double.MaxValue
                    Dim maxX As Double = Double.MinValue
                    Dim maxY As Double = Double.MinValue
                    For Each PlItm As GisPolylineItem In pPolylines
                        Dim Ext As Teigha.DatabaseServices.Extents2d = PlItm.Extents2D
                        If Ext.MinPoint.X < minX Then minX = Ext.MinPoint.X
                        If Ext.MinPoint.Y < minY Then minY = Ext.MinPoint.Y
                        If Ext.MaxPoint.X > maxX Then maxX = Ext.MaxPoint.X
                        If Ext.MaxPoint.Y > maxY Then maxY = Ext.MaxPoint.Y
                    Next
                    ' With no parts the sentinels stay at Double.MaxValue/MinValue and the
                    ' property throws instead of returning an inverted box.
                    If minX < Double.MaxValue AndAlso minY < Double.MaxValue AndAlso maxX > Double.MinValue AndAlso maxY > Double.MinValue Then
                        pExtents2D = New Extents2d(minX, minY, maxX, maxY)
                        pExtents2D_isValid = True
                    Else
                        Throw New Exception(Exception_Geom_InvalidExtents)
                    End If
                End If
                Return pExtents2D
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Ordered list of GisPoints used both as an open path and as a ring. Area and Extents2D are
    ''' computed lazily and cached; ring-building constructors repeat the first point at the end so
    ''' that the ring is explicitly closed.
    ''' </summary>
    Public Class GisPolylineItem
        ''' <summary>
        ''' Starts as an empty list so the PointD and curve constructors can Add to it; the list
        ''' constructor replaces it with the caller's list itself.
        ''' </summary>
        Private pPolylineItem As New List(Of GisPoint)
        Private pArea As Double = 0
        Private pArea_CacheValid As Boolean = False
        Private pExtents2D As Teigha.DatabaseServices.Extents2d
        Private pExtents2D_isValid As Boolean = False

        Public Sub New(ByVal PntArr As List(Of GisPoint))
            pPolylineItem = PntArr
        End Sub

        Public Sub New(ByVal PntArr As EGIS.ShapeFileLib.PointD())
            For Each Pnt As EGIS.ShapeFileLib.PointD In PntArr
                pPolylineItem.Add(New GisPoint(Pnt))
            Next
        End Sub

        Public Sub New(ByRef Curve As Curve)
            ' The length at EndParam is the whole curve length, so zero-length curves are rejected
            ' before segmenting.
            If Curve.GetDistanceAtParameter(Curve.EndParam) > TORTERIOGisGlobals.Tolerance Then
                ' Arcs are turned into chords using the curve-segment chord tolerance, and the
                ' result must have at least two points to be usable.
                Dim CurvePnts As Point3dCollection = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(Curve, TORTERIOGisGlobals.ToleranceCurveSegChord, TORTERIOGisGlobals.Tolerance)
                If CurvePnts IsNot Nothing AndAlso CurvePnts.Count > 1 Then
                    For Each Pnt As Point3d In CurvePnts
                        pPolylineItem.Add(New GisPoint(Pnt))
                    Next
                    ' For a closed curve the first point is appended again when the helper's last
                    ' point is farther than tolerance from it, so Area's pairwise sum includes the
                    ' closing edge. Example: a closed square returned as 4 corners becomes 5
                    ' points ending at the start corner.
                    If Curve.Closed AndAlso CurvePnts(0).DistanceTo(CurvePnts(CurvePnts.Count - 1)) > TORTERIOGisGlobals.Tolerance Then
                        pPolylineItem.Add(New GisPoint(CurvePnts(0)))
                    End If
                Else
                    Throw New Exception("Invalid points from Curve (&h" & Hex(Curve.Handle.Value) & ")")
                End If
            Else
                Throw New Exception("Error: Curve with length=0 (&h" & Hex(Curve.Handle.Value) & ")")
            End If
        End Sub

        Public Sub New(ByRef VertexColl As BulgeVertexCollection, ByVal isClosed As Boolean)
            ' Fewer than three vertices cannot form a polygon ring, so the collection is rejected
            ' before any geometry is built.
            If VertexColl IsNot Nothing AndAlso VertexColl.Count > 2 Then
                ' A temporary polyline, never added to a database and disposed by Using, is built
                ' only so its bulged segments can be measured and segmented like any other curve.
                Using PlSeg As New Teigha.DatabaseServices.Polyline
                    Dim i As Integer = 0
                    For Each V As BulgeVertex In VertexColl
                        PlSeg.AddVertexAt(i, V.Vertex, V.Bulge, 0, 0)
                        i += 1
                    Next
                    If isClosed Then PlSeg.Closed = True
                    If PlSeg.GetDistanceAtParameter(PlSeg.EndParam) > TORTERIOGisGlobals.Tolerance Then
                        Dim CurvePnts As Point3dCollection = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(PlSeg, TORTERIOGisGlobals.ToleranceCurveSegChord, TORTERIOGisGlobals.Tolerance)
                        ' If the helper yields fewer than two points, this constructor adds
                        ' nothing and the item stays empty without an exception.
                        If CurvePnts IsNot Nothing AndAlso CurvePnts.Count > 1 Then
                            For Each Pnt As Point3d In CurvePnts
                                pPolylineItem.Add(New GisPoint(Pnt))
                            Next
                            If isClosed AndAlso CurvePnts(0).DistanceTo(CurvePnts(CurvePnts.Count - 1)) > TORTERIOGisGlobals.Tolerance Then
                                pPolylineItem.Add(New GisPoint(CurvePnts(0)))
                            End If
                        End If
                    Else
                        Throw New Exception(Exception_GeomExport_CurveHas0Length)
                    End If
                End Using
            Else
                Throw New Exception("Error: Number of points less than 3, which is the minimum for polygons")
            End If
        End Sub

        Public Property Vertices() As List(Of GisPoint)
            Get
                Return pPolylineItem
            End Get
            Set(ByVal value As List(Of GisPoint))
                pPolylineItem = value
            End Set
        End Property

        Public Function getAsPointD() As EGIS.ShapeFileLib.PointD()
            ' One PointD per vertex in stored order; only X and Y are exported.
            Dim V(pPolylineItem.Count - 1) As EGIS.ShapeFileLib.PointD
            Dim i As Integer = 0
            For Each PntItm As GisPoint In pPolylineItem
                V(i) = PntItm.Pnt2D
                i += 1
            Next
            Return V
        End Function

        Public Function getAsPolyline2D(ByRef TrAct As Transaction, ByRef ModSP As BlockTableRecord) As Polyline
            Dim Pl2 As Polyline = Nothing

            ' All vertices except the last are added first; the last is then added only if it lies
            ' farther than tolerance from the first, otherwise the polyline is flagged Closed
            ' instead. Example: a square stored as 5 points whose last equals the first gives 4
            ' vertices and Closed=True; the same square stored as 4 points gives 4 vertices and
            ' Closed=False.
            If Me.pPolylineItem IsNot Nothing AndAlso Me.pPolylineItem.Count > 0 Then
                Pl2 = New Polyline
                For i As Integer = 0 To Me.pPolylineItem.Count - 2
                    Dim Pnt As GisPoint = pPolylineItem(i)
                    Pl2.AddVertexAt(i, New Point2d(Pnt.X, Pnt.Y), 0, 0, 0)
                Next
                Dim Pnt1 As GisPoint = pPolylineItem(0)
                Dim PntX As GisPoint = pPolylineItem(pPolylineItem.Count - 1)
                If Pnt1.getDistance2D(PntX) > TORTERIOGisGlobals.Tolerance Then
                    Pl2.AddVertexAt(Pl2.NumberOfVertices, New Point2d(PntX.X, PntX.Y), 0, 0, 0)
                    Pl2.Closed = False
                Else
                    Pl2.Closed = True
                End If
                ' The polyline goes into the database only when both the block record and the
                ' transaction are supplied; with either one Nothing it stays in memory, which
                ' getCentroidPosition relies on.
                If ModSP IsNot Nothing AndAlso TrAct IsNot Nothing Then
                    ModSP.AppendEntity(Pl2)
                    TrAct.AddNewlyCreatedDBObject(Pl2, True)
                End If
            End If
            Return Pl2
        End Function

        Public Function getAsPolyline3D(ByRef TrAct As Transaction, ByRef ModSP As BlockTableRecord) As Polyline3d
            Dim Pl3 As Polyline3d = Nothing

            ' Unlike the 2D version, both the transaction and the block record are required here,
            ' since the polyline is appended and registered before any vertex.
            If Me.pPolylineItem IsNot Nothing AndAlso Me.pPolylineItem.Count > 0 Then
                Pl3 = New Polyline3d
                ModSP.AppendEntity(Pl3)
                TrAct.AddNewlyCreatedDBObject(Pl3, True)
                ' Each vertex is appended to the polyline already in the database and then
                ' registered with the same transaction; the closing test below uses 3D distance,
                ' so a ring whose ends differ only in Z stays open.
                For i As Integer = 0 To Me.pPolylineItem.Count - 2
                    Dim Pnt As GisPoint = pPolylineItem(i)
                    Dim PlV3d As New PolylineVertex3d(New Point3d(Pnt.X, Pnt.Y, Pnt.Z))
                    Pl3.AppendVertex(PlV3d)
                    TrAct.AddNewlyCreatedDBObject(PlV3d, True)
                Next
                Dim Pnt1 As GisPoint = pPolylineItem(0)
                Dim PntX As GisPoint = pPolylineItem(pPolylineItem.Count - 1)
                If Pnt1.getDistance3D(PntX) > TORTERIOGisGlobals.Tolerance Then
                    Dim PlV3d As New PolylineVertex3d(New Point3d(PntX.X, PntX.Y, PntX.Z))
                    Pl3.AppendVertex(PlV3d)
                    TrAct.AddNewlyCreatedDBObject(PlV3d, True)
                    Pl3.Closed = False
                Else
                    Pl3.Closed = True
                End If
            End If
            Return Pl3
        End Function

        Public Function getAsPoint2DColl() As Point2dCollection
            Dim Coll As New Point2dCollection
            For Each Pnt As GisPoint In pPolylineItem
                Coll.Add(New Point2d(Pnt.X, Pnt.Y))
            Next
            Return Coll
        End Function

        ''' <summary>
        ''' All bulges are 0, so every segment comes out straight; arcs were already turned into
        ''' chords when the item was built.
        ''' </summary>
        Public Function getAsBulgeVertexColl() As BulgeVertexCollection
            Dim Coll As New BulgeVertexCollection
            For Each Pnt As GisPoint In pPolylineItem
                Coll.Add(New BulgeVertex(New Point2d(Pnt.X, Pnt.Y), 0))
            Next
            Return Coll
        End Function

        ''' <summary>
        ''' Signed shoelace sum over consecutive vertex pairs divided by -2, so counter-clockwise
        ''' rings (with Y up) give negative values. Example: (0,0),(1,0),(1,1),(0,1),(0,0) sums
        ''' 0+1+1+0 = 2, giving Area = -1. No closing pair from last to first is added, so the value
        ''' is the true area only when the ring repeats its first point.
        ''' </summary>
        Public ReadOnly Property Area() As Double
            Get
                If Me.pArea_CacheValid = False Then
                    Me.pArea = 0
                    For i As Integer = 1 To pPolylineItem.Count - 1
                        Dim i1 As Integer = i - 1
                        Me.pArea += (pPolylineItem(i1).X * pPolylineItem(i).Y) - (pPolylineItem(i).X * pPolylineItem(i1).Y)
                    Next
                    Me.pArea /= -2
                    ' The cache is marked valid only for a nonzero result, so zero-area or empty
                    ' items are recomputed on every read.
                    Me.pArea_CacheValid = (Me.pArea <> 0)
                End If
                Return pArea
            End Get
        End Property

        Public ReadOnly Property Extents2D() As Teigha.DatabaseServices.Extents2d
            Get
                If pExtents2D_isValid = False Then
                    Dim minX As Double = Double.MaxValue
                    Dim minY As Double = Double.MaxValue
                    Dim maxX As Double = Double.MinValue
                    Dim maxY As Double = Double.MinValue
                    For Each PltItm As GisPoint In pPolylineItem
                        If PltItm.X < minX Then minX = PltItm.X
                        If PltItm.Y < minY Then minY = PltItm.Y
                        If PltItm.X > maxX Then maxX = PltItm.X
                        If PltItm.Y > maxY Then maxY = PltItm.Y
                    Next
                    If minX < Double.MaxValue AndAlso minY < Double.MaxValue AndAlso maxX > Double.MinValue AndAlso maxY > Double.MinValue Then
                        pExtents2D = New Extents2d(minX, minY, maxX, maxY)
                        pExtents2D_isValid = True
                    Else
                        Throw New Exception(Exception_Geom_InvalidExtents)
                    End If
                End If
                Return pExtents2D
            End Get
        End Property

        ''' <summary>
        ''' Island means negative Area, that is counter-clockwise with Y up by the sign rule of
        ''' Area.
        ''' </summary>
        Public ReadOnly Property isIsland() As Boolean
            Get
                Return Me.Area < 0
            End Get
        End Property

        '' *** Based on the Winding Number algorithm ***
        Public Function isPointInside(ByVal Pnt As GisPoint) As Boolean
            Dim isInside As Boolean = False
            ' Bounding-box pre-check with strict comparisons, so a point exactly on the box
            ' border, and therefore on some boundary edges, is reported outside without running
            ' the winding test.
            If Pnt.X > Me.Extents2D.MinPoint.X AndAlso
                Pnt.Y > Me.Extents2D.MinPoint.Y AndAlso
                Pnt.X < Me.Extents2D.MaxPoint.X AndAlso
                Pnt.Y < Me.Extents2D.MaxPoint.Y Then
                Dim PolAngle As Double = 0
                Dim AngleDifNorm As Double = 0
                ' Walks the ring summing the signed angle each edge sweeps as seen from the test
                ' point; AngleNow and AngleLast slide along the vertices so each angle is computed
                ' once.
                Dim AngleFirst As Double = TORTERIOGisGlobals.AngleFromXAxis(Pnt, Me.pPolylineItem(0))
                Dim AngleLast As Double = AngleFirst
                Dim AngleNow As Double
                For i As Integer = 0 To Me.pPolylineItem.Count - 2
                    AngleNow = AngleLast
                    AngleLast = TORTERIOGisGlobals.AngleFromXAxis(Pnt, Me.pPolylineItem(i + 1))
                    AngleDifNorm = AngleLast - AngleNow
                    ' Brings each angle step into the range from -PI (exclusive) to PI, so a step
                    ' crossing the angle seam counts as the short turn, not a near full turn.
                    If AngleDifNorm <= TORTERIOGisGlobals.PINeg Then
                        AngleDifNorm += TORTERIOGisGlobals.PI2
                    ElseIf AngleDifNorm > TORTERIOGisGlobals.PI Then
                        AngleDifNorm += TORTERIOGisGlobals.PI2Neg
                    End If
                    PolAngle += AngleDifNorm
                Next
                ' Adds the closing step from the last vertex back to the first; for a ring that
                ' repeats its first point this step is zero.
                AngleDifNorm = AngleFirst - AngleLast
                If AngleDifNorm <= TORTERIOGisGlobals.PINeg Then
                    AngleDifNorm += TORTERIOGisGlobals.PI2
                ElseIf AngleDifNorm > TORTERIOGisGlobals.PI Then
                    AngleDifNorm -= TORTERIOGisGlobals.PI2
                End If
                PolAngle += AngleDifNorm
                ' Dividing by PI makes one full turn read as 2. Example: a point inside a square
                ' sweeps 2*PI in total, giving 2, and the mod-2 test reports inside; a point
                ' outside sweeps 0 and is reported outside. An odd result such as 1, possible only
                ' for point-on-edge cases, is reported outside.
                PolAngle /= TORTERIOGisGlobals.PI
                If Math.Abs(PolAngle) < 0.0001 Then
                    isInside = False
                ElseIf (Math.Abs(Math.Round(PolAngle, 6)) Mod 2) < 0.0001 Then
                    isInside = True
                Else
                    isInside = False
                End If
            End If
            Return isInside
        End Function

        ''' <summary>
        ''' Reversing flips the sign of Area, so the area cache is cleared; the extents stay valid
        ''' because the vertex set is unchanged.
        ''' </summary>
        Public Sub reverseVertexOrder()
            If pPolylineItem IsNot Nothing AndAlso pPolylineItem.Count > 0 Then
                Me.pPolylineItem.Reverse()
                Me.pArea_CacheValid = False
                Me.pArea = 0
            End If
        End Sub
    End Class

    '** Note: Need to reverse edges of Outlines, if clock-wise **
    '** Note: Need to reverse edges of Islands, if counter clock-wise **
    Public Class GisPolygon
        Inherits GisGeomBase
        ''' <summary>
        ''' Polygon held as outline rings with positive Area and island rings with negative Area;
        ''' every constructor except the one taking a collection of PointD arrays enforces those
        ''' signs by reversing rings. pMPoly caches an MPolygon form, and pExtents2D is computed
        ''' from the outlines only.
        ''' </summary>
        Private pOutlines As List(Of GisPolylineItem) = Nothing
        Private pIslands As List(Of GisPolylineItem) = Nothing
        Private pCentroid As GisPoint = Nothing
        Private pMPoly As MPolygon = Nothing
        Private pExtents2D As Teigha.DatabaseServices.Extents2d
        Private pExtents2D_isValid As Boolean = False

        Public Sub New(ByVal Outline As GisPolylineItem)
            MyBase.New(False, False)
            pOutlines = New List(Of GisPolylineItem)
            ' Outlines are forced to a positive Area; the passed item itself is reversed, so the
            ' caller sees the change.
            If Outline.Area < 0 Then
                Outline.reverseVertexOrder()
            End If
            pOutlines.Add(Outline)
        End Sub

        ''' <summary>
        ''' Islands are forced to a negative Area, again by reversing the caller's items in place; a
        ''' Nothing island list leaves an empty list, not Nothing.
        ''' </summary>
        Public Sub New(ByVal Outline As GisPolylineItem, ByVal Islands As List(Of GisPolylineItem))
            MyBase.New(False, False)
            pOutlines = New List(Of GisPolylineItem)
            If Outline.Area < 0 Then
                Outline.reverseVertexOrder()
            End If
            pOutlines.Add(Outline)

            pIslands = New List(Of GisPolylineItem)
            If Islands IsNot Nothing Then
                For Each Poly As GisPolylineItem In Islands
                    If Poly.Area > 0 Then Poly.reverseVertexOrder()
                Next
                pIslands.AddRange(Islands)
            End If
        End Sub

        Public Sub New(ByVal OutlinePnts As EGIS.ShapeFileLib.PointD())
            MyBase.New(False, False)
            pOutlines = New List(Of GisPolylineItem)
            Dim Poly As New GisPolylineItem(OutlinePnts)
            If Poly.Area < 0 Then
                Poly.reverseVertexOrder()
            End If
            pOutlines.Add(Poly)
        End Sub

        ''' <summary>
        ''' Rings are sorted by sign alone: negative Area goes to islands and everything else to
        ''' outlines, with no reversing. Both lists always exist afterwards.
        ''' </summary>
        Public Sub New(ByVal Polylines As System.Collections.ObjectModel.ReadOnlyCollection(Of EGIS.ShapeFileLib.PointD()))
            MyBase.New(False, False)
            pOutlines = New List(Of GisPolylineItem)
            pIslands = New List(Of GisPolylineItem)
            For Each Polyline As EGIS.ShapeFileLib.PointD() In Polylines
                Dim Poly As New GisPolylineItem(Polyline)
                If Poly.isIsland = False Then
                    pOutlines.Add(Poly)
                Else
                    pIslands.Add(Poly)
                End If
            Next
        End Sub

        ''' <summary>
        ''' For an MPolygon entity pMPoly ends up as the passed object itself, whereas the MPolygon
        ''' constructor stores a clone.
        ''' </summary>
        Public Sub New(ByRef Ent As Entity)
            MyBase.New(False, False)
            ' Any other entity type, and a hatch that cannot be converted (reported), leaves the
            ' outline and island lists Nothing, and members that iterate them then fail.
            If TypeOf Ent Is MPolygon Then
                convertFromMPoly(CType(Ent, MPolygon))
            ElseIf TypeOf Ent Is Hatch Then
                convertFromHatch(CType(Ent, Hatch))
            ElseIf TypeOf Ent Is Curve Then
                convertFromCurve(CType(Ent, Curve))
            End If
        End Sub

        Public Sub New(ByRef Curve As Curve)
            MyBase.New(False, False)
            convertFromCurve(Curve)
        End Sub

        Public Sub New(ByRef MPolyObj As MPolygon)
            MyBase.New(False, False)
            convertFromMPoly(MPolyObj)
            ' Replaces the reference set by convertFromMPoly with a clone, so getAsMPolygon
            ' returns an object independent of the input MPolygon.
            Me.pMPoly = CType(MPolyObj.Clone, MPolygon)
        End Sub

        ''' <summary>
        ''' Built once and cached in pMPoly; when the polygon came from an MPolygon that object is
        ''' returned instead. Building it also sets ring orientation in place: the first outline
        ''' positive, later outlines and all islands negative, each appended as a loop of straight
        ''' segments.
        ''' </summary>
        Public Function getAsMPolygon() As MPolygon
            If Me.pMPoly Is Nothing AndAlso Me.pOutlines IsNot Nothing Then
                Dim MPoly As New MPolygon()
                Dim firstPoly As Boolean = True
                For Each Poly As GisPolylineItem In Me.pOutlines
                    If firstPoly AndAlso Poly.Area < 0 Then Poly.reverseVertexOrder()
                    If firstPoly = False AndAlso Poly.Area > 0 Then Poly.reverseVertexOrder()
                    MPoly.AppendMPolygonLoop(Poly.getAsBulgeVertexColl, True, TORTERIOGisGlobals.Tolerance)
                    firstPoly = False
                Next
                If Me.pIslands IsNot Nothing Then
                    For Each Poly As GisPolylineItem In Me.pIslands
                        If Poly.Area > 0 Then Poly.reverseVertexOrder()
                        MPoly.AppendMPolygonLoop(Poly.getAsBulgeVertexColl, True, TORTERIOGisGlobals.Tolerance)
                    Next
                End If
                Me.pMPoly = MPoly
            End If
            Return Me.pMPoly
        End Function

        Public Function getOutline(ByRef TrAct As Transaction, ByRef ModSP As BlockTableRecord) As Polyline
            Dim Outline As Polyline = Nothing
            ' The outline polyline is only defined for exactly one outline; multi-outline polygons
            ' and those whose outline list was never set throw here.
            If Me.pOutlines IsNot Nothing AndAlso Me.pOutlines.Count = 1 Then
                Outline = Me.pOutlines(0).getAsPolyline2D(TrAct, ModSP)
            Else
                Throw New Exception("Invalid polygon outlines (0 outlines, or more than one outline)")
            End If
            Return Outline
        End Function

        Public ReadOnly Property Extents2D() As Teigha.DatabaseServices.Extents2d
            Get
                If pExtents2D_isValid = False Then
                    Dim minX As Double = Double.MaxValue
                    Dim minY As Double = Double.MaxValue
                    Dim maxX As Double = Double.MinValue
                    Dim maxY As Double = Double.MinValue
                    For Each Poly As GisPolylineItem In pOutlines
                        Dim Ext As Teigha.DatabaseServices.Extents2d = Poly.Extents2D
                        If Ext.MinPoint.X < minX Then minX = Ext.MinPoint.X
                        If Ext.MinPoint.Y < minY Then minY = Ext.MinPoint.Y
                        If Ext.MaxPoint.X > maxX Then maxX = Ext.MaxPoint.X
                        If Ext.MaxPoint.Y > maxY Then maxY = Ext.MaxPoint.Y
                    Next
                    If minX < Double.MaxValue AndAlso minY < Double.MaxValue AndAlso maxX > Double.MinValue AndAlso maxY > Double.MinValue Then
                        pExtents2D = New Extents2d(minX, minY, maxX, maxY)
                        pExtents2D_isValid = True
                    Else
                        Throw New Exception(Exception_Geom_InvalidExtents)
                    End If
                End If
                Return pExtents2D
            End Get
        End Property

        Public Function isPointInside(ByVal Pnt As GisPoint) As Boolean
            Dim retVal As Boolean = False
            ' A hit in any outline makes the result True, then a hit in any island turns it back
            ' to False, so points in holes are outside.
            For Each Poly As GisPolylineItem In Me.pOutlines
                If Poly.isPointInside(Pnt) Then
                    retVal = True
                    Exit For
                End If
            Next
            If Me.pIslands IsNot Nothing Then
                For Each Poly As GisPolylineItem In Me.pIslands
                    If Poly.isPointInside(Pnt) Then
                        retVal = False ' inside an island
                        Exit For
                    End If
                Next
            End If
            Return retVal
        End Function

        Public Function isPointInside(ByVal Pnt As Point2d) As Boolean
            Return Me.isPointInside(New GisPoint(Pnt.X, Pnt.Y))
        End Function

        Public Function isPointInside(ByVal Pnt As Point3d) As Boolean
            Return Me.isPointInside(New GisPoint(Pnt.X, Pnt.Y))
        End Function

        ''' <summary>
        ''' Finds a point guaranteed to lie inside the polygon for labelling or placement, not the
        ''' area-weighted centroid. A diagonal through the extents is intersected with the outline,
        ''' and the chord between the outermost intersections is searched by halving for an inside
        ''' point.
        ''' </summary>
        Public Function getCentroidPosition() As Point2d
            Dim Pnt As New Point2d
            Dim Found As Boolean = False
            Dim Ext As Extents2d = Extents2D

            ' The diagonal runs one drawing unit beyond the extents at both ends so the outline
            ' cannot touch its endpoints.
            Dim Pnt1 As New Point3d(Ext.MinPoint.X - 1, Ext.MinPoint.Y - 1, 0)
            Dim Pnt2 As New Point3d(Ext.MaxPoint.X + 1, Ext.MaxPoint.Y + 1, 0)
            Dim Ln As New Line(Pnt1, Pnt2)
            Dim Pnts As Point3dCollection = Nothing
            Try
                Dim AcTr As Teigha.DatabaseServices.Transaction = Nothing
                Dim ModSp As Teigha.DatabaseServices.BlockTableRecord = Nothing
                ' Passing Nothing for the transaction and block record keeps the outline polyline
                ' in memory only; getOutline throws for multiple outlines, which the catch below
                ' reports.
                Dim Pl As Polyline = Me.getOutline(AcTr, ModSp)

                Pnts = New Point3dCollection
                Ln.IntersectWith(Pl, Teigha.DatabaseServices.Intersect.OnBothOperands, Pnts, IntPtr.Zero, IntPtr.Zero)
                If Pnts IsNot Nothing AndAlso Pnts.Count >= 2 Then
                Else
                    ' When the first diagonal meets the outline fewer than two times, the opposite
                    ' diagonal is tried; Pnt1 is reassigned so the distance sorting below measures
                    ' from the start of the diagonal actually used.
                    Pnt1 = New Point3d(Ext.MinPoint.X - 1, Ext.MaxPoint.Y + 1, 0)
                    Pnt2 = New Point3d(Ext.MaxPoint.X + 1, Ext.MinPoint.Y - 1, 0)
                    Ln = New Line(Pnt1, Pnt2)
                    Ln.IntersectWith(Pl, Teigha.DatabaseServices.Intersect.OnBothOperands, Pnts, IntPtr.Zero, IntPtr.Zero)
                End If
            Catch ex As Exception
                MessageAdd2("Error: Polygon not valid (multile outlines?)", ex, MsgTypes.Undefined, False, Nothing)
            End Try
            If Pnts Is Nothing OrElse Pnts.Count < 2 Then
                MessageAdd2("Error: Centroid of Polygon not valid", Nothing, MsgTypes.Undefined, False, Nothing)
            Else
                Dim minDist As Double = Double.MaxValue
                Dim maxDist As Double = Double.MinValue
                Dim Pnt1_t As Point3d
                Dim Pnt2_t As Point3d
                ' Picks the intersection nearest to and the one farthest from the diagonal's
                ' start, giving the longest chord through the outline along that diagonal.
                For Each PntItm As Point3d In Pnts
                    Dim dist As Double = Pnt1.DistanceTo(PntItm)
                    If dist < minDist Then
                        Pnt1_t = PntItm
                        minDist = dist
                    End If
                    If dist > maxDist Then
                        Pnt2_t = PntItm
                        maxDist = dist
                    End If
                Next

                Dim Ln2 As New Line(Pnt1_t, Pnt2_t)
                ' Tries the chord midpoint, then points nearer its start at L/2, L/4 and so on.
                ' Example: for a chord of length 8, distances 4, 2, 1, 0.5 are tried until one is
                ' inside or the step falls to 100 times the tolerance.
                Dim L_t As Double = Ln2.Length / 2
                While Found = False AndAlso L_t > TORTERIOGisGlobals.Tolerance * 100
                    Dim Pnt3 As Point3d = Ln2.GetPointAtDist(L_t)
                    If isPointInside(Pnt3) Then
                        Pnt = New Point2d(Pnt3.X, Pnt3.Y)
                        Found = True
                    Else
                        L_t /= 2
                    End If
                End While
                ' Second pass mirrors the first from the chord's far end: for length 8 the
                ' distances tried are 4, 6, 7, 7.5 and so on.
                If Found = False Then
                    L_t = Ln2.Length / 2
                    Dim L2_t As Double = Ln2.Length
                    While Found = False AndAlso L_t > TORTERIOGisGlobals.Tolerance * 100
                        Dim Pnt3 As Point3d = Ln2.GetPointAtDist(L2_t - L_t)
                        If isPointInside(Pnt3) Then
                            Pnt = New Point2d(Pnt3.X, Pnt3.Y)
                            Found = True
                        Else
                            L_t /= 2
                        End If
                    End While
                End If
            End If
            If Found = False Then
                MessageAdd2("Error: Centroid of Polygon not valid", Nothing, MsgTypes.Undefined, False, Nothing)
            End If

            ' When no inside point is found the result is the default Point2d at the origin, after
            ' an error message has been added.
            Return Pnt
        End Function

        ''' <summary>
        ''' A single curve becomes the one outline, forced to a positive Area, with an empty island
        ''' list.
        ''' </summary>
        Private Sub convertFromCurve(ByRef Curve As Curve)
            pOutlines = New List(Of GisPolylineItem)
            pIslands = New List(Of GisPolylineItem)
            Dim Poly As New GisPolylineItem(Curve)
            If Poly.Area < 0 Then
                Poly.reverseVertexOrder()
            End If
            pOutlines.Add(Poly)
        End Sub

        ''' <summary>
        ''' Loop 0 is taken as the outline and every later loop as an island; each loop must have at
        ''' least three vertices or the GisPolylineItem constructor throws. pMPoly is set to the
        ''' input so getAsMPolygon can return it without rebuilding.
        ''' </summary>
        Private Sub convertFromMPoly(ByRef MPolyObj As MPolygon)
            Me.pMPoly = MPolyObj
            Me.pOutlines = New List(Of GisPolylineItem)
            Dim VertColl As BulgeVertexCollection = MPolyObj.GetMPolygonLoopAt(0)
            Dim Poly As New GisPolylineItem(VertColl, True)
            If Poly.Area < 0 Then
                Poly.reverseVertexOrder()
            End If
            Me.pOutlines.Add(Poly)
            Me.pIslands = New List(Of GisPolylineItem)
            If MPolyObj.NumMPolygonLoops > 1 Then
                For i As Integer = 1 To MPolyObj.NumMPolygonLoops - 1
                    VertColl = MPolyObj.GetMPolygonLoopAt(i)
                    Dim Poly2 As New GisPolylineItem(VertColl, True)
                    If Poly2.Area > 0 Then
                        Poly2.reverseVertexOrder()
                    End If
                    Me.pIslands.Add(Poly2)
                Next
            End If
        End Sub

        Private Sub convertFromHatch(ByRef HatchObj As Hatch)
            ' hatchToMPolygon reports its own failures and returns Nothing, in which case the
            ' outline and island lists are left unset.
            Dim MPolyObj As MPolygon = hatchToMPolygon(HatchObj)
            If MPolyObj IsNot Nothing Then convertFromMPoly(MPolyObj)
        End Sub

        Public ReadOnly Property PolygonOutLines() As List(Of GisPolylineItem)
            Get
                Return pOutlines
            End Get
        End Property

        Public ReadOnly Property PolygonIslands() As List(Of GisPolylineItem)
            Get
                Return pIslands
            End Get
        End Property

        ''' <summary>
        ''' Not cached; summed on every read, so it reflects later reversals and edits of the rings.
        ''' </summary>
        Public ReadOnly Property Area() As Double
            Get
                Dim Value As Double = 0
                If Me.pOutlines IsNot Nothing Then
                    For Each Poly As GisPolylineItem In Me.pOutlines
                        Value += Poly.Area
                    Next
                End If
                If Me.pIslands IsNot Nothing Then
                    ' Islands are held counter-clockwise, so their negative areas are added.
                    For Each Poly As GisPolylineItem In Me.pIslands
                        Value += Poly.Area
                    Next
                End If
                Return Value
            End Get
        End Property

        Public Overrides Function getGeomAsExternalStructure1() As PointD()
            Throw New NotImplementedException
        End Function

        Public Overrides Function getGeomAsExternalStructure2() As System.Collections.ObjectModel.ReadOnlyCollection(Of PointD())
            Dim AllPnts As New List(Of PointD())
            ' Outlines come first, then islands, each as one PointD array; consumers can tell them
            ' apart only by ring orientation.
            For Each Polyline As GisPolylineItem In pOutlines
                AllPnts.Add(Polyline.getAsPointD)
            Next
            If pIslands IsNot Nothing Then
                For Each Polyline As GisPolylineItem In pIslands
                    AllPnts.Add(Polyline.getAsPointD)
                Next
            End If
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of PointD())(AllPnts)
        End Function

        ''' <summary>
        ''' Rebuilds a hatch's boundary as an MPolygon with the hatch's elevation, normal and layer.
        ''' Polyline loops are copied as bulge vertices; other loops are assembled from their 2D
        ''' edges, turned into 3D curves on the hatch plane and segmented into points. Any exception
        ''' is reported and yields Nothing.
        ''' </summary>
        Public Shared Function hatchToMPolygon(ByRef HatchObj As Hatch) As MPolygon
            Dim MPoly As MPolygon = Nothing
            Try
                Dim Elev As Double = HatchObj.Elevation
                Dim PlaneBase As Teigha.Geometry.Plane = HatchObj.GetPlane
                MPoly = New MPolygon
                MPoly.Elevation = Elev
                MPoly.Normal = HatchObj.Normal
                MPoly.Layer = HatchObj.Layer
                For i As Integer = 0 To HatchObj.NumberOfLoops - 1
                    Dim Loop1 As HatchLoop = HatchObj.GetLoopAt(i)
                    If Loop1.IsPolyline Then
                        ' A polyline loop is appended as it is, bulges included; if its vertex
                        ' collection is Nothing the whole conversion returns Nothing.
                        Dim VC As BulgeVertexCollection = HatchObj.GetLoopAt(i).Polyline
                        If VC IsNot Nothing Then
                            MPoly.AppendMPolygonLoop(VC, True, 0.00001)
                        Else
                            MPoly = Nothing
                            Exit For
                        End If
                    Else
                        ' Points from all edges of this loop are gathered in edge order into one
                        ' ring.
                        Dim Pnts3d As New Point3dCollection
                        For Each LoopEnt_Curve As Teigha.Geometry.Curve2d In Loop1.Curves
                            '' *** Create ***
                            Dim Clockwise As Boolean = False
                            Dim Ent As Curve = Nothing
                            If TypeOf LoopEnt_Curve Is LineSegment2d Then
                                ' Point3d(Plane, Point2d) places the 2D edge coordinates on the
                                ' hatch plane, so the temporary curves lie where the hatch does.
                                Ent = New Line(New Point3d(PlaneBase, LoopEnt_Curve.StartPoint), New Point3d(PlaneBase, LoopEnt_Curve.EndPoint))
                            ElseIf TypeOf LoopEnt_Curve Is CircularArc2d Then
                                Dim Arc_s As CircularArc2d = CType(LoopEnt_Curve, CircularArc2d)
                                ' Start and end angles within 1e-6 of each other are taken as a
                                ' full circle.
                                If Math.Abs(Arc_s.StartAngle - Arc_s.EndAngle) < 0.000001 Then
                                    Ent = New Circle(New Point3d(PlaneBase, Arc_s.Center), PlaneBase.Normal, Arc_s.Radius)
                                Else
                                    If Arc_s.StartPoint.Y >= 337811 AndAlso Arc_s.StartPoint.Y <= 337905 OrElse
                                      Arc_s.EndPoint.Y >= 337811 AndAlso Arc_s.EndPoint.Y <= 337905 Then
                                        Debug.Print("should not occur")
                                    Else
                                        Debug.Print("should go this way")
                                    End If
                                    ' Angle of the arc's reference vector within the plane, added
                                    ' to the arc angles so they are measured from the plane's X
                                    ' axis as Arc expects.
                                    Dim AnglDiff As Double = New Vector3d(PlaneBase, Arc_s.ReferenceVector).AngleOnPlane(PlaneBase)
                                    ' Arc always runs counter-clockwise, so a clockwise edge is
                                    ' built from mirrored angles (2*PI minus end, 2*PI minus
                                    ' start) and flagged; its segmented points are reversed below
                                    ' to restore the edge's direction in the loop.
                                    If Arc_s.IsClockWise Then
                                        Ent = New Arc(New Point3d(PlaneBase, Arc_s.Center), Arc_s.Radius, TORTERIOGisGlobals.PI2 - Arc_s.EndAngle + AnglDiff, TORTERIOGisGlobals.PI2 - Arc_s.StartAngle + AnglDiff)
                                        Clockwise = True
                                    Else
                                        Ent = New Arc(New Point3d(PlaneBase, Arc_s.Center), Arc_s.Radius, Arc_s.StartAngle + AnglDiff, Arc_s.EndAngle + AnglDiff)
                                    End If
                                    If CType(Ent, Arc).StartPoint.Y >= 337811 AndAlso CType(Ent, Arc).StartPoint.Y <= 337905 OrElse
                                      CType(Ent, Arc).EndPoint.Y >= 337811 AndAlso CType(Ent, Arc).EndPoint.Y <= 337905 Then
                                        Debug.Print("should not occur")
                                    Else
                                        Debug.Print("should go this way")
                                    End If
                                End If
                            ElseIf TypeOf LoopEnt_Curve Is EllipticalArc2d Then
                                Dim EllSeg_s As EllipticalArc2d = CType(LoopEnt_Curve, EllipticalArc2d)
                                ' The major axis direction is scaled by the major radius to give
                                ' the Ellipse's major-axis vector, and the radius ratio becomes
                                ' its minor-to-major ratio.
                                Ent = New Ellipse(New Point3d(PlaneBase, EllSeg_s.Center), PlaneBase.Normal, New Vector3d(PlaneBase, EllSeg_s.MajorAxis) * EllSeg_s.MajorRadius,
                                                  EllSeg_s.MinorRadius / EllSeg_s.MajorRadius, EllSeg_s.StartAngle, EllSeg_s.EndAngle)
                            ElseIf TypeOf LoopEnt_Curve Is NurbCurve2d Then
                                Dim Nurbs As NurbCurve2d = CType(LoopEnt_Curve, NurbCurve2d)
                                ' A spline with fit data is rebuilt from its fit points and end
                                ' tangents; otherwise it is rebuilt from control points, knots and
                                ' weights.
                                If Nurbs.HasFitData Then
                                    Dim Pnts1 As New Point3dCollection
                                    For Each Pnt1 As Point2d In Nurbs.FitData.FitPoints
                                        Pnts1.Add(New Point3d(PlaneBase, Pnt1))
                                    Next
                                    Ent = New Spline(Pnts1, New Vector3d(PlaneBase, Nurbs.FitData.StartTangent), New Vector3d(PlaneBase, Nurbs.FitData.EndTangent), Nurbs.FitData.Degree, Nurbs.FitData.FitTolerance.EqualPoint)
                                Else
                                    Dim Pnts1 As New Point3dCollection
                                    For Each NPnt As Point2d In Nurbs.DefinitionData.ControlPoints
                                        Pnts1.Add(New Point3d(PlaneBase, NPnt))
                                    Next
                                    Dim Knots1 As New Teigha.Geometry.DoubleCollection
                                    For Each Knot As Double In Nurbs.DefinitionData.Knots
                                        Knots1.Add(Knot)
                                    Next
                                    Dim Period As Double = 0
                                    ' IsPeriodic fills Period as an output, but only its Boolean
                                    ' result is passed to the Spline.
                                    Ent = New Spline(Nurbs.DefinitionData.Degree, Nurbs.DefinitionData.Rational, Nurbs.IsClosed, Nurbs.IsPeriodic(Period), Pnts1, Knots1, Nurbs.DefinitionData.Weights, Nurbs.DefinitionData.Knots.Tolerance, Nurbs.DefinitionData.Knots.Tolerance)
                                End If
                            Else
                                Debug.Print("should not occur")
                            End If
                            If Ent IsNot Nothing Then
                                If Ent.StartPoint.Y >= 337811 AndAlso Ent.StartPoint.Y <= 337905 OrElse
                                    Ent.EndPoint.Y >= 337811 AndAlso Ent.EndPoint.Y <= 337905 Then
                                    Debug.Print("should not occur")
                                Else
                                    Debug.Print("should go this way")
                                End If

                                '' *** Segment ***
                                Dim PntsC As Point3dCollection = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(Ent, TORTERIOGisGlobals.Tolerance * 100, TORTERIOGisGlobals.Tolerance)
                                Dim PntsC2 As New Point3dCollection
                                If Clockwise Then
                                    For j As Integer = PntsC.Count - 1 To 0 Step -1
                                        PntsC2.Add(PntsC(j))
                                    Next
                                    PntsC = PntsC2
                                End If

                                ' A point closer than the tolerance to the previous one is
                                ' skipped, which drops the shared endpoint between consecutive
                                ' edges.
                                For Each Pnt As Point3d In PntsC
                                    If Pnts3d.Count > 0 Then
                                        If Pnts3d(Pnts3d.Count - 1).DistanceTo(Pnt) >= TORTERIOGisGlobals.Tolerance Then
                                            Pnts3d.Add(Pnt)
                                        End If
                                    Else
                                        Pnts3d.Add(Pnt)
                                    End If
                                Next
                                ' The temporary curve was never added to a database, so it is
                                ' disposed here once its points are taken.
                                Ent.Dispose()
                            End If
                        Next
                        ' A loop that yields three points or fewer is left out silently, while the
                        ' remaining loops are still appended.
                        If Pnts3d IsNot Nothing AndAlso Pnts3d.Count > 2 Then
                            Dim VertexColl As New BulgeVertexCollection
                            For Each Pnt As Point3d In Pnts3d
                                ' Points are reduced to 2D with PlaneXY, dropping their Z; bulges
                                ' are 0 because arcs are already chords.
                                Dim Pnt2d As Point2d = Pnt.Convert2d(TORTERIOGisGeom.PlaneXY)
                                Dim BV As New BulgeVertex(Pnt2d, 0)
                                VertexColl.Add(BV)
                            Next
                            MPoly.AppendMPolygonLoop(VertexColl, True, 0.00001)
                        End If
                    End If
                Next
            Catch ex As Exception
                MessageAdd2("Error: conversion hatch to mpolygon failed (Handle &h" & Hex(HatchObj.Handle.Value) & ")", Nothing, MsgTypes.Undefined, False, Nothing)
                MPoly = Nothing
            End Try
            Return MPoly
        End Function

        ''' <summary>
        ''' Builds an MPolygon from a closed curve and copies its layer. Polylines flagged Closed
        ''' are copied by their bulge array; curves whose ends merely coincide are cloned, flagged
        ''' Closed and added as a boundary. Failures are reported and return Nothing.
        ''' </summary>
        Public Shared Function curveToMPolygon(ByRef Curve As Curve) As MPolygon
            Dim MPoly As MPolygon = Nothing
            Try
                ' EndParam must exceed 1, which rejects, for example, a single-segment polyline
                ' whose parameter runs from 0 to 1.
                If Curve IsNot Nothing AndAlso Curve.EndParam > 1 Then
                    Dim isClosed As Boolean = Curve.Closed
                    Dim isDatabasePl As Boolean = True
                    If isClosed = False Then
                        ' An unflagged curve counts as closed when its ends lie within 1e-5 of
                        ' each other; isDatabasePl False marks that case so the polyline branches
                        ' clone the curve and close the copy instead of using its bulges directly.
                        isClosed = (Curve.StartPoint.DistanceTo(Curve.EndPoint) < 0.00001)
                        isDatabasePl = False
                    End If
                    If isClosed Then
                        Try
                            ' Matched by exact type name, so subclasses and other curve types fall
                            ' to Case Else, which reports and returns Nothing.
                            Select Case Curve.GetType.Name
                                Case GetType(Polyline).Name
                                    If isDatabasePl Then
                                        Dim MPolyNew As New MPolygon
                                        MPolyNew.AppendMPolygonLoop(CType(Curve, Polyline).getBulgeArr, True, TORTERIOGisGlobals.Tolerance)
                                        MPoly = MPolyNew
                                    Else
                                        Dim CurvePl As Polyline = CType(Curve.Clone, Polyline)
                                        CurvePl.Closed = True
                                        Dim MPolyNew As New MPolygon
                                        MPolyNew.AppendLoopFromBoundary(CurvePl, True, TORTERIOGisGlobals.Tolerance)
                                        MPoly = MPolyNew
                                    End If
                                Case GetType(Polyline2d).Name
                                    If isDatabasePl Then
                                        Dim MPolyNew As New MPolygon
                                        MPolyNew.AppendMPolygonLoop(CType(Curve, Polyline2d).getBulgeArr, True, TORTERIOGisGlobals.Tolerance)
                                        MPoly = MPolyNew
                                    Else
                                        Dim CurvePl As Polyline2d = CType(Curve.Clone, Polyline2d)
                                        CurvePl.Closed = True
                                        Dim MPolyNew As New MPolygon
                                        MPolyNew.AppendLoopFromBoundary(CurvePl, True, TORTERIOGisGlobals.Tolerance)
                                        MPoly = MPolyNew
                                    End If
                                Case GetType(Polyline3d).Name
                                    Dim MPolyNew As New MPolygon
                                    Dim CurvePl As Polyline3d = CType(Curve, Polyline3d)
                                    Dim Pl2 As New Polyline
                                    Dim Pnt As Point2d
                                    ' Samples the 3D polyline at every integer parameter, projects
                                    ' each point to 2D and builds a closed lightweight polyline
                                    ' from them, so the result has straight edges at the projected
                                    ' vertices.
                                    For i As Double = 0 To CurvePl.EndParam
                                        Pnt = CurvePl.GetPointAtParameter(i).Convert2d(PlaneXY)
                                        Pl2.AddVertexAt(CInt(i), Pnt, 0, 0, 0)
                                    Next
                                    Pl2.Closed = True
                                    MPolyNew.AppendLoopFromBoundary(Pl2, True, TORTERIOGisGlobals.Tolerance)
                                    MPoly = MPolyNew
                                Case GetType(Circle).Name
                                    Dim MPolyNew As New MPolygon
                                    ' The circle is added directly as a boundary; the second
                                    ' argument here is False, unlike the polyline branches.
                                    MPolyNew.AppendLoopFromBoundary(CType(Curve, Circle), False, TORTERIOGisGlobals.Tolerance)
                                    MPoly = MPolyNew
                                Case Else
                                    MessageAdd2("Entity not supported (" & Curve.GetType.Name & ")", Nothing, MsgTypes.Undefined, False, Nothing)
                            End Select
                            If MPoly IsNot Nothing Then
                                ' Only a successfully built MPolygon takes the curve's layer.
                                MPoly.LayerId = Curve.LayerId
                            End If
                        Catch ex As Exception
                            MessageAdd2("Error: creation of MPolygon failed (Handle: &h" & Hex(Curve.Handle.Value) & ")", ex, MsgTypes.Undefined, False, Nothing)
                            MPoly = Nothing
                        End Try
                    Else
                        MessageAdd2("Error: creation of MPolygon failed/Curve not closed (&h" & Hex(Curve.Handle.Value) & ")", Nothing, MsgTypes.Undefined, False, Nothing)
                        MPoly = Nothing
                    End If
                Else
                    MessageAdd2("Error: creation of MPolygon failed (2)", Nothing, MsgTypes.Undefined, False, Nothing)
                    MPoly = Nothing
                End If
            Catch ex As Exception
                MessageAdd2("Error: creation of MPolygon failed (3)", Nothing, MsgTypes.Undefined, False, Nothing)
                MPoly = Nothing
            End Try
            Return MPoly
        End Function
    End Class

End Class
