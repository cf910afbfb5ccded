' Replacement of EGIS.ShapeFileLib written for this project; it hands the file work to NetTopologySuite.IO.Esri.Shapefile.
Namespace EGIS.ShapeFileLib

    ''' <summary>A point with double coordinates.</summary>
    Public Structure PointD
        ''' <summary>X coordinate.</summary>
        Public Property X As Double
        ''' <summary>Y coordinate.</summary>
        Public Property Y As Double

        ''' <summary>Creates a point.</summary>
        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    ''' <summary>Shapefile shape type codes.</summary>
    Public Enum ShapeType
        Null = 0
        Point = 1
        PolyLine = 3
        Polygon = 5
        MultiPoint = 8
        PointZ = 11
        PolyLineZ = 13
        PolygonZ = 15
        MultiPointZ = 18
        PointM = 21
        PolyLineM = 23
        PolygonM = 25
        MultiPointM = 28
        MultiPatch = 31
    End Enum

    ''' <summary>dBASE field types.</summary>
    Public Enum DbfFieldType
        Binary
        CharacterStrings
        [Date]
        FloatingPoint
        General
        Logical
        Null
        NumericSequence
        InternalFworkFile_Btrieve
        InternalFworkFile_Btrieve_Memo_DbaseIV
        OleObject
        Picture
        Timestamp
        TimestampAndQuadWordInt
        VariableLengthTextPointer
        VariableLengthBinaryPointer
        XBaseVariableLengthTextPointer
    End Enum

    ''' <summary>Name, type, length and decimal count of a dbf field.</summary>
    Public Structure DbfFieldDesc
        ''' <summary>Field name (at most 10 characters).</summary>
        Public Property FieldName As String
        ''' <summary>Field type.</summary>
        Public Property FieldType As DbfFieldType
        ''' <summary>Field length in characters.</summary>
        Public Property FieldLength As Integer
        ''' <summary>Number of decimals.</summary>
        Public Property DecimalCount As Integer
    End Structure

End Namespace
