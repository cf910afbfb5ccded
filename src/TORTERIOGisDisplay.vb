' Turns GIS geometries and their attribute rows into drawing entities, styled by an ordered list
' of display rules. GisEntDraw copies the row into a one-row table. findMatchingDispPropItem then
' picks the first rule whose shapefile-name and expression filters accept that row. The geometry's
' exact type decides whether createGisPoint, createGisPolyline or createGisPolygon builds blocks,
' text, points, polylines, hatches or MPolygons inside the caller's transaction. Style settings
' are strings; the getters pass most of them through getString, which fills <<field>> markers from
' the row, then parse the result and fall back to defaults. Each returned entity can optionally
' receive the whole row as extended data.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Colors
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools


Public Class TORTERIOGisDisplay

    ''' <summary>
    ''' Serializable holder for the ordered rule list. The first rule whose filters accept a row
    ''' decides how that row's geometry is drawn.
    ''' </summary>
    <Serializable()>
    Public Class GisDisplayProperties

        ''' <summary>
        ''' Registered application name under which setEEDfromRowData stores each entity's row
        ''' values as extended data. It is added to the drawing's RegApp table the first time it is
        ''' needed.
        ''' </summary>
        Private Const EEDAppName As String = "TORTERIOGisGeom_RowData"

        <Serializable()>
        Partial Public Class DisplayPropertyItem
            ''' <summary>
            ''' Shapefile (table) names this rule applies to. Entries containing * or ? are matched
            ''' with VB Like, others by case-insensitive equality, and an empty list accepts every
            ''' table.
            ''' </summary>
            Public Property FilterShpName As List(Of String)
            ''' <summary>
            ''' DataTable.Compute filter expressions, evaluated against the one-row copy of the
            ''' current row. Every one must hold; an empty list leaves the decision to
            ''' emptyFilterMeansMatching.
            ''' </summary>
            Public Property FilterExpressionStrings As List(Of String)

            Public Property LayerName As String
            Public Property LayerColor256 As String
            Public Property LayerColorRGB As String
            Public Property LayerLineweight As String
            Public Property LayerLinetypeName As String

            ''' <summary>
            ''' ACI color template. After field substitution it may read BYLAYER, BYBLOCK or a
            ''' number from 1 to 255; anything else falls through to EntColorRGB, then to
            ''' EntColorDefault.
            ''' </summary>
            Public Property EntColor256 As String
            ''' <summary>
            ''' RGB template, read only when the ACI value gives no color. It needs exactly three
            ''' parts separated by comma or semicolon, e.g. "255;128;0".
            ''' </summary>
            Public Property EntColorRGB As String
            ''' <summary>
            ''' Lineweight in millimetres, or BYLAYER/BYBLOCK. getLineweight multiplies by 100 to
            ''' get the LineWeight enum value, so "0.35" becomes 35.
            ''' </summary>
            Public Property EntLineweight As String
            ''' <summary>
            ''' Linetype name, BYLAYER or BYBLOCK. A name not yet in the drawing is loaded from the
            ''' files in LinetypeFileNames when one of them defines it.
            ''' </summary>
            Public Property EntLinetype As String
            Public Property EntTransparency As String
            ''' <summary>
            ''' Rotation templates in radians and in degrees. getEntRotation prefers the degree
            ''' value when it is set and converts it, e.g. "90" becomes about 1.5708.
            ''' </summary>
            Public Property EntRotationRad As String
            Public Property EntRotationDegree As String

            ''' <summary>
            ''' PointUse, TextUse and BlockUse each enable one kind of entity in createGisPoint. Any
            ''' of them being set also makes createGisPolygon draw at the polygon's centroid.
            ''' </summary>
            Public Property PointUse As Boolean
            Public Property TextUse As Boolean
            ''' <summary>
            ''' Text template, e.g. "&lt;&lt;NAME&gt;&gt;". A result that is empty after trimming
            ''' creates no text.
            ''' </summary>
            Public Property TextValue As String
            ''' <summary>
            ''' Text height template. An empty template gives TextSizeDefault of 1.0, and a parsed
            ''' value is used without a range check.
            ''' </summary>
            Public Property TextSize As String
            ''' <summary>
            ''' Style name resolved through getTextstyleID. An unknown name falls back to the
            ''' drawing's current text style.
            ''' </summary>
            Public Property TextStyleName As String
            ''' <summary>
            ''' Two-letter alignment code such as "BL", "MC" or "TR", compared case-sensitively
            ''' after substitution. The constructor's "DEFAULT" and any unknown code give
            ''' bottom-left.
            ''' </summary>
            Public Property TextAlignment As String

            Public Property BlockUse As Boolean
            ''' <summary>
            ''' Block template: a block already defined in the drawing, or the name or path of a
            ''' .dwg file that findBlockByName locates and createGisPoint imports.
            ''' </summary>
            Public Property BlockName As String
            ''' <summary>
            ''' Scale templates. The triple is read only when BlockScaleX is set, and a non-positive
            ''' factor on any axis gives uniform scale 1.
            ''' </summary>
            Public Property BlockScaleX As String
            Public Property BlockScaleY As String
            Public Property BlockScaleZ As String
            ''' <summary>
            ''' Entries of the form TAG=value template. When the list has entries, they replace the
            ''' automatic filling of attributes from the row's columns.
            ''' </summary>
            Public Property BlockAttValues As List(Of String)

            ''' <summary>
            ''' FillOutlineUse draws the outer rings as polylines, and FillIslandlineUse adds the
            ''' holes, but only inside the outline branch. FillHatchUse and FillMPolygonUse each add
            ''' one filled entity. Several of these may be on at once.
            ''' </summary>
            Public Property FillOutlineUse As Boolean
            Public Property FillIslandlineUse As Boolean
            Public Property FillHatchUse As Boolean
            Public Property FillMPolygonUse As Boolean
            Public Property FillCentroidUse As Boolean
            Public Property FillLayerName As String
            Public Property FillLayerColor256 As String
            Public Property FillLayerColorRGB As String
            Public Property FillLayerLineweight As String
            Public Property FillLayerLinetypeName As String
            Public Property FillLineweight As String
            Public Property FillLinetype As String
            ''' <summary>
            ''' Predefined pattern name, used as is with no field substitution. SOLID and _SOLID
            ''' skip the scale and angle settings.
            ''' </summary>
            Public Property FillPattern As String
            ''' <summary>
            ''' Scale template. A result of 0 or less also leaves the pattern's scale and angle
            ''' untouched.
            ''' </summary>
            Public Property FillPatternScale As String
            ''' <summary>
            ''' Angle templates. Degrees win over radians, in the same order as getEntRotation.
            ''' </summary>
            Public Property FillPatternAngleRad As String
            Public Property FillPatternAngleDegree As String
            Public Property FillColor256 As String
            Public Property FillColorRGB As String
            Public Property FillTransparency As String


            ''' <summary>
            ''' Fallbacks the getters return when a template is empty or does not parse. They are
            ''' fixed in the constructor and cannot be set from outside.
            ''' </summary>
            Private Property LayerColorDefault As Color
            Private Property LayerLineweightDefault As LineWeight
            Private Property TextSizeDefault As Double
            Private Property EntColorDefault As Color
            Private Property EntLineweightDefault As LineWeight
            Private Property EntRotDefault As Double
            Private Property FillLayerColorDefault As Color
            Private Property FillLayerLineweightDefault As LineWeight
            Private Property FillPatternScaleDefault As Double
            Private Property FillPatternAngleDefault As Double
            Private Property FillColorDefault As Color
            Private Property FillLineweightDefault As LineWeight

            ''' <summary>
            ''' Every string starts non-null, so a fresh item never hands getString a null template.
            ''' Only the outline branch is on at first, so a new rule draws polygons as polylines
            ''' without any fill.
            ''' </summary>
            Public Sub New()

                Me.FilterShpName = New List(Of String)
                Me.FilterExpressionStrings = New List(Of String)

                Me.LayerName = ""
                Me.LayerColor256 = ""
                Me.LayerColorRGB = ""
                Me.LayerLineweight = ""
                Me.LayerLinetypeName = ""

                Me.EntColor256 = ""
                Me.EntColorRGB = ""
                Me.EntLineweight = ""
                Me.EntLinetype = ""
                Me.EntTransparency = ""
                Me.EntRotationRad = ""
                Me.EntRotationDegree = ""

                Me.PointUse = False
                Me.TextUse = False
                Me.TextValue = ""
                Me.TextSize = ""
                Me.TextStyleName = ""
                Me.TextAlignment = "DEFAULT"

                Me.BlockUse = False
                Me.BlockName = ""
                Me.BlockScaleX = ""
                Me.BlockScaleY = ""
                Me.BlockScaleZ = ""
                Me.BlockAttValues = New List(Of String)    'as currently displayed in the dialog (internal representation: not for saving to drawing or communication with other apps).

                Me.FillOutlineUse = True
                Me.FillIslandlineUse = False
                Me.FillHatchUse = False
                Me.FillMPolygonUse = False
                Me.FillCentroidUse = False
                Me.FillLayerName = ""
                Me.FillLayerColor256 = ""
                Me.FillLayerColorRGB = ""
                Me.FillLayerLineweight = ""
                Me.FillLayerLinetypeName = ""
                Me.FillLineweight = ""
                Me.FillLinetype = ""
                Me.FillPattern = "SOLID"    'SOLID for fill display / "" for no fill display
                Me.FillPatternScale = "1"
                Me.FillPatternAngleRad = "0"
                Me.FillPatternAngleDegree = "0"
                Me.FillColor256 = ""
                Me.FillColorRGB = ""
                Me.FillTransparency = ""


                ' Layer-level fallbacks are ACI 7 with the default lineweight. Entity- and
                ' fill-level fallbacks are ByLayer (ACI 256 and LineWeight.ByLayer). Pattern scale
                ' defaults to 1; rotation and pattern angle default to 0.
                Me.LayerColorDefault = Color.FromColorIndex(ColorMethod.ByAci, 7)
                Me.LayerLineweightDefault = LineWeight.ByLineWeightDefault
                Me.TextSizeDefault = 1.0
                Me.EntColorDefault = Color.FromColorIndex(ColorMethod.ByLayer, 256)
                Me.EntLineweightDefault = LineWeight.ByLayer
                Me.EntRotDefault = 0.0
                Me.FillLayerColorDefault = Color.FromColorIndex(ColorMethod.ByAci, 7)
                Me.FillLayerLineweightDefault = LineWeight.ByLineWeightDefault
                Me.FillPatternScaleDefault = 1.0
                Me.FillPatternAngleDefault = 0.0
                Me.FillColorDefault = Color.FromColorIndex(ColorMethod.ByLayer, 256)
                Me.FillLineweightDefault = LineWeight.ByLayer

            End Sub

            ''' <summary>
            ''' Decides whether this rule applies to the row in RowTB. The table name must first
            ''' pass FilterShpName, then every expression must select the row. When the name fails,
            ''' False is returned without looking at the expressions.
            ''' </summary>
            Public Function FilterExpressionMatches(ByRef RowTB As DataTable) As Boolean

                Dim retval As Boolean = False

                '************************************************************************************************************************
                'Test Shp-Filename
                '************************************************************************************************************************
                Dim shpNameMatching As Boolean = False
                If FilterShpName IsNot Nothing AndAlso FilterShpName.Count > 0 Then

                    For Each ShpFilename As String In FilterShpName

                        ' Only * and ? switch to Like. For example, filter "ROAD*" accepts table
                        ' "roads_main", since both sides are upper-cased first.
                        If ShpFilename.IndexOfAny(New Char() {"*"c, "?"c}) >= 0 Then
                            If RowTB.TableName.ToUpper Like ShpFilename.ToUpper Then shpNameMatching = True
                        Else
                            If RowTB.TableName.ToUpper = ShpFilename.ToUpper Then shpNameMatching = True
                        End If

                        ' One accepted name is enough: names are alternatives, unlike the
                        ' expressions below, which must all hold.
                        If shpNameMatching Then Exit For

                    Next

                Else
                    ' With no name filter, the rule is not limited to any table.
                    shpNameMatching = True
                End If

                '************************************************************************************************************************
                'Test Expression
                '************************************************************************************************************************
                If shpNameMatching Then
                    If FilterExpressionStrings IsNot Nothing AndAlso FilterExpressionStrings.Count > 0 Then

                        ' Starts True, so the loop only has to detect a failing expression.
                        Dim FilterIsTrue As Boolean = True
                        For Each filterExp As String In FilterExpressionStrings
                            ' Compute returns DBNull when no row passes the filter. RowTB holds
                            ' only the current row (see GisEntDraw), so a non-null minimum means
                            ' this row meets the expression. The table needs a TORTERIOGeomID
                            ' column; without it, or with a malformed expression, Compute throws
                            ' and the rule does not match.
                            Dim expr As String = "min(" & FieldName_GeomID & ")"
                            Try
                                FilterIsTrue = Not IsDBNull(RowTB.Compute(expr, filterExp))
                            Catch ex As Exception
                                FilterIsTrue = False
                            End Try

                            ' The first failing expression ends the test; the remaining ones are
                            ' not evaluated.
                            If Not FilterIsTrue Then
                                retval = False
                                Exit For
                            End If

                        Next

                        retval = FilterIsTrue

                    Else
                        ' A rule without expressions matches every row of an accepted table,
                        ' because emptyFilterMeansMatching is True.
                        retval = Me.emptyFilterMeansMatching
                    End If

                End If

                Return retval

            End Function

            Private pCachedLayerID As New ObjectId
            Private pCachedLayerName As String = ""
            Private pCachedFillLayerID As New ObjectId
            Private pCachedFillLayerName As String = ""
            ''' <summary>
            ''' Applies layer, color, linetype and lineweight from this rule to an entity that is
            ''' open for write or not yet in the database. The layer comes from getLayerID; the
            ''' other three fall back to ByLayer when their templates give nothing usable. Any
            ''' exception is logged and reported as False, and properties set before it stay set.
            ''' </summary>
            Private Function setEntProperties(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByVal Ent As Entity, ByRef Row As DataRow) As Boolean

                Dim retval As Boolean = True

                Try

                Ent.LayerId = Me.getLayerID(TrAct, AcadDocDB, Row)

                Ent.Color = Me.getColor(Me.EntColor256, Me.EntColorRGB, Me.EntColorDefault, Row, AcadDocDB, True, True)
                Ent.LinetypeId = Me.getLinetype(Me.EntLinetype, AcadDocDB.ByLayerLinetype, TrAct, AcadDocDB, Row, True, True)
                Ent.LineWeight = Me.getLineweight(Me.EntLineweight, Me.EntLineweightDefault, Row, AcadDocDB, True, True)

                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd2(Exception_GeomSetProperties, ex, TORTERIOMessaging.MsgTypes.AllAndInfo, False, Nothing)
                    retval = False
                End Try

                Return retval

            End Function

            ''' <summary>
            ''' Styles a hatch: sets the predefined pattern, then scale and angle, then fill layer,
            ''' color, linetype and lineweight. A failure at any step is logged, returns False and
            ''' skips the remaining steps.
            ''' </summary>
            Private Function setFillProperties(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByVal Ent As Hatch, ByRef Row As DataRow) As Boolean

                Dim retval As Boolean = True

                Try

                    Ent.SetHatchPattern(HatchPatternType.PreDefined, Me.FillPattern)
                    Dim patternScale As Double = Me.getFillPatternScale(Row)
                    ' Trace: pattern ANSI31 with scale template "2" and degree template "45" gives
                    ' scale 2 and angle about 0.785 rad. With SOLID, or a scale of 0, the entity
                    ' keeps whatever scale and angle SetHatchPattern left it with.
                    If patternScale > 0 AndAlso Me.FillPattern.ToUpper <> "SOLID" AndAlso Me.FillPattern.ToUpper <> "_SOLID" _
                        Then 'sonderfall weil patternanzeige bei SOLID default 1.0 ist, bei andern patternarten default 0, kann aber auch beliebig skaliert - auch ohne anzeige gewuenscht - werden
                        Ent.PatternScale = patternScale
                        Ent.PatternAngle = Me.getFillPatternAngle(Row)
                    End If

                    Ent.LayerId = Me.getFillLayerID(TrAct, AcadDocDB, Row)

                    Ent.Color = Me.getColor(Me.FillColor256, Me.FillColorRGB, Me.FillColorDefault, Row, AcadDocDB, True, True)
                    Ent.LinetypeId = Me.getLinetype(Me.FillLinetype, AcadDocDB.ByLayerLinetype, TrAct, AcadDocDB, Row, True, True)
                    Ent.LineWeight = Me.getLineweight(Me.FillLineweight, Me.FillLineweightDefault, Row, AcadDocDB, True, True)

                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd2(Exception_GeomSetProperties, ex, TORTERIOMessaging.MsgTypes.AllAndInfo, False, Nothing)
                    retval = False
                End Try

                Return retval

            End Function

            ''' <summary>
            ''' Same steps as the Hatch overload, but through MPolygon's SetPattern.
            ''' createGisPolygon calls it after the MPolygon has joined model space and the
            ''' transaction.
            ''' </summary>
            Private Function setFillProperties(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByVal Ent As MPolygon, ByRef Row As DataRow) As Boolean

                Dim retval As Boolean = True

                Try

                    'MPoly-settings
                    Ent.SetPattern(HatchPatternType.PreDefined, Me.FillPattern)
                    Dim patternScale As Double = Me.getFillPatternScale(Row)
                    If patternScale > 0 AndAlso Me.FillPattern.ToUpper <> "SOLID" AndAlso Me.FillPattern.ToUpper <> "_SOLID" _
                        Then 'sonderfall weil patternanzeige bei SOLID default 1.0 ist, bei andern patternarten default 0, kann aber auch beliebig skaliert - auch ohne anzeige gewuenscht - werden
                        Ent.PatternScale = patternScale
                        Ent.PatternAngle = Me.getFillPatternAngle(Row)
                    End If

                    'Beide:
                    Ent.LayerId = Me.getFillLayerID(TrAct, AcadDocDB, Row)

                    Ent.Color = Me.getColor(Me.FillColor256, Me.FillColorRGB, Me.FillColorDefault, Row, AcadDocDB, True, True)
                    Ent.LinetypeId = Me.getLinetype(Me.FillLinetype, AcadDocDB.ByLayerLinetype, TrAct, AcadDocDB, Row, True, True)
                    Ent.LineWeight = Me.getLineweight(Me.FillLineweight, Me.FillLineweightDefault, Row, AcadDocDB, True, True)

                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd2(Exception_GeomSetProperties, ex, TORTERIOMessaging.MsgTypes.AllAndInfo, False, Nothing)
                    retval = False
                End Try

                Return retval

            End Function

            ''' <summary>
            ''' Resolves a color from two templates: the ACI template first, then the RGB template,
            ''' else DefaultRetVal. A keyword that is not allowed, or a number outside 1..255, does
            ''' not stop the search; it moves on to the RGB template.
            ''' </summary>
            Private Function getColor(ByVal PropNameStr_Color256 As String, ByVal PropNameStr_ColorRGB As String, ByVal DefaultRetVal As Color, ByRef Row As DataRow, ByRef AcadDocDB As Database, ByVal BYLAYERallowed As Boolean, ByVal BYBLOCKallowed As Boolean) As Color

                Dim retval As Color = DefaultRetVal
                Dim resultisvalid As Boolean = False

                If Not resultisvalid Then
                    If Not String.IsNullOrEmpty(PropNameStr_Color256) Then

                        Dim PropValStr As String = Me.getString(PropNameStr_Color256, Row)
                        If Not String.IsNullOrEmpty(PropValStr) Then

                            ' Keywords are trimmed and case-insensitive. In this color model
                            ' ByLayer is ACI 256 and ByBlock is ACI 0.
                            Select Case (Trim(PropValStr.ToUpper))
                                Case "BYLAYER"
                                    If BYLAYERallowed Then
                                        retval = Color.FromColorIndex(ColorMethod.ByLayer, 256)
                                        resultisvalid = True
                                    End If
                                Case "BYBLOCK"
                                    If BYBLOCKallowed Then
                                        retval = Color.FromColorIndex(ColorMethod.ByBlock, 0)
                                        resultisvalid = True
                                    End If
                                Case Else
                                    ' CShort rounds to the nearest whole number, so "3.6" gives
                                    ' ACI 4, while "0" or "256" fall through to RGB. A value
                                    ' beyond the Short range makes CShort throw; setEntProperties
                                    ' or setFillProperties catches that.
                                    Dim cc As Short = CShort(TORTERIOGisGlobals.StrToDbl(PropValStr))
                                    If cc >= 1 AndAlso cc <= 255 Then
                                        retval = Color.FromColorIndex(ColorMethod.ByAci, cc)
                                        resultisvalid = True
                                    End If
                            End Select

                        End If

                    End If
                End If

                If Not resultisvalid Then
                    If Not String.IsNullOrEmpty(PropNameStr_ColorRGB) Then

                        Dim PropValStr As String = Me.getString(PropNameStr_ColorRGB, Row)
                        If Not String.IsNullOrEmpty(PropValStr) Then

                            Dim r, g, b As Byte
                            ' Semicolons become commas, so "255;128;0" and "255,128,0" both split
                            ' into three parts. Any other part count is ignored.
                            Dim rgbstr As String() = PropValStr.Replace(";", ",").Split(","c)
                            If rgbstr.Length = 3 Then
                                ' Val reads the leading number of each part. CByte rounds it and
                                ' throws for values outside 0..255, which the caller's handler
                                ' catches.
                                r = CByte(Val(rgbstr(0)))
                                g = CByte(Val(rgbstr(1)))
                                b = CByte(Val(rgbstr(2)))
                                If r >= 0 AndAlso r <= 255 AndAlso g >= 0 AndAlso g <= 255 AndAlso b >= 0 AndAlso b <= 255 Then
                                    retval = Color.FromRgb(r, g, b)
                                    resultisvalid = True
                                End If
                            End If

                        End If

                    End If
                End If

                Return retval

            End Function

            ''' <summary>
            ''' Resolves a lineweight template. It accepts the BYLAYER/BYBLOCK keywords, otherwise a
            ''' millimetre value scaled by 100, else it returns DefaultRetVal.
            ''' </summary>
            Private Function getLineweight(ByVal PropNameStr As String, ByVal DefaultRetVal As LineWeight, ByRef Row As DataRow, ByRef AcadDocDB As Database, ByVal BYLAYERallowed As Boolean, ByVal BYBLOCKallowed As Boolean) As LineWeight

                Dim retval As LineWeight = DefaultRetVal
                Dim resultisvalid As Boolean = False

                If Not resultisvalid Then
                    If Not String.IsNullOrEmpty(PropNameStr) Then

                        Dim PropValStr As String = Me.getString(PropNameStr, Row)
                        If Not String.IsNullOrEmpty(PropValStr) Then

                            Select Case (Trim(PropValStr.ToUpper))
                                Case "BYLAYER"
                                    If BYLAYERallowed Then
                                        retval = LineWeight.ByLayer
                                        resultisvalid = True
                                    End If
                                Case "BYBLOCK"
                                    If BYBLOCKallowed Then
                                        retval = LineWeight.ByBlock
                                        resultisvalid = True
                                    End If
                                Case Else

                                    Try
                                        ' For example, "0.25" gives 25, the value of
                                        ' LineWeight025. The enum cast does not check that the
                                        ' number is a defined member, so "0.27" yields 27. Only a
                                        ' conversion error lands in the Catch, which logs and
                                        ' keeps the default.
                                        retval = CType(CInt(TORTERIOGisGlobals.StrToDbl(PropValStr) * 100.0), LineWeight)
                                        resultisvalid = True
                                    Catch ex As Exception
                                        TORTERIOMessaging.MessageAdd2("Invalid Lineweight (" & PropNameStr & ")", Nothing, TORTERIOMessaging.MsgTypes.AllAndInfo, False, Nothing)
                                    End Try

                            End Select

                        End If

                    End If
                End If

                Return retval

            End Function

            ''' <summary>
            ''' Resolves a linetype template to an ObjectId. BYLAYER/BYBLOCK map to the database's
            ''' special ids, and a known name maps to its table entry. An unknown name is tried from
            ''' each file in LinetypeFileNames. Anything else keeps DefaultRetVal and is logged.
            ''' </summary>
            Private Function getLinetype(ByVal PropNameStr As String, ByVal DefaultRetVal As ObjectId, ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByRef Row As DataRow, ByVal BYLAYERallowed As Boolean, ByVal BYBLOCKallowed As Boolean) As ObjectId

                Dim retval As ObjectId = DefaultRetVal
                Dim resultisvalid As Boolean = False

                If Not resultisvalid Then
                    If Not String.IsNullOrEmpty(PropNameStr) Then

                        Dim PropValStr As String = Me.getString(PropNameStr, Row)
                        If Not String.IsNullOrEmpty(PropValStr) Then

                            Try

                                If Not String.IsNullOrEmpty(PropValStr) Then

                                    ' Unlike getColor and getLineweight, the value is not trimmed
                                    ' here, so surrounding spaces turn a keyword into a name
                                    ' lookup.
                                    Select Case PropValStr.ToUpper
                                        Case "BYLAYER"
                                            If BYLAYERallowed Then
                                                retval = AcadDocDB.ByLayerLinetype
                                                resultisvalid = True
                                            End If
                                        Case "BYBLOCK"
                                            If BYBLOCKallowed Then
                                                retval = AcadDocDB.ByBlockLinetype
                                                resultisvalid = True
                                            End If
                                        Case Else

                                            ' The table is opened only for read. LoadLineTypeFile
                                            ' adds the record to the database, and this same table
                                            ' object is checked again afterwards.
                                            Dim LinetypeTab As LinetypeTable = CType(TrAct.GetObject(AcadDocDB.LinetypeTableId, OpenMode.ForRead), LinetypeTable)
                                            If LinetypeTab.Has(PropValStr) Then
                                                retval = LinetypeTab(PropValStr)
                                                resultisvalid = True
                                            Else

                                                'versuchen linetype aus file zu laden, dann neues oder updates von brics standard-acdb nutzen.....
                                                For Each linetypeFileName As String In TORTERIOGisGlobals.LinetypeFileNames
                                                    ' Each file is tried in turn, and the loop goes on
                                                    ' after a hit. An exception from any file is
                                                    ' swallowed, and the next file is tried.
                                                    Try

                                                        ' FindFile searches the host's support paths for the
                                                        ' bare file name. An empty result or a missing file
                                                        ' skips that entry.
                                                        Dim linetypeFilePath As String = HostApplicationServices.Current.FindFile(linetypeFileName, AcadDocDB, FindFileHint.Default)
                                                        If Not String.IsNullOrEmpty(linetypeFilePath) AndAlso System.IO.File.Exists(linetypeFilePath) Then
                                                            AcadDocDB.LoadLineTypeFile(PropValStr, linetypeFilePath)
                                                            If LinetypeTab.Has(PropValStr) Then
                                                                retval = LinetypeTab(PropValStr)
                                                                resultisvalid = True
                                                            End If
                                                        End If

                                                    Catch ex As Exception
                                                    End Try
                                                Next

                                                If Not resultisvalid Then
                                                    TORTERIOMessaging.MessageAdd2("Invalid Linetype Name, Linetype not found (" & PropValStr & ")", Nothing, TORTERIOMessaging.MsgTypes.AllAndInfo, False, Nothing)
                                                End If
                                            End If

                                    End Select

                                End If

                            Catch ex As Exception
                                TORTERIOMessaging.MessageAdd2("Invalid Linetype Name (" & PropNameStr & "/" & PropValStr & ")", Nothing, TORTERIOMessaging.MsgTypes.AllAndInfo, False, Nothing)
                            End Try

                        End If

                    End If
                End If

                Return retval

            End Function

            ''' <summary>
            ''' Returns the rotation in radians: the degree template converted (e.g. "180" gives
            ''' pi), else the radian template as is, else 0. A template that throws while parsing is
            ''' treated as unset, and the next one is tried.
            ''' </summary>
            Private Function getEntRotation(ByRef row As DataRow) As Double

                Dim retval As Double = Me.EntRotDefault
                Dim rotation As Double
                Dim resultisvalid As Boolean = False

                If Not resultisvalid Then
                    If Not String.IsNullOrEmpty(Me.EntRotationDegree) Then
                        Try
                            rotation = TORTERIOGisGlobals.StrToDbl(Me.getString(EntRotationDegree, row))
                            rotation = rotation * Math.PI / 180.0
                            resultisvalid = True
                        Catch ex As Exception
                            resultisvalid = False
                        End Try
                    End If
                End If

                If Not resultisvalid Then
                    If Not String.IsNullOrEmpty(Me.EntRotationRad) Then
                        Try
                            rotation = TORTERIOGisGlobals.StrToDbl(Me.getString(EntRotationRad, row))
                            resultisvalid = True
                        Catch ex As Exception
                            resultisvalid = False
                        End Try
                    End If
                End If

                If resultisvalid Then
                    retval = rotation
                End If

                Return retval

            End Function

            ''' <summary>
            ''' Builds the block scale from three templates, e.g. "2","2","1" gives (2,2,1). A parse
            ''' error is logged with the raw templates and leaves scale 1 on every axis.
            ''' </summary>
            Private Function getBlockScale(ByRef row As DataRow) As Scale3d

                Dim retval As Scale3d = New Scale3d(1.0, 1.0, 1.0)
                Dim fx, fy, fz As Double

                If Not String.IsNullOrEmpty(Me.BlockScaleX) Then

                    Try
                        fx = TORTERIOGisGlobals.StrToDbl(Me.getString(BlockScaleX, row))
                        fy = TORTERIOGisGlobals.StrToDbl(Me.getString(BlockScaleY, row))
                        fz = TORTERIOGisGlobals.StrToDbl(Me.getString(BlockScaleZ, row))
                        If fx > 0.0 AndAlso fy > 0.0 AndAlso fz > 0.0 Then
                            retval = New Scale3d(fx, fy, fz)
                        End If
                    Catch ex As Exception
                        ' Commas in the templates are shown as dots, so they are not confused with
                        ' the commas separating the three values in the message.
                        TORTERIOMessaging.MessageAdd2("Invalid scale factor (" & Me.BlockScaleX.Replace(",", ".") & "," &
                                                    Me.BlockScaleY.Replace(",", ".") &
                                                    "," &
                                                    Me.BlockScaleZ.Replace(",", ".") &
                                                    ")", Nothing, TORTERIOMessaging.MsgTypes.AllAndInfo, False, Nothing)
                    End Try

                End If

                Return retval

            End Function

            ''' <summary>
            ''' The height is returned as parsed; a zero or negative result is not replaced by the
            ''' default.
            ''' </summary>
            Private Function getTextHeight(ByRef row As DataRow) As Double

                Dim retval As Double = Me.TextSizeDefault

                If Not String.IsNullOrEmpty(Me.TextSize) Then

                    Try
                        retval = TORTERIOGisGlobals.StrToDbl(Me.getString(TextSize, row))
                    Catch ex As Exception
                        retval = Me.TextSizeDefault
                    End Try

                End If

                Return retval

            End Function

            ''' <summary>
            ''' The scale comes back as parsed; the setFillProperties overloads apply it only when
            ''' it is above 0.
            ''' </summary>
            Private Function getFillPatternScale(ByRef row As DataRow) As Double

                Dim retval As Double = Me.FillPatternScaleDefault

                If Not String.IsNullOrEmpty(Me.FillPatternScale) Then
                    Try
                        retval = TORTERIOGisGlobals.StrToDbl(Me.getString(FillPatternScale, row))
                    Catch ex As Exception
                        TORTERIOMessaging.MessageAdd2("Invalid Hatch Pattern Scale (" & Me.FillPatternScale & ")", Nothing, TORTERIOMessaging.MsgTypes.AllAndInfo, False, Nothing)
                        retval = Me.FillPatternScaleDefault
                    End Try
                End If

                Return retval

            End Function

            ''' <summary>
            ''' Same degree-before-radian order as getEntRotation. For example, degree template "90"
            ''' gives about 1.5708 rad.
            ''' </summary>
            Private Function getFillPatternAngle(ByRef row As DataRow) As Double

                Dim retval As Double = Me.FillPatternAngleDefault
                Dim fpa As Double
                Dim resultisvalid As Boolean = False

                If Not resultisvalid Then
                    If Not String.IsNullOrEmpty(Me.FillPatternAngleDegree) Then
                        Try
                            fpa = TORTERIOGisGlobals.StrToDbl(Me.getString(FillPatternAngleDegree, row))
                            fpa = fpa * Math.PI / 180.0
                            resultisvalid = True
                        Catch ex As Exception
                            resultisvalid = False
                        End Try
                    End If
                End If

                If Not resultisvalid Then
                    If Not String.IsNullOrEmpty(Me.FillPatternAngleRad) Then
                        Try
                            fpa = TORTERIOGisGlobals.StrToDbl(Me.getString(FillPatternAngleRad, row))
                            resultisvalid = True
                        Catch ex As Exception
                            resultisvalid = False
                        End Try
                    End If
                End If

                If resultisvalid Then
                    retval = fpa
                End If

                Return retval

            End Function

            'Determines the ObjectId of an existing Textstyle
            Private pCachedTextstyleID As New ObjectId
            ''' <summary>
            ''' One-entry cache of the last style found, compared case-insensitively. The id starts
            ''' as Null, so IsValid is False until the first successful lookup.
            ''' </summary>
            Private pCachedTextstyleName As String = ""
            ''' <summary>
            ''' Returns the current text style when the template is empty or the name is unknown. A
            ''' hit replaces the cached pair; a miss leaves the cache as it is and logs a message.
            ''' </summary>
            Private Function getTextstyleID(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByVal Row As DataRow) As ObjectId

                Dim retval As ObjectId = AcadDocDB.Textstyle
                Dim styleName As String = getString(Me.TextStyleName, Row)
                If Not String.IsNullOrEmpty(styleName) Then

                    If Me.pCachedTextstyleID.IsValid AndAlso Me.pCachedTextstyleName.ToUpper = styleName.ToUpper Then

                        retval = Me.pCachedTextstyleID

                    Else

                        Dim TextstyleTab As TextStyleTable = CType(TrAct.GetObject(AcadDocDB.TextStyleTableId, OpenMode.ForRead), TextStyleTable)

                        If TextstyleTab.Has(styleName) Then

                            retval = TextstyleTab(styleName)
                            Me.pCachedTextstyleID = retval
                            Me.pCachedTextstyleName = styleName

                        Else

                            TORTERIOMessaging.MessageAdd2("Invalid Text Style Name (" & styleName & ")", Nothing, TORTERIOMessaging.MsgTypes.AllAndInfo, False, Nothing)
                            retval = AcadDocDB.Textstyle

                        End If

                    End If

                End If

                Return retval

            End Function

            ''' <summary>
            ''' Expands field markers in a template using the row's values; text without a complete
            ''' marker pair is returned unchanged. A marker is &lt;&lt;FIELD&gt;&gt;,
            ''' &lt;&lt;FIELD|start&gt;&gt; or &lt;&lt;FIELD|start|end&gt;&gt;, where start and end
            ''' are either 1-based numbers or a quoted search text. Markers are handled left to
            ''' right until none is left.
            ''' </summary>
            Private Function getString(ByVal Str As String, ByVal Row As DataRow) As String

                Dim str2eval As String = Str

                'replace all matching pattern:
                '<<IHK_id>>
                'evaluated in row-context

                Do While str2eval.Contains(FieldNameSep1) AndAlso str2eval.IndexOf(FieldNameSep2, str2eval.IndexOf(FieldNameSep1)) >= 0

                    ' The 1-based start of the field spec for Mid: the 0-based index of the
                    ' opening marker, plus its length, plus one.
                    Dim indFieldSpecStart As Integer = str2eval.IndexOf(FieldNameSep1) + FieldNameSep1.Length + 1
                    ' This is the 1-based position of the first ">" behind the "<<", so end minus
                    ' start is the spec length: 8 - 4 = 4 gives "NAME".
                    Dim indFieldSpecEnd As Integer = str2eval.IndexOf(FieldNameSep2, str2eval.IndexOf(FieldNameSep1)) + 1

                    Dim FieldSpec As String = Mid(str2eval, indFieldSpecStart, indFieldSpecEnd - indFieldSpecStart).Trim    '<<fieldspec>>    '<<IHK|'-TEXT'|2>>

                    Dim FieldSpecSplitStr As String() = {FieldSpec}
                    ' Only the first part names the column; the other parts trim the value.
                    If FieldSpec.Contains("|") Then FieldSpecSplitStr = FieldSpec.Split("|"c)

                    Dim FName As String = FieldSpecSplitStr(0)
                    Dim evalStr As String = ""
                    ' A missing column is logged at debug level, and the marker is replaced by an
                    ' empty string, so "ID <<X>>" becomes "ID ".
                    If Row.Table.Columns.Contains(FName) Then
                        evalStr = Row(FName).ToString.Trim
                    Else
                        TORTERIOMessaging.MessageAdd2("Evaluate fieldname from formula failed (" & Str & ")", Nothing, TORTERIOMessaging.MsgTypes.DebugInfo, False, Nothing)
                        evalStr = ""
                    End If

                    ' Trimming runs only when an option is present and the cell gave some text.
                    If FieldSpecSplitStr.Length > 1 AndAlso Not String.IsNullOrEmpty(evalStr) Then

                        Dim evalStr_startIdx As Integer = 0
                        If FieldSpecSplitStr.Length > 1 Then
                            Dim t As String = FieldSpecSplitStr(1).Trim
                            If t.StartsWith("'") AndAlso t.EndsWith("'") Then   'Value must be delimitered by "'"
                                ' A quoted start cuts the value just behind the first occurrence
                                ' of the text. For example, "AB-CD" with '-' gives index 2 plus 2,
                                ' Mid from 4, "CD". When the text is absent, IndexOf is -1, so the
                                ' start becomes 1 and the whole value is kept.
                                evalStr_startIdx = evalStr.IndexOf(t.Replace("'", "")) + 2
                            Else
                                ' A numeric start is a 1-based position for Mid: "3" applied to
                                ' "ABCDE" gives "CDE". Integer.Parse throws on non-numbers, and
                                ' getString does not catch that.
                                evalStr_startIdx = Integer.Parse(t)
                            End If
                            evalStr = Mid(evalStr, evalStr_startIdx)
                        End If

                        Dim evalStr_endIdx As Integer = -1
                        If FieldSpecSplitStr.Length > 2 Then
                            Dim t As String = FieldSpecSplitStr(2).Trim
                            If t.StartsWith("'") AndAlso t.EndsWith("'") Then   'Value must be delimitered by "'"
                                ' A quoted end uses the 0-based index of the text in the
                                ' already-cut value as the length to keep, i.e. everything before
                                ' it. For example, "CD-X" with '-' keeps "CD".
                                evalStr_endIdx = evalStr.IndexOf(t.Replace("'", ""))
                            Else
                                ' A numeric end keeps that many leading characters. A value of 0,
                                ' a negative number, or a text that is not found leaves the value
                                ' unchanged.
                                evalStr_endIdx = Integer.Parse(t)
                            End If
                            If evalStr_endIdx > 0 Then evalStr = Mid(evalStr, 1, evalStr_endIdx)
                        End If

                    End If

                    ' Replace swaps every copy of the same marker, as it stands with any spaces, at
                    ' once. The loop ends when no "<<" with a ">>" behind it is left.
                    str2eval = Replace(str2eval, Mid(str2eval, indFieldSpecStart - 2, indFieldSpecEnd - indFieldSpecStart + 4), evalStr)

                Loop

                Return str2eval

            End Function

            Private pCachedBlockPaths As New Dictionary(Of String, String)
            ''' <summary>
            ''' Finds the .dwg file for a block name and returns its full path, or an empty string.
            ''' The lookup order is: the per-item cache; the name as a literal path with .dwg
            ''' appended when missing; a recursive search of Folder_BlockDefinitions; then the
            ''' host's FindFile.
            ''' </summary>
            Public Function findBlockByName(ByRef AcadDocDB As Database, ByVal BlockName As String) As String

                Dim pathfound As String = ""
                Dim pathfoundIsKnown As Boolean = False

                'Blockname ohne Extension
                Dim shortBlockName As String = BlockName.Trim

                'Blockname mit Extension
                Dim fullBlockName As String = shortBlockName
                ' For example, "tree" becomes "tree.dwg", while "tree.DWG" is kept as is.
                If Not fullBlockName.ToUpper.EndsWith(".DWG") Then
                    fullBlockName = fullBlockName & ".dwg"
                End If

                ' A cache hit can still be overridden by an existing literal path below, but it
                ' stops the folder and FindFile searches. A name cached as "" therefore keeps
                ' returning "".
                If pCachedBlockPaths.ContainsKey(shortBlockName.ToUpper) Then
                    pathfound = pCachedBlockPaths(shortBlockName.ToUpper)
                    pathfoundIsKnown = True
                End If

                If Microsoft.VisualBasic.FileIO.FileSystem.FileExists(fullBlockName) Then
                    pathfound = fullBlockName
                    ' The cache key then becomes the bare file name, e.g. "C:\sym\tree" is stored
                    ' under "TREE".
                    shortBlockName = My.Computer.FileSystem.GetFileInfo(shortBlockName).Name
                    pathfoundIsKnown = True
                End If

                If Not pathfoundIsKnown Then
                    Dim blockdefinitionsfolder As String = TORTERIOGisGlobals.Folder_BlockDefinitions
                    If Not String.IsNullOrEmpty(blockdefinitionsfolder) Then
                        Dim slctdDWGfiles As System.Collections.ObjectModel.ReadOnlyCollection(Of String)
                        ' fullBlockName serves as the search pattern, so the first file of that
                        ' name anywhere below the folder wins.
                        slctdDWGfiles = My.Computer.FileSystem.GetFiles(blockdefinitionsfolder, FileIO.SearchOption.SearchAllSubDirectories, fullBlockName)
                        If slctdDWGfiles IsNot Nothing AndAlso slctdDWGfiles.Count > 0 Then
                            pathfound = slctdDWGfiles(0)
                            pathfoundIsKnown = True
                        End If
                    End If
                End If

                ' FindFile is the last resort. Its failures are logged as a missing block and
                ' leave pathfound empty.
                If Not pathfoundIsKnown Then
                    Try
                        Dim fulPath As String = HostApplicationServices.Current.FindFile(fullBlockName, AcadDocDB, FindFileHint.Default)
                        If Not String.IsNullOrEmpty(fulPath) AndAlso System.IO.File.Exists(fulPath) Then
                            pathfound = fulPath
                        End If
                    Catch ex As Exception
                        TORTERIOMessaging.MessageAdd2("Error block does not exist (" & fullBlockName & ")", Nothing, TORTERIOMessaging.MsgTypes.AllAndInfo, False, Nothing)
                        pathfound = ""
                    End Try
                End If

                ' Results are cached by upper-case short name, including the empty string for a
                ' block that was not found. The first entry for a key is never replaced.
                If Not pCachedBlockPaths.ContainsKey(shortBlockName.ToUpper) Then pCachedBlockPaths.Add(shortBlockName.ToUpper, pathfound)

                Return pathfound

            End Function

            ''' <summary>
            ''' Draws one GIS point as any mix of block reference, text and point, per BlockUse,
            ''' TextUse and PointUse, all at the same position. retval is overwritten by each later
            ''' branch: the point's id wins over the text's, and the text's over the block's.
            ''' GisEntDraw only sees that one id.
            ''' </summary>
            Public Function createGisPoint(ByRef TrAct As Transaction, ByRef ModSP As BlockTableRecord, ByVal GisEnt As TORTERIOGisGeom.GisPoint, ByRef Row As DataRow) As ObjectId
                'Rückgabe ID von Entitiy.
                'Voraussetzung gültige Eingabeparameter.
                Dim retval As ObjectId = ObjectId.Null
                Dim AcadDocDB As Database = ModSP.Database

                Try

                    Dim PT As Point3d
                    ' Elevation comes from Z. Without Z, a measure value is used as the elevation;
                    ' otherwise it is 0.
                    If GisEnt.HasZ Then
                        PT = New Point3d(GisEnt.X, GisEnt.Y, GisEnt.Z)
                    ElseIf GisEnt.HasM Then
                        PT = New Point3d(GisEnt.X, GisEnt.Y, GisEnt.M)
                    Else
                        PT = New Point3d(GisEnt.X, GisEnt.Y, 0.0)
                    End If

                    Dim CoordBlockName As String = If(Me.BlockUse AndAlso Not String.IsNullOrEmpty(Me.BlockName), Me.getString(Me.BlockName, Row), "")
                    If Not String.IsNullOrEmpty(CoordBlockName) Then

                        ' A definition already in the drawing is reused. Only when getBlockDef
                        ' returns Nothing is the block imported from a file.
                        Dim BlkDefTblR As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getBlockDef(TrAct, AcadDocDB, CoordBlockName, OpenMode.ForRead)
                        Dim BlockID As ObjectId

                        If BlkDefTblR IsNot Nothing Then
                            BlockID = BlkDefTblR.ObjectId
                        Else
                            Try
                                Dim BlockFilePath As String = Me.findBlockByName(AcadDocDB, CoordBlockName)
                                ' The import needs a plain block name. "C:\sym\tree.dwg" gives
                                ' LastIndexOf 6, Mid from 8, "tree.dwg", and then "tree".
                                If CoordBlockName.Contains("\") Then
                                    CoordBlockName = Mid(CoordBlockName, CoordBlockName.LastIndexOf("\") + 2)
                                End If
                                If CoordBlockName.ToUpper.EndsWith(".DWG") Then
                                    CoordBlockName = Left(CoordBlockName, CoordBlockName.Length - 4)
                                End If
                                If Not String.IsNullOrEmpty(BlockFilePath) AndAlso System.IO.File.Exists(BlockFilePath) Then
                                    ' The file is read into a side database and inserted as a
                                    ' block definition under that name. Any failure in this import
                                    ' is swallowed, leaving BlkDefTblR as Nothing, so the block is
                                    ' skipped.
                                    Using blockdb As New Database(False, True)
                                        blockdb.ReadDwgFile(BlockFilePath, System.IO.FileShare.Read, True, Nothing)
                                        BlockID = AcadDocDB.Insert(CoordBlockName, blockdb, True)
                                    End Using
                                    If BlockID.IsValid Then
                                        BlkDefTblR = CType(TrAct.GetObject(BlockID, OpenMode.ForRead), BlockTableRecord)
                                    End If
                                End If
                            Catch ex As Exception
                            End Try
                        End If

                        If BlkDefTblR IsNot Nothing Then

                            ' The reference starts on the current layer. setEntProperties then
                            ' moves it to the rule's layer and applies color, linetype and
                            ' lineweight.
                            Dim insblockId As ObjectId = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert(TrAct, ModSP, CoordBlockName, "", PT,
                                                                                               AcadDocDB.Clayer,
                                                                                               Me.getBlockScale(Row), Me.getEntRotation(Row), True, TORTERIOMessaging.MsgTypes.AllAndInfo)
                            Dim blockRefObj As BlockReference = CType(TrAct.GetObject(insblockId, OpenMode.ForWrite), BlockReference)

                            setEntProperties(TrAct, AcadDocDB, blockRefObj, Row)

                            If Me.BlockAttValues IsNot Nothing AndAlso Me.BlockAttValues.Count > 0 Then

                                'Neue Attributwert
                                For Each na As String In Me.BlockAttValues

                                    ' The entry "NAME=<<ID>>" gives tag "NAME" and the value of
                                    ' column ID. An entry starting with "=", or without one, is
                                    ' rejected with a syntax message.
                                    Dim indexof As Integer = na.IndexOf("=")
                                    If indexof > 0 Then

                                        Dim attName As String = Left(na, indexof).Trim.ToUpper
                                        ' Mid is 1-based, so indexof + 2 is the first character
                                        ' after the "=".
                                        Dim attValRaw As String = Mid(na, indexof + 2).Trim
                                        Dim attValue As String = Me.getString(attValRaw, Row)
                                        Call TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, blockRefObj.AttributeCollection, attName, attValue, False, False)

                                    Else
                                        TORTERIOMessaging.MessageAdd2(Exception_BlockAttributes_IncorrectSyntax, Nothing, TORTERIOMessaging.MsgTypes.AllAndInfo, False, Nothing)
                                    End If

                                Next

                            Else

                                'Set tabledata to common object-properties, only if no explicit attributes have been defined for the block

                                If blockRefObj.AttributeCollection IsNot Nothing AndAlso blockRefObj.AttributeCollection.Count > 0 Then
                                    ' Without explicit entries, each attribute is filled from the
                                    ' column named like its tag, when the table has one.
                                    For Each AttID As ObjectId In blockRefObj.AttributeCollection

                                        If AttID.IsValid AndAlso Not AttID.IsErased Then

                                            Dim Attref As AttributeReference = CType(TrAct.GetObject(AttID, OpenMode.ForRead), AttributeReference)

                                            'Vorrangig Daten aus Tabelle beziehen
                                            If Row.Table.Columns.Contains(Attref.Tag.ToUpper) Then
                                                Dim cellval As Object = Row(Attref.Tag)
                                                ' A DBNull cell is not Nothing, so its empty
                                                ' ToString text overwrites the attribute's text.
                                                If cellval IsNot Nothing Then
                                                    Attref = CType(TrAct.GetObject(AttID, OpenMode.ForWrite), AttributeReference)
                                                    Attref.TextString = cellval.ToString
                                                End If
                                            Else
                                                If String.IsNullOrEmpty(Attref.TextString) Then
                                                    ' By De Morgan this holds only for tags Z, H and
                                                    ' HOEHE, and a tag ELEV does not qualify. It also
                                                    ' applies only while the attribute is still empty.
                                                    ' Such attributes receive the point's Z, or M when
                                                    ' there is no Z.
                                                    If Not ((Attref.Tag.ToUpper <> "Z" AndAlso Attref.Tag.ToUpper <> "H" AndAlso Attref.Tag.ToUpper <> "HOEHE") OrElse Attref.Tag.ToUpper = "ELEV") Then
                                                        If Not Attref.IsWriteEnabled Then Attref.UpgradeOpen()
                                                        If GisEnt.HasZ Then
                                                            Attref.TextString = GisEnt.Z.ToString
                                                        ElseIf GisEnt.HasM Then
                                                            Attref.TextString = GisEnt.M.ToString
                                                        End If
                                                    End If
                                                End If
                                            End If

                                        End If

                                    Next
                                End If

                            End If

                            retval = insblockId

                        Else
                            'Bei allen Fehlern am Block wird kein neuer Block eingefügt
                            If Me.BlockUse Then
                                TORTERIOMessaging.MessageAdd2("Error block does not exist: " & CoordBlockName, Nothing, TORTERIOMessaging.MsgTypes.AllAndInfo, False, Nothing)
                            End If
                        End If

                    End If

                    If Me.TextUse AndAlso Not String.IsNullOrEmpty(Me.TextValue) Then

                        ' The trimmed result decides: a template whose fields are all empty draws
                        ' no text.
                        Dim ptText As String = Me.getString(Me.TextValue, Row).Trim
                        If Not String.IsNullOrEmpty(ptText) Then

                            Dim ptDBText As New DBText
                            ptDBText.TextString = ptText
                            ptDBText.TextStyleId = Me.getTextstyleID(TrAct, AcadDocDB, Row)
                            ptDBText.Height = Me.getTextHeight(Row)
                            ptDBText.Rotation = Me.getEntRotation(Row)

                            ' Codes are compared case-sensitively, so "mc" falls into Case Else
                            ' and is drawn bottom-left.
                            Select Case Me.getString(Me.TextAlignment, Row)
                                Case "BL", "LL"

                                    ptDBText.VerticalMode = TextVerticalMode.TextBottom
                                    ptDBText.HorizontalMode = TextHorizontalMode.TextLeft

                                Case "ML"

                                    ptDBText.VerticalMode = TextVerticalMode.TextVerticalMid
                                    ptDBText.HorizontalMode = TextHorizontalMode.TextLeft

                                Case "TL"

                                    ptDBText.VerticalMode = TextVerticalMode.TextTop
                                    ptDBText.HorizontalMode = TextHorizontalMode.TextLeft

                                Case "TC", "TM"

                                    ptDBText.VerticalMode = TextVerticalMode.TextTop
                                    ptDBText.HorizontalMode = TextHorizontalMode.TextMid

                                Case "MC", "MM", "CC"

                                    ptDBText.VerticalMode = TextVerticalMode.TextVerticalMid
                                    ptDBText.HorizontalMode = TextHorizontalMode.TextMid

                                Case "BC", "BM"

                                    ptDBText.VerticalMode = TextVerticalMode.TextBottom
                                    ptDBText.HorizontalMode = TextHorizontalMode.TextMid

                                Case "TR", "UR"

                                    ptDBText.VerticalMode = TextVerticalMode.TextTop
                                    ptDBText.HorizontalMode = TextHorizontalMode.TextRight

                                Case "MR"

                                    ptDBText.VerticalMode = TextVerticalMode.TextVerticalMid
                                    ptDBText.HorizontalMode = TextHorizontalMode.TextRight

                                Case "BR", "LR"

                                    ptDBText.VerticalMode = TextVerticalMode.TextBottom
                                    ptDBText.HorizontalMode = TextHorizontalMode.TextRight

                                Case Else

                                    ptDBText.VerticalMode = TextVerticalMode.TextBottom
                                    ptDBText.HorizontalMode = TextHorizontalMode.TextLeft

                            End Select
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.setPositionPoint(ptDBText, PT)
                            ptDBText.Rotation = Me.getEntRotation(Row)  'muss hier nochmal gesetzt werden, anscheinend wird rotation durch verstellung der vormittelten position verstellt.
                            ' The text is styled while it is not yet in the database, then added
                            ' to model space and the transaction.
                            setEntProperties(TrAct, AcadDocDB, ptDBText, Row)
                            ModSP.AppendEntity(ptDBText)
                            TrAct.AddNewlyCreatedDBObject(ptDBText, True)

                            retval = ptDBText.ObjectId
                        End If

                    End If

                    If Me.PointUse Then

                        ' The point's layer is set here and again inside setEntProperties; both
                        ' use getLayerID.
                        Dim ptDBPoint As New DBPoint(PT)
                        ptDBPoint.LayerId = Me.getLayerID(TrAct, AcadDocDB, Row)
                        setEntProperties(TrAct, AcadDocDB, ptDBPoint, Row)
                        ModSP.AppendEntity(ptDBPoint)
                        TrAct.AddNewlyCreatedDBObject(ptDBPoint, True)

                        retval = ptDBPoint.ObjectId

                    End If

                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd2(Exception_GeomCreation, ex, TORTERIOMessaging.MsgTypes.AllAndInfo, False, Nothing)
                    ' Nothing for an ObjectId is ObjectId.Null, which GisEntDraw's IsValid test
                    ' rejects. Entities created before the exception stay in the drawing.
                    retval = Nothing
                End Try

                Return retval

            End Function

            ''' <summary>
            ''' Draws each part of a GIS polyline as a separate entity: 3D polylines when the
            ''' geometry has Z, otherwise 2D. Returns their ids in part order. A missing or empty
            ''' part list gives an empty array; any exception gives Nothing, and entities made so
            ''' far are left in place.
            ''' </summary>
            Public Function createGisPolyline(ByRef TrAct As Transaction, ByRef ModSP As BlockTableRecord, ByVal GisEnt As TORTERIOGisGeom.GisPolyline, ByRef Row As DataRow) As ObjectId()
                'Rückgabe ID von Entity-Elementen.
                'Voraussetzung gültige Eingabeparameter.

                Dim polylineIDs(-1) As ObjectId

                Try

                    If GisEnt IsNot Nothing AndAlso GisEnt.PolylineItems IsNot Nothing AndAlso GisEnt.PolylineItems.Count > 0 Then

                        ReDim polylineIDs(GisEnt.PolylineItems.Count - 1)
                        Dim idx As Integer = 0
                        For Each pli As TORTERIOGisGeom.GisPolylineItem In GisEnt.PolylineItems

                            Dim curEnt As Entity = Nothing
                            If GisEnt.HasZ Then
                                curEnt = pli.getAsPolyline3D(TrAct, ModSP)
                            Else
                                curEnt = pli.getAsPolyline2D(TrAct, ModSP)
                            End If

                            ' A styling failure is only logged, and the return value is ignored
                            ' here, so the entity is kept unstyled.
                            setEntProperties(TrAct, ModSP.Database, curEnt, Row)

                            polylineIDs(idx) = curEnt.ObjectId
                            idx = idx + 1

                        Next

                    End If

                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd2(Exception_GeomCreation, ex, TORTERIOMessaging.MsgTypes.AllAndInfo, False, Nothing)
                    polylineIDs = Nothing
                End Try

                Return polylineIDs

            End Function

            ''' <summary>
            ''' Draws a polygon as any mix of hatch, MPolygon, outline and island polylines, plus a
            ''' centroid point, text or block. Ids are collected in the order hatch, MPolygon,
            ''' outlines, islands; centroid entities are not included. A failing branch sets the
            ''' array to Nothing, and the following branches start a new array from there.
            ''' </summary>
            Public Function createGisPolygon(ByRef TrAct As Transaction, ByRef ModSP As BlockTableRecord, ByVal GisEnt As TORTERIOGisGeom.GisPolygon, ByRef Row As DataRow) As ObjectId()
                'Choice of entity-types as specified by Entity-specific filter for selected layer

                Dim PolygonIDs(-1) As ObjectId
                Dim PolylineIDs_idx As Integer = 0

                '***********************************************************************************************************************************************
                'Hatch
                '***********************************************************************************************************************************************
                If Me.FillHatchUse Then
                    Try

                        Dim newhatch As New Hatch
                        Dim outerloop As Boolean = True
                        ' The first outline becomes the outermost loop; further outlines are
                        ' appended as default loops.
                        For Each gpli As TORTERIOGisGeom.GisPolylineItem In GisEnt.PolygonOutLines
                            Dim hatchPositionsXY As Point2dCollection = gpli.getAsPoint2DColl
                            Dim hatchPositionsBulges As New DoubleCollection(hatchPositionsXY.Count)
                            If outerloop Then
                                newhatch.AppendLoop(HatchLoopTypes.Outermost Or HatchLoopTypes.Polyline, hatchPositionsXY, hatchPositionsBulges) 'AppenLoop does not close the loop automatically.... First loop must be closed, islandloops must be open - does not matter whether AutoCAD created islands open or not!!!
                                outerloop = False
                            Else
                                newhatch.AppendLoop(HatchLoopTypes.Default, hatchPositionsXY, hatchPositionsBulges)
                            End If
                        Next

                        ' Holes are appended as polyline loops after all outlines.
                        For Each gpli As TORTERIOGisGeom.GisPolylineItem In GisEnt.PolygonIslands
                            Dim hatchPositionsXY As Point2dCollection = gpli.getAsPoint2DColl
                            Dim hatchPositionsBulges As New DoubleCollection(hatchPositionsXY.Count)
                            newhatch.AppendLoop( _
                            HatchLoopTypes.Default _
                            Or HatchLoopTypes.Polyline, hatchPositionsXY, hatchPositionsBulges)
                        Next

                        ModSP.AppendEntity(newhatch)
                        TrAct.AddNewlyCreatedDBObject(newhatch, True)
                        ' The hatch is styled after it joins model space and the transaction.
                        setFillProperties(TrAct, ModSP.Database, newhatch, Row)

                        ' ReDim to the current length grows the array by one: length 0 gives one
                        ' slot at index 0.
                        ReDim Preserve PolygonIDs(PolygonIDs.Length)
                        PolygonIDs(PolygonIDs.GetUpperBound(0)) = newhatch.ObjectId

                    Catch ex As Exception
                        TORTERIOMessaging.MessageAdd2(Exception_GeomCreation, ex, TORTERIOMessaging.MsgTypes.AllAndInfo, False, Nothing)
                        PolygonIDs = Nothing
                    End Try
                End If

                '***********************************************************************************************************************************************
                'MPolygon
                '***********************************************************************************************************************************************
                If Me.FillMPolygonUse Then
                    Try

                        Dim newMPolygon As MPolygon = GisEnt.getAsMPolygon
                        ModSP.AppendEntity(newMPolygon)
                        TrAct.AddNewlyCreatedDBObject(newMPolygon, True)
                        setFillProperties(TrAct, ModSP.Database, newMPolygon, Row)

                        ' The Nothing check covers a failed hatch branch, which sets the array to
                        ' Nothing.
                        ReDim Preserve PolygonIDs(If(PolygonIDs Is Nothing, 0, PolygonIDs.Length))
                        PolygonIDs(PolygonIDs.GetUpperBound(0)) = newMPolygon.ObjectId

                    Catch ex As Exception
                        TORTERIOMessaging.MessageAdd2(Exception_GeomCreation, ex, TORTERIOMessaging.MsgTypes.AllAndInfo, False, Nothing)
                        PolygonIDs = Nothing
                    End Try
                End If

                If Me.FillOutlineUse Then

                    Try

                        If PolygonIDs IsNot Nothing Then PolylineIDs_idx = PolygonIDs.Length
                        ' Makes room for all outlines after earlier ids. With hatch and MPolygon
                        ' ids present (next index 2) and 3 outlines, the upper bound becomes 4,
                        ' giving five slots.
                        ReDim Preserve PolygonIDs(PolylineIDs_idx + GisEnt.PolygonOutLines.Count - 1)

                        For Each pli As TORTERIOGisGeom.GisPolylineItem In GisEnt.PolygonOutLines

                            Dim newpolyline As Polyline
                            newpolyline = pli.getAsPolyline2D(TrAct, ModSP)
                            setEntProperties(TrAct, ModSP.Database, newpolyline, Row)
                            PolygonIDs(PolylineIDs_idx) = newpolyline.ObjectId
                            PolylineIDs_idx = PolylineIDs_idx + 1

                        Next

                        If Me.FillIslandlineUse Then

                            ' Island lines are drawn only together with outlines, and they extend
                            ' the array the same way.
                            ReDim Preserve PolygonIDs(PolylineIDs_idx + GisEnt.PolygonIslands.Count - 1)
                            For Each pli As TORTERIOGisGeom.GisPolylineItem In GisEnt.PolygonIslands

                                Dim newpolyline As Polyline
                                newpolyline = pli.getAsPolyline2D(TrAct, ModSP)
                                setEntProperties(TrAct, ModSP.Database, newpolyline, Row)
                                PolygonIDs(PolylineIDs_idx) = newpolyline.ObjectId
                                PolylineIDs_idx = PolylineIDs_idx + 1

                            Next

                        End If

                    Catch ex As Exception
                        TORTERIOMessaging.MessageAdd2(Exception_GeomCreation, ex, TORTERIOMessaging.MsgTypes.AllAndInfo, False, Nothing)
                        PolygonIDs = Nothing
                    End Try

                End If

                If Me.PointUse OrElse Me.TextUse OrElse Me.BlockUse Then

                    Try

                        ' The centroid goes through createGisPoint, so the same block, text and
                        ' point settings apply; the returned id is discarded.
                        Dim p As Point2d = GisEnt.getCentroidPosition

                        ' A centroid with either coordinate exactly 0 is treated as invalid, and
                        ' nothing is drawn at it.
                        If p.X <> 0.0 AndAlso p.Y <> 0.0 Then
                            Dim pt As New TORTERIOGisGeom.GisPoint(p.X, p.Y)
                            createGisPoint(TrAct, ModSP, pt, Row)
                        End If

                    Catch ex As Exception
                        TORTERIOMessaging.MessageAdd2("Error: Centroid of Polygon not valid", ex, TORTERIOMessaging.MsgTypes.AllAndInfo, False, Nothing)
                    End Try

                End If

                Return PolygonIDs

            End Function

            ''' <summary>
            ''' The result of FilterExpressionMatches for a rule that passes the table-name test but
            ''' has no expressions. True makes such rules catch every row of those tables.
            ''' </summary>
            Private emptyFilterMeansMatching As Boolean = True

        End Class

        ''' <summary>
        ''' Rules in priority order; findMatchingDispPropItem returns the first one whose filters
        ''' accept the row.
        ''' </summary>
        Public DisplayPropertyItems As List(Of GisDisplayProperties.DisplayPropertyItem) = New List(Of GisDisplayProperties.DisplayPropertyItem)

        ''' <summary>
        ''' Returns the first matching rule, or Nothing. Later rules are never consulted once an
        ''' earlier one matches, so more specific filters must come first in the list.
        ''' </summary>
        Public Function findMatchingDispPropItem(ByRef RowTB As DataTable) As GisDisplayProperties.DisplayPropertyItem

            Dim retval As GisDisplayProperties.DisplayPropertyItem = Nothing   'Nothing if no valid display properties could be found for the layer row

            If Me.DisplayPropertyItems IsNot Nothing AndAlso Me.DisplayPropertyItems.Count > 0 Then

                For Each dispPropItm As GisDisplayProperties.DisplayPropertyItem In Me.DisplayPropertyItems

                    If dispPropItm.FilterExpressionMatches(RowTB) Then

                        retval = dispPropItm
                        Exit For

                    End If

                Next

            End If

            Return retval

        End Function

        ''' <summary>
        ''' Appends a rule at the lowest priority. There is no duplicate check, and the result is
        ''' always True.
        ''' </summary>
        Public Function Add(ByRef DispPropItem As GisDisplayProperties.DisplayPropertyItem) As Boolean

            Dim retval As Boolean = True
            Me.DisplayPropertyItems.Add(DispPropItem)
            Return retval

        End Function

        ''' <summary>
        ''' Draws one GIS geometry for its data row and returns the created ids. The result may be
        ''' empty, or Nothing after a failure in the polyline or polygon branch. Without a matching
        ''' rule nothing is drawn. Dispatch uses exact type equality, so a subclass of a known
        ''' geometry type is reported as unknown.
        ''' </summary>
        Public Function GisEntDraw(ByRef Tract As Transaction, ByRef ModSP As BlockTableRecord, ByVal GisEnt As TORTERIOGisGeom.GisGeomBase, ByRef Row As DataRow, ByVal createEEDfromRowData As Boolean) As ObjectId()
            'Objecttype selection depending on position of the first valid filterexpression (adapted order, hierarchical (first object-specification) hit.

            Dim retval(-1) As ObjectId

            '******************************************************************************************
            'Identify display Propperty(filter) for the current row

            Dim rowarr() As DataRow = {Row}
            ' The one-row copy lets each rule's Compute filter see only this row. Its table name
            ' is set because the shapefile filter tests it.
            Dim RowTB As DataTable = rowarr.CopyToDataTable
            RowTB.TableName = Row.Table.TableName

            Dim DispPropItem As GisDisplayProperties.DisplayPropertyItem = Me.findMatchingDispPropItem(RowTB)

            If DispPropItem IsNot Nothing Then

                '******************************************************************************************
                'Apply to GisGeoBase-type

                Dim t As Type = GisEnt.GetType

                If t = GetType(TORTERIOGisGeom.GisPoint) Then
                    '*************************************************************************************
                    Dim dbgp As ObjectId = DispPropItem.createGisPoint(Tract, ModSP, CType(GisEnt, TORTERIOGisGeom.GisPoint), Row)
                    ' Point creation yields ObjectId.Null on failure, which IsValid rejects.
                    If dbgp.IsValid Then
                        ReDim retval(0)
                        retval(0) = dbgp
                    End If
                ElseIf t = GetType(TORTERIOGisGeom.GisPointArr) Then
                    '*************************************************************************************
                    For Each gp As TORTERIOGisGeom.GisPoint In CType(GisEnt, TORTERIOGisGeom.GisPointArr).PntItems
                        Dim dbgp As ObjectId = DispPropItem.createGisPoint(Tract, ModSP, gp, Row)
                        If dbgp.IsValid Then
                            ' Grows the array by one per drawn point; points that yield no valid
                            ' id leave no slot.
                            ReDim Preserve retval(retval.GetUpperBound(0) + 1)
                            retval(retval.GetUpperBound(0)) = dbgp
                        End If
                    Next
                ElseIf t = GetType(TORTERIOGisGeom.GisPolyline) Then
                    '*************************************************************************************
                    retval = DispPropItem.createGisPolyline(Tract, ModSP, CType(GisEnt, TORTERIOGisGeom.GisPolyline), Row)
                ElseIf t = GetType(TORTERIOGisGeom.GisPolygon) Then
                    '*************************************************************************************
                    retval = DispPropItem.createGisPolygon(Tract, ModSP, CType(GisEnt, TORTERIOGisGeom.GisPolygon), Row)
                Else
                    TORTERIOMessaging.MessageAdd2("Unknown GIS-object type (" & GisEnt.GetType.Name & ")", Nothing, TORTERIOMessaging.MsgTypes.AllAndInfo, False, Nothing)
                End If

            End If

            If createEEDfromRowData Then

                ' Extended data goes only to the returned ids. Centroid entities of polygons, and
                ' all but the last entity created for a point, receive none.
                If retval IsNot Nothing AndAlso retval.GetUpperBound(0) >= 0 Then

                    For Each objid As ObjectId In retval

                        Dim obj As DBObject = Tract.GetObject(objid, OpenMode.ForWrite)
                        setEEDfromRowData(Tract, obj, Row)

                    Next

                End If

            End If

            Return retval

        End Function

        ''' <summary>
        ''' Writes the row to Ent as extended data: the app name, a TABLENAME entry, then one string
        ''' per column in column order, e.g. "ID  ...  42". The app name is registered first when
        ''' the drawing lacks it. Row is the caller's original row, so its own table name and
        ''' columns are used. Errors are logged; a Row of Nothing does nothing.
        ''' </summary>
        Private Function setEEDfromRowData(ByRef TrAct As Transaction, ByRef Ent As DBObject, ByRef Row As DataRow) As Boolean

            Dim retval As Boolean

            If Not Row Is Nothing Then

                Try

                    Dim regAptbl As RegAppTable = CType(TrAct.GetObject(Ent.Database.RegAppTableId, OpenMode.ForRead), RegAppTable)

                    If Not regAptbl.Has(EEDAppName) Then
                        Dim aptblrec As New RegAppTableRecord
                        aptblrec.Name = EEDAppName
                        ' The RegApp table was opened for read. It is upgraded only when a new
                        ' record has to be added.
                        If Not regAptbl.IsWriteEnabled Then regAptbl.UpgradeOpen()
                        regAptbl.Add(aptblrec)
                        TrAct.AddNewlyCreatedDBObject(aptblrec, True)
                    End If

                    'Wertepaar neu speichern
                    'Wir erwarten immmer mehrer EED-Daten. Wert mit Key getrennt, alle getrennt durch Semikolon.
                    Dim xdB As New ResultBuffer

                    'App-Kopf
                    xdB.Add(New TypedValue(DxfCode.ExtendedDataRegAppName, EEDAppName))

                    'TableName
                    xdB.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, ("TABLENAME:" & Row.Table.TableName)))

                    'Werte an EED anfügen
                    For Each rkey As DataColumn In Row.Table.Columns

                        ' DBNull values become empty strings through ToString.
                        Dim rvalstr As String = Row(rkey.ColumnName).ToString
                        xdB.Add(New TypedValue(DxfCode.ExtendedDataAsciiString, (rkey.ColumnName & "  ...  " & rvalstr)))

                    Next

                    'Save EED in Entity
                    If Not Ent.IsWriteEnabled Then Ent.UpgradeOpen()
                    Ent.XData = xdB


                Catch ex As System.Exception
                    TORTERIOMessaging.MessageAdd2("Error saving EED to entity", ex, TORTERIOMessaging.MsgTypes.AllAndInfo, False, Nothing)
                End Try

            End If

            Return retval

        End Function

    End Class

End Class
