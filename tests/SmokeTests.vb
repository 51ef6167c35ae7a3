Public Class SmokeTests
    Inherits TestBase

    <Fact>
    Public Sub PolygonAreaCheckFindsSmallPolygon()
        Dim ds As New DataSet
        Layer(ds, "hooned", "Polygon", {"NIMI:String"},
              {"POLYGON((0 0,0 10,10 10,10 0,0 0))", "a"},
              {"POLYGON((0 0,0 1,1 1,1 0,0 0))", "b"})
        Assert.Equal({"2"}, Check(ds, "hooned", "GEOMEETRIA=PINDALA_ON([10,))"))
    End Sub
End Class
