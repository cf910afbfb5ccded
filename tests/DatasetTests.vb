''' <summary>Datasets taken from a drawing, from HMap point rows, and built in code.</summary>
Public Class DatasetTests

    ''' <summary>
    ''' Every dataset built directly in code below uses this two-dimensional sub type, so geometries
    ''' need only X and Y.
    ''' </summary>
    Private Const XY As TORTERIOGisDataset.GisSubType = TORTERIOGisDataset.GisSubType.XY
    Private Const ForWrite As Teigha.DatabaseServices.OpenMode = Teigha.DatabaseServices.OpenMode.ForWrite

    ''' <summary>A new drawing holding what Build puts into its model space, committed.</summary>
    Private Shared Function Drawing(Build As Action(Of Transaction, Database, BlockTableRecord)) As Bricscad.ApplicationServices.Document
        Dim Doc As Bricscad.ApplicationServices.Document = NewDocument()
        Using Tr As Transaction = Doc.Database.TransactionManager.StartTransaction
            ' Build gets model space already opened for write, so it can append entities at once;
            ' nothing it creates is kept until the commit that follows.
            Build(Tr, Doc.Database, TORTERIOAcadConn.getModelSpace(Tr, Doc.Database, ForWrite))
            ' If Build throws, this commit is skipped and disposing the uncommitted transaction
            ' discards the partly built drawing. Tests that assert inside Build rely on the
            ' transaction still being open at that point.
            Tr.Commit()
        End Using
        Return Doc
    End Function

    Private Shared Function Add(Tr As Transaction, Space As BlockTableRecord, Ent As Entity, Optional LayerId As ObjectId = Nothing) As Entity
        ' An omitted LayerId is a null ObjectId, so the entity keeps its default layer; the tests
        ' that skip it expect LAYNAME "0".
        If Not LayerId.IsNull Then Ent.LayerId = LayerId
        ' The entity is appended to its owner before the transaction is told about it, so the
        ' transaction tracks an object that already belongs to the database.
        Space.AppendEntity(Ent)
        Tr.AddNewlyCreatedDBObject(Ent, True)
        ' The same entity is handed back so callers can read its ObjectId or cast it without a
        ' second lookup.
        Return Ent
    End Function

    ''' <summary>A layer in colour 3, line weight 0.35, linetype Continuous.</summary>
    Private Shared Function NewLayer(Tr As Transaction, Db As Database, Name As String) As ObjectId
        ' The colour index 3, weight 0.35 and Continuous linetype set here come back as LAYCOL256
        ' 3S, LAYLINEWID 0.35 and LAYLINETYP "Continuous" in the dataset assertions.
        Return CType(Tr.GetObject(Db.LayerTableId, ForWrite), LayerTable).Add(New LayerTableRecord With {.Name = Name, .LinetypeObjectId = Db.ContinuousLinetype,
            .Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, 3), .LineWeight = LineWeight.LineWeight035})
    End Function

    ''' <summary>A reference, scaled 2, of MARK: attribute NR set to 42, texts UPPER and LOWER.</summary>
    Private Shared Function InsertMark(Tr As Transaction, Db As Database, Space As BlockTableRecord, Position As Point3d, LayerId As ObjectId) As BlockReference
        ' The definition is named MARK, and the tests expect that name in the BLOCKNAME field.
        Dim Def As New BlockTableRecord With {.Name = "MARK"}
        CType(Tr.GetObject(Db.BlockTableId, ForWrite), BlockTable).Add(Def)
        ' NR sits at the origin, LOWER 2 below it and UPPER 2 above. LOWER is appended first, yet
        ' the CAD export test expects UPPER as TEXTL01 and LOWER as TEXTL02, so block texts are
        ' not listed in append order.
        Add(Tr, Def, New AttributeDefinition With {.Tag = "NR", .Position = Point3d.Origin})
        Add(Tr, Def, New DBText With {.TextString = "LOWER", .Position = New Point3d(0, -2, 0)})
        Add(Tr, Def, New DBText With {.TextString = "UPPER", .Position = New Point3d(0, 2, 0)})
        ' The reference gets a uniform scale of 2 and rotation 0 on the given layer; BLOCKSCALX is
        ' read back as 2.0.
        Dim Id As ObjectId = TORTERIOAcadConn.BlockRefInsert(Tr, Space, "MARK", "", Position, LayerId, New Scale3d(2, 2, 2), 0, True, TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        Dim Ref As BlockReference = CType(Tr.GetObject(Id, ForWrite), BlockReference)
        ' NR is set on the reference after insertion, and the value "42" then appears in a dataset
        ' field named after the tag.
        TORTERIOAcadConn.BlockRefSetAttValue(Tr, Ref.AttributeCollection, "NR", "42", False, False)
        Return Ref
    End Function

    ''' <summary>
    ''' Xy is a flat list of x,y pairs with zero bulge and zero widths, so every segment is
    ''' straight.
    ''' </summary>
    Private Shared Function Pline(Closed As Boolean, ParamArray Xy As Double()) As Polyline
        Dim Pl As New Polyline With {.Closed = Closed}
        ' Integer division drops a trailing odd value: five numbers give 5 \ 2 - 1 = 1, so the
        ' loop adds two vertices.
        For i As Integer = 0 To Xy.Length \ 2 - 1
            Pl.AddVertexAt(i, New Point2d(Xy(2 * i), Xy(2 * i + 1)), 0, 0, 0)
        Next
        Return Pl
    End Function

    Private Shared Function Geoms(Of T)(Ds As TORTERIOGisDataset) As List(Of T)
        ' CObj then CType makes a geometry of another type throw InvalidCastException, which fails
        ' the test. The list keeps the order of Rows.
        Return Ds.Rows.Cast(Of DataRow).Select(Function(R) CType(CObj(Ds.getGeom(R)), T)).ToList
    End Function

    Private Shared Function Values(Ds As TORTERIOGisDataset, Row As DataRow, ParamArray Fields As String()) As Object()
        ' The result follows the order of Fields, so Assert.Equal compares field by field. A field
        ' the dataset lacks yields Nothing, as AddRecord_FromValuesGeometryOrDataRow shows.
        Return Fields.Select(Function(F) Ds.getFieldVal(Row, F)).ToArray
    End Function

    <Fact>
    Public Sub FromCad_PointsTextsAndBlocksOnChosenLayers()
        Dim Doc As Bricscad.ApplicationServices.Document = Drawing(
            Sub(Tr, Db, ModSp)
                Dim PtA As ObjectId = NewLayer(Tr, Db, "PT_A")
                Add(Tr, ModSp, New DBPoint(New Point3d(1, 2, 0)), PtA)
                Add(Tr, ModSp, New DBText With {.TextString = "Hello", .Height = 2.5, .Rotation = Math.PI / 2, .AlignmentPoint = New Point3d(5, 6, 0),
                    .HorizontalMode = TextHorizontalMode.TextRight, .VerticalMode = TextVerticalMode.TextTop, .Color = Teigha.Colors.Color.FromRgb(255, 128, 0), .LineWeight = LineWeight.LineWeight025}, NewLayer(Tr, Db, "X"))
                Add(Tr, ModSp, New DBPoint(New Point3d(7, 7, 0)), NewLayer(Tr, Db, "OTHER"))
                InsertMark(Tr, Db, ModSp, New Point3d(10, 20, 0), PtA)
            End Sub)

        ' The layer filter is comma separated and matches "PT_A" through "pt_*" regardless of
        ' case. The point on OTHER is left out, so only three rows come back, in drawing order:
        ' point, text, block.
        Dim Ds As TORTERIOGisDataset = TORTERIOGisDataset.getDatasetFromCAD(Doc, "pt_*,X", "", "", False, TORTERIOGisDataset.GisType.Point, True, True, True)
        ' The block reference becomes a point at its insertion point 10,20. The text becomes a
        ' point at its alignment point 5,6, because its alignment is top right.
        Assert.Equal({1.0, 2, 5, 6, 10, 20}, Geoms(Of TORTERIOGisGeom.GisPoint)(Ds).SelectMany(Function(P) {P.X, P.Y}))
        Dim Fields As String() = {"LAYNAME", "COLORINDEX", "COLORRGB", "LINEWEIGHT", "LINETYPE", "LAYCOL256", "LAYLINEWID", "LAYLINETYP"}
        ' A point with no colour of its own gives COLORINDEX 256S and no COLORRGB. The LAY fields
        ' are taken from the layer record made by NewLayer.
        Assert.Equal({"PT_A", 256S, Nothing, "BYLAYER", "ByLayer", 3S, 0.35, "Continuous"}, Values(Ds, Ds.Rows(0), Fields))
        ' A true-colour text gives COLORRGB "255,128,0" and no index. Its line weight is expected
        ' as 0.25 formatted in the current culture, so the assertion holds under any decimal
        ' separator.
        Assert.Equal({"X", Nothing, "255,128,0", (0.25).ToString}, Values(Ds, Ds.Rows(1), Fields.Take(4).ToArray))
        ' TextTop with TextRight is recorded as "TR", and a rotation of π/2 radians is recorded as
        ' 90 degrees.
        Assert.Equal({"Hello", 2.5, "TR", 90.0}, Values(Ds, Ds.Rows(1), "TEXT", "TEXTSIZE", "TEXTALIGN", "ROTATION"))
        Assert.Equal({"MARK", 2.0, "42", "UPPER", "LOWER"}, Values(Ds, Ds.Rows(2), "BLOCKNAME", "BLOCKSCALX", "NR", "TEXTL01", "TEXTL02"))
    End Sub

    <Fact>
    Public Sub FromCad_Curves()
        Dim Doc As Bricscad.ApplicationServices.Document = Drawing(
            Sub(Tr, Db, ModSp)
                Add(Tr, ModSp, New Line(Point3d.Origin, New Point3d(10, 0, 0)))
                Add(Tr, ModSp, New Arc(Point3d.Origin, 5, 0, Math.PI / 2))
                Add(Tr, ModSp, New Circle(New Point3d(20, 0, 0), Vector3d.ZAxis, 2))
                Dim Bulged As Polyline = Pline(False, 10, 0, 10, -5)
                Bulged.AddVertexAt(0, New Point2d(0, 0), 1, 0, 0)
                Add(Tr, ModSp, Bulged)
                Add(Tr, ModSp, New Spline(New Point3dCollection From {Point3d.Origin, New Point3d(5, 5, 0), New Point3d(10, 0, 0)}, Vector3d.XAxis, Vector3d.XAxis, 3, 0))
            End Sub)

        ' All five curves are on layer 0, since Add was given no layer.
        Dim Ds As TORTERIOGisDataset = TORTERIOGisDataset.getDatasetFromCAD(Doc, "0", "", "", False, TORTERIOGisDataset.GisType.PolyLine, True, False, False)
        Dim Curves As List(Of List(Of TORTERIOGisGeom.GisPoint)) = Geoms(Of TORTERIOGisGeom.GisPolyline)(Ds).Select(Function(G) G.PolylineItems.Single.Vertices).ToList
        ' Each pair is rounded to 6 decimals because arcs and splines become vertex lists. The arc
        ' of radius 5 runs from (5,0) to (0,5). The circle of radius 2 about (20,0) starts and
        ' ends at (22,0). The inserted first vertex has bulge 1, a half circle to (10,0), and the
        ' line then ends at (10,-5).
        Assert.Equal({"0,0 10,0", "5,0 0,5", "22,0 22,0", "0,0 10,-5", "0,0 10,0"}, Curves.Select(Function(V) $"{Math.Round(V.First.X, 6)},{Math.Round(V.First.Y, 6)} {Math.Round(V.Last.X, 6)},{Math.Round(V.Last.Y, 6)}"))
        ' The spline's middle fit point (5,5) must appear exactly among its vertices, not just
        ' near the curve.
        Assert.Contains(Curves(4), Function(P) P.X = 5 AndAlso P.Y = 5)
        ' The spline has no colour, weight or linetype of its own, so every field reads BYLAYER,
        ' on layer 0.
        Assert.Equal({"0", 256S, "BYLAYER", "ByLayer"}, Values(Ds, Ds.Rows(4), "LAYNAME", "COLORINDEX", "LINEWEIGHT", "LINETYPE"))
    End Sub

    ''' <summary>Polylines flagged closed or with meeting ends pass; an open polyline and a circle do not.</summary>
    <Fact>
    Public Sub FromCad_Polygons_OnlyClosedPolylines()
        Dim Doc As Bricscad.ApplicationServices.Document = Drawing(
            Sub(Tr, Db, ModSp)
                Add(Tr, ModSp, Pline(True, 0, 0, 10, 0, 10, 10, 0, 10))
                Add(Tr, ModSp, Pline(False, 20, 0, 25, 0, 25, 5, 20, 0))
                Add(Tr, ModSp, Pline(False, 40, 0, 50, 0, 50, 10))
                Add(Tr, ModSp, New Circle(Point3d.Origin, Vector3d.ZAxis, 2))
            End Sub)
        ' An empty layer filter still picks these layer-0 entities. Only closed outlines become
        ' polygons.
        Dim Ds As TORTERIOGisDataset = TORTERIOGisDataset.getDatasetFromCAD(Doc, "", "", "", False, TORTERIOGisDataset.GisType.Polygon, True, False, False)
        ' The square gives 10 × 10 = 100. The open polyline whose ends meet at (20,0) is the
        ' triangle (20,0),(25,0),(25,5) with area 5 × 5 / 2 = 12.5. The open polyline and the
        ' circle give no rows.
        Assert.Equal({100.0, 12.5}, Geoms(Of TORTERIOGisGeom.GisPolygon)(Ds).Select(Function(G) G.Area))
    End Sub

    ''' <summary>Each row of 12 values is a point with its fields, a Nothing value leaves its field empty, a shorter row fails.</summary>
    <Fact>
    Public Sub FromHMapRows_PointsWithFields()
        ' The twelve values are x, y, z, then PNR, KGNR, SYMBNAME, SYMBGROUP, LAYER, DKM_IND,
        ' DKM_VHW, CODE and LCODE. HOEHE repeats z, here 12.5.
        Dim Rows As New List(Of Object()) From {
            New Object() {100.5, 200.25, 12.5, "P1", "61001", "GN1", "GRP", "LAY", "I", "V", "C", "LC"},
            New Object() {1.0, 2.0, 3.0, Nothing, "61001", "GN1", "GRP", "LAY", "I", "V", "C", "LC"}}
        Dim Ds As TORTERIOGisDataset = TORTERIOGisDataset.getDatasetFromArr_HMapPnt("HMAP", TORTERIOGisDataset.GisType.Point, Rows)
        Dim Pnt As TORTERIOGisGeom.GisPoint = CType(Ds.getGeom(Ds.Rows(0)), TORTERIOGisGeom.GisPoint)
        Assert.Equal({100.5, 200.25, 12.5}, {Pnt.X, Pnt.Y, Pnt.Z})
        Assert.Equal({12.5, "P1", "61001", "GN1", "GRP", "LAY", "I", "V", "C", "LC"},
                     Values(Ds, Ds.Rows(0), "HOEHE", "PNR", "KGNR", "SYMBNAME", "SYMBGROUP", "LAYER", "DKM_IND", "DKM_VHW", "CODE", "LCODE"))
        ' The Nothing in the second row's PNR slot leaves that field empty, and the row is still
        ' added.
        Assert.Null(Ds.getFieldVal(Ds.Rows(1), "PNR"))
        ' A row cut to 11 values makes the whole call return Nothing instead of a partial dataset.
        Assert.True(Reports(Sub() Assert.Null(TORTERIOGisDataset.getDatasetFromArr_HMapPnt("HMAP", TORTERIOGisDataset.GisType.Point, New List(Of Object()) From {Rows(0).Take(11).ToArray}))))
    End Sub

    ''' <summary>Records from names and values, from a geometry alone, and from a geometry with a row of another table.</summary>
    <Fact>
    Public Sub AddRecord_FromValuesGeometryOrDataRow()
        Dim Ds As New TORTERIOGisDataset("D", TORTERIOGisDataset.GisType.Point, XY)
        Ds.addField("NAME", GetType(String), 10)
        ' NR was never declared, yet its value 7 reads back, so a record given by names and values
        ' adds missing fields.
        Dim ByValues As DataRow = Ds.addRecord({"NAME", "NR"}, {"A", 7})
        Assert.Equal({"A", 7}, Values(Ds, ByValues, "NAME", "NR"))

        Dim Geom As New TORTERIOGisGeom.GisPoint(1, 2)
        Dim GeomOnly As DataRow = Ds.addRecord(Geom)
        ' The dataset keeps the very geometry object passed in, so changing Geom later would
        ' change the record's geometry.
        Assert.Same(Geom, Ds.getGeom(GeomOnly))
        ' An unset declared field and an unknown field both read as Nothing.
        Assert.Equal({Nothing, Nothing}, Values(Ds, GeomOnly, "NAME", "MISSING"))

        Dim Source As New DataTable
        Source.Columns.Add("NAME", GetType(String))
        Source.Columns.Add("KIND", GetType(String))
        ' Values from the foreign row are matched by column name. KIND did not exist in Ds before,
        ' and it reads back as "K".
        Dim WithRow As DataRow = Ds.addRecord(New TORTERIOGisGeom.GisPoint(3, 4), Source.Rows.Add("B", "K"))
        Assert.Equal({"B", "K"}, Values(Ds, WithRow, "NAME", "KIND"))
    End Sub

    <Fact>
    Public Sub AddRecord_MPolygonWithText_OnlyForPolygonDatasets()
        ' The closed 10 × 10 square polyline goes through GisPolygon to an MPolygon, so the
        ' record's area should be 100.
        Dim MPoly As MPolygon = New TORTERIOGisGeom.GisPolygon(CType(Pline(True, 0, 0, 10, 0, 10, 10, 0, 10), Curve)).getAsMPolygon
        Dim Label As New DBText With {.TextString = "Lot 7", .Position = New Point3d(5, 5, 0)}
        Dim Polygons As New TORTERIOGisDataset("A", TORTERIOGisDataset.GisType.Polygon, XY)
        ' The DBText label is stored as the TEXT field of the polygon record.
        Dim Row As DataRow = Polygons.addRecord(Nothing, MPoly, Label, False, False, False, False)
        Assert.Equal(100, CType(Polygons.getGeom(Row), TORTERIOGisGeom.GisPolygon).Area, 6)
        Assert.Equal("Lot 7", Polygons.getFieldVal(Row, "TEXT"))

        Dim Lines As New TORTERIOGisDataset("L", TORTERIOGisDataset.GisType.PolyLine, XY)
        ' A polyline dataset refuses an MPolygon and returns Nothing.
        Assert.True(Reports(Sub() Assert.Null(Lines.addRecord(Nothing, MPoly, Label, False, False, False, False))))
    End Sub

    ''' <summary>A closed curve labelled by a block reference takes the block's fields; an open curve is refused.</summary>
    <Fact>
    Public Sub AddRecord_CurveWithBlock_OpenCurveRefusedForPolygons()
        ' Drawing is used here only for a live transaction; the dataset lives outside it and gets
        ' records while entities are still open.
        Dim Ds As New TORTERIOGisDataset("A", TORTERIOGisDataset.GisType.Polygon, XY)
        Drawing(
            Sub(Tr, Db, ModSp)
                Dim Lot As ObjectId = NewLayer(Tr, Db, "LOT")
                ' The open triangle (0,0),(10,0),(0,10) is refused by a polygon dataset until its
                ' Closed flag is set.
                Dim Pl As Polyline = CType(Add(Tr, ModSp, Pline(False, 0, 0, 10, 0, 0, 10), Lot), Polyline)
                Dim Mark As BlockReference = InsertMark(Tr, Db, ModSp, New Point3d(3, 3, 0), Lot)
                Assert.True(Reports(Sub() Assert.Null(Ds.addRecord(Tr, Pl, Mark, True, True, True, False))))

                Pl.Closed = True
                ' With Closed set, the area is 10 × 10 / 2 = 50.
                Dim Row As DataRow = Ds.addRecord(Tr, Pl, Mark, True, True, True, False)
                Assert.Equal(50, CType(Ds.getGeom(Row), TORTERIOGisGeom.GisPolygon).Area, 6)
                ' LAYCOL256 3S comes from NewLayer and NR "42" from the block's attribute. TEXTL01
                ' stays Nothing with these flags, although the block holds texts.
                Assert.Equal({"LOT", 3S, "MARK", "42", Nothing}, Values(Ds, Row, "LAYNAME", "LAYCOL256", "BLOCKNAME", "NR", "TEXTL01"))
            End Sub)
    End Sub

    ''' <summary>A closed polyline, an MPolygon and a hatch, added by their ids, are polygons with their layer fields.</summary>
    <Fact>
    Public Sub AddRecord_ById_MPolygonAndHatch()
        Dim Ds As New TORTERIOGisDataset("ById", TORTERIOGisDataset.GisType.Polygon, XY)
        Drawing(
            Sub(Tr, Db, ModSp)
                Dim Fill As New Hatch
                ' The hatch loop covers x 20..30 and y 0..10, an area of 100.
                Fill.AppendLoop(HatchLoopTypes.Outermost Or HatchLoopTypes.Polyline, New Point2dCollection From {New Point2d(20, 0), New Point2d(30, 0), New Point2d(30, 10), New Point2d(20, 10)}, New DoubleCollection)
                ' The polyline square of side 4 and its MPolygon copy each give 16, so three rows
                ' come out in this order.
                For Each Ent As Entity In {Pline(True, 0, 0, 4, 0, 4, 4, 0, 4), TORTERIOGisGeom.GisPolygon.curveToMPolygon(Pline(True, 0, 0, 4, 0, 4, 4, 0, 4)), Fill}
                    ' Add must run first so the entity has an ObjectId in the database before
                    ' addRecord looks it up in the same transaction.
                    Ds.addRecord(Tr, Add(Tr, ModSp, Ent).ObjectId, False, True, False, False)
                Next
            End Sub)
        Assert.Equal({16.0, 16.0, 100.0}, Geoms(Of TORTERIOGisGeom.GisPolygon)(Ds).Select(Function(G) Math.Round(G.Area, 6)))
        ' None of the three entities was given a layer, so each row reports "0".
        Assert.Equal({"0", "0", "0"}, Ds.Rows.Cast(Of DataRow).Select(Function(R) Ds.getFieldVal(R, "LAYNAME")))
    End Sub

    <Fact>
    Public Sub SetFieldVal_ConvertsToTheFieldType()
        Dim Ds As New TORTERIOGisDataset("D", TORTERIOGisDataset.GisType.Point, XY)
        Ds.addField("FLAG", GetType(Boolean), 1)
        Ds.addField("VALUE", GetType(Double), 10, 2)
        Dim Row As DataRow = Ds.addRecord(New TORTERIOGisGeom.GisPoint(0, 0))
        ' COUNT was never declared. Setting a Short creates it, and the stored value keeps the
        ' Short type.
        Assert.True(Ds.setFieldVal(Row, "COUNT", 7S))
        Assert.IsType(Of Short)(Ds.getFieldVal(Row, "COUNT"))
        ' Only "1", "-1", "Yes", "T" and "True" become True; "0", "No", "F" and also "2" become
        ' False.
        For Each Text As String In {"1", "-1", "Yes", "T", "True", "0", "No", "F", "2"}
            Ds.setFieldVal(Row, "FLAG", Text)
            Assert.Equal({"1", "-1", "Yes", "T", "True"}.Contains(Text), Ds.getFieldVal(Row, "FLAG"))
        Next
        ' The text "1,5" is expected to be read with the comma as decimal separator, giving 1.5.
        Ds.setFieldVal(Row, "VALUE", "1,5")
        Assert.Equal(1.5, Ds.getFieldVal(Row, "VALUE"))
    End Sub

    ''' <summary>A second field of a name is refused; each field is listed with the size it is written with.</summary>
    <Fact>
    Public Sub Fields_AddedOncePerName_ListedWithExportSizes()
        Dim Ds As New TORTERIOGisDataset("D", TORTERIOGisDataset.GisType.Point, XY)
        ' A length of 300 is accepted here but listed below as 254.
        Assert.True(Ds.addField("NAME", GetType(String), 300))
        ' A second field with the same name returns False, whatever its type.
        Assert.True(Reports(Sub() Assert.False(Ds.addField("NAME", GetType(Integer), 5))))
        Ds.addField("NR", GetType(Integer), -1)
        ' COUNT is created from a Short value and is listed with the same size as an Integer field
        ' declared with length -1: 14 and -1.
        Ds.setFieldVal(Ds.addRecord(New TORTERIOGisGeom.GisPoint(0, 0)), "COUNT", 7S)
        Ds.addField("VALUE", GetType(Double), -1)
        Ds.addField("AREA", GetType(Double), 12, 3)
        ' Fields whose names start with TORTERIO are filtered out, leaving only the ones the test
        ' created, in creation order.
        Dim Fields As IEnumerable(Of TORTERIOGisDataset.GisDataField) = Ds.getFields.Where(Function(F) Not F.FieldName.StartsWith("TORTERIO"))
        ' A length of -1 gives 14/-1 for whole numbers and 28/8 for Double. An explicit 12/3 is
        ' kept, and the string's 300 is listed as 254.
        Assert.Equal({"NAME 254 -1", "NR 14 -1", "COUNT 14 -1", "VALUE 28 8", "AREA 12 3"}, Fields.Select(Function(F) F.FieldName & " " & F.FieldLength & " " & F.FieldDecLength))
    End Sub

End Class
