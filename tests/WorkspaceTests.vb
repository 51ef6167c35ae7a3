''' <summary>Opening workspaces as Main does, and ProcessFeatureClass on their classes and tables.</summary>
Public Class WorkspaceTests
    Inherits TestBase

    ''' <summary>
    ''' Closed 10 by 10 square with area 100, used as the shape of every row in the "hooned" layers.
    ''' </summary>
    Private Const Sq As String = "POLYGON((0 0,0 10,10 10,10 0,0 0))"

    ''' <summary>Reads a parameter file that writes its report into Dir, and starts the report.</summary>
    Private Sub Start(ParamArray Lines As String())
        ' The test's own lines come after this [parameetrid] block, so they can add keys to it or
        ' open new sections. Both id keys name OBJECTID, so rows are reported by OID.
        ReadConf({"[parameetrid]", "id=OBJECTID", "id_tabel=OBJECTID", "raport_kataloog=" & Dir}.Concat(Lines).ToArray())
        ' Started after ReadConf, once raport_kataloog has been set; Report reads the file back
        ' from the same Dir.
        ABKFuncs.Rep.Start(Now)
    End Sub

    Private Function Report() As String()
        ' The report is closed before it is read, so every line written so far is on disk. This
        ' makes Report the last report call in a test.
        ABKFuncs.Rep.CloseFile()
        Return File.ReadAllLines(Path.Combine(Dir, "abkontroll.raport"))
    End Function

    ''' <summary>An .sde connection file holding the remote class owner.teed.</summary>
    Private Function Sde(WithDatabase As Boolean) As IWorkspace
        Dim ds As New DataSet
        ' Connection properties of the .sde file. With WithDatabase False the "database" key is
        ' dropped, which shows up as an empty segment in WSConnectionParameters.
        For Each kv In {"server=host", "database=db", "dbclient=postgresql", "version=sde.DEFAULT"}
            Dim p = kv.Split("="c)
            If WithDatabase OrElse p(0) <> "database" Then ds.ExtendedProperties(p(0)) = p(1)
        Next
        ' Row 2 has a null NIMI, so a VAARTUS_POLE_NULL check on NIMI flags OID 2 only.
        Layer(ds, "owner.teed", "Polyline", {"NIMI:String"}, {"LINESTRING(0 0,1 1)", "a"}, {"LINESTRING(0 0,2 2)", Nothing})
        Dim ws = AbKontroll.OpenSDEWorkspaceFromFile(Save(ds, "x.sde"))
        ' Fills the shared ABKFuncs.fcnames that ExpandFCName searches, so each call to Sde
        ' replaces the list seen by later lookups.
        ABKFuncs.FindNamesInWS(ws)
        Return ws
    End Function

    Private Shared Function Hooned() As DataSet
        Dim ds As New DataSet
        ' Rows get OIDs 1 to 4 with TYYP 1,2,1,1 and NIMI "a", null, null, "c". The filter TYYP =
        ' 1 therefore keeps OIDs 1, 3 and 4.
        Layer(ds, "hooned", "Polygon", {"TYYP:Int32", "NIMI:String"}, {Sq, 1, "a"}, {Sq, 2, Nothing}, {Sq, 1, Nothing}, {Sq, 1, "c"})
        Return ds
    End Function

    <Fact>
    Public Sub OpensGdbAndMdbAndListsTablesAndClassesButNotTopologies()
        Dim ds As New DataSet
        Layer(ds, "Hooned", "Polygon", {"NIMI:String"}, {Sq, "a"})
        Table(ds, "Koodid", {"KOOD:Int32"}, {1})
        ' The Topology property marks this table as a topology, which FindNamesInWS must leave
        ' out.
        Table(ds, "topo", {"SHAPE:String"}).ExtendedProperties("Topology") = "1"
        For Each ws In {AbKontroll.OpenGDBWorkspace(Save(ds, "x.gdb")), AbKontroll.OpenMDBWorkspace(Save(ds, "x.mdb"))}
            Assert.Equal(esriWorkspaceType.esriLocalDatabaseWorkspace, ws.Type)
            ABKFuncs.FindNamesInWS(ws)
            ' Names come back in lower case and in this order, from both the .gdb and the .mdb
            ' built from the same DataSet.
            Assert.Equal({"hooned", "koodid"}, ABKFuncs.fcnames)
        Next
    End Sub

    <Fact>
    Public Sub OpensSdeConnectionWithOwnerQualifiedNames()
        Dim ws = Sde(True)
        Assert.Equal(esriWorkspaceType.esriRemoteDatabaseWorkspace, ws.Type)
        ' Built as "Server: " & server/database/ & " (" & dbclient & ") --- " & version.
        Assert.Equal("Server: host/db/ (postgresql) --- sde.DEFAULT", AbKontroll.WSConnectionParameters(ws))
        Assert.Equal({"owner.teed"}, ABKFuncs.fcnames)
        Dim remote = esriWorkspaceType.esriRemoteDatabaseWorkspace
        Assert.Equal("owner.teed", ABKFuncs.ExpandFCName("teed", remote))
        Assert.Equal("owner.teed", ABKFuncs.ExpandFCName("owner.teed", remote))
        ' The match must start right after the '.'.
        Assert.Null(ABKFuncs.ExpandFCName("eed", remote))
        ' For a remote workspace an unknown name gives Nothing.
        Assert.Null(ABKFuncs.ExpandFCName("puudub", remote))
        ' Without a database name it is left empty.
        Assert.Equal("Server: host// (postgresql) --- sde.DEFAULT", AbKontroll.WSConnectionParameters(Sde(False)))
    End Sub

    <Fact>
    Public Sub MissingOrBrokenWorkspaceFileGivesNothingWithWarning()
        Start("[geoandmebaas]", "fail=x.gdb")
        ' The .mdb and .sde files exist but hold junk, so opening them fails on content, while the
        ' .gdb path fails because it does not exist.
        File.WriteAllText(Path.Combine(Dir, "x.mdb"), "rikutud")
        File.WriteAllText(Path.Combine(Dir, "x.sde"), "rikutud")
        Assert.Null(AbKontroll.OpenGDBWorkspace(Path.Combine(Dir, "puudub.gdb")))
        Assert.Null(AbKontroll.OpenMDBWorkspace(Path.Combine(Dir, "x.mdb")))
        Assert.Null(AbKontroll.OpenSDEWorkspaceFromFile(Path.Combine(Dir, "x.sde")))
        ' Warnings start with "VIGA! W " and appear in call order: GDB, MDB, then SDE.
        Dim w = Report().Where(Function(l) l.StartsWith("VIGA! W ")).ToArray()
        Assert.Equal(3, w.Length)
        Assert.Contains("(GDB)", w(0))
        Assert.Contains("(MDB)", w(1))
        Assert.Contains("ArcSDE", w(2))
    End Sub

    <Fact>
    Public Sub ExpandFCNameFindsPrefixedLocalNames()
        Dim ds As New DataSet
        Table(ds, "etak_hoone_ka", {"A:Int32"})
        Table(ds, "hooned", {"A:Int32"})
        OpenGdb(ds)
        Dim local = esriWorkspaceType.esriLocalDatabaseWorkspace
        ' Matching ignores case.
        Assert.Equal("hooned", ABKFuncs.ExpandFCName("HOONED", local))
        ' A configured name can match the end of a longer name after its prefix.
        Assert.Equal("etak_hoone_ka", ABKFuncs.ExpandFCName("hoone_ka", local))
        ' A prefix on the configured name is dropped before matching, so "vana_hooned" finds
        ' "hooned".
        Assert.Equal("hooned", ABKFuncs.ExpandFCName("vana_hooned", local))
        ' A local name is never Nothing: an unknown one comes back purified.
        Assert.Equal("puudub", ABKFuncs.ExpandFCName("x_puudub", local))
    End Sub

    <Fact>
    Public Sub ChecksFeatureClassAndTableWithTheirOwnIdFields()
        Dim ds As New DataSet
        Layer(ds, "hooned", "Polygon", {"ID:String", "TYYP:Int32", "NIMI:String"}, {Sq, "h1", 1, "a"}, {Sq, "h2", 2, "b"}, {Sq, "h3", 1, Nothing})
        Table(ds, "koodid", {"TID:String", "TYYP:Int32", "NIMI:String"}, {"k1", 1, Nothing}, {"k2", 2, "b"})
        ' id is used for feature classes and id_tabel for tables, so errors carry ID values (h…)
        ' and TID values (k…) respectively.
        ReadConf("[parameetrid]", "id=ID", "id_tabel=TID", "[GLOBAALKONTROLLID]", "NIMI=VAARTUS_POLE_NULL",
                 "[hooned]", "TYYP=VAARTUS_ON(1)", "[koodid]", "TYYP=VAARTUS_ON(1)")
        Dim ws = OpenGdb(ds)
        ' The global NIMI check reaches the feature class but not the table.
        Assert.Equal({"h2:TYYP", "h3:NIMI"}, ABKFuncs.ProcessFeatureClass(ws, ConfClass("hooned")).Select(Function(e) e.ID & ":" & e.FieldName))
        Assert.Equal({"k2:TYYP"}, ABKFuncs.ProcessFeatureClass(ws, ConfClass("koodid")).Select(Function(e) e.ID & ":" & e.FieldName))
    End Sub

    <Fact>
    Public Sub SectionFilterLimitsRowsAndKeepsGlobalChecksOut()
        ReadConf("[parameetrid]", "id=OBJECTID", "[GLOBAALKONTROLLID]", "nimi=VAARTUS_POLE_NULL", "TYYP=VAARTUS_POLE(1)",
                 "[hooned]", "NIMI=VAARTUS_ON({a,b})", "[hooned (TYYP = 1)]", "NIMI=VAARTUS_ON({a,b})")
        Dim ws = OpenGdb(Hooned())
        ' Classes keep file order: c(0) is [hooned] and c(1) is [hooned (TYYP = 1)].
        Dim c = ABKFuncs.Conf.FeatureClasses
        ' Without a filter both global checks join: nimi's to the class's own NIMI, TYYP's alone.
        Assert.Equal({"1:TYYP", "2:NIMI", "3:NIMI", "3:TYYP", "4:NIMI", "4:TYYP"}, ABKFuncs.ProcessFeatureClass(ws, c(0)).Select(Function(e) e.ID & ":" & e.FieldName))
        ' Only rows 1, 3 and 4 are read, and only the section's own check applies. Row 3's null
        ' NIMI is not flagged by VAARTUS_ON alone.
        Assert.Equal({"4:NIMI"}, ABKFuncs.ProcessFeatureClass(ws, c(1)).Select(Function(e) e.ID & ":" & e.FieldName))
    End Sub

    <Fact>
    Public Sub GeneralChecksFindTheirFieldsAnewInEachClass()
        Dim ds As New DataSet
        Layer(ds, "alad", "Polygon", {"K:Int32", "X:Int32"}, {Sq, 1, 1}, {"POLYGON((0 0,0 1,1 1,1 0,0 0))", 1, 2})
        Layer(ds, "jooned", "Polyline", {"K:Int32", "Y:Int32"}, {"LINESTRING(0 0,10 0)", 1, Nothing}, {"LINESTRING(5 0.3,6 0.3)", 1, Nothing})
        ' K=1 requires geometry in [5,∞). The areas are 100 and 1, and the lengths are 10 and 1,
        ' so row 2 of each class fails. The second line runs 0.3 from the first, within the 0.5
        ' limit.
        ReadConf("[parameetrid]", "id=OBJECTID", "[GLOBAALKONTROLLID]", "K=SOLTUV_VAARTUS_ON(1, geomeetria, [5,))", "X=VAARTUS_POLE_NULL",
                 "GEOMEETRIA=LIIGA_LAHEDAL(0.5)", "[alad]", "K=VAARTUS_POLE_NULL", "[jooned]", "K=VAARTUS_POLE_NULL")
        Dim ws = OpenGdb(ds)
        ' "geomeetria" is the area of the polygons, then the length of the lines; X is not in the
        ' lines; LIIGA_LAHEDAL, unusable on polygons, still checks the lines.
        Assert.Equal({"2:K"}, ABKFuncs.ProcessFeatureClass(ws, ConfClass("alad")).Select(Function(e) e.ID & ":" & e.FieldName))
        Assert.Equal({"2:K", "2:GEOMEETRIA"}, ABKFuncs.ProcessFeatureClass(ws, ConfClass("jooned")).Select(Function(e) e.ID & ":" & e.FieldName))
    End Sub

    <Fact>
    Public Sub MissingIdFieldRaisesABException()
        Dim ds = Hooned()
        Table(ds, "koodid", {"TYYP:Int32"}, {1})
        ' Both keys name a missing field, so a feature class and a table are each without their id
        ' field.
        ReadConf("[parameetrid]", "id=PUUDUB", "id_tabel=PUUDUB", "[hooned]", "TYYP=VAARTUS_ON(1)", "[koodid]", "TYYP=VAARTUS_ON(1)")
        Dim ws = OpenGdb(ds)
        For Each n In {"hooned", "koodid"}
            ' The exception is raised before any row is checked.
            Dim ex = Assert.Throws(Of ABException)(Function() ABKFuncs.ProcessFeatureClass(ws, ConfClass(n)))
            Assert.Contains("puudub ID väli 'PUUDUB'", ex.Message)
        Next
    End Sub

    <Fact>
    Public Sub UnknownAttributeIsWarnedAndClassStillChecked()
        ' Start is used so the warning lands in the report. PUUDUV is not a field, while the TYYP
        ' check still runs and flags OID 2 (TYYP 2).
        Start("[hooned]", "PUUDUV=VAARTUS_POLE_NULL", "TYYP=VAARTUS_ON(1)")
        Dim ws = OpenGdb(Hooned())
        Assert.Equal({"2"}, ABKFuncs.ProcessFeatureClass(ws, ConfClass("hooned")).Select(Function(e) e.ID))
        Assert.Contains(Report(), Function(l) l.StartsWith("VIGA! W ") AndAlso l.EndsWith("Tundmatu atribuut: PUUDUV nähtusklass hooned"))
    End Sub

    <Fact>
    Public Sub ProgressCallbackGetsEveryRowWithZeroBasedCounter()
        ReadConf("[parameetrid]", "id=OBJECTID", "[hooned (TYYP = 1)]", "TYYP=VAARTUS_ON(1)")
        Dim ws = OpenGdb(Hooned())
        Dim seen As New List(Of String)
        ' The callback receives the row and a counter that counts only the rows passed by the
        ' section filter.
        ABKFuncs.ProcessFeatureClass(ws, ConfClass("hooned"), Nothing, Sub(r, n) seen.Add(r.OID & ":" & n))
        ' OIDs 1, 3 and 4 have TYYP 1; the counter runs 0, 1, 2 regardless of OID.
        Assert.Equal({"1:0", "3:1", "4:2"}, seen)
    End Sub

    <Fact>
    Public Sub RemoteClassIsFoundByOwnerQualifiedNameOrRaisesABException()
        ReadConf("[parameetrid]", "id=OBJECTID", "[teed]", "NIMI=VAARTUS_POLE_NULL", "[puudub]", "NIMI=VAARTUS_POLE_NULL")
        ' Sde also refreshes fcnames, so "teed" can expand to "owner.teed".
        Dim ws = CType(Sde(True), IFeatureWorkspace)
        Assert.Equal({"2"}, ABKFuncs.ProcessFeatureClass(ws, ConfClass("teed")).Select(Function(e) e.ID))
        ' ProcessFeatureClass records the expanded name on the configured class.
        Assert.Equal("owner.teed", ConfClass("teed").FeatureClassTrueName)
        ' "puudub" has no match in the remote workspace, so the class cannot be found.
        Assert.Throws(Of ABException)(Function() ABKFuncs.ProcessFeatureClass(ws, ConfClass("puudub")))
    End Sub
End Class
