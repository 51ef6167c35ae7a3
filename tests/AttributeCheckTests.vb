''' <summary>The attribute checks of ABKFuncs.TestField, run through a parameter file.</summary>
Public Class AttributeCheckTests
    Inherits TestBase

    Private Const Sq As String = "POLYGON((0 0,0 10,10 10,10 0,0 0))"

    <Fact>
    Public Sub DomainCheckUsesCodedAndInclusiveRangeDomains()
        Dim ds As New DataSet
        Dim t = Table(ds, "dom", {"C:Int32", "R:Double", "N:Int32"}, {2, 50.0, 7}, {5, 0.0, Nothing}, {Nothing, 100.0, 1}, {3, 100.5, 2})
        t.Columns("C").ExtendedProperties("Domain") = "coded:1,2,3"
        t.Columns("R").ExtendedProperties("Domain") = "range:0,100"
        Assert.Equal({"2", "3"}, Check(ds, "dom", "C=VAARTUS_ON_DOMEENIS"))
        ' Both ends of the range belong to it.
        Assert.Equal({"4"}, Check(ds, "dom", "R=VAARTUS_ON_DOMEENIS"))
        Assert.Empty(Check(ds, "dom", "N=VAARTUS_ON_DOMEENIS"))
    End Sub

    <Fact>
    Public Sub DomainCheckUsesSubtypeDomainsAndSubtypeCodes()
        Dim ds As New DataSet
        Dim t = Table(ds, "sub", {"ST:Int32", "V:Int32"}, {1, 10}, {1, 2}, {2, 2}, {2, 10}, {3, 1})
        t.Columns("V").ExtendedProperties("Domain") = "coded:1,2,3"
        t.ExtendedProperties("SubtypeField") = "ST"
        t.ExtendedProperties("Subtypes") = "1,0,2"
        t.ExtendedProperties("Domain:1:V") = "coded:10,20"
        ' Subtype 1 has its own domain; the others fall back to the column's domain.
        Assert.Equal({"2", "4"}, Check(ds, "sub", "V=VAARTUS_ON_DOMEENIS"))
        ' The subtype field itself must hold one of the subtype codes; 0 is one of them too.
        Assert.Equal({"5"}, Check(ds, "sub", "ST=VAARTUS_ON_DOMEENIS"))
    End Sub

    <Fact>
    Public Sub ValueChecksOnNumbersIntervalsDatesStringsAndNull()
        Dim ds As New DataSet
        Table(ds, "val", {"N:Int32", "D:DateTime", "S:String"},
              {5, #6/1/2020#, "Abc"}, {15, #1/1/2019#, "xAb"}, {30, #1/1/2021#, Nothing}, {Nothing, Nothing, "B"})
        Assert.Equal({"4"}, Check(ds, "val", "N=VAARTUS_POLE_NULL"))
        ' A null value passes every token but NULL.
        Assert.Equal({"3"}, Check(ds, "val", "N=VAARTUS_ON({5,[10,20)})"))
        Assert.Equal({"1", "2"}, Check(ds, "val", "N=VAARTUS_POLE({5,[10,20)})"))
        Assert.Equal({"1", "2", "3"}, Check(ds, "val", "N=VAARTUS_ON(NULL)"))
        Assert.Equal({"4"}, Check(ds, "val", "N=VAARTUS_POLE(NULL)"))
        ' A NULL token matches only null, and the tokens after it are still tried.
        Assert.Equal({"2", "3"}, Check(ds, "val", "N=VAARTUS_ON({NULL,5})"))
        For Each Forbidden In {"{NULL,5}", "{5,NULL}"}
            Assert.Equal({"1", "4"}, Check(ds, "val", "N=VAARTUS_POLE(" & Forbidden & ")"))
        Next
        Assert.Equal({"2", "3"}, Check(ds, "val", "D=VAARTUS_ON([2020-01-01,2021-01-01))"))
        Assert.Equal({"2"}, Check(ds, "val", "D=VAARTUS_POLE(2019-01-01)"))
        ' String tokens are regular expressions anchored at both ends.
        Assert.Equal({"2", "4"}, Check(ds, "val", "S=VAARTUS_ON(A.*)"))
        Assert.Equal({"1", "4"}, Check(ds, "val", "S=VAARTUS_POLE({A.*,B})"))
    End Sub

    <Fact>
    Public Sub CalculatedValueCheckWithTolerances()
        Dim ds As New DataSet
        Layer(ds, "calc", "Polygon", {"LAIUS:Double", "PIKKUS:Double", "PIND:Double"},
              {Sq, 3.0, 7.2, 100.0}, {Sq, 3.0, 8.0, 50.0}, {Sq, 3.0, 7.0, 100.5}, {Sq, 3.0, Nothing, Nothing})
        ' The expression is one parameter, quoted or not, with no commas or blanks in it.
        ' LAIUS*2+1 = 7: '<' allows a difference below the limit, '>' demands one of at least it.
        Assert.Equal({"2"}, Check(ds, "calc", "PIKKUS=SOLTUV_VAARTUSARVUTUS('LAIUS*2+1<0.5')"))
        Assert.Equal({"1", "3"}, Check(ds, "calc", "PIKKUS=SOLTUV_VAARTUSARVUTUS('1+LAIUS*2>0.5')"))
        Assert.Equal({"1", "2"}, Check(ds, "calc", "PIKKUS=SOLTUV_VAARTUSARVUTUS(LAIUS*2+1)"))
        ' "geomeetria" stands for the area field of a polygon class.
        Assert.Equal({"2"}, Check(ds, "calc", "PIND=SOLTUV_VAARTUSARVUTUS('geomeetria<1')"))
    End Sub

    <Fact>
    Public Sub DependentValueChecks()
        Dim ds As New DataSet
        Layer(ds, "dep", "Point", {"A:Int32", "B:Int32", "C:String"}, {"POINT(0 0)", 1, 2, "y"}, {Nothing, 1, 5, "x"},
              {Nothing, 4, 5, "x"}, {Nothing, 1, Nothing, "y"}, {Nothing, Nothing, 5, Nothing}, {Nothing, 4, 2, "y"})
        Assert.Equal({"2", "4"}, Check(ds, "dep", "A=SOLTUV_VAARTUS_ON(1, B, {2,3})"))
        Assert.Equal({"1"}, Check(ds, "dep", "A=SOLTUV_VAARTUS_POLE(1, B, {2,3})"))
        ' Every pair must hold (ON), or every pair must match to fail (POLE).
        Assert.Equal({"1", "4", "6"}, Check(ds, "dep", "A=SOLTUV_VAARTUS_ON({1,4}, B, 5, C, x)"))
        Assert.Equal({"2", "3"}, Check(ds, "dep", "A=SOLTUV_VAARTUS_POLE({1,4}, B, {2,5}, C, x)"))
        ' Two such checks on one field keep their own parameters.
        Assert.Equal({"2", "4", "6"}, Check(ds, "dep", "A=SOLTUV_VAARTUS_ON(1, B, {2,3}) SOLTUV_VAARTUS_ON(4, C, x)"))
        ' NULL among the values or the triggers matches null, and the rest are still tried.
        Assert.Equal({"1"}, Check(ds, "dep", "A=SOLTUV_VAARTUS_ON(1, B, {NULL,5})"))
        Assert.Equal({"3", "5"}, Check(ds, "dep", "A=SOLTUV_VAARTUS_ON({4,NULL}, B, 2)"))
        Assert.Equal({"3", "5"}, Check(ds, "dep", "A=SOLTUV_VAARTUS_POLE({4,NULL}, B, 5)"))
    End Sub

    <Fact>
    Public Sub UniquenessChecks()
        Dim ds As New DataSet
        For Each n In {"t3u_a", "t3u_b"}
            Table(ds, n, {"U:Int32"}, {7}, {8}, {7}, {Nothing}, {-1}, {Nothing})
        Next
        Table(ds, "t3g_a", {"G:Int32"}, {910001}, {910002}, {910001}, {-1}, {Nothing})
        Table(ds, "t3g_b", {"G:Int32"}, {910003}, {-1}, {-1}, {910002}, {Nothing})
        Table(ds, "t3u_c", {"U:Int32", "V:Int32", "D:Double"}, {1, 2, 910004.4}, {2, 3, 910004.2})
        Assert.Equal({"3", "4", "5", "6"}, Check(ds, "t3u_a", "U=VAARTUS_ON_UNIKAALNE"))
        Assert.Equal({"3", "5"}, Check(ds, "t3u_b", "U=VAARTUS_ON_UNIKAALNE_NULLID_LUBATUD"))
        Assert.Equal({"3", "4", "5"}, Check(ds, "t3g_a", "G=VAARTUS_ON_GLOBAALUNIKAALNE"))
        ' Global values are shared by both checks across tables; -1 passes here.
        Assert.Equal({"4", "5"}, Check(ds, "t3g_b", "G=VAARTUS_ON_GLOBAALUNIKAALNE_MIN_1_OK"))
        ' Each field keeps its own values, and doubles are not rounded.
        Assert.Empty(Check(ds, "t3u_c", "U=VAARTUS_ON_UNIKAALNE", "V=VAARTUS_ON_UNIKAALNE", "D=VAARTUS_ON_GLOBAALUNIKAALNE"))
    End Sub

    <Fact>
    Public Sub RegexChecksAreUnanchored()
        Dim ds As New DataSet
        Table(ds, "rx", {"S:String"}, {"abc1"}, {"xyz"}, {Nothing})
        Assert.Equal({"2", "3"}, Check(ds, "rx", "S=VAARTUS_ON_REGULAARAVALDIS(\d)"))
        Assert.Equal({"1", "3"}, Check(ds, "rx", "S=VAARTUS_POLE_REGULAARAVALDIS(\d)"))
    End Sub

    <Fact>
    Public Sub JoinedTableAndIdenticalPairChecks()
        Dim ds As New DataSet
        Layer(ds, "viited", "Point", {"K:Int32"}, {Nothing, 1}, {Nothing, 3}, {Nothing, Nothing})
        Table(ds, "koodid", {"KOOD:Int32"}, {1}, {2}, {Nothing})
        Assert.Equal({"2"}, Check(ds, "viited", "K=LEIDUB_TABELIS(koodid, KOOD)"))
        Dim ds2 As New DataSet
        Table(ds2, "paar", {"A:String", "B:Int32"}, {"X", 5}, {"X", 5}, {"X", 6}, {"Y", Nothing}, {"Y", Nothing}, {"Y", 1}, {Nothing, 3})
        Assert.Equal({"3", "6"}, Check(ds2, "paar", "A=IDENTNE_PAAR(B)"))
    End Sub

    <Fact>
    Public Sub UnknownCheckIsReportedOnce()
        Dim ds As New DataSet
        Table(ds, "t", {"N:Int32"}, {1}, {2}, {3})
        ReadConf("[parameetrid]", "id=OBJECTID", "id_tabel=OBJECTID", "raport_kataloog=" & Dir, "[t]", "N=TUNDMATU(1) VAARTUS_ON(1)")
        Dim ws = OpenGdb(ds)
        ABKFuncs.Rep.Start(Now)
        Dim ids = ABKFuncs.ProcessFeatureClass(ws, ConfClass("t")).Select(Function(e) e.ID)
        ABKFuncs.Rep.CloseFile()
        Assert.Equal({"2", "3"}, ids)
        Assert.Single(File.ReadAllLines(Path.Combine(Dir, "abkontroll.raport")),
                      Function(l) l.Contains("Tundmatu kontroll 'TUNDMATU' tärkvälja 'N' kontrolliks!"))
    End Sub
End Class
