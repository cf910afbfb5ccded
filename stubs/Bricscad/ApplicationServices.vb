' Stand-in of the CAD program's .NET API (BricsCAD, Bricscad.ApplicationServices and
' Bricscad.EditorInput): the application, its documents and the editor of a document. There is no
' screen and no pointing device: messages go to standard output and a selection takes what a filter
' finds in model space.
Namespace Bricscad.ApplicationServices

    Public Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
        ''' <summary>The application's automation object, called late-bound (there is no COM here).</summary>
        Public Shared ReadOnly Property AcadApplication As Object = New AcadApplicationObject
    End Class

    ''' <summary>The automation object's only called method: nothing to zoom without a screen.</summary>
    Public Class AcadApplicationObject
        Public Sub ZoomExtents()
        End Sub
    End Class

    Public Class DocumentCollection
        Private pActive As Document
        Public ReadOnly Property MdiActiveDocument As Document
            Get
                Return pActive
            End Get
        End Property
        ''' <summary>Opens a new empty drawing and makes it the active document.</summary>
        Public Function Add(TemplateFileName As String) As Document
            pActive = New Document(New Database(True, False))
            HostApplicationServices.WorkingDatabase = pActive.Database
            Return pActive
        End Function
    End Class

    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Bricscad.EditorInput.Editor
        Friend Sub New(Database As Database)
            Me.Database = Database
            Editor = New Bricscad.EditorInput.Editor(Database)
        End Sub
        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace

Namespace Bricscad.EditorInput

    Public Enum PromptStatus
        [Error] = -5001
        Cancel = -5002
        None = 5000
        OK = 5100
    End Enum

    Public Class SelectionFilter
        Friend ReadOnly Values As TypedValue()
        Public Sub New(Values As TypedValue())
            Me.Values = Values
        End Sub
    End Class

    Public Class PromptSelectionOptions
        Public Property MessageForAdding As String = ""
    End Class

    Public Class SelectionSet
        Private ReadOnly pIds As ObjectId()
        Friend Sub New(Ids As ObjectId())
            pIds = Ids
        End Sub
        Public ReadOnly Property Count As Integer
            Get
                Return pIds.Length
            End Get
        End Property
        Public Function GetObjectIds() As ObjectId()
            Return pIds
        End Function
    End Class

    Public Class PromptSelectionResult
        Public ReadOnly Property Status As PromptStatus
        Public ReadOnly Property Value As SelectionSet
        Friend Sub New(Status As PromptStatus, Value As SelectionSet)
            Me.Status = Status
            Me.Value = Value
        End Sub
    End Class

    Public Class Editor
        Private ReadOnly pDatabase As Database
        Friend Sub New(Database As Database)
            pDatabase = Database
        End Sub

        Public Sub WriteMessage(Message As String, ParamArray Parameter As Object())
            Console.Write(String.Format(Message, Parameter))
        End Sub
        Public Sub UpdateScreen()
        End Sub

        ''' <summary>
        ''' The model-space entities that pass the filter: DXF names (code 0) and layer names (code 8),
        ''' each a comma list with * and ? wildcards, compared ignoring case. Nothing found is an error.
        ''' </summary>
        Public Function SelectAll(Filter As SelectionFilter) As PromptSelectionResult
            Dim ModelSpace As BlockTableRecord = CType(CType(pDatabase.BlockTableId.Obj, SymbolTable)(BlockTableRecord.ModelSpace).Obj, BlockTableRecord)
            Dim Ids As ObjectId() = ModelSpace.Cast(Of ObjectId).Where(Function(Id) Filter.Values.All(Function(V) Matches(Id, V))).ToArray
            If Ids.Length = 0 Then Return New PromptSelectionResult(PromptStatus.Error, Nothing)
            Return New PromptSelectionResult(PromptStatus.OK, New SelectionSet(Ids))
        End Function
        ''' <summary>No pointing device here: the prompt is shown and the selection is made as SelectAll makes it.</summary>
        Public Function GetSelection(Options As PromptSelectionOptions, Filter As SelectionFilter) As PromptSelectionResult
            WriteMessage(vbLf & Options.MessageForAdding)
            Return SelectAll(Filter)
        End Function

        Private Shared Function Matches(Id As ObjectId, Value As TypedValue) As Boolean
            Dim Text As String
            Select Case Value.TypeCode
                Case DxfCode.Start
                    Text = Id.ObjectClass.DxfName
                Case DxfCode.LayerName
                    Text = CType(Id.Obj, Entity).Layer
                Case Else
                    Return True
            End Select
            Return CStr(Value.Value).Split(","c).Any(Function(Pattern) System.Text.RegularExpressions.Regex.IsMatch(Text,
                "^" & System.Text.RegularExpressions.Regex.Escape(Pattern.Trim).Replace("\*", ".*").Replace("\?", ".") & "$",
                System.Text.RegularExpressions.RegexOptions.IgnoreCase))
        End Function
    End Class

End Namespace
