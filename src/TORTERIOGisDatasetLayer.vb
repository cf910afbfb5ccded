Partial Public Class TORTERIOGisDataset

    ''' <summary>
    ''' Name, colour, lineweight and linetype of the entity's layer into the LAY* fields, the way
    ''' getGenericDispProps reads them back: an index colour as LAYCOL256, any other as "R,G,B" in
    ''' LAYCOLRGB, the lineweight in millimetres (none for the default lineweight).
    ''' </summary>
    Private Sub addRecord_EvalLayerProperties(ByRef Row As DataRow, ByRef Ent As Entity, ByRef TrAct As Transaction)
        Dim LayerRec As LayerTableRecord = CType(TrAct.GetObject(Ent.LayerId, Teigha.DatabaseServices.OpenMode.ForRead), LayerTableRecord)
        setFieldVal(Row, FieldName_GeomLayName, LayerRec.Name)
        If LayerRec.Color.ColorMethod = Teigha.Colors.ColorMethod.ByAci Then
            setFieldVal(Row, FieldName_GeomLayCol256, LayerRec.Color.ColorIndex)
        Else
            setFieldVal(Row, FieldName_GeomLayColRGB, LayerRec.Color.Red.ToString & "," & LayerRec.Color.Green.ToString & "," & LayerRec.Color.Blue.ToString)
        End If
        If LayerRec.LineWeight >= 0 Then setFieldVal(Row, FieldName_GeomLayLineweight, Val(LayerRec.LineWeight) * 0.01)
        Dim LinetypeRec As LinetypeTableRecord = CType(TrAct.GetObject(LayerRec.LinetypeObjectId, Teigha.DatabaseServices.OpenMode.ForRead), LinetypeTableRecord)
        setFieldVal(Row, FieldName_GeomLayLinetype, LinetypeRec.Name)
    End Sub

End Class
