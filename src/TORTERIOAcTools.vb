Namespace TORTERIOAcadConn

    ''' <summary>Helpers for drawing objects: spaces, selections, texts, blocks and polylines.</summary>
    Public Module TORTERIOAcTools

        Public Function getModelSpace(TrAct As Transaction, AcadDocDB As Database, Mode As Teigha.DatabaseServices.OpenMode) As BlockTableRecord
            Dim BlTab As BlockTable = CType(TrAct.GetObject(AcadDocDB.BlockTableId, Teigha.DatabaseServices.OpenMode.ForRead), BlockTable)
            Return CType(TrAct.GetObject(BlTab(BlockTableRecord.ModelSpace), Mode), BlockTableRecord)
        End Function

        ''' <summary>
        ''' Selects the entities of the given DXF names (a comma list), on the given layers (a comma
        ''' list with wildcards) when LayerFilterUse is set: all of them, or the user's choice when
        ''' SelManual. Returns Nothing when nothing was selected.
        ''' </summary>
        Public Function getSelectionSet_ByObjectType(Ed As Bricscad.EditorInput.Editor, ObjectTypes As String, LayerNames As String, LayerFilterUse As Boolean, SelManual As Boolean, SelMessage As String) As Bricscad.EditorInput.SelectionSet
            Dim FilterValues As New List(Of TypedValue) From {New TypedValue(DxfCode.Start, ObjectTypes)}
            If LayerFilterUse AndAlso Not String.IsNullOrEmpty(LayerNames) Then FilterValues.Add(New TypedValue(DxfCode.LayerName, LayerNames))
            Dim Filter As New Bricscad.EditorInput.SelectionFilter(FilterValues.ToArray)
            Dim Result As Bricscad.EditorInput.PromptSelectionResult
            If SelManual Then
                Result = Ed.GetSelection(New Bricscad.EditorInput.PromptSelectionOptions With {.MessageForAdding = SelMessage}, Filter)
            Else
                Result = Ed.SelectAll(Filter)
            End If
            Return If(Result.Status = Bricscad.EditorInput.PromptStatus.OK, Result.Value, Nothing)
        End Function

        ''' <summary>
        ''' Selects curves (the types of CadGeomType_LINE) as getSelectionSet_ByObjectType does and
        ''' keeps those that are closed, or whose ends meet, when ClosedOnly, and the others when
        ''' OpenOnly. With ShowCount the number found goes to the command line.
        ''' </summary>
        Public Function selectMultipleCurves(TrAct As Transaction, AcadDoc As Bricscad.ApplicationServices.Document, SelMessage As String, LayerNames As String, LayerFilterUse As Boolean, Mode As Teigha.DatabaseServices.OpenMode, ClosedOnly As Boolean, OpenOnly As Boolean, SelManual As Boolean, ShowCount As Boolean) As ObjectIdCollection
            Dim CurveIDs As New ObjectIdCollection
            Dim SelSet As Bricscad.EditorInput.SelectionSet = getSelectionSet_ByObjectType(AcadDoc.Editor, String.Join(",", TORTERIOGisGlobals.CadGeomType_LINE), LayerNames, LayerFilterUse, SelManual, SelMessage)
            If SelSet IsNot Nothing Then
                For Each ID As ObjectId In SelSet.GetObjectIds
                    Dim Crv As Curve = CType(TrAct.GetObject(ID, Mode), Curve)
                    Dim isClosed As Boolean = Crv.Closed OrElse Crv.StartPoint.DistanceTo(Crv.EndPoint) <= TORTERIOGisGlobals.Tolerance
                    If (isClosed OrElse Not ClosedOnly) AndAlso (Not isClosed OrElse Not OpenOnly) Then CurveIDs.Add(ID)
                Next
            End If
            If ShowCount Then TORTERIOAcConn.AcSendMessage(CurveIDs.Count & " curves selected", True, False, False)
            Return CurveIDs
        End Function

        ''' <summary>The insertion point of a left-aligned text, its alignment point otherwise.</summary>
        Public Function getTextPositionPoint(Text As DBText) As Point3d
            Return If(isLeftAligned(Text), Text.Position, Text.AlignmentPoint)
        End Function

        ''' <summary>The text's insertion point, whatever its alignment.</summary>
        Public Function getTextPositionPoint2(Text As DBText) As Point3d
            Return Text.Position
        End Function

        ''' <summary>Places the text at Pnt: its insertion point when left-aligned, its alignment point otherwise.</summary>
        Public Sub setPositionPoint(Text As DBText, Pnt As Point3d)
            Text.Position = Pnt
            If Not isLeftAligned(Text) Then Text.AlignmentPoint = Pnt
        End Sub

        Private Function isLeftAligned(Text As DBText) As Boolean
            Return Text.HorizontalMode = TextHorizontalMode.TextLeft AndAlso Text.VerticalMode = TextVerticalMode.TextBase
        End Function

        ''' <summary>The drawing's block definition of that name, or Nothing.</summary>
        Public Function getBlockDef(TrAct As Transaction, AcadDocDB As Database, BlockName As String, Mode As Teigha.DatabaseServices.OpenMode) As BlockTableRecord
            Dim BlTab As BlockTable = CType(TrAct.GetObject(AcadDocDB.BlockTableId, Teigha.DatabaseServices.OpenMode.ForRead), BlockTable)
            If Not BlTab.Has(BlockName) Then Return Nothing
            Return CType(TrAct.GetObject(BlTab(BlockName), Mode), BlockTableRecord)
        End Function

        ''' <summary>
        ''' Inserts the block into Space on the named layer, or on LayerID when no name is given, with
        ''' an attribute reference for each attribute definition of the block. A failure is reported
        ''' with MsgType when ShowErrors, and gives ObjectId.Null.
        ''' </summary>
        Public Function BlockRefInsert(TrAct As Transaction, Space As BlockTableRecord, BlockName As String, LayerName As String, Position As Point3d, LayerID As ObjectId, Scale As Scale3d, RotationRad As Double, ShowErrors As Boolean, MsgType As TORTERIOTools.TORTERIOMessaging.MsgTypes) As ObjectId
            Try
                Dim BlockDef As BlockTableRecord = getBlockDef(TrAct, Space.Database, BlockName, Teigha.DatabaseServices.OpenMode.ForRead)
                Dim BlRef As New BlockReference(Position, BlockDef.ObjectId)
                If String.IsNullOrEmpty(LayerName) Then BlRef.LayerId = LayerID Else BlRef.Layer = LayerName
                BlRef.ScaleFactors = Scale
                BlRef.Rotation = RotationRad
                Space.AppendEntity(BlRef)
                TrAct.AddNewlyCreatedDBObject(BlRef, True)
                For Each EntID As ObjectId In BlockDef
                    If EntID.ObjectClass.DxfName = "ATTDEF" Then
                        Dim AttRef As New AttributeReference
                        AttRef.SetAttributeFromBlock(CType(TrAct.GetObject(EntID, Teigha.DatabaseServices.OpenMode.ForRead), AttributeDefinition), BlRef.BlockTransform)
                        BlRef.AttributeCollection.AppendAttribute(AttRef)
                        TrAct.AddNewlyCreatedDBObject(AttRef, True)
                    End If
                Next
                Return BlRef.ObjectId
            Catch ex As Exception
                If ShowErrors Then TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error creating entity (" & BlockName & ")", ex, MsgType)
                Return ObjectId.Null
            End Try
        End Function

        ''' <summary>
        ''' Gives every attribute tagged Tag the value, comparing tags ignoring case unless
        ''' CaseSensitive; with OnlyIfEmpty only attributes without a value. Returns whether one was set.
        ''' </summary>
        Public Function BlockRefSetAttValue(TrAct As Transaction, Attributes As AttributeCollection, Tag As String, Value As String, CaseSensitive As Boolean, OnlyIfEmpty As Boolean) As Boolean
            Dim Found As Boolean = False
            For Each AttID As ObjectId In Attributes
                Dim AttRef As AttributeReference = CType(TrAct.GetObject(AttID, Teigha.DatabaseServices.OpenMode.ForWrite), AttributeReference)
                If String.Equals(AttRef.Tag, Tag, If(CaseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)) AndAlso (Not OnlyIfEmpty OrElse String.IsNullOrEmpty(AttRef.TextString)) Then
                    AttRef.TextString = Value
                    Found = True
                End If
            Next
            Return Found
        End Function

        ''' <summary>
        ''' The vertices of a polyline with their bulges, read through the curve's parameters: vertex
        ''' i lies at parameter i, and the bulge (the tangent of a quarter of the swept angle, positive
        ''' counter-clockwise) follows from how far the segment's middle lies off its chord.
        ''' </summary>
        <System.Runtime.CompilerServices.Extension>
        Public Function getBulgeArr(Pl As Curve) As BulgeVertexCollection
            Dim Vertices As New BulgeVertexCollection
            Dim Count As Integer = CInt(Pl.EndParam) + If(Pl.Closed, 0, 1)
            For i As Integer = 0 To Count - 1
                Dim P1 As Point3d = Pl.GetPointAtParameter(i)
                Dim Bulge As Double = 0
                If i < Pl.EndParam Then
                    Dim Chord As Vector3d = Pl.GetPointAtParameter(i + 1) - P1
                    Dim ToMid As Vector3d = Pl.GetPointAtParameter(i + 0.5) - P1
                    If Chord.Length > 0 Then Bulge = -2 * (Chord.X * ToMid.Y - Chord.Y * ToMid.X) / (Chord.Length ^ 2)
                End If
                Vertices.Add(New BulgeVertex(New Point2d(P1.X, P1.Y), Bulge))
            Next
            Return Vertices
        End Function

    End Module

End Namespace
