' Stand-in for ArcObjects (ESRI.ArcGIS.Geodatabase): the ArcGIS engine can't be had here. The
' interfaces and enums with the members abkontroll calls; Storage.vb implements them.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriFieldType
        esriFieldTypeSmallInteger = 0
        esriFieldTypeInteger = 1
        esriFieldTypeSingle = 2
        esriFieldTypeDouble = 3
        esriFieldTypeString = 4
        esriFieldTypeDate = 5
        esriFieldTypeOID = 6
        esriFieldTypeGeometry = 7
    End Enum

    Public Enum esriWorkspaceType
        esriFileSystemWorkspace = 0
        esriLocalDatabaseWorkspace = 1
        esriRemoteDatabaseWorkspace = 2
    End Enum

    Public Enum esriDatasetType
        esriDTAny = 1
        esriDTFeatureClass = 5
        esriDTTopology = 8
        esriDTTable = 10
    End Enum

    Public Enum esriSpatialRelEnum
        esriSpatialRelIntersects = 1
        esriSpatialRelContains = 8
    End Enum

    Public Enum esriSelectionType
        esriSelectionTypeIDSet = 1
    End Enum

    Public Enum esriSelectionOption
        esriSelectionOptionNormal = 1
    End Enum

    Public Enum esriDomainType
        esriDTRange = 1
        esriDTCodedValue = 2
        esriDTString = 3
    End Enum

    Public Enum esriFeatureType
        esriFTSimple = 1
    End Enum

    Public Interface IWorkspace
        ReadOnly Property Type As esriWorkspaceType
        ReadOnly Property PathName As String
        ReadOnly Property ConnectionProperties As IPropertySet
        ReadOnly Property DatasetNames(DatasetType As esriDatasetType) As IEnumDatasetName
    End Interface

    Public Interface IWorkspace2
        ReadOnly Property NameExists(Type As esriDatasetType, Name As String) As Boolean
    End Interface

    Public Interface IFeatureWorkspace
        Function OpenTable(Name As String) As ITable
        Function OpenFeatureClass(Name As String) As IFeatureClass
        Function CreateFeatureClass(Name As String, Fields As IFields, CLSID As UID, EXTCLSID As UID, FeatureType As esriFeatureType, ShapeFieldName As String, ConfigKeyword As String) As IFeatureClass
    End Interface

    Public Interface ITopologyWorkspace
        Function OpenTopology(Name As String) As ITopology
    End Interface

    Public Interface IWorkspaceName
    End Interface

    Public Interface IWorkspaceFactory
        Function OpenFromFile(FileName As String, hWnd As Integer) As IWorkspace
        Function Create(Path As String, Name As String, ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspaceName
        Function IsWorkspace(FileName As String) As Boolean
    End Interface

    Public Interface IDataset
        ReadOnly Property Name As String
        ReadOnly Property Workspace As IWorkspace
    End Interface

    Public Interface IDatasetName
        ReadOnly Property Name As String
        ReadOnly Property Type As esriDatasetType
        ReadOnly Property SubsetNames As IEnumDatasetName
    End Interface

    Public Interface IFeatureDatasetName
    End Interface

    Public Interface IEnumDatasetName
        Sub Reset()
        Function [Next]() As IDatasetName
    End Interface

    Public Interface IClass
        ReadOnly Property Fields As IFields
        Function FindField(Name As String) As Integer
    End Interface

    Public Interface ITable
        Inherits IClass
        Function Search(QueryFilter As IQueryFilter, Recycling As Boolean) As ICursor
        ReadOnly Property RowCount(QueryFilter As IQueryFilter) As Integer
    End Interface

    Public Interface IObjectClass
        Inherits IClass
    End Interface

    Public Interface IFeatureClass
        Inherits IObjectClass
        ReadOnly Property ShapeType As esriGeometryType
        ReadOnly Property LengthField As IField
        ReadOnly Property AreaField As IField
        Function Search(Filter As IQueryFilter, Recycling As Boolean) As IFeatureCursor
        ReadOnly Property FeatureCount(QueryFilter As IQueryFilter) As Integer
        Function [Select](QueryFilter As IQueryFilter, selType As esriSelectionType, selOption As esriSelectionOption, selectionContainer As IWorkspace) As ISelectionSet
        Function CreateFeature() As IFeature
    End Interface

    Public Interface IRow
        Property Value(Index As Integer) As Object
        ReadOnly Property Fields As IFields
        ReadOnly Property Table As ITable
        ReadOnly Property OID As Integer
        Sub Store()
    End Interface

    Public Interface IFeature
        Inherits IRow
        Property Shape As IGeometry
        ReadOnly Property ShapeCopy As IGeometry
        ReadOnly Property [Class] As IObjectClass
    End Interface

    Public Interface IFields
        ReadOnly Property FieldCount As Integer
        Default ReadOnly Property Field(Index As Integer) As IField
        Function FindField(Name As String) As Integer
    End Interface

    Public Interface IFieldsEdit
        Sub AddField(Field As IField)
    End Interface

    Public Interface IField
        ReadOnly Property Name As String
        ReadOnly Property Type As esriFieldType
        ReadOnly Property Domain As IDomain
    End Interface

    Public Interface IFieldEdit
        WriteOnly Property Name_2 As String
        WriteOnly Property Type_2 As esriFieldType
        WriteOnly Property Length_2 As Integer
        WriteOnly Property GeometryDef_2 As IGeometryDef
    End Interface

    Public Interface IGeometryDef
        ReadOnly Property GeometryType As esriGeometryType
    End Interface

    Public Interface IGeometryDefEdit
        WriteOnly Property GeometryType_2 As esriGeometryType
        WriteOnly Property SpatialReference_2 As ISpatialReference
    End Interface

    Public Interface ICursor
        Function NextRow() As IRow
    End Interface

    Public Interface IFeatureCursor
        Function NextFeature() As IFeature
    End Interface

    Public Interface IQueryFilter
        Property WhereClause As String
    End Interface

    Public Interface ISpatialFilter
        Inherits IQueryFilter
        Property Geometry As IGeometry
        Property SpatialRel As esriSpatialRelEnum
        Property GeometryField As String
    End Interface

    Public Interface ISelectionSet
        Sub Search(QueryFilter As IQueryFilter, Recycling As Boolean, ByRef Cursor As ICursor)
    End Interface

    Public Interface ISubtypes
        ReadOnly Property HasSubtype As Boolean
        ReadOnly Property SubtypeFieldIndex As Integer
        ReadOnly Property Subtypes As IEnumSubtype
        ReadOnly Property Domain(SubtypeCode As Integer, FieldName As String) As IDomain
    End Interface

    Public Interface IEnumSubtype
        Function [Next](ByRef SubtypeCode As Integer) As String
    End Interface

    Public Interface IDomain
        ReadOnly Property Type As esriDomainType
    End Interface

    Public Interface ICodedValueDomain
        ReadOnly Property CodeCount As Integer
        ReadOnly Property Value(Index As Integer) As Object
    End Interface

    Public Interface IRangeDomain
        ReadOnly Property MinValue As Object
        ReadOnly Property MaxValue As Object
    End Interface

    Public Interface IGeoDataset
        ReadOnly Property Extent As IEnvelope
    End Interface

    Public Interface ITopology
        ReadOnly Property DirtyArea(Location As IPolygon) As IPolygon
    End Interface

    Public Class QueryFilterClass
        Implements IQueryFilter
        Public Property WhereClause As String = "" Implements IQueryFilter.WhereClause
    End Class

    Public Class SpatialFilterClass
        Implements ISpatialFilter
        Public Property WhereClause As String = "" Implements IQueryFilter.WhereClause
        Public Property Geometry As IGeometry Implements ISpatialFilter.Geometry
        Public Property SpatialRel As esriSpatialRelEnum Implements ISpatialFilter.SpatialRel
        Public Property GeometryField As String Implements ISpatialFilter.GeometryField
    End Class

    Public Class FieldClass
        Implements IField, IFieldEdit
        Friend FName As String, FType As esriFieldType, FDomain As IDomain, FGeometryDef As IGeometryDef

        Public ReadOnly Property Name As String Implements IField.Name
            Get
                Return FName
            End Get
        End Property

        Public ReadOnly Property Type As esriFieldType Implements IField.Type
            Get
                Return FType
            End Get
        End Property

        Public ReadOnly Property Domain As IDomain Implements IField.Domain
            Get
                Return FDomain
            End Get
        End Property

        Public WriteOnly Property Name_2 As String Implements IFieldEdit.Name_2
            Set(value As String)
                FName = value
            End Set
        End Property

        Public WriteOnly Property Type_2 As esriFieldType Implements IFieldEdit.Type_2
            Set(value As esriFieldType)
                FType = value
            End Set
        End Property

        ''' <summary>
        ''' The length is dropped in this stub, and IField here offers no Length to read it back;
        ''' ArcObjects keeps it as the field's width, so a string field given 255 holds at most 255
        ''' characters.
        ''' </summary>
        Public WriteOnly Property Length_2 As Integer Implements IFieldEdit.Length_2
            Set(value As Integer)
            End Set
        End Property

        Public WriteOnly Property GeometryDef_2 As IGeometryDef Implements IFieldEdit.GeometryDef_2
            Set(value As IGeometryDef)
                FGeometryDef = value
            End Set
        End Property
    End Class

    Public Class FieldsClass
        Implements IFields, IFieldsEdit
        Friend List As New List(Of IField)

        Public ReadOnly Property FieldCount As Integer Implements IFields.FieldCount
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Field(Index As Integer) As IField Implements IFields.Field
            Get
                Return List(Index)
            End Get
        End Property

        ''' <summary>Names match without regard to case; -1 when there is no such field.</summary>
        Public Function FindField(Name As String) As Integer Implements IFields.FindField
            Return List.FindIndex(Function(f) String.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub AddField(Field As IField) Implements IFieldsEdit.AddField
            List.Add(Field)
        End Sub
    End Class

    Public Class GeometryDefClass
        Implements IGeometryDef, IGeometryDefEdit
        Private GType As esriGeometryType

        Public ReadOnly Property GeometryType As esriGeometryType Implements IGeometryDef.GeometryType
            Get
                Return GType
            End Get
        End Property

        Public WriteOnly Property GeometryType_2 As esriGeometryType Implements IGeometryDefEdit.GeometryType_2
            Set(value As esriGeometryType)
                GType = value
            End Set
        End Property

        ''' <summary>
        ''' The spatial reference is dropped in this stub, and GeometryDefClass keeps none;
        ''' ArcObjects stores it with the geometry definition and passes it on to a feature class
        ''' created from that definition.
        ''' </summary>
        Public WriteOnly Property SpatialReference_2 As ISpatialReference Implements IGeometryDefEdit.SpatialReference_2
            Set(value As ISpatialReference)
            End Set
        End Property
    End Class

End Namespace
