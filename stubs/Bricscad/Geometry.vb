' Stand-in of the CAD program's .NET API (BricsCAD, Teigha.Geometry) for this project: points,
' vectors, planes and the 2D curves of hatch loops, with only the members the plug-in calls.
Namespace Teigha.Geometry

    ''' <summary>Numbers as the stand-in prints them: invariant culture, at most 4 decimals.</summary>
    Friend NotInheritable Class GeometryText
        Friend Shared Function Number(Value As Double) As String
            Dim Text As String = Value.ToString("0.####", Globalization.CultureInfo.InvariantCulture)
            Return If(Text = "-0", "0", Text)
        End Function
    End Class

    Public Structure Point2d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public Sub New(X As Double, Y As Double)
            Me.X = X
            Me.Y = Y
        End Sub
        Public Function DistanceTo(Point As Point2d) As Double
            Return Math.Sqrt((Point.X - X) ^ 2 + (Point.Y - Y) ^ 2)
        End Function
        Public Overrides Function ToString() As String
            Return "(" & GeometryText.Number(X) & "," & GeometryText.Number(Y) & ")"
        End Function
    End Structure

    Public Structure Point3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Shared ReadOnly Property Origin As New Point3d(0, 0, 0)
        Public Sub New(X As Double, Y As Double, Z As Double)
            Me.X = X
            Me.Y = Y
            Me.Z = Z
        End Sub
        ''' <summary>The point with coordinates Point in the plane's coordinate system.</summary>
        Public Sub New(Plane As Plane, Point As Point2d)
            Me.New(0, 0, 0)
            Dim P As Point3d = Plane.Origin + Plane.XAxis * Point.X + Plane.YAxis * Point.Y
            X = P.X
            Y = P.Y
            Z = P.Z
        End Sub
        Public Function DistanceTo(Point As Point3d) As Double
            Return (Point - Me).Length
        End Function
        ''' <summary>The coordinates in the plane's X and Y axes (the distance from the plane is dropped).</summary>
        Public Function Convert2d(Plane As Plane) As Point2d
            Dim V As Vector3d = Me - Plane.Origin
            Return New Point2d(V.DotProduct(Plane.XAxis), V.DotProduct(Plane.YAxis))
        End Function
        Public Shared Operator -(A As Point3d, B As Point3d) As Vector3d
            Return New Vector3d(A.X - B.X, A.Y - B.Y, A.Z - B.Z)
        End Operator
        Public Shared Operator +(A As Point3d, B As Vector3d) As Point3d
            Return New Point3d(A.X + B.X, A.Y + B.Y, A.Z + B.Z)
        End Operator
        Public Shared Operator -(A As Point3d, B As Vector3d) As Point3d
            Return New Point3d(A.X - B.X, A.Y - B.Y, A.Z - B.Z)
        End Operator
        Public Overrides Function ToString() As String
            Return "(" & GeometryText.Number(X) & "," & GeometryText.Number(Y) & "," & GeometryText.Number(Z) & ")"
        End Function
    End Structure

    Public Structure Vector2d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public Sub New(X As Double, Y As Double)
            Me.X = X
            Me.Y = Y
        End Sub
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y)
            End Get
        End Property
        ''' <summary>The angle from the X axis, counter-clockwise, 0..2π.</summary>
        Public ReadOnly Property Angle As Double
            Get
                Dim A As Double = Math.Atan2(Y, X)
                Return If(A < 0, A + 2 * Math.PI, A)
            End Get
        End Property
    End Structure

    Public Structure Vector3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Shared ReadOnly Property XAxis As New Vector3d(1, 0, 0)
        Public Shared ReadOnly Property YAxis As New Vector3d(0, 1, 0)
        Public Shared ReadOnly Property ZAxis As New Vector3d(0, 0, 1)
        Public Sub New(X As Double, Y As Double, Z As Double)
            Me.X = X
            Me.Y = Y
            Me.Z = Z
        End Sub
        ''' <summary>The vector with components Vector in the plane's X and Y axes.</summary>
        Public Sub New(Plane As Plane, Vector As Vector2d)
            Me.New(0, 0, 0)
            Dim V As Vector3d = Plane.XAxis * Vector.X + Plane.YAxis * Vector.Y
            X = V.X
            Y = V.Y
            Z = V.Z
        End Sub
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property
        Public Function GetNormal() As Vector3d
            Return Me * (1 / Length)
        End Function
        Public Function DotProduct(V As Vector3d) As Double
            Return X * V.X + Y * V.Y + Z * V.Z
        End Function
        Public Function CrossProduct(V As Vector3d) As Vector3d
            Return New Vector3d(Y * V.Z - Z * V.Y, Z * V.X - X * V.Z, X * V.Y - Y * V.X)
        End Function
        ''' <summary>
        ''' The angle of the vector projected into the plane, counter-clockwise about the plane's
        ''' normal from the plane's X axis, 0..2π.
        ''' </summary>
        Public Function AngleOnPlane(Plane As Plane) As Double
            Return New Vector2d(DotProduct(Plane.XAxis), DotProduct(Plane.YAxis)).Angle
        End Function
        Public Shared Operator +(A As Vector3d, B As Vector3d) As Vector3d
            Return New Vector3d(A.X + B.X, A.Y + B.Y, A.Z + B.Z)
        End Operator
        Public Shared Operator -(A As Vector3d, B As Vector3d) As Vector3d
            Return New Vector3d(A.X - B.X, A.Y - B.Y, A.Z - B.Z)
        End Operator
        Public Shared Operator -(A As Vector3d) As Vector3d
            Return New Vector3d(-A.X, -A.Y, -A.Z)
        End Operator
        Public Shared Operator *(A As Vector3d, Factor As Double) As Vector3d
            Return New Vector3d(A.X * Factor, A.Y * Factor, A.Z * Factor)
        End Operator
        Public Shared Operator *(Factor As Double, A As Vector3d) As Vector3d
            Return A * Factor
        End Operator
    End Structure

    ''' <summary>
    ''' A plane with its own coordinate system: the X axis follows the DXF arbitrary axis algorithm,
    ''' so the plane with normal Z has the world X and Y axes.
    ''' </summary>
    Public Class Plane
        Public ReadOnly Property Normal As Vector3d
        Friend ReadOnly Origin As Point3d
        Friend ReadOnly XAxis As Vector3d
        Friend ReadOnly YAxis As Vector3d

        ''' <summary>The XY plane through the origin.</summary>
        Public Sub New()
            Me.New(Point3d.Origin, Vector3d.ZAxis)
        End Sub
        Public Sub New(Origin As Point3d, Normal As Vector3d)
            Me.Origin = Origin
            Me.Normal = Normal.GetNormal
            Dim World As Vector3d = If(Math.Abs(Me.Normal.X) < 1 / 64 AndAlso Math.Abs(Me.Normal.Y) < 1 / 64, Vector3d.YAxis, Vector3d.ZAxis)
            XAxis = World.CrossProduct(Me.Normal).GetNormal
            YAxis = Me.Normal.CrossProduct(XAxis)
        End Sub
    End Class

    Public Structure Scale3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Sub New(X As Double, Y As Double, Z As Double)
            Me.X = X
            Me.Y = Y
            Me.Z = Z
        End Sub
    End Structure

    Public Class Point2dCollection
        Inherits List(Of Point2d)
    End Class

    Public Class Point3dCollection
        Inherits List(Of Point3d)
    End Class

    Public Class DoubleCollection
        Inherits List(Of Double)
        Public Sub New()
        End Sub
        ''' <summary>An empty collection with room for Capacity values.</summary>
        Public Sub New(Capacity As Integer)
            MyBase.New(Capacity)
        End Sub
    End Class

    Public Class KnotCollection
        Inherits List(Of Double)
        Public Property Tolerance As Double
    End Class

    Public Class Curve2dCollection
        Inherits List(Of Curve2d)
    End Class

    Public Structure Tolerance
        Public ReadOnly Property EqualPoint As Double
        Public ReadOnly Property EqualVector As Double
        Public Sub New(EqualVector As Double, EqualPoint As Double)
            Me.EqualVector = EqualVector
            Me.EqualPoint = EqualPoint
        End Sub
    End Structure

    Public MustInherit Class Curve2d
        Public MustOverride ReadOnly Property StartPoint As Point2d
        Public MustOverride ReadOnly Property EndPoint As Point2d
        ''' <summary>True when the curve ends where it starts (within 1e-10).</summary>
        Public Overridable Function IsClosed() As Boolean
            Return StartPoint.DistanceTo(EndPoint) <= 0.0000000001
        End Function
    End Class

    Public Class LineSegment2d
        Inherits Curve2d
        Private ReadOnly pStart As Point2d
        Private ReadOnly pEnd As Point2d
        Public Sub New(StartPoint As Point2d, EndPoint As Point2d)
            pStart = StartPoint
            pEnd = EndPoint
        End Sub
        Public Overrides ReadOnly Property StartPoint As Point2d
            Get
                Return pStart
            End Get
        End Property
        Public Overrides ReadOnly Property EndPoint As Point2d
            Get
                Return pEnd
            End Get
        End Property
    End Class

    ''' <summary>
    ''' An arc whose angles are measured from the reference vector: counter-clockwise, or clockwise
    ''' when IsClockWise.
    ''' </summary>
    Public Class CircularArc2d
        Inherits Curve2d
        Public ReadOnly Property Center As Point2d
        Public ReadOnly Property Radius As Double
        Public ReadOnly Property StartAngle As Double
        Public ReadOnly Property EndAngle As Double
        Public ReadOnly Property ReferenceVector As Vector2d
        Public ReadOnly Property IsClockWise As Boolean
        Public Sub New(Center As Point2d, Radius As Double, StartAngle As Double, EndAngle As Double, ReferenceVector As Vector2d, IsClockWise As Boolean)
            Me.Center = Center
            Me.Radius = Radius
            Me.StartAngle = StartAngle
            Me.EndAngle = EndAngle
            Me.ReferenceVector = ReferenceVector
            Me.IsClockWise = IsClockWise
        End Sub
        Private Function PointAtAngle(Angle As Double) As Point2d
            Dim A As Double = ReferenceVector.Angle + If(IsClockWise, -Angle, Angle)
            Return New Point2d(Center.X + Radius * Math.Cos(A), Center.Y + Radius * Math.Sin(A))
        End Function
        Public Overrides ReadOnly Property StartPoint As Point2d
            Get
                Return PointAtAngle(StartAngle)
            End Get
        End Property
        Public Overrides ReadOnly Property EndPoint As Point2d
            Get
                Return PointAtAngle(EndAngle)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' An elliptical arc; StartAngle and EndAngle are taken as the parameters t of
    ''' Center + MajorRadius*cos t*MajorAxis + MinorRadius*sin t*MinorAxis.
    ''' </summary>
    Public Class EllipticalArc2d
        Inherits Curve2d
        Public ReadOnly Property Center As Point2d
        Public ReadOnly Property MajorAxis As Vector2d
        Public ReadOnly Property MinorAxis As Vector2d
        Public ReadOnly Property MajorRadius As Double
        Public ReadOnly Property MinorRadius As Double
        Public ReadOnly Property StartAngle As Double
        Public ReadOnly Property EndAngle As Double
        Public Sub New(Center As Point2d, MajorAxis As Vector2d, MinorAxis As Vector2d, MajorRadius As Double, MinorRadius As Double, StartAngle As Double, EndAngle As Double)
            Me.Center = Center
            Me.MajorAxis = MajorAxis
            Me.MinorAxis = MinorAxis
            Me.MajorRadius = MajorRadius
            Me.MinorRadius = MinorRadius
            Me.StartAngle = StartAngle
            Me.EndAngle = EndAngle
        End Sub
        Private Function PointAt(T As Double) As Point2d
            Dim A As Double = MajorRadius * Math.Cos(T)
            Dim B As Double = MinorRadius * Math.Sin(T)
            Return New Point2d(Center.X + A * MajorAxis.X + B * MinorAxis.X, Center.Y + A * MajorAxis.Y + B * MinorAxis.Y)
        End Function
        Public Overrides ReadOnly Property StartPoint As Point2d
            Get
                Return PointAt(StartAngle)
            End Get
        End Property
        Public Overrides ReadOnly Property EndPoint As Point2d
            Get
                Return PointAt(EndAngle)
            End Get
        End Property
    End Class

    Public Class NurbCurve2dFitData
        Public ReadOnly Property FitPoints As Point2dCollection
        Public ReadOnly Property StartTangent As Vector2d
        Public ReadOnly Property EndTangent As Vector2d
        Public ReadOnly Property Degree As Integer
        Public ReadOnly Property FitTolerance As Tolerance
        Friend Sub New(FitPoints As Point2dCollection, StartTangent As Vector2d, EndTangent As Vector2d, Degree As Integer, FitTolerance As Tolerance)
            Me.FitPoints = FitPoints
            Me.StartTangent = StartTangent
            Me.EndTangent = EndTangent
            Me.Degree = Degree
            Me.FitTolerance = FitTolerance
        End Sub
    End Class

    Public Class NurbCurve2dData
        Public ReadOnly Property Degree As Integer
        Public ReadOnly Property Rational As Boolean
        Public ReadOnly Property ControlPoints As Point2dCollection
        Public ReadOnly Property Knots As KnotCollection
        Public ReadOnly Property Weights As DoubleCollection
        Friend Sub New(Degree As Integer, Rational As Boolean, ControlPoints As Point2dCollection, Knots As KnotCollection, Weights As DoubleCollection)
            Me.Degree = Degree
            Me.Rational = Rational
            Me.ControlPoints = ControlPoints
            Me.Knots = Knots
            Me.Weights = Weights
        End Sub
    End Class

    ''' <summary>
    ''' A spline kept as given: either by control points, knots and weights, or by fit points. It is
    ''' not evaluated; StartPoint and EndPoint are the first and last fit or control point.
    ''' </summary>
    Public Class NurbCurve2d
        Inherits Curve2d
        Private ReadOnly pDegree As Integer
        Private ReadOnly pControlPoints As New Point2dCollection
        Private ReadOnly pKnots As New KnotCollection
        Private ReadOnly pWeights As New DoubleCollection
        Private ReadOnly pPeriodic As Boolean
        Private ReadOnly pFitData As NurbCurve2dFitData

        Public Sub New(Degree As Integer, ControlPoints As Point2dCollection, Knots As KnotCollection, Weights As DoubleCollection, Periodic As Boolean)
            pDegree = Degree
            pControlPoints = ControlPoints
            pKnots = Knots
            If Weights IsNot Nothing Then pWeights = Weights
            pPeriodic = Periodic
        End Sub
        Public Sub New(FitPoints As Point2dCollection, StartTangent As Vector2d, EndTangent As Vector2d, Degree As Integer, FitTolerance As Tolerance)
            pDegree = Degree
            pFitData = New NurbCurve2dFitData(FitPoints, StartTangent, EndTangent, Degree, FitTolerance)
        End Sub

        Public ReadOnly Property HasFitData As Boolean
            Get
                Return pFitData IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property FitData As NurbCurve2dFitData
            Get
                Return pFitData
            End Get
        End Property
        ''' <summary>The control points, knots and weights as given (empty for a fit-point curve).</summary>
        Public ReadOnly Property DefinitionData As NurbCurve2dData
            Get
                ' For a curve built from fit points, this returns no control points or knots. The
                ' real class computes the spline through the fit points and reports that spline's
                ' control points and knots.
                Return New NurbCurve2dData(pDegree, pWeights.Count > 0, pControlPoints, pKnots, pWeights)
            End Get
        End Property
        ''' <summary>Period is the knot span the curve runs over, Knots(Degree) to Knots(Count-1-Degree).</summary>
        Public Function IsPeriodic(ByRef Period As Double) As Boolean
            Period = If(pPeriodic, pKnots(pKnots.Count - 1 - pDegree) - pKnots(pDegree), 0)
            Return pPeriodic
        End Function
        Public Overrides ReadOnly Property StartPoint As Point2d
            Get
                ' The first control point is where the curve starts only when the knot vector is
                ' clamped. For a periodic or unclamped curve, the real class evaluates the curve
                ' and gives a different point.
                Return If(HasFitData, pFitData.FitPoints(0), pControlPoints(0))
            End Get
        End Property
        Public Overrides ReadOnly Property EndPoint As Point2d
            Get
                Return If(HasFitData, pFitData.FitPoints(pFitData.FitPoints.Count - 1), pControlPoints(pControlPoints.Count - 1))
            End Get
        End Property
    End Class

End Namespace
