<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test data made by the tests: parameter files and workspaces in the stand-in's format, in a
''' temporary folder; and the shared state of the checker reset before each test.
''' </summary>
Public MustInherit Class TestBase
    Implements IDisposable

    Protected ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "abk_" & Guid.NewGuid().ToString("N"))

    Protected Sub New()
        Directory.CreateDirectory(Dir)
        ABKFuncs.Rep.CloseFile()
        ABKFuncs.Conf = New Config
        ABKFuncs.Silent = True
        ABKFuncs.gen_fields = New Dictionary(Of String, Field)
        ABKFuncs.intable = New Dictionary(Of String, List(Of Integer))
        ABKFuncs.identicalpairs = New Dictionary(Of String, Dictionary(Of Object, Object))
        ABKFuncs.pSelSet = New Dictionary(Of String, ISelectionSet)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ABKFuncs.Rep.CloseFile()
        Try
            Directory.Delete(Dir, True)
        Catch
        End Try
    End Sub

    ''' <summary>Writes a parameter file (lines) and returns its path.</summary>
    Protected Function Ini(ParamArray Lines As String()) As String
        Dim f = Path.Combine(Dir, "test.ini")
        File.WriteAllLines(f, Lines)
        Return f
    End Function

    ''' <summary>Reads a parameter file made of the given lines into ABKFuncs.Conf.</summary>
    Protected Sub ReadConf(ParamArray Lines As String())
        ABKFuncs.Conf.Read(Ini(Lines))
    End Sub

    ''' <summary>
    ''' A feature class: shape type, then columns as "NAME:Type" (Int32, Double, String, DateTime,
    ''' Int16), then rows of {SHAPE WKT or Nothing, values...}. OBJECTID runs from 1.
    ''' </summary>
    Protected Shared Function Layer(ds As DataSet, Name As String, ShapeType As String, Columns As String(), ParamArray Rows As Object()()) As DataTable
        Dim dt = Table(ds, Name, {"SHAPE:String"}.Concat(Columns).ToArray(), Rows)
        If ShapeType IsNot Nothing Then dt.ExtendedProperties("ShapeType") = ShapeType
        Return dt
    End Function

    ''' <summary>A table: columns as "NAME:Type", rows of values; OBJECTID runs from 1.</summary>
    Protected Shared Function Table(ds As DataSet, Name As String, Columns As String(), ParamArray Rows As Object()()) As DataTable
        Dim dt = ds.Tables.Add(Name)
        dt.Columns.Add("OBJECTID", GetType(Integer))
        For Each c In Columns
            Dim p = c.Split(":"c)
            dt.Columns.Add(p(0), Type.GetType("System." & p(1)))
        Next
        For i = 0 To Rows.Length - 1
            dt.Rows.Add({CObj(i + 1)}.Concat(Rows(i).Select(Function(v) If(v, DBNull.Value))).ToArray())
        Next
        Return dt
    End Function

    ''' <summary>Writes the DataSet as a workspace file in the temporary folder.</summary>
    Protected Function Save(ds As DataSet, FileName As String) As String
        Dim f = Path.Combine(Dir, FileName)
        ds.WriteXml(f, XmlWriteMode.WriteSchema)
        Return f
    End Function

    ''' <summary>Opens a .gdb workspace as Main does and lists its names.</summary>
    Protected Function OpenGdb(ds As DataSet) As IFeatureWorkspace
        Dim ws = AbKontroll.OpenGDBWorkspace(Save(ds, "data.gdb"))
        ABKFuncs.FindNamesInWS(ws)
        Return CType(ws, IFeatureWorkspace)
    End Function

    ''' <summary>The configured class of that name.</summary>
    Protected Shared Function ConfClass(Name As String) As FeatureClass
        Return ABKFuncs.Conf.FeatureClasses.Take(ABKFuncs.Conf.FeatureClassCount).First(Function(c) c.FeatureClassName = Name)
    End Function

    ''' <summary>
    ''' Reads a parameter file with one layer section into a new configuration, opens the workspace and checks the class as
    ''' Main does; returns the IDs of the erroneous objects.
    ''' </summary>
    Protected Function Check(ds As DataSet, Section As String, ParamArray Tests As String()) As List(Of String)
        ABKFuncs.Conf = New Config
        ReadConf({"[parameetrid]", "id=OBJECTID", "id_tabel=OBJECTID", "[" & Section & "]"}.Concat(Tests).ToArray())
        Dim ws = OpenGdb(ds)
        Dim fc = ABKFuncs.Conf.FeatureClasses(0)
        Return ABKFuncs.ProcessFeatureClass(ws, fc).Select(Function(e) e.ID).ToList()
    End Function
End Class
