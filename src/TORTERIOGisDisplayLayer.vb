Partial Public Class TORTERIOGisDisplay
    Partial Public Class GisDisplayProperties
        Partial Public Class DisplayPropertyItem

            ''' <summary>
            ''' The layer LayerName names for the row, created with the rule's layer colour, linetype
            ''' and lineweight when the drawing lacks it; the current layer when the name is empty.
            ''' </summary>
            Private Function getLayerID(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByRef Row As DataRow) As ObjectId
                Return getLayerID(TrAct, AcadDocDB, Row, Me.LayerName, Me.LayerColor256, Me.LayerColorRGB, Me.LayerColorDefault, Me.LayerLinetypeName, Me.LayerLineweight, Me.LayerLineweightDefault, Me.pCachedLayerID, Me.pCachedLayerName)
            End Function

            ''' <summary>The same for the fill layer, from the FillLayer* properties.</summary>
            Private Function getFillLayerID(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByRef Row As DataRow) As ObjectId
                Return getLayerID(TrAct, AcadDocDB, Row, Me.FillLayerName, Me.FillLayerColor256, Me.FillLayerColorRGB, Me.FillLayerColorDefault, Me.FillLayerLinetypeName, Me.FillLayerLineweight, Me.FillLayerLineweightDefault, Me.pCachedFillLayerID, Me.pCachedFillLayerName)
            End Function

            ''' <summary>
            ''' The last layer found is kept with its name, so rows on the same layer skip the table.
            ''' A layer that cannot be created is reported, and the current layer is used.
            ''' </summary>
            Private Function getLayerID(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByRef Row As DataRow, LayerNameStr As String, Color256Str As String, ColorRGBStr As String, ColorDefault As Teigha.Colors.Color, LinetypeStr As String, LineweightStr As String, LineweightDefault As LineWeight, ByRef CachedID As ObjectId, ByRef CachedName As String) As ObjectId
                Dim layName As String = Me.getString(LayerNameStr, Row).Trim
                If String.IsNullOrEmpty(layName) Then Return AcadDocDB.Clayer
                If CachedID.IsValid AndAlso Not CachedID.IsErased AndAlso CachedName.ToUpper = layName.ToUpper Then Return CachedID

                Try
                    Dim LayerTab As LayerTable = CType(TrAct.GetObject(AcadDocDB.LayerTableId, Teigha.DatabaseServices.OpenMode.ForRead), LayerTable)
                    If LayerTab.Has(layName) Then
                        CachedID = LayerTab(layName)
                    Else
                        Dim LayerRec As New LayerTableRecord
                        LayerRec.Name = layName
                        LayerRec.Color = Me.getColor(Color256Str, ColorRGBStr, ColorDefault, Row, AcadDocDB, False, False)
                        LayerRec.LinetypeObjectId = Me.getLinetype(LinetypeStr, AcadDocDB.ContinuousLinetype, TrAct, AcadDocDB, Row, False, False)
                        LayerRec.LineWeight = Me.getLineweight(LineweightStr, LineweightDefault, Row, AcadDocDB, False, False)
                        LayerTab.UpgradeOpen()
                        CachedID = LayerTab.Add(LayerRec)
                        TrAct.AddNewlyCreatedDBObject(LayerRec, True)
                    End If
                    CachedName = layName
                    Return CachedID
                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error layer could not be created (" & layName & ")", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.AllAndInfo, False, Nothing)
                    Return AcadDocDB.Clayer
                End Try
            End Function

        End Class
    End Class
End Class
