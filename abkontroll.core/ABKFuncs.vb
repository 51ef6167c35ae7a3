' Helpers that run the configured field and geometry checks on feature classes and tables of an
' ArcGIS workspace and collect the failures as TestError objects. FindNamesInWS must run first,
' since ExpandFCName resolves every configured class name against the fcnames list it fills.
' ProcessFeatureClass opens one class or table and binds its configured fields to column indices,
' through CollectAttributes for feature classes. It then reads the rows through a query or spatial
' filter from GetSpatialFilterGeometry and calls TestField per row and field. TestField dispatches
' each test by name to Tests and reports failures through Rep. The module-level dictionaries carry
' state between these calls; some are reset per class, the rest last for the whole run.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto

''' <summary>
''' Kontrollide tegemise klassid.
''' </summary>
Public Module ABKFuncs

#Region "COM Registration Function(s)"
    Public Const ClassId As String = "af1d43a6-ba81-4b8c-b74d-e3b3a1ca3db1"
    Public Const InterfaceId As String = "3fcef88c-4312-4ecd-8ba9-77b6f20d6b38"
    Public Const EventsId As String = "d5ca4db8-625b-4c4b-b749-6e5c365be8b7"
#End Region

    Private Declare Sub CoUninitialize Lib "ole32.dll" ()

    ''' <summary> Our report. </summary>
    Public Rep As New Report
    ''' <summary> Konfiguratsioon </summary>
    Public Conf As New Config
    ''' <summary> Töös võetavad väljad koos kontrollidega </summary>
    Public gen_fields As New Dictionary(Of String, Field)
    ''' <summary> Flag, mis kontrollib, kas defineeritud parameeter on SOLTUV_VAARTUS_ON või SOLTUV_VAARTUS_POLE või hoopis mingi muu funktsioon. Kui jah, siis on funktsioonil otsinguväli defineeritud. </summary>
    Public params_nested As New Dictionary(Of String, Dictionary(Of Integer, Dictionary(Of Integer, Boolean)))
    ''' <summary> Flag, mis kontrollib, kas defineeritud parameeter on SOLTUV_VAARTUS_ON või SOLTUV_VAARTUS_POLE või hoopis mingi muu funktsioon. Kui jah, siis on funktsioonil otsinguväli defineeritud. </summary>
    Public jrk_nested_params As New Dictionary(Of Integer, Boolean)
    ''' <summary> Flag, mis kontrollib, kas defineeritud parameeter on SOLTUV_VAARTUS_ON või SOLTUV_VAARTUS_POLE või hoopis mingi muu funktsioon. Kui jah, siis on funktsioonil otsinguväli defineeritud. </summary>
    Public tmp_nested_nr As New Dictionary(Of Integer, Dictionary(Of Integer, Boolean))

    ''' <summary> Salvestab SOLTUV_VAARTUS_ON ja SOLTUV_VAARTUS_POLE funktsioonide loogikaid. </summary>
    Public params_values As New Dictionary(Of String, Dictionary(Of Integer, Object))
    ''' <summary> Salvestab indeksid väljade listile, millest kontrolli tegemise käigus vajalikud tärgid SOLTUV funktsioonide jaoks kogutakse. </summary>
    Public dict_dep_field_index As New Dictionary(Of String, Dictionary(Of Integer, Dictionary(Of Integer, Integer())))
    ''' <summary> Salvestab listid välju, millest vaja sõltuva tärgi kogumiseks SOLTUV funktsioonide jaoks. </summary>
    Public dict_dep_param_list As New Dictionary(Of String, Dictionary(Of Integer, Dictionary(Of Integer, Object())))
    ''' <summary> Kirjed tabelis, mis tagastab true, kui juba oleme sellise kontrolli teinud </summary>
    Public intable As New Dictionary(Of String, List(Of Integer))
    ''' <summary> Paarikontrolli (IDENTNE_PAAR) väärtused: iga väärtuse juurde esimesena nähtud paarisvälja väärtus. </summary>
    Public identicalpairs As New Dictionary(Of String, Dictionary(Of Object, Object))
    ''' <summary> Salvestab valikud, mida kasutatakse liiga lähedal olevate objektide kontrollis. </summary>
    Public pSelSet As New Dictionary(Of String, ISelectionSet)
    ''' <summary> Parameters that named "geomeetria", so that each class sets its own geometry field in them. </summary>
    Private GeomParams As New HashSet(Of Object)

    ''' <summary>
    ''' Selles massiivis hoiame geoandmebaasis olevate nähtusklasside nimesid.
    ''' </summary>
    Public fcnames As List(Of String)

    Public Silent As Boolean

    ''' <summary>
    ''' Signature of the per-row progress callback; ProcessFeatureClass invokes it before testing
    ''' each row, passing the row and a zero-based row counter.
    ''' </summary>
    Public Delegate Sub Progress(ByVal Ob As IRow, ByVal Counter As Long)

    ''' <summary>
    ''' Turns a field value into report text, writing database nulls as the literal "NULL" so that
    ''' they differ from an empty string.
    ''' </summary>
    Public Function PrintValueOrNull(ByVal Value As Object) As String
        If IsDBNull(Value) Then
            Return "NULL"
        Else
            Return Value.ToString
        End If
    End Function

    ''' <summary>
    ''' Loob filtri ruumikujul.
    ''' </summary>
    ''' <param name="WS">Sisendandmebaas.</param>
    ''' <returns>Ruumikuju.</returns>
    Public Function GetSpatialFilterGeometry(ByVal WS As IFeatureWorkspace) As IGeometry

        Dim FilterFields As String() = {}
        Dim datasetName As String
        ' The layer is only a wrapper that gives a Search over whichever feature class is chosen
        ' below; it is never drawn.
        Dim pFLayer As IFeatureLayer = New FeatureLayer
        Dim FilterFieldIndex As Integer
        Dim FilterFieldDataType As esriFieldType

        Dim FeatWS As IFeatureWorkspace
        Dim FilterSource As String = ""

        Dim pCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim pGeom As IGeometry
        Dim pGeomColl As IGeometryCollection

        Dim UseRings As Boolean = False
        Dim pGeom2 As IPolygon = Nothing
        Dim pWorkspFact As IWorkspaceFactory

        Try
            Try
                ' Kas filtri kirjelduses on sisaldub teekond?
                If Conf.SpatialFilter.Contains(".shp") Then
                    FilterSource = IO.Path.GetDirectoryName(Conf.SpatialFilter)
                    datasetName = IO.Path.GetFileName(Conf.SpatialFilter)

                    pWorkspFact = CType(CreateObject("esriDataSourcesFile.ShapefileWorkspaceFactory"), IWorkspaceFactory)
                    FeatWS = TryCast(pWorkspFact.OpenFromFile(FilterSource, 0), IFeatureWorkspace)
                    pFLayer.FeatureClass = FeatWS.OpenFeatureClass(datasetName)
                Else
                    ' On geoandmebaas?

                    If CType(WS, IWorkspace2).NameExists(esriDatasetType.esriDTTopology, Conf.SpatialFilter) Then
                        Dim pTopo As ITopology = CType(WS, ITopologyWorkspace).OpenTopology(Conf.SpatialFilter)
                        Dim pGeoDataset As IGeoDataset = CType(pTopo, IGeoDataset)
                        Dim pEnv As IEnvelope = pGeoDataset.Extent
                        ' The topology extent is turned into a rectangle polygon because DirtyArea
                        ' takes a polygon and returns the dirty (not yet validated) parts inside
                        ' it, so the filter then selects only features touching unvalidated areas.
                        Dim Ruum As New PolygonClass
                        CType(Ruum, ISegmentCollection).SetRectangle(pEnv)
                        Dim areaOfInterest As IPolygon = Ruum
                        pGeom2 = pTopo.DirtyArea(areaOfInterest)
                        UseRings = True
                    Else
                        ' Resolves the configured name against fcnames, so FindNamesInWS must
                        ' already have run for this workspace.
                        datasetName = ExpandFCName(Conf.SpatialFilter, CType(WS, IWorkspace).Type)
                        If datasetName Is Nothing Then
                            Rep.Viga(String.Format("Viga ruumifiltri kirjelduses: ei leia nähtusklassi '{0}'!", Conf.SpatialFilter), "E")
                            Return Nothing
                        End If
                        pFLayer.FeatureClass = WS.OpenFeatureClass(datasetName)
                    End If
                End If
            Catch Exc As Exception
                ' The last frame of an exception's own trace is the method that caught it, so the
                ' file and line reported are the place in this function where the failure came up.
                Dim ST As New StackTrace(Exc, True)
                Dim SF As StackFrame = ST.GetFrame(ST.FrameCount - 1)
                Rep.Viga(String.Format("Viga ruumifiltri '{4}' avamisel faili '{0}' funktsioonis {1}, rida number {2} : {3}", SF.GetFileName, SF.GetMethod, SF.GetFileLineNumber, Exc.Message, Conf.SpatialFilter), "E")
                Return Nothing
            End Try

            ' The topology case returns at once, so the attribute filter and the union below apply
            ' only to feature class sources.
            If UseRings Then Return pGeom2

            ' Kas on täpsustatud, mille järgi me ruumist välja valime.
            If Conf.AttrFilter <> "kala" And Not String.IsNullOrWhiteSpace(Conf.AttrFilter) Then
                FilterFields = Conf.AttrFilter.Split(":"c)
                FilterFieldIndex = pFLayer.FeatureClass.FindField(FilterFields(0))
                If FilterFieldIndex < 0 Then
                    Rep.Viga(String.Format("Viga ruumifiltri tärkfiltri kirjelduses: ei leia atribuuti '{0}' nähtusklassil '{1}'!", FilterFields(0), Conf.SpatialFilter), "E")
                    Return Nothing
                End If
                ' The field type decides below how the text after ':' is converted before
                ' comparing.
                FilterFieldDataType = pFLayer.FeatureClass.Fields.Field(FilterFieldIndex).Type
            End If

            ' A non-recycling cursor is used because each feature's Shape is kept in the geometry
            ' bag. A recycling cursor would reuse one row object for every feature.
            pCursor = pFLayer.Search(Nothing, False)
            pFeature = pCursor.NextFeature

            pGeomColl = New GeometryBagClass()

            ' Example: with AttrFilter "KOOD:5" on an integer field, only features whose KOOD
            ' equals 5 add their shape. On a field of any type other than integer, string, double
            ' or date, no shape is added.
            Do Until pFeature Is Nothing
                pGeom = pFeature.Shape
                If Conf.AttrFilter <> "kala" And Not String.IsNullOrWhiteSpace(Conf.AttrFilter) Then
                    If FilterFieldDataType = esriFieldType.esriFieldTypeInteger Or FilterFieldDataType = esriFieldType.esriFieldTypeSmallInteger Or FilterFieldDataType = esriFieldType.esriFieldTypeOID Then
                        If CInt(pFeature.Value(FilterFieldIndex)) = Convert.ToInt32(FilterFields(1)) Then pGeomColl.AddGeometry(pGeom)
                    ElseIf FilterFieldDataType = esriFieldType.esriFieldTypeString Then
                        If CStr(pFeature.Value(FilterFieldIndex)) = FilterFields(1) Then pGeomColl.AddGeometry(pGeom)
                    ElseIf FilterFieldDataType = esriFieldType.esriFieldTypeDouble Then
                        If CDbl(pFeature.Value(FilterFieldIndex)) = Convert.ToDouble(FilterFields(1)) Then pGeomColl.AddGeometry(pGeom)
                    ElseIf FilterFieldDataType = esriFieldType.esriFieldTypeDate Then
                        If CDate(pFeature.Value(FilterFieldIndex)) = Convert.ToDateTime(FilterFields(1)) Then pGeomColl.AddGeometry(pGeom)
                    End If
                Else
                    pGeomColl.AddGeometry(pGeom)
                End If
                pFeature = pCursor.NextFeature
            Loop

            ' The geometry bag is read as an enumeration of geometries, and their union is built
            ' into a new polygon. Simplify then makes the result topologically correct before it
            ' is used as a spatial filter shape.
            Dim pTOp As ITopologicalOperator = New Polygon
            pTOp.ConstructUnion(CType(pGeomColl, IEnumGeometry))
            pTOp.Simplify()

            Return CType(pTOp, IGeometry)
        Catch ex As ABException
            Throw
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)
            Rep.Viga(String.Format("Viga faili '{0}' funktsioonis {1}, rida number {2} : {3}", sf.GetFileName, sf.GetMethod, sf.GetFileLineNumber, ex.Message), "E")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Välja nimele isikupärastamise sümboli lisamine.
    ''' </summary>
    ''' <param name="Tst">Test mille nime dekoreerida soovime.</param>
    ''' <returns>Test stringina.</returns>
    Public Function PrintTestName(ByVal Tst As Test) As String
        ' Builds a readable test label from the name and its parameters. Each parameter is an
        ' array: a one-element array is written bare and a longer one in braces. Example: name
        ' VAARTUS_ON with parameters {"1","2"} and {"x"} gives VAARTUS_ON({q1,q2}, qx), where each
        ' q is the text from TestSupport.QuoteString.
        Dim testtext As String = Tst.Name
        Try
            If Tst.Params.Count > 0 Then
                testtext &= "("
                For index As Integer = 0 To Tst.Params.Count - 1
                    If index > 0 Then testtext &= ", "
                    ' UBound gives the last index, so u is 0 for a single value and braces are
                    ' added only when there are two or more values.
                    Dim u As Integer = UBound(Tst.Params(index))
                    If u > 0 Then testtext &= "{"
                    For jndex As Integer = 0 To u
                        If jndex > 0 Then testtext &= ","
                        testtext &= TestSupport.QuoteString(Tst.Params(index)(jndex))
                    Next
                    If u > 0 Then testtext &= "}"
                Next
                testtext &= ")"
            End If
        Catch ex As ABException
            Throw
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)
            Rep.Viga(String.Format("Viga faili '{0}' funktsioonis {1}, rida number {2} : {3}", sf.GetFileName, sf.GetMethod, sf.GetFileLineNumber, ex.Message), "E")
        End Try
        ' After an error, the partly built text is still returned, so a report line always gets
        ' some label.
        Return testtext
    End Function

    ''' <summary>
    ''' Leiab nähtusklassi täisnime geoandmebaasis.
    ''' </summary>
    ''' <param name="FCName">Nähtusklassi nimi.</param>
    ''' <param name="DBType">Andmebaasi tüüp.</param>
    ''' <returns>Nähtusklassi täisnimi või Nothing, kui ei leitud.</returns>
    Public Function ExpandFCName(ByVal FCName As String, ByVal DBType As esriWorkspaceType) As String
        ' Matching is done on the lower-cased name, so the entries in fcnames are compared as they
        ' are stored.
        Dim lname As String = FCName.ToLower
        Dim purified As String

        ' In a remote database, class names may carry owner or database prefixes. An exact match
        ' returns the caller's spelling unchanged. Otherwise the first entry ending in ".name" is
        ' returned, e.g. "roads" matches "owner.roads". No match gives Nothing.
        If DBType = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
            For Each name As String In fcnames
                Dim pos As Integer
                If lname = name Then
                    Return FCName
                End If
                If name.EndsWith(lname) Then
                    pos = name.LastIndexOf(lname)
                    ' The check for a dot before the match keeps "xroads" from matching "roads";
                    ' only a whole last name segment counts.
                    If name(pos - 1) = "."c Then
                        Return name
                    End If
                End If
            Next
        Else
            ' In other workspace types, a name not in the list is first passed through
            ' TestSupport.GetPurifiedETAKName, then matched against entries ending in "_" or "."
            ' plus that text. Unlike the remote branch, this branch returns the purified text even
            ' when no entry matches.
            If Not fcnames.Contains(lname) Then
                purified = TestSupport.GetPurifiedETAKName(lname)
                For Each name As String In fcnames
                    ' The loop keeps going after a match, so a later matching entry replaces an
                    ' earlier one.
                    If name.EndsWith(purified) AndAlso name <> purified AndAlso (name.Substring(name.Length - purified.Length - 1) = "_" & purified Or name.Substring(name.Length - purified.Length - 1) = "." & purified) Then
                        purified = name
                    End If
                Next
            Else
                purified = lname
            End If
            Return purified
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Kogub geoandmebaasis olevate nähtusklasside nimed.
    ''' </summary>
    ''' <param name="WS">Sisendandmebaas.</param>
    Public Sub FindNamesInWS(ByRef WS As IWorkspace)
        ' Fills the module-wide name list that ExpandFCName reads. Calling it again for another
        ' workspace replaces the list.
        fcnames = TestSupport.GetNamesInWS(WS)
    End Sub

    ''' <summary>
    ''' Kontrollib nähtusklassi või tabeli kõiki kirjeid.
    ''' </summary>
    ''' <param name="WorkSpace">Sisendandmebaas.</param>
    ''' <param name="TP">Nähtusklassi kirjeldus.</param>
    ''' <param name="QF">Tärkfilter.</param>
    ''' <param name="ProgressCallback">Edenemise teavitus.</param>
    ''' <returns>Leitud vead.</returns>
    Public Function ProcessFeatureClass(ByVal WorkSpace As IFeatureWorkspace, _
                                        ByVal TP As FeatureClass, _
                                        Optional ByVal QF As IQueryFilter = Nothing, _
                                        Optional ByVal ProgressCallback As Progress = Nothing) As List(Of TestError)

        Dim RowCount As Long
        Dim i As Integer
        Dim FieldName As String
        Dim pFClass As IFeatureClass = Nothing
        Dim pTable As ITable = Nothing
        Dim pRow As IRow = Nothing
        Dim pCursor As ICursor = Nothing
        Dim n As Integer
        Dim Fld As Field
        Dim Counter As Long
        Dim IsTable As Boolean = False
        Dim WSp As IWorkspace
        Dim Fields As Dictionary(Of String, Field)
        Dim pQF As IQueryFilter
        Dim pSF As ISpatialFilter
        Dim pGeom As IGeometry
        Dim ErrorList As New List(Of TestError)
        Dim FilterText As String

        Try
            WSp = CType(WorkSpace, IWorkspace)
            ' The configured name is resolved to the real database name first. Every later open,
            ' message and error uses this name.
            TP.FeatureClassTrueName = ExpandFCName(TP.FeatureClassName, WSp.Type)
            If TP.FeatureClassTrueName Is Nothing Then
                Rep.Viga(String.Format("Viga nähtusklassi '{0}' töötlemisel: geoandmebaasis ei ole sellist nähtusklassi!", TP.FeatureClassName), "E")
                Return Nothing
            End If

            Try
                pFClass = WorkSpace.OpenFeatureClass(TP.FeatureClassTrueName)
                ' The opened class is stored on the description because CollectAttributes and
                ' FindGeomFieldName read its fields and its area and length fields through it.
                TP.c = pFClass
                IsTable = False
            Catch ex As Exception
                ' Opening as a feature class throws for a plain table, and that failure is what
                ' selects the table path. If the table cannot be opened either, the outer handler
                ' reports it.
                pTable = WorkSpace.OpenTable(TP.FeatureClassTrueName)
                IsTable = True
            End Try

            If QF Is Nothing Then
                pQF = New QueryFilterClass
            Else
                ' A filter passed in is used as the same object, so the combined where clause
                ' below is written into the caller's filter too.
                pQF = QF
            End If

            If TP.FeatureClassFilter <> "" Then
                If pQF.WhereClause Is Nothing Or pQF.WhereClause = "" Then
                    pQF.WhereClause = TP.FeatureClassFilter
                Else
                    ' Both clauses are wrapped in brackets before AND so that an OR in either
                    ' keeps its meaning, e.g. "A=1 OR A=2" and "B=3" become "(A=1 OR A=2) AND
                    ' (B=3)".
                    pQF.WhereClause = "(" & pQF.WhereClause & ") AND (" & TP.FeatureClassFilter & ")"
                End If
            End If

            ' Only feature classes get the general checks and geometry index setup from
            ' CollectAttributes. Tables use just their own configured fields and take their ID
            ' from the table ID column name in the configuration.
            If Not IsTable Then
                Fields = CollectAttributes(TP)
            Else
                Fields = TP.Fields
                For i = 0 To pTable.Fields.FieldCount - 1
                    FieldName = pTable.Fields.Field(i).Name
                    If UCase(Conf.TableIDFieldName) = UCase(FieldName) Then
                        TP.IDFieldIndex = i
                    End If
                    If UCase(Conf.ChangerName) = UCase(FieldName) Then
                        TP.ChangerNameIndex = i
                    End If
                    For Each FieldKV As KeyValuePair(Of String, Field) In Fields
                        Fld = FieldKV.Value
                        If UCase(Fld.FieldName) = UCase(FieldName) Then
                            Fld.FieldIndex = i
                            Fld.FieldType = pTable.Fields.Field(i).Type
                        End If
                    Next
                Next
            End If

            ' A missing ID field is a critical error ("E"), which stops the run.
            If TP.IDFieldIndex = -1 And Not IsTable Then
                Rep.Viga("Nähtusklassil '" & TP.FeatureClassTrueName & "' puudub ID väli '" & Conf.IDFieldName & "'", "E")
            ElseIf IsTable And TP.IDFieldIndex = -1 Then
                Rep.Viga("Tabelil '" & TP.FeatureClassTrueName & "' puudub ID väli '" & Conf.TableIDFieldName & "'", "E")
            End If

            Rep.Message("{0} kontrollime:", TP.FeatureClassName)

            ' The indices are bound a second time for the final field set. The pseudo-field
            ' "geomeetria" gets 9999, the marker TestField takes for geometry tests. A name with
            ' no matching column stays at -1, gets a warning, and TestField then skips that field.
            For Each FieldKV As KeyValuePair(Of String, Field) In Fields
                Fld = FieldKV.Value
                If UCase(Fld.FieldName) = "GEOMEETRIA" Then
                    ' Geomeetria-kontroll
                    Fld.FieldIndex = 9999
                ElseIf IsTable Then
                    For i = 0 To pTable.Fields.FieldCount - 1
                        FieldName = pTable.Fields.Field(i).Name
                        If UCase(Fld.FieldName) = UCase(FieldName) Then
                            Fld.FieldIndex = i
                            Exit For
                        End If
                    Next
                Else
                    For i = 0 To pFClass.Fields.FieldCount - 1
                        FieldName = pFClass.Fields.Field(i).Name
                        If UCase(Fld.FieldName) = UCase(FieldName) Then
                            Fld.FieldIndex = i
                            Exit For
                        End If
                    Next
                End If

                If Fld.FieldIndex = -1 Then
                    Rep.Viga("Tundmatu atribuut: " & Fld.FieldName & " nähtusklass " & TP.FeatureClassTrueName, "W")
                Else
                    FieldName = ""
                    ' Collects the labels of all tests of the field into one line of the report,
                    ' so the log shows what will be checked.
                    For n = 0 To Fld.TestCount - 1
                        FieldName = FieldName & " " & PrintTestName(CType(Fld.Tests(n), Test))
                    Next
                    Rep.Message(vbTab & "{0} {1}", Fld.FieldName, FieldName)
                End If
            Next

            If IsTable Then
                pCursor = pTable.Search(pQF, False)
                RowCount = pTable.RowCount(pQF)
                If pQF.WhereClause <> "" Then
                    FilterText = "tärkfilter"
                Else
                    FilterText = ""
                End If
            ElseIf Conf.SpatialFilter <> "kala" Then
                pSF = New SpatialFilterClass
                pSF.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                pGeom = GetSpatialFilterGeometry(WorkSpace)
                pSF.Geometry = pGeom
                pSF.GeometryField = "SHAPE"
                If pQF.WhereClause = "" Then
                    FilterText = "ruumifilter"
                Else
                    FilterText = "ruumifilter+tärkfilter"
                    pSF.WhereClause = pQF.WhereClause
                End If
                ' The count is taken with the same filter as the cursor, so the reported number
                ' matches the rows that will be tested.
                RowCount = pFClass.FeatureCount(pSF)
                pCursor = CType(pFClass.Search(pSF, False), ICursor)
            Else
                RowCount = pFClass.FeatureCount(pQF)
                pCursor = CType(pFClass.Search(pQF, False), ICursor)
                If pQF.WhereClause <> "" Then
                    FilterText = "tärkfilter"
                Else
                    FilterText = ""
                End If
            End If

            pRow = pCursor.NextRow
            If FilterText = "" Then
                Rep.MessageWithTime("Nähtusklass '{0}', {1} objekti.", TP.FeatureClassTrueName, RowCount.ToString)
            Else
                Rep.MessageWithTime("Nähtusklass '{0}', {1} objekti ({2}).", TP.FeatureClassTrueName, RowCount.ToString, FilterText)
            End If

            ' These dictionaries are keyed by field index, which means something different in each
            ' class, so they are reset before the first row. params_values, intable and pSelSet
            ' are not reset here and keep their entries across classes.
            params_nested = New Dictionary(Of String, Dictionary(Of Integer, Dictionary(Of Integer, Boolean)))
            dict_dep_field_index = New Dictionary(Of String, Dictionary(Of Integer, Dictionary(Of Integer, Integer())))
            dict_dep_param_list = New Dictionary(Of String, Dictionary(Of Integer, Dictionary(Of Integer, Object())))

            Counter = 0
            ' Each row is run through every collected field, and each field through all its tests.
            ' Failures go into ErrorList. The callback sees the counter before it is increased, so
            ' the first row is reported as 0.
            Do While pRow IsNot Nothing
                If ProgressCallback IsNot Nothing Then
                    ProgressCallback.Invoke(pRow, Counter)
                End If
                Counter += 1
                For Each FieldKV As KeyValuePair(Of String, Field) In Fields
                    Fld = FieldKV.Value
                    TestField(pRow, Fld, TP, ErrorList, pQF)
                Next
                pRow = pCursor.NextRow
            Loop

            ' identicalpairs is cleared only after a full pass, which makes the pairs per class. An
            ' exception leaves it as it was.
            identicalpairs = New Dictionary(Of String, Dictionary(Of Object, Object))
            ' An empty list means the class passed. Nothing means the class could not be
            ' processed.
            Return ErrorList

        Catch ex As ABException
            Throw
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)
            Rep.Viga(String.Format("Viga nähtusklassi '{0}' töötlemisel: {1} rida number {2} : {3}", TP.FeatureClassTrueName, sf.GetMethod, sf.GetFileLineNumber, ex.Message), "E")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Leiab nähtusklassi geomeetria (pindala või pikkuse) välja nime.
    ''' </summary>
    ''' <param name="FC">Nähtusklass.</param>
    ''' <returns>Välja nimi või Nothing.</returns>
    Friend Function FindGeomFieldName(ByVal FC As IFeatureClass) As String
        ' Returns the column or SQL expression that gives a feature's area or length, used in
        ' place of "geomeetria" in dependency tests. Area is preferred when the class has an area
        ' field, so polygons get area and lines get length.
        Dim GeomField As String = Nothing

        If FC Is Nothing Then
            Return Nothing
        End If

        Dim WSp As IWorkspace = CType(FC, IDataset).Workspace
        ' Local geodatabases expose fixed column names SHAPE_AREA and SHAPE_LENGTH.
        If WSp.Type = esriWorkspaceType.esriLocalDatabaseWorkspace Then
            If FC.AreaField IsNot Nothing Then
                GeomField = "SHAPE_AREA"
            ElseIf FC.LengthField IsNot Nothing Then
                GeomField = "SHAPE_LENGTH"
            End If
        ElseIf WSp.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace Then
            If FC.AreaField IsNot Nothing Then
                ' In a remote database, the named SHAPE.AREA or SHAPE.LEN column is used when
                ' FindField finds it beyond the first two positions. Otherwise an st_area or
                ' st_length expression on the shape column is returned for use in SQL.
                If FC.FindField("SHAPE.AREA") > 1 Then
                    GeomField = "SHAPE.AREA"
                Else
                    GeomField = "st_area(shape)"
                End If
            ElseIf FC.LengthField IsNot Nothing Then
                If FC.FindField("SHAPE.LEN") > 1 Then
                    GeomField = "SHAPE.LEN"
                Else
                    GeomField = "st_length(shape)"
                End If
            End If
        End If

        ' Any other workspace type, or a class with neither field, yields Nothing, which the
        ' caller reports as a warning.
        Return GeomField
    End Function

    ''' <summary>
    ''' Infoväljast muutja leidmine. Tagastab formaadis |a_nimi|
    ''' või ||, kui infovälja ei funktsioneeri.
    ''' </summary>
    ''' <param name="F">Kirje.</param>
    Public Function PrintChanger(ByVal F As IRow, ByVal FCTests As FeatureClass) As String
        Try
            ' The changer column is used only at a positive index, so an unset index and index 0
            ' both give "||". Any failure reading the value, such as a null, also gives "||", so
            ' report lines keep the same column layout.
            If FCTests.ChangerNameIndex > 0 Then
                Return String.Format("|{0}|", F.Value(FCTests.ChangerNameIndex).ToString)
            Else
                Return "||"
            End If
        Catch ex As Exception
            Return "||"
        End Try
    End Function

    ''' <summary>
    ''' Kontrollime nähtusklassi väli üle.
    ''' </summary>
    ''' <param name="R">Üle kontrollitav rida.</param>
    ''' <param name="Fld">Üle kontrollitav väli.</param>
    ''' <param name="FCTests">Nähtusklassi kirjeldus.</param>
    ''' <param name="ErrorList">Kui midagi ei klapi siis pannakse siia panna vead.</param>
    ''' <returns>Mitu viga leiti.</returns>
    Public Function TestField(ByVal R As IRow, _
                              ByVal Fld As Field, _
                              ByVal FCTests As FeatureClass, _
                              ByRef ErrorList As List(Of TestError), _
                              Optional ByVal pQF As IQueryFilter = Nothing) As Integer

        ' j and k count how many SOLTUV_VAARTUS_ON and SOLTUV_VAARTUS_POLE tests have been met so
        ' far among this field's tests. Tests.ValueDepend and ValueDependNot use that ordinal to
        ' find their own stored state.
        Dim Errors, i, j, k As Integer
        Dim t As Test
        Dim geomtest As Boolean

        ' Muutuja, mis näitab kas on vaja kitsendada kontrollimise
        ' tähtsust (importantsust :).
        Dim is_important As Boolean
        ' Muutuja, mis näitab kas on vaja mitmetähenduslikkust
        ' (ambiguity) kitsendada.
        Dim is_important_not As Boolean
        ' Kui paljudes testides tulid probled ilmsiks.
        Dim errs As Integer = 0

        ' Ruumiobjekt, kui on
        Dim pFeature As IFeature
        Dim pointlist As List(Of IPoint)
        Dim depvaltag As String
        Dim lookf As IFeatureClass
        Dim FQ As IQueryFilter
        Dim SS As ISelectionSet
        Dim TE As TestError

        Try
            is_important = False
            is_important_not = False
            j = 0 : k = 0

            ' Kui väli on vaid ruumikuju väli, siis jätame vahele.
            If Fld.FieldIndex = -1 Then
                ' A field that matched no column is skipped entirely and counts as zero failures.
                Return 0
            End If


            ' Kui on feature
            If TypeOf R Is ESRI.ArcGIS.Geodatabase.IFeature Then
                pFeature = CType(R, ESRI.ArcGIS.Geodatabase.IFeature)
            Else
                pFeature = Nothing
            End If


            ' Tests run in the order they were added to the field. One that failed to run earlier
            ' has OK set to False and is skipped for all later rows.
            For i = 0 To Fld.TestCount - 1

                t = CType(Fld.Tests(i), Test)

                ' A fresh point list per test lets geometry tests record the exact problem
                ' locations, which are handed to the TestError for that test only.
                pointlist = New List(Of IPoint)

                If t.OK And t.Name <> "" Then
                    ' Kas tegemist on geomeetria kontrollimisega?
                    If Fld.FieldIndex = 9999 Then
                        geomtest = True
                        Select Case UCase(t.Name)
                            Case "GEOMEETRIA_POLE_NULL" ' Testib, et geomeetria ei ole null.
                                ' A missing shape counts as one failure without calling Tests.
                                ' Polygons are checked against the area column and other shapes
                                ' against the length column.
                                If pFeature.Shape Is Nothing Then
                                    Errors = 1
                                Else
                                    If pFeature.Shape.GeometryType = esriGeometryType.esriGeometryPolygon Then
                                        Errors = Tests.GeomValueNotNull(pFeature, t.Params, FCTests.AreaIndex)
                                    Else
                                        Errors = Tests.GeomValueNotNull(pFeature, t.Params, FCTests.LengthIndex)
                                    End If
                                End If
                            Case "PIKKUS_ON" ' Testib, et geomeetria pikkus on vahemikus.
                                Errors = Tests.GeomValue(pFeature, t.Params, FCTests.LengthIndex)
                            Case "PINDALA_ON" ' Testib, et geomeetria pindala on vahemikus.
                                Errors = Tests.GeomValue(pFeature, t.Params, FCTests.AreaIndex)
                            Case "NURGAD_ON" ' Testib, et iga tipu vaheline nurk on vahemikus.
                                Errors = Tests.GeomAngles(pFeature, t.Params, 0, pointlist)
                            Case "GEOMEETRIA_POLE_MITMEOSALINE"
                                Errors = Tests.NotMultiPart(pFeature, t.Params, 0)
                            Case "GEOMEETRIA_ON_LINEAARNE"
                                Errors = Tests.GeomIsLinear(pFeature, t.Params, 0)
                            Case "GEOMEETRIA_EI_LOIKU_ENDAGA"
                                Errors = Tests.GeomNoSelfIntersect(pFeature, t.Params, 0)
                            Case "TIPPUDE_ARV" ' Testib, et tippude arv on vahemikus.
                                Errors = Tests.GeomVertexCount(pFeature, t.Params, 0)
                            Case "SEGMENDI_PIKKUS"
                                Errors = Tests.GeomSegmentLength(pFeature, t.Params, 0, pointlist)
                            Case "SILMUST_POLE"
                                Errors = Tests.GeomClosedLoop(pFeature, t.Params, 0)
                            Case "LIIGA_LAHEDAL"
                                ' With a second parameter, a selection of neighbour features is
                                ' built once per field and class and kept in pSelSet under the tag
                                ' passed to the test. Its where clause is the parameter with ':'
                                ' turned into '=', e.g. "TYYP:3" becomes "TYYP=3". Without one the
                                ' tag is empty.
                                If t.Params.Count > 1 Then
                                    depvaltag = Fld.FieldName & "_" & FCTests.FeatureClassName
                                    If Not pSelSet.ContainsKey(depvaltag) Then
                                        lookf = CType(pFeature.Class, IFeatureClass)
                                        FQ = New QueryFilterClass
                                        FQ.WhereClause = t.Params(1)(0).Replace(":", "=")
                                        ' The selection is made on the same class as the feature
                                        ' being tested, as an ID set.
                                        SS = lookf.Select(FQ, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, CType(pFeature.Table, IDataset).Workspace)
                                        pSelSet.Add(depvaltag, SS)
                                    End If
                                    Errors = Tests.GeomNodeLineCoincidence(pFeature, t.Params, 0, pointlist, depvaltag)
                                Else
                                    Errors = Tests.GeomNodeLineCoincidence(pFeature, t.Params, 0, pointlist, "")
                                End If
                            Case "Z_MITTEVORDSED"
                                Errors = Tests.GeomZNotEqual(pFeature, t.Params, 0, pointlist)
                            Case Else
                                Errors = -3
                        End Select
                    Else
                        ' Tegemist on mõne väärtuse kontrollimisega.
                        geomtest = False

                        Select Case UCase(t.Name)
                            Case "VAARTUS_ON_DOMEENIS"
                                Errors = Tests.ValueDomainOK(R, t.Params, Fld.FieldIndex)
                            Case "VAARTUS_POLE_NULL"
                                Errors = Tests.ValueNotNull(R, t.Params, Fld.FieldIndex)
                            Case "VAARTUS_POLE"
                                Errors = Tests.ValueNot(R, t.Params, Fld.FieldIndex, Fld.FieldType)
                            Case "VAARTUS_ON"
                                Errors = Tests.Value(R, t.Params, Fld.FieldIndex, Fld.FieldType)
                            Case "SOLTUV_VAARTUSARVUTUS"
                                Errors = Tests.ValueDependCalc(R, t.Params, Fld)

                            Case "SOLTUV_VAARTUS_ON"
                                ' The flag is read from params_nested for this field and this
                                ' test's ordinal. When the ordinal has no entry, the flag keeps
                                ' the value from the previous SOLTUV_VAARTUS_ON test in this call.
                                If params_nested.ContainsKey("SOLTUV_VAARTUS_ON") AndAlso params_nested("SOLTUV_VAARTUS_ON").ContainsKey(Fld.FieldIndex) Then
                                    jrk_nested_params = params_nested("SOLTUV_VAARTUS_ON")(Fld.FieldIndex)
                                    If jrk_nested_params.ContainsKey(j) Then
                                        If jrk_nested_params(j) Then
                                            is_important = True
                                        Else
                                            is_important = False
                                        End If
                                    End If
                                End If
                                Errors = Tests.ValueDepend(R, t.Params, Fld.FieldIndex, Fld.FieldType, is_important, j)
                                ' The ordinal is increased after the call, so the first such test
                                ' of the field is 0, the next 1, and so on.
                                j += 1
                            Case "SOLTUV_VAARTUS_POLE"
                                ' Same ordinal scheme as SOLTUV_VAARTUS_ON, with its own counter k
                                ' and flag, so the two kinds are numbered separately.
                                If params_nested.ContainsKey("SOLTUV_VAARTUS_POLE") AndAlso params_nested("SOLTUV_VAARTUS_POLE").ContainsKey(Fld.FieldIndex) Then
                                    jrk_nested_params = params_nested("SOLTUV_VAARTUS_POLE")(Fld.FieldIndex)
                                    If jrk_nested_params.ContainsKey(k) Then
                                        If jrk_nested_params(k) Then
                                            is_important_not = True
                                        Else
                                            is_important_not = False
                                        End If
                                    End If
                                End If
                                Errors = Tests.ValueDependNot(R, t.Params, Fld.FieldIndex, Fld.FieldType, is_important_not, k)
                                k += 1

                            Case "VAARTUS_ON_UNIKAALNE"
                                Errors = Tests.ValueUnique(R, t.Params, Fld.FieldIndex, Fld.FieldType, False)
                            Case "VAARTUS_ON_UNIKAALNE_NULLID_LUBATUD"
                                Errors = Tests.ValueUnique(R, t.Params, Fld.FieldIndex, Fld.FieldType, True)
                            Case "VAARTUS_ON_GLOBAALUNIKAALNE"
                                Errors = Tests.ValueUniqueGlobal(R, t.Params, Fld.FieldIndex, Fld.FieldType)
                            Case "VAARTUS_ON_GLOBAALUNIKAALNE_MIN_1_OK"
                                Errors = Tests.ValueUniqueGlobalMinusOneOK(R, t.Params, Fld.FieldIndex, Fld.FieldType)
                            Case "VAARTUS_ON_REGULAARAVALDIS"
                                Errors = Tests.RegExpValue(R, t.Params, Fld.FieldIndex)
                            Case "VAARTUS_POLE_REGULAARAVALDIS"
                                Errors = Tests.RegExpValueNot(R, t.Params, Fld.FieldIndex)
                            Case "LEIDUB_TABELIS"
                                ' This test needs exactly two parameters. Any other count skips
                                ' straight to the result handling with -1, which disables the
                                ' test.
                                If t.Params.Count <> 2 Then
                                    Errors = -1
                                    GoTo done
                                End If

                                ' The lookup data is cached in intable under a tag made of both
                                ' parameters, e.g. parameters "T" and "F" give "T_F". It is loaded
                                ' once, the first time the tag is missing, and then reused for all
                                ' rows and classes.
                                depvaltag = t.Params(0)(0) & "_" & t.Params(1)(0)
                                ' Kui pole daatat välja lugenud, siis teeme seda
                                If Not intable.ContainsKey(depvaltag) Then
                                    TestSupport.FillInTableDict(t.Params(1)(0), t.Params(0)(0), R)
                                End If

                                Errors = Tests.ValueInJoinedTable(R, Fld.FieldIndex, depvaltag)
                            Case "IDENTNE_PAAR"
                                Errors = Tests.IdenticalPair(R, t.Params, Fld.FieldIndex, Fld.FieldName)
                            Case Else
                                Errors = -2
                        End Select
                    End If

' Target of the jump for bad LEIDUB_TABELIS parameters, so that case goes through the same result
' handling.
done:

                    ' Result codes: 0 passed, 1 failed and is recorded, -1 bad parameters, -2
                    ' unknown value test, -3 unknown geometry test. Every code other than 0 and 1
                    ' is reported once and sets OK to False, so that test is not run again for
                    ' later rows of the class.
                    Select Case Errors
                        Case 0
                        Case 1
                            ' For geometry failures, the value column reads "*" and the shape
                            ' column value is stored instead of a field value, because there is no
                            ' single attribute value to show.
                            If geomtest Then
                                Rep.TypedMessage("*** {0} *** {1} {2} ", "+", PrintValueOrNull(R.Value(FCTests.IDFieldIndex)), Fld.FieldName & " " & PrintChanger(R, FCTests), PrintTestName(t))
                                TE = New TestError(R.Value(FCTests.IDFieldIndex).ToString, FCTests.FeatureClassName, Fld.FieldName, "*", R.Value(R.Fields.FindField("shape")), esriFieldType.esriFieldTypeGeometry, PrintChanger(R, FCTests), PrintTestName(t), pFeature, pointlist)
                            Else
                                Rep.TypedMessage("*** {0} *** {1} {2} {3} ", "+", PrintValueOrNull(R.Value(FCTests.IDFieldIndex)), Fld.FieldName, PrintValueOrNull(R.Value(Fld.FieldIndex)) & " " & PrintChanger(R, FCTests), PrintTestName(t))
                                TE = New TestError(R.Value(FCTests.IDFieldIndex).ToString, FCTests.FeatureClassName, Fld.FieldName, PrintValueOrNull(R.Value(Fld.FieldIndex)), R.Value(Fld.FieldIndex), R.Fields.Field(Fld.FieldIndex).Type, PrintChanger(R, FCTests), PrintTestName(t), pFeature, pointlist)
                            End If
                            ErrorList.Add(TE)
                            ' errs counts failed tests, not rows. A row that fails three tests
                            ' adds three errors and returns 3.
                            errs += 1
                        Case -1
                            Dim fn As String
                            If geomtest Then fn = "geomeetria" Else fn = Fld.FieldName
                            Rep.TypedMessage(" {0} : viga: '{1}' või kontrolli parameetrid ei vasta nõuetele!", "!", t.Name, fn)
                            t.OK = False
                        Case -2
                            Rep.TypedMessage("Tundmatu kontroll '{0}' tärkvälja '{1}' kontrolliks!", "*", t.Name, Fld.FieldName)
                            t.OK = False
                        Case -3
                            Rep.TypedMessage("Tundmatu kontroll '{0}' ruumikuju kontrolliks!", "*", t.Name)
                            t.OK = False
                        Case Else
                            Rep.TypedMessage("Seletamatu viga kontrollis {0} : {1}", "?", t.Name, Fld.FieldName)
                            t.OK = False
                    End Select
                End If

            Next

            Return errs

        Catch ex As ABException
            Throw
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)
            Rep.Viga(String.Format("Viga failis '{0}', funktsioonis {1}({2}), rida number {3} : {4}", sf.GetFileName, sf.GetMethod, Fld.FieldName, sf.GetFileLineNumber, ex.Message), "E")
        End Try

        ' Reached only after a non-ABException error has been reported. ProcessFeatureClass does
        ' not look at the returned count.
        Return -1
    End Function

    ''' <summary>
    '''  Collect attributes and fields set for testing.
    ''' </summary>
    '''  <param name="TP">The feature class we are dealing with.</param>
    '''  <returns>The attributes collection.</returns>
    Private Function CollectAttributes(TP As FeatureClass) As Dictionary(Of String, Field)

        ' Builds the field set to test for a feature class and binds each field to its column
        ' index and type. It also fills the class's length, area, ID and changer column indices.
        ' TP.c must be the opened feature class.
        Dim FieldName As String
        Dim CollectedAttributes As New Dictionary(Of String, Field)
        Dim AvailableTests As Test()
        Dim ThisTest As Test
        Dim GeomField As String


        ' Need to add geometry tests here
        For Each FieldKV As KeyValuePair(Of String, Field) In TP.Fields
            Dim FD As Field = FieldKV.Value
            ' General checks from gen_fields are merged into the class's fields of the same name
            ' only when the class has no filter of its own. AddTest adds to the Field object
            ' itself, so the tests stay on it.
            If TP.FeatureClassFilter = "" Then
                For Each GFieldKV As KeyValuePair(Of String, Field) In gen_fields
                    ' Collect field definitions.
                    AvailableTests = CType(GFieldKV.Value.Tests, Test())
                    If FieldKV.Key.ToLower = GFieldKV.Key.ToLower Then
                        ' matching search field names, must add field tests.
                        For i As Integer = 0 To GFieldKV.Value.TestCount - 1
                            FD.AddTest(AvailableTests(i))
                        Next
                    End If
                Next
            End If
            ' Need to modify tests (e.g. get geometry field names)
            AvailableTests = CType(FD.Tests, Test())
            ' Tests are changed in place. A parameter rewritten from "geomeetria" below is kept
            ' in GeomParams, so a later class sharing the test object sets its own field name.
            For i As Integer = 0 To FD.TestCount - 1
                ThisTest = AvailableTests(i)
                If ThisTest.Name.ToUpper = "SOLTUV_VAARTUS_ON" OrElse ThisTest.Name.ToUpper = "SOLTUV_VAARTUS_POLE" Then
                    For j As Integer = 0 To ThisTest.Params.Count - 1
                        ' Odd parameter positions name the field to look at, even ones hold
                        ' values. "geomeetria" there becomes the real area or length column name,
                        ' or an SQL expression.
                        If j Mod 2 = 1 AndAlso (ThisTest.Params(j)(0).tolower = "geomeetria" OrElse GeomParams.Contains(ThisTest.Params(j))) Then
                            ' When no geometry column can be found, the warning is given and the
                            ' parameter keeps its old text.
                            GeomField = FindGeomFieldName(TP.c)
                            If GeomField Is Nothing Then
                                Rep.Viga("Viga geomeetria välja tuvastamisel. Nähtusklass " & TP.FeatureClassTrueName, "W")
                            Else
                                ThisTest.Params(j)(0) = GeomField
                                GeomParams.Add(ThisTest.Params(j))
                            End If
                        End If
                    Next
                End If
            Next
            CollectedAttributes.Add(FieldKV.Key, FD)
        Next
        ' In case FC filtering was not used we need to add fields only specified as general tests
        If TP.FeatureClassFilter = "" Then
            ' Check remaining general fields, if some were specified as general checks, but not in the XML 
            For Each GFieldKV As KeyValuePair(Of String, Field) In gen_fields
                ' Collect non-specified field definitions.
                If Not CollectedAttributes.Keys.Any(Function(k) k.ToLower = GFieldKV.Key.ToLower) Then
                    ' The general field is shared by all classes, so its index is found anew, and
                    ' a test that an earlier class could not use runs again, as AddTest sets it.
                    GFieldKV.Value.FieldIndex = -1
                    ' All tests of such a general field are enabled again, since TestField may
                    ' have disabled them while an earlier class was processed.
                    For i As Integer = 0 To GFieldKV.Value.TestCount - 1
                        CType(GFieldKV.Value.Tests, Test())(i).OK = True
                    Next
                    CollectedAttributes.Add(GFieldKV.Key, GFieldKV.Value)
                End If
            Next
        End If

        ' Each column is compared case-insensitively against the class's length and area fields,
        ' the configured ID and changer names, and every collected field. A name that matches no
        ' column leaves the stored index unchanged.
        For FldIdx As Integer = 0 To TP.c.Fields.FieldCount - 1
            FieldName = TP.c.Fields.Field(FldIdx).Name

            If Not TP.c.LengthField Is Nothing AndAlso TP.c.LengthField.Name.ToUpper = FieldName.ToUpper Then
                TP.LengthIndex = FldIdx
            End If
            If Not TP.c.AreaField Is Nothing AndAlso UCase(TP.c.AreaField.Name) = UCase(FieldName) Then
                TP.AreaIndex = FldIdx
            End If
            If UCase(Conf.IDFieldName) = UCase(FieldName) Then
                TP.IDFieldIndex = FldIdx
            End If
            If UCase(Conf.ChangerName) = UCase(FieldName) Then
                TP.ChangerNameIndex = FldIdx
            End If


            For Each FDKV As KeyValuePair(Of String, Field) In CollectedAttributes
                Dim FD As Field = FDKV.Value
                ' 9999 is the geometry marker that TestField checks.
                If UCase(FD.FieldName) = "GEOMEETRIA" Then
                    ' Geomeetria-kontroll
                    FD.FieldIndex = 9999
                ElseIf UCase(FD.FieldName) = UCase(FieldName) Then
                    ' The column type is stored with the index because the value tests in
                    ' TestField take it to compare values by type.
                    FD.FieldIndex = FldIdx
                    FD.FieldType = TP.c.Fields.Field(FldIdx).Type
                End If
            Next
        Next
        ' ProcessFeatureClass binds the indices once more over this same set, so both passes must
        ' use the same rules for matching names.
        Return CollectedAttributes

    End Function ' Collect attributes and fields set for testing

End Module
