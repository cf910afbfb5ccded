' Nests thin subclasses of the EGIS shapefile and DBF reader types whose constructors only forward
' to the base constructors.
Imports EGIS.ShapeFileLib

Public Class TORTERIOGisStorage_Shape
#Region "Typing"
    Public Class TORTERIOShapeFile
        Inherits ShapeFile
        Public Sub New()
            MyBase.New
        End Sub
        Public Sub New(ByVal FileName As String)
            MyBase.New(FileName)
        End Sub
    End Class

    Public Class TORTERIODbfReader
        Inherits DbfReader

        ''' <summary>
        ''' This is the sole constructor, so every reader must be given a file name.
        ''' </summary>
        Public Sub New(ByVal FileName As String)
            MyBase.New(FileName)
        End Sub
    End Class
#End Region

End Class
