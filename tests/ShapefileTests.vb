''' <summary>Shapefiles written by saveDatasetToSHP and read back by getDatasetFromSHP and the storage readers.</summary>
Public Class ShapefileTests

    ''' <summary>
    ''' Projection text written to the .prj file; it comes back with a line break appended.
    ''' </summary>
    Private Const Prj As String = "PROJCS[""MGI / Austria GK M34"",GEOGCS[""MGI""]]"
    ''' <summary>
    ''' Shorthand for the two-dimensional subtype that most tests use.
    ''' </summary>
    Private Const XY As TORTERIOGisDataset.GisSubType = TORTERIOGisDataset.GisSubType.XY

    ''' <summary>
    ''' Pairs flat values into points, so Pts(1, 2, 3, 4) gives (1,2) and (3,4).
    ''' </summary>
    Private Shared Function Pts(ParamArray Xy As Double()) As List(Of TORTERIOGisGeom.GisPoint)
        Return Enumerable.Range(0, Xy.Length \ 2).Select(Function(i) New TORTERIOGisGeom.GisPoint(Xy(2 * i), Xy(2 * i + 1))).ToList
    End Function

    ''' <summary>
    ''' Wraps the points as one ring or part for polygon constructors.
    ''' </summary>
    Private Shared Function Ring(ParamArray Xy As Double()) As TORTERIOGisGeom.GisPolylineItem
        Return New TORTERIOGisGeom.GisPolylineItem(Pts(Xy))
    End Function

    ''' <summary>The parts (rings, points) of the first record's geometry, each as "x,y x,y ...".</summary>
    Private Shared Function Rings(Ds As TORTERIOGisDataset) As IEnumerable(Of String)
        ' Reads only the first record. Each point becomes "x,y" by string concatenation, and a
        ' part's points are joined with spaces, so (1,2),(3,4) makes "1,2 3,4".
        Return Ds.getGeom(Ds.Rows(0)).getGeomAsExternalStructure2.Select(Function(Part) String.Join(" ", Part.Select(Function(P) P.X & "," & P.Y)))
    End Function

    ''' <summary>A dataset with a character, a numeric and a logical field and a record for each geometry.</summary>
    Private Shared Function Dataset(Name As String, Type As TORTERIOGisDataset.GisType, SubType As TORTERIOGisDataset.GisSubType, ParamArray Geoms As TORTERIOGisGeom.GisGeomBase()) As TORTERIOGisDataset
        Dim Ds As New TORTERIOGisDataset(Name, Type, SubType)
        Ds.addField("NAME", GetType(String), 20)
        ' Width 12 with 3 decimals, which is why the table later holds "12.500".
        Ds.addField("VALUE", GetType(Double), 12, 3)
        ' A logical field of width 1, stored in the table as "T" for True.
        Ds.addField("FLAG", GetType(Boolean), 1)
        For Each Geom As TORTERIOGisGeom.GisGeomBase In Geoms
            Dim Row As DataRow = Ds.addRecord(Geom)
            ' The dataset name also goes into NAME, so a file read back shows which dataset wrote
            ' it.
            Ds.setFieldVal(Row, "NAME", Name)
            Ds.setFieldVal(Row, "VALUE", 12.5)
            Ds.setFieldVal(Row, "FLAG", True)
        Next
        Return Ds
    End Function

    Private Shared Function PointSet(Name As String) As TORTERIOGisDataset
        ' One point at (1,2) with all three fields filled.
        Return Dataset(Name, TORTERIOGisDataset.GisType.Point, XY, New TORTERIOGisGeom.GisPoint(1, 2))
    End Function

    Private Shared Function SaveAndRead(Ds As TORTERIOGisDataset) As TORTERIOGisDataset
        ' The file is named after the dataset.
        Dim FileName As String = IO.Path.Combine(ScratchFolder(), Ds.Name & ".shp")
        ' The last argument writes Prj into the projection file; the save must succeed before
        ' anything is read.
        Assert.True(Ds.saveDatasetToSHP(FileName, False, False, True, True, Prj))
        Return TORTERIOGisDataset.getDatasetFromSHP(FileName)
    End Function

    <Fact>
    Public Sub SavedDatasets_ReadBackWithGeometryValuesAndProjection()
        Dim Point As TORTERIOGisDataset = SaveAndRead(Dataset("PNT", TORTERIOGisDataset.GisType.Point, XY, New TORTERIOGisGeom.GisPoint(100.5, 200.25)))
        Dim P As TORTERIOGisGeom.GisPoint = CType(Point.getGeom(Point.Rows(0)), TORTERIOGisGeom.GisPoint)
        Assert.Equal({100.5, 200.25}, {P.X, P.Y})
        ' Each value comes back with its own type: text, number and logical.
        Assert.Equal({"PNT", 12.5, True}, {"NAME", "VALUE", "FLAG"}.Select(Function(F) Point.getFieldVal(Point.Rows(0), F)))
        ' A CRLF follows the projection text on reading.
        Assert.Equal(Prj & vbCrLf, Point.PrjContent)

        Dim PointZ As TORTERIOGisDataset = SaveAndRead(Dataset("PNTZ", TORTERIOGisDataset.GisType.Point, TORTERIOGisDataset.GisSubType.XYZ, New TORTERIOGisGeom.GisPoint(1, 2, 3)))
        P = CType(PointZ.getGeom(PointZ.Rows(0)), TORTERIOGisGeom.GisPoint)
        Assert.Equal({1.0, 2, 0}, {P.X, P.Y, P.Z})
        ' The Z subtype survives the round trip.
        Assert.True(P.HasZ)

        ' A multipoint record keeps its three points as one part.
        Assert.Equal({"1,2 3,4 5,6"}, Rings(SaveAndRead(Dataset("MULTI", TORTERIOGisDataset.GisType.PointArr, XY, New TORTERIOGisGeom.GisPointArr(Pts(1, 2, 3, 4, 5, 6))))))
        ' Each polyline part comes back as its own string, in the given order.
        Assert.Equal({"0,0 10,0", "20,0 20,10 30,10"}, Rings(SaveAndRead(Dataset("LINE", TORTERIOGisDataset.GisType.PolyLine, XY,
            New TORTERIOGisGeom.GisPolyline(New List(Of List(Of TORTERIOGisGeom.GisPoint)) From {Pts(0, 0, 10, 0), Pts(20, 0, 20, 10, 30, 10)})))))

        ' The outline, given counter-clockwise, is kept clockwise; the island stays counter-clockwise.
        Dim Polygon As TORTERIOGisDataset = SaveAndRead(Dataset("AREA", TORTERIOGisDataset.GisType.Polygon, XY,
            New TORTERIOGisGeom.GisPolygon(Ring(0, 0, 10, 0, 10, 10, 0, 10, 0, 0), New List(Of TORTERIOGisGeom.GisPolylineItem) From {Ring(2, 2, 4, 2, 4, 4, 2, 4, 2, 2)})))
        ' The outline comes first, then the island.
        Assert.Equal({"0,0 0,10 10,10 10,0 0,0", "2,2 4,2 4,4 2,4 2,2"}, Rings(Polygon))
        Assert.Single(CType(Polygon.getGeom(Polygon.Rows(0)), TORTERIOGisGeom.GisPolygon).PolygonIslands)

        Dim Dated As New TORTERIOGisDataset("DATED", TORTERIOGisDataset.GisType.Point, XY)
        ' A date field of width 8, the size of a DBF date.
        Dated.addField("DAY", GetType(DateTime), 8)
        ' The value is set on the DataRow directly, not through setFieldVal.
        Dated.addRecord(New TORTERIOGisGeom.GisPoint(1, 2)).Item("DAY") = #1/31/2024#
        Dated = SaveAndRead(Dated)
        ' The date comes back unchanged.
        Assert.Equal(#1/31/2024#, Dated.getFieldVal(Dated.Rows(0), "DAY"))
    End Sub

    <Fact>
    Public Sub ReadStructureOnly_FieldsWithoutRecords()
        Dim FileName As String = IO.Path.Combine(ScratchFolder(), "PNT.shp")
        PointSet("PNT").saveDatasetToSHP(FileName, False, False, True)
        ' True reads only the structure: the fields but no records.
        Dim Read As TORTERIOGisDataset = TORTERIOGisDataset.getDatasetFromSHP(FileName, True)
        Assert.Equal(0, Read.Count)
        ' Each field name is checked, with containsField as the predicate.
        Assert.True({"NAME", "VALUE", "FLAG"}.All(AddressOf Read.containsField))
    End Sub

    ''' <summary>A missing file, and a PolygonM file, a shape type the reader does not take.</summary>
    <Fact>
    Public Sub ReadMissingOrUnsupportedFile_NothingAndMessage()
        Dim FileName As String = IO.Path.Combine(ScratchFolder(), "AREA.shp")
        ' The path is read before anything is written to it, so the read must give Nothing and
        ' report.
        Assert.True(Reports(Sub() Assert.Null(TORTERIOGisDataset.getDatasetFromSHP(FileName))))

        ' A closed triangle is saved first, so a valid file exists before it is altered.
        Dataset("AREA", TORTERIOGisDataset.GisType.Polygon, XY, New TORTERIOGisGeom.GisPolygon(Ring(0, 0, 0, 10, 10, 10, 0, 0))).saveDatasetToSHP(FileName, False, False, True)
        Dim Bytes As Byte() = IO.File.ReadAllBytes(FileName)
        ' Byte 32 holds the file header's shape type. Byte 108 holds the first record's, after the
        ' 100-byte header and the 8-byte record header. Both are overwritten with PolygonM as a
        ' 4-byte value.
        For Each Offset As Integer In {32, 108}
            BitConverter.GetBytes(EGIS.ShapeFileLib.ShapeType.PolygonM).CopyTo(Bytes, Offset)
        Next
        IO.File.WriteAllBytes(FileName, Bytes)
        ' The same file now carries a shape type the reader refuses.
        Assert.True(Reports(Sub() Assert.Null(TORTERIOGisDataset.getDatasetFromSHP(FileName))))
    End Sub

    <Fact>
    Public Sub Save_OntoExistingFile_OnlyWithOverWrite()
        Dim FileName As String = IO.Path.Combine(ScratchFolder(), "PNT.shp")
        ' The second argument is the overwrite switch, here off.
        Assert.True(PointSet("OLD").saveDatasetToSHP(FileName, False, False, True))
        ' With overwrite off, the save onto the existing file fails and reports.
        Assert.True(Reports(Sub() Assert.False(PointSet("NEW").saveDatasetToSHP(FileName, False, False, True))))
        Dim Read As TORTERIOGisDataset = TORTERIOGisDataset.getDatasetFromSHP(FileName)
        ' The file still holds the first dataset.
        Assert.Equal("OLD", Read.getFieldVal(Read.Rows(0), "NAME"))

        ' With overwrite on, the new dataset replaces the file.
        Assert.True(PointSet("NEW").saveDatasetToSHP(FileName, True, False, True))
        Read = TORTERIOGisDataset.getDatasetFromSHP(FileName)
        Assert.Equal("NEW", Read.getFieldVal(Read.Rows(0), "NAME"))
    End Sub

    ''' <summary>A record without geometry is left out of the file, and the save reports it and fails.</summary>
    <Fact>
    Public Sub Save_RecordWithoutGeometry_ReportedAsFailure()
        Dim FileName As String = IO.Path.Combine(ScratchFolder(), "PNT.shp")
        Dim Ds As TORTERIOGisDataset = PointSet("PNT")
        ' A record built from field names and values alone, without geometry.
        Ds.addRecord({"NAME"}, {"NOGEOM"})
        Assert.True(Reports(Sub() Assert.False(Ds.saveDatasetToSHP(FileName, False, False, True))))
        ' The record with geometry is still written.
        Assert.Equal(1, TORTERIOGisDataset.getDatasetFromSHP(FileName).Count)
    End Sub

    <Fact>
    Public Sub Save_EmptyTable_FailsOnlyWhenToldToReport()
        Dim FileName As String = IO.Path.Combine(ScratchFolder(), "EMPTY.shp")
        Dim Ds As New TORTERIOGisDataset("EMPTY", TORTERIOGisDataset.GisType.Point, XY)
        ' An empty dataset with the fourth argument True fails and reports.
        Assert.True(Reports(Sub() Assert.False(Ds.saveDatasetToSHP(FileName, False, False, True))))
        ' With that argument False, the same save reports success.
        Assert.True(Ds.saveDatasetToSHP(FileName, False, False, False))
        ' No file is written in that case.
        Assert.False(IO.File.Exists(FileName))
    End Sub

    ''' <summary>Datasets without attribute fields keep all their records and points.</summary>
    <Fact>
    Public Sub Save_WithoutFields_RecordsAndGeometryKept()
        Dim Ds As New TORTERIOGisDataset("BARE", TORTERIOGisDataset.GisType.Point, XY)
        Ds.addRecord(New TORTERIOGisGeom.GisPoint(1, 2))
        Ds.addRecord(New TORTERIOGisGeom.GisPoint(3, 4))
        Dim Read As TORTERIOGisDataset = SaveAndRead(Ds)
        ' Both records come back, in order, as plain points.
        Assert.Equal({"1,2", "3,4"}, Read.Rows.Cast(Of DataRow).Select(Function(R) CType(Read.getGeom(R), TORTERIOGisGeom.GisPoint)).Select(Function(P) P.X & "," & P.Y))
        Dim Multi As New TORTERIOGisDataset("BAREMULTI", TORTERIOGisDataset.GisType.PointArr, XY)
        Multi.addRecord(New TORTERIOGisGeom.GisPointArr(Pts(1, 2, 3, 4)))
        ' A multipoint without fields keeps its two points in one part.
        Assert.Equal({"1,2 3,4"}, Rings(SaveAndRead(Multi)))
    End Sub

    <Fact>
    Public Sub Save_LongColumnNames_CutToDistinctTenCharacters()
        Dim Ds As TORTERIOGisDataset = PointSet("PNT")
        ' Both names exceed the 10 characters a DBF field name can hold.
        Ds.setFieldVal(Ds.Rows(0), "SYMBGROUPNAME", "one")
        Ds.setFieldVal(Ds.Rows(0), "SYMBGROUPNAMES", "many")
        Dim Read As TORTERIOGisDataset = SaveAndRead(Ds)
        ' The first is cut to its first 10 characters, SYMBGROUPN. The second would clash with it,
        ' so it becomes SYMBGROUPS: its first 9 characters and its last one.
        Assert.Equal({"one", "many"}, {Read.getFieldVal(Read.Rows(0), "SYMBGROUPN"), Read.getFieldVal(Read.Rows(0), "SYMBGROUPS")})
    End Sub

    <Fact>
    Public Sub Save_InternalColumnsOnlyWhenAsked_HiddenColumnsNever()
        Dim Folder As String = ScratchFolder()
        Dim Written As New List(Of String())
        For Each Internal As Boolean In {False, True}
            Dim Ds As TORTERIOGisDataset = PointSet("PNT")
            ' A hidden field that holds a value, which must never reach the file.
            Ds.addField("SECRET", GetType(String), 10, isHidden:=True)
            Ds.setFieldVal(Ds.Rows(0), "SECRET", "x")
            Dim FileName As String = IO.Path.Combine(Folder, Internal.ToString & ".shp")
            ' The third argument asks for the internal columns.
            Assert.True(Ds.saveDatasetToSHP(FileName, False, Internal, True))
            ' Field names are read straight from the .dbf, to see exactly what was written.
            Written.Add(New TORTERIOGisStorage_Shape.TORTERIODbfReader(IO.Path.ChangeExtension(FileName, ".dbf")).GetFieldNames)
        Next
        ' Without internal columns, only the three visible fields appear and SECRET is absent.
        Assert.Equal({"NAME", "VALUE", "FLAG"}, Written(0))
        ' With them, four internal columns come first, then the same three fields; SECRET is still
        ' absent.
        Assert.Equal({"NAME", "VALUE", "FLAG"}, Written(1).Skip(4))
        Assert.All(Written(1).Take(4), Sub(N) Assert.StartsWith("TORTERIO", N))
    End Sub

    <Fact>
    Public Sub StorageReaders_OpenSavedShapefileAndTable()
        Dim FileName As String = IO.Path.Combine(ScratchFolder(), "PNT.shp")
        Dataset("PNT", TORTERIOGisDataset.GisType.Point, XY, New TORTERIOGisGeom.GisPoint(1, 2), New TORTERIOGisGeom.GisPoint(3, 4)).saveDatasetToSHP(FileName, False, False, True)
        Dim Shp As New TORTERIOGisStorage_Shape.TORTERIOShapeFile(FileName)
        ' The shapefile reader sees both records and the point shape type.
        Assert.Equal(2, Shp.RecordCount)
        Assert.Equal(EGIS.ShapeFileLib.ShapeType.Point, Shp.ShapeType)
        Dim Dbf As New TORTERIOGisStorage_Shape.TORTERIODbfReader(IO.Path.ChangeExtension(FileName, ".dbf"))
        ' Table values come back as their written text: the number padded to 3 decimals and the
        ' logical as "T".
        Assert.Equal({"PNT", "12.500", "T"}, Dbf.GetFields(1))
    End Sub

End Class
