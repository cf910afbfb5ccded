' Replacement of EGIS.ShapeFileLib written for this project; it hands the file work to NetTopologySuite.IO.Esri.Shapefile.
Namespace EGIS.ShapeFileLib

    ''' <summary>Field descriptions of a dbf file.</summary>
    Public Class DbfRecordHeader
        Private ReadOnly pFields As DbfFieldDesc()

        Friend Sub New(fields As DbfFieldDesc())
            pFields = fields
        End Sub

        ''' <summary>The fields in file order.</summary>
        Public Function GetFieldDescriptions() As DbfFieldDesc()
            Return CType(pFields.Clone(), DbfFieldDesc())
        End Function
    End Class

    ''' <summary>dbf reader; all records are read as text when the file is opened.</summary>
    Public Class DbfReader
        Implements IDisposable

        Private ReadOnly pHeader As DbfRecordHeader
        Private ReadOnly pRecords As New List(Of String())

        ''' <summary>Reads the .dbf file at path.</summary>
        Public Sub New(path As String)
            Using reader As New Esri.Dbf.DbfReader(path, Nothing)
                pHeader = New DbfRecordHeader(reader.Fields.Select(AddressOf ToDesc).ToArray())
                Dim deleted As Boolean
                While reader.Read(deleted)
                    pRecords.Add(reader.Fields.Select(AddressOf ToText).ToArray())
                End While
            End Using
        End Sub

        ''' <summary>Field descriptions.</summary>
        Public ReadOnly Property DbfRecordHeader As DbfRecordHeader
            Get
                Return pHeader
            End Get
        End Property

        ''' <summary>The field names in file order.</summary>
        Public Function GetFieldNames() As String()
            Return pHeader.GetFieldDescriptions().Select(Function(d) d.FieldName).ToArray()
        End Function

        ''' <summary>The values of a record as trimmed text.</summary>
        Public Function GetFields(index As Integer) As String()
            Return pRecords(index)
        End Function

        ''' <summary>Releases the records (the file itself is not kept open).</summary>
        Public Sub Close()
            pRecords.Clear()
        End Sub

        ''' <summary>Same as Close.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Private Shared Function ToDesc(field As DbfField) As DbfFieldDesc
            Dim type As DbfFieldType
            Select Case field.FieldType
                Case Esri.Dbf.DbfType.Character : type = DbfFieldType.CharacterStrings
                Case Esri.Dbf.DbfType.Numeric : type = DbfFieldType.NumericSequence
                Case Esri.Dbf.DbfType.Float : type = DbfFieldType.FloatingPoint
                Case Esri.Dbf.DbfType.Logical : type = DbfFieldType.Logical
                Case Esri.Dbf.DbfType.Date : type = DbfFieldType.Date
                Case Else : type = DbfFieldType.Binary
            End Select
            Return New DbfFieldDesc With {.FieldName = field.Name, .FieldType = type, .FieldLength = field.Length, .DecimalCount = field.NumericScale}
        End Function

        Private Shared Function ToText(field As DbfField) As String
            Dim value = field.Value
            If value Is Nothing Then Return ""
            Select Case field.FieldType
                Case Esri.Dbf.DbfType.Logical
                    Return If(CBool(value), "T", "F")
                Case Esri.Dbf.DbfType.Date
                    Return CDate(value).ToString("yyyyMMdd", CultureInfo.InvariantCulture)
                Case Esri.Dbf.DbfType.Numeric, Esri.Dbf.DbfType.Float
                    Dim format = If(field.NumericScale > 0, "F" & field.NumericScale, If(TypeOf value Is Double, "R", Nothing))
                    Return CType(value, IFormattable).ToString(format, CultureInfo.InvariantCulture)
                Case Else
                    Return value.ToString().Trim()
            End Select
        End Function
    End Class

End Namespace
