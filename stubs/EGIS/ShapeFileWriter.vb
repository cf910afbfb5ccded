' Replacement of EGIS.ShapeFileLib written for this project; it hands the file work to NetTopologySuite.IO.Esri.Shapefile.
Namespace EGIS.ShapeFileLib

    ''' <summary>Writes a shapefile (.shp, .shx and .dbf) record by record.</summary>
    Public Class ShapeFileWriter
        Implements IDisposable

        Private pPath As String
        Private pShapeType As ShapeType
        Private pWriter As Esri.Shapefiles.Writers.ShapefileWriter

        Private Sub New()
        End Sub

        ''' <summary>Creates folder\name.shp, .shx and .dbf with the given shape type and fields.</summary>
        Public Shared Function CreateWriter(folder As String, name As String, shapeType As ShapeType, fields As DbfFieldDesc()) As ShapeFileWriter
            ' Polygons are written as polylines (no re-orienting) and relabelled in Close.
            Dim code = If(ShapeFile.IsPolygon(shapeType), shapeType - 2, shapeType)
            Dim options As New Esri.Shapefiles.Writers.ShapefileWriterOptions(CType(code, Esri.ShapeType), fields.Select(AddressOf ToField).ToArray())
            Dim result As New ShapeFileWriter With {.pPath = Path.Combine(folder, name & ".shp"), .pShapeType = shapeType}
            result.pWriter = Esri.Shapefile.OpenWrite(result.pPath, options)
            Return result
        End Function

        ''' <summary>Adds a Point or MultiPoint record made of the first pointCount points.</summary>
        Public Sub AddRecord(points As PointD(), pointCount As Integer, values As String())
            AddRecord(Array.AsReadOnly({points.Take(pointCount).ToArray()}), values)
        End Sub

        ''' <summary>Adds a record made of the given parts (PolyLine parts, Polygon rings as given, MultiPoint points).</summary>
        Public Sub AddRecord(parts As ReadOnlyCollection(Of PointD()), values As String())
            Dim coordinates = parts.Select(Function(part) part.Select(Function(p) New CoordinateZM(p.X, p.Y, 0, 0)).ToArray()).ToArray()
            Select Case pShapeType Mod 10
                Case 1 : pWriter.Geometry = New Point(coordinates(0)(0))
                Case 8 : pWriter.Geometry = New MultiPoint(coordinates.SelectMany(Function(c) c).Select(Function(c) New Point(c)).ToArray())
                Case Else : pWriter.Geometry = New MultiLineString(coordinates.Select(Function(c) New LineString(c)).ToArray())
            End Select
            For k = 0 To values.Length - 1
                SetValue(pWriter.Fields(k), values(k))
            Next
            pWriter.Write()
        End Sub

        ''' <summary>Finishes the files and releases them.</summary>
        Public Sub Close()
            If pWriter Is Nothing Then Return
            pWriter.Dispose()
            pWriter = Nothing
            If Not ShapeFile.IsPolygon(pShapeType) Then Return
            For Each ext In {".shp", ".shx"}
                Dim file = Path.ChangeExtension(pPath, ext)
                Dim bytes = IO.File.ReadAllBytes(file)
                ShapeFile.SetShapeType(bytes, ext = ".shp", pShapeType)
                IO.File.WriteAllBytes(file, bytes)
            Next
        End Sub

        ''' <summary>Same as Close.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Private Shared Function ToField(desc As DbfFieldDesc) As DbfField
            Select Case desc.FieldType
                Case DbfFieldType.NumericSequence : Return New DbfNumericDecimalField(desc.FieldName, desc.FieldLength, desc.DecimalCount)
                Case DbfFieldType.FloatingPoint : Return New DbfFloatField(desc.FieldName, desc.FieldLength, desc.DecimalCount)
                Case DbfFieldType.Logical : Return New DbfLogicalField(desc.FieldName)
                Case DbfFieldType.Date : Return New DbfDateField(desc.FieldName)
                Case Else : Return New DbfCharacterField(desc.FieldName, desc.FieldLength)
            End Select
        End Function

        Private Shared Sub SetValue(field As DbfField, text As String)
            Dim trimmed = If(text, "").Trim()
            Select Case field.FieldType
                Case Esri.Dbf.DbfType.Character
                    field.Value = text
                Case Esri.Dbf.DbfType.Numeric
                    field.Value = If(trimmed = "", Nothing, CObj(Decimal.Parse(trimmed, NumberStyles.Float, CultureInfo.InvariantCulture)))
                Case Esri.Dbf.DbfType.Float
                    field.Value = If(trimmed = "", Nothing, CObj(Double.Parse(trimmed, NumberStyles.Float, CultureInfo.InvariantCulture)))
                Case Esri.Dbf.DbfType.Logical
                    Select Case trimmed.ToUpperInvariant()
                        Case "TRUE", "T", "Y", "1" : field.Value = True
                        Case "FALSE", "F", "N", "0" : field.Value = False
                        Case Else : field.Value = Nothing
                    End Select
                Case Esri.Dbf.DbfType.Date
                    ' Only the DBF date form yyyyMMdd makes a date; other text leaves the field empty.
                    Dim d As DateTime
                    If DateTime.TryParseExact(trimmed, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                        field.Value = d
                    Else
                        field.Value = Nothing
                    End If
            End Select
        End Sub
    End Class

End Namespace
