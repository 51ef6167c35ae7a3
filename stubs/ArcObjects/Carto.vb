' Stand-in for ArcObjects (ESRI.ArcGIS.Carto): the ArcGIS engine can't be had here. A layer is
' only its feature class.
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Carto

    Public Interface IFeatureLayer
        Property FeatureClass As IFeatureClass
        Function Search(QueryFilter As IQueryFilter, Recycling As Boolean) As IFeatureCursor
    End Interface

    Public Class FeatureLayer
        Implements IFeatureLayer

        Public Property FeatureClass As IFeatureClass Implements IFeatureLayer.FeatureClass

        Public Function Search(QueryFilter As IQueryFilter, Recycling As Boolean) As IFeatureCursor Implements IFeatureLayer.Search
            Return FeatureClass.Search(QueryFilter, Recycling)
        End Function
    End Class

End Namespace
