''' <summary>Config.Read: a full parameter file, the defaults, and the faults it reports.</summary>
Public Class ConfigTests
    Inherits TestBase

    ''' <summary>The field's tests as "NAME(v1|v2;p2)".</summary>
    Private Shared Function Describe(F As Field) As String()
        ' Only the first TestCount slots of Tests are described. Each parameter is a string array,
        ' because a group expands into several values, so values are joined with "|" and
        ' parameters with ";". For example, VAARTUS_ON({!m!,3}, [2,5)) with m = (1,2) gives
        ' "VAARTUS_ON(1|2|3;[2,5))".
        Return CType(F.Tests, Test()).Take(F.TestCount).Select(Function(t) t.Name & "(" &
            String.Join(";", t.Params.Cast(Of String()).Select(Function(p) String.Join("|", p))) & ")").ToArray()
    End Function

    <Fact>
    Public Sub ReadsFullParameterFile()
        ' MAKRO defines the macros m, q and r, each named before its parenthesised value. q's
        ' value 'a''b' is a quoted string with a doubled quote.
        ReadConf("; kommentaar", "[geoandmebaas]", "fail = /x/andmed.gdb",
                 "[parameetrid]", "id=OBJECTID", "id_tabel=TID", "muutja=MUUTJA", "ruumifilter_andmekiht=piir",
                 "ruumifilter_tarkfilter=KOOD = 1", "raport_kataloog=" & Dir, "raport_fail=r.txt", "raport_kuupaev=on",
                 "raport_gdb=1", "raport_csv=true", "koik_ruumivead=TRUE", "MAKRO=m (1,2) q ('a''b') r ('k=v')",
                 "[hooned (TYYP = 1)]", "NIMI=VAARTUS_POLE_NULL VAARTUS_ON({a,[1,2),'x''y'})", "KOOD=VAARTUS_ON(!q!)",
                 "NIMI=VAARTUS_ON({!m!,3}, [2,5)) VAARTUS_ON({a,[1,2),'X''y'})", "VALEM=VAARTUS_ON_REGULAARAVALDIS('x=y') VAARTUS_ON(!r!)",
                 "[GLOBAALKONTROLLID]", "GEOMEETRIA=GEOMEETRIA_POLE_NULL")
        Dim c = ABKFuncs.Conf
        ' Each expected value sits at the same index as the setting it was read from.
        Assert.Equal({"/x/andmed.gdb", "OBJECTID", "TID", "MUUTJA", "piir", "KOOD = 1", Dir, "r.txt"},
                     {c.FileName, c.IDFieldName, c.TableIDFieldName, c.ChangerName, c.SpatialFilter, c.AttrFilter, c.ReportDir, c.ReportFileName})
        ' "on", "true" and "TRUE" all read as true here; the defaults test shows "yes" and "0"
        ' reading as false.
        Assert.Equal({True, True, True}, {c.ReportDateName, c.CSVReport, c.FindAllSpatialErrors})
        Assert.Equal(Date.Now.ToString("yyyyMMdd") & ".gdb", c.ReportErrObjFile)
        Assert.Equal(1, c.FeatureClassCount)
        Dim fc = c.FeatureClasses(0)
        ' The section header is split into the class name and the filter text inside its
        ' parentheses.
        Assert.Equal({"hooned", "TYYP = 1"}, {fc.FeatureClassName, fc.FeatureClassFilter})
        ' The second NIMI line adds its new test; the one with the same parameters is dropped.
        Assert.Equal({"VAARTUS_POLE_NULL()", "VAARTUS_ON(a|[1,2)|x'y)", "VAARTUS_ON(1|2|3;[2,5))"}, Describe(fc.Fields("NIMI")))
        ' The macro !q! is replaced by its value, which is then unquoted, so 'a''b' becomes a'b.
        Assert.Equal({"VAARTUS_ON(a'b)"}, Describe(fc.Fields("KOOD")))
        ' An '=' in a test or a macro belongs to it.
        Assert.Equal({"VAARTUS_ON_REGULAARAVALDIS(x=y)", "VAARTUS_ON(k=v)"}, Describe(fc.Fields("VALEM")))
        ' The GLOBAALKONTROLLID section is stored in gen_fields rather than as a feature class.
        Assert.Equal({"GEOMEETRIA"}, ABKFuncs.gen_fields.Keys)
        Assert.Equal({"GEOMEETRIA_POLE_NULL()"}, Describe(ABKFuncs.gen_fields("GEOMEETRIA")))
    End Sub

    <Fact>
    Public Sub MissingParametersTakeDefaults()
        ReadConf("[parameetrid]", "id=OBJECTID", "raport_csv=yes", "raport_kuupaev=0", "[k]", "A=B")
        Dim c = ABKFuncs.Conf
        ' Keys left out fall back to "kala", the current folder and "abkontroll.raport".
        Assert.Equal({"kala", "kala", "kala", CurDir(), "abkontroll.raport"}, {c.FileName, c.ChangerName, c.SpatialFilter, c.ReportDir, c.ReportFileName})
        Assert.Equal({False, False, False}, {c.ReportDateName, c.CSVReport, c.FindAllSpatialErrors})
        ' Without raport_gdb, no error-object database name is set.
        Assert.Null(c.ReportErrObjFile)
        ' A header without parentheses gives an empty filter.
        Assert.Equal({"k", ""}, {c.FeatureClasses(0).FeatureClassName, c.FeatureClasses(0).FeatureClassFilter})
    End Sub

    ''' <summary>
    ''' Each case's file lines are joined with "|" and split again before reading.
    ''' </summary>
    <Theory>
    <InlineData("[geoandmebaas]|[k]|A=B", "sektsioon 'parameetrid' on puudu")>
    <InlineData("[parameetrid]|id=X", "vigane faili struktuur")>
    <InlineData("[parameetrid]|id=X|[k]", "sektsioon 'k' on tühi")>
    <InlineData("[parameetrid]|id=X|[k]|A=B|[k]|A=C", "Andmekiht k esineb .ini failis mitmekordselt")>
    <InlineData("[parameetrid]|id=X|[k]|A=B()", "Vigane testiparameeter")>
    <InlineData("[parameetrid]|id=X|[k]|A=B(!m!)", "Tundmatu makro: 'm'")>
    Public Sub FaultsRaiseABException(Lines As String, Message As String)
        Dim ex = Assert.Throws(Of ABException)(Sub() ReadConf(Lines.Split("|"c)))
        Assert.Contains(Message, ex.Message)
    End Sub

    <Fact>
    Public Sub EditorModeShowsMessageInsteadOfRaising()
        ' Headless, MsgBox itself fails; what matters is that no ABException is raised.
        Dim f = Ini("[geoandmebaas]", "[k]", "A=B")
        ' With the second argument True, Read reports the missing section without throwing
        ' ABException.
        Assert.IsNotType(Of ABException)(Record.Exception(Sub() ABKFuncs.Conf.Read(f, True)))
    End Sub
End Class
