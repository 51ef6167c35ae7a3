''' <summary>
''' The geometry checks of ABKFuncs.TestField (GEOMEETRIA=KEYWORD(params)), run as Main runs them:
''' parameter file, workspace, ProcessFeatureClass.
''' </summary>
Public Class GeometryCheckTests
    Inherits TestBase

    ''' <summary>Checks the class of one section (with an extra [parameetrid] line), writing the report into Dir.</summary>
    Private Function Run(ds As DataSet, Extra As String, Section As String, ParamArray Tests As String()) As List(Of TestError)
        ABKFuncs.Conf = New Config
        ReadConf({"[parameetrid]", "id=OBJECTID", "raport_kataloog=" & Dir, Extra, "[" & Section & "]"}.Concat(Tests).ToArray())
        ABKFuncs.Rep.Start(Now)
        Return ABKFuncs.ProcessFeatureClass(OpenGdb(ds), ABKFuncs.Conf.FeatureClasses(0))
    End Function

    Private Function Ids(ds As DataSet, Section As String, Test As String) As String()
        Return Run(ds, "", Section, "GEOMEETRIA=" & Test).Select(Function(e) e.ID).ToArray()
    End Function

    ''' <summary>The report lines of the given type mark ("!", "*") written so far, without the mark.</summary>
    Private Function Marked(Mark As String) As String()
        ABKFuncs.Rep.CloseFile()
        Return File.ReadAllLines(Path.Combine(Dir, "abkontroll.raport")).Where(Function(l) l.StartsWith(Mark & vbTab)).Select(Function(l) l.Substring(2).Trim()).ToArray()
    End Function

    Private Shared Function Shapes(Name As String, ShapeType As String, ParamArray Wkt As String()) As DataSet
        Dim ds As New DataSet
        Layer(ds, Name, ShapeType, {}, Wkt.Select(Function(w) New Object() {w}).ToArray())
        Return ds
    End Function

    <Fact>
    Public Sub NullEmptyOrZeroSizedShapeFails()
        ' Polygons are judged by SHAPE_Area (row 4 has length but no area), lines by SHAPE_Length.
        Assert.Equal({"2", "3", "4"}, Ids(Shapes("alad", "Polygon", "POLYGON((0 0,0 1,1 1,0 0))", Nothing, "POLYGON EMPTY", "POLYGON((0 0,1 1,2 2,0 0))"), "alad", "GEOMEETRIA_POLE_NULL"))
        Assert.Equal({"2"}, Ids(Shapes("jooned", "Polyline", "LINESTRING(0 0,1 0)", "LINESTRING(1 1,1 1)"), "jooned", "GEOMEETRIA_POLE_NULL"))
    End Sub

    <Fact>
    Public Sub LengthAndAreaMustFallInAnAllowedInterval()
        Assert.Equal({"2"}, Ids(Shapes("jooned", "Polyline", "LINESTRING(0 0,5 0)", "LINESTRING(0 0,20 0)"), "jooned", "PIKKUS_ON((,10])"))
        ' Any of the listed intervals will do.
        Assert.Equal({"2"}, Ids(Shapes("alad", "Polygon", "POLYGON((0 0,0 10,10 10,10 0,0 0))", "POLYGON((0 0,0 4,4 4,4 0,0 0))", "POLYGON((0 0,0 0.5,0.5 0.5,0.5 0,0 0))"), "alad", "PINDALA_ON({[,1],[50,)})"))
    End Sub

    <Fact>
    Public Sub AnglesBetweenSegmentsMustBeAllowed()
        ' Row 3 is a rectangle whose only straight (180°) joint is where the ring closes.
        Dim ds = Shapes("alad", "Polygon", "POLYGON((0 0,0 10,10 10,10 0,0 0))", "POLYGON((0 0,2 10,12 10,10 0,0 0))", "POLYGON((5 0,0 0,0 10,10 10,10 0,5 0))")
        Dim e = Run(ds, "", "alad", "GEOMEETRIA=NURGAD_ON({[89,91]})")
        Assert.Equal({"2", "3"}, e.Select(Function(x) x.ID))
        Assert.Single(e(0).ErrorLocations)
        Assert.Equal({5.0, 0.0}, {e(1).ErrorLocations(0).X, e(1).ErrorLocations(0).Y})
        ' koik_ruumivead: every bad joint of the skewed polygon is located.
        Assert.Equal(4, Run(ds, "koik_ruumivead=1", "alad", "GEOMEETRIA=NURGAD_ON({[89,91]})")(0).ErrorLocations.Count)
        ' A bad joint is located at the vertex its segments share.
        Dim p = Run(ds, "", "alad", "GEOMEETRIA=NURGAD_ON(45)")(0).ErrorLocations(0)
        Assert.Equal({0.0, 10.0}, {p.X, p.Y})
        ' An open line's ends are not a joint.
        Assert.Empty(Ids(Shapes("jooned", "Polyline", "LINESTRING(0 0,10 0,10 10,0 10)"), "jooned", "NURGAD_ON({[89,91]})"))
    End Sub

    <Fact>
    Public Sub MultipartShapesFailButHolesDoNot()
        Assert.Equal({"2"}, Ids(Shapes("jooned", "Polyline", "LINESTRING(0 0,1 0)", "MULTILINESTRING((0 0,1 0),(5 5,6 6))"), "jooned", "GEOMEETRIA_POLE_MITMEOSALINE"))
        Assert.Equal({"2"}, Ids(Shapes("alad", "Polygon", "POLYGON((0 0,0 10,10 10,10 0,0 0),(2 2,2 3,3 3,3 2,2 2))",
                                       "MULTIPOLYGON(((0 0,0 1,1 1,0 0)),((5 5,5 6,6 6,5 5)))"), "alad", "GEOMEETRIA_POLE_MITMEOSALINE"))
    End Sub

    <Fact>
    Public Sub CurvedSegmentFailsLinearity()
        Assert.Equal({"2"}, Ids(Shapes("jooned", "Polyline", "LINESTRING(0 0,1 1,2 0)", "CIRCULARSTRING(0 0, 1 1, 2 0)"), "jooned", "GEOMEETRIA_ON_LINEAARNE"))
    End Sub

    <Fact>
    Public Sub RepeatedVertexFailsAndOgcChecksPartsOnly()
        ' 2 repeats a vertex in its part, 3 shares a vertex between parts, 4 is a closed line.
        Dim ds = Shapes("jooned", "Polyline", "LINESTRING(0 0,5 0,10 0)", "LINESTRING(0 0,5 0,5 5,5 0,10 0)", "MULTILINESTRING((0 0,5 5,10 0),(0 10,5 5,10 10))",
                        "LINESTRING(0 0,10 0,10 10,0 0)")
        Assert.Equal({"2", "3"}, Ids(ds, "jooned", "GEOMEETRIA_EI_LOIKU_ENDAGA"))
        Assert.Equal({"2"}, Ids(ds, "jooned", "GEOMEETRIA_EI_LOIKU_ENDAGA(OGC)"))
        ' (1 23) and (12 3) are different vertices.
        Assert.Empty(Ids(Shapes("jooned", "Polyline", "LINESTRING(1 23,12 3,20 20)"), "jooned", "GEOMEETRIA_EI_LOIKU_ENDAGA"))
    End Sub

    <Fact>
    Public Sub VertexCountSegmentLengthAndLoops()
        Dim e = Run(Shapes("jooned", "Polyline", "LINESTRING(0 0,2 0,4 0)", "LINESTRING(0 0,1 0)", "LINESTRING(0 0,4 0,4 4,0 0)"), "", "jooned",
                    "GEOMEETRIA=TIPPUDE_ARV([2,3]) SEGMENDI_PIKKUS([2,)) SILMUST_POLE")
        Assert.Equal({"2 SEGMENDI_PIKKUS", "3 TIPPUDE_ARV", "3 SILMUST_POLE"}, e.Select(Function(x) x.ID & " " & x.Test.Split("("c)(0)))
        ' A ring's closing vertex is no loop, a vertex met twice is.
        Assert.Equal({"2"}, Ids(Shapes("alad", "Polygon", "POLYGON((0 0,0 4,4 4,4 0,0 0))", "POLYGON((0 0,0 4,2 2,4 4,4 0,2 2,0 0))"), "alad", "SILMUST_POLE"))
    End Sub

    <Fact>
    Public Sub LineEndOrPointTooCloseToAnother()
        Dim ds As New DataSet
        ' 2 starts on the end of 1; 3 starts 0.3 from 2, 4 ends 0.3 from 1 (neither touching).
        Layer(ds, "jooned", "Polyline", {"TYYP:Int32"}, {"LINESTRING(0 0,10 0)", 1}, {"LINESTRING(10 0,10 10)", 2},
              {"LINESTRING(10.3 5,20 5)", 1}, {"LINESTRING(5 -10,5 -0.3)", 2})
        Assert.Equal({"3", "4"}, Ids(ds, "jooned", "LIIGA_LAHEDAL(0.5)"))
        ' Only features with TYYP=1 count as the others.
        Assert.Equal({"4"}, Ids(ds, "jooned", "LIIGA_LAHEDAL(0.5, 'TYYP:1')"))
        Assert.Equal({"1", "2"}, Ids(Shapes("punktid", "Point", "POINT(0 0)", "POINT(0.3 0)", "POINT(10 10)"), "punktid", "LIIGA_LAHEDAL(0.5)"))
        ' 2 has both ends near others; 4 starts near 1 and ends on 3. The first near end is an
        ' error even when the other end touches; koik_ruumivead locates both ends.
        Dim ds2 As New DataSet
        Layer(ds2, "teed", "Polyline", {"TYYP:Int32"}, {"LINESTRING(0 0,10 0)", 1}, {"LINESTRING(5 0.3,5 9.7)", 1}, {"LINESTRING(0 10,10 10)", 1}, {"LINESTRING(8 0.3,8 10)", 1})
        Assert.Equal({"2:1", "4:1"}, Run(ds2, "", "teed", "GEOMEETRIA=LIIGA_LAHEDAL(0.5, 'TYYP:1')").Select(Function(e) e.ID & ":" & e.ErrorLocations.Count))
        Assert.Equal({"2:2", "4:1"}, Run(ds2, "koik_ruumivead=1", "teed", "GEOMEETRIA=LIIGA_LAHEDAL(0.5)").Select(Function(e) e.ID & ":" & e.ErrorLocations.Count))
    End Sub

    <Fact>
    Public Sub NullStoredSizeFailsNotNullCheck()
        Dim ds As New DataSet
        Layer(ds, "alad", "Polygon", {"PIND:Double"}, {"POLYGON((0 0,0 1,1 1,0 0))", Nothing})
        Dim fc = OpenGdb(ds).OpenFeatureClass("alad")
        Assert.Equal(1, GeomValueNotNull(fc.Search(Nothing, False).NextFeature(), New ArrayList, fc.FindField("PIND")))
    End Sub

    <Fact>
    Public Sub LineEndsMeetingAtOtherHeightFail()
        ' 1 and 2 meet at (5 0) at heights 1 and 2; 3 meets 2 at the same height; 4 passes through the end of 3.
        Assert.Equal({"1", "2"}, Ids(Shapes("jooned", "Polyline", "LINESTRING Z (0 0 1, 5 0 1)", "LINESTRING Z (5 0 2, 10 0 2)", "LINESTRING Z (10 0 2, 15 0 2)",
                                            "LINESTRING Z (15 5 7, 15 -5 7)"), "jooned", "Z_MITTEVORDSED"))
    End Sub

    <Fact>
    Public Sub UnknownGeometryCheckIsReportedOnce()
        Assert.Equal({"2"}, Ids(Shapes("alad", "Polygon", "POLYGON((0 0,0 10,10 10,10 0,0 0))", "POLYGON((0 0,0 1,1 1,1 0,0 0))"), "alad", "POLE_SELLIST PINDALA_ON([50,))"))
        Assert.Equal({"Tundmatu kontroll 'POLE_SELLIST' ruumikuju kontrolliks!"}, Marked("*"))
    End Sub

    <Fact>
    Public Sub UnusableCheckIsReportedOnceAndNotCounted()
        Dim Pts = Shapes("punktid", "Point", "POINT(0 0)", "POINT(5 5)")
        Assert.Empty(Run(Pts, "", "punktid", "GEOMEETRIA=GEOMEETRIA_POLE_NULL GEOMEETRIA_ON_LINEAARNE GEOMEETRIA_EI_LOIKU_ENDAGA SEGMENDI_PIKKUS(1) SILMUST_POLE TIPPUDE_ARV(1) PIKKUS_ON(1) Z_MITTEVORDSED"))
        Dim Lines = Shapes("jooned", "Polyline", "LINESTRING(0 0,1 0)", "LINESTRING(5 5,6 5)")
        Assert.Empty(Run(Lines, "", "jooned", "GEOMEETRIA=PINDALA_ON(1) TIPPUDE_ARV SEGMENDI_PIKKUS(1,2) SILMUST_POLE(1) Z_MITTEVORDSED(1) LIIGA_LAHEDAL NURGAD_ON(1,2) PIKKUS_ON(1,2)"))
        Assert.Empty(Run(Shapes("alad", "Polygon", "POLYGON((0 0,0 1,1 1,0 0))"), "", "alad", "GEOMEETRIA=LIIGA_LAHEDAL(1)"))
        Assert.Equal({"GEOMEETRIA_POLE_NULL", "GEOMEETRIA_ON_LINEAARNE", "GEOMEETRIA_EI_LOIKU_ENDAGA", "SEGMENDI_PIKKUS", "SILMUST_POLE", "TIPPUDE_ARV", "PIKKUS_ON", "Z_MITTEVORDSED",
                      "PINDALA_ON", "TIPPUDE_ARV", "SEGMENDI_PIKKUS", "SILMUST_POLE", "Z_MITTEVORDSED", "LIIGA_LAHEDAL", "NURGAD_ON", "PIKKUS_ON", "LIIGA_LAHEDAL"},
                     Marked("!").Select(Function(l) l.Split(" "c)(0)))
        ' Angles are not tested on points either.
        Assert.Empty(Run(Pts, "", "punktid", "GEOMEETRIA=NURGAD_ON(90)"))
    End Sub
End Class
