' Stand-in for ArcObjects (ESRI.ArcGIS.Geodatabase storage): the ArcGIS engine can't be had here.
' A workspace is one file (x.gdb, x.mdb, the x.sde connection file) holding a System.Data DataSet,
' read with ReadXml and written with WriteXml(path, XmlWriteMode.WriteSchema):
' - a DataTable is a table; with the extended property "ShapeType" (Point, Multipoint, Polyline,
'   Polygon) it is a feature class whose shape is WKT text in column SHAPE; with "Topology" it is a
'   topology whose rows' shapes are its dirty areas. OBJECTID is the OID.
' - a column's extended property "Domain" is "coded:v1,v2,..." or "range:min,max"; a table's
'   "SubtypeField" names its subtype field, "Subtypes" lists the codes ("1,2") and
'   "Domain:<code>:<field>" gives a field's domain for one subtype.
' - the DataSet's extended properties are the connection properties (server, database, dbclient,
'   version of an .sde file).
' A shapefile workspace is a folder whose .shp files are read with NetTopologySuite.
Imports System.Data
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    ''' <summary>Opens and creates workspaces of one type.</summary>
    Public MustInherit Class WorkspaceFactory
        Implements IWorkspaceFactory
        Private ReadOnly WSType As esriWorkspaceType

        Friend Sub New(Type As esriWorkspaceType)
            WSType = Type
        End Sub

        Public Function OpenFromFile(FileName As String, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Return New GdbWorkspace(FileName, WSType)
        End Function

        ''' <summary>Writes an empty workspace file.</summary>
        Public Function Create(Path As String, Name As String, ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspaceName Implements IWorkspaceFactory.Create
            ' ConnectionProperties and hWnd are ignored here, and the returned name is an empty
            ' object with no members, whereas ArcObjects returns a workspace name that refers to
            ' the new workspace.
            Call New DataSet().WriteXml(IO.Path.Combine(Path, Name), XmlWriteMode.WriteSchema)
            Return New GdbWorkspaceName
        End Function

        Public Function IsWorkspace(FileName As String) As Boolean Implements IWorkspaceFactory.IsWorkspace
            ' Only checks that a file exists, so a shapefile folder gives False. ArcObjects
            ' instead checks that the path is a workspace of this factory's type.
            Return IO.File.Exists(FileName)
        End Function
    End Class

    Friend Class GdbWorkspaceName
        Implements IWorkspaceName
    End Class

    Friend Class GdbWorkspace
        Implements IWorkspace, IWorkspace2, IFeatureWorkspace, ITopologyWorkspace
        Friend ReadOnly Data As New DataSet
        Private ReadOnly Path As String
        Private ReadOnly WSType As esriWorkspaceType

        ''' <summary>A missing or unreadable file (or folder) throws, as ArcObjects does.</summary>
        Friend Sub New(FileName As String, Type As esriWorkspaceType)
            Path = FileName : WSType = Type
            If Type = esriWorkspaceType.esriFileSystemWorkspace Then
                If Not IO.Directory.Exists(FileName) Then Throw New IO.DirectoryNotFoundException(FileName)
            Else
                Data.ReadXml(FileName)
            End If
        End Sub

        Friend Sub Save()
            Data.WriteXml(Path, XmlWriteMode.WriteSchema)
        End Sub

        Friend Shared Function Kind(dt As DataTable) As esriDatasetType
            If dt.ExtendedProperties.ContainsKey("Topology") Then Return esriDatasetType.esriDTTopology
            If dt.ExtendedProperties.ContainsKey("ShapeType") Then Return esriDatasetType.esriDTFeatureClass
            Return esriDatasetType.esriDTTable
        End Function

        ''' <summary>The table of that name (without regard to case), or Nothing.</summary>
        Private Function Find(Name As String) As DataTable
            Dim dt = Data.Tables.Cast(Of DataTable).FirstOrDefault(Function(t) String.Equals(t.TableName, Name, StringComparison.OrdinalIgnoreCase))
            If dt Is Nothing AndAlso WSType = esriWorkspaceType.esriFileSystemWorkspace Then
                dt = ReadShapefile(Name)
                Data.Tables.Add(dt)
            End If
            Return dt
        End Function

        Private Function Open(Name As String, Type As esriDatasetType) As DataTable
            Dim dt = Find(Name)
            If dt Is Nothing OrElse (Kind(dt) <> Type AndAlso Not (Type = esriDatasetType.esriDTTable AndAlso Kind(dt) = esriDatasetType.esriDTFeatureClass)) Then
                Throw New COMException(String.Format("Dataset '{0}' not found ({1})", Name, Type))
            End If
            Return dt
        End Function

        ''' <summary>A feature class opened as a table is still a feature class.</summary>
        Public Function OpenTable(Name As String) As ITable Implements IFeatureWorkspace.OpenTable
            Dim dt = Open(Name, esriDatasetType.esriDTTable)
            If Kind(dt) = esriDatasetType.esriDTFeatureClass Then Return New GdbFeatureClass(Me, dt)
            Return New GdbTable(Me, dt)
        End Function

        Public Function OpenFeatureClass(Name As String) As IFeatureClass Implements IFeatureWorkspace.OpenFeatureClass
            Return New GdbFeatureClass(Me, Open(Name, esriDatasetType.esriDTFeatureClass))
        End Function

        Public Function OpenTopology(Name As String) As ITopology Implements ITopologyWorkspace.OpenTopology
            Return New GdbTopology(Open(Name, esriDatasetType.esriDTTopology))
        End Function

        ''' <summary>
        ''' CLSID, EXTCLSID, FeatureType, ShapeFieldName and ConfigKeyword are ignored. The only
        ''' validation is that the DataSet rejects a duplicate table name.
        ''' </summary>
        Public Function CreateFeatureClass(Name As String, Fields As IFields, CLSID As UID, EXTCLSID As UID, FeatureType As esriFeatureType, ShapeFieldName As String, ConfigKeyword As String) As IFeatureClass Implements IFeatureWorkspace.CreateFeatureClass
            Dim dt As New DataTable(Name)
            For i = 0 To Fields.FieldCount - 1
                Dim f = CType(Fields.Field(i), FieldClass)
                If f.FType = esriFieldType.esriFieldTypeGeometry Then
                    dt.ExtendedProperties("ShapeType") = f.FGeometryDef.GeometryType.ToString().Substring("esriGeometry".Length)
                End If
                dt.Columns.Add(f.FName, ClrTypes(f.FType))
            Next
            Data.Tables.Add(dt)
            Save()
            Return New GdbFeatureClass(Me, dt)
        End Function

        ''' <summary>The column type of each field type.</summary>
        Friend Shared ReadOnly ClrTypes As Type() = {GetType(Short), GetType(Integer), GetType(Single), GetType(Double), GetType(String), GetType(Date), GetType(Integer), GetType(String)}

        Public ReadOnly Property Type As esriWorkspaceType Implements IWorkspace.Type
            Get
                Return WSType
            End Get
        End Property

        Public ReadOnly Property PathName As String Implements IWorkspace.PathName
            Get
                Return Path
            End Get
        End Property

        Public ReadOnly Property ConnectionProperties As IPropertySet Implements IWorkspace.ConnectionProperties
            Get
                Dim ps As New PropertySet
                For Each k In Data.ExtendedProperties.Keys
                    ps.Values(CStr(k)) = Data.ExtendedProperties(k)
                Next
                Return ps
            End Get
        End Property

        Public ReadOnly Property DatasetNames(DatasetType As esriDatasetType) As IEnumDatasetName Implements IWorkspace.DatasetNames
            Get
                Return New GdbEnumDatasetName(From t In Data.Tables.Cast(Of DataTable)
                                              Where DatasetType = esriDatasetType.esriDTAny OrElse Kind(t) = DatasetType
                                              Select New GdbDatasetName With {.DName = t.TableName, .DType = Kind(t)})
            End Get
        End Property

        Public ReadOnly Property NameExists(Type As esriDatasetType, Name As String) As Boolean Implements IWorkspace2.NameExists
            Get
                ' Unlike Find, this does not read shapefiles from a folder workspace, and
                ' esriDTAny matches nothing. ArcObjects reports .shp datasets of a shapefile
                ' workspace as existing.
                Dim dt = Data.Tables.Cast(Of DataTable).FirstOrDefault(Function(t) String.Equals(t.TableName, Name, StringComparison.OrdinalIgnoreCase))
                Return dt IsNot Nothing AndAlso Kind(dt) = Type
            End Get
        End Property

        ''' <summary>
        ''' Reads a shapefile of the folder into a feature class table: OBJECTID, SHAPE and the dBase
        ''' fields, each typed by its first non-null value.
        ''' </summary>
        Private Function ReadShapefile(Name As String) As DataTable
            Dim Rows As New List(Of Object())
            Dim Names As String()
            Using r = NetTopologySuite.IO.Esri.Shapefile.OpenRead(IO.Path.Combine(Path, If(IO.Path.HasExtension(Name), Name, Name & ".shp")))
                Names = r.Fields.Select(Function(f) f.Name).ToArray()
                Do While r.Read()
                    Rows.Add({CObj(r.Geometry)}.Concat(r.Fields.Select(Function(f) f.Value)).ToArray())
                Loop
            End Using
            Dim dt As New DataTable(Name)
            Dim Shape = Rows.Select(Function(x) CType(x(0), NetTopologySuite.Geometries.Geometry)).FirstOrDefault(Function(g) g IsNot Nothing AndAlso Not g.IsEmpty)
            dt.ExtendedProperties("ShapeType") = If(Shape Is Nothing, "Polygon", Wkt.FromNts(Shape).GeometryType.ToString().Substring("esriGeometry".Length))
            dt.Columns.Add("OBJECTID", GetType(Integer))
            dt.Columns.Add("SHAPE", GetType(String))
            For i = 0 To Names.Length - 1
                Dim v = Rows.Select(Function(x) x(i + 1)).FirstOrDefault(Function(x) x IsNot Nothing AndAlso Not IsDBNull(x))
                dt.Columns.Add(Names(i), If(v Is Nothing, GetType(String), If(TypeOf v Is Long, GetType(Integer), v.GetType())))
            Next
            For n = 0 To Rows.Count - 1
                Dim Values = Rows(n).Select(Function(x) If(x, DBNull.Value)).ToArray()
                Values(0) = If(Rows(n)(0) Is Nothing, DBNull.Value, New NetTopologySuite.IO.WKTWriter(3).Write(CType(Rows(n)(0), NetTopologySuite.Geometries.Geometry)))
                dt.Rows.Add({CObj(n + 1)}.Concat(Values).ToArray())
            Next
            Return dt
        End Function
    End Class

    Friend Class GdbDatasetName
        Implements IDatasetName
        Friend DName As String, DType As esriDatasetType

        Public ReadOnly Property Name As String Implements IDatasetName.Name
            Get
                Return DName
            End Get
        End Property

        Public ReadOnly Property Type As esriDatasetType Implements IDatasetName.Type
            Get
                Return DType
            End Get
        End Property

        ''' <summary>Tables and feature classes hold no other datasets.</summary>
        Public ReadOnly Property SubsetNames As IEnumDatasetName Implements IDatasetName.SubsetNames
            Get
                ' This stub always gives Nothing, where ArcObjects returns an enumeration, empty
                ' for a plain table or feature class.
                Return Nothing
            End Get
        End Property
    End Class

    Friend Class GdbEnumDatasetName
        Implements IEnumDatasetName
        Private ReadOnly Names As List(Of GdbDatasetName)
        Private Pos As Integer

        Friend Sub New(Items As IEnumerable(Of GdbDatasetName))
            Names = Items.ToList()
        End Sub

        Public Sub Reset() Implements IEnumDatasetName.Reset
            Pos = 0
        End Sub

        Public Function [Next]() As IDatasetName Implements IEnumDatasetName.Next
            If Pos >= Names.Count Then Return Nothing
            Pos += 1
            Return Names(Pos - 1)
        End Function
    End Class

    ''' <summary>A coded value or range domain, its values typed as the column.</summary>
    Friend Class GdbDomain
        Implements IDomain, ICodedValueDomain, IRangeDomain
        Private DType As esriDomainType
        Private Values As List(Of Object)

        ''' <summary>"coded:1,2,3" or "range:0,100"; Nothing gives Nothing.</summary>
        Friend Shared Function Parse(Text As Object, DataType As Type) As IDomain
            If Text Is Nothing Then Return Nothing
            Dim p = CStr(Text).Split({":"c}, 2)
            Return New GdbDomain With {
                .DType = If(p(0).Trim().ToLower() = "range", esriDomainType.esriDTRange, esriDomainType.esriDTCodedValue),
                .Values = p(1).Split(","c).Select(Function(v) Convert.ChangeType(v.Trim(), DataType, CultureInfo.InvariantCulture)).ToList()}
        End Function

        Public ReadOnly Property Type As esriDomainType Implements IDomain.Type
            Get
                Return DType
            End Get
        End Property

        Public ReadOnly Property CodeCount As Integer Implements ICodedValueDomain.CodeCount
            Get
                Return Values.Count
            End Get
        End Property

        Public ReadOnly Property Value(Index As Integer) As Object Implements ICodedValueDomain.Value
            Get
                Return Values(Index)
            End Get
        End Property

        Public ReadOnly Property MinValue As Object Implements IRangeDomain.MinValue
            Get
                Return Values(0)
            End Get
        End Property

        Public ReadOnly Property MaxValue As Object Implements IRangeDomain.MaxValue
            Get
                Return Values(1)
            End Get
        End Property
    End Class

    Friend Class GdbEnumSubtype
        Implements IEnumSubtype
        Private ReadOnly Codes As Integer()
        Private Pos As Integer

        Friend Sub New(List As String)
            Codes = List.Split(","c).Select(Function(c) CInt(c.Trim())).ToArray()
        End Sub

        ''' <summary>Gives the next code and its name; at the end, code 0 and name Nothing.</summary>
        Public Function [Next](ByRef SubtypeCode As Integer) As String Implements IEnumSubtype.Next
            If Pos >= Codes.Length Then
                SubtypeCode = 0
                Return Nothing
            End If
            SubtypeCode = Codes(Pos)
            Pos += 1
            ' The name is only the code as text, whereas ArcObjects gives the subtype's stored
            ' name.
            Return SubtypeCode.ToString()
        End Function
    End Class

    Friend Class GdbTable
        Implements ITable, IObjectClass, IDataset, ISubtypes
        Friend ReadOnly WS As GdbWorkspace
        Friend ReadOnly DT As DataTable
        Friend ReadOnly FieldList As New FieldsClass

        ''' <summary>Field types follow the column types; OBJECTID is the OID, SHAPE the geometry.</summary>
        Friend Sub New(Workspace As GdbWorkspace, Table As DataTable)
            WS = Workspace : DT = Table
            For Each col As DataColumn In DT.Columns
                Dim t = Array.IndexOf(GdbWorkspace.ClrTypes, col.DataType)
                If col.DataType Is GetType(Long) Then t = esriFieldType.esriFieldTypeInteger
                If col.DataType Is GetType(Decimal) Then t = esriFieldType.esriFieldTypeDouble
                If t < 0 Then t = esriFieldType.esriFieldTypeString
                If col.ColumnName.ToUpper() = "OBJECTID" Then t = esriFieldType.esriFieldTypeOID
                If col.ColumnName.ToUpper() = "SHAPE" AndAlso GdbWorkspace.Kind(DT) <> esriDatasetType.esriDTTable Then t = esriFieldType.esriFieldTypeGeometry
                FieldList.AddField(New FieldClass With {.FName = col.ColumnName, .FType = CType(t, esriFieldType), .FDomain = GdbDomain.Parse(col.ExtendedProperties("Domain"), col.DataType)})
            Next
        End Sub

        Public ReadOnly Property Fields As IFields Implements IClass.Fields
            Get
                Return FieldList
            End Get
        End Property

        Public Function FindField(Name As String) As Integer Implements IClass.FindField
            Return FieldList.FindField(Name)
        End Function

        Friend Overridable Function MakeRow(dr As DataRow) As IRow
            Return New GdbRow(Me, dr)
        End Function

        Friend Overridable Function Matches(Filter As IQueryFilter, Row As IRow) As Boolean
            Return True
        End Function

        ''' <summary>The rows that pass the filter: its where clause goes to DataTable.Select.</summary>
        Friend Iterator Function Rows(Filter As IQueryFilter) As IEnumerable(Of IRow)
            Dim Where = If(Filter Is Nothing, "", Filter.WhereClause)
            ' The where clause is read as a DataColumn expression by DataTable.Select, not as the
            ' geodatabase's SQL. An unsupported SQL clause throws here.
            For Each dr In If(String.IsNullOrEmpty(Where), DT.Select(), DT.Select(Where))
                Dim r = MakeRow(dr)
                If Matches(Filter, r) Then Yield r
            Next
        End Function

        ''' <summary>
        ''' Recycling is ignored, so each row is a new object. ArcObjects reuses one row object when
        ''' Recycling is True.
        ''' </summary>
        Public Function SearchRows(QueryFilter As IQueryFilter, Recycling As Boolean) As ICursor Implements ITable.Search
            Return New GdbCursor(Rows(QueryFilter))
        End Function

        Public ReadOnly Property RowCount(QueryFilter As IQueryFilter) As Integer Implements ITable.RowCount
            Get
                Return Rows(QueryFilter).Count()
            End Get
        End Property

        Public ReadOnly Property Name As String Implements IDataset.Name
            Get
                Return DT.TableName
            End Get
        End Property

        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return WS
            End Get
        End Property

        Public ReadOnly Property HasSubtype As Boolean Implements ISubtypes.HasSubtype
            Get
                Return DT.ExtendedProperties.ContainsKey("SubtypeField")
            End Get
        End Property

        Public ReadOnly Property SubtypeFieldIndex As Integer Implements ISubtypes.SubtypeFieldIndex
            Get
                If Not HasSubtype Then Return -1
                Return FindField(CStr(DT.ExtendedProperties("SubtypeField")))
            End Get
        End Property

        Public ReadOnly Property Subtypes As IEnumSubtype Implements ISubtypes.Subtypes
            Get
                Return New GdbEnumSubtype(CStr(DT.ExtendedProperties("Subtypes")))
            End Get
        End Property

        Public ReadOnly Property Domain(SubtypeCode As Integer, FieldName As String) As IDomain Implements ISubtypes.Domain
            Get
                Return GdbDomain.Parse(DT.ExtendedProperties("Domain:" & SubtypeCode & ":" & FieldName), DT.Columns(FieldName).DataType)
            End Get
        End Property
    End Class

    Friend Class GdbFeatureClass
        Inherits GdbTable
        Implements IFeatureClass
        Friend ReadOnly ShapeIndex As Integer
        Friend ReadOnly LengthIndex As Integer = -1, AreaIndex As Integer = -1
        Private ReadOnly GType As esriGeometryType

        ''' <summary>
        ''' Polyline and polygon classes get computed length and area fields after the columns:
        ''' SHAPE_Length and SHAPE_Area, or SHAPE.LEN and SHAPE.AREA on a remote database.
        ''' </summary>
        Friend Sub New(Workspace As GdbWorkspace, Table As DataTable)
            MyBase.New(Workspace, Table)
            ShapeIndex = FindField("SHAPE")
            GType = CType([Enum].Parse(GetType(esriGeometryType), "esriGeometry" & CStr(DT.ExtendedProperties("ShapeType")), True), esriGeometryType)
            Dim Remote = WS.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace
            ' The length and area fields are added for every workspace type, shapefile folders
            ' included. ArcObjects shapefile feature classes have no length or area field, so
            ' LengthField and AreaField give Nothing there.
            If GType = esriGeometryType.esriGeometryPolyline OrElse GType = esriGeometryType.esriGeometryPolygon Then
                LengthIndex = FieldList.FieldCount
                FieldList.AddField(New FieldClass With {.FName = If(Remote, "SHAPE.LEN", "SHAPE_Length"), .FType = esriFieldType.esriFieldTypeDouble})
            End If
            If GType = esriGeometryType.esriGeometryPolygon Then
                AreaIndex = FieldList.FieldCount
                FieldList.AddField(New FieldClass With {.FName = If(Remote, "SHAPE.AREA", "SHAPE_Area"), .FType = esriFieldType.esriFieldTypeDouble})
            End If
        End Sub

        Friend Overrides Function MakeRow(dr As DataRow) As IRow
            Return New GdbFeature(Me, dr)
        End Function

        ''' <summary>A spatial filter keeps the rows whose shape is in its relation to its geometry.</summary>
        Friend Overrides Function Matches(Filter As IQueryFilter, Row As IRow) As Boolean
            ' The spatial relation is tested in memory for each row that passed the where clause.
            ' SpatialRelDescription and search order are not used.
            Dim sf = TryCast(Filter, ISpatialFilter)
            If sf Is Nothing OrElse sf.Geometry Is Nothing Then Return True
            Dim Shape = CType(Row, IFeature).Shape
            Return Shape IsNot Nothing AndAlso Not Shape.IsEmpty AndAlso Wkt.Relate(sf.Geometry, Shape, sf.SpatialRel)
        End Function

        Public ReadOnly Property ShapeType As esriGeometryType Implements IFeatureClass.ShapeType
            Get
                Return GType
            End Get
        End Property

        Public ReadOnly Property LengthField As IField Implements IFeatureClass.LengthField
            Get
                Return If(LengthIndex < 0, Nothing, FieldList(LengthIndex))
            End Get
        End Property

        Public ReadOnly Property AreaField As IField Implements IFeatureClass.AreaField
            Get
                Return If(AreaIndex < 0, Nothing, FieldList(AreaIndex))
            End Get
        End Property

        Public Function SearchFeatures(Filter As IQueryFilter, Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            Return New GdbCursor(Rows(Filter))
        End Function

        Public ReadOnly Property FeatureCount(QueryFilter As IQueryFilter) As Integer Implements IFeatureClass.FeatureCount
            Get
                Return Rows(QueryFilter).Count()
            End Get
        End Property

        Public Function [Select](QueryFilter As IQueryFilter, selType As esriSelectionType, selOption As esriSelectionOption, selectionContainer As IWorkspace) As ISelectionSet Implements IFeatureClass.Select
            ' selType, selOption and selectionContainer are ignored. The set keeps only the OIDs
            ' matched at this moment.
            Return New GdbSelectionSet With {.FC = Me, .IDs = New HashSet(Of Integer)(Rows(QueryFilter).Select(Function(r) r.OID))}
        End Function

        Public Function CreateFeature() As IFeature Implements IFeatureClass.CreateFeature
            Dim dr = DT.NewRow()
            ' The new OID is one more than the largest OID in the table (1 if the table is empty).
            ' The row joins the table at once, whereas in ArcObjects a created feature enters the
            ' table only when Store is called.
            dr("OBJECTID") = If(DT.Rows.Count = 0, 1, DT.Rows.Cast(Of DataRow).Max(Function(r) CInt(r("OBJECTID"))) + 1)
            DT.Rows.Add(dr)
            Return New GdbFeature(Me, dr)
        End Function
    End Class

    Friend Class GdbRow
        Implements IRow
        Friend ReadOnly T As GdbTable
        Friend ReadOnly DR As DataRow

        Friend Sub New(Table As GdbTable, Row As DataRow)
            T = Table : DR = Row
        End Sub

        Public Overridable Property Value(Index As Integer) As Object Implements IRow.Value
            Get
                Return DR(Index)
            End Get
            Set(v As Object)
                DR(Index) = If(v, DBNull.Value)
            End Set
        End Property

        Public ReadOnly Property Fields As IFields Implements IRow.Fields
            Get
                Return T.FieldList
            End Get
        End Property

        Public ReadOnly Property Table As ITable Implements IRow.Table
            Get
                Return T
            End Get
        End Property

        Public ReadOnly Property OID As Integer Implements IRow.OID
            Get
                Return CInt(DR("OBJECTID"))
            End Get
        End Property

        ''' <summary>Writes the whole workspace file.</summary>
        Public Sub Store() Implements IRow.Store
            ' Writes every table of the workspace, including rows other code changed but did not
            ' store, whereas ArcObjects Store writes only this row.
            T.WS.Save()
        End Sub
    End Class

    Friend Class GdbFeature
        Inherits GdbRow
        Implements IFeature
        Private Cached As IGeometry, IsRead As Boolean

        Friend Sub New(FC As GdbFeatureClass, Row As DataRow)
            MyBase.New(FC, Row)
        End Sub

        Private ReadOnly Property FC As GdbFeatureClass
            Get
                Return CType(T, GdbFeatureClass)
            End Get
        End Property

        ''' <summary>The shape field gives the shape, the computed fields its length and area.</summary>
        Public Overrides Property Value(Index As Integer) As Object
            Get
                If Index = FC.ShapeIndex Then Return Shape
                If Index = FC.LengthIndex OrElse Index = FC.AreaIndex Then
                    If Shape Is Nothing Then Return 0.0
                    Dim g = CType(Shape, GeometryBase).ToNts()
                    Return If(Index = FC.AreaIndex, g.Area, g.Length)
                End If
                Return MyBase.Value(Index)
            End Get
            Set(v As Object)
                If Index = FC.ShapeIndex Then Shape = CType(v, IGeometry) Else MyBase.Value(Index) = v
            End Set
        End Property

        Private Function Read() As IGeometry
            Dim v = DR(FC.ShapeIndex)
            If IsDBNull(v) OrElse CStr(v).Trim() = "" Then Return Nothing
            Return Wkt.FromWkt(CStr(v))
        End Function

        Public Property Shape As IGeometry Implements IFeature.Shape
            Get
                If Not IsRead Then Cached = Read() : IsRead = True
                Return Cached
            End Get
            Set(v As IGeometry)
                DR(FC.ShapeIndex) = If(v Is Nothing, CObj(DBNull.Value), Wkt.ToWkt(v))
                Cached = v : IsRead = True
            End Set
        End Property

        Public ReadOnly Property ShapeCopy As IGeometry Implements IFeature.ShapeCopy
            Get
                Return Read()
            End Get
        End Property

        Public ReadOnly Property [Class] As IObjectClass Implements IFeature.Class
            Get
                Return FC
            End Get
        End Property
    End Class

    Friend Class GdbCursor
        Implements ICursor, IFeatureCursor
        Private ReadOnly E As IEnumerator(Of IRow)

        Friend Sub New(Rows As IEnumerable(Of IRow))
            E = Rows.GetEnumerator()
        End Sub

        Public Function NextRow() As IRow Implements ICursor.NextRow
            If E.MoveNext() Then Return E.Current
            Return Nothing
        End Function

        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            Return CType(NextRow(), IFeature)
        End Function
    End Class

    ''' <summary>The OIDs selected; searching it filters them again.</summary>
    Friend Class GdbSelectionSet
        Implements ISelectionSet
        Friend FC As GdbFeatureClass, IDs As HashSet(Of Integer)

        Public Sub Search(QueryFilter As IQueryFilter, Recycling As Boolean, ByRef Cursor As ICursor) Implements ISelectionSet.Search
            Cursor = New GdbCursor(FC.Rows(QueryFilter).Where(Function(r) IDs.Contains(r.OID)))
        End Sub
    End Class

    ''' <summary>A topology: the union of its rows' shapes is its dirty area.</summary>
    Friend Class GdbTopology
        Implements ITopology, IGeoDataset
        Private ReadOnly Area As NetTopologySuite.Geometries.Geometry

        Friend Sub New(Table As DataTable)
            Area = NetTopologySuite.Operation.Union.UnaryUnionOp.Union(
                (From r In Table.Rows.Cast(Of DataRow) Where Not IsDBNull(r("SHAPE"))
                 Select CType(Wkt.FromWkt(CStr(r("SHAPE"))), GeometryBase).ToNts()).ToList(), Wkt.Factory)
        End Sub

        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                ' This is the envelope of the dirty area, not of the topology's whole dataset as
                ' ArcObjects reports it.
                Return New Envelope(Area.EnvelopeInternal)
            End Get
        End Property

        ''' <summary>The dirty area inside the given polygon.</summary>
        Public ReadOnly Property DirtyArea(Location As IPolygon) As IPolygon Implements ITopology.DirtyArea
            Get
                Dim pg As New Polygon
                pg.Load(Area.Intersection(CType(Location, GeometryBase).ToNts()))
                Return pg
            End Get
        End Property
    End Class

End Namespace
