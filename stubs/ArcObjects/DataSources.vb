' Stand-in for ArcObjects (ESRI.ArcGIS.DataSourcesGDB, ESRI.ArcGIS.DataSourcesFile): the ArcGIS
' engine can't be had here. The workspace factories, with the ProgIds the code asks for.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.DataSourcesGDB

    <ProgId("esriDataSourcesGDB.FileGDBWorkspaceFactory")>
    Public Class FileGDBWorkspaceFactoryClass
        Inherits WorkspaceFactory
        Public Sub New()
            MyBase.New(esriWorkspaceType.esriLocalDatabaseWorkspace)
        End Sub
    End Class

    <ProgId("esriDataSourcesGDB.AccessWorkspaceFactory")>
    Public Class AccessWorkspaceFactoryClass
        Inherits WorkspaceFactory
        Public Sub New()
            MyBase.New(esriWorkspaceType.esriLocalDatabaseWorkspace)
        End Sub
    End Class

    <ProgId("esriDataSourcesGDB.SdeWorkspaceFactory")>
    Public Class SdeWorkspaceFactoryClass
        Inherits WorkspaceFactory
        Public Sub New()
            MyBase.New(esriWorkspaceType.esriRemoteDatabaseWorkspace)
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.DataSourcesFile

    ''' <summary>A folder of shapefiles.</summary>
    <ProgId("esriDataSourcesFile.ShapefileWorkspaceFactory")>
    Public Class ShapefileWorkspaceFactoryClass
        Inherits WorkspaceFactory
        Public Sub New()
            MyBase.New(esriWorkspaceType.esriFileSystemWorkspace)
        End Sub
    End Class

End Namespace
