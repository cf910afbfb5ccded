' Stand-in of the CAD program's .NET API (BricsCAD, Teigha.DatabaseServices) for this project: the
' curve entities (lines, arcs, circles, ellipses, splines, polylines) with their parameters, points
' and lengths, following the CAD API's definitions of the curve parameters.
Namespace Teigha.DatabaseServices

    Public Enum Intersect
        OnBothOperands = 0
        ExtendThis = 1
        ExtendArgument = 2
        ExtendBoth = 3
    End Enum

    Public Enum Poly2dType
        SimplePoly = 0
    End Enum

    ''' <summary>
    ''' A curve runs from StartParam to EndParam; the distance along it is measured from StartParam.
    ''' The base computes lengths numerically; lines override it exactly.
    ''' </summary>
    Public MustInherit Class Curve
        Inherits Entity
        Public Overridable Property Closed As Boolean

        Public Overridable ReadOnly Property StartParam As Double
            Get
                Return 0
            End Get
        End Property
        Public MustOverride ReadOnly Property EndParam As Double
        Public MustOverride Function GetPointAtParameter(Value As Double) As Point3d

        Public Overridable ReadOnly Property StartPoint As Point3d
            Get
                Return GetPointAtParameter(StartParam)
            End Get
        End Property
        Public Overridable ReadOnly Property EndPoint As Point3d
            Get
                Return GetPointAtParameter(EndParam)
            End Get
        End Property

        ''' <summary>Numeric: chord sums of 256 and 512 steps, extrapolated (Richardson).</summary>
        Public Overridable Function GetDistanceAtParameter(Value As Double) As Double
            Return (4 * ChordSum(Value, 512) - ChordSum(Value, 256)) / 3
        End Function
        Private Function ChordSum(Value As Double, Steps As Integer) As Double
            Dim Sum As Double = 0
            Dim Previous As Point3d = GetPointAtParameter(StartParam)
            For i As Integer = 1 To Steps
                Dim Point As Point3d = GetPointAtParameter(StartParam + (Value - StartParam) * i / Steps)
                Sum += Point.DistanceTo(Previous)
                Previous = Point
            Next
            Return Sum
        End Function
        ''' <summary>Numeric: bisection of GetDistanceAtParameter over StartParam..EndParam.</summary>
        Public Overridable Function GetParameterAtDistance(Dist As Double) As Double
            Dim Low As Double = StartParam
            Dim High As Double = EndParam
            For i As Integer = 1 To 60
                Dim Middle As Double = (Low + High) / 2
                If GetDistanceAtParameter(Middle) < Dist Then Low = Middle Else High = Middle
            Next
            Return (Low + High) / 2
        End Function
        Public Function GetPointAtDist(Dist As Double) As Point3d
            Return GetPointAtParameter(GetParameterAtDistance(Dist))
        End Function
    End Class

    ''' <summary>The parameter is the distance from the start point, 0..Length.</summary>
    Public Class Line
        Inherits Curve
        Private pStart As Point3d
        Private pEnd As Point3d

        Public Sub New(StartPoint As Point3d, EndPoint As Point3d)
            pStart = StartPoint
            pEnd = EndPoint
        End Sub
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LINE"
            End Get
        End Property
        Friend Overrides Function Describe() As String
            Return pStart.ToString & " to " & pEnd.ToString
        End Function

        Public ReadOnly Property Length As Double
            Get
                Return pStart.DistanceTo(pEnd)
            End Get
        End Property
        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return Length
            End Get
        End Property
        Public Overrides Function GetPointAtParameter(Value As Double) As Point3d
            Return If(Length = 0, pStart, pStart + (pEnd - pStart) * (Value / Length))
        End Function
        Public Overrides Function GetDistanceAtParameter(Value As Double) As Double
            Return Value
        End Function
        Public Overrides Function GetParameterAtDistance(Dist As Double) As Double
            Return Dist
        End Function

        ''' <summary>
        ''' Adds the crossings in XY of this line with a Line or a Polyline (its straight and bulge
        ''' segments); other entities add nothing. Parallel and collinear pieces add nothing either.
        ''' A point found twice (at a polyline vertex) is added once; Z is this line's.
        ''' </summary>
        Public Sub IntersectWith(EntityPointer As Entity, IntersectType As Intersect, Points As Point3dCollection, ThisGraphicSystemMarker As IntPtr, OtherGraphicSystemMarker As IntPtr)
            Dim ExtendThis As Boolean = IntersectType = Intersect.ExtendThis OrElse IntersectType = Intersect.ExtendBoth
            Dim ExtendOther As Boolean = IntersectType = Intersect.ExtendArgument OrElse IntersectType = Intersect.ExtendBoth
            Dim Found As New List(Of Double)
            If TypeOf EntityPointer Is Line Then
                Dim Other As Line = CType(EntityPointer, Line)
                CrossSegment(Other.pStart, Other.pEnd, ExtendOther, Found)
            ElseIf TypeOf EntityPointer Is Polyline Then
                Dim Path As SegmentPath = CType(EntityPointer, Polyline).Path
                Dim Segments As Integer = Path.SegmentCount(CType(EntityPointer, Polyline).Closed)
                For i As Integer = 0 To Segments - 1
                    Dim Center As Point2d, Radius, StartAngle, Sweep As Double
                    If Path.GetArc(i, Center, Radius, StartAngle, Sweep) Then
                        CrossArc(Center, Radius, StartAngle, Sweep, ExtendOther, Found)
                    Else
                        CrossSegment(Path.Points(i), Path.Points((i + 1) Mod Path.Points.Count), ExtendOther, Found)
                    End If
                Next
            End If
            Dim Added As New List(Of Point3d)
            For Each T As Double In Found
                If Not ExtendThis AndAlso (T < -0.0000000001 OrElse T > 1.0000000001) Then Continue For
                Dim Point As Point3d = pStart + (pEnd - pStart) * T
                If Added.Any(Function(P) P.DistanceTo(Point) < 0.00000001) Then Continue For
                Added.Add(Point)
                Points.Add(Point)
            Next
        End Sub
        ''' <summary>Adds the fraction along this line where it crosses the segment A-B in XY.</summary>
        Private Sub CrossSegment(A As Point3d, B As Point3d, Extend As Boolean, Found As List(Of Double))
            Dim Dx As Double = pEnd.X - pStart.X, Dy As Double = pEnd.Y - pStart.Y
            Dim Ex As Double = B.X - A.X, Ey As Double = B.Y - A.Y
            Dim Denominator As Double = Dx * Ey - Dy * Ex
            If Math.Abs(Denominator) <= 0.000000000001 * Math.Sqrt((Dx * Dx + Dy * Dy) * (Ex * Ex + Ey * Ey)) Then Return
            Dim Fx As Double = A.X - pStart.X, Fy As Double = A.Y - pStart.Y
            Dim U As Double = (Fx * Dy - Fy * Dx) / Denominator
            If Extend OrElse (U >= -0.0000000001 AndAlso U <= 1.0000000001) Then Found.Add((Fx * Ey - Fy * Ex) / Denominator)
        End Sub
        ''' <summary>Adds the fractions along this line where it crosses the arc in XY.</summary>
        Private Sub CrossArc(Center As Point2d, Radius As Double, StartAngle As Double, Sweep As Double, Extend As Boolean, Found As List(Of Double))
            Dim Dx As Double = pEnd.X - pStart.X, Dy As Double = pEnd.Y - pStart.Y
            Dim SquaredLength As Double = Dx * Dx + Dy * Dy
            If SquaredLength = 0 Then Return
            Dim Fx As Double = pStart.X - Center.X, Fy As Double = pStart.Y - Center.Y
            Dim Foot As Double = -(Fx * Dx + Fy * Dy) / SquaredLength
            Dim Gap As Double = Math.Abs(Fx * Dy - Fy * Dx) / Math.Sqrt(SquaredLength)
            If Gap > Radius * (1 + 0.000000000001) Then Return
            Dim HalfChord As Double = Math.Sqrt(Math.Max(0, Radius * Radius - Gap * Gap)) / Math.Sqrt(SquaredLength)
            For Each T As Double In If(HalfChord * Math.Sqrt(SquaredLength) < 0.0000000001 * Radius, {Foot}, {Foot - HalfChord, Foot + HalfChord})
                Dim Angle As Double = Math.Atan2(Fy + T * Dy, Fx + T * Dx)
                ' The angle from the arc's start, in the arc's direction, 0..2π.
                Dim Along As Double = (Math.Sign(Sweep) * (Angle - StartAngle)) Mod (2 * Math.PI)
                If Along < 0 Then Along += 2 * Math.PI
                If Extend OrElse Along <= Math.Abs(Sweep) + 0.0000000001 OrElse Along >= 2 * Math.PI - 0.0000000001 Then Found.Add(T)
            Next
        End Sub
    End Class

    ''' <summary>
    ''' Counter-clockwise in XY; the angles are kept in 0..2π. The parameter is the angle: StartParam
    ''' = StartAngle, EndParam = EndAngle, plus 2π when that is not greater than StartAngle.
    ''' </summary>
    Public Class Arc
        Inherits Curve
        Public ReadOnly Property Center As Point3d
        Public ReadOnly Property Radius As Double
        Public ReadOnly Property StartAngle As Double
        Public ReadOnly Property EndAngle As Double

        Public Sub New(Center As Point3d, Radius As Double, StartAngle As Double, EndAngle As Double)
            Me.Center = Center
            Me.Radius = Radius
            Me.StartAngle = NormalAngle(StartAngle)
            Me.EndAngle = NormalAngle(EndAngle)
        End Sub
        Private Shared Function NormalAngle(Angle As Double) As Double
            Angle = Angle Mod (2 * Math.PI)
            If Angle < 0 Then Angle += 2 * Math.PI
            Return If(Angle >= 2 * Math.PI, 0, Angle)
        End Function
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ARC"
            End Get
        End Property
        Friend Overrides Function Describe() As String
            Return "center " & Center.ToString & " radius " & GeometryText.Number(Radius) &
                " start " & GeometryText.Number(StartAngle * 180 / Math.PI) & " deg end " & GeometryText.Number(EndAngle * 180 / Math.PI) & " deg"
        End Function

        Public Overrides ReadOnly Property StartParam As Double
            Get
                Return StartAngle
            End Get
        End Property
        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return If(EndAngle > StartAngle, EndAngle, EndAngle + 2 * Math.PI)
            End Get
        End Property
        Public Overrides Function GetPointAtParameter(Value As Double) As Point3d
            Return New Point3d(Center.X + Radius * Math.Cos(Value), Center.Y + Radius * Math.Sin(Value), Center.Z)
        End Function
    End Class

    ''' <summary>A closed curve; the parameter is the angle in XY, 0..2π.</summary>
    Public Class Circle
        Inherits Curve
        Public ReadOnly Property Center As Point3d
        Public ReadOnly Property Radius As Double

        Public Sub New(Center As Point3d, Normal As Vector3d, Radius As Double)
            Me.Center = Center
            Me.Radius = Radius
            Closed = True
        End Sub
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "CIRCLE"
            End Get
        End Property
        Friend Overrides Function Describe() As String
            Return "center " & Center.ToString & " radius " & GeometryText.Number(Radius)
        End Function

        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return 2 * Math.PI
            End Get
        End Property
        Public Overrides Function GetPointAtParameter(Value As Double) As Point3d
            Return New Point3d(Center.X + Radius * Math.Cos(Value), Center.Y + Radius * Math.Sin(Value), Center.Z)
        End Function
        ''' <summary>The circle as two half circles: the points at parameters 0 and π, bulge 1 each.</summary>
        Friend Function BoundaryVertices() As BulgeVertexCollection
            Return New BulgeVertexCollection From {
                New BulgeVertex(New Point2d(Center.X + Radius, Center.Y), 1),
                New BulgeVertex(New Point2d(Center.X - Radius, Center.Y), 1)}
        End Function
    End Class

    ''' <summary>
    ''' The point at parameter p is Center + MajorAxis*cos p + MinorAxis*sin p, with MinorAxis =
    ''' (Normal x MajorAxis)*RadiusRatio. The start and end angles (from the major axis) are turned
    ''' into parameters in 0..2π, EndParam above StartParam; equal angles mod 2π make a full, closed
    ''' ellipse. Lengths are numeric.
    ''' </summary>
    Public Class Ellipse
        Inherits Curve
        Private ReadOnly pCenter As Point3d
        Private ReadOnly pMajorAxis As Vector3d
        Private ReadOnly pMinorAxis As Vector3d
        Private ReadOnly pRadiusRatio As Double
        Private ReadOnly pStartParam As Double
        Private ReadOnly pEndParam As Double

        Public Sub New(Center As Point3d, UnitNormal As Vector3d, MajorAxis As Vector3d, RadiusRatio As Double, StartAngle As Double, EndAngle As Double)
            pCenter = Center
            pMajorAxis = MajorAxis
            pMinorAxis = UnitNormal.CrossProduct(MajorAxis) * RadiusRatio
            pRadiusRatio = RadiusRatio
            pStartParam = ParameterOfAngle(StartAngle)
            Dim Sweep As Double = (EndAngle - StartAngle) Mod (2 * Math.PI)
            If Math.Abs(Sweep) < 0.0000000001 OrElse 2 * Math.PI - Math.Abs(Sweep) < 0.0000000001 Then
                pEndParam = pStartParam + 2 * Math.PI
                Closed = True
            Else
                pEndParam = ParameterOfAngle(EndAngle)
                If pEndParam <= pStartParam Then pEndParam += 2 * Math.PI
            End If
        End Sub
        Private Function ParameterOfAngle(Angle As Double) As Double
            Dim P As Double = Math.Atan2(Math.Sin(Angle) / pRadiusRatio, Math.Cos(Angle))
            Return If(P < 0, P + 2 * Math.PI, P)
        End Function
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "ELLIPSE"
            End Get
        End Property
        Friend Overrides Function Describe() As String
            Return "center " & pCenter.ToString & " major axis " & New Point3d(pMajorAxis.X, pMajorAxis.Y, pMajorAxis.Z).ToString &
                " ratio " & GeometryText.Number(pRadiusRatio) & " parameters " & GeometryText.Number(pStartParam) & " to " & GeometryText.Number(pEndParam)
        End Function

        Public Overrides ReadOnly Property StartParam As Double
            Get
                Return pStartParam
            End Get
        End Property
        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return pEndParam
            End Get
        End Property
        Public Overrides Function GetPointAtParameter(Value As Double) As Point3d
            Return pCenter + pMajorAxis * Math.Cos(Value) + pMinorAxis * Math.Sin(Value)
        End Function
    End Class

    ''' <summary>
    ''' From fit points: a stand-in running straight from fit point to fit point, parameter i at fit
    ''' point i. From control points: a NURBS curve (de Boor, weighted when rational), parameters
    ''' Knots(Degree) to Knots(ControlPoints.Count), lengths numeric.
    ''' </summary>
    Public Class Spline
        Inherits Curve
        Private ReadOnly pDegree As Integer
        Private pFitPath As SegmentPath
        Private pControlPoints As List(Of Point3d)
        Private pKnots As List(Of Double)
        Private pWeights As List(Of Double)

        Public Sub New(FitPoints As Point3dCollection, StartTangent As Vector3d, EndTangent As Vector3d, Degree As Integer, FitTolerance As Double)
            pDegree = Degree
            pFitPath = New SegmentPath
            pFitPath.Points.AddRange(FitPoints)
        End Sub
        Public Sub New(Degree As Integer, Rational As Boolean, Closed As Boolean, Periodic As Boolean, ControlPoints As Point3dCollection, Knots As DoubleCollection, Weights As DoubleCollection, ControlPointTolerance As Double, KnotTolerance As Double)
            pDegree = Degree
            pControlPoints = New List(Of Point3d)(ControlPoints)
            pKnots = New List(Of Double)(Knots)
            If Rational AndAlso Weights IsNot Nothing AndAlso Weights.Count = ControlPoints.Count Then pWeights = New List(Of Double)(Weights)
            Me.Closed = Closed
        End Sub
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "SPLINE"
            End Get
        End Property
        Friend Overrides Function Describe() As String
            If pFitPath IsNot Nothing Then Return "degree " & pDegree & " fit points " & String.Join(" ", pFitPath.Points)
            Return "degree " & pDegree & " control points " & String.Join(" ", pControlPoints)
        End Function
        Public Overrides Function Clone() As Object
            Dim Copy As Spline = CType(MyBase.Clone(), Spline)
            If pFitPath IsNot Nothing Then Copy.pFitPath = pFitPath.Copy
            If pControlPoints IsNot Nothing Then Copy.pControlPoints = New List(Of Point3d)(pControlPoints)
            If pKnots IsNot Nothing Then Copy.pKnots = New List(Of Double)(pKnots)
            If pWeights IsNot Nothing Then Copy.pWeights = New List(Of Double)(pWeights)
            Return Copy
        End Function

        Public Overrides ReadOnly Property StartParam As Double
            Get
                Return If(pFitPath IsNot Nothing, 0, pKnots(pDegree))
            End Get
        End Property
        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return If(pFitPath IsNot Nothing, pFitPath.EndParam(False), pKnots(pControlPoints.Count))
            End Get
        End Property
        Public Overrides Function GetPointAtParameter(Value As Double) As Point3d
            If pFitPath IsNot Nothing Then Return pFitPath.PointAt(Value, False)
            ' The knot span holding Value: the last k in Degree..Count-1 with Knots(k) <= Value.
            Dim Span As Integer = pDegree
            For k As Integer = pDegree To pControlPoints.Count - 1
                If pKnots(k) <= Value Then Span = k
            Next
            ' De Boor on homogeneous points (x*w, y*w, z*w, w).
            Dim D(pDegree)() As Double
            For j As Integer = 0 To pDegree
                Dim P As Point3d = pControlPoints(Span - pDegree + j)
                Dim W As Double = If(pWeights Is Nothing, 1, pWeights(Span - pDegree + j))
                D(j) = {P.X * W, P.Y * W, P.Z * W, W}
            Next
            For r As Integer = 1 To pDegree
                For j As Integer = pDegree To r Step -1
                    Dim i As Integer = Span - pDegree + j
                    Dim Denominator As Double = pKnots(i + pDegree - r + 1) - pKnots(i)
                    Dim Alpha As Double = If(Denominator = 0, 0, (Value - pKnots(i)) / Denominator)
                    For c As Integer = 0 To 3
                        D(j)(c) = (1 - Alpha) * D(j - 1)(c) + Alpha * D(j)(c)
                    Next
                Next
            Next
            Dim H As Double() = D(pDegree)
            Return New Point3d(H(0) / H(3), H(1) / H(3), H(2) / H(3))
        End Function
    End Class

    ''' <summary>
    ''' The geometry shared by the polylines (and the fit-point spline): vertices joined by straight
    ''' segments or, where a bulge b is not 0, by arcs in XY sweeping 4*atan(b) (positive =
    ''' counter-clockwise). Vertex i is at parameter i; along a segment the parameter's fraction is
    ''' the fraction of the segment's length (of the swept angle on an arc). When closed, the last
    ''' segment runs from the last vertex back to vertex 0 with the last vertex's bulge.
    ''' </summary>
    Friend NotInheritable Class SegmentPath
        Friend Points As New List(Of Point3d)
        ''' <summary>The bulge of the segment starting at each vertex; missing ones are 0.</summary>
        Friend Bulges As New List(Of Double)

        Friend Function Copy() As SegmentPath
            Return New SegmentPath With {.Points = New List(Of Point3d)(Points), .Bulges = New List(Of Double)(Bulges)}
        End Function
        Friend Function Bulge(Index As Integer) As Double
            Return If(Index < Bulges.Count, Bulges(Index), 0)
        End Function
        Friend Function SegmentCount(Closed As Boolean) As Integer
            Return Math.Max(0, If(Closed, Points.Count, Points.Count - 1))
        End Function
        Friend Function EndParam(Closed As Boolean) As Double
            Return SegmentCount(Closed)
        End Function

        ''' <summary>The circle of segment Index when it is an arc; False for a straight segment.</summary>
        Friend Function GetArc(Index As Integer, ByRef Center As Point2d, ByRef Radius As Double, ByRef StartAngle As Double, ByRef Sweep As Double) As Boolean
            Dim A As Point3d = Points(Index)
            Dim B As Point3d = Points((Index + 1) Mod Points.Count)
            Dim Dx As Double = B.X - A.X, Dy As Double = B.Y - A.Y
            Dim Chord As Double = Math.Sqrt(Dx * Dx + Dy * Dy)
            Dim Bu As Double = Bulge(Index)
            If Bu = 0 OrElse Chord = 0 Then Return False
            Sweep = 4 * Math.Atan(Bu)
            ' The center lies left of the chord, at (chord/2)/tan(sweep/2) from its midpoint.
            Dim Offset As Double = (1 - Bu * Bu) / (4 * Bu)
            Center = New Point2d((A.X + B.X) / 2 - Offset * Dy, (A.Y + B.Y) / 2 + Offset * Dx)
            Radius = Math.Sqrt((A.X - Center.X) ^ 2 + (A.Y - Center.Y) ^ 2)
            StartAngle = Math.Atan2(A.Y - Center.Y, A.X - Center.X)
            Return True
        End Function
        ''' <summary>The segment holding the parameter (the last one for EndParam) and the fraction along it.</summary>
        Private Function Locate(Param As Double, Closed As Boolean, ByRef Fraction As Double) As Integer
            Dim Index As Integer = CInt(Math.Max(0, Math.Min(SegmentCount(Closed) - 1, Math.Floor(Param))))
            Fraction = Param - Index
            Return Index
        End Function

        Friend Function PointAt(Param As Double, Closed As Boolean) As Point3d
            If SegmentCount(Closed) = 0 Then Return Points(0)
            Dim Fraction As Double
            Dim Index As Integer = Locate(Param, Closed, Fraction)
            Dim A As Point3d = Points(Index)
            Dim B As Point3d = Points((Index + 1) Mod Points.Count)
            Dim Center As Point2d, Radius, StartAngle, Sweep As Double
            If Not GetArc(Index, Center, Radius, StartAngle, Sweep) Then Return A + (B - A) * Fraction
            Dim Angle As Double = StartAngle + Fraction * Sweep
            Return New Point3d(Center.X + Radius * Math.Cos(Angle), Center.Y + Radius * Math.Sin(Angle), A.Z + (B.Z - A.Z) * Fraction)
        End Function

        Friend Function BoundaryVertices() As BulgeVertexCollection
            Dim Vertices As New BulgeVertexCollection
            For i As Integer = 0 To Points.Count - 1
                Vertices.Add(New BulgeVertex(New Point2d(Points(i).X, Points(i).Y), Bulge(i)))
            Next
            Return Vertices
        End Function
        ''' <summary>"closed"/"open" and the vertices (x,y), each with " b=..." where its bulge is not 0.</summary>
        Friend Function Describe(Closed As Boolean) As String
            Dim Text As String = If(Closed, "closed", "open")
            For i As Integer = 0 To Points.Count - 1
                Text &= " " & New Point2d(Points(i).X, Points(i).Y).ToString
                If Bulge(i) <> 0 Then Text &= " b=" & GeometryText.Number(Bulge(i))
            Next
            Return Text
        End Function
    End Class

    ''' <summary>The lightweight polyline (LWPOLYLINE): 2D vertices with bulges at one elevation.</summary>
    Public Class Polyline
        Inherits Curve
        ''' <summary>The vertices with Z = Elevation.</summary>
        Friend Path As New SegmentPath
        Private pElevation As Double

        Public Sub New()
        End Sub
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "LWPOLYLINE"
            End Get
        End Property
        Friend Overrides Function Describe() As String
            Return Path.Describe(Closed)
        End Function
        Public Overrides Function Clone() As Object
            Dim Copy As Polyline = CType(MyBase.Clone(), Polyline)
            Copy.Path = Path.Copy
            Return Copy
        End Function

        ''' <summary>Inserts a vertex before Index (Index = NumberOfVertices appends); widths are not kept.</summary>
        Public Sub AddVertexAt(Index As Integer, Point As Point2d, Bulge As Double, StartWidth As Double, EndWidth As Double)
            Path.Points.Insert(Index, New Point3d(Point.X, Point.Y, pElevation))
            Path.Bulges.Insert(Index, Bulge)
        End Sub
        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return Path.Points.Count
            End Get
        End Property
        Public Function GetPoint2dAt(Index As Integer) As Point2d
            Return New Point2d(Path.Points(Index).X, Path.Points(Index).Y)
        End Function
        Public Function GetBulgeAt(Index As Integer) As Double
            Return Path.Bulges(Index)
        End Function
        ''' <summary>The Z of every vertex.</summary>
        Public Property Elevation As Double
            Get
                Return pElevation
            End Get
            Set(value As Double)
                pElevation = value
                Path.Points = Path.Points.Select(Function(P) New Point3d(P.X, P.Y, value)).ToList
            End Set
        End Property

        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return Path.EndParam(Closed)
            End Get
        End Property
        Public Overrides Function GetPointAtParameter(Value As Double) As Point3d
            Return Path.PointAt(Value, Closed)
        End Function
        Friend Function BoundaryVertices() As BulgeVertexCollection
            Return Path.BoundaryVertices
        End Function
    End Class

    ''' <summary>The 2D polyline (POLYLINE): the same geometry as Polyline; the vertices' Z is the elevation.</summary>
    Public Class Polyline2d
        Inherits Curve
        Private Path As New SegmentPath

        ''' <summary>Bulges may be Nothing or shorter than Vertices: the missing ones are 0.</summary>
        Public Sub New(Type As Poly2dType, Vertices As Point3dCollection, Elevation As Double, Closed As Boolean, StartWidth As Double, EndWidth As Double, Bulges As DoubleCollection)
            Path.Points.AddRange(Vertices.Select(Function(P) New Point3d(P.X, P.Y, Elevation)))
            If Bulges IsNot Nothing Then Path.Bulges.AddRange(Bulges)
            Me.Closed = Closed
        End Sub
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "POLYLINE"
            End Get
        End Property
        Friend Overrides Function Describe() As String
            Return Path.Describe(Closed)
        End Function
        Public Overrides Function Clone() As Object
            Dim Copy As Polyline2d = CType(MyBase.Clone(), Polyline2d)
            Copy.Path = Path.Copy
            Return Copy
        End Function

        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return Path.EndParam(Closed)
            End Get
        End Property
        Public Overrides Function GetPointAtParameter(Value As Double) As Point3d
            Return Path.PointAt(Value, Closed)
        End Function
        Friend Function BoundaryVertices() As BulgeVertexCollection
            Return Path.BoundaryVertices
        End Function
    End Class

    ''' <summary>The 3D polyline (POLYLINE): straight segments between its vertex entities.</summary>
    Public Class Polyline3d
        Inherits Curve
        Private pVertices As New List(Of PolylineVertex3d)

        Public Sub New()
        End Sub
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "POLYLINE"
            End Get
        End Property
        Friend Overrides Function Describe() As String
            Return If(Closed, "closed ", "open ") & String.Join(" ", pVertices.Select(Function(V) V.Position.ToString))
        End Function
        ''' <summary>The copy gets copies of the vertices.</summary>
        Public Overrides Function Clone() As Object
            Dim Copy As Polyline3d = CType(MyBase.Clone(), Polyline3d)
            Copy.pVertices = pVertices.Select(Function(V) CType(V.Clone, PolylineVertex3d)).ToList
            Return Copy
        End Function

        ''' <summary>A vertex appended to a database-resident polyline becomes resident too.</summary>
        Public Function AppendVertex(Vertex As PolylineVertex3d) As ObjectId
            pVertices.Add(Vertex)
            If pDatabase IsNot Nothing Then pDatabase.AddObject(Vertex)
            Return Vertex.ObjectId
        End Function
        Private Function Path() As SegmentPath
            Dim Result As New SegmentPath
            Result.Points.AddRange(pVertices.Select(Function(V) V.Position))
            Return Result
        End Function

        Public Overrides ReadOnly Property EndParam As Double
            Get
                Return Path.EndParam(Closed)
            End Get
        End Property
        Public Overrides Function GetPointAtParameter(Value As Double) As Point3d
            Return Path.PointAt(Value, Closed)
        End Function
    End Class

    Public Class PolylineVertex3d
        Inherits Entity
        Public ReadOnly Property Position As Point3d
        Public Sub New(Position As Point3d)
            Me.Position = Position
        End Sub
        Friend Overrides ReadOnly Property DxfName As String
            Get
                Return "VERTEX"
            End Get
        End Property
        Friend Overrides Function Describe() As String
            Return Position.ToString
        End Function
    End Class

End Namespace
