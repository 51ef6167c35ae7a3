Imports NetTopologySuite.Features
Imports NetTopologySuite.IO

''' <summary>
''' ruumifilter_andmekiht (ABKFuncs.GetSpatialFilterGeometry): only the features that intersect the
''' filter shape are checked.
''' </summary>
Public Class SpatialFilterTests
    Inherits TestBase

    ''' <summary>
    ''' Polygons 1 inside (0 0)-(10 10), 2 inside (20 0)-(30 10), 3 far off, 4 across the edge of
    ''' the first square; all of them fail the area check.
    ''' </summary>
    Private Shared Function Data() As DataSet
        ' The areas are 1, 1, 1 and 4, all below 100, so every feature that gets checked is
        ' reported. The result therefore lists exactly the features the filter let through.
        Dim ds As New DataSet
        Layer(ds, "hooned", "Polygon", {}, {"POLYGON((1 1,1 2,2 2,2 1,1 1))"}, {"POLYGON((21 1,21 2,22 2,22 1,21 1))"},
              {"POLYGON((50 50,50 51,51 51,51 50,50 50))"}, {"POLYGON((9 9,9 11,11 11,11 9,9 9))"})
        Return ds
    End Function

    ''' <summary>
    ''' Square1 is met by features 1 and 4 (4 crosses its corner); Square2 contains feature 2.
    ''' </summary>
    Private Const Square1 = "POLYGON((0 0,0 10,10 10,10 0,0 0))", Square2 = "POLYGON((20 0,20 10,30 10,30 0,20 0))"

    Private Function Filtered(ds As DataSet, ParamArray Params As String()) As List(Of String)
        ' The filter settings go into [parameetrid], ahead of the layer section.
        ReadConf({"[parameetrid]", "id=OBJECTID"}.Concat(Params).Concat({"[hooned]", "GEOMEETRIA=PINDALA_ON([100,))"}).ToArray())
        Return ABKFuncs.ProcessFeatureClass(OpenGdb(ds), ABKFuncs.Conf.FeatureClasses(0)).Select(Function(e) e.ID).ToList()
    End Function

    <Fact>
    Public Sub ShapefileFilter()
        Dim shp = Path.Combine(Dir, "filter.shp")
        Dim f As New Feature(New WKTReader().Read(Square1), New AttributesTable From {{"NR", 1}})
        ' A shapefile holding Square1 is named as the filter layer by its full path.
        NetTopologySuite.IO.Esri.Shapefile.WriteAllFeatures({f}, shp)
        Assert.Equal({"1", "4"}, Filtered(Data(), "ruumifilter_andmekiht=" & shp))
    End Sub

    <Fact>
    Public Sub TopologyDirtyAreasFilterWithoutAttributeFilter()
        Dim ds = Data()
        ' With no shape type, this layer is a topology whose areas are both squares, so features
        ' 1, 2 and 4 pass.
        Layer(ds, "topo", Nothing, {}, {Square1}, {Square2}).ExtendedProperties("Topology") = "1"
        ' The attribute filter is not applied to a topology, so its unknown field does no harm.
        Assert.Equal({"1", "2", "4"}, Filtered(ds, "ruumifilter_andmekiht=topo", "ruumifilter_tarkfilter=POLE:1"))
    End Sub

    <Fact>
    Public Sub FeatureClassFilterKeepsFeaturesWithTheFieldValue()
        Dim ds = Data()
        Layer(ds, "alad", "Polygon", {"TYYP:Int32"}, {Square1, 2}, {Square2, 1})
        ' Only the Square2 row has TYYP = 1, so only feature 2 is checked.
        Assert.Equal({"2"}, Filtered(ds, "ruumifilter_andmekiht=alad", "ruumifilter_tarkfilter=TYYP:1"))
    End Sub

    <Fact>
    Public Sub MissingFilterClassOrFieldIsCritical()
        Dim ds = Data()
        Layer(ds, "alad", "Polygon", {"TYYP:Int32"}, {Square1, 1})
        Assert.Contains("'puudub'", Assert.Throws(Of ABException)(Sub() Filtered(ds, "ruumifilter_andmekiht=puudub")).Message)
        ' The failed read above left state in Conf, so it is reset before the second case.
        ABKFuncs.Conf = New Config
        Assert.Contains("'POLE'", Assert.Throws(Of ABException)(Sub() Filtered(ds, "ruumifilter_andmekiht=alad", "ruumifilter_tarkfilter=POLE:1")).Message)
    End Sub
End Class
