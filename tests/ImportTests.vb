''' <summary>The three imports as the commands join them: a shapefile read, then drawn with the rule set.</summary>
Public Class ImportTests

    ''' <summary>DKM point and line shapefiles of the GNR and VGG kinds, written by the plug-in itself.</summary>
    Private Shared Function DkmFiles() As String()
        Dim Folder As String = ScratchFolder()
        ' A two-dimensional point dataset; the widths set the column sizes in the shapefile's
        ' table, and ROT_GNR keeps 3 decimals.
        Dim Gnr As New TORTERIOGisDataset("K1GNR", TORTERIOGisDataset.GisType.Point, TORTERIOGisDataset.GisSubType.XY)
        Gnr.addField("RSTATUS", GetType(String), 1)
        Gnr.addField("TYP", GetType(Integer), 3)
        Gnr.addField("GNR", GetType(String), 20)
        Gnr.addField("ROT_GNR", GetType(Double), 10, 3)
        ' One record at (100,200), expected back as the block's insertion point.
        Dim Row As DataRow = Gnr.addRecord(New TORTERIOGisGeom.GisPoint(100, 200))
        Gnr.setFieldVal(Row, "RSTATUS", "E")
        ' TYP 2 is expected to reach the block name GN2 under the two-letter rule set.
        Gnr.setFieldVal(Row, "TYP", 2)
        Gnr.setFieldVal(Row, "GNR", "123/4")
        ' 90 is expected back as a rotation of π/2, so the rule set reads this value in degrees.
        Gnr.setFieldVal(Row, "ROT_GNR", 90)
        ' The arguments mean no overwrite, no internal columns and failures reported, as
        ' ShapefileTests uses them.
        Gnr.saveDatasetToSHP(IO.Path.Combine(Folder, "K1GNR.shp"), False, False, True)

        Dim Vgg As New TORTERIOGisDataset("K1VGG", TORTERIOGisDataset.GisType.PolyLine, TORTERIOGisDataset.GisSubType.XY)
        Vgg.addField("VGG", GetType(Integer), 3)
        ' Each code gets its own line at y = code, stored in record order: 3 first, then 5.
        For Each Code As Integer In {3, 5}
            Dim Line As New TORTERIOGisGeom.GisPolyline(New List(Of List(Of TORTERIOGisGeom.GisPoint)) From {
                New List(Of TORTERIOGisGeom.GisPoint) From {New TORTERIOGisGeom.GisPoint(0, Code), New TORTERIOGisGeom.GisPoint(10, Code)}})
            Vgg.setFieldVal(Vgg.addRecord(Line), "VGG", Code)
        Next
        Vgg.saveDatasetToSHP(IO.Path.Combine(Folder, "K1VGG.shp"), False, False, True)
        ' The GNR file comes first and the VGG file second; Import_RecordAsExtendedData picks
        ' index 1 for the line file.
        Return {IO.Path.Combine(Folder, "K1GNR.shp"), IO.Path.Combine(Folder, "K1VGG.shp")}
    End Function

    Private Shared Function DkmImport(DispProps As TORTERIOGisDisplay.GisDisplayProperties) As Bricscad.ApplicationServices.Document
        Dim Doc As Bricscad.ApplicationServices.Document = NewDocument()
        For Each FileName As String In DkmFiles()
            ' False asks for the records as well as the fields; drawObjects returns True when the
            ' drawing succeeded.
            Assert.True(TORTERIOGisDataset.getDatasetFromSHP(FileName, False).drawObjects(Doc, DispProps))
        Next
        Return Doc
    End Function

    <Fact>
    Public Sub DkmImport_TwoLetterLayers()
        ' Under this rule set, the layer names are two letters.
        Dim Doc As Bricscad.ApplicationServices.Document = DkmImport(SolvaRia.getDkmDispProps_DKMOLD)
        Dim Ents As List(Of Entity) = Drawn(Doc)
        ' Single also checks that exactly one block was drawn for the one point record.
        Dim Block As BlockReference = Ents.OfType(Of BlockReference).Single
        Assert.Equal("GN2", Block.Name)
        Assert.Equal("GN", Block.Layer)
        Assert.Equal(Math.PI / 2, Block.Rotation, 6)
        Assert.Equal(New Point3d(100, 200, 0), Block.Position)
        Dim Lines As List(Of Polyline) = Ents.OfType(Of Polyline).ToList
        ' Code 3 goes to KG and code 5 to BG, in record order.
        Assert.Equal({"KG", "BG"}, Lines.Select(Function(P) P.Layer))
        ' Layer colours come from the rule set as colour indexes.
        Assert.Equal("6", Layer(Doc, "KG").Color.ToString)
        Assert.Equal("HMapDKM_KG_S1", LinetypeName(Doc, Layer(Doc, "KG").LinetypeObjectId))
        Assert.Equal("HMapDKM_LandG_01", LinetypeName(Doc, Layer(Doc, "BG").LinetypeObjectId))
    End Sub

    <Fact>
    Public Sub DkmImport_PrefixedLayers()
        Dim Doc As Bricscad.ApplicationServices.Document = DkmImport(SolvaRia.getDkmDispProps_DKMCARLO)
        Dim Ents As List(Of Entity) = Drawn(Doc)
        ' The same data under the other rule set gives long layer names instead of two letters.
        Assert.Equal("K_AL_DK_GN___B_LP$KA_0_$", Ents.OfType(Of BlockReference).Single.Layer)
        Assert.Equal({"K_AL_DK_KG___L_LP$KA_0_$", "K_AL_DK_BG___L_LP$KA_0_$"}, Ents.OfType(Of Polyline).Select(Function(P) P.Layer))
        Assert.Equal("4", Layer(Doc, "K_AL_DK_BG___L_LP$KA_0_$").Color.ToString)
    End Sub

    ''' <summary>
    ''' A drawing exported by getDatasetFromCAD and saveDatasetToSHP comes back with the generic rules:
    ''' its layer with colour, linetype and lineweight, the entities' own colours, and a text.
    ''' </summary>
    <Fact>
    Public Sub GenericImport_DrawingThroughShapefiles()
        Dim Source As Bricscad.ApplicationServices.Document = NewDocument()
        Dim Db As Database = Source.Database
        Using TrAct As Transaction = Db.TransactionManager.StartTransaction
            ' The linetype has to be in the drawing before the layer below can look it up by name
            ' in the linetype table.
            Db.LoadLineTypeFile("HMapDKM_KG_S1", HostApplicationServices.Current.FindFile("ISHOOC.LIN", Db, FindFileHint.Default))
            ' Write access is needed to add the layer.
            Dim Layers As LayerTable = CType(TrAct.GetObject(Db.LayerTableId, Teigha.DatabaseServices.OpenMode.ForWrite), LayerTable)
            Dim Linetypes As LinetypeTable = CType(TrAct.GetObject(Db.LinetypeTableId, Teigha.DatabaseServices.OpenMode.ForRead), LinetypeTable)
            ' Colour index 3, this linetype and a 0.35 mm lineweight are the layer properties
            ' expected back after the round trip.
            Layers.Add(New LayerTableRecord With {.Name = "ROADS", .Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, 3),
                       .LinetypeObjectId = Linetypes("HMapDKM_KG_S1"), .LineWeight = LineWeight.LineWeight035})
            Dim ModSp As BlockTableRecord = TORTERIOAcadConn.getModelSpace(TrAct, Db, Teigha.DatabaseServices.OpenMode.ForWrite)
            Dim Road As New Polyline
            Road.AddVertexAt(0, New Point2d(0, 0), 0, 0, 0)
            Road.AddVertexAt(1, New Point2d(50, 10), 0, 0, 0)
            Road.Layer = "ROADS"
            ' An explicit RGB colour on the entity, expected back as "255,128,0" instead of
            ' following the layer.
            Road.Color = Teigha.Colors.Color.FromRgb(255, 128, 0)
            ModSp.AppendEntity(Road)
            ' The text gives the point export something to carry: string, height, rotation and
            ' position.
            Dim Label As New DBText With {.TextString = "Main St", .Height = 2.5, .Position = New Point3d(5, 5, 0), .Rotation = Math.PI / 6}
            Label.Layer = "ROADS"
            ModSp.AppendEntity(Label)
            ' Committed before the export, so that the export reads the new entities.
            TrAct.Commit()
        End Using

        Dim Folder As String = ScratchFolder()
        ' Each kind makes its own export of layer ROADS; the assertions below expect the polyline
        ' from the line file and the text from the point file.
        For Each Kind As TORTERIOGisDataset.GisType In {TORTERIOGisDataset.GisType.PolyLine, TORTERIOGisDataset.GisType.Point}
            Dim Exported As TORTERIOGisDataset = TORTERIOGisDataset.getDatasetFromCAD(Source, "ROADS", "", "", False, Kind, True, True, False)
            ' Files are named by Kind.ToString, which the strings in the read loop below must
            ' match.
            Assert.True(Exported.saveDatasetToSHP(IO.Path.Combine(Folder, Kind.ToString & ".shp"), False, False, True))
        Next

        ' Drawn into a fresh document, so the layer and its linetype have to be recreated from the
        ' shapefile data.
        Dim Doc As Bricscad.ApplicationServices.Document = NewDocument()
        For Each Kind As String In {"PolyLine", "Point"}
            Assert.True(TORTERIOGisDataset.getDatasetFromSHP(IO.Path.Combine(Folder, Kind & ".shp")).drawObjects(Doc, SolvaRia.getGenericDispProps))
        Next
        Dim Roads As LayerTableRecord = Layer(Doc, "ROADS")
        Assert.Equal("3", Roads.Color.ToString)
        Assert.Equal("HMapDKM_KG_S1", LinetypeName(Doc, Roads.LinetypeObjectId))
        Assert.Equal(LineWeight.LineWeight035, Roads.LineWeight)
        Dim Ents As List(Of Entity) = Drawn(Doc)
        Dim Line As Polyline = Ents.OfType(Of Polyline).Single
        ' The entity keeps its own colour, while its linetype follows the layer.
        Assert.Equal({"ROADS", "255,128,0", "ByLayer"}, {Line.Layer, Line.Color.ToString, Line.Linetype})
        Assert.Equal(New Point2d(50, 10), Line.GetPoint2dAt(1))
        Dim Text As DBText = Ents.OfType(Of DBText).Single
        Assert.Equal({"Main St", "ROADS"}, {Text.TextString, Text.Layer})
        Assert.Equal(2.5, Text.Height, 6)
        Assert.Equal(Math.PI / 6, Text.Rotation, 6)
        ' The text is expected at its alignment point, which equals the original position (5,5).
        Assert.Equal(New Point3d(5, 5, 0), Text.AlignmentPoint)
    End Sub

    ''' <summary>With createEEDfromRowData every drawn entity carries its record as extended data.</summary>
    <Fact>
    Public Sub Import_RecordAsExtendedData()
        Dim Doc As Bricscad.ApplicationServices.Document = NewDocument()
        ' Index 1 is the VGG line file.
        Dim Dataset As TORTERIOGisDataset = TORTERIOGisDataset.getDatasetFromSHP(DkmFiles()(1))
        ' The third argument switches on createEEDfromRowData.
        Assert.True(Dataset.drawObjects(Doc, SolvaRia.getDkmDispProps_DKMOLD, True))
        ' The values of the first drawn entity's extended data, as strings.
        Dim XData As List(Of String) = Drawn(Doc).First.XData.Select(Function(V) CStr(V.Value)).ToList
        ' The application name comes first, then the table name, then one entry per field.
        Assert.Equal("TORTERIOGisGeom_RowData", XData(0))
        Assert.Equal("TABLENAME:K1VGG", XData(1))
        ' Each field entry has the form name, "  ...  ", value.
        Assert.Contains("VGG  ...  3", XData)
        Using TrAct As Transaction = Doc.Database.TransactionManager.StartTransaction
            ' The application name has to be registered in the drawing for extended data under it.
            Assert.True(CType(TrAct.GetObject(Doc.Database.RegAppTableId, Teigha.DatabaseServices.OpenMode.ForRead), RegAppTable).Has("TORTERIOGisGeom_RowData"))
        End Using
    End Sub

End Class
