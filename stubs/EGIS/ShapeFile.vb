' Replacement of EGIS.ShapeFileLib written for this project; it hands the file work to NetTopologySuite.IO.Esri.Shapefile.
Namespace EGIS.ShapeFileLib

    ''' <summary>Shapefile reader; all records are read when the file is opened.</summary>
    Public Class ShapeFile
        Implements IDisposable

        Private ReadOnly pRecords As New List(Of Coordinate()())
        Private pShapeType As ShapeType

        ''' <summary>Kept for compatibility; files are always read into memory.</summary>
        Public Shared Property MapFilesInMemory As Boolean

        ''' <summary>Creates an empty shapefile object.</summary>
        Public Sub New()
        End Sub

        ''' <summary>Reads all records of the .shp file at path.</summary>
        Public Sub New(path As String)
            Dim bytes = File.ReadAllBytes(path)
            pShapeType = CType(BitConverter.ToInt32(bytes, 32), ShapeType)
            ' Polygons are read as polylines so rings keep their stored order and orientation.
            If IsPolygon(pShapeType) Then SetShapeType(bytes, True, pShapeType - 2)
            Using reader = Esri.Shp.Shp.OpenRead(New MemoryStream(bytes), New Esri.Shapefiles.Readers.ShapefileReaderOptions())
                While reader.Read()
                    pRecords.Add(GetParts(reader.Geometry))
                End While
            End Using
        End Sub

        ''' <summary>Shape type of the file.</summary>
        Public ReadOnly Property ShapeType As ShapeType
            Get
                Return pShapeType
            End Get
        End Property

        ''' <summary>Number of records.</summary>
        Public ReadOnly Property RecordCount As Integer
            Get
                Return pRecords.Count
            End Get
        End Property

        ''' <summary>The parts of a record as point arrays, in file order.</summary>
        Public Function GetShapeDataD(index As Integer) As ReadOnlyCollection(Of PointD())
            Return GetPartValues(index, Function(c) New PointD(c.X, c.Y))
        End Function

        ''' <summary>The Z values of each part of a record (0 where the file has none).</summary>
        Public Function GetShapeZData(index As Integer) As ReadOnlyCollection(Of Single())
            Return GetPartValues(index, Function(c) If(Double.IsNaN(c.Z), 0.0F, CSng(c.Z)))
        End Function

        ''' <summary>The M values of each part of a record (NaN where the file has none).</summary>
        Public Function GetShapeMDataD(index As Integer) As ReadOnlyCollection(Of Double())
            Return GetPartValues(index, Function(c) c.M)
        End Function

        ''' <summary>Returns an enumerator object for the records.</summary>
        Public Function GetShapeFileEnumerator() As ShapeFileEnumerator
            Return New ShapeFileEnumerator()
        End Function

        ''' <summary>Releases the records (the file itself is not kept open).</summary>
        Public Sub Close()
            pRecords.Clear()
        End Sub

        ''' <summary>Same as Close.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub

        Private Function GetPartValues(Of T)(index As Integer, convert As Func(Of Coordinate, T)) As ReadOnlyCollection(Of T())
            Return Array.AsReadOnly(pRecords(index).Select(Function(part) part.Select(convert).ToArray()).ToArray())
        End Function

        Private Shared Function GetParts(geometry As Geometry) As Coordinate()()
            If geometry Is Nothing OrElse geometry.IsEmpty Then Return New Coordinate()() {}
            If TypeOf geometry Is Point OrElse TypeOf geometry Is MultiPoint Then Return {geometry.Coordinates}
            Return Enumerable.Range(0, geometry.NumGeometries).Select(Function(k) geometry.GetGeometryN(k).Coordinates).ToArray()
        End Function

        ''' <summary>True for Polygon, PolygonZ and PolygonM.</summary>
        Friend Shared Function IsPolygon(type As ShapeType) As Boolean
            Return type Mod 10 = 5
        End Function

        ''' <summary>Sets the shape type in the header of .shp/.shx bytes and, for a .shp, in every non-null record.</summary>
        Friend Shared Sub SetShapeType(bytes As Byte(), isShp As Boolean, type As Integer)
            BitConverter.GetBytes(type).CopyTo(bytes, 32)
            Dim pos = 100
            While isShp AndAlso pos + 12 <= bytes.Length
                If BitConverter.ToInt32(bytes, pos + 8) <> 0 Then BitConverter.GetBytes(type).CopyTo(bytes, pos + 8)
                pos += 8 + 2 * Net.IPAddress.NetworkToHostOrder(BitConverter.ToInt32(bytes, pos + 4))
            End While
        End Sub
    End Class

    ''' <summary>Placeholder enumerator returned by ShapeFile.GetShapeFileEnumerator.</summary>
    Public Class ShapeFileEnumerator
        Friend Sub New()
        End Sub
    End Class

End Namespace
