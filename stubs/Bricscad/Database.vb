' Stand-in of the CAD program's .NET API (BricsCAD, Teigha.DatabaseServices): the drawing database,
' its objects, tables and transactions, with only the members the plug-in calls. It is not the CAD
' program: nothing is drawn and no DWG file is read.
Namespace Teigha.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Enum FindFileHint
        [Default] = 0
    End Enum

    Public Enum DxfCode
        Start = 0
        LayerName = 8
        ExtendedDataAsciiString = 1000
        ExtendedDataRegAppName = 1001
    End Enum

    Public Enum LineWeight
        ByLineWeightDefault = -3
        ByBlock = -2
        ByLayer = -1
        LineWeight000 = 0
        LineWeight025 = 25
        LineWeight035 = 35
        LineWeight050 = 50
    End Enum

    ''' <summary>The class of an object, as far as the DXF name goes.</summary>
    Public Class RXClass
        Public ReadOnly Property DxfName As String
        Friend Sub New(DxfName As String)
            Me.DxfName = DxfName
        End Sub
    End Class

    Public Structure Handle
        Public ReadOnly Property Value As Long
        Friend Sub New(Value As Long)
            Me.Value = Value
        End Sub
    End Structure

    ''' <summary>Refers to a database-resident object; the default value is the null id.</summary>
    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject
        Public Shared ReadOnly Null As New ObjectId

        Friend Sub New(Obj As DBObject)
            Me.Obj = Obj
        End Sub
        Public ReadOnly Property IsNull As Boolean
            Get
                Return Obj Is Nothing
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Obj IsNot Nothing
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Obj.IsErased
            End Get
        End Property
        Public ReadOnly Property ObjectClass As RXClass
            Get
                Return New RXClass(Obj.DxfName)
            End Get
        End Property
        Public Shared Operator =(A As ObjectId, B As ObjectId) As Boolean
            Return A.Obj Is B.Obj
        End Operator
        Public Shared Operator <>(A As ObjectId, B As ObjectId) As Boolean
            Return A.Obj IsNot B.Obj
        End Operator
    End Structure

    Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
        Public Sub New()
        End Sub
        Public Sub New(Ids As ObjectId())
            MyBase.New(Ids)
        End Sub
    End Class

    Public Class TypedValue
        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object
        Public Sub New(TypeCode As Integer, Value As Object)
            Me.TypeCode = CShort(TypeCode)
            Me.Value = Value
        End Sub
    End Class

    Public Class ResultBuffer
        Inherits List(Of TypedValue)
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Structure Extents2d
        Public ReadOnly Property MinPoint As Point2d
        Public ReadOnly Property MaxPoint As Point2d
        Public Sub New(MinX As Double, MinY As Double, MaxX As Double, MaxY As Double)
            MinPoint = New Point2d(MinX, MinY)
            MaxPoint = New Point2d(MaxX, MaxY)
        End Sub
    End Structure

    ''' <summary>
    ''' Base of every drawing object. An object becomes database-resident, with a handle and an
    ''' ObjectId, when a table or block takes it; erasing only sets a flag that the tables honour.
    ''' </summary>
    Public MustInherit Class DBObject
        Implements IDisposable
        Friend pDatabase As Database
        Friend pHandle As Long
        Friend pErased As Boolean
        Private pWriteEnabled As Boolean = True

        Friend MustOverride ReadOnly Property DxfName As String
        ''' <summary>What the host prints of the object, after its type and properties.</summary>
        Friend Overridable Function Describe() As String
            Return ""
        End Function

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(pDatabase Is Nothing, ObjectId.Null, New ObjectId(Me))
            End Get
        End Property
        Public ReadOnly Property Database As Database
            Get
                Return pDatabase
            End Get
        End Property
        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(pHandle)
            End Get
        End Property
        Public ReadOnly Property IsErased As Boolean
            Get
                Return pErased
            End Get
        End Property
        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return pWriteEnabled
            End Get
        End Property
        Friend Sub Open(Mode As OpenMode)
            pWriteEnabled = (Mode = OpenMode.ForWrite)
        End Sub
        Public Sub UpgradeOpen()
            pWriteEnabled = True
        End Sub
        Public Property XData As ResultBuffer

        ''' <summary>A copy outside the database; subclasses copy their own lists.</summary>
        Public Overridable Function Clone() As Object
            Dim Copy As DBObject = CType(MemberwiseClone(), DBObject)
            Copy.pDatabase = Nothing
            Copy.pHandle = 0
            Copy.pErased = False
            Return Copy
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' An object with layer, colour, linetype and lineweight. A new entity takes the current layer
    ''' and the ByLayer linetype when it is appended to a block without them.
    ''' </summary>
    Public MustInherit Class Entity
        Inherits DBObject
        Public Property LayerId As ObjectId
        Public Property LinetypeId As ObjectId
        Public Property Color As Teigha.Colors.Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByLayer, 256)
        Public Property LineWeight As LineWeight = LineWeight.ByLayer

        ''' <summary>The layer's name; setting it looks the layer up in the working database.</summary>
        Public Property Layer As String
            Get
                Return If(LayerId.IsValid, CType(LayerId.Obj, SymbolTableRecord).Name, "0")
            End Get
            Set(value As String)
                Dim Db As Database = If(pDatabase, HostApplicationServices.WorkingDatabase)
                LayerId = CType(Db.LayerTableId.Obj, SymbolTable)(value)
            End Set
        End Property
        Public ReadOnly Property Linetype As String
            Get
                Return If(LinetypeId.IsValid, CType(LinetypeId.Obj, SymbolTableRecord).Name, "ByLayer")
            End Get
        End Property
    End Class

    ''' <summary>The objects a transaction added, removed again when it ends without Commit.</summary>
    Public Class Transaction
        Implements IDisposable
        Private ReadOnly pManager As TransactionManager
        Private pCommitted As Boolean
        Friend ReadOnly Added As New List(Of DBObject)

        Friend Sub New(Manager As TransactionManager)
            pManager = Manager
        End Sub
        Public Function GetObject(Id As ObjectId, Mode As OpenMode) As DBObject
            If Id.IsNull Then Throw New Teigha.Runtime.Exception("eNullObjectId")
            If Id.IsErased Then Throw New Teigha.Runtime.Exception("eWasErased")
            Id.Obj.Open(Mode)
            Return Id.Obj
        End Function
        ''' <summary>The object was registered with this transaction when it became resident.</summary>
        Public Sub AddNewlyCreatedDBObject(Obj As DBObject, Add As Boolean)
        End Sub
        Public Sub Commit()
            pCommitted = True
            pManager.Ending(Me)
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            If pCommitted Then Return
            For Each Obj As DBObject In Added
                Obj.pErased = True
            Next
            pManager.Ending(Me)
        End Sub
    End Class

    Public Class TransactionManager
        Private ReadOnly pOpen As New List(Of Transaction)
        Public Function StartTransaction() As Transaction
            Dim Tr As New Transaction(Me)
            pOpen.Add(Tr)
            Return Tr
        End Function
        Friend Sub Added(Obj As DBObject)
            If pOpen.Count > 0 Then pOpen(pOpen.Count - 1).Added.Add(Obj)
        End Sub
        ''' <summary>A committed inner transaction hands what it added on to the outer one.</summary>
        Friend Sub Ending(Tr As Transaction)
            Dim i As Integer = pOpen.IndexOf(Tr)
            If i < 0 Then Return
            pOpen.RemoveAt(i)
            If i > 0 Then pOpen(i - 1).Added.AddRange(Tr.Added)
        End Sub
    End Class

    ''' <summary>
    ''' A drawing: its tables, its objects and its settings. A default drawing has model and paper
    ''' space, layer 0, the linetypes ByLayer, ByBlock and Continuous, the text style Standard and the
    ''' registered application ACAD.
    ''' </summary>
    Public Class Database
        Implements IDisposable
        Private pNextHandle As Long = 1
        Public ReadOnly Property TransactionManager As New TransactionManager
        Public ReadOnly Property BlockTableId As ObjectId
        Public ReadOnly Property LayerTableId As ObjectId
        Public ReadOnly Property LinetypeTableId As ObjectId
        Public ReadOnly Property TextStyleTableId As ObjectId
        Public ReadOnly Property RegAppTableId As ObjectId
        Public ReadOnly Property ByLayerLinetype As ObjectId
        Public ReadOnly Property ByBlockLinetype As ObjectId
        Public ReadOnly Property ContinuousLinetype As ObjectId
        Public Property Clayer As ObjectId
        Public Property Textstyle As ObjectId

        Public Sub New(BuildDefaultDrawing As Boolean, NoDocument As Boolean)
            BlockTableId = AddObject(New BlockTable)
            LayerTableId = AddObject(New LayerTable)
            LinetypeTableId = AddObject(New LinetypeTable)
            TextStyleTableId = AddObject(New TextStyleTable)
            RegAppTableId = AddObject(New RegAppTable)
            If Not BuildDefaultDrawing Then Return
            Dim Blocks As SymbolTable = CType(BlockTableId.Obj, SymbolTable)
            Blocks.Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
            Dim Linetypes As SymbolTable = CType(LinetypeTableId.Obj, SymbolTable)
            ByLayerLinetype = Linetypes.Add(New LinetypeTableRecord With {.Name = "ByLayer"})
            ByBlockLinetype = Linetypes.Add(New LinetypeTableRecord With {.Name = "ByBlock"})
            ContinuousLinetype = Linetypes.Add(New LinetypeTableRecord With {.Name = "Continuous"})
            Clayer = CType(LayerTableId.Obj, SymbolTable).Add(New LayerTableRecord With {.Name = "0"})
            Textstyle = CType(TextStyleTableId.Obj, SymbolTable).Add(New TextStyleTableRecord With {.Name = "Standard"})
            CType(RegAppTableId.Obj, SymbolTable).Add(New RegAppTableRecord With {.Name = "ACAD"})
        End Sub

        ''' <summary>Makes the object resident here, with the next handle.</summary>
        Friend Function AddObject(Obj As DBObject) As ObjectId
            Obj.pDatabase = Me
            Obj.pHandle = pNextHandle
            pNextHandle += 1
            TransactionManager.Added(Obj)
            Return Obj.ObjectId
        End Function

        ''' <summary>
        ''' Adds the linetype Name, as an AutoCAD .LIN file defines it in a header line
        ''' "*NAME,description" (its pattern is not kept: nothing is drawn). Throws when the file does
        ''' not define it.
        ''' </summary>
        Public Sub LoadLineTypeFile(Name As String, FileName As String)
            For Each Line As String In System.IO.File.ReadAllLines(FileName)
                Dim Header As String = Line.Split(","c)(0).Trim
                If Header.StartsWith("*") AndAlso String.Equals(Header.Substring(1).Trim, Name, StringComparison.OrdinalIgnoreCase) Then
                    CType(LinetypeTableId.Obj, SymbolTable).Add(New LinetypeTableRecord With {.Name = Header.Substring(1).Trim})
                    Return
                End If
            Next
            Throw New Teigha.Runtime.Exception("eUndefinedLineType (" & Name & ")")
        End Sub

        ''' <summary>No DWG reader can be had: the side database stays empty.</summary>
        Public Sub ReadDwgFile(FileName As String, Share As System.IO.FileShare, AllowCPConversion As Boolean, Password As String)
            If Not System.IO.File.Exists(FileName) Then Throw New Teigha.Runtime.Exception("eFileNotFound (" & FileName & ")")
        End Sub

        ''' <summary>Makes a block definition named BlockName holding the model space of Source.</summary>
        Public Function Insert(BlockName As String, Source As Database, PreserveSourceDatabase As Boolean) As ObjectId
            Dim Blocks As SymbolTable = CType(BlockTableId.Obj, SymbolTable)
            If Blocks.Has(BlockName) Then Return Blocks(BlockName)
            Dim Def As New BlockTableRecord With {.Name = BlockName}
            Dim Id As ObjectId = Blocks.Add(Def)
            Dim SourceBlocks As SymbolTable = CType(Source.BlockTableId.Obj, SymbolTable)
            If SourceBlocks.Has(BlockTableRecord.ModelSpace) Then
                For Each EntId As ObjectId In CType(SourceBlocks(BlockTableRecord.ModelSpace).Obj, BlockTableRecord)
                    Def.AppendEntity(CType(EntId.Obj.Clone, Entity))
                Next
            End If
            Return Id
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class HostApplicationServices
        Public Shared ReadOnly Property Current As New HostApplicationServices
        ''' <summary>The active drawing, which takes entities that are not in a database yet.</summary>
        Public Shared Property WorkingDatabase As Database

        ''' <summary>Looks in the host program's folder, then the current folder; throws when neither has the file.</summary>
        Public Function FindFile(FileName As String, Db As Database, Hint As FindFileHint) As String
            Dim HostFolder As String = System.IO.Path.GetDirectoryName(GetType(HostApplicationServices).Assembly.Location)
            For Each Folder As String In {HostFolder, Environment.CurrentDirectory}
                Dim Found As String = System.IO.Path.Combine(Folder, FileName)
                If System.IO.File.Exists(Found) Then Return Found
            Next
            Throw New Teigha.Runtime.Exception("eFileNotFound (" & FileName & ")")
        End Function
    End Class

End Namespace
