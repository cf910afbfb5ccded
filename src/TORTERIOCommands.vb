''' <summary>The commands the CAD program runs: the three shapefile imports.</summary>
Public Class TORTERIOCommands

    ''' <summary>DKM shapefiles on two-letter layers.</summary>
    <Teigha.Runtime.CommandMethod("HMapGis_ShpDkmImportFolder")>
    Public Sub HMapGis_ShpDkmImportFolder()
        SolvaRia.HMapGis_ShpDkmImportFolder(True, False)
    End Sub

    ''' <summary>DKM shapefiles on K_AL_DK_ layers.</summary>
    <Teigha.Runtime.CommandMethod("HMapGis_ShpDkmImportFolderCarlo")>
    Public Sub HMapGis_ShpDkmImportFolderCarlo()
        SolvaRia.HMapGis_ShpDkmImportFolder(True, True)
    End Sub

    ''' <summary>Any shapefiles, styled by their records' own columns.</summary>
    <Teigha.Runtime.CommandMethod("HMapGis_ShpImport_Div")>
    Public Sub HMapGis_ShpImport_Div()
        SolvaRia.HMapGis_ShpImport_Div(True)
    End Sub

End Class
