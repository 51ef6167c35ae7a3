''' <summary>The report file, and the CSV and error-object geodatabase exports of errors.</summary>
Public Class ReportTests
    Inherits TestBase

    <Fact>
    Public Sub ReportStartMessageFinish()
        ' Start builds the report path from ReportDir and ReportFileName, so both are set first.
        ABKFuncs.Conf.ReportDir = Dir
        ABKFuncs.Conf.ReportFileName = "r.txt"
        Dim t = New Date(2024, 1, 2, 3, 4, 5)
        ABKFuncs.Rep.Start(t)
        ABKFuncs.Rep.Message("{0} kontrollitud", "hooned")
        ABKFuncs.Rep.Finish()
        Dim l = File.ReadAllLines(Path.Combine(Dir, "r.txt"))
        Assert.Equal(3, l.Length)
        ' The first line holds ">", the start time in the current culture's short date and long
        ' time, then "ABKontroll".
        Assert.StartsWith(String.Format("> {0} {1} ABKontroll ", FormatDateTime(t, DateFormat.ShortDate), FormatDateTime(t, DateFormat.LongTime)), l(0))
        ' Message fills the format string and writes the line with a leading space.
        Assert.Equal(" hooned kontrollitud", l(1))
        Assert.EndsWith(" Lõpp hea, kõik hea.", l(2))
    End Sub

    <Fact>
    Public Sub DatedReportKeepsLinesOnCriticalError()
        ABKFuncs.Conf.ReportDir = Dir
        ABKFuncs.Conf.ReportFileName = "r.txt"
        ' ReportDateName inserts "_yyyyMMdd" before the extension, so r.txt becomes r_20240102.txt
        ' on that day.
        ABKFuncs.Conf.ReportDateName = True
        ABKFuncs.Rep.Start(Now)
        ABKFuncs.Rep.Viga("hoiatus", "W")
        ' Type "E" throws after writing its line, and the lines already written stay in the file:
        ' the start line, W and E.
        Assert.Throws(Of ABException)(Sub() ABKFuncs.Rep.Viga("halb", "E"))
        Dim l = File.ReadAllLines(Path.Combine(Dir, "r_" & Now.ToString("yyyyMMdd") & ".txt"))
        Assert.Equal(3, l.Length)
        Assert.StartsWith("VIGA! W ", l(1))
        Assert.StartsWith("VIGA! E ", l(2))
        Assert.EndsWith(" - halb", l(2))
    End Sub

    ''' <summary>Errors of a checked class: object 2 fails both checks.</summary>
    Private Function Errors() As List(Of TestError)
        Dim ds As New DataSet
        ' Object 2 has area 1, so it fails PINDALA_ON([10,)). Its name contains ";" and a quote,
        ' so it exercises CSV quoting.
        Layer(ds, "hooned", "Polygon", {"NIMI:String", "MUUTJA:String"},
              {"POLYGON((0 0,0 10,10 10,10 0,0 0))", "a", "ann"},
              {"POLYGON((0 0,0 1,1 1,1 0,0 0))", "x;""y", "mari"})
        ReadConf("[parameetrid]", "id=OBJECTID", "id_tabel=OBJECTID", "muutja=MUUTJA", "raport_kataloog=" & Dir,
                 "[hooned]", "NIMI=VAARTUS_ON(a)", "GEOMEETRIA=PINDALA_ON([10,))")
        Return ABKFuncs.ProcessFeatureClass(OpenGdb(ds), ConfClass("hooned"))
    End Function

    <Fact>
    Public Sub CsvHasHeaderAndOneQuotedLinePerError()
        ' Fields are separated by ";". A value containing ";" is quoted with its inner quote
        ' doubled, the changer is wrapped in "|", and a geometry error has "*" as its value.
        ABKOntroll_export.WriteErrorsToCSV("hooned", Errors())
        Assert.Equal({"ID;KLASS;ATRIBUUT;VAARTUS;MUUTJA;KONTROLL",
                      "2;hooned;NIMI;""x;""""y"";|mari|;VAARTUS_ON('a')",
                      "2;hooned;GEOMEETRIA;*;|mari|;PINDALA_ON([10,))"},
                     File.ReadAllLines(Path.Combine(Dir, "hooned.csv")))
    End Sub

    <Fact>
    Public Sub ErrorGdbIsCreatedThenAppendedTo()
        Dim errs = Errors()
        ' The class name "hooned (TYYP=1)" is stored as "hooned__TYYP_1_": the space, parentheses
        ' and "=" each become "_".
        ABKOntroll_export.WriteErrorsToGDB(ABKOntroll_export.CreateErrObjGDBase(Dir, "20240102.gdb"), "hooned (TYYP=1)", errs)
        ' The second run opens the same database and adds to the existing class.
        ABKOntroll_export.WriteErrorsToGDB(ABKOntroll_export.CreateErrObjGDBase(Dir, "20240102.gdb"), "hooned (TYYP=1)", errs.Take(1).ToList())
        Dim ws = CType(AbKontroll.OpenGDBWorkspace(Path.Combine(Dir, "20240102.gdb")), IFeatureWorkspace)
        Dim fc = ws.OpenFeatureClass("hooned__TYYP_1_")
        ' Two errors from the first write plus one from the second.
        Assert.Equal(3, fc.FeatureCount(Nothing))
        Dim cur = fc.Search(Nothing, False)
        Dim Pts = Function(g As IPointCollection) String.Join(" ", Enumerable.Range(0, g.PointCount).Select(Function(i) g.Point(i).X & "," & g.Point(i).Y))
        ' Features come back in write order, and each carries the shape of object 2.
        For Each e In errs.Concat(errs.Take(1))
            Dim f = cur.NextFeature()
            Assert.Equal("0,0 0,1 1,1 1,0 0,0", Pts(CType(f.Shape, IPointCollection)))
            Assert.Equal({e.ID, "hooned", e.FieldName, e.FieldValue, "|mari|", e.Test},
                         {"ID", "KLASS", "ATRIBUUT", "VAARTUS", "MUUTJA", "KONTROLL"}.Select(Function(n) CStr(f.Value(fc.FindField(n)))))
        Next
    End Sub
End Class
