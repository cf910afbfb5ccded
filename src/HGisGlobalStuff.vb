' Holds the module-wide constants and shared helpers for the GIS geometry code: attribute field
' names, message texts, CAD entity type lists, number parsing, tolerances, the block-definition
' folder and an angle routine. Most values are constants, but the entity lists, tolerances and
' PI-multiples are module fields created once per process. The number format and the block folder
' are built on first call and then served from private cache fields. AngleFromXAxis depends on the
' PI fields at the end of the module.
Imports System.Globalization
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes

''' <summary>Base module for Global ConstantsFile of the Package.</summary>
Public Module TORTERIOGisGlobals

    '------ almost Global constants ----------------

    Public Const AppName As String = "SolvaRia"


    ''' <summary>
    ''' Prefix for the geometry fields built below by string concatenation, so changing it renames
    ''' all of them at once.
    ''' </summary>
    Public Const FieldNameGlobalPrefix As String = "TORTERIO"

    ''' <summary>
    ''' With the current prefix this gives "TORTERIOGeomID"; the prefixed names are longer than
    ''' FieldName_maxLen.
    ''' </summary>
    Public Const FieldName_GeomID As String = FieldNameGlobalPrefix & "GeomID"
    Public Const FieldName_GeomObj As String = FieldNameGlobalPrefix & "GeomOBJ"

    Public Const FieldName_GeomExtentsMin As String = FieldNameGlobalPrefix & "ExMin"
    Public Const FieldName_GeomExtentsMax As String = FieldNameGlobalPrefix & "ExMax"

    Public Const FieldName_GeomArea As String = FieldNameGlobalPrefix & "Area"

    Public Const FieldName_GeomHandleH As String = FieldNameGlobalPrefix & "HandleH"


  ''' <summary>
  ''' Each fixed, unprefixed attribute name from LAYNAME to BLOCKSCALZ is at most 10 characters
  ''' long, so they keep within this limit.
  ''' </summary>
  Public Const FieldName_maxLen As Integer = 10

  Public Const FieldName_GeomLayName As String = "LAYNAME"
  Public Const FieldName_GeomLayCol256 As String = "LAYCOL256"
  Public Const FieldName_GeomLayColRGB As String = "LAYCOLRGB"
  Public Const FieldName_GeomLayLineweight As String = "LAYLINEWID"
  Public Const FieldName_GeomLayLinetype As String = "LAYLINETYP"

  ''' <summary>
  ''' Per-entity appearance fields, paired with the LAY* fields above, which hold the same
  ''' properties taken from the layer.
  ''' </summary>
  Public Const FieldName_GeomColor256 As String = "COLORINDEX"
  Public Const FieldName_GeomColorRGB As String = "COLORRGB"
  Public Const FieldName_GeomLineweight As String = "LINEWEIGHT"
  Public Const FieldName_GeomLinetype As String = "LINETYPE"
  Public Const FieldName_GeomTransparency As String = "TRANSP"

  Public Const FieldName_GeomRotDegree As String = "ROTATION"

    '(Point-) Text-Geometry
  Public Const FieldName_GeomTextValue As String = "TEXT"
  Public Const FieldName_GeomTextSize As String = "TEXTSIZE"
  Public Const FieldName_GeomTextStyle As String = "TEXTSTYLE"
  Public Const FieldName_GeomTextAlignment As String = "TEXTALIGN"

    '(Point-) Blocks-Geometry
  Public Const FieldName_GeomBlockName As String = "BLOCKNAME"
  Public Const FieldName_GeomBlockScaleX As String = "BLOCKSCALX"
  Public Const FieldName_GeomBlockScaleY As String = "BLOCKSCALY"
  Public Const FieldName_GeomBlockScaleZ As String = "BLOCKSCALZ"

  Public Const FieldNameSep1 As String = "<<"
  Public Const FieldNameSep2 As String = ">>"

    ''' <summary>
    ''' A Const without As takes its type from the literal, so this and the other untyped message
    ''' constants are still String.
    ''' </summary>
    Public Const Exception_UnknownError = "Unknown Exception"
    Public Const Exception_DataTable_TableNotInitialized As String = "Table not initialized"
    Public Const Exception_DataTable_FieldExists As String = "Field already exists"
    Public Const Exception_DataTable_FieldNameToLong As String = "Fieldname too long"
    Public Const Exception_DataTable_RowNotInitialized As String = "Record/Row not initialized"
    Public Const Exception_DataTable_notValid As String = "Table not valid or no records exist"
    Public Const Exception_DataTable_getFieldFromFormulaFailed As String = "Evaluate fieldname from formula failed"
    Public Const Exception_DataTable_ParsingValueFailed As String = "Parsing value failed"
    Public Const Exception_DataTable_UnknownFieldType As String = "Unknown Fieldtype"
    Public Const Exception_DataTable_NoValidData As String = "No valid data"
    Public Const Exception_DataTable_ReadFieldValueErr As String = "Error reading value from field"
    Public Const Exception_DataTable_WriteFieldValueErr As String = "Error writing value to field"
    Public Const Exception_DataTable_CreateRecordErr As String = "Error new record in table"

    Public Const Exception_GeomSetProperties As String = "Error assigning properties to entity"

    Public Const Exception_GeomCreation As String = "Error creating entity"
    Public Const Exception_GeomCreation_BlockDoesNotExist As String = "Error block does not exist"

    Public Const Exception_GeomCreation_LayerNotCreated As String = "Error layer could not be created"
    Public Const Exception_GeomCreation_TextstyleNotCreated As String = "Error text-style could not be created"
    Public Const Exception_GeomCreation_PointCountLessThanNeededForPolygon As String = _
        "Error: Number of points less than 3, which is the minimum for polygons"
    Public Const Exception_GeomCreation_PolygonWithArcs As String = _
        "Error: Polygon with arcs not supported (yet)"

    Public Const Exception_GeomCreation_HatchToMPolygonFailed As String = _
        "Error: conversion hatch to mpolygon failed"
    Public Const Exception_GeomCreation_MPolygonNotCreated As String = _
        "Error: creation of MPolygon failed"

    Public Const Exception_GeomCreation_PolygonCentroidNotValid As String = _
        "Error: Centroid of Polygon not valid"
    Public Const Exception_GeomCreation_PolygonNotValid As String = _
        "Error: Polygon not valid (multile outlines?)"

    Public Const Exception_GeomExport_InvalidCall As String = "Invalid code call"
    Public Const Exception_GeomExport_NoValidPoints As String = "Invalid points from Curve"

    Public Const Exception_GeomExport_notSupported As String = "Not supported"
    Public Const Exception_GeomExport_EntNotSupported As String = "Entity not supported"
    Public Const Exception_GeomExport_CurveHas0Length As String = "Error: Curve with length=0"
    Public Const Exception_GeomExport_invalidFieldName As String = "Error: invalid fieldname"

    Public Const Exception_GeomExportSelection_noObjectsFound = "No (valid) objects found"

    Public Const Exception_Geom_UnknownType As String = "Unknown GIS-object type"
    Public Const Exception_Geom_InvalidLineweight = "Invalid Lineweight"
    Public Const Exception_Geom_InvalidLinetypeName = "Invalid Linetype Name"
    Public Const Exception_Geom_InvalidLinetypeName_NotFound = "Invalid Linetype Name, Linetype not found"
    Public Const Exception_Geom_InvalidHatchPatternScale = "Invalid Hatch Pattern Scale"

    Public Const Exception_Geom_InvalidTextStyleName As String = "Invalid Text Style Name"

    Public Const Exception_Geom_InvalidScalefactor As String = "Invalid scale factor"
    Public Const Exception_Geom_InvalidExtents As String = "Invalid extents"
    Public Const Exception_Geom_PolygonInvalidNumberOfOutlines As String = _
            "Invalid polygon outlines (0 outlines, or more than one outline)"

    Public Const Exception_BlockNames_InvalidBlockFolder As String = "Invalid block-def folder"

    Public Const Exception_BlockAttributes_IncorrectSyntax As String = "Invalid syntax for block-attribute"

    Public Const Exception_Filesystem_NoShpFilesFound As String = "No SHP-Files found"
    Public Const Exception_Filesystem_NoShpFilesSelected As String = "No SHP-Files selected"
    Public Const Exception_Filesystem_FileDeleteFailed As String = "File could not be deleted"
    Public Const Exception_Filesystem_FileAlreadyExists As String = "File already exists"

    ''' <summary>
    ''' The doubled quote inside the literal is one double-quote character, so the set holds twelve
    ''' characters, the apostrophe among them.
    ''' </summary>
    Public Const DisallowedCharForNAMES As String = "\/|:;""'=*?<>"

    ''' <summary>
    ''' Comma-joined form of the same entity names as CadGeomType_POINT; both are assignable fields,
    ''' so a change to one has to be made in the other as well.
    ''' </summary>
    Public CadGeomType_POINTSelectionStr As String = "POINT,TEXT,INSERT"
    Public CadGeomType_POINT As String() = {"POINT", "TEXT", "INSERT"}
    ''' <summary>
    ''' LWPOLYLINE and POLYLINE also appear in the polygon list, so membership in one list alone
    ''' does not decide whether an entity is a line or a polygon.
    ''' </summary>
    Public CadGeomType_LINE As String() = {"ARC", "CIRCLE", "LINE", "LWPOLYLINE", "POLYLINE", "SPLINE"}
    Public CadGeomType_POLYGON As String() = {"LWPOLYLINE", "POLYLINE", "MPOLYGON", "HATCH"}

    Public LinetypeFileNames As String() = {"ACADISO.LIN", "ISHOOC.LIN"}

    ''' <summary>
    ''' Created on first use and then shared by every caller, so callers that change it affect all
    ''' later formatting and parsing.
    ''' </summary>
    Private pIntNumberFormat As NumberFormatInfo = Nothing
    Public Function internationalNumberFormat() As NumberFormatInfo
        If pIntNumberFormat Is Nothing Then
            ' A new NumberFormatInfo starts from culture-independent settings, and only the
            ' decimal separator is set here.
            pIntNumberFormat = New NumberFormatInfo
            pIntNumberFormat.NumberDecimalSeparator = "."
        End If
        internationalNumberFormat = pIntNumberFormat
    End Function

    ''' <summary>
    ''' Commas become points before Val, which parses with "." whatever the current culture, so
    ''' "3,5" and " 3.5 " both give 3.5; Val reads up to the first character it cannot use and
    ''' returns 0 when nothing numeric leads.
    ''' </summary>
    Public Function StrToDbl(Str As String) As Double
        StrToDbl = Val(Str.Trim.Replace(",", "."))
    End Function

    ''' <summary>
    ''' General coordinate tolerance; it is read only through Tolerance(), and this module offers no
    ''' setter.
    ''' </summary>
    Private pTolerance As Double = 0.0001
    Public Function Tolerance() As Double
        Tolerance = pTolerance
    End Function
    ''' <summary>
    ''' Chord tolerance for splitting curves into segments, read through ToleranceCurveSegChord().
    ''' </summary>
    Private pToleranceCurveSegChord As Double = 0.01
    Public Function ToleranceCurveSegChord() As Double
        ToleranceCurveSegChord = pToleranceCurveSegChord
    End Function

    ''' <summary>
    ''' Stays empty until a folder has been found to exist, so a failed lookup is tried again on the
    ''' next call.
    ''' </summary>
    Private pCached_Folder_BlockDefinitions As String = ""
    Public Function Folder_BlockDefinitions() As String
        Folder_BlockDefinitions = pCached_Folder_BlockDefinitions
        If String.IsNullOrEmpty(Folder_BlockDefinitions) Then
            ' Resolves two directory levels above the application folder and into Symbols\HMap.
            Folder_BlockDefinitions = System.IO.Path.Combine(My.Application.Info.DirectoryPath, "..\..\Symbols\HMap\")
            ' When the computed path lies under a fixed development folder and does not exist, a
            ' hard-coded folder there is tried instead.
            If Folder_BlockDefinitions.ToUpper.StartsWith("C:\WORK") Then
                If Not System.IO.Directory.Exists(Folder_BlockDefinitions) Then
                    Folder_BlockDefinitions = "C:\WORK\TORTERIOAcadAppsBaseNET\Symbols\HMap"
                End If
            End If

            ' Only an existing folder is cached; otherwise a message is posted and "" is returned,
            ' and this repeats on every call until the folder exists.
            If System.IO.Directory.Exists(Folder_BlockDefinitions) Then
                pCached_Folder_BlockDefinitions = Folder_BlockDefinitions
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2(Exception_BlockNames_InvalidBlockFolder, Nothing, Attention, False, Nothing)
                Folder_BlockDefinitions = ""
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns the direction from Pnt1 to Pnt2 in radians, counter-clockwise from the positive X
    ''' axis, in the range 0 to below 2π. Equal points give 0.
    ''' </summary>
    Public Function AngleFromXAxis(Pnt1 As TORTERIOGisGeom.GisPoint, Pnt2 As TORTERIOGisGeom.GisPoint) As Double
        Dim angleFoundFromXAxis As Double = 0

        '///Required Info
        Dim CoordDeltaX As Double = Pnt2.X - Pnt1.X
        Dim CoordDeltaY As Double = Pnt2.Y - Pnt1.Y
        ' The division is skipped for a vertical direction, which the ElseIf branches for a zero X
        ' delta handle below.
        If CoordDeltaX <> 0 Then
            angleFoundFromXAxis = Math.Atan(CoordDeltaY / CoordDeltaX)
        End If
        '///Translate into Angle (to have it correctly be in the desired Quadrant [angles]
        If CoordDeltaX < 0 AndAlso CoordDeltaY > 0 Then
            angleFoundFromXAxis += PI
        ElseIf CoordDeltaX < 0 AndAlso CoordDeltaY < 0 Then
            angleFoundFromXAxis += PI
        ElseIf CoordDeltaX > 0 AndAlso CoordDeltaY < 0 Then
            ' Lower right quadrant: delta (1,-1) gives -π/4, plus 2π = 7π/4. A positive X delta
            ' with a zero Y delta matches no branch and keeps atan(0) = 0.
            angleFoundFromXAxis += PI2
        ElseIf CoordDeltaX > 0 AndAlso CoordDeltaY > 0 Then
        ElseIf CoordDeltaX = 0 AndAlso CoordDeltaY > 0 Then
            angleFoundFromXAxis = PIH '///directlyNorth
        ElseIf CoordDeltaX = 0 AndAlso CoordDeltaY < 0 Then
            angleFoundFromXAxis = PI + PIH              '///directlySouth
        ElseIf CoordDeltaY = 0 AndAlso CoordDeltaX < 0 Then
            ' A zero Y delta gives atan 0, so due west has to be set to π here explicitly.
            angleFoundFromXAxis = PI '///directlyWest
        End If
        '///Report Function Results
        Return angleFoundFromXAxis
    End Function


    ''' <summary>
    ''' These are assignable fields, not constants; AngleFromXAxis reads PI, PI2 and PIH, so
    ''' reassigning them changes its results.
    ''' </summary>
    Public PI As Double = Math.PI
    Public PINeg As Double = Math.PI * -1.0
    Public PI2 As Double = Math.PI * 2
    Public PI3 As Double = Math.PI * 3.0
    Public PI2Neg As Double = Math.PI * -2
    Public PIH As Double = Math.PI / 2.0
End Module
