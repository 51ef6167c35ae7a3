Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB

''' <summary>
''' Leitud vigade väljastamine: CSV fail ja vearuumi geoandmebaas.
''' </summary>
Public Module ABKOntroll_export

    ''' <summary> TestError liikmed ja neile vastavad väljad (CSV veerud ja vearuumi atribuudid). </summary>
    Private ReadOnly ErrorFields As String() = {"ID", "KLASS", "ATRIBUUT", "VAARTUS", "MUUTJA", "KONTROLL"}

    Private Function ErrorValues(TE As TestError) As String()
        Return {TE.ID, TE.ObjClassName, TE.FieldName, TE.FieldValue, TE.Changer, TE.Test}
    End Function

    ''' <summary>
    ''' Loob raportikataloogi vearuumi failipõhise geoandmebaasi või avab selle, kui sama päeva
    ''' varasem käivitus selle juba lõi.
    ''' </summary>
    Public Function CreateErrObjGDBase(ReportDir As String, FileName As String) As IFeatureWorkspace
        Dim Factory As IWorkspaceFactory = New FileGDBWorkspaceFactoryClass
        Dim FullName As String = Path.Combine(ReportDir, FileName)
        Try
            If Not Factory.IsWorkspace(FullName) Then
                Factory.Create(ReportDir, FileName, Nothing, 0)
            End If
            Return CType(Factory.OpenFromFile(FullName, 0), IFeatureWorkspace)
        Catch ex As Exception
            ABKFuncs.Rep.Viga(String.Format("Viga vearuumi geoandmebaasi '{0}' loomisel: {1}", FullName, ex.Message), "E")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Kirjutab vead raportikataloogi faili ClassName.csv, üks rida iga vea kohta.
    ''' </summary>
    Public Sub WriteErrorsToCSV(ClassName As String, Errors As List(Of TestError))
        Dim FileName As String = Path.Combine(ABKFuncs.Conf.ReportDir, ClassName & ".csv")
        Try
            Using Writer As New StreamWriter(FileName, False, System.Text.Encoding.UTF8)
                Writer.WriteLine(String.Join(";", ErrorFields))
                For Each TE In Errors
                    ' Semikoolonit, jutumärki või reavahetust sisaldav väärtus pannakse jutumärkidesse.
                    Writer.WriteLine(String.Join(";", ErrorValues(TE).Select(
                        Function(v) If(v IsNot Nothing AndAlso v.IndexOfAny({";"c, """"c, vbCr(0), vbLf(0)}) >= 0, """" & v.Replace("""", """""") & """", v))))
                Next
            End Using
        Catch ex As Exception
            ABKFuncs.Rep.Viga(String.Format("Viga CSV faili '{0}' kirjutamisel: {1}", FileName, ex.Message), "E")
        End Try
    End Sub

    ''' <summary>
    ''' Salvestab vead vearuumi nähtusklassi ClassName: iga vea kohta üks objekt vigase objekti
    ''' kujuga ja vea andmetega. Olemasolevale klassile lisatakse objektid juurde.
    ''' </summary>
    Public Function WriteErrorsToGDB(LogWS As IFeatureWorkspace, ClassName As String, Errors As List(Of TestError)) As IFeatureClass
        Dim FC As IFeatureClass = Nothing
        ' Geoandmebaasi klassi nimes on lubatud vaid tähed, numbrid ja alakriips.
        Dim Name As String = System.Text.RegularExpressions.Regex.Replace(ClassName, "\W", "_")
        Try
            If CType(LogWS, IWorkspace2).NameExists(esriDatasetType.esriDTFeatureClass, Name) Then
                FC = LogWS.OpenFeatureClass(Name)
            Else
                FC = LogWS.CreateFeatureClass(Name, ErrorClassFields(Errors), Nothing, Nothing, esriFeatureType.esriFTSimple, "SHAPE", "")
            End If
            For Each TE In Errors
                Dim Feature As IFeature = FC.CreateFeature()
                If TE.ObjectRef IsNot Nothing AndAlso TE.ObjectRef.Shape IsNot Nothing Then
                    Feature.Shape = TE.ObjectRef.ShapeCopy
                End If
                Dim Values As String() = ErrorValues(TE)
                For i = 0 To ErrorFields.Length - 1
                    Feature.Value(FC.FindField(ErrorFields(i))) = Values(i)
                Next
                Feature.Store()
            Next
        Catch ex As Exception
            ABKFuncs.Rep.Viga(String.Format("Viga vigade salvestamisel vearuumi klassi '{0}': {1}", Name, ex.Message), "E")
        End Try
        Return FC
    End Function

    ''' <summary>
    ''' OBJECTID, SHAPE vigase objekti klassi kujutüübiga (tabeli vigade puhul punkt) ja vea
    ''' andmete tekstiväljad.
    ''' </summary>
    Private Function ErrorClassFields(Errors As List(Of TestError)) As IFields
        Dim Fields As IFieldsEdit = New FieldsClass
        Dim Fld As IFieldEdit = New FieldClass
        Fld.Name_2 = "OBJECTID"
        Fld.Type_2 = esriFieldType.esriFieldTypeOID
        Fields.AddField(CType(Fld, IField))

        Dim GeomDef As IGeometryDefEdit = New GeometryDefClass
        Dim Source As TestError = Errors.FirstOrDefault(Function(e) e.ObjectRef IsNot Nothing)
        If Source Is Nothing Then
            GeomDef.GeometryType_2 = esriGeometryType.esriGeometryPoint
        Else
            GeomDef.GeometryType_2 = CType(Source.ObjectRef.Class, IFeatureClass).ShapeType
            If Source.ObjectRef.Shape IsNot Nothing Then GeomDef.SpatialReference_2 = Source.ObjectRef.Shape.SpatialReference
        End If
        Fld = New FieldClass
        Fld.Name_2 = "SHAPE"
        Fld.Type_2 = esriFieldType.esriFieldTypeGeometry
        Fld.GeometryDef_2 = CType(GeomDef, IGeometryDef)
        Fields.AddField(CType(Fld, IField))

        For Each Name In ErrorFields
            Fld = New FieldClass
            Fld.Name_2 = Name
            Fld.Type_2 = esriFieldType.esriFieldTypeString
            Fld.Length_2 = 255
            Fields.AddField(CType(Fld, IField))
        Next
        Return CType(Fields, IFields)
    End Function

End Module
