''' <summary>Drawing records with display rules: which rule applies and what it makes of a record.</summary>
Public Class DisplayTests

    ''' <summary>A rule for every file, filled in by the test.</summary>
    Private Shared Function Rule(Optional FileFilter As String = Nothing, Optional Expression As String = Nothing) As TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
        Dim Item As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
        ' With neither argument the rule has no file or expression filter, and
        ' Rules_FirstMatchByFileNameAndExpressions shows such a rule matches any record.
        If FileFilter IsNot Nothing Then Item.FilterShpName.Add(FileFilter)
        If Expression IsNot Nothing Then Item.FilterExpressionStrings.Add(Expression)
        Return Item
    End Function

    Private Shared Function Rules(ParamArray Items As TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem()) As TORTERIOGisDisplay.GisDisplayProperties
        Dim DispProps As New TORTERIOGisDisplay.GisDisplayProperties
        For Each Item As TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem In Items
            ' The order of Add is the order rules are tried; the first matching rule wins.
            DispProps.Add(Item)
        Next
        Return DispProps
    End Function

    ''' <summary>A point dataset with text columns, one record per row of values.</summary>
    Private Shared Function Points(Name As String, Columns As String(), ParamArray Rows As Object()()) As TORTERIOGisDataset
        ' Every column is a String of length 50, so numbers, flags and colours arrive as text and
        ' the display code must parse them.
        Dim Dataset As New TORTERIOGisDataset(Name, TORTERIOGisDataset.GisType.Point, TORTERIOGisDataset.GisSubType.XY)
        For Each Column As String In Columns
            Dataset.addField(Column, GetType(String), 50)
        Next
        ' Each record's X is 10 more than the last, starting at 10, while Y is 5 and Z is 7. The
        ' first record is at (10,5,7), and tests rely on these coordinates and on Z 7 as the
        ' height.
        Dim X As Integer = 0
        For Each Values As Object() In Rows
            X += 10
            Dim Row As DataRow = Dataset.addRecord(New TORTERIOGisGeom.GisPoint(X, 5, 7))
            ' Values are matched to columns by position, so each row needs at least as many values
            ' as there are columns.
            For i As Integer = 0 To Columns.Length - 1
                Dataset.setFieldVal(Row, Columns(i), Values(i))
            Next
        Next
        Return Dataset
    End Function

    ''' <summary>A square 0..10 with a square island 4..6, as a shapefile holds them.</summary>
    Private Shared Function SquareWithIsland() As TORTERIOGisGeom.GisPolygon
        ' The outline runs clockwise and the island counterclockwise, each closed by repeating its
        ' first point, as shapefile rings are stored.
        Dim Outline As EGIS.ShapeFileLib.PointD() = {New EGIS.ShapeFileLib.PointD(0, 0), New EGIS.ShapeFileLib.PointD(0, 10), New EGIS.ShapeFileLib.PointD(10, 10), New EGIS.ShapeFileLib.PointD(10, 0), New EGIS.ShapeFileLib.PointD(0, 0)}
        Dim Island As EGIS.ShapeFileLib.PointD() = {New EGIS.ShapeFileLib.PointD(4, 4), New EGIS.ShapeFileLib.PointD(6, 4), New EGIS.ShapeFileLib.PointD(6, 6), New EGIS.ShapeFileLib.PointD(4, 6), New EGIS.ShapeFileLib.PointD(4, 4)}
        ' A new polygon is built on each call, so tests can make a second one for checks without
        ' touching the drawn record.
        Return New TORTERIOGisGeom.GisPolygon(New System.Collections.ObjectModel.ReadOnlyCollection(Of EGIS.ShapeFileLib.PointD())({Outline, Island}))
    End Function

    <Fact>
    Public Sub PointRules_TextsAndBlocksFromColumns()
        ' The first row carries only text columns and the second only block columns. TXSIZE "2,5"
        ' must be read as 2.5 and TXROTDEGREE "90" as degrees.
        Dim Dataset As TORTERIOGisDataset = Points("PUNKTE", {"TXVALUE", "TXALIGN", "TXROTDEGREE", "TXSIZE", "TXSTYLE", "LAYNAME", "BLNAME", "BLROTDEGREE", "BLSCALE"},
            New Object() {"A1", "MR", "90", "2,5", "Standard", "PTS", "", "", ""},
            New Object() {"", "", "", "", "", "SYM", "GN1", "45", "2"})
        Dim Doc As Bricscad.ApplicationServices.Document = NewDocument()
        ' The global point rules map these column names to a text on PTS and a block on SYM.
        Assert.True(Dataset.drawObjects(Doc, SolvaRia.getGlobalDispProps_POINT))
        Dim Ents As List(Of Entity) = Drawn(Doc)
        Dim Text As DBText = Ents.OfType(Of DBText).Single
        Assert.Equal({"A1", "PTS"}, {Text.TextString, Text.Layer})
        Assert.Equal({TextVerticalMode.TextVerticalMid.ToString, TextHorizontalMode.TextRight.ToString}, {Text.VerticalMode.ToString, Text.HorizontalMode.ToString})
        ' With alignment MR, the text's alignment point is the record's point (10,5,7), including
        ' its Z.
        Assert.Equal(New Point3d(10, 5, 7), Text.AlignmentPoint)
        Assert.Equal(2.5, Text.Height, 6)
        Assert.Equal(Math.PI / 2, Text.Rotation, 6)
        ' The data gives no layer colour, yet the new PTS layer is expected to have colour 7.
        Assert.Equal("7", Layer(Doc, "PTS").Color.ToString)
        Dim Block As BlockReference = Ents.OfType(Of BlockReference).Single
        Assert.Equal({"GN1", "SYM"}, {Block.Name, Block.Layer})
        Assert.Equal(2.0, Block.ScaleFactors.Y, 6)
        ' BLROTDEGREE "45" becomes π/4 radians, and BLSCALE "2" gives scale 2.
        Assert.Equal(Math.PI / 4, Block.Rotation, 6)
    End Sub

    ''' <summary>
    ''' The rules' output for a polygon with an island: hatch and MPolygon with both loops on the fill
    ''' layer, outline and island lines, and a text at a label point inside the area.
    ''' </summary>
    <Fact>
    Public Sub DrawObjects_PolygonWithAllOutputs()
        Dim Dataset As New TORTERIOGisDataset("PARCELS", TORTERIOGisDataset.GisType.Polygon, TORTERIOGisDataset.GisSubType.XY)
        ' NAME is created by setting it, and the text template reads it back through <<NAME>>.
        Dataset.setFieldVal(Dataset.addRecord(SquareWithIsland()), "NAME", "P 17")
        ' The wildcard "PARCEL*" matches the dataset name "PARCELS".
        Dim Item As TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem = Rule("PARCEL*")
        Item.LayerName = "EDGE"
        ' The line weight is given in millimetres, so "0.5" becomes LineWeight050 on the EDGE
        ' layer.
        Item.LayerLineweight = "0.5"
        Item.FillLayerName = "AREA"
        ' The RGB colour is written with semicolons; the layer colour reads back as "0,128,255".
        Item.FillLayerColorRGB = "0;128;255"
        Item.FillHatchUse = True
        Item.FillMPolygonUse = True
        Item.FillIslandlineUse = True
        Item.FillPattern = "ANSI31"
        Item.FillPatternScale = "2"
        Item.FillPatternAngleDegree = "90"
        Item.TextUse = True
        Item.TextValue = "<<NAME>>"
        Dim Doc As Bricscad.ApplicationServices.Document = NewDocument()
        Assert.True(Dataset.drawObjects(Doc, Rules(Item)))

        Dim Ents As List(Of Entity) = Drawn(Doc)
        Dim Fill As Hatch = Ents.OfType(Of Hatch).Single
        Assert.Equal({"AREA", "ANSI31"}, {Fill.Layer, Fill.PatternName})
        ' Two loops means the island is kept as a hole, not dropped.
        Assert.Equal(2, Fill.NumberOfLoops)
        Assert.Equal(2.0, Fill.PatternScale, 6)
        Assert.Equal(Math.PI / 2, Fill.PatternAngle, 6)
        Dim MPoly As MPolygon = Ents.OfType(Of MPolygon).Single
        Assert.Equal({"AREA", "2"}, {MPoly.Layer, MPoly.NumMPolygonLoops.ToString})
        Assert.Equal("0,128,255", Layer(Doc, "AREA").Color.ToString)
        Dim Lines As List(Of Polyline) = Ents.OfType(Of Polyline).ToList
        ' The outline and the island are each drawn as a closed polyline on the line layer, not on
        ' the fill layer.
        Assert.Equal(2, Lines.Count)
        Assert.True(Lines.All(Function(P) P.Closed AndAlso P.Layer = "EDGE"))
        Assert.Equal(LineWeight.LineWeight050, Layer(Doc, "EDGE").LineWeight)
        Dim Label As DBText = Ents.OfType(Of DBText).Single
        Assert.Equal("P 17", Label.TextString)
        Dim LabelPoint As Point3d = Label.Position
        ' The label must lie inside the polygon as isPointInside judges it. The check uses a fresh
        ' copy, since SquareWithIsland builds a new one on each call.
        Assert.True(SquareWithIsland.isPointInside(LabelPoint))
    End Sub

    ''' <summary>Without rules a polygon gets the default outline, a hatch and a point at its label point.</summary>
    <Fact>
    Public Sub DrawObjects_WithoutRules()
        Dim Dataset As New TORTERIOGisDataset("ANY", TORTERIOGisDataset.GisType.Polygon, TORTERIOGisDataset.GisSubType.XY)
        Dataset.addRecord(SquareWithIsland())
        Dim Doc As Bricscad.ApplicationServices.Document = NewDocument()
        Assert.True(Dataset.drawObjects(Doc, Nothing))
        ' Names are sorted so the order of drawing does not matter. Without rules, exactly one of
        ' each is drawn, with a single lightweight polyline although the polygon has two rings.
        Assert.Equal({"HATCH", "LWPOLYLINE", "POINT"}, Drawn(Doc).Select(Function(E) E.ObjectId.ObjectClass.DxfName).OrderBy(Function(N) N))
    End Sub

    ''' <summary>
    ''' The first rule that matches wins: file-name wildcards and exact names ignore case, every
    ''' expression must hold, and a malformed expression never matches.
    ''' </summary>
    <Fact>
    Public Sub Rules_FirstMatchByFileNameAndExpressions()
        Dim Dataset As TORTERIOGisDataset = Points("Roads_2", {"KIND", "LANES"}, New Object() {"A", "2"}, New Object() {"B", "4"}, New Object() {"C", "1"})
        ' "KIND = = 'A'" cannot be parsed, so this first rule matches no record, and drawing does
        ' not stop.
        Dim Broken As TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem = Rule("ROAD*", "KIND = = 'A'")
        Dim OtherFile As TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem = Rule("RIVERS")
        Dim Both As TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem = Rule("road?_2", "KIND <> 'C'")
        Both.FilterExpressionStrings.Add("LANES > 3")
        ' For row A (LANES "2"), Both fails on LANES > 3 and ByName takes it. Row B (LANES "4") is
        ' taken by Both first. Row C fails Both on KIND and ByName on IN, so Rest takes it.
        Dim ByName As TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem = Rule("ROADS_2", "KIND IN ('A', 'B')")
        Dim Rest As TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem = Rule()
        For Each Item In {Broken, OtherFile, Both, ByName, Rest}
            Item.PointUse = True
        Next
        Broken.LayerName = "BROKEN"
        OtherFile.LayerName = "RIVERS"
        Both.LayerName = "WIDE"
        ByName.LayerName = "NAMED"
        Rest.LayerName = "REST"
        Dim Doc As Bricscad.ApplicationServices.Document = NewDocument()
        Assert.True(Dataset.drawObjects(Doc, Rules(Broken, OtherFile, Both, ByName, Rest)))
        ' Entities come in record order, which gives NAMED, WIDE, REST.
        Assert.Equal({"NAMED", "WIDE", "REST"}, Drawn(Doc).Select(Function(E) E.Layer))
    End Sub

    ''' <summary>
    ''' &lt;&lt;field|start|end&gt;&gt; templates: a start position or text, an end length or text;
    ''' a missing column gives nothing; spaces around the field name are allowed.
    ''' </summary>
    <Fact>
    Public Sub Rules_FieldTemplates()
        Dim Dataset As TORTERIOGisDataset = Points("T", {"CODE"}, New Object() {"AB/CD-EF"})
        Dim Item As TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem = Rule()
        Item.TextUse = True
        ' For "AB/CD-EF": |2|3 takes three characters from position 2, giving "B/C". |'/' takes
        ' what follows the slash, "CD-EF". |1|'-' runs up to the dash, "AB/CD". |'/'|'X' finds no
        ' X and keeps the rest, "CD-EF". MISSING gives "".
        Item.TextValue = "[<<CODE|2|3>>][<<CODE|'/'>>][<<CODE|1|'-'>>][<<CODE|'/'|'X'>>][<<MISSING>>]<<CODE>>[<< CODE >>]"
        Dim Doc As Bricscad.ApplicationServices.Document = NewDocument()
        Dataset.drawObjects(Doc, Rules(Item))
        Assert.Equal("[B/C][CD-EF][AB/CD][CD-EF][]AB/CD-EF[AB/CD-EF]", Drawn(Doc).OfType(Of DBText).Single.TextString)
    End Sub

    ''' <summary>
    ''' Colours: an index wins over RGB; BYLAYER and BYBLOCK are keywords; 0 and 256 are no index
    ''' and fall back to RGB, and a bad RGB to the default. Lineweights are millimetres. Linetypes
    ''' come from the drawing or ISHOOC.LIN, unknown ones fall back to ByLayer with a message.
    ''' </summary>
    <Fact>
    Public Sub Rules_ColoursLineweightsLinetypes()
        Dim Dataset As TORTERIOGisDataset = Points("C", {"C256", "CRGB", "LW", "LT"},
            New Object() {"5", "1,2,3", "0.35", "HMapDKM_LandG_01"},
            New Object() {"BYBLOCK", "", "BYBLOCK", "BYLAYER"},
            New Object() {"0", "10;20;30", "", "NOSUCHTYPE"},
            New Object() {"256", "1,2", "", "Continuous"})
        Dim Item As TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem = Rule()
        Item.PointUse = True
        Item.EntColor256 = "<<C256>>"
        Item.EntColorRGB = "<<CRGB>>"
        Item.EntLineweight = "<<LW>>"
        Item.EntLinetype = "<<LT>>"
        Dim Doc As Bricscad.ApplicationServices.Document = NewDocument()
        ' The last message id is taken before drawing so that the message for NOSUCHTYPE can be
        ' detected afterwards.
        Dim Before As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        Assert.True(Dataset.drawObjects(Doc, Rules(Item)))
        Dim Ents As List(Of Entity) = Drawn(Doc)
        ' Each expected value lines up with a row above, in record order.
        Assert.Equal({"5", "BYBLOCK", "10,20,30", "BYLAYER"}, Ents.Select(Function(E) E.Color.ToString))
        Assert.Equal({"LineWeight035", "ByBlock", "ByLayer", "ByLayer"}, Ents.Select(Function(E) E.LineWeight.ToString))
        Assert.Equal({"HMapDKM_LandG_01", "ByLayer", "ByLayer", "Continuous"}, Ents.Select(Function(E) E.Linetype))
        Assert.True(TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) > Before)
    End Sub

    ''' <summary>Each alignment code sets both text modes; the text sits at its alignment point.</summary>
    <Fact>
    Public Sub Rules_TextAlignmentCodes()
        Dim Codes As String() = {"BL", "ML", "TL", "TM", "MC", "BC", "UR", "MR", "LR", "DEFAULT"}
        Dim Dataset As TORTERIOGisDataset = Points("A", {"ALIGN"}, Codes.Select(Function(C) New Object() {C}).ToArray)
        Dim Item As TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem = Rule()
        Item.TextUse = True
        Item.TextValue = "<<ALIGN>>"
        Item.TextAlignment = "<<ALIGN>>"
        Dim Doc As Bricscad.ApplicationServices.Document = NewDocument()
        Dataset.drawObjects(Doc, Rules(Item))
        Dim Texts As List(Of DBText) = Drawn(Doc).OfType(Of DBText).ToList
        ' UR and LR stand for top and bottom right, like TR and BR. An unknown code such as
        ' DEFAULT gives bottom left.
        Assert.Equal({"TextBottom TextLeft", "TextVerticalMid TextLeft", "TextTop TextLeft", "TextTop TextMid", "TextVerticalMid TextMid",
                      "TextBottom TextMid", "TextTop TextRight", "TextVerticalMid TextRight", "TextBottom TextRight", "TextBottom TextLeft"},
                     Texts.Select(Function(T) T.VerticalMode.ToString & " " & T.HorizontalMode.ToString))
        ' Each text is placed exactly on its record's point, with Y 5 from Points, so Position and
        ' AlignmentPoint coincide whatever the alignment.
        Assert.True(Texts.All(Function(T) T.AlignmentPoint.DistanceTo(T.Position) = 0 AndAlso T.Position.Y = 5))
    End Sub

    ''' <summary>
    ''' Block attributes: explicit TAG=value entries alone fill them when given; otherwise a column
    ''' named like the tag does, and empty Z, H or HOEHE attributes take the point's height.
    ''' </summary>
    <Fact>
    Public Sub Rules_BlockAttributeValues()
        Dim Doc As Bricscad.ApplicationServices.Document = NewDocument()
        Using TrAct As Transaction = Doc.Database.TransactionManager.StartTransaction
            Dim Blocks As BlockTable = CType(TrAct.GetObject(Doc.Database.BlockTableId, Teigha.DatabaseServices.OpenMode.ForWrite), BlockTable)
            Dim Def As New BlockTableRecord With {.Name = "MARK"}
            Blocks.Add(Def)
            For Each Tag As String In {"PNUM", "H", "NOTE"}
                ' H has an empty default and NOTE a default of "-". The NOTE default survives in
                ' every reference, since no rule or column sets it.
                Def.AppendEntity(New AttributeDefinition With {.Tag = Tag, .TextString = If(Tag = "NOTE", "-", "")})
            Next
            TrAct.Commit()
        End Using
        ' Row E is taken by Explicit, and its PNUM column "x" is ignored. Row C falls through to
        ' ByColumn, which copies PNUM "99".
        Dim Dataset As TORTERIOGisDataset = Points("M", {"KIND", "PNR", "PNUM"}, New Object() {"E", "17", "x"}, New Object() {"C", "18", "99"})
        Dim Explicit As TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem = Rule(Nothing, "KIND = 'E'")
        ' The tag "pnum" matches PNUM regardless of case and surrounding spaces. "NOEQUALSIGN" has
        ' no '=' and only raises a message.
        Explicit.BlockAttValues.AddRange({"pnum = P<<PNR>>", "NOEQUALSIGN"})
        Dim ByColumn As TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem = Rule()
        For Each Item In {Explicit, ByColumn}
            Item.BlockUse = True
            Item.BlockName = "MARK"
        Next
        Dim Before As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID()
        Dataset.drawObjects(Doc, Rules(Explicit, ByColumn))
        Assert.True(TORTERIOTools.TORTERIOMessaging.MessagesLastID() > Before)
        Dim Values As New List(Of String)
        Using TrAct As Transaction = Doc.Database.TransactionManager.StartTransaction
            For Each Block As BlockReference In Drawn(Doc).OfType(Of BlockReference)
                For Each AttId As ObjectId In Block.AttributeCollection
                    Dim Att As AttributeReference = CType(TrAct.GetObject(AttId, Teigha.DatabaseServices.OpenMode.ForRead), AttributeReference)
                    Values.Add(Att.Tag & "=" & Att.TextString)
                Next
            Next
        End Using
        ' With explicit entries, H stays empty. In ByColumn, the empty H takes the point's Z 7
        ' from Points.
        Assert.Equal({"PNUM=P17", "H=", "NOTE=-", "PNUM=99", "H=7", "NOTE=-"}, Values)
    End Sub

    ''' <summary>A generic record whose block name is empty gets its text, no block and no message.</summary>
    <Fact>
    Public Sub Rules_GenericWithoutBlockName()
        Dim Dataset As TORTERIOGisDataset = Points("G", {"LAYNAME", "TEXT", "BLOCKNAME"}, New Object() {"TXT", "A1", ""})
        Dim Doc As Bricscad.ApplicationServices.Document = NewDocument()
        Dim Before As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
        ' The generic rules draw the TEXT column. With BLOCKNAME empty they insert no block.
        Assert.True(Dataset.drawObjects(Doc, SolvaRia.getGenericDispProps))
        Assert.Equal("A1", Drawn(Doc).OfType(Of DBText).Single.TextString)
        Assert.Empty(Drawn(Doc).OfType(Of BlockReference))
        ' The unchanged message id shows that an empty block name is not treated as an error.
        Assert.Equal(Before, TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All))
    End Sub

    ''' <summary>A polyline with Z becomes a 3D polyline, one entity per part; a 2D one a lightweight polyline.</summary>
    <Fact>
    Public Sub DrawObjects_Polylines2dAnd3d()
        Dim Dataset As New TORTERIOGisDataset("L", TORTERIOGisDataset.GisType.PolyLine, TORTERIOGisDataset.GisSubType.XYZ)
        Dim Parts As New List(Of List(Of TORTERIOGisGeom.GisPoint)) From {
            New List(Of TORTERIOGisGeom.GisPoint) From {New TORTERIOGisGeom.GisPoint(0, 0, 1), New TORTERIOGisGeom.GisPoint(5, 0, 2)},
            New List(Of TORTERIOGisGeom.GisPoint) From {New TORTERIOGisGeom.GisPoint(0, 0, 0), New TORTERIOGisGeom.GisPoint(5, 5, 3), New TORTERIOGisGeom.GisPoint(0, 0, 0)}}
        ' Both records share the same parts. Only this one has HasZ set, and that alone decides
        ' between 3D and lightweight polylines.
        Dim Line3d As New TORTERIOGisGeom.GisPolyline(Parts)
        Line3d.HasZ = True
        Dataset.addRecord(Line3d)
        Dataset.addRecord(New TORTERIOGisGeom.GisPolyline(Parts))
        ' A part without points fails alone: reported, and the other records are drawn with their data.
        Dataset.addRecord(New TORTERIOGisGeom.GisPolyline(New List(Of List(Of TORTERIOGisGeom.GisPoint)) From {New List(Of TORTERIOGisGeom.GisPoint)}))
        Dim Doc As Bricscad.ApplicationServices.Document = NewDocument()
        ' The empty part's record fails on its own, yet drawObjects still returns True.
        Assert.True(Reports(Sub() Assert.True(Dataset.drawObjects(Doc, Rules(Rule()), True))))
        Dim Ents As List(Of Entity) = Drawn(Doc)
        Dim Lines3d As List(Of Polyline3d) = Ents.OfType(Of Polyline3d).ToList
        ' Each part becomes its own entity, so one record with two parts gives two 3D polylines.
        Assert.Equal(2, Lines3d.Count)
        Assert.Equal(New Point3d(5, 0, 2), Lines3d(0).EndPoint)
        ' The second part starts and ends at the origin and is drawn closed. The same holds for
        ' the lightweight copy below, whose flags are False then True.
        Assert.True(Lines3d(1).Closed)
        Assert.Equal({False, True}, Ents.OfType(Of Polyline).Select(Function(P) P.Closed))
    End Sub

End Class
