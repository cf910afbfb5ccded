' Holds a GIS feature set in an in-memory DataTable, where each row pairs one geometry object with
' attribute columns. It converts that set to and from shapefiles through EGIS ShapeFileLib, CAD
' entities through the Teigha/Bricscad APIs, and plain object arrays. The constructor first
' creates fixed internal columns: an auto-increment ID, the geometry, extents min/max and area.
' The readers then add attribute columns and rows through addField, addRecord and setFieldVal,
' while saveDatasetToSHP and drawObjects consume the table. The nested GisDataField keeps DBF
' length, decimal count and DBF type in each column's ExtendedProperties, so those sizes survive
' from reading to writing. Most failures are reported through TORTERIOMessaging and end as Nothing
' or False rather than as an exception to the caller.
Imports TORTERIO.TORTERIOTools
Imports Teigha
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports EGIS
Imports EGIS.ShapeFileLib
Imports Bricscad
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Partial Public Class TORTERIOGisDataset
    ''' <summary>
    ''' Geometry kind of the whole dataset. getDatasetFromSHP maps shapefile shape types onto it,
    ''' getShpTypeExternal maps it back, and createBaseStructure uses it to type the geometry
    ''' column.
    ''' </summary>
    Enum GisType
        NullShape = 0
        Point = 1
        PointArr = 2
        PolyLine = 3
        Polygon = 4
        MultiPatch = 5
        Unknown = 6
    End Enum
    ''' <summary>
    ''' Coordinate dimension. XYZ and XYM make the shapefile reader take Z or M values, and they
    ''' select the Z or M shape type when writing.
    ''' </summary>
    Enum GisSubType
        XY = 0
        XYZ = 1
        XYM = 2
    End Enum
    ''' <summary>
    ''' Describes one attribute column with its DBF sizes. It converts to a DataColumn, whose
    ''' ExtendedProperties carry length, decimal count and DBF type under the TORTERIO_Shp* keys,
    ''' and back again through getAsField.
    ''' </summary>
    Class GisDataField
        Public FieldName As String = ""
        Public FieldDataType As Type
        ''' <summary>
        ''' -1 means no size given. getAsFieldDescExternal only takes stored sizes above zero, so -1
        ''' leaves the type default in force.
        ''' </summary>
        Public FieldLength As Integer = -1
        Public FieldDecLength As Integer = -1
        ''' <summary>
        ''' Normalises sizes per .NET type. For example, a String with Length 300 or 0 becomes 254,
        ''' a Double with no sizes becomes 28 with 8 decimals, and an integer type with Length 0
        ''' becomes 14.
        ''' </summary>
        Public Sub New(Name As String, DataType As Type, Optional Length As Integer = -1, Optional DecLength As Integer = -1)
            FieldName = Name.Trim
            FieldDataType = DataType
            Select Case FieldDataType
                Case GetType(String)
                    ' Text fields are capped at 254 characters, the largest width this code gives
                    ' a DBF character field.
                    If Length <= 0 OrElse Length > 254 Then
                        FieldLength = 254
                    Else
                        FieldLength = Length
                    End If
                Case GetType(Double)
                    If Length <= 0 Then FieldLength = 28 Else FieldLength = Length
                    If DecLength <= 0 Then FieldDecLength = 8 Else FieldDecLength = DecLength
                ' All integer types share a default width of 14 and keep FieldDecLength at -1, so
                ' no decimals are exported.
                Case GetType(Short), GetType(Integer), GetType(Long), GetType(Integer)
                    If Length <= 0 Then
                        FieldLength = 14
                    Else
                        FieldLength = Length
                    End If
                ' Dates default to a stored length of 14. Because getAsFieldDescExternal prefers a
                ' stored positive length, that 14 replaces the type default of 8 used for date
                ' columns without a stored length.
                Case GetType(DateTime)
                    If Length <= 0 Then
                        FieldLength = 14
                    Else
                        FieldLength = Length
                    End If
                Case GetType(Boolean)
                    FieldLength = 1
                ' Geometry classes are accepted without sizes, so both lengths stay -1. Such
                ' columns are exported as 254-character text by getAsFieldDescExternal.
                Case GetType(TORTERIOGisGeom.GisGeomBase), GetType(TORTERIOGisGeom.GisPoint), GetType(TORTERIOGisGeom.GisPointArr), GetType(TORTERIOGisGeom.GisPolygon), GetType(TORTERIOGisGeom.GisPolyline), GetType(TORTERIOGisGeom.GisPolylineItem)
                    Exit Sub
                Case Else
                    ' Any other type, Object or Decimal for example, throws. getFields catches
                    ' this and then returns Nothing for the whole list.
                    Throw New System.Exception("Not supported (" & FieldDataType.Name & ")")
            End Select
        End Sub
        ''' <summary>
        ''' DbfFieldType.Null is a marker meaning no DBF type was fixed. At export,
        ''' getAsFieldDescExternal then derives the DBF type from the column's .NET DataType.
        ''' </summary>
        Public Function getAsDataColumn() As DataColumn
            Dim tCol As New DataColumn
            tCol.ColumnName = FieldName
            tCol.DataType = FieldDataType
            tCol.ExtendedProperties.Add("TORTERIO_ShpFieldLength", FieldLength)
            tCol.ExtendedProperties.Add("TORTERIO_ShpFieldDecLen", FieldDecLength)
            tCol.ExtendedProperties.Add("TORTERIO_ShpFieldDatatype", DbfFieldType.Null)
            Return tCol
        End Function
        ''' <summary>
        ''' Same as the instance version, but without the constructor's normalisation, so FieldLen
        ''' and FieldDecLen are stored exactly as passed. For example, -1 from createBaseStructure,
        ''' or 250 from addField, are both kept.
        ''' </summary>
        Public Shared Function getAsDataColumn(ColName As String, DataType As Type, FieldLen As Integer, FieldDecLen As Integer) As DataColumn
            Dim tCol As New DataColumn
            tCol.ColumnName = ColName
            tCol.DataType = DataType
            tCol.ExtendedProperties.Add("TORTERIO_ShpFieldLength", FieldLen)
            tCol.ExtendedProperties.Add("TORTERIO_ShpFieldDecLen", FieldDecLen)
            tCol.ExtendedProperties.Add("TORTERIO_ShpFieldDatatype", DbfFieldType.Null)
            Return tCol
        End Function
        ''' <summary>
        ''' Builds a column from a DBF descriptor read out of a shapefile and stores the original
        ''' DBF type instead of the Null marker. A later save therefore writes the same DBF type and
        ''' sizes back.
        ''' </summary>
        Public Shared Function getAsDataColumn(ByRef FieldDescExtern As DbfFieldDesc) As DataColumn
            Dim tCol As New DataColumn
            'Columnname
            tCol.ColumnName = FieldDescExtern.FieldName

            ' Numeric DBF fields become Double even when they hold whole numbers. DBF types not
            ' listed with a DataType keep the DataColumn default of String.
            Select Case FieldDescExtern.FieldType
                Case DbfFieldType.Binary
                    tCol.DataType = GetType(Object)
                Case DbfFieldType.CharacterStrings
                    tCol.DataType = GetType(String)
                Case DbfFieldType.Date
                    tCol.DataType = GetType(DateTime)
                Case DbfFieldType.FloatingPoint
                    tCol.DataType = GetType(Double)
                Case DbfFieldType.General
                    tCol.DataType = GetType(Object)
                Case DbfFieldType.Logical
                    tCol.DataType = GetType(Boolean)
                Case DbfFieldType.Null
                    tCol.DataType = GetType(Object)
                Case DbfFieldType.NumericSequence
                    tCol.DataType = GetType(Double)
                Case DbfFieldType.InternalFworkFile_Btrieve
                Case DbfFieldType.InternalFworkFile_Btrieve_Memo_DbaseIV
                Case DbfFieldType.OleObject
                Case DbfFieldType.Picture
                Case DbfFieldType.Timestamp
                Case DbfFieldType.TimestampAndQuadWordInt
                    '--> Dateityp
                Case DbfFieldType.VariableLengthTextPointer
                Case DbfFieldType.VariableLengthBinaryPointer
                Case DbfFieldType.XBaseVariableLengthTextPointer
            End Select
          
            ' Length and decimal count are kept as read, so a field declared as 10 wide with 2
            ' decimals is written again as 10 wide with 2 decimals.
            tCol.ExtendedProperties.Add("TORTERIO_ShpFieldLength", FieldDescExtern.FieldLength)
            tCol.ExtendedProperties.Add("TORTERIO_ShpFieldDecLen", FieldDescExtern.DecimalCount)
            tCol.ExtendedProperties.Add("TORTERIO_ShpFieldDatatype", FieldDescExtern.FieldType)

            Return tCol
        End Function

        ''' <summary>
        ''' Goes through getAsFieldDescExternal, so sizes come out with the type defaults filled in.
        ''' It throws for an Object column without a stored DBF type, or for a DataType the
        ''' GisDataField constructor rejects.
        ''' </summary>
        Public Shared Function getAsField(ByRef Col As DataColumn) As GisDataField
            Dim tFieldDesc As DbfFieldDesc = getAsFieldDescExternal(Col)

            Return New GisDataField(tFieldDesc.FieldName, Col.DataType, tFieldDesc.FieldLength, tFieldDesc.DecimalCount)
        End Function
        ''' <summary>
        ''' Returns the DBF descriptor used when writing. The DBF type is the stored one, or else it
        ''' is derived from DataType; stored sizes above zero then override the defaults. For
        ''' example, a String column from addField with length 50 gives CharacterStrings of width
        ''' 50, and a Double added with 24 and 8 gives NumericSequence 24.8.
        ''' </summary>
        Public Shared Function getAsFieldDescExternal(ByRef Col As DataColumn) As DbfFieldDesc
            Dim tFieldDesc As New DbfFieldDesc
            'Columnname
            tFieldDesc.FieldName = Col.ColumnName
            ' A missing property and the Null marker are handled alike. Columns created by
            ' getAsDataColumn(DbfFieldDesc) skip this branch and keep their shapefile type.
            If Col.ExtendedProperties("TORTERIO_ShpFieldDatatype") Is Nothing OrElse CInt(Col.ExtendedProperties("TORTERIO_ShpFieldDatatype")) = CInt(DbfFieldType.Null) Then
                Select Case Col.DataType
                    Case GetType(Object)
                        ' A generic Object column can only be written if it came from a shapefile
                        ' with a stored DBF type. Otherwise getDbfFieldDescriptionsExternal logs
                        ' the exception and leaves the column out.
                        Throw New System.Exception("Not supported (Object)")
                    Case GetType(DateTime)
                        tFieldDesc.FieldType = DbfFieldType.Date
                        tFieldDesc.FieldLength = 8
                    Case GetType(Short), GetType(Integer), GetType(Long)
                        tFieldDesc.FieldType = DbfFieldType.NumericSequence
                        tFieldDesc.FieldLength = 14
                    Case GetType(Double)
                        tFieldDesc.FieldType = DbfFieldType.NumericSequence
                        tFieldDesc.FieldLength = 28
                        tFieldDesc.DecimalCount = 8
                    Case GetType(Boolean)
                        tFieldDesc.FieldType = DbfFieldType.Logical
                        tFieldDesc.FieldLength = 1
                    Case GetType(String)
                        tFieldDesc.FieldType = DbfFieldType.CharacterStrings
                        tFieldDesc.FieldLength = 254
                    ' Covers every other type, including the geometry-typed extents columns. These
                    ' are written as 254-character text, and getValueConvToExternal fills them
                    ' through ToString.
                    Case Else
                        tFieldDesc.FieldType = DbfFieldType.CharacterStrings
                        tFieldDesc.FieldLength = 254
                End Select
            Else
                tFieldDesc.FieldType = CType(CInt(Col.ExtendedProperties("TORTERIO_ShpFieldDatatype")), DbfFieldType)
            End If

            'Fieldlength
            Dim tVal As Integer = CInt(Val(Col.ExtendedProperties("TORTERIO_ShpFieldLength")))
            If tVal > 0 Then tFieldDesc.FieldLength = tVal
            'DecimalCount
            Dim tValDecLen As Integer = CInt(Val(Col.ExtendedProperties("TORTERIO_ShpFieldDecLen")))
            If tValDecLen > 0 Then tFieldDesc.DecimalCount = tValDecLen


            Return tFieldDesc
        End Function

        ''' <summary>
        ''' Turns one cell into the text the shapefile writer expects for its DBF type. Empty
        ''' internal cells whose names carry FieldNameGlobalPrefix are first filled from the row's
        ''' geometry: extents min/max from a point or a bounding box, and area from a polygon.
        ''' </summary>
        Public Shared Function getValueConvToExternal(ByRef FieldDescExtern As DbfFieldDesc, Value As Object, ByRef SourceRow As DataRow) As String
            Dim tValExtern As String = ""
            Dim tVal As Object = Value
            'ShapefileFields mit Null im DataRow?
            If (tVal Is Nothing OrElse IsDBNull(tVal)) AndAlso FieldDescExtern.FieldName.StartsWith(FieldNameGlobalPrefix) Then
                ' Needs the row's geometry cell. If that cell is empty, the cast throws, and the
                ' save loop then leaves the row out.
                Dim tGeom As TORTERIOGisGeom.GisGeomBase = CType(SourceRow.Item(FieldName_GeomObj), TORTERIOGisGeom.GisGeomBase)
                Select Case FieldDescExtern.FieldName
                    Case FieldName_GeomExtentsMin
                        ' For a point, the minimum and the maximum extent are both the point
                        ' itself.
                        Select Case tGeom.GetType
                            Case GetType(TORTERIOGisGeom.GisPoint)
                                tVal = CType(tGeom, TORTERIOGisGeom.GisPoint).getAsPoint2D
                            Case GetType(TORTERIOGisGeom.GisPolyline)
                                tVal = CType(tGeom, TORTERIOGisGeom.GisPolyline).Extents2D.MinPoint
                            Case GetType(TORTERIOGisGeom.GisPolygon)
                                tVal = CType(tGeom, TORTERIOGisGeom.GisPolygon).Extents2D.MinPoint
                        End Select
                    Case FieldName_GeomExtentsMax
                        Select Case tGeom.GetType
                            Case GetType(TORTERIOGisGeom.GisPoint)
                                tVal = CType(tGeom, TORTERIOGisGeom.GisPoint).getAsPoint2D
                            Case GetType(TORTERIOGisGeom.GisPolyline)
                                tVal = CType(tGeom, TORTERIOGisGeom.GisPolyline).Extents2D.MaxPoint
                            Case GetType(TORTERIOGisGeom.GisPolygon)
                                tVal = CType(tGeom, TORTERIOGisGeom.GisPolygon).Extents2D.MaxPoint
                        End Select
                    Case FieldName_GeomArea
                        ' Points and polylines have no area, so their area cell stays DBNull and
                        ' is written as an empty string.
                        Select Case tGeom.GetType
                            Case GetType(TORTERIOGisGeom.GisPoint)
                            Case GetType(TORTERIOGisGeom.GisPolyline)
                            Case GetType(TORTERIOGisGeom.GisPolygon)
                                tVal = CType(tGeom, TORTERIOGisGeom.GisPolygon).Area
                        End Select
                End Select
            End If

            ' DBNull.ToString is empty, so empty cells, including any not computed above, produce
            ' an empty string without entering the conversion.
            If Not String.IsNullOrEmpty(tVal.ToString) Then
                Try
                    ' Decimal commas become points, so 3,5 from a comma-decimal culture is written
                    ' as 3.5. Dates are parsed with the current culture and written as yyyyMMdd.
                    ' DBF types without a branch here produce an empty string.
                    Select Case FieldDescExtern.FieldType
                        Case DbfFieldType.Binary
                            tValExtern = tVal.ToString
                        Case DbfFieldType.CharacterStrings
                            tValExtern = tVal.ToString
                        Case DbfFieldType.Date
                            tValExtern = DateTime.Parse(tVal.ToString).ToString("yyyyMMdd")
                        Case DbfFieldType.FloatingPoint
                            tValExtern = tVal.ToString.Replace(",", ".")
                        Case DbfFieldType.General
                            tValExtern = tVal.ToString
                        Case DbfFieldType.Logical
                            ' Boolean.Parse only reads True or False text. Any other text, such as
                            ' Y, ends in the Catch below and is written unconverted.
                            tValExtern = Boolean.Parse(tVal.ToString).ToString
                        Case DbfFieldType.Null
                            tValExtern = ""
                        Case DbfFieldType.NumericSequence
                            tValExtern = tVal.ToString.Replace(",", ".")
                        Case DbfFieldType.InternalFworkFile_Btrieve
                        Case DbfFieldType.InternalFworkFile_Btrieve_Memo_DbaseIV
                        Case DbfFieldType.OleObject
                        Case DbfFieldType.Picture
                        Case DbfFieldType.Timestamp
                        Case DbfFieldType.TimestampAndQuadWordInt
                            '--> Dateityp
                        Case DbfFieldType.VariableLengthTextPointer
                        Case DbfFieldType.VariableLengthBinaryPointer
                        Case DbfFieldType.XBaseVariableLengthTextPointer
                    End Select
                Catch ex As Exception
                    ' On a parse failure the raw value is written instead, so one bad cell does
                    ' not stop the record.
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Parsing value failed (" & CStr(Value) & " .. " & FieldDescExtern.FieldType.GetType.Name & ")")
                    tValExtern = CStr(Value)
                End Try
            End If

            Return tValExtern
        End Function

    End Class

    ''' <summary>
    ''' Replacement last characters for shortened column names, 35 of them. renameColumnNamesTo10
    ''' tries them after two characters taken from the name itself.
    ''' </summary>
    Private Const ColnameChars As String = "123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ"
    ''' <summary>
    ''' Backing store for all rows and columns. Rows and Count read it directly, so callers see and
    ''' change the live table.
    ''' </summary>
    Private pDataTable As DataTable
    ''' <summary>
    ''' Number of columns created by createBaseStructure. Attribute columns added later come after
    ''' these indexes.
    ''' </summary>
    Private pDataTable_internalFieldsCount As Integer = 0
    Private pName As String = ""
    Private pGisType As GisType = GisType.NullShape
    Private pGisSubType As GisSubType = GisSubType.XY
    ''' <summary>
    ''' Projection text read from the .prj beside a shapefile. It stays empty when there is no .prj
    ''' or when the dataset was built in code.
    ''' </summary>
    Private pPrjContent As String = ""


    ''' <summary>
    ''' The table name follows Name. The internal columns must exist before any addField or
    ''' addRecord call, which is why createBaseStructure runs here.
    ''' </summary>
    Public Sub New(Name As String, GisType As GisType, GisSubType As GisSubType)
        pDataTable = New DataTable
        pDataTable.TableName = Name
        pName = Name
        pGisType = GisType
        pGisSubType = GisSubType
        Call createBaseStructure()
    End Sub
    Public Property Name As String
        Get
            Return pName
        End Get
        Set(value As String)
            pName = value
            ' Keeps the DataTable name in step with Name.
            If pDataTable IsNot Nothing Then pDataTable.TableName = value
        End Set
    End Property
    Public ReadOnly Property Count As Integer
        Get
            Dim tVal As Integer = 0
            If pDataTable IsNot Nothing Then tVal = pDataTable.Rows.Count
            Return tVal
        End Get
    End Property
    ''' <summary>
    ''' Returns the live collection, not a copy. Adding or removing through it changes the dataset.
    ''' </summary>
    Public ReadOnly Property Rows As DataRowCollection
        Get
            Dim tVal As DataRowCollection = Nothing
            If pDataTable IsNot Nothing Then tVal = pDataTable.Rows
            Return tVal
        End Get
    End Property
    Public ReadOnly Property GisGeomType As GisType
        Get
            Return pGisType
        End Get
    End Property
    Public ReadOnly Property PrjContent As String
        Get
            Return pPrjContent
        End Get
    End Property

    ''' <summary>
    ''' Builds the fixed internal columns in this order: ID, geometry, extents min, extents max,
    ''' area.
    ''' </summary>
    Private Sub createBaseStructure()
        '--> Join-ID
        Dim tCol = New DataColumn(FieldName_GeomID, GetType(Integer))
        ' Gives each new row a sequential ID starting at 1, so the first row added gets 1 and the
        ' second gets 2.
        tCol.AutoIncrement = True
        tCol.AutoIncrementSeed = 1
        tCol.AutoIncrementStep = 1
        pDataTable.Columns.Add(tCol)
        '--> Geometry
        Select Case pGisType
            Case GisType.Point
                pDataTable.Columns.Add(GisDataField.getAsDataColumn(FieldName_GeomObj, GetType(TORTERIOGisGeom.GisPoint), -1, -1))
            Case GisType.PointArr
                pDataTable.Columns.Add(GisDataField.getAsDataColumn(FieldName_GeomObj, GetType(TORTERIOGisGeom.GisPointArr), -1, -1))
            Case GisType.PolyLine
                pDataTable.Columns.Add(GisDataField.getAsDataColumn(FieldName_GeomObj, GetType(TORTERIOGisGeom.GisPolyline), -1, -1))
            Case GisType.Polygon
                pDataTable.Columns.Add(GisDataField.getAsDataColumn(FieldName_GeomObj, GetType(TORTERIOGisGeom.GisPolygon), -1, -1))
            Case GisType.MultiPatch
            Case GisType.NullShape
            Case GisType.Unknown
        End Select
        '--> reduced Datasets
        pDataTable.Columns.Add(GisDataField.getAsDataColumn(FieldName_GeomExtentsMin, GetType(TORTERIOGisGeom.GisPoint), -1, -1))
        pDataTable.Columns.Add(GisDataField.getAsDataColumn(FieldName_GeomExtentsMax, GetType(TORTERIOGisGeom.GisPoint), -1, -1))
        pDataTable.Columns.Add(GisDataField.getAsDataColumn(FieldName_GeomArea, GetType(Double), -1, -1))
        '--> number of internal cols.
        pDataTable_internalFieldsCount = pDataTable.Columns.Count

    End Sub
    ''' <summary>
    ''' Reads a shapefile together with its .dbf and .prj into a new dataset. Each step runs only
    ''' while tSuccess holds. Structure comes first: the shape type, the dataset and the DBF
    ''' columns. Records follow unless StructureOnly is set. Both readers are always closed in
    ''' Finally, and any failure returns Nothing.
    ''' </summary>
    Public Shared Function getDatasetFromSHP(FileName As String, Optional StructureOnly As Boolean = False) As TORTERIOGisDataset
        Dim tDataset As TORTERIOGisDataset = Nothing        

        Dim tSuccess As Boolean = True

        Dim tShpName As String = ""
        Dim tGisType As GisType
        Dim tGisSubType As GisSubType
        Dim tShpReader As EGIS.ShapeFileLib.ShapeFile = Nothing
        Dim tDbfReader As EGIS.ShapeFileLib.DbfReader = Nothing
        Try
            '--------------------------------------------------------------------------------------------
            '--------------------------------------------------------------------------------------------
            '-->> ShapeFile
            '--------------------------------------------------------------------------------------------
            If tSuccess Then
                ' A shared setting on the ShapeFile class, so it applies to every shapefile opened
                ' afterwards in the process.
                EGIS.ShapeFileLib.ShapeFile.MapFilesInMemory = True
                tShpReader = New EGIS.ShapeFileLib.ShapeFile(FileName)
                tSuccess = tShpReader IsNot Nothing
            End If
            '--------------------------------------------------------------------------------------------
            '-->> Table anlegen
            '--------------------------------------------------------------------------------------------
            If tSuccess Then
                tShpName = IO.Path.GetFileNameWithoutExtension(FileName)
                tGisType = GisType.NullShape
                tGisSubType = GisSubType.XY
                ' Maps the file's shape type to GisType and GisSubType. PolygonZ is read as a
                ' plain polygon with subtype XY, so only X and Y are taken. Any shape type not
                ' listed here ends the read with a message.
                Select Case tShpReader.ShapeType
                    Case EGIS.ShapeFileLib.ShapeType.Null
                        tGisType = GisType.NullShape
                    Case EGIS.ShapeFileLib.ShapeType.MultiPoint
                        tGisType = GisType.PointArr
                    Case EGIS.ShapeFileLib.ShapeType.MultiPointZ
                        tGisType = GisType.PointArr
                        tGisSubType = GisSubType.XYZ
                    Case EGIS.ShapeFileLib.ShapeType.Point
                        tGisType = GisType.Point
                    Case EGIS.ShapeFileLib.ShapeType.PointZ
                        tGisType = GisType.Point
                        tGisSubType = GisSubType.XYZ
                    Case EGIS.ShapeFileLib.ShapeType.PointM
                        tGisType = GisType.Point
                        tGisSubType = GisSubType.XYM
                    Case EGIS.ShapeFileLib.ShapeType.PolyLine
                        tGisType = GisType.PolyLine
                    Case EGIS.ShapeFileLib.ShapeType.PolyLineM
                        tGisType = GisType.PolyLine
                        tGisSubType = GisSubType.XYM
                    Case EGIS.ShapeFileLib.ShapeType.PolyLineZ
                        tGisType = GisType.PolyLine
                        tGisSubType = GisSubType.XYZ
                    Case EGIS.ShapeFileLib.ShapeType.Polygon
                        tGisType = GisType.Polygon
                    Case EGIS.ShapeFileLib.ShapeType.PolygonZ
                        tGisType = GisType.Polygon
                    Case Else
                        TORTERIOMessaging.MessageAdd2("Unknown Fieldtype ..." & tShpReader.ShapeType.ToString & " (" & FileName & ")")
                        tSuccess = False
                End Select
            End If

            '--------------------------------------------------------------------------------------------
            '-->> Create Table
            '--------------------------------------------------------------------------------------------
            If tSuccess Then
                tDataset = New TORTERIOGisDataset(tShpName, tGisType, tGisSubType)
            End If

            '--------------------------------------------------------------------------------------------
            '-->> Datenspeicher ziehen
            '--------------------------------------------------------------------------------------------
            If tSuccess Then
                ' The .dbf with the same base name supplies the attribute columns. They come after
                ' the internal columns, and a name that already exists is only hinted and skipped.
                Dim tDbfFilename As String = IO.Path.ChangeExtension(FileName, ".dbf")
                tDbfReader = New EGIS.ShapeFileLib.DbfReader(tDbfFilename)
                'Spaltenbezeichnungen erzeugen
                For Each tFieldDesc As EGIS.ShapeFileLib.DbfFieldDesc In tDbfReader.DbfRecordHeader.GetFieldDescriptions
                    tDataset.addField(tFieldDesc)
                Next
            End If

            '--------------------------------------------------------------------------------------------
            '-->> Read Projection-File
            '--------------------------------------------------------------------------------------------
            If tSuccess Then
                'Projectionsfile
                Dim tPrjFilename As String = IO.Path.ChangeExtension(FileName, ".prj")
                ' The projection text is kept as read. saveDatasetToSHP only writes a .prj from
                ' its PRJFileContent argument.
                If FileIO.FileSystem.FileExists(tPrjFilename) Then
                    tDataset.pPrjContent = My.Computer.FileSystem.ReadAllText(tPrjFilename)

                Else
                    tDataset.pPrjContent = ""
                End If
            End If
            '-->set read to -> Read Values
            If tSuccess AndAlso Not StructureOnly Then
                'Allege Records in Datentab. eintragen
                Dim tEnum As EGIS.ShapeFileLib.ShapeFileEnumerator = tShpReader.GetShapeFileEnumerator

                ' The field names come in the same order as the values of GetFields, so addRecord
                ' can pair them by index.
                Dim tFieldnames As String() = tDbfReader.GetFieldNames

                ' The same index i is used for the .shp shape and the .dbf row, so the two files
                ' are paired by position.
                For i As Integer = 0 To tShpReader.RecordCount - 1
                    'Attribute
                    Dim tAtt() As Object = tDbfReader.GetFields(i)
                    'Record einfügen
                    Dim tRow As DataRow = tDataset.addRecord(tFieldnames, tAtt)
                    '--> geom (plus reduced Values)
                    Dim tGeomShp As System.Collections.ObjectModel.ReadOnlyCollection(Of EGIS.ShapeFileLib.PointD()) = tShpReader.GetShapeDataD(i)
                    Select Case tGisType
                        Case GisType.Point
                            If tGisSubType = GisSubType.XYZ Then
                                ' Z data comes as one Single array per part. A point has one part
                                ' with one point, so (0)(0) is its Z.
                                Dim tZValue As Double = tShpReader.GetShapeZData(i)(0)(0)
                                tRow(FieldName_GeomObj) = New TORTERIOGisGeom.GisPoint(tGeomShp(0)(0), tZValue, True)
                            ElseIf tGisSubType = GisSubType.XYM Then
                                Dim tMValue As Double = tShpReader.GetShapeMDataD(i)(0)(0)
                                tRow(FieldName_GeomObj) = New TORTERIOGisGeom.GisPoint(tGeomShp(0)(0), tMValue, False)
                            Else
                                tRow(FieldName_GeomObj) = New TORTERIOGisGeom.GisPoint(tGeomShp(0)(0))
                            End If
                        Case GisType.PointArr
                            If tGisSubType = GisSubType.XYZ Then
                                Dim tZValues As Single() = tShpReader.GetShapeZData(i)(0)
                                ' GetUpperBound gives length minus one, so the Double array
                                ' matches in size. For example, three Z values give upper bound 2
                                ' and a three-element array. Array.Copy widens each Single to
                                ' Double.
                                Dim tZValuesDbl As Double() = New Double(tZValues.GetUpperBound(0)) {}
                                Array.Copy(tZValues, tZValuesDbl, tZValues.Length)
                                tRow(FieldName_GeomObj) = New TORTERIOGisGeom.GisPointArr(tGeomShp(0), tZValuesDbl, True)
                            ElseIf tGisSubType = GisSubType.XYM Then
                                Dim tMValues As Double() = tShpReader.GetShapeMDataD(i)(0)
                                tRow(FieldName_GeomObj) = New TORTERIOGisGeom.GisPointArr(tGeomShp(0), tMValues, False)
                            Else
                                tRow(FieldName_GeomObj) = New TORTERIOGisGeom.GisPointArr(tGeomShp(0))
                            End If
                        ' A polyline keeps all its parts. No area is stored here, so the area cell
                        ' stays empty.
                        Case GisType.PolyLine
                            Dim tValue As TORTERIOGisGeom.GisPolyline = New TORTERIOGisGeom.GisPolyline(tGeomShp)
                            tRow(FieldName_GeomObj) = tValue
                        Case GisType.Polygon
                            Dim tValue As TORTERIOGisGeom.GisPolygon = New TORTERIOGisGeom.GisPolygon(tGeomShp)
                            tRow(FieldName_GeomObj) = tValue
                            '--> reduced
                            tRow(FieldName_GeomArea) = tValue.Area
                        Case GisType.MultiPatch
                        Case GisType.NullShape
                    End Select
                Next
            End If


        Catch ex As Exception
            ' Any exception, from opening the files to the last record, makes the result Nothing.
            TORTERIOMessaging.MessageAdd2(Exception_UnknownError, ex)
            tSuccess = False
        Finally
            If tDbfReader IsNot Nothing Then
                tDbfReader.Close()
                tDbfReader.Dispose()
            End If
            If tShpReader IsNot Nothing Then
                tShpReader.Close()
                tShpReader.Dispose()
            End If
        End Try

        ' A dataset built before the failure is dropped, so callers never get a half-filled table.
        If Not tSuccess AndAlso tDataset IsNot Nothing Then tDataset = Nothing

        Return tDataset
    End Function
    ''' <summary>
    ''' Builds a dataset from drawing entities chosen by geometry type, layer names and optional
    ''' manual selection. The subtype is always XY and the name is empty. The transaction is only
    ''' used for reading and is disposed without Commit.
    ''' </summary>
    Public Shared Function getDatasetFromCAD(ByRef AcadDoc As Document, LayerNames As String, BlockNames As String, SelMessage As String, SelManual As Boolean, GeomType As GisType, ExportCadProperties As Boolean, ExportAttValues As Boolean, ExportBlRefTextContent As Boolean) As TORTERIOGisDataset
        Dim tDataset As New TORTERIOGisDataset("", GeomType, GisSubType.XY)

        Dim tTrAct As Transaction = Nothing
        Dim tObjIDSel As ObjectIdCollection        
        Try
            tTrAct = AcadDoc.Database.TransactionManager.StartTransaction

            tObjIDSel = Nothing
            Select Case GeomType
                Case GisType.Point
                    '--> Punkte erzeugen
                    
                    Dim tSelSet As SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, TORTERIOGisGlobals.CadGeomType_POINTSelectionStr, LayerNames, True, SelManual, SelMessage)
                    ' Points are chosen through a selection set filtered by the point selection
                    ' string and the layer names.
                    If tSelSet IsNot Nothing Then tObjIDSel = New ObjectIdCollection(tSelSet.GetObjectIds)
                Case GisType.PolyLine
                    '--> Polylinien erzeugen                    
                    tObjIDSel = TORTERIOAcadConn.TORTERIOAcTools.selectMultipleCurves(tTrAct, AcadDoc, SelMessage, LayerNames, True, OpenMode.ForRead, False, False, SelManual, False)

                Case GisType.Polygon
                    '--> Polygone
                    tObjIDSel = TORTERIOAcadConn.TORTERIOAcTools.selectMultipleCurves(tTrAct, AcadDoc, SelMessage, LayerNames, True, OpenMode.ForRead, True, False, SelManual, False)

                ' For other types tObjIDSel stays Nothing, so the no-objects message below also
                ' appears.
                Case Else
                    TORTERIOMessaging.MessageAdd2("Not supported (" & GeomType.GetType.Name & ")")
            End Select

            If tObjIDSel IsNot Nothing AndAlso tObjIDSel.Count > 0 Then
                '--> Export Objects
                For Each tID As ObjectId In tObjIDSel
                    If tID.IsValid AndAlso Not tID.IsErased Then
                        ' Layer properties are always exported here. The returned row is ignored,
                        ' so entities that fail the type or closed check are left out without a
                        ' message.
                        tDataset.addRecord(tTrAct, tID, ExportCadProperties, True, ExportAttValues, ExportBlRefTextContent)
                    End If
                Next
            Else
                TORTERIOMessaging.MessageAdd2(Exception_GeomExportSelection_noObjectsFound)
            End If

        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2(Exception_UnknownError, ex)
            tDataset = Nothing
        Finally
            If tTrAct IsNot Nothing Then
                tTrAct.Dispose()
                tTrAct = Nothing
            End If
        End Try
        Return tDataset
    End Function
    ''' <summary>
    ''' Builds a point dataset from rows of objects. Elements 0 to 2 are the X, Y and Z of the
    ''' point, element 2 is also stored as HOEHE, and elements 3 to 11 fill the nine text fields.
    ''' Every row needs at least 12 elements; a shorter one throws, and the whole result becomes
    ''' Nothing.
    ''' </summary>
    Public Shared Function getDatasetFromArr_HMapPnt(ShpName As String, GeomType As GisType, HMapPntArr As List(Of Object())) As TORTERIOGisDataset
        Dim tDataset As New TORTERIOGisDataset(ShpName, GeomType, GisSubType.XY)
        Try
            ' The fields are created in advance with fixed widths, so setFieldVal finds them and
            ' does not create columns from the value types.
            tDataset.addField("HOEHE", GetType(Double), 24, 8)
            tDataset.addField("PNR", GetType(String), 50)
            tDataset.addField("KGNR", GetType(String), 5)
            tDataset.addField("SYMBNAME", GetType(String), 50)
            tDataset.addField("SYMBGROUP", GetType(String), 50)
            tDataset.addField("LAYER", GetType(String), 250)
            tDataset.addField("DKM_IND", GetType(String), 50)
            tDataset.addField("DKM_VHW", GetType(String), 250)
            tDataset.addField("CODE", GetType(String), 50)
            tDataset.addField("LCODE", GetType(String), 50)

            '--> read values
            For Each tRow As Object() In HMapPntArr
                '--> "Point"
                Dim tGeom As TORTERIOGisGeom.GisPoint = New TORTERIOGisGeom.GisPoint(New Teigha.Geometry.Point3d(Val(tRow(0)), Val(tRow(1)), Val(tRow(2))))
                ' Rows are built and added here directly, without addRecord. For HOEHE, the comma
                ' is replaced before Val, so "12,5" gives 12.5; Val stops at the first character
                ' it cannot read, so without the replacement it would give 12.
                Dim tDataRow As DataRow = tDataset.pDataTable.NewRow
                tDataRow(FieldName_GeomObj) = tGeom

                '--> get values
                'HOEHE
                If tRow(2) IsNot Nothing Then tDataset.setFieldVal(tDataRow, "HOEHE", Val(tRow(2).ToString.Replace(",", ".")))
                'PNR
                If tRow(3) IsNot Nothing Then tDataset.setFieldVal(tDataRow, "PNR", tRow(3).ToString)
                'KGNR
                If tRow(4) IsNot Nothing Then tDataset.setFieldVal(tDataRow, "KGNR", tRow(4).ToString)
                'SYMBNAME
                If tRow(5) IsNot Nothing Then tDataset.setFieldVal(tDataRow, "SYMBNAME", tRow(5).ToString)
                'SYMBGROUP
                If tRow(6) IsNot Nothing Then tDataset.setFieldVal(tDataRow, "SYMBGROUP", tRow(6).ToString)
                'LAYER
                If tRow(7) IsNot Nothing Then tDataset.setFieldVal(tDataRow, "LAYER", tRow(7).ToString)
                'DKM_IND
                If tRow(8) IsNot Nothing Then tDataset.setFieldVal(tDataRow, "DKM_IND", tRow(8).ToString)
                'DKM_VHW
                If tRow(9) IsNot Nothing Then tDataset.setFieldVal(tDataRow, "DKM_VHW", tRow(9).ToString)
                'CODE
                If tRow(10) IsNot Nothing Then tDataset.setFieldVal(tDataRow, "CODE", tRow(10).ToString)
                'LCODE
                If tRow(11) IsNot Nothing Then tDataset.setFieldVal(tDataRow, "LCODE", tRow(11).ToString)

                '--> add record to dataset
                tDataset.pDataTable.Rows.Add(tDataRow)
            Next

        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2(Exception_UnknownError, ex)
            tDataset = Nothing
        End Try

        Return tDataset
    End Function

    ''' <summary>
    ''' Writes the dataset as a shapefile. Hidden columns are removed, companion files are deleted
    ''' when OverWrite is set, an existing .shp stops the save, and then the records and the .prj
    ''' are written. With no rows, the result is False if sendErrMsgIfNoRecords is set and True
    ''' otherwise, and no file is written in either case.
    ''' </summary>
    Public Function saveDatasetToSHP(FileName As String, OverWrite As Boolean, ExportInternalColumns As Boolean, sendErrMsgIfNoRecords As Boolean, Optional reduceColnamesTo10 As Boolean = True, Optional PRJFileContent As String = "") As Boolean
        Dim tSuccess As Boolean = True
        Dim tValidData As Boolean = True
        If tValidData Then
            If pDataTable Is Nothing OrElse Not pDataTable.Rows.Count > 0 Then
                If sendErrMsgIfNoRecords Then
                    TORTERIOMessaging.MessageAdd2(Exception_DataTable_NoValidData)
                    tValidData = False
                    tSuccess = False
                Else
                    tValidData = False
                    tSuccess = True
                End If
            End If
        End If

        '--> remove hidden columns
        If tValidData Then
            ' The loop runs backwards so that removing a column does not shift indexes still to be
            ' visited. Columns marked hidden by addField are removed from the dataset permanently,
            ' not just from this file.
            For i As Integer = pDataTable.Columns.Count - 1 To 0 Step -1
                Dim tCol As DataColumn = pDataTable.Columns(i)
                If tCol.Prefix = "isHidden" Then pDataTable.Columns.Remove(tCol)
            Next
        End If

        '-->> delete files from HDD
        If tValidData Then
            ' Deletes the .shp and every companion file with the same base name. The first delete
            ' that fails stops the rest and aborts the save.
            If OverWrite Then
                Try
                    If IO.File.Exists(FileName) Then IO.File.Delete(FileName)
                    If IO.File.Exists(IO.Path.ChangeExtension(FileName, ".DBF")) Then IO.File.Delete(IO.Path.ChangeExtension(FileName, ".DBF"))
                    If IO.File.Exists(IO.Path.ChangeExtension(FileName, ".SHX")) Then IO.File.Delete(IO.Path.ChangeExtension(FileName, ".SHX"))
                    If IO.File.Exists(IO.Path.ChangeExtension(FileName, ".IDX")) Then IO.File.Delete(IO.Path.ChangeExtension(FileName, ".IDX"))
                    If IO.File.Exists(IO.Path.ChangeExtension(FileName, ".PRJ")) Then IO.File.Delete(IO.Path.ChangeExtension(FileName, ".PRJ"))
                    If IO.File.Exists(IO.Path.ChangeExtension(FileName, ".SBX")) Then IO.File.Delete(IO.Path.ChangeExtension(FileName, ".SBX"))
                    If IO.File.Exists(IO.Path.ChangeExtension(FileName, ".CPG")) Then IO.File.Delete(IO.Path.ChangeExtension(FileName, ".CPG"))
                    If IO.File.Exists(IO.Path.ChangeExtension(FileName, ".XML")) Then IO.File.Delete(IO.Path.ChangeExtension(FileName, ".XML"))
                    ' ChangeExtension replaces only the last extension, so roads.shp becomes
                    ' roads.SHP.XML here.
                    If IO.File.Exists(IO.Path.ChangeExtension(FileName, ".SHP.XML")) Then IO.File.Delete(IO.Path.ChangeExtension(FileName, ".SHP.XML"))
                    If IO.File.Exists(IO.Path.ChangeExtension(FileName, ".QIX")) Then IO.File.Delete(IO.Path.ChangeExtension(FileName, ".QIX"))
                    If IO.File.Exists(IO.Path.ChangeExtension(FileName, ".AIH")) Then IO.File.Delete(IO.Path.ChangeExtension(FileName, ".AIH"))
                    If IO.File.Exists(IO.Path.ChangeExtension(FileName, ".AIN")) Then IO.File.Delete(IO.Path.ChangeExtension(FileName, ".AIN"))
                Catch ex As Exception
                    TORTERIOMessaging.MessageAdd2("File could not be deleted (" & FileName & ")")
                    tValidData = False
                    tSuccess = False
                End Try
            End If
        End If
        '-->check if File exists
        If tValidData Then
            ' Without OverWrite, an existing .shp stops the save. Only the .shp is checked; other
            ' companion files are not.
            If IO.File.Exists(FileName) Then
                TORTERIOMessaging.MessageAdd2("File already exists (" & FileName & ")")
                tValidData = False
                tSuccess = False
            End If
        End If
        If tValidData Then
            Dim tShpWriter As EGIS.ShapeFileLib.ShapeFileWriter = Nothing
            Try
                'shp erzeugen
                Dim tFieldDescs As EGIS.ShapeFileLib.DbfFieldDesc() = getDbfFieldDescriptionsExternal(ExportInternalColumns, reduceColnamesTo10, FieldName_maxLen)
                ' The writer is created from the folder and base name, so the path's extension
                ' does not matter. The shape type comes from getShpTypeExternal.
                tShpWriter = EGIS.ShapeFileLib.ShapeFileWriter.CreateWriter(IO.Path.GetDirectoryName(FileName), IO.Path.GetFileNameWithoutExtension(FileName), getShpTypeExternal, tFieldDescs)
                '--> Write Datasets
                For Each tRow As DataRow In pDataTable.Rows
                    ' A row whose geometry or values fail is left out of the file and reported, the
                    ' loop goes on, and the save returns False.
                    Try
                        '-> Geom as Extern Struc
                        Dim tGeom As TORTERIOGisGeom.GisGeomBase = CType(tRow(FieldName_GeomObj), TORTERIOGisGeom.GisGeomBase)
                        ' Values come in the same order as tFieldDescs, the field list the writer
                        ' was created with.
                        Dim tValExtern() As String = getDbfValuesExternal(tRow, tFieldDescs)

                        ' This is an exact type match, so only GisPoint uses the point overload
                        ' with a count of 1. Every other geometry goes through its second external
                        ' structure.
                        If tGeom.GetType.Equals(GetType(TORTERIOGisGeom.GisPoint)) Then
                            '-->Points
                            tShpWriter.AddRecord(tGeom.getGeomAsExternalStructure1, 1, tValExtern)
                        Else
                            tShpWriter.AddRecord(tGeom.getGeomAsExternalStructure2, tValExtern)
                        End If
                    Catch ex As Exception
                        TORTERIOMessaging.MessageAdd2("Error writing record", ex)
                        tSuccess = False
                    End Try
                Next
                '->write projetion data
                'Projectionsfile
                createPrjFile(FileName, PRJFileContent)
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2(Exception_UnknownError, ex)
                tValidData = False
                tSuccess = False
            Finally
                ' The writer is closed and disposed even after an error, so the output files are
                ' released.
                If tShpWriter IsNot Nothing Then
                    tShpWriter.Close()
                    tShpWriter.Dispose()
                    tShpWriter = Nothing
                End If
            End Try
        End If

        Return tSuccess
    End Function
    ''' <summary>
    ''' Writes the .prj next to the shapefile, with the .shp suffix removed whatever its case. For
    ''' example, roads.SHP gives roads.prj in the same folder. Only text starting with PROJCS[ is
    ''' written, so empty or other content produces no file.
    ''' </summary>
    Private Sub createPrjFile(ShpFilename As String, PrjFileContent As String)
        '--> Read External Projection-File
        'only 'real' Projections (TopDownloader "hacks" PROJCS  ... .shp)
        If Not String.IsNullOrEmpty(PrjFileContent) AndAlso PrjFileContent.StartsWith("PROJCS[") Then
            Dim tPrjFull As String = ""
            Dim tShpPath As String = My.Computer.FileSystem.GetFileInfo(ShpFilename).DirectoryName
            Dim tPrjName As String = My.Computer.FileSystem.GetFileInfo(ShpFilename).Name
            If tPrjName.ToUpper.EndsWith(".SHP") Then
                tPrjName = Left(tPrjName, tPrjName.Length - 4)
            End If
            tPrjName = tPrjName & ".prj"
            tPrjFull = My.Computer.FileSystem.CombinePath(tShpPath, tPrjName)
            'Gis: SF_GK3_EXa.prj
            Dim tPrjString As String = PrjFileContent.Replace(vbCr, "").Replace(vbLf, "") & vbCrLf
            Try
                My.Computer.FileSystem.WriteAllText(tPrjFull, tPrjString, False, System.Text.Encoding.UTF8)
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Error writing PRJ-File ('" & tPrjFull & "')", ex)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Maps the dataset's type and subtype to the writer's shape type. PointArr or Polygon with
    ''' XYM, and MultiPatch, NullShape or Unknown, leave tVal at the enum's default value.
    ''' </summary>
    Private Function getShpTypeExternal() As EGIS.ShapeFileLib.ShapeType
        Dim tVal As EGIS.ShapeFileLib.ShapeType
        Select Case pGisType
            Case GisType.Point
                Select Case pGisSubType
                    Case GisSubType.XY
                        tVal = EGIS.ShapeFileLib.ShapeType.Point
                    Case GisSubType.XYM
                        tVal = EGIS.ShapeFileLib.ShapeType.PointM
                    Case GisSubType.XYZ
                        tVal = EGIS.ShapeFileLib.ShapeType.PointZ
                End Select
            Case GisType.PointArr
                Select Case pGisSubType
                    Case GisSubType.XY
                        tVal = EGIS.ShapeFileLib.ShapeType.MultiPoint
                    Case GisSubType.XYM
                    Case GisSubType.XYZ
                        tVal = EGIS.ShapeFileLib.ShapeType.MultiPointZ
                End Select
            Case GisType.PolyLine
                Select Case pGisSubType
                    Case GisSubType.XY
                        tVal = EGIS.ShapeFileLib.ShapeType.PolyLine
                    Case GisSubType.XYM
                        tVal = EGIS.ShapeFileLib.ShapeType.PolyLineM
                    Case GisSubType.XYZ
                        tVal = EGIS.ShapeFileLib.ShapeType.PolyLineZ
                End Select
            Case GisType.Polygon
                Select Case pGisSubType
                    Case GisSubType.XY
                        tVal = EGIS.ShapeFileLib.ShapeType.Polygon
                    Case GisSubType.XYM
                    Case GisSubType.XYZ
                        tVal = EGIS.ShapeFileLib.ShapeType.PolygonZ
                End Select
            Case GisType.MultiPatch
            Case GisType.NullShape
            Case GisType.Unknown
        End Select
        Return tVal
    End Function
    ''' <summary>
    ''' The geometry object column is never written, and other internal "TORTERIO" columns only with
    ''' ExportInternalColumns. A column that cannot be described is logged and left out, while the
    ''' rest still export.
    ''' </summary>
    Private Function getDbfFieldDescriptionsExternal(ExportInternalColumns As Boolean, ReduceNamelengthTo10 As Boolean, NameLengthMax As Integer) As EGIS.ShapeFileLib.DbfFieldDesc()
        Dim tFields As EGIS.ShapeFileLib.DbfFieldDesc() = {}

        If pDataTable IsNot Nothing AndAlso pDataTable.Columns.Count > 0 Then
            '--> Rename Columnames
            If ReduceNamelengthTo10 Then
                ' Renaming happens before the descriptors are read, so each descriptor carries the
                ' shortened name that getDbfValuesExternal later uses to find the cell.
                renameColumnNamesTo10(pDataTable.Columns, NameLengthMax)
            End If
            '--> Get Fieldnames/Description
            For Each tCol As DataColumn In pDataTable.Columns
                Dim tWriteItem As Boolean = True
                '--> exclude "TORTERIOGeomOBJ"
                If tWriteItem Then
                    tWriteItem = tCol.ColumnName <> FieldName_GeomObj
                End If
                If tWriteItem Then
                    '--> exclude internl columns (start with "TORTERIO") dependig on param. ExportInternalColumns
                    tWriteItem = If(Not tCol.ColumnName.StartsWith(FieldNameGlobalPrefix), True, ExportInternalColumns)
                    '--> Daten füllen
                    If tWriteItem Then
                        Try
                            Dim tFieldDescExt As EGIS.ShapeFileLib.DbfFieldDesc = GisDataField.getAsFieldDescExternal(tCol)
                            ' Grows the array by one each time. For example, with 2 entries the
                            ' new upper bound is 2, and the descriptor goes into index 2.
                            ReDim Preserve tFields(tFields.Length)
                            tFields(tFields.Length - 1) = tFieldDescExt
                        Catch ex As Exception
                            TORTERIOMessaging.MessageAdd2(Exception_UnknownError, ex)
                        End Try
                    End If
                End If
            Next
        Else
            TORTERIOMessaging.MessageAdd2(Exception_DataTable_notValid)
        End If
        Return tFields
    End Function
    ''' <summary>
    ''' Converts one row into DBF texts, one per descriptor in the same order. Each cell is looked
    ''' up by the descriptor's field name, so those names must match the current column names.
    ''' </summary>
    Private Function getDbfValuesExternal(Row As DataRow, Columns As EGIS.ShapeFileLib.DbfFieldDesc()) As String()
        Dim tFieldVals(Columns.Count - 1) As String
        For i As Integer = 0 To Columns.GetUpperBound(0)
            tFieldVals(i) = GisDataField.getValueConvToExternal(Columns(i), Row.Item(Columns(i).FieldName), Row)
        Next
        Return tFieldVals
    End Function
    ''' <summary>
    ''' Shortens each over-long name to NameLengthMax. It keeps the first NameLengthMax-1 characters
    ''' and tries 37 final characters: the one at position NameLengthMax, the name's last character,
    ''' then each of ColnameChars. The first free name wins. For example, with 10, ROADSEGMENT01
    ''' tries ROADSEGMEN first, then ROADSEGME1.
    ''' </summary>
    Private Function renameColumnNamesTo10(ByRef Columns As DataColumnCollection, NameLengthMax As Integer) As Boolean
        Dim tSuccess As Boolean = True

        For Each tCol As DataColumn In Columns
            ' The geometry column is never written and keeps its name, under which every row's
            ' geometry is read.
            If tCol.ColumnName.Length > NameLengthMax AndAlso tCol.ColumnName <> FieldName_GeomObj Then
                Dim tNameWithoutCharLastCol As String = Left(tCol.ColumnName, NameLengthMax - 1)
                Dim tEndChars As String = Mid(tCol.ColumnName, NameLengthMax, 1) & Right(tCol.ColumnName, 1) & ColnameChars
                For i As Integer = 0 To tEndChars.Length - 1
                    Dim tNameNew As String = tNameWithoutCharLastCol & Mid(tEndChars, i + 1, 1)
                    '--> check if colname already exists
                    Dim tNameExists As Boolean = False
                    ' The check is against every column, including ones shortened earlier in this
                    ' loop, so two long names with the same start get different endings.
                    For Each tInnerCol As DataColumn In Columns
                        If tInnerCol.ColumnName = tNameNew Then
                            tNameExists = True
                            Exit For
                        End If
                    Next
                    If Not tNameExists Then
                        tCol.ColumnName = tNameNew
                        Exit For
                    Else
                        ' When all 37 candidates are taken, the column keeps its long name and is
                        ' only reported. The function returns True in every case.
                        If i = tEndChars.Length - 1 Then
                            TORTERIOMessaging.MessageAdd2("Fieldname too long (" & tCol.ColumnName & ")")
                            Exit For
                        End If
                    End If
                Next
            End If
        Next

        Return tSuccess
    End Function
    ''' <summary>
    ''' Returns Nothing rather than throwing for a missing row, an empty geometry cell or a value
    ''' that is not a geometry.
    ''' </summary>
    Public Function getGeom(ByRef Row As DataRow) As TORTERIOGisGeom.GisGeomBase
        Dim tVal As TORTERIOGisGeom.GisGeomBase = Nothing
        Try
            If Row IsNot Nothing Then tVal = CType(Row.Item(FieldName_GeomObj), TORTERIOGisGeom.GisGeomBase)
        Catch ex As Exception
            tVal = Nothing
        End Try
        Return tVal
    End Function

    ''' <summary>
    ''' Draws every row's geometry into model space in one transaction, holding the document lock
    ''' until that transaction is disposed. The transaction is committed only after all rows
    ''' succeed. An exception in any row, such as an empty geometry cell, disposes it uncommitted
    ''' and discards everything drawn in this call.
    ''' </summary>
    Public Function drawObjects(ByRef AcadDoc As Document, DisplayProps As TORTERIOGisDisplay.GisDisplayProperties, Optional createEEDfromRowData As Boolean = False) As Boolean
        Dim tSuccess As Boolean = False

        ' An empty or missing table draws nothing, reports an invalid table and returns False.
        If pDataTable IsNot Nothing AndAlso pDataTable.Rows.Count > 0 Then
            Dim tAcLock As DocumentLock = Nothing
            Dim tAcDb As Database = Nothing
            Dim tTrAct As Transaction = Nothing
            Try
                tAcLock = AcadDoc.LockDocument
                tAcDb = AcadDoc.Database
                tTrAct = tAcDb.TransactionManager.StartTransaction
                '--> write into modelspace                
                Dim tModSp As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tTrAct, tAcDb, OpenMode.ForWrite)

                Dim tObjIDs As ObjectId() = {}
                '--> iterate rows
                For Each tRow As DataRow In pDataTable.Rows
                    Dim tGeom As TORTERIOGisGeom.GisGeomBase = CType(tRow.Item(FieldName_GeomObj), TORTERIOGisGeom.GisGeomBase)
                    Dim tDrawResult As ObjectId() = tGeom.drawGeom(tTrAct, tModSp, DisplayProps, tRow, createEEDfromRowData)
                    ' Appends this row's IDs at the end. For example, 3 existing and 2 new IDs
                    ' give upper bound 4, and the copy starts at index 3. A row that failed to
                    ' draw (Nothing, already reported) adds none.
                    If tDrawResult IsNot Nothing Then
                        ReDim Preserve tObjIDs(tDrawResult.Length + tObjIDs.Length - 1)
                        tDrawResult.CopyTo(tObjIDs, tObjIDs.Length - tDrawResult.Length)
                    End If
                Next

                ' Commit comes after the loop, so a partial drawing is never kept.
                tTrAct.Commit()


                tSuccess = True
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2(Exception_UnknownError, ex)
                tSuccess = False
            Finally
                If tTrAct IsNot Nothing Then
                    tTrAct.Dispose()
                    tTrAct = Nothing
                End If
                If tAcLock IsNot Nothing Then
                    tAcLock.Dispose()
                    tAcLock = Nothing
                End If
            End Try
        Else
            TORTERIOMessaging.MessageAdd2(Exception_DataTable_notValid)
        End If

        Return tSuccess
    End Function

    '--------------------------------------------------------------------------------
    '--> add record
    Public Function addRecord(FieldNames() As String, FieldValues() As Object, Optional AttOnly As Boolean = True) As DataRow
        Dim tVal As DataRow = Nothing
        If pDataTable Is Nothing Then
            TORTERIOMessaging.MessageAdd2(Exception_DataTable_TableNotInitialized)
        Else
            Try
                Dim tSuccess As Boolean = True
                '-->
                Dim tNewRow As DataRow = pDataTable.NewRow
                '--> set fields
                For i As Integer = FieldNames.GetLowerBound(0) To FieldNames.GetUpperBound(0)
                    If tSuccess Then
                        tSuccess = setFieldVal(tNewRow, FieldNames(i), FieldValues(i))
                    Else
                        Exit For
                    End If
                Next
                '--> add new record to table
                If tSuccess Then
                    pDataTable.Rows.Add(tNewRow)
                    tVal = tNewRow
                Else
                    TORTERIOMessaging.MessageAdd2(Exception_DataTable_WriteFieldValueErr)
                    tVal = Nothing
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2(Exception_DataTable_WriteFieldValueErr, ex)
                tVal = Nothing
            End Try
        End If

        Return tVal
    End Function

    ''' <summary>
    ''' Turns one drawing entity into a row. The entity's DXF class name must be in the list for the
    ''' dataset type. Polygons must be closed curves or non-curves. Then the geometry is built and
    ''' CAD, layer, text and block properties are added as requested. Any failed check returns
    ''' Nothing.
    ''' </summary>
    Public Function addRecord(ByRef TrAct As Transaction, ObjID As ObjectId, ExportCadProperties As Boolean, ExportLayerProperties As Boolean, ExportAttValues As Boolean, ExportBlRefTextContent As Boolean) As DataRow
        Dim tRow As DataRow = Nothing
        If pDataTable Is Nothing Then
            TORTERIOMessaging.MessageAdd2(Exception_DataTable_TableNotInitialized)
        Else
            Try
                Dim tObj As Entity = Nothing
                Dim tSuccess As Boolean = True
                Dim tNewRow As DataRow = pDataTable.NewRow
                '--> Check Datatype/Geometry
                If tSuccess Then tSuccess = ObjID.IsValid AndAlso Not ObjID.IsErased
                If tSuccess Then
                    Select Case pGisType
                        Case GisType.Point
                            ' The DXF name is upper-cased before the lookup, so the lists are
                            ' matched against upper-case names.
                            tSuccess = TORTERIOGisGlobals.CadGeomType_POINT.Contains(ObjID.ObjectClass.DxfName.ToUpper)
                        Case GisType.PolyLine
                            tSuccess = TORTERIOGisGlobals.CadGeomType_LINE.Contains(ObjID.ObjectClass.DxfName.ToUpper)
                        Case GisType.Polygon
                            tSuccess = TORTERIOGisGlobals.CadGeomType_POLYGON.Contains(ObjID.ObjectClass.DxfName.ToUpper)
                        Case Else
                            tSuccess = False
                            TORTERIOMessaging.MessageAdd2("Not supported (" & pGisType.GetType.Name & ")")
                    End Select
                End If

                '--> check closed
                If tSuccess AndAlso pGisType = GisType.Polygon Then
                    'geom
                    tObj = CType(TrAct.GetObject(ObjID, OpenMode.ForRead), Entity)
                    Dim tCurve As Curve = TryCast(tObj, Curve)
                    '--> check if closed (MPolygons and hatches are closed)
                    If tCurve IsNot Nothing Then tSuccess = tCurve.Closed OrElse tCurve.StartPoint.DistanceTo(tCurve.EndPoint) <= TORTERIOGisGlobals.Tolerance
                End If

                ' Points and polylines are opened here; polygons were already opened for the
                ' closed check.
                If tSuccess AndAlso tObj Is Nothing Then
                    tObj = CType(TrAct.GetObject(ObjID, OpenMode.ForRead), Entity)
                End If

                '--> create Geometry                
                Dim tGeom As TORTERIOGisGeom.GisGeomBase = Nothing
                If tSuccess Then

                    Try
                        Select Case pGisType
                            Case GisType.Point
                                tGeom = New TORTERIOGisGeom.GisPoint(tObj)
                            Case GisType.PolyLine
                                tGeom = New TORTERIOGisGeom.GisPolyline(CType(tObj, Curve))
                            Case GisType.Polygon
                                tGeom = New TORTERIOGisGeom.GisPolygon(tObj)
                            Case Else
                                tSuccess = False
                                TORTERIOMessaging.MessageAdd2("Not supported (" & pGisType.GetType.Name & ")")
                        End Select
                    Catch ex As Exception
                        tGeom = Nothing
                        tSuccess = False
                    End Try
                End If
                '--> create new record
                If tSuccess Then
                    ' The row is created again after the geometry is known, and the geometry is
                    ' the first value set in it.
                    tNewRow = pDataTable.NewRow
                    tNewRow(FieldName_GeomObj) = tGeom
                End If

                If tSuccess AndAlso ExportCadProperties Then addRecord_EvalCadProperties(tNewRow, tObj)
                If tSuccess AndAlso ExportLayerProperties Then addRecord_EvalLayerProperties(tNewRow, tObj, TrAct)
                ' This is an exact type match, so classes derived from DBText or BlockReference
                ' get no text or block columns.
                If tSuccess AndAlso tObj.GetType.Equals(GetType(DBText)) Then
                    addRecord_EvalTextProperties(tNewRow, CType(tObj, DBText))
                End If
                If tSuccess AndAlso tObj.GetType.Equals(GetType(BlockReference)) Then
                    addRecord_EvalBlRefProperties(tNewRow, CType(tObj, BlockReference), TrAct, ExportAttValues, ExportBlRefTextContent)
                End If

                '--> add new record to table
                If tSuccess Then
                    pDataTable.Rows.Add(tNewRow)
                    tRow = tNewRow
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2(Exception_DataTable_WriteFieldValueErr, ex)
                tRow = Nothing
            End Try
        End If

        Return tRow
    End Function
    ''' <summary>
    ''' Adds a row holding only the geometry. A geometry of a different class than the column type
    ''' is rejected by the DataTable, and the call returns Nothing.
    ''' </summary>
    Public Function addRecord(ByRef GeomObj As TORTERIOGisGeom.GisGeomBase) As DataRow
        Dim tVal As DataRow = Nothing
        If pDataTable Is Nothing Then
            TORTERIOMessaging.MessageAdd2(Exception_DataTable_TableNotInitialized)
        Else
            Try
                Dim tNewRow As DataRow = pDataTable.NewRow
                tNewRow(FieldName_GeomObj) = GeomObj
                '--> add new record to table
                pDataTable.Rows.Add(tNewRow)
                tVal = tNewRow
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2(Exception_DataTable_CreateRecordErr, ex)
                tVal = Nothing
            End Try
        End If

        Return tVal
    End Function
    ''' <summary>
    ''' Adds a row with a geometry and the values of a row from another table. Source columns
    ''' missing here are created by name and .NET type only, without DBF sizes, so export uses the
    ''' type defaults. Values are copied directly, without going through setFieldVal.
    ''' </summary>
    Public Function addRecord(ByRef GeomObj As TORTERIOGisGeom.GisGeomBase, ByRef AttributiveData As DataRow) As DataRow
        Dim tVal As DataRow = Nothing
        If pDataTable Is Nothing Then
            TORTERIOMessaging.MessageAdd2(Exception_DataTable_TableNotInitialized)
        Else
            Try
                '-> create necessary fieldstructure
                If AttributiveData IsNot Nothing Then
                    For Each tCol As DataColumn In AttributiveData.Table.Columns
                        If Not pDataTable.Columns.Contains(tCol.ColumnName) Then pDataTable.Columns.Add(New DataColumn(tCol.ColumnName, tCol.DataType))
                    Next
                End If
                '--> new Row
                Dim tNewRow As DataRow = pDataTable.NewRow
                tNewRow(FieldName_GeomObj) = GeomObj
                '--> add values if data is present
                If AttributiveData IsNot Nothing Then
                    For Each tCol As DataColumn In AttributiveData.Table.Columns
                        ' Every source column is copied by name, so the source row's table decides
                        ' which cells are set.
                        tNewRow.Item(tCol.ColumnName) = AttributiveData.Item(tCol.ColumnName)
                    Next
                End If
                '--> add new record to table
                pDataTable.Rows.Add(tNewRow)
                tVal = tNewRow
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2(Exception_DataTable_CreateRecordErr, ex)
                tVal = Nothing
            End Try
        End If

        Return tVal
    End Function

    ''' <summary>
    ''' Builds a polygon row from an MPolygon. Properties can come from a text or block reference
    ''' found inside it, passed as CentroidObj. This only works on Polygon datasets, and no closed
    ''' check is done.
    ''' </summary>
    Public Function addRecord(ByRef TrAct As Transaction, ByRef MPolyObj As MPolygon, ByRef CentroidObj As Entity, ExportCadProperties As Boolean, ExportLayerProperties As Boolean, ExportAttValues As Boolean, ExportBlRefTextContent As Boolean) As DataRow
        Dim tVal As DataRow = Nothing
        If pDataTable Is Nothing Then
            TORTERIOMessaging.MessageAdd2(Exception_DataTable_TableNotInitialized)
        Else
            Try
                Dim tNewRow As DataRow = pDataTable.NewRow
                Dim tSuccess As Boolean = True
                '--> check GisType
                If tSuccess Then
                    If pGisType <> GisType.Polygon Then
                        TORTERIOMessaging.MessageAdd2("Not supported (MPolygon for " & pGisType.GetType.Name & ")")
                        tSuccess = False
                    End If
                End If

                '--> create Geometry
                Dim tGeom As TORTERIOGisGeom.GisGeomBase = Nothing
                If tSuccess Then
                    Try
                        tGeom = New TORTERIOGisGeom.GisPolygon(MPolyObj)

                    Catch ex As Exception
                        tGeom = Nothing
                        tSuccess = False
                    End Try
                End If
                If tSuccess Then
                    tNewRow = pDataTable.NewRow
                    tNewRow(FieldName_GeomObj) = tGeom
                End If
                If tSuccess AndAlso ExportCadProperties Then addRecord_EvalCadProperties(tNewRow, MPolyObj)
                If tSuccess AndAlso ExportLayerProperties Then addRecord_EvalLayerProperties(tNewRow, MPolyObj, TrAct)

                ' Only DBText and BlockReference add properties; any other CentroidObj is ignored.
                If tSuccess Then
                    If CentroidObj IsNot Nothing Then
                        If TypeOf CentroidObj Is DBText Then
                            addRecord_EvalTextProperties(tNewRow, CType(CentroidObj, DBText))
                        ElseIf TypeOf CentroidObj Is BlockReference Then
                            addRecord_EvalBlRefProperties(tNewRow, CType(CentroidObj, BlockReference), TrAct, ExportAttValues, ExportBlRefTextContent)
                        End If
                    End If
                End If

                '--> add new record to table
                If tSuccess Then
                    pDataTable.Rows.Add(tNewRow)
                    tVal = tNewRow
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2(Exception_DataTable_WriteFieldValueErr, ex)
                tVal = Nothing
            End Try
        End If

        Return tVal
    End Function
    ''' <summary>
    ''' Builds a row from a curve, optionally enriched from an associated text or block reference.
    ''' Polyline datasets take any curve. Polygon datasets take only curves with the Closed flag;
    ''' unlike the ObjectId overload, there is no tolerance check.
    ''' </summary>
    Public Function addRecord(ByRef TrAct As Transaction, ByRef Curve As Curve, ByRef AttObj As Entity, ExportCadProperties As Boolean, ExportLayerProperties As Boolean, ExportAttValues As Boolean, ExportBlRefTextContent As Boolean) As DataRow
        Dim tVal As DataRow = Nothing
        If pDataTable Is Nothing Then
            TORTERIOMessaging.MessageAdd2(Exception_DataTable_TableNotInitialized)
        Else
            Try
                '--> new Row
                Dim tNewRow As DataRow = pDataTable.NewRow
                Dim tSuccess As Boolean = True
                '--> check GisType
                If tSuccess Then
                    ' Select Case True runs the first case whose condition holds, so an accepted
                    ' type just falls through with tSuccess unchanged.
                    Select Case True
                        Case pGisType = GisType.PolyLine
                        Case pGisType = GisType.Polygon AndAlso Curve.Closed
                        Case Else
                            TORTERIOMessaging.MessageAdd2("Not supported (not a dataset of type 'line')")
                            tSuccess = False
                    End Select
                End If

                '--> create Geometry
                Dim tGeom As TORTERIOGisGeom.GisGeomBase = Nothing
                If tSuccess Then
                    If pGisType = GisType.PolyLine Then
                        Try
                            tGeom = New TORTERIOGisGeom.GisPolyline(Curve)
                        Catch ex As Exception
                            TORTERIOMessaging.MessageAdd2("Error exporting object", ex)
                            tGeom = Nothing
                            tSuccess = False
                        End Try
                    ElseIf pGisType = GisType.Polygon Then
                        Try
                            tGeom = New TORTERIOGisGeom.GisPolygon(Curve)
                        Catch ex As Exception
                            TORTERIOMessaging.MessageAdd2("Error exporting object", ex)
                            tGeom = Nothing
                            tSuccess = False
                        End Try
                    End If
                End If
                '--> create new record
                If tSuccess Then
                    tNewRow = pDataTable.NewRow
                    tNewRow(FieldName_GeomObj) = tGeom
                End If

                If tSuccess AndAlso ExportCadProperties Then addRecord_EvalCadProperties(tNewRow, Curve)
                If tSuccess AndAlso ExportLayerProperties Then addRecord_EvalLayerProperties(tNewRow, Curve, TrAct)

                If tSuccess Then
                    If AttObj IsNot Nothing Then
                        If TypeOf AttObj Is DBText Then
                            addRecord_EvalTextProperties(tNewRow, CType(AttObj, DBText))
                        ElseIf TypeOf AttObj Is BlockReference Then
                            addRecord_EvalBlRefProperties(tNewRow, CType(AttObj, BlockReference), TrAct, ExportAttValues, ExportBlRefTextContent)
                        End If
                    End If
                End If

                '--> add new record to table
                If tSuccess Then
                    pDataTable.Rows.Add(tNewRow)
                    tVal = tNewRow
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2(Exception_DataTable_WriteFieldValueErr, ex)
                tVal = Nothing
            End Try
        End If

        Return tVal
    End Function

    ''' <summary>
    ''' Writes layer, colour, lineweight and linetype into fixed internal fields. Each column gets
    ''' its type from the first value written, because setFieldVal creates missing columns from the
    ''' value's type.
    ''' </summary>
    Private Sub addRecord_EvalCadProperties(ByRef Row As DataRow, ByRef Ent As Teigha.DatabaseServices.Entity)
        setFieldVal(Row, FieldName_GeomLayName, Ent.Layer)
        Dim tColor As Teigha.Colors.Color = Ent.Color
        Select Case tColor.ColorMethod
            ' ByLayer, ByBlock and ACI colours store ColorIndex: 256 for ByLayer and 0 for
            ' ByBlock. True colours store an R,G,B string in a separate field instead.
            Case Colors.ColorMethod.ByLayer, Colors.ColorMethod.ByBlock, Colors.ColorMethod.ByAci
                setFieldVal(Row, FieldName_GeomColor256, tColor.ColorIndex)
            Case Else
                setFieldVal(Row, FieldName_GeomColorRGB, tColor.Red.ToString & "," & tColor.Green.ToString & "," & tColor.Blue.ToString)
        End Select

        ' Lineweights are in hundredths of a millimetre, so 25 is stored as 0.25. The default
        ' lineweight is written as BYLAYER. If a text value is written first, the column becomes a
        ' String column and later numbers are stored as text.
        Select Case Ent.LineWeight
            Case LineWeight.ByLayer '-1
                setFieldVal(Row, FieldName_GeomLineweight, "BYLAYER")
            Case LineWeight.ByBlock '-2
                setFieldVal(Row, FieldName_GeomLineweight, "BYBLOCK")
            Case LineWeight.ByLineWeightDefault '-3
                setFieldVal(Row, FieldName_GeomLineweight, "BYLAYER")
            Case Else
                setFieldVal(Row, FieldName_GeomLineweight, Val(Ent.LineWeight) * 0.01)
        End Select
        setFieldVal(Row, FieldName_GeomLinetype, Ent.Linetype)
    End Sub

    ''' <summary>
    ''' Stores text content, rotation, height, style and a two-letter alignment code. Rotation is
    ''' converted from radians to degrees, so π/2 is stored as 90.
    ''' </summary>
    Private Sub addRecord_EvalTextProperties(ByRef Row As DataRow, ByRef TextObj As DBText)
        setFieldVal(Row, FieldName_GeomTextValue, TextObj.TextString)
        setFieldVal(Row, FieldName_GeomRotDegree, (TextObj.Rotation * 180) / Math.PI)
        setFieldVal(Row, FieldName_GeomTextSize, TextObj.Height)
        setFieldVal(Row, FieldName_GeomTextStyle, TextObj.TextStyleName)
        Dim tTextAlign As String = "DEFAULT"
        ' The code is a vertical letter followed by a horizontal one. Base or bottom with left
        ' gives BL, and middle with center gives MM. Fit and aligned text count as left.
        Select Case TextObj.VerticalMode
            Case TextVerticalMode.TextBase
                tTextAlign = "B"
            Case TextVerticalMode.TextBottom
                tTextAlign = "B"
            Case TextVerticalMode.TextTop
                tTextAlign = "T"
            Case TextVerticalMode.TextVerticalMid
                tTextAlign = "M"
        End Select
        Select Case TextObj.HorizontalMode
            Case TextHorizontalMode.TextAlign
                tTextAlign = tTextAlign & "L"
            Case TextHorizontalMode.TextCenter
                tTextAlign = tTextAlign & "M"
            Case TextHorizontalMode.TextFit
                tTextAlign = tTextAlign & "L"
            Case TextHorizontalMode.TextLeft
                tTextAlign = tTextAlign & "L"
            Case TextHorizontalMode.TextMid
                tTextAlign = tTextAlign & "M"
            Case TextHorizontalMode.TextRight
                tTextAlign = tTextAlign & "R"
        End Select
        setFieldVal(Row, FieldName_GeomTextAlignment, tTextAlign)
    End Sub
    ''' <summary>
    ''' Stores the block name, rotation in degrees and X, Y and Z scale. Optionally it also stores
    ''' attribute values, one column per tag created on first use, and the single-line texts of the
    ''' block definition as TEXTL01, TEXTL02 and so on.
    ''' </summary>
    Private Sub addRecord_EvalBlRefProperties(ByRef Row As DataRow, ByRef BlRef As BlockReference, ByRef TrAct As Transaction, ExportAttValues As Boolean, ExportBlRefTextContent As Boolean)
        'BlockName
        setFieldVal(Row, FieldName_GeomBlockName, BlRef.Name)
        setFieldVal(Row, FieldName_GeomRotDegree, (BlRef.Rotation * 180) / Math.PI)
        setFieldVal(Row, FieldName_GeomBlockScaleX, BlRef.ScaleFactors.X)
        setFieldVal(Row, FieldName_GeomBlockScaleY, BlRef.ScaleFactors.Y)
        setFieldVal(Row, FieldName_GeomBlockScaleZ, BlRef.ScaleFactors.Z)
        If ExportAttValues Then
            If BlRef.AttributeCollection IsNot Nothing Then
                For Each tAttRefID As ObjectId In BlRef.AttributeCollection
                    If tAttRefID.IsValid AndAlso Not tAttRefID.IsErased Then
                        Dim tAttRef As AttributeReference = CType(TrAct.GetObject(tAttRefID, OpenMode.ForRead), AttributeReference)
                        ' Empty attribute values are skipped, so their tag column may be missing
                        ' or stay DBNull for that row.
                        If Not String.IsNullOrEmpty(tAttRef.TextString) Then
                            setFieldVal(Row, tAttRef.Tag, tAttRef.TextString)
                        End If
                    End If
                Next
            End If
        End If

        If ExportBlRefTextContent Then
            Dim tBlDefTblRec As BlockTableRecord = CType(TrAct.GetObject(BlRef.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)

            ' Texts are keyed by the Y of their position so they can be sorted top to bottom. Only
            ' entities with DXF name TEXT count; multiline text is not read.
            Dim tTextContentDic As New Dictionary(Of Double, DBText)
            For Each tObjId As ObjectId In tBlDefTblRec
                If tObjId.IsValid AndAlso Not tObjId.IsErased AndAlso tObjId.ObjectClass.DxfName.ToUpper = "TEXT" Then
                    Dim tText As DBText = CType(TrAct.GetObject(tObjId, OpenMode.ForRead), DBText)
                    '--> get Textposition according to Insertionpoint of DBRef
                    Dim tTextPoint As Teigha.Geometry.Point3d = TORTERIOAcadConn.TORTERIOAcTools.getTextPositionPoint2(tText)
                    Dim tPointY As Double = tTextPoint.Y
                    ' Equal Y values are nudged upwards by a thousandth of the text height. For
                    ' example, two texts at Y 5 with height 2.5 get keys 5 and 5.0025. After 1000
                    ' clashes the text is left out.
                    For i As Integer = 1000 To 1 Step -1
                        If Not tTextContentDic.ContainsKey(tPointY) Then
                            tTextContentDic.Add(tPointY, tText)
                            Exit For
                        Else
                            tPointY = tPointY + (tText.Height / 1000)
                        End If
                    Next
                End If
            Next

            If tTextContentDic.Count > 0 Then
                Dim tTextCount As Integer = 1
                ' Highest Y comes first, so TEXTL01 is the topmost line. Format pads to two
                ' digits, giving 01 to 99 and then 100.
                For Each tItem As KeyValuePair(Of Double, DBText) In From tEntry As KeyValuePair(Of Double, DBText) In tTextContentDic Order By tEntry.Key Descending Select tEntry
                    Dim tColname As String = "TEXTL" & Format(tTextCount, "00")
                    setFieldVal(Row, tColname, tItem.Value.TextString)
                    tTextCount += 1
                Next
            End If
        End If
    End Sub

    '--------------------------------------------------------------------------------
    '--> add field
    Public Function addField(ColName As String, ColType As Type, FieldLen As Integer, Optional FieldDecLen As Integer = -1, Optional DefaultValue As Object = Nothing, Optional isHidden As Boolean = False) As Boolean
        Dim tVal As Boolean = False
        Try
            If pDataTable Is Nothing Then
                TORTERIOMessaging.MessageAdd2(Exception_DataTable_TableNotInitialized)
            ElseIf pDataTable.Columns.Contains(ColName) Then
                TORTERIOMessaging.MessageAdd2("Field already exists (" & ColName & ")")
            Else
                '--> add col
                Dim tDataCol As DataColumn = GisDataField.getAsDataColumn(ColName, ColType, FieldLen, FieldDecLen)
                tDataCol.DataType = ColType
                If isHidden Then tDataCol.Prefix = "isHidden"
                '-->Default values
                If DefaultValue IsNot Nothing Then
                    ' The default applies to rows created after this call, for example through
                    ' NewRow in the readers.
                    tDataCol.DefaultValue = DefaultValue
                End If
                pDataTable.Columns.Add(tDataCol)
                tVal = True
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2(Exception_UnknownError)
        End Try
        Return tVal
    End Function

    ''' <summary>
    ''' A duplicate name is only a hint here, since shapefile columns may clash with internal ones.
    ''' The existing column is kept and False is returned.
    ''' </summary>
    Public Function addField(ByVal FieldDescExternal As EGIS.ShapeFileLib.DbfFieldDesc) As Boolean
        Dim tVal As Boolean = False
        Try
            If pDataTable Is Nothing Then
                TORTERIOMessaging.MessageAdd2(Exception_DataTable_TableNotInitialized)
            ElseIf pDataTable.Columns.Contains(FieldDescExternal.FieldName) Then
                TORTERIOMessaging.MessageAdd2(Exception_DataTable_FieldExists, Nothing, TORTERIOMessaging.MsgTypes.Hint, False)
            Else
                pDataTable.Columns.Add(GisDataField.getAsDataColumn(FieldDescExternal))
                tVal = True
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2(Exception_UnknownError)
        End Try
        Return tVal
    End Function
    Public Function addField(GisField As GisDataField) As Boolean
        Dim tVal As Boolean = False
        Try
            If pDataTable Is Nothing Then
                TORTERIOMessaging.MessageAdd2(Exception_DataTable_TableNotInitialized)
            ElseIf pDataTable.Columns.Contains(GisField.FieldName) Then
                TORTERIOMessaging.MessageAdd2("Field already exists (" & GisField.FieldName & ")")
            Else
                pDataTable.Columns.Add(GisField.getAsDataColumn)
                tVal = True
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2(Exception_UnknownError)
        End Try
        Return tVal
    End Function
    ''' <summary>
    ''' Lists every column, internal ones included, as GisDataField. A column that cannot be
    ''' converted, or a table with no columns, makes the whole result Nothing.
    ''' </summary>
    Public Function getFields() As List(Of GisDataField)
        Dim tVal As New List(Of GisDataField)
        Try
            If pDataTable Is Nothing Then
                TORTERIOMessaging.MessageAdd2(Exception_DataTable_TableNotInitialized)
                tVal = Nothing
            Else
                For Each tCol As DataColumn In pDataTable.Columns
                    tVal.Add(GisDataField.getAsField(tCol))
                Next
                If Not tVal.Count > 0 Then tVal = Nothing
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2(Exception_UnknownError)
            tVal = Nothing
        End Try
        Return tVal
    End Function
    ''' <summary>
    ''' Returns False both for an unknown name and for a missing table; the missing table is also
    ''' reported.
    ''' </summary>
    Public Function containsField(FieldName As String) As Boolean
        Dim tVal As Boolean = False
        Try
            If pDataTable Is Nothing Then
                TORTERIOMessaging.MessageAdd2(Exception_DataTable_TableNotInitialized)
            ElseIf pDataTable.Columns.Contains(FieldName) Then
                tVal = True
            Else
                tVal = False
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2(Exception_UnknownError)
        End Try
        Return tVal
    End Function
    ''' <summary>
    ''' The single entry point that converts a value to the column's type, parsing its text form. An
    ''' unknown field name creates a column from NewValue's type, so the first value written decides
    ''' that column's type. Geometry columns are skipped unless IgnoreGeomColumn is False. A Nothing
    ''' Row is only reported, and the result stays True.
    ''' </summary>
    Public Function setFieldVal(ByRef Row As DataRow, Fieldname As String, NewValue As Object, Optional IgnoreGeomColumn As Boolean = True) As Boolean
        Dim tVal As Boolean = True
        Try
            If Row Is Nothing Then
                TORTERIOMessaging.MessageAdd2(Exception_DataTable_RowNotInitialized)
            Else
                Dim tColumn As DataColumn = Nothing
                If Not pDataTable.Columns.Contains(Fieldname) Then
                    ' A NewValue of Nothing throws here, ends in the Catch and returns False.
                    tColumn = pDataTable.Columns.Add(Fieldname, NewValue.GetType)
                Else
                    tColumn = pDataTable.Columns(Fieldname)
                End If

                Select Case tColumn.DataType
                    Case GetType(String)
                        Row.Item(Fieldname) = NewValue.ToString
                    Case GetType(Double)
                        Row.Item(Fieldname) = TORTERIOGisGlobals.StrToDbl(NewValue.ToString)
                    Case GetType(Integer)
                        ' Integer.Parse only accepts whole-number text, so "12.0" fails and the
                        ' call returns False.
                        Row.Item(Fieldname) = Integer.Parse(NewValue.ToString)
                    Case GetType(Boolean)
                        ' Only "1", "-1" or text starting with "Y" or "T" count as true. For example,
                        ' "YES", "T" (a DBF logical) and "True" give True, and "N" gives False.
                        Row.Item(Fieldname) = ((NewValue.ToString = "1") OrElse (NewValue.ToString = "-1") OrElse Left(NewValue.ToString, 1) = "Y" OrElse Left(NewValue.ToString, 1) = "T")
                    Case GetType(DateTime)
                        ' DBF dates come as yyyyMMdd; an empty one leaves the field empty.
                        If NewValue.ToString <> "" Then Row.Item(Fieldname) = DateTime.ParseExact(NewValue.ToString, "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
                    Case GetType(Short)
                        Row.Item(Fieldname) = Short.Parse(NewValue.ToString)
                    Case GetType(Long)
                        Row.Item(Fieldname) = Long.Parse(NewValue.ToString)
                    Case GetType(ULong)
                        Row.Item(Fieldname) = ULong.Parse(NewValue.ToString)
                    Case GetType(TORTERIOGisGeom.GisPoint)
                        If Not IgnoreGeomColumn Then Row.Item(Fieldname) = CType(NewValue, TORTERIOGisGeom.GisPoint)
                    Case GetType(TORTERIOGisGeom.GisPointArr)
                        If Not IgnoreGeomColumn Then Row.Item(Fieldname) = CType(NewValue, TORTERIOGisGeom.GisPointArr)
                    Case GetType(TORTERIOGisGeom.GisPolygon)
                        If Not IgnoreGeomColumn Then Row.Item(Fieldname) = CType(NewValue, TORTERIOGisGeom.GisPolygon)
                    Case GetType(TORTERIOGisGeom.GisPolyline)
                        If Not IgnoreGeomColumn Then Row.Item(Fieldname) = CType(NewValue, TORTERIOGisGeom.GisPolyline)
                    Case GetType(TORTERIOGisGeom.GisPolylineItem)
                        If Not IgnoreGeomColumn Then Row.Item(Fieldname) = CType(NewValue, TORTERIOGisGeom.GisPolylineItem)
                    ' Other column types, including Object, get the value's text and a message on
                    ' every write.
                    Case Else
                        Row.Item(Fieldname) = NewValue.ToString
                        TORTERIOMessaging.MessageAdd2("Unknown Fieldtype " & tColumn.DataType.Name)
                End Select
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error writing value to field(" & Fieldname & " / " & Convert.ToString(NewValue) & ")")
            tVal = False
        End Try
        Return tVal
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing row, an unknown field or a DBNull cell, so callers cannot tell
    ''' these cases apart by the result.
    ''' </summary>
    Public Function getFieldVal(ByRef Row As DataRow, Fieldname As String) As Object
        Dim tVal As Object = Nothing
        Try
            If Row Is Nothing Then
                TORTERIOMessaging.MessageAdd2(Exception_DataTable_RowNotInitialized)
            Else
                If Not pDataTable.Columns.Contains(Fieldname) Then
                    tVal = Nothing
                Else
                    tVal = Row.Item(Fieldname)
                    If IsDBNull(tVal) Then
                        tVal = Nothing
                    End If
                End If
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error reading value from field(" & Fieldname & ")")
            tVal = Nothing
        End Try
        Return tVal
    End Function

End Class
