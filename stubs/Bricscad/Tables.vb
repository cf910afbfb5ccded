' Stand-in of the CAD program's .NET API (BricsCAD, Teigha.DatabaseServices): the symbol tables of a
' drawing and their records, with only the members the plug-in calls.
Namespace Teigha.DatabaseServices

    ''' <summary>Records by name, compared ignoring case; erased records no longer count.</summary>
    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Private ReadOnly pRecords As New List(Of SymbolTableRecord)

        Private Function Find(Name As String) As SymbolTableRecord
            ' Erased records are skipped here, so Has, the indexer and Add's duplicate check
            ' ignore them. In the real BricsCAD API, as in AutoCAD's, Has and the indexer can
            ' still find a record that has been erased.
            Return pRecords.FirstOrDefault(Function(R) Not R.IsErased AndAlso String.Equals(R.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function
        Public Function Has(Name As String) As Boolean
            Return Find(Name) IsNot Nothing
        End Function
        Default Public ReadOnly Property Item(Name As String) As ObjectId
            Get
                Dim Record As SymbolTableRecord = Find(Name)
                If Record Is Nothing Then Throw New Teigha.Runtime.Exception("eKeyNotFound (" & Name & ")")
                Return Record.ObjectId
            End Get
        End Property
        Public Function Add(Record As SymbolTableRecord) As ObjectId
            If Has(Record.Name) Then Throw New Teigha.Runtime.Exception("eDuplicateRecordName (" & Record.Name & ")")
            pRecords.Add(Record)
            ' A layer without a linetype gets Continuous.
            If TypeOf Record Is LayerTableRecord AndAlso CType(Record, LayerTableRecord).LinetypeObjectId.IsNull Then CType(Record, LayerTableRecord).LinetypeObjectId = pDatabase.ContinuousLinetype
            Return pDatabase.AddObject(Record)
        End Function
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return pRecords.Where(Function(R) Not R.IsErased).Select(Function(R) R.ObjectId).GetEnumerator
        End Function
        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String = ""
    End Class

    Public Class BlockTable
        Inherits SymbolTable
        Friend Overrides ReadOnly Property DxfName As String = "BLOCK_TABLE"
    End Class

    ''' <summary>A block definition, or model or paper space, holding its entities.</summary>
    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)
        Public Const ModelSpace As String = "*Model_Space"
        Private ReadOnly pEntities As New List(Of Entity)
        Friend Overrides ReadOnly Property DxfName As String = "BLOCK_RECORD"

        Public Function AppendEntity(Ent As Entity) As ObjectId
            pEntities.Add(Ent)
            If Ent.LayerId.IsNull Then Ent.LayerId = pDatabase.Clayer
            If Ent.LinetypeId.IsNull Then Ent.LinetypeId = pDatabase.ByLayerLinetype
            Return pDatabase.AddObject(Ent)
        End Function
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return pEntities.Where(Function(E) Not E.IsErased).Select(Function(E) E.ObjectId).GetEnumerator
        End Function
        Private Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class LayerTable
        Inherits SymbolTable
        Friend Overrides ReadOnly Property DxfName As String = "LAYER_TABLE"
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
        Friend Overrides ReadOnly Property DxfName As String = "LAYER"
        Public Property Color As Teigha.Colors.Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, 7)
        Public Property LinetypeObjectId As ObjectId
        Public Property LineWeight As LineWeight = LineWeight.ByLineWeightDefault
    End Class

    Public Class LinetypeTable
        Inherits SymbolTable
        Friend Overrides ReadOnly Property DxfName As String = "LTYPE_TABLE"
    End Class

    Public Class LinetypeTableRecord
        Inherits SymbolTableRecord
        Friend Overrides ReadOnly Property DxfName As String = "LTYPE"
    End Class

    Public Class TextStyleTable
        Inherits SymbolTable
        Friend Overrides ReadOnly Property DxfName As String = "STYLE_TABLE"
    End Class

    Public Class TextStyleTableRecord
        Inherits SymbolTableRecord
        Friend Overrides ReadOnly Property DxfName As String = "STYLE"
    End Class

    Public Class RegAppTable
        Inherits SymbolTable
        Friend Overrides ReadOnly Property DxfName As String = "APPID_TABLE"
    End Class

    Public Class RegAppTableRecord
        Inherits SymbolTableRecord
        Friend Overrides ReadOnly Property DxfName As String = "APPID"
    End Class

End Namespace
