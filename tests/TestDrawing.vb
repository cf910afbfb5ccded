' The drawing, the active document and the messages are one for the whole process, as in the CAD
' program, so the tests run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>What the tests share: a new drawing as the host opens it, its model space, a scratch folder.</summary>
Public Module TestDrawing

    ''' <summary>A new empty drawing, made the active document.</summary>
    Public Function NewDocument() As Bricscad.ApplicationServices.Document
        Return Bricscad.ApplicationServices.Application.DocumentManager.Add("")
    End Function

    ''' <summary>The model-space entities of the drawing, in drawing order.</summary>
    Public Function Drawn(Doc As Bricscad.ApplicationServices.Document) As List(Of Entity)
        Using TrAct As Transaction = Doc.Database.TransactionManager.StartTransaction
            Dim ModSp As BlockTableRecord = TORTERIOAcadConn.getModelSpace(TrAct, Doc.Database, Teigha.DatabaseServices.OpenMode.ForRead)
            Return ModSp.Cast(Of ObjectId).Select(Function(Id) CType(TrAct.GetObject(Id, Teigha.DatabaseServices.OpenMode.ForRead), Entity)).ToList
        End Using
    End Function

    ''' <summary>The layer table record of that name.</summary>
    Public Function Layer(Doc As Bricscad.ApplicationServices.Document, Name As String) As LayerTableRecord
        Using TrAct As Transaction = Doc.Database.TransactionManager.StartTransaction
            Dim Layers As LayerTable = CType(TrAct.GetObject(Doc.Database.LayerTableId, Teigha.DatabaseServices.OpenMode.ForRead), LayerTable)
            Return CType(TrAct.GetObject(Layers(Name), Teigha.DatabaseServices.OpenMode.ForRead), LayerTableRecord)
        End Using
    End Function

    ''' <summary>The name of the linetype record behind the id.</summary>
    Public Function LinetypeName(Doc As Bricscad.ApplicationServices.Document, Id As ObjectId) As String
        Using TrAct As Transaction = Doc.Database.TransactionManager.StartTransaction
            Return CType(TrAct.GetObject(Id, Teigha.DatabaseServices.OpenMode.ForRead), LinetypeTableRecord).Name
        End Using
    End Function

    ''' <summary>Whether Act adds a message.</summary>
    Public Function Reports(Act As Action) As Boolean
        Dim Before As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID
        Act()
        Return TORTERIOTools.TORTERIOMessaging.MessagesLastID > Before
    End Function

    ''' <summary>A new empty folder for shapefiles.</summary>
    Public Function ScratchFolder() As String
        Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath, "torterio-" & Guid.NewGuid.ToString("N"))
        IO.Directory.CreateDirectory(Folder)
        Return Folder
    End Function

End Module
