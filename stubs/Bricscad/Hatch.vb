' Stand-in of the CAD program's .NET API (BricsCAD, Teigha.DatabaseServices): hatches and MPolygons,
' which keep their loops and pattern settings; nothing is filled or drawn.
Namespace Teigha.DatabaseServices

    <Flags>
    Public Enum HatchLoopTypes
        [Default] = 0
        External = 1
        Polyline = 2
        Outermost = 16
    End Enum

    Public Enum HatchPatternType
        UserDefined = 0
        PreDefined = 1
    End Enum

    Public Class BulgeVertex
        Public Property Vertex As Point2d
        Public Property Bulge As Double
        Public Sub New(Vertex As Point2d, Bulge As Double)
            Me.Vertex = Vertex
            Me.Bulge = Bulge
        End Sub
    End Class

    Public Class BulgeVertexCollection
        Inherits List(Of BulgeVertex)
        Friend Function Describe() As String
            Return String.Join(" ", Me.Select(Function(V) V.Vertex.ToString & If(V.Bulge = 0, "", " b=" & GeometryText.Number(V.Bulge))))
        End Function
    End Class

    ''' <summary>A polyline loop of vertices and bulges, or a loop of 2D edges.</summary>
    Public Class HatchLoop
        Public ReadOnly Property LoopType As HatchLoopTypes
        Public ReadOnly Property Polyline As New BulgeVertexCollection
        Public ReadOnly Property Curves As New Curve2dCollection
        Public Sub New(LoopType As HatchLoopTypes)
            Me.LoopType = LoopType
        End Sub
        Public ReadOnly Property IsPolyline As Boolean
            Get
                Return LoopType.HasFlag(HatchLoopTypes.Polyline)
            End Get
        End Property
    End Class

    Public Class Hatch
        Inherits Entity
        Friend Overrides ReadOnly Property DxfName As String = "HATCH"
        Private pLoops As New List(Of HatchLoop)
        Public ReadOnly Property PatternName As String = ""
        Public Property PatternScale As Double = 1
        Public Property PatternAngle As Double
        Public Property Elevation As Double
        Public Property Normal As Vector3d = Vector3d.ZAxis

        ''' <summary>
        ''' PatternType is ignored here and only the name is stored, whereas the CAD program's Hatch
        ''' also records the pattern type and gives it back through its PatternType property.
        ''' </summary>
        Public Sub SetHatchPattern(PatternType As HatchPatternType, PatternName As String)
            _PatternName = PatternName
        End Sub
        ''' <summary>A polyline loop; a bulge that is not given is 0.</summary>
        Public Sub AppendLoop(LoopType As HatchLoopTypes, Vertices As Point2dCollection, Bulges As DoubleCollection)
            Dim NewLoop As New HatchLoop(LoopType Or HatchLoopTypes.Polyline)
            For i As Integer = 0 To Vertices.Count - 1
                NewLoop.Polyline.Add(New BulgeVertex(Vertices(i), If(i < Bulges.Count, Bulges(i), 0)))
            Next
            pLoops.Add(NewLoop)
        End Sub
        Public Sub AppendLoop(NewLoop As HatchLoop)
            pLoops.Add(NewLoop)
        End Sub
        Public ReadOnly Property NumberOfLoops As Integer
            Get
                Return pLoops.Count
            End Get
        End Property
        Public Function GetLoopAt(Index As Integer) As HatchLoop
            Return pLoops(Index)
        End Function
        Public Function GetPlane() As Plane
            Return New Plane(New Point3d(0, 0, Elevation), Normal)
        End Function
        Public Overrides Function Clone() As Object
            Dim Copy As Hatch = CType(MyBase.Clone(), Hatch)
            Copy.pLoops = New List(Of HatchLoop)(pLoops)
            Return Copy
        End Function
        Friend Overrides Function Describe() As String
            Return "pattern " & PatternName & " scale " & GeometryText.Number(PatternScale) & " angle " & GeometryText.Number(PatternAngle) & " " &
                String.Join(" | ", pLoops.Select(Function(L) If(L.IsPolyline, L.Polyline.Describe(), L.Curves.Count & " edges")))
        End Function
    End Class

    ''' <summary>A filled area of bulge-vertex loops: the first the outline, any further ones islands.</summary>
    Public Class MPolygon
        Inherits Entity
        Friend Overrides ReadOnly Property DxfName As String = "MPOLYGON"
        Private pLoops As New List(Of BulgeVertexCollection)
        Public ReadOnly Property PatternName As String = ""
        Public Property PatternScale As Double = 1
        Public Property PatternAngle As Double
        Public Property Elevation As Double
        Public Property Normal As Vector3d = Vector3d.ZAxis

        ''' <summary>
        ''' The pattern type is dropped here and only the name is kept, unlike the CAD program,
        ''' which records the type along with the name.
        ''' </summary>
        Public Sub SetPattern(PatternType As HatchPatternType, PatternName As String)
            _PatternName = PatternName
        End Sub
        ''' <summary>
        ''' ExcludeCrossing and Tolerance are ignored here, and each loop is appended as a copy of
        ''' its vertices. The CAD program uses them to leave out a loop that crosses the loops
        ''' already present.
        ''' </summary>
        Public Sub AppendMPolygonLoop(Vertices As BulgeVertexCollection, ExcludeCrossing As Boolean, Tolerance As Double)
            Dim NewLoop As New BulgeVertexCollection
            NewLoop.AddRange(Vertices.Select(Function(V) New BulgeVertex(V.Vertex, V.Bulge)))
            pLoops.Add(NewLoop)
        End Sub
        Public Sub AppendLoopFromBoundary(Boundary As Polyline, ExcludeCrossing As Boolean, Tolerance As Double)
            AppendMPolygonLoop(Boundary.BoundaryVertices, ExcludeCrossing, Tolerance)
        End Sub
        Public Sub AppendLoopFromBoundary(Boundary As Polyline2d, ExcludeCrossing As Boolean, Tolerance As Double)
            AppendMPolygonLoop(Boundary.BoundaryVertices, ExcludeCrossing, Tolerance)
        End Sub
        Public Sub AppendLoopFromBoundary(Boundary As Circle, ExcludeCrossing As Boolean, Tolerance As Double)
            AppendMPolygonLoop(Boundary.BoundaryVertices, ExcludeCrossing, Tolerance)
        End Sub
        Public ReadOnly Property NumMPolygonLoops As Integer
            Get
                Return pLoops.Count
            End Get
        End Property
        Public Function GetMPolygonLoopAt(Index As Integer) As BulgeVertexCollection
            Return pLoops(Index)
        End Function
        Public Overrides Function Clone() As Object
            Dim Copy As MPolygon = CType(MyBase.Clone(), MPolygon)
            Copy.pLoops = New List(Of BulgeVertexCollection)(pLoops)
            Return Copy
        End Function
        Friend Overrides Function Describe() As String
            Return "pattern " & PatternName & " scale " & GeometryText.Number(PatternScale) & " angle " & GeometryText.Number(PatternAngle) & " " &
                String.Join(" | ", pLoops.Select(Function(L) L.Describe()))
        End Function
    End Class

End Namespace
