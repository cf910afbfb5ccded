' Stand-in of the CAD program's .NET API (BricsCAD, Teigha.DatabaseServices): points, texts, block
' references and their attributes, with only the members the plug-in calls.
Namespace Teigha.DatabaseServices

    Public Enum TextHorizontalMode
        TextLeft = 0
        TextCenter = 1
        TextRight = 2
        TextAlign = 3
        TextMid = 4
        TextFit = 5
    End Enum

    Public Enum TextVerticalMode
        TextBase = 0
        TextBottom = 1
        TextVerticalMid = 2
        TextTop = 3
    End Enum

    Public Class DBPoint
        Inherits Entity
        Friend Overrides ReadOnly Property DxfName As String = "POINT"
        Public Property Position As Point3d
        Public Sub New()
        End Sub
        Public Sub New(Position As Point3d)
            Me.Position = Position
        End Sub
        Friend Overrides Function Describe() As String
            Return Position.ToString
        End Function
    End Class

    ''' <summary>
    ''' A single-line text. Position and AlignmentPoint are kept as they are set; nothing lays the
    ''' text out.
    ''' </summary>
    Public Class DBText
        Inherits Entity
        Friend Overrides ReadOnly Property DxfName As String = "TEXT"
        Public Property Position As Point3d
        Public Property AlignmentPoint As Point3d
        Public Property TextString As String = ""
        Public Property Height As Double = 1.0
        Public Property Rotation As Double
        Public Property TextStyleId As ObjectId
        Public Property HorizontalMode As TextHorizontalMode = TextHorizontalMode.TextLeft
        Public Property VerticalMode As TextVerticalMode = TextVerticalMode.TextBase
        Public ReadOnly Property TextStyleName As String
            Get
                Return If(TextStyleId.IsValid, CType(TextStyleId.Obj, SymbolTableRecord).Name, "Standard")
            End Get
        End Property
        Friend Overrides Function Describe() As String
            Return """" & TextString & """ height " & GeometryText.Number(Height) & " rotation " & GeometryText.Number(Rotation) & " style " & TextStyleName &
                " align " & HorizontalMode.ToString & "/" & VerticalMode.ToString & " at " & Position.ToString & " alignment point " & AlignmentPoint.ToString
        End Function
    End Class

    Public Class AttributeDefinition
        Inherits DBText
        Friend Overrides ReadOnly Property DxfName As String = "ATTDEF"
        Public Property Tag As String = ""
        Friend Overrides Function Describe() As String
            Return Tag & " " & MyBase.Describe()
        End Function
    End Class

    Public Class AttributeReference
        Inherits DBText
        Friend Overrides ReadOnly Property DxfName As String = "ATTRIB"
        Public Property Tag As String = ""

        ''' <summary>Takes tag, value, height and alignment of the definition, placed by the block's transform.</summary>
        Public Sub SetAttributeFromBlock(Definition As AttributeDefinition, Transform As Matrix3d)
            Tag = Definition.Tag
            TextString = Definition.TextString
            ' The height is copied unscaled here. The real call transforms the attribute by the
            ' whole block transform, so a reference with ScaleFactors other than 1 would get a
            ' scaled height there.
            Height = Definition.Height
            Rotation = Definition.Rotation + Transform.Rotation
            HorizontalMode = Definition.HorizontalMode
            VerticalMode = Definition.VerticalMode
            TextStyleId = Definition.TextStyleId
            Position = Transform.Apply(Definition.Position)
            AlignmentPoint = Transform.Apply(Definition.AlignmentPoint)
        End Sub
    End Class

    ''' <summary>The attribute references of a block reference, resident in its drawing.</summary>
    Public Class AttributeCollection
        Implements IEnumerable(Of ObjectId)
        Private ReadOnly pOwner As BlockReference
        Friend ReadOnly Items As New List(Of AttributeReference)
        Friend Sub New(Owner As BlockReference)
            pOwner = Owner
        End Sub
        Public Function AppendAttribute(Attribute As AttributeReference) As ObjectId
            Items.Add(Attribute)
            Return pOwner.Database.AddObject(Attribute)
        End Function
        Public ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Items.Where(Function(A) Not A.IsErased).Select(Function(A) A.ObjectId).GetEnumerator
        End Function
        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class BlockReference
        Inherits Entity
        Friend Overrides ReadOnly Property DxfName As String = "INSERT"
        Public Property Position As Point3d
        Public Property BlockTableRecord As ObjectId
        Public Property Rotation As Double
        Public Property ScaleFactors As New Scale3d(1, 1, 1)
        Public ReadOnly Property AttributeCollection As AttributeCollection

        Public Sub New(Position As Point3d, BlockTableRecord As ObjectId)
            Me.Position = Position
            Me.BlockTableRecord = BlockTableRecord
            AttributeCollection = New AttributeCollection(Me)
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return CType(BlockTableRecord.Obj, SymbolTableRecord).Name
            End Get
        End Property
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Return New Matrix3d(Position, Rotation, ScaleFactors)
            End Get
        End Property
        Friend Overrides Function Describe() As String
            Dim Text As String = Name & " at " & Position.ToString & " rotation " & GeometryText.Number(Rotation) &
                " scale (" & GeometryText.Number(ScaleFactors.X) & "," & GeometryText.Number(ScaleFactors.Y) & "," & GeometryText.Number(ScaleFactors.Z) & ")"
            For Each Attribute As AttributeReference In AttributeCollection.Items.Where(Function(A) Not A.IsErased)
                Text &= " " & Attribute.Tag & "=""" & Attribute.TextString & """"
            Next
            Return Text
        End Function
    End Class

End Namespace

Namespace Teigha.Geometry

    ''' <summary>The transform of a block reference: scaled, rotated about Z, then moved.</summary>
    Public Structure Matrix3d
        Friend ReadOnly Origin As Point3d
        Friend ReadOnly Rotation As Double
        Friend ReadOnly Scale As Scale3d
        Friend Sub New(Origin As Point3d, Rotation As Double, Scale As Scale3d)
            Me.Origin = Origin
            Me.Rotation = Rotation
            Me.Scale = Scale
        End Sub
        Friend Function Apply(P As Point3d) As Point3d
            Dim X As Double = P.X * Scale.X, Y As Double = P.Y * Scale.Y
            Return New Point3d(Origin.X + X * Math.Cos(Rotation) - Y * Math.Sin(Rotation),
                               Origin.Y + X * Math.Sin(Rotation) + Y * Math.Cos(Rotation), Origin.Z + P.Z * Scale.Z)
        End Function
    End Structure

End Namespace
