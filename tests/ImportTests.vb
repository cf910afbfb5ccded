''' <summary>The three imports as the commands join them: a shapefile read, then drawn with the rule set.</summary>
Public Class ImportTests

    ''' <summary>DKM point and line shapefiles of the GNR and VGG kinds, written by the plug-in itself.</summary>
    Private Shared Function DkmFiles() As String()
        Dim Folder As String = ScratchFolder()
        Dim Gnr As New TORTERIOGisDataset("K1GNR", TORTERIOGisDataset.GisType.Point, TORTERIOGisDataset.GisSubType.XY)
        Gnr.addField("RSTATUS", GetType(String), 1)
        Gnr.addField("TYP", GetType(Integer), 3)
        Gnr.addField("GNR", GetType(String), 20)
        Gnr.addField("ROT_GNR", GetType(Double), 10, 3)
        Dim Row As DataRow = Gnr.addRecord(New TORTERIOGisGeom.GisPoint(100, 200))
        Gnr.setFieldVal(Row, "RSTATUS", "E")
        Gnr.setFieldVal(Row, "TYP", 2)
        Gnr.setFieldVal(Row, "GNR", "123/4")
        Gnr.setFieldVal(Row, "ROT_GNR", 90)
        Gnr.saveDatasetToSHP(IO.Path.Combine(Folder, "K1GNR.shp"), False, False, True)

        Dim Vgg As New TORTERIOGisDataset("K1VGG", TORTERIOGisDataset.GisType.PolyLine, TORTERIOGisDataset.GisSubType.XY)
        Vgg.addField("VGG", GetType(Integer), 3)
        For Each Code As Integer In {3, 5}
            Dim Line As New TORTERIOGisGeom.GisPolyline(New List(Of List(Of TORTERIOGisGeom.GisPoint)) From {
                New List(Of TORTERIOGisGeom.GisPoint) From {New TORTERIOGisGeom.GisPoint(0, Code), New TORTERIOGisGeom.GisPoint(10, Code)}})
            Vgg.setFieldVal(Vgg.addRecord(Line), "VGG", Code)
        Next
        Vgg.saveDatasetToSHP(IO.Path.Combine(Folder, "K1VGG.shp"), False, False, True)
        Return {IO.Path.Combine(Folder, "K1GNR.shp"), IO.Path.Combine(Folder, "K1VGG.shp")}
    End Function

    Private Shared Function DkmImport(DispProps As TORTERIOGisDisplay.GisDisplayProperties) As Bricscad.ApplicationServices.Document
        Dim Doc As Bricscad.ApplicationServices.Document = NewDocument()
        For Each FileName As String In DkmFiles()
            Assert.True(TORTERIOGisDataset.getDatasetFromSHP(FileName, False).drawObjects(Doc, DispProps))
        Next
        Return Doc
    End Function

    <Fact>
    Public Sub DkmImport_TwoLetterLayers()
        Dim Doc As Bricscad.ApplicationServices.Document = DkmImport(SolvaRia.getDmkDispProps_DKMOLD)
        Dim Ents As List(Of Entity) = Drawn(Doc)
        Dim Block As BlockReference = Ents.OfType(Of BlockReference).Single
        Assert.Equal("GN2", Block.Name)
        Assert.Equal("GN", Block.Layer)
        Assert.Equal(Math.PI / 2, Block.Rotation, 6)
        Assert.Equal(New Point3d(100, 200, 0), Block.Position)
        Dim Lines As List(Of Polyline) = Ents.OfType(Of Polyline).ToList
        Assert.Equal({"KG", "BG"}, Lines.Select(Function(P) P.Layer))
        Assert.Equal("6", Layer(Doc, "KG").Color.ToString)
        Assert.Equal("HMapDKM_KG_S1", LinetypeName(Doc, Layer(Doc, "KG").LinetypeObjectId))
        Assert.Equal("HMapDKM_LandG_01", LinetypeName(Doc, Layer(Doc, "BG").LinetypeObjectId))
    End Sub

    <Fact>
    Public Sub DkmImport_PrefixedLayers()
        Dim Doc As Bricscad.ApplicationServices.Document = DkmImport(SolvaRia.getDmkDispProps_DKMCARLO)
        Dim Ents As List(Of Entity) = Drawn(Doc)
        Assert.Equal("K_AL_DK_GN___B_LP$KA_0_$", Ents.OfType(Of BlockReference).Single.Layer)
        Assert.Equal({"K_AL_DK_KG___L_LP$KA_0_$", "K_AL_DK_BG___L_LP$KA_0_$"}, Ents.OfType(Of Polyline).Select(Function(P) P.Layer))
        Assert.Equal("4", Layer(Doc, "K_AL_DK_BG___L_LP$KA_0_$").Color.ToString)
    End Sub

End Class
