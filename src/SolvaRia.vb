' Lets the user pick shapefiles in a file dialog and draws them into the active BricsCAD drawing,
' using one of several hand-built GisDisplayProperties rule sets. The two public import routines
' follow the same path. Each takes a snapshot of the message log ID, asks getShpFiles for paths,
' stores the folder in a shared field and builds the rule set once. It then loads each file with
' TORTERIOGisDataset.getDatasetFromSHP and draws it with drawObjects. The DKM routine picks
' getDkmDispProps_DKMCARLO or getDkmDispProps_DKMOLD by its asCarlo flag, and the Div routine uses
' getGenericDispProps. Messages added during the run are shown at the end only when ShowMessages
' is set.
Imports System.Linq
Imports Bricscad.ApplicationServices.Application
Imports Bricscad.EditorInput

''' <summary>
''' All members are Shared, so callers use the class without an instance. Its only state is the two
''' remembered folder paths below, which persist between calls for as long as the class stays
''' loaded.
''' </summary>
Public Class SolvaRia
    ''' <summary>
    ''' Folder the DKM import dialog opens in. It starts at the C:\ root and is overwritten with the
    ''' directory of the first chosen file after each non-empty selection. It is left unchanged when
    ''' the dialog is cancelled, so the next DKM import reopens where the last successful pick was
    ''' made.
    ''' </summary>
    Private Shared pPrevFolderName_ImportDkmFolder As String = "C:\"   'Initial initialization
    ''' <summary>
    ''' Same role for HMapGis_ShpImport_Div. It is kept separate so the DKM and Div imports each
    ''' remember their own folder, and picking files in one never moves the other's starting point.
    ''' </summary>
    Private Shared pPrevFolderName_ImportDiv As String = "C:\"   'Initial initialization

#Region "DKM-SHP-Import"
    ''' <summary>
    ''' Draw DKM-SHP-Dataset onto the map
    ''' </summary>
    ''' <param name="ShowMessages"></param>
    ''' <param name="asCarlo"></param>
    Public Shared Sub HMapGis_ShpDkmImportFolder(ShowMessages As Boolean, asCarlo As Boolean, Optional createEEDfromRowData As Boolean = False)
        ' Snapshot of the newest message ID before any work. Everything logged after this point,
        ' such as import errors or the no-files message, is what the final block compares against
        ' and shows. For example, a snapshot of 41 and a last ID of 43 afterwards means
        ' MessagesShow is called starting from 41.
        Dim id_Start As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

        ' getShpFiles returns an empty array, not Nothing, when the dialog is cancelled. A cancel
        ' therefore fails the Length test, and the routine ends with nothing drawn and no message
        ' added here.
        Dim ShpFiles As String() = getShpFiles(pPrevFolderName_ImportDkmFolder)
        If ShpFiles IsNot Nothing AndAlso ShpFiles.Length > 0 Then
            ' All files come from one multi-select dialog, so the first path's directory stands
            ' for the whole selection. GetDirectoryName drops the file name: picking X:\Maps\a.shp
            ' and X:\Maps\b.shp stores X:\Maps for the next call.
            pPrevFolderName_ImportDkmFolder = System.IO.Path.GetDirectoryName(ShpFiles(0))

            If ShpFiles IsNot Nothing AndAlso ShpFiles.Count > 0 Then
                Dim gisDispProps As TORTERIOGisDisplay.GisDisplayProperties = Nothing
                ' The rule set is built once before the loop and reused for every file, so each
                ' shapefile in the selection is drawn with the same layer scheme. asCarlo True
                ' gives the template-based layer names, and False gives the short two-letter
                ' layers.
                If asCarlo Then
                    gisDispProps = getDkmDispProps_DKMCARLO()
                Else
                    gisDispProps = getDkmDispProps_DKMOLD()
                End If

                ' The active document is read once, and every file in the selection is drawn into
                ' this same document object.
                Dim oCurrentDoc As Bricscad.ApplicationServices.Document = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
                ' The Try spans the whole loop, not each file. A Teigha runtime exception in one
                ' file stops the remaining files from being imported. Exceptions of any other type
                ' are not caught here and leave the routine, which also skips the final message
                ' display.
                Try
                    For Each item As String In ShpFiles
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Importing: " & System.IO.Path.GetFileNameWithoutExtension(item), True, False, True)
                        Dim oGisDatasetTmp As TORTERIOGisDataset = TORTERIOGisDataset.getDatasetFromSHP(item, False)
                        ' Progress messages go out through AcSendMessage before and after loading.
                        ' 'Import finished' is sent even when the dataset turns out to be Nothing.
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Import finished", True, False, True)

                        ' A Nothing result is not treated as an error: that file is skipped
                        ' without logging anything, and the loop moves on to the next path.
                        If oGisDatasetTmp IsNot Nothing Then
                            ' The drawing message uses the dataset's Name rather than the file
                            ' path, passed through GetFileNameWithoutExtension so any extension in
                            ' that name is dropped.
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Drawing: " & System.IO.Path.GetFileNameWithoutExtension(oGisDatasetTmp.Name), True, False, True)
                            ' drawObjects receives the shared rule set and the caller's
                            ' createEEDfromRowData flag unchanged. The flag is therefore the same
                            ' for every file in the selection, and it defaults to False when the
                            ' caller omits it.
                            oGisDatasetTmp.drawObjects(oCurrentDoc, gisDispProps, createEEDfromRowData)
                            ' Zoom and screen refresh run after every drawn file, not once at the
                            ' end. The view is refitted to the growing drawing as each file
                            ' finishes, so a selection of many files repeats the zoom once per
                            ' file.
                            TORTERIOAcadConn.TORTERIOAcConn.AcadAppCOM.ZoomExtents()
                            TORTERIOAcadConn.TORTERIOAcConn.AcadDocEditor_Current.UpdateScreen()
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Drawing finished", True, False, True)
                        End If
                    Next

                Catch ex As Teigha.Runtime.Exception
                    ' The exception is recorded in the message log with the generic unknown-error
                    ' text rather than rethrown. This raises the last message ID, so the final
                    ' block shows it when ShowMessages is True.
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2(Exception_UnknownError, ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End Try

            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2(Exception_Filesystem_NoShpFilesSelected, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
        End If

        ' Messages are shown only when something new was logged since id_Start and the caller also
        ' asked for it. With ShowMessages False, errors are still logged but not displayed. With
        ' no new messages, nothing is shown even when ShowMessages is True.
        If TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) > id_Start AndAlso ShowMessages Then
            TORTERIOTools.TORTERIOMessaging.MessagesShow(id_Start, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
        End If
    End Sub

    ''' <summary>
    ''' Get GisDisplayProperties
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function getGlobalDispProps_POINT() As TORTERIOGisDisplay.GisDisplayProperties
        ' Builds a two-item rule set for point data: one item draws text and the other inserts
        ' blocks. Layer, text, block and scale values are stored as <<NAME>> tokens, and this
        ' method resolves none of them. Only the layer color and the text item's radian rotation
        ' are plain literals.
        Dim oGisDispProps As New TORTERIOGisDisplay.GisDisplayProperties

        'Punkte: Punktkodes
        Dim createDBEntry As Boolean = True
        If createDBEntry Then
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            ' The single * pattern is the broadest file filter in this class. The DKM rule sets
            ' instead name a file suffix such as *GST.
            oGisDispPropsItem.FilterShpName.Add("*")
            ' Text is limited to rows whose TXVALUE is not an empty string, and the block item
            ' below uses the same test on BLNAME. The two expressions are independent, so a row
            ' with both fields filled satisfies both filters.
            oGisDispPropsItem.FilterExpressionStrings.Add("TXVALUE <> ''")
            oGisDispPropsItem.LayerName = "<<LAYNAME>>"
            oGisDispPropsItem.LayerColor256 = "7"
            oGisDispPropsItem.LayerLinetypeName = "<<LAYLINTYPE>>"

            ' The text item takes alignment, degree rotation, size, style and value from tokens
            ' named TX..., while its radian rotation is the literal string 0.
            oGisDispPropsItem.TextUse = True
            oGisDispPropsItem.TextAlignment = "<<TXALIGN>>"
            oGisDispPropsItem.EntRotationRad = "0"
            oGisDispPropsItem.EntRotationDegree = "<<TXROTDEGREE>>"
            oGisDispPropsItem.TextSize = "<<TXSIZE>>"
            oGisDispPropsItem.TextStyleName = "<<TXSTYLE>>"
            oGisDispPropsItem.TextValue = "<<TXVALUE>>"

            oGisDispProps.Add(oGisDispPropsItem)
        End If

        ' Second item of the same rule set. It inserts blocks instead of text, on the same * file
        ' pattern and the same token-based layer name and linetype.
        If createDBEntry Then
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*")
            oGisDispPropsItem.FilterExpressionStrings.Add("BLNAME <> ''")
            oGisDispPropsItem.LayerName = "<<LAYNAME>>"
            oGisDispPropsItem.LayerColor256 = "7"
            oGisDispPropsItem.LayerLinetypeName = "<<LAYLINTYPE>>"

            ' Block name, degree rotation and the X, Y and Z scales come from tokens named BL....
            ' The attribute entry uses a * wildcard form on both sides of the equals sign rather
            ' than naming one attribute.
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "<<BLNAME>>"
            oGisDispPropsItem.EntRotationDegree = "<<BLROTDEGREE>>"
            oGisDispPropsItem.BlockAttValues.Add("*=<<*>>")
            oGisDispPropsItem.BlockScaleX = "1"
            oGisDispPropsItem.BlockScaleY = "1"
            oGisDispPropsItem.BlockScaleZ = "1"
            oGisDispPropsItem.BlockScaleX = "<<BLSCALE>>"
            oGisDispPropsItem.BlockScaleY = "<<BLSCALE>>"
            oGisDispPropsItem.BlockScaleZ = "<<BLSCALE>>"

            oGisDispProps.Add(oGisDispPropsItem)
        End If

        Return oGisDispProps
    End Function

    ''' <summary>
    ''' Get GisDisplayProperties
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function getDkmDispProps_DKMCARLO() As TORTERIOGisDisplay.GisDisplayProperties
        ' Builds the 28-item rule set for the template-based layer scheme. Items come in pairs
        ' that are identical except for the file pattern: the plain suffix such as *GST and the
        ' same suffix with _V2 such as *GST_V2. Both file variants therefore get the same layers,
        ' colors, blocks and texts. Within a file pattern, expressions on VGG, NSL, TYP and
        ' RSTATUS split rows between items.
        Dim oGisDispProps As New TORTERIOGisDisplay.GisDisplayProperties
        ' Layer-name template whose six question marks are swapped per item with String.Replace.
        ' For example, Replace("??????", "GG___P") turns it into K_AL_DK_GG___P_LP$KA_0_$. The
        ' template holds one such run, so each item's layer differs only in that middle code.
        Dim layerPrefix As String = "K_AL_DK_??????_LP$KA_0_$"

        'DKM_GG: Gebautefläche
        Dim createDBEntry As Boolean = True
        ' The *GST items set a solid fill pattern and an RGB fill color of 220,220,220. They set
        ' no layer color, no linetype and no filter expression, so every row of a matching file
        ' falls under this item.
        If createDBEntry Then  'GG___P
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*GST")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "GG___P")
            oGisDispPropsItem.FillHatchUse = False
            oGisDispPropsItem.FillPattern = "SOLID"
            oGisDispPropsItem.FillColorRGB = "220,220,220"
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        ' Twin of the item above for the _V2 file variant. Changing the look of one variant means
        ' editing both items, or the two versions of the same data will be drawn differently.
        If createDBEntry Then  'GG___P
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*GST_V2")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "GG___P")
            oGisDispPropsItem.FillHatchUse = False
            oGisDispPropsItem.FillPattern = "SOLID"
            oGisDispPropsItem.FillColorRGB = "220,220,220"
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        'DKM_KG: Katasterpläne / Legenden / Deckblätter
        If createDBEntry Then  'KG___L
            ' *VGG rows are split by the VGG value: 3 goes to the KG___L layer here and 5 to
            ' BG___L below. No item in this rule set names any other VGG value.
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*VGG")
            oGisDispPropsItem.FilterExpressionStrings.Add("VGG = 3")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "KG___L")
            oGisDispPropsItem.LayerColor256 = "6"
            oGisDispPropsItem.LayerLinetypeName = "HMapDKM_KG_S1"
            oGisDispProps.Add(oGisDispPropsItem)
        End If
        If createDBEntry Then  'KG___L
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*VGG_V2")
            oGisDispPropsItem.FilterExpressionStrings.Add("VGG = 3")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "KG___L")
            oGisDispPropsItem.LayerColor256 = "6"
            oGisDispPropsItem.LayerLinetypeName = "HMapDKM_KG_S1"
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        'DKM_BG: Biotop- und Landschaftsgestaltungsflächen
        If createDBEntry Then  'BG___L
            ' The VGG 5 counterpart of the KG items uses the same *VGG file pattern but its own
            ' layer, color index 4 and the HMapDKM_LandG_01 linetype.
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*VGG")
            oGisDispPropsItem.FilterExpressionStrings.Add("VGG = 5")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "BG___L")
            oGisDispPropsItem.LayerColor256 = "4"
            oGisDispPropsItem.LayerLinetypeName = "HMapDKM_LandG_01"
            oGisDispProps.Add(oGisDispPropsItem)
        End If
        If createDBEntry Then  'BG___L
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*VGG_V2")
            oGisDispPropsItem.FilterExpressionStrings.Add("VGG = 5")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "BG___L")
            oGisDispPropsItem.LayerColor256 = "4"
            oGisDispPropsItem.LayerLinetypeName = "HMapDKM_LandG_01"
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        'DKM_NS: Nutzungsschablonen
        If createDBEntry Then  'NS___B
            ' There is no filter expression, so every row of a matching *NSY file gets a block.
            ' Block name and rotation are both token-based, and the name always starts with the
            ' literal FIG0.
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*NSY")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "NS___B")
            oGisDispPropsItem.LayerColor256 = "3"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "FIG0<<NS>>"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_NS>>"
            oGisDispProps.Add(oGisDispPropsItem)
        End If
        If createDBEntry Then  'NS___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*NSY_V2")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "NS___B")
            oGisDispPropsItem.LayerColor256 = "3"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "FIG0<<NS>>"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_NS>>"
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        'DKM_HG: Überschwemmungsgebiet
        If createDBEntry Then  'HG___B
            ' NSL = 2 here and NSL <> 2 in the NG___L items below are complementary comparisons.
            ' Every *NSL row with a comparable NSL value therefore meets the condition of exactly
            ' one of the HG___B or NG___L items.
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*NSL")
            oGisDispPropsItem.FilterExpressionStrings.Add("NSL = 2")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "HG___B")
            oGisDispPropsItem.LayerColor256 = "1"
            oGisDispProps.Add(oGisDispPropsItem)
        End If
        If createDBEntry Then  'HG___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*NSL_V2")
            oGisDispPropsItem.FilterExpressionStrings.Add("NSL = 2")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "HG___B")
            oGisDispPropsItem.LayerColor256 = "1"
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        'DKM_NG: Nutzungsgrenzen
        If createDBEntry Then  'NG___L
            ' This item catches the *NSL rows that the HG items leave out. It uses layer color 3,
            ' the same index as the NS block layer, against color 1 for HG.
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*NSL")
            oGisDispPropsItem.FilterExpressionStrings.Add("NSL <> 2")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "NG___L")
            oGisDispPropsItem.LayerColor256 = "3"
            oGisDispProps.Add(oGisDispPropsItem)
        End If
        If createDBEntry Then  'NG___L
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*NSL_V2")
            oGisDispPropsItem.FilterExpressionStrings.Add("NSL <> 2")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "NG___L")
            oGisDispPropsItem.LayerColor256 = "3"
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        'DKM_SB: Schatzbeschreibungen
        If createDBEntry Then  'SB___B
            ' *SBB rows are split by TYP. Values below 100 become FIG0-prefixed blocks on SB___B,
            ' and the value 200 becomes text on SB___T. Any TYP of 100 or more other than 200
            ' meets neither condition and is listed by no *SBB item.
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*SBB")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP < 100")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "SB___B")
            oGisDispPropsItem.LayerColor256 = "150"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "FIG0<<TYP>>"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_NR>>"
            oGisDispProps.Add(oGisDispPropsItem)
        End If
        If createDBEntry Then  'SB___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*SBB_V2")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP < 100")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "SB___B")
            oGisDispPropsItem.LayerColor256 = "150"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "FIG0<<TYP>>"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_NR>>"
            oGisDispProps.Add(oGisDispPropsItem)
        End If
        If createDBEntry Then  'SB___T
            ' Text items fix the alignment to LL and the style to NORM as literals. The text, size
            ' and rotation come from the <<TEXT>>, <<TEXTGR>> and <<ROT_NR>> tokens, and that
            ' rotation token is the same one the SBB block items use.
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*SBB")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP = 200")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "SB___T")
            oGisDispPropsItem.LayerColor256 = "150"
            oGisDispPropsItem.TextUse = True
            oGisDispPropsItem.TextValue = "<<TEXT>>"
            oGisDispPropsItem.TextAlignment = "LL"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_NR>>"
            oGisDispPropsItem.TextSize = "<<TEXTGR>>"
            oGisDispPropsItem.TextStyleName = "NORM"
            oGisDispProps.Add(oGisDispPropsItem)
        End If
        If createDBEntry Then  'SB___T
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*SBB_V2")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP = 200")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "SB___T")
            oGisDispPropsItem.LayerColor256 = "150"
            oGisDispPropsItem.TextUse = True
            oGisDispPropsItem.TextValue = "<<TEXT>>"
            oGisDispPropsItem.TextAlignment = "LL"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_NR>>"
            oGisDispPropsItem.TextSize = "<<TEXTGR>>"
            oGisDispPropsItem.TextStyleName = "NORM"
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        'DKM_GN: Grundstücknummern
        If createDBEntry Then  'GN___B
            ' *GNR rows feed eight items, four per file variant, covering each pair of RSTATUS 'E'
            ' or 'G' with TYP 1 or 2. E/1 uses block GN1, E/2 uses GN2, G/1 uses GN1G and G/2 uses
            ' GN2G. Each item lists two expressions, one on RSTATUS and one on TYP.
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*GNR")
            oGisDispPropsItem.FilterExpressionStrings.Add("RSTATUS = 'E'")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP = 1")
            ' All eight GNR items share the GN___B layer, color 7 and the <<ROT_GNR>> rotation
            ' token; only filters, block name and attributes vary between them.
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "GN___B")
            oGisDispPropsItem.LayerColor256 = "7"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "GN1"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_GNR>>"
            oGisDispPropsItem.BlockAttValues.Add("3=<<GNR>>")
            oGisDispProps.Add(oGisDispPropsItem)
        End If
        If createDBEntry Then  'GN___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*GNR_V2")
            oGisDispPropsItem.FilterExpressionStrings.Add("RSTATUS = 'E'")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP = 1")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "GN___B")
            oGisDispPropsItem.LayerColor256 = "7"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "GN1"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_GNR>>"
            oGisDispPropsItem.BlockAttValues.Add("3=<<GNR>>")
            oGisDispProps.Add(oGisDispPropsItem)
        End If
        If createDBEntry Then  'GN___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*GNR")
            oGisDispPropsItem.FilterExpressionStrings.Add("RSTATUS = 'E'")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP = 2")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "GN___B")
            oGisDispPropsItem.LayerColor256 = "7"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "GN2"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_GNR>>"
            ' TYP 2 blocks receive two attribute assignments, keyed 3 and U, both taken from GNR
            ' with different pipe-separated arguments. The TYP 1 blocks fill only attribute 3,
            ' from the whole <<GNR>> token.
            oGisDispPropsItem.BlockAttValues.Add("3=<<GNR|1|'/'>>")
            oGisDispPropsItem.BlockAttValues.Add("U=<<GNR|'/'|-1>>")
            oGisDispProps.Add(oGisDispPropsItem)
        End If
        If createDBEntry Then  'GN___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*GNR_V2")
            oGisDispPropsItem.FilterExpressionStrings.Add("RSTATUS = 'E'")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP = 2")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "GN___B")
            oGisDispPropsItem.LayerColor256 = "7"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "GN2"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_GNR>>"
            oGisDispPropsItem.BlockAttValues.Add("3=<<GNR|1|'/'>>")
            oGisDispPropsItem.BlockAttValues.Add("U=<<GNR|'/'|-1>>")
            oGisDispProps.Add(oGisDispPropsItem)
        End If
        ' The RSTATUS 'G' items mirror the 'E' items above, with the same TYP filters, attributes
        ' and rotation. Only the block name gains a trailing G.
        If createDBEntry Then  'GN___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*GNR")
            oGisDispPropsItem.FilterExpressionStrings.Add("RSTATUS = 'G'")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP = 1")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "GN___B")
            oGisDispPropsItem.LayerColor256 = "7"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "GN1G"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_GNR>>"
            oGisDispPropsItem.BlockAttValues.Add("3=<<GNR>>")
            oGisDispProps.Add(oGisDispPropsItem)
        End If
        If createDBEntry Then  'GN___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*GNR_V2")
            oGisDispPropsItem.FilterExpressionStrings.Add("RSTATUS = 'G'")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP = 1")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "GN___B")
            oGisDispPropsItem.LayerColor256 = "7"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "GN1G"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_GNR>>"
            oGisDispPropsItem.BlockAttValues.Add("3=<<GNR>>")
            oGisDispProps.Add(oGisDispPropsItem)
        End If
        If createDBEntry Then  'GN___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*GNR")
            oGisDispPropsItem.FilterExpressionStrings.Add("RSTATUS = 'G'")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP = 2")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "GN___B")
            oGisDispPropsItem.LayerColor256 = "7"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "GN2G"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_GNR>>"
            oGisDispPropsItem.BlockAttValues.Add("3=<<GNR|1|'/'>>")
            oGisDispPropsItem.BlockAttValues.Add("U=<<GNR|'/'|-1>>")
            oGisDispProps.Add(oGisDispPropsItem)
        End If
        If createDBEntry Then  'GN___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*GNR_V2")
            oGisDispPropsItem.FilterExpressionStrings.Add("RSTATUS = 'G'")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP = 2")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "GN___B")
            oGisDispPropsItem.LayerColor256 = "7"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "GN2G"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_GNR>>"
            oGisDispPropsItem.BlockAttValues.Add("3=<<GNR|1|'/'>>")
            oGisDispPropsItem.BlockAttValues.Add("U=<<GNR|'/'|-1>>")
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        'DKM_GP: Grenzpunkte
        If createDBEntry Then  'GP___B
            ' *SGG rows are split at TYP 100: values below go to a FIG0-prefixed block, and 100
            ' and above go to a FIG-prefixed one. The two comparisons are complementary, so each
            ' row with a numeric TYP meets exactly one condition per file variant. Every resulting
            ' block sits on GP___B with the PNR token in the PNUM attribute.
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*SGG")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP < 100")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "GP___B")
            oGisDispPropsItem.LayerColor256 = "30"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "FIG0<<TYP>>"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_PNR>>"
            oGisDispPropsItem.BlockAttValues.Add("PNUM=<<PNR>>")
            oGisDispProps.Add(oGisDispPropsItem)
        End If
        If createDBEntry Then  'GP___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*SGG_V2")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP < 100")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "GP___B")
            oGisDispPropsItem.LayerColor256 = "30"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "FIG0<<TYP>>"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_PNR>>"
            oGisDispPropsItem.BlockAttValues.Add("PNUM=<<PNR>>")
            oGisDispProps.Add(oGisDispPropsItem)
        End If
        ' This item differs from the SGG item above only in the comparison (>= 100 instead of <
        ' 100) and in the block name's literal prefix, FIG instead of FIG0.
        If createDBEntry Then  'GP___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*SGG")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP >= 100")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "GP___B")
            oGisDispPropsItem.LayerColor256 = "30"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "FIG<<TYP>>"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_PNR>>"
            oGisDispPropsItem.BlockAttValues.Add("PNUM=<<PNR>>")
            oGisDispProps.Add(oGisDispPropsItem)
        End If
        If createDBEntry Then  'GP___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*SGG_V2")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP >= 100")
            oGisDispPropsItem.LayerName = layerPrefix.Replace("??????", "GP___B")
            oGisDispPropsItem.LayerColor256 = "30"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "FIG<<TYP>>"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_PNR>>"
            oGisDispPropsItem.BlockAttValues.Add("PNUM=<<PNR>>")
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        ' Returns 28 items added in the sequence GG, KG, BG, NS, HG, NG, SB, GN, GP, with each
        ' plain-suffix item directly followed by its _V2 twin.
        Return oGisDispProps
    End Function

    ''' <summary>
    ''' Get GisDisplayProperties
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function getDkmDispProps_DKMOLD() As TORTERIOGisDisplay.GisDisplayProperties
        ' Same file filters, expressions, blocks and texts as getDkmDispProps_DKMCARLO. Only the
        ' layer names differ: plain two-letter codes replace the prefixed template.
        Dim oGisDispProps As New TORTERIOGisDisplay.GisDisplayProperties

        'DKM_GG: Gebautefläche
        Dim createDBEntry As Boolean = True
        ' Layer names here are literal strings rather than Replace calls on a template. When
        ' adding a category, both this method and getDkmDispProps_DKMCARLO need a matching pair of
        ' items, or the asCarlo switch will draw that data in one scheme only.
        If createDBEntry Then  'GG___P
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*GST")
            oGisDispPropsItem.LayerName = "GG"
            oGisDispPropsItem.FillHatchUse = False
            oGisDispPropsItem.FillPattern = "SOLID"
            oGisDispPropsItem.FillColorRGB = "220,220,220"
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        If createDBEntry Then  'GG___P
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*GST_V2")
            oGisDispPropsItem.LayerName = "GG"
            oGisDispPropsItem.FillHatchUse = False
            oGisDispPropsItem.FillPattern = "SOLID"
            oGisDispPropsItem.FillColorRGB = "220,220,220"
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        'DKM_KG: Katasterpläne / Legenden / Deckblätter
        If createDBEntry Then  'KG___L
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*VGG")
            oGisDispPropsItem.FilterExpressionStrings.Add("VGG = 3")
            oGisDispPropsItem.LayerName = "KG"
            oGisDispPropsItem.LayerColor256 = "6"
            oGisDispPropsItem.LayerLinetypeName = "HMapDKM_KG_S1"
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        If createDBEntry Then  'KG___L
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*VGG_V2")
            oGisDispPropsItem.FilterExpressionStrings.Add("VGG = 3")
            oGisDispPropsItem.LayerName = "KG"
            oGisDispPropsItem.LayerColor256 = "6"
            oGisDispPropsItem.LayerLinetypeName = "HMapDKM_KG_S1"
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        'DKM_BG: Biotop- und Landschaftsgestaltungsflächen
        If createDBEntry Then  'BG___L
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*VGG")
            oGisDispPropsItem.FilterExpressionStrings.Add("VGG = 5")
            oGisDispPropsItem.LayerName = "BG"
            oGisDispPropsItem.LayerColor256 = "4"
            oGisDispPropsItem.LayerLinetypeName = "HMapDKM_LandG_01"
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        If createDBEntry Then  'BG___L
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*VGG_V2")
            oGisDispPropsItem.FilterExpressionStrings.Add("VGG = 5")
            oGisDispPropsItem.LayerName = "BG"
            oGisDispPropsItem.LayerColor256 = "4"
            oGisDispPropsItem.LayerLinetypeName = "HMapDKM_LandG_01"
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        'DKM_NS: Nutzungsschablonen
        If createDBEntry Then  'NS___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*NSY")
            oGisDispPropsItem.LayerName = "NS"
            oGisDispPropsItem.LayerColor256 = "3"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "FIG0<<NS>>"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_NS>>"
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        If createDBEntry Then  'NS___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*NSY_V2")
            oGisDispPropsItem.LayerName = "NS"
            oGisDispPropsItem.LayerColor256 = "3"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "FIG0<<NS>>"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_NS>>"
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        'DKM_HG: Überschwemmungsgebiet
        If createDBEntry Then  'HG___X
            ' HG and NG again split *NSL rows by NSL = 2 versus NSL <> 2, here onto the literal
            ' layers HG and NG.
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*NSL")
            oGisDispPropsItem.FilterExpressionStrings.Add("NSL = 2")
            oGisDispPropsItem.LayerName = "HG"
            oGisDispPropsItem.LayerColor256 = "1"
            oGisDispProps.Add(oGisDispPropsItem)
        End If
        If createDBEntry Then  'HG___X
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*NSL_V2")
            oGisDispPropsItem.FilterExpressionStrings.Add("NSL = 2")
            oGisDispPropsItem.LayerName = "HG"
            oGisDispPropsItem.LayerColor256 = "1"
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        'DKM_NG: Nutzungsgrenzen
        If createDBEntry Then  'NG___L
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*NSL")
            oGisDispPropsItem.FilterExpressionStrings.Add("NSL <> 2")
            oGisDispPropsItem.LayerName = "NG"
            oGisDispPropsItem.LayerColor256 = "3"
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        If createDBEntry Then  'NG___L
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*NSL_V2")
            oGisDispPropsItem.FilterExpressionStrings.Add("NSL <> 2")
            oGisDispPropsItem.LayerName = "NG"
            oGisDispPropsItem.LayerColor256 = "3"
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        'DKM_SB: Schatzbeschreibungen
        If createDBEntry Then  'SB___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*SBB")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP < 100")
            oGisDispPropsItem.LayerName = "SB"
            oGisDispPropsItem.LayerColor256 = "150"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "FIG0<<TYP>>"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_NR>>"
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        If createDBEntry Then  'SB___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*SBB_V2")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP < 100")
            oGisDispPropsItem.LayerName = "SB"
            oGisDispPropsItem.LayerColor256 = "150"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "FIG0<<TYP>>"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_NR>>"
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        ' The template scheme gives SBB text its own SB___T layer. Here the TYP = 200 text shares
        ' the SB layer with the TYP < 100 blocks, so both end up on one layer in this scheme.
        If createDBEntry Then  'SB___T
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*SBB")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP = 200")
            oGisDispPropsItem.LayerName = "SB"
            oGisDispPropsItem.LayerColor256 = "150"
            oGisDispPropsItem.TextUse = True
            oGisDispPropsItem.TextValue = "<<TEXT>>"
            oGisDispPropsItem.TextAlignment = "LL"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_NR>>"
            oGisDispPropsItem.TextSize = "<<TEXTGR>>"
            oGisDispPropsItem.TextStyleName = "NORM"
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        If createDBEntry Then  'SB___T
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*SBB_V2")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP = 200")
            oGisDispPropsItem.LayerName = "SB"
            oGisDispPropsItem.LayerColor256 = "150"
            oGisDispPropsItem.TextUse = True
            oGisDispPropsItem.TextValue = "<<TEXT>>"
            oGisDispPropsItem.TextAlignment = "LL"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_NR>>"
            oGisDispPropsItem.TextSize = "<<TEXTGR>>"
            oGisDispPropsItem.TextStyleName = "NORM"
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        'DKM_GN: Grundstücknummern
        If createDBEntry Then  'GN___B
            ' The GN entries keep the same four RSTATUS/TYP combinations, block names and
            ' attribute assignments as the template scheme, all on the single layer GN.
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*GNR")
            oGisDispPropsItem.FilterExpressionStrings.Add("RSTATUS = 'E'")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP = 1")
            oGisDispPropsItem.LayerName = "GN"
            oGisDispPropsItem.LayerColor256 = "7"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "GN1"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_GNR>>"
            oGisDispPropsItem.BlockAttValues.Add("3=<<GNR>>")
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        If createDBEntry Then  'GN___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*GNR_V2")
            oGisDispPropsItem.FilterExpressionStrings.Add("RSTATUS = 'E'")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP = 1")
            oGisDispPropsItem.LayerName = "GN"
            oGisDispPropsItem.LayerColor256 = "7"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "GN1"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_GNR>>"
            oGisDispPropsItem.BlockAttValues.Add("3=<<GNR>>")
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        If createDBEntry Then  'GN___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*GNR")
            oGisDispPropsItem.FilterExpressionStrings.Add("RSTATUS = 'E'")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP = 2")
            oGisDispPropsItem.LayerName = "GN"
            oGisDispPropsItem.LayerColor256 = "7"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "GN2"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_GNR>>"
            oGisDispPropsItem.BlockAttValues.Add("3=<<GNR|1|'/'>>")
            oGisDispPropsItem.BlockAttValues.Add("U=<<GNR|'/'|-1>>")
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        If createDBEntry Then  'GN___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*GNR_V2")
            oGisDispPropsItem.FilterExpressionStrings.Add("RSTATUS = 'E'")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP = 2")
            oGisDispPropsItem.LayerName = "GN"
            oGisDispPropsItem.LayerColor256 = "7"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "GN2"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_GNR>>"
            oGisDispPropsItem.BlockAttValues.Add("3=<<GNR|1|'/'>>")
            oGisDispPropsItem.BlockAttValues.Add("U=<<GNR|'/'|-1>>")
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        If createDBEntry Then  'GN___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*GNR")
            oGisDispPropsItem.FilterExpressionStrings.Add("RSTATUS = 'G'")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP = 1")
            oGisDispPropsItem.LayerName = "GN"
            oGisDispPropsItem.LayerColor256 = "7"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "GN1G"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_GNR>>"
            oGisDispPropsItem.BlockAttValues.Add("3=<<GNR>>")
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        If createDBEntry Then  'GN___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*GNR_V2")
            oGisDispPropsItem.FilterExpressionStrings.Add("RSTATUS = 'G'")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP = 1")
            oGisDispPropsItem.LayerName = "GN"
            oGisDispPropsItem.LayerColor256 = "7"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "GN1G"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_GNR>>"
            oGisDispPropsItem.BlockAttValues.Add("3=<<GNR>>")
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        If createDBEntry Then  'GN___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*GNR")
            oGisDispPropsItem.FilterExpressionStrings.Add("RSTATUS = 'G'")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP = 2")
            oGisDispPropsItem.LayerName = "GN"
            oGisDispPropsItem.LayerColor256 = "7"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "GN2G"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_GNR>>"
            oGisDispPropsItem.BlockAttValues.Add("3=<<GNR|1|'/'>>")
            oGisDispPropsItem.BlockAttValues.Add("U=<<GNR|'/'|-1>>")
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        If createDBEntry Then  'GN___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*GNR_V2")
            oGisDispPropsItem.FilterExpressionStrings.Add("RSTATUS = 'G'")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP = 2")
            oGisDispPropsItem.LayerName = "GN"
            oGisDispPropsItem.LayerColor256 = "7"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "GN2G"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_GNR>>"
            oGisDispPropsItem.BlockAttValues.Add("3=<<GNR|1|'/'>>")
            oGisDispPropsItem.BlockAttValues.Add("U=<<GNR|'/'|-1>>")
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        'DKM_GP: Grenzpunkte
        If createDBEntry Then  'GP___B
            ' The GP entries are likewise the four SGG variants split at TYP 100, all on the
            ' single layer GP.
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*SGG")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP < 100")
            oGisDispPropsItem.LayerName = "GP"
            oGisDispPropsItem.LayerColor256 = "30"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "FIG0<<TYP>>"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_PNR>>"
            oGisDispPropsItem.BlockAttValues.Add("PNUM=<<PNR>>")
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        If createDBEntry Then  'GP___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*SGG_V2")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP < 100")
            oGisDispPropsItem.LayerName = "GP"
            oGisDispPropsItem.LayerColor256 = "30"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "FIG0<<TYP>>"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_PNR>>"
            oGisDispPropsItem.BlockAttValues.Add("PNUM=<<PNR>>")
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        If createDBEntry Then  'GP___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*SGG")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP >= 100")
            oGisDispPropsItem.LayerName = "GP"
            oGisDispPropsItem.LayerColor256 = "30"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "FIG<<TYP>>"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_PNR>>"
            oGisDispPropsItem.BlockAttValues.Add("PNUM=<<PNR>>")
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        If createDBEntry Then  'GP___B
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.FilterShpName.Add("*SGG_V2")
            oGisDispPropsItem.FilterExpressionStrings.Add("TYP >= 100")
            oGisDispPropsItem.LayerName = "GP"
            oGisDispPropsItem.LayerColor256 = "30"
            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "FIG<<TYP>>"
            oGisDispPropsItem.EntRotationDegree = "<<ROT_PNR>>"
            oGisDispPropsItem.BlockAttValues.Add("PNUM=<<PNR>>")
            oGisDispProps.Add(oGisDispPropsItem)
        End If

        ' Returns the same 28-item sequence, in the same order, as getDkmDispProps_DKMCARLO.
        Return oGisDispProps
    End Function

    ''' <summary>
    ''' Get GisDisplayProperties
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function getGenericDispProps() As TORTERIOGisDisplay.GisDisplayProperties
        ' Builds a one-item catch-all rule set for the Div import. Unlike the DKM sets, it adds no
        ' file pattern or filter expression. Every layer, entity, text and block property is a
        ' <<NAME>> token, so no value here is a fixed style and none is resolved in this method.
        Dim oGisDispProps As New TORTERIOGisDisplay.GisDisplayProperties
        Dim createDBEntry As Boolean = True

        ' FilterShpName and FilterExpressionStrings are left as constructed, whereas every item in
        ' the other three builders adds at least a file pattern.
        If createDBEntry Then  'Generic
            Dim oGisDispPropsItem As New TORTERIOGisDisplay.GisDisplayProperties.DisplayPropertyItem
            oGisDispPropsItem.LayerName = "<<LAYNAME>>"
            oGisDispPropsItem.LayerColor256 = "<<LAYCOL256>>"
            oGisDispPropsItem.LayerColorRGB = "<<LAYCOLRGB>>"
            oGisDispPropsItem.LayerLineweight = "<<LAYLINEWID>>"
            oGisDispPropsItem.LayerLinetypeName = "<<LAYLINETYP>>"

            oGisDispPropsItem.EntColor256 = "<<COLORINDEX>>"
            oGisDispPropsItem.EntColorRGB = "<<COLORRGB>>"
            oGisDispPropsItem.EntLineweight = "<<LINEWEIGHT>>"
            oGisDispPropsItem.EntLinetype = "<<LINETYPE>>"
            oGisDispPropsItem.EntTransparency = "<<TRANSP>>"
            oGisDispPropsItem.EntRotationDegree = "<<ROTATION>>"

            ' TextUse and BlockUse are both switched on for this one item. Each item in the other
            ' builders enables at most one of text and block.
            oGisDispPropsItem.TextUse = True
            oGisDispPropsItem.TextValue = "<<TEXT>>"
            oGisDispPropsItem.TextSize = "<<TEXTSIZE>>"
            oGisDispPropsItem.TextStyleName = "<<TEXTSTYLE>>"
            oGisDispPropsItem.TextAlignment = "<<TEXTALIGN>>"

            oGisDispPropsItem.BlockUse = True
            oGisDispPropsItem.BlockName = "<<BLOCKNAME>>"
            oGisDispPropsItem.BlockScaleX = "<<BLOCKSCALX>>"
            oGisDispPropsItem.BlockScaleY = "<<BLOCKSCALY>>"
            oGisDispPropsItem.BlockScaleZ = "<<BLOCKSCALZ>>"

            oGisDispProps.Add(oGisDispPropsItem)
        End If

        Return oGisDispProps
    End Function
#End Region


#Region "Div functions"
    ''' <summary>
    ''' Select SHP-Files
    ''' </summary>
    ''' <param name="StartFolder"></param>
    ''' <returns></returns>
    Private Shared Function getShpFiles(ByVal StartFolder As String) As String()
        ' Starts as an empty array so a cancelled dialog returns zero paths instead of Nothing,
        ' and the callers' Length > 0 test then skips the import.
        Dim shpResult As String() = New String() {}

        Dim sfPath As New System.Windows.Forms.OpenFileDialog
        ' CheckFileExists and CheckPathExists make the dialog reject typed names that do not
        ' exist, and the filter lists only .shp files. Callers thus receive paths that existed at
        ' selection time.
        sfPath.CheckFileExists = True
        sfPath.CheckPathExists = True
        sfPath.DefaultExt = ".shp"
        sfPath.Filter = "SHP files (*.shp)|*.shp"
        Dim sStartFolder As String = "C:\"
        ' Falls back to C:\ when the remembered folder is Nothing, empty or no longer exists, for
        ' example after the last-used folder was deleted. The C:\ default is also what the shared
        ' folder fields start with.
        If Not String.IsNullOrEmpty(StartFolder) AndAlso IO.Directory.Exists(StartFolder) Then
            sStartFolder = StartFolder
        End If
        sfPath.InitialDirectory = sStartFolder
        ' Multiselect lets one call return several files. The callers import them in the order
        ' FileNames lists them.
        sfPath.Multiselect = True

        ' Only the OK result replaces the empty array. Cancelling or closing the dialog leaves the
        ' empty array in place, so the return value is never Nothing along these paths.
        If sfPath.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            shpResult = sfPath.FileNames
        End If

        Return shpResult
    End Function

    ''' <summary>
    ''' Draw Div-SHP-Dataset onto the map
    ''' </summary>
    ''' <param name="ShowMessages"></param>
    ''' <param name="createEEDfromRowData"></param>
    Public Shared Sub HMapGis_ShpImport_Div(ShowMessages As Boolean, Optional createEEDfromRowData As Boolean = False)
        ' Same flow as HMapGis_ShpDkmImportFolder, differing only in the remembered folder field
        ' and in drawing every file with the catch-all getGenericDispProps rule set. There is no
        ' asCarlo choice here.
        Dim id_Start As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

        ' Uses pPrevFolderName_ImportDiv, so the dialog opens where the last Div import picked
        ' files, independent of the DKM import's folder.
        Dim ShpFiles As String() = getShpFiles(pPrevFolderName_ImportDiv)
        If ShpFiles IsNot Nothing AndAlso ShpFiles.Length > 0 Then
            pPrevFolderName_ImportDiv = System.IO.Path.GetDirectoryName(ShpFiles(0))

            If ShpFiles IsNot Nothing AndAlso ShpFiles.Count > 0 Then
                'Get Display Properties
                Dim gisDispProps As TORTERIOGisDisplay.GisDisplayProperties = getGenericDispProps()

                ' The catch-all rule set built above is shared by every file, and the active
                ' document is captured once. All selected files therefore go into the same
                ' document object with the same token-based styling.
                Dim oCurrentDoc As Bricscad.ApplicationServices.Document = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
                ' As in the DKM import, one Teigha runtime exception ends the loop for all
                ' remaining files. Other exception types escape the routine and skip the message
                ' display below.
                Try
                    For Each item As String In ShpFiles
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Importing: " & System.IO.Path.GetFileNameWithoutExtension(item), True, False, True)
                        Dim oGisDatasetTmp As TORTERIOGisDataset = TORTERIOGisDataset.getDatasetFromSHP(item, False)
                        TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Import finished", True, False, True)

                        ' A file whose dataset comes back as Nothing is skipped silently, and
                        ' nothing is added to the message log for it.
                        If oGisDatasetTmp IsNot Nothing Then
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Drawing: " & System.IO.Path.GetFileNameWithoutExtension(oGisDatasetTmp.Name), True, False, True)
                            oGisDatasetTmp.drawObjects(oCurrentDoc, gisDispProps, createEEDfromRowData)
                            ' Zoom and redraw follow each drawn file rather than the whole batch,
                            ' repeating once per file.
                            TORTERIOAcadConn.TORTERIOAcConn.AcadAppCOM.ZoomExtents()
                            TORTERIOAcadConn.TORTERIOAcConn.AcadDocEditor_Current.UpdateScreen()
                            TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Drawing finished", True, False, True)
                        End If
                    Next

                Catch ex As Teigha.Runtime.Exception
                    ' Logged with the generic unknown-error text so that the final block can show
                    ' it.
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2(Exception_UnknownError, ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End Try

            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2(Exception_Filesystem_NoShpFilesSelected, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
        End If

        ' Same display rule as the DKM import: both new messages since id_Start and ShowMessages
        ' True are required.
        If TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) > id_Start AndAlso ShowMessages Then
            TORTERIOTools.TORTERIOMessaging.MessagesShow(id_Start, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
        End If
    End Sub
#End Region
End Class
