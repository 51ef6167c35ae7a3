''' <summary>
''' Loads a checking configuration from an INI-style file into public settings, a growable array of
''' FeatureClass objects and a private macro table. Read drives everything: it warns about a
''' byte-order mark, reads the geoandmebaas and parameetrid values, builds the macro table from the
''' MAKRO line with SplitMacro, and then turns every other section into a FeatureClass whose field
''' lines are parsed by SplitTests and merged per field name. The macros must be loaded before the
''' sections are read, because SplitTests expands !name! references through GetMacroContents against
''' that table. Errors go to Rep.Viga or, when FromEditor is set, to a message box. The profile
''' helpers at the end pass their padded buffers through TrimComplete.
''' </summary>
Public Class Config
    Public FileName As String
    Public IDFieldName As String
    Public TableIDFieldName As String
    Public ChangerName As String                'atribuudi andmekihil - muutja määramiseks
    Public ReportDir As String
    Public ReportFileName As String
    Public ReportDateName As Boolean
    Public CSVReport As Boolean
    Public ReportErrObjFile As String
    Public SpatialFilter As String
    Public AttrFilter As String
    Public FindAllSpatialErrors As Boolean

    ''' <summary>
    ''' Raw section names of the layers, filter text included, in file order; a GLOBAALKONTROLLID
    ''' section written without parentheses is left out.
    ''' </summary>
    Public fcdict As New ArrayList
    ''' <summary>
    ''' Eleven slots at first (indices 0 to 10); only the first ClassCnt entries are filled and the
    ''' rest are Nothing.
    ''' </summary>
    Public PrivateFeatureClasses(10) As FeatureClass
    ''' <summary>
    ''' Number of filled slots in PrivateFeatureClasses, which is also the index the next
    ''' AddFeatureClass writes to.
    ''' </summary>
    Private ClassCnt As Integer = 0
    Private Const CLASS_INCR As Integer = 10

    ''' <summary>
    ''' States of the character scanner in SplitMacro; the values taken from Asc only need to differ
    ''' from one another.
    ''' </summary>
    Private Enum MacroParseMode
        MacroName = 1
        MacroContents = 2
        MacroNameEnd = Asc("]")
        MacroEnd = Asc("[")
    End Enum
    ''' <summary>
    ''' States of the character scanner in SplitTests; TestMacroName is entered on a '!' and returns
    ''' to the state saved in MacroInAct.
    ''' </summary>
    Private Enum TestParseMode
        TestName = 1
        TestParams = 2
        TestGroup = 3
        TestMacroName = 4
        TestEnd = Asc("[")
        ParamEnd = Asc("\")
        TestNameEnd = Asc("]")
    End Enum
    ''' <summary>
    ''' Macro bodies keyed by macro name, filled from the MAKRO line in Read and looked up by
    ''' GetMacroContents while tests are split.
    ''' </summary>
    Dim Macros As Collection
    ''' <summary>
    ''' Returns the whole backing array, trailing Nothing slots included, so callers should stop at
    ''' FeatureClassCount.
    ''' </summary>
    Public Property FeatureClasses As FeatureClass()
        Get
            Return PrivateFeatureClasses
        End Get
        Set(value As FeatureClass())
        End Set
    End Property
    ''' <summary>
    ''' Stores first and then grows by CLASS_INCR once the count passes the upper bound, so a free
    ''' slot always waits for the next call; e.g. the 11th add makes ClassCnt 11, which exceeds 10,
    ''' and the array becomes 0 to 20.
    ''' </summary>
    Public Sub AddFeatureClass(TP As FeatureClass)
        PrivateFeatureClasses(ClassCnt) = TP
        ClassCnt += 1
        If ClassCnt > UBound(PrivateFeatureClasses) Then
            ReDim Preserve PrivateFeatureClasses(UBound(PrivateFeatureClasses) + CLASS_INCR)
        End If
    End Sub
    ''' <summary>
    ''' Checks the first bytes for the UTF-8 mark EF BB BF or a UTF-16 mark FF FE or FE FF; a file
    ''' shorter than four bytes counts as having none.
    ''' </summary>
    Private Function BOMPresent(ConfFile As String) As Boolean

        Dim Buffer As Byte() = New Byte(4) {}
        Using ConfStream = New System.IO.FileStream(ConfFile, IO.FileMode.Open, IO.FileAccess.Read)
            If ConfStream.Read(Buffer, 0, 4) < 4 Then
                BOMPresent = False
                Exit Function
            End If
            If (Buffer(0) = &HEF AndAlso Buffer(1) = &HBB AndAlso Buffer(2) = &HBF) Or
                (Buffer(0) = &HFF AndAlso Buffer(1) = &HFE) Or
                (Buffer(0) = &HFE AndAlso Buffer(1) = &HFF) Then
                BOMPresent = True
                Exit Function
            End If
            BOMPresent = False
        End Using
    End Function
    Public Property FeatureClassCount() As Integer
        Get
            Return ClassCnt
        End Get
        Set(value As Integer)
        End Set
    End Property

    ''' <summary>
    ''' Fills this object from ConfFile. FromEditor only changes where problems are shown, a message
    ''' box instead of Rep.Viga; the checks below report a problem and then carry on reading.
    ''' </summary>
    Public Sub Read(ConfFile As String,
                    Optional FromEditor As Boolean = False)         'ConfFile muutuja sisaldab faili nime, kuhu on kirjutatud AbKontrolli seadistusinfo

        '   "Parameetrite faili struktuur (.ini failina lugemine):"
        Dim ObjK As Object, ObjGrpKeys As Long, ObjParKeys As Long
        Dim fclass As FeatureClass, aField As Field, TmpField As Field
        Dim n As Integer, i As Integer,
            NewTests() As Test, ExistingTests() As Test
        Dim p() As String
        Dim Layers As New ArrayList
        Dim OutCount As Long, LastTestNo As Integer
        ' Grows across all fields and sections of one Read; the class and field prefix in each key
        ' keeps entries of different fields apart.
        Dim ExistingTestNames As New List(Of String)
        Dim sArray() As String
        Dim CONames As ArrayList
        Dim SectionName As String
        Try
            ' A mark is only warned about, with "W" in report mode; reading continues with the
            ' file as it is.
            If BOMPresent(ConfFile) Then
                If FromEditor = False Then
                    Rep.Viga("Parameetrite faili alguses tuvastati Unicode BOM märgis, faili lugemisel võib esineda vigu!", "W")
                Else
                    MsgBox("Parameetrite faili alguses tuvastati Unicode BOM märgis, faili lugemisel võib esineda vigu!", vbOKOnly + vbInformation)
                End If
            End If
            'geoandmebaas
            FileName = GetConfParamString(ConfFile, "geoandmebaas", "fail", "kala")

            'seadistused
            SectionName = "parameetrid"                                             'Seadistused
            ' Each element is one raw 'key=value' line of the section, so the loop below sees
            ' every line, MAKRO included.
            sArray = GetINISectionParameters(ConfFile, SectionName, OutCount)
            If sArray Is Nothing Then
                If FromEditor = False Then
                    Rep.Viga("Viga parameetrite failis, sektsioon 'parameetrid' on puudu!", "E")
                Else
                    MsgBox("Viga parameetrite failis, sektsioon 'parameetrid' on puudu!")
                End If
            End If

            Dim MacroArr() As String
            CONames = New ArrayList(sArray)
            Macros = New Collection
            For Each ObjK In CONames
                ' Splitting at the first '=' only keeps any '=' inside the macro text; the key
                ' match ignores case.
                MacroArr = Split(ObjK, "=", 2)
                If MacroArr(0).ToUpper = "MAKRO" Then
                    'lisame makro
                    Macros = SplitMacro(MacroArr(1))
                End If
            Next

            ' Each Get call returns its last argument when the key is absent; the Boolean ones
            ' parse the text as GetConfParamBool describes.
            FindAllSpatialErrors = GetConfParamBool(ConfFile, "parameetrid", "koik_ruumivead", False)
            ChangerName = GetConfParamString(ConfFile, "parameetrid", "muutja", "kala")
            IDFieldName = GetConfParamString(ConfFile, "parameetrid", "id", "kala")         'id-välja nimi 
            TableIDFieldName = GetConfParamString(ConfFile, "parameetrid", "id_tabel", "kala")
            SpatialFilter = GetConfParamString(ConfFile, "parameetrid", "ruumifilter_andmekiht", "kala")
            AttrFilter = GetConfParamString(ConfFile, "parameetrid", "ruumifilter_tarkfilter", "kala")
            ' Defaults to the current directory; a directory that does not exist is only flagged
            ' when called from the editor.
            ReportDir = GetConfParamString(ConfFile, "parameetrid", "raport_kataloog", CurDir())
            If Not IO.Directory.Exists(ReportDir) Then
                If FromEditor = True Then
                    MsgBox("Vigane (mitteeksisteeriv) raportikataloog '" & ReportDir & "'!", vbOKOnly)
                End If
            End If
            ReportFileName = GetConfParamString(ConfFile, "parameetrid", "raport_fail", "abkontroll.raport")
            ReportDateName = GetConfParamBool(ConfFile, "parameetrid", "raport_kuupaev", False)
            ' With raport_gdb on, the error-object file name is the current date as eight digits
            ' of year, month and day followed by '.gdb'; otherwise the field keeps its earlier
            ' value.
            If GetConfParamBool(ConfFile, "parameetrid", "raport_gdb", False) Then
                ReportErrObjFile = Date.Now.ToString("yyyyMMdd") & ".gdb"
            End If
            CSVReport = GetConfParamBool(ConfFile, "parameetrid", "raport_csv", False)

            'andmekihid ja nende filtrid
            CONames = New ArrayList(GetINISectionNames(ConfFile, ObjGrpKeys))
            ' ObjGrpKeys is only set when section names were found, so a file without sections
            ' leaves it at 0 and takes this branch.
            If ObjGrpKeys < 2 Then
                If FromEditor = False Then
                    Rep.Viga("Viga parameetrite faili '" & ConfFile & "' lugemisel: vigane faili struktuur.", "E")
                Else
                    MsgBox("Viga abkontrolli parameetrite faili '" & ConfFile & "' lugemisel: vigane faili struktuur.", vbOKOnly)
                End If
            End If
            ' Every section other than geoandmebaas and parameetrid, compared without case,
            ' describes one layer or the global checks.
            For Each ObjK In CONames
                If UCase(ObjK) <> "GEOANDMEBAAS" And UCase(ObjK) <> "PARAMEETRID" Then
                    Dim Tmp As String
                    Tmp = ObjK

                    ' A repeated section is reported through Rep.Viga even in editor mode, and it
                    ' is still parsed again below.
                    If Layers.Contains(ObjK) Then
                        Rep.Viga("Andmekiht " & ObjK & " esineb .ini failis mitmekordselt!", "E")
                    Else
                        Layers.Add(ObjK)
                    End If

                    fclass = New FeatureClass
                    ' A header 'Name(filter)' splits at the first '(' and the last ')': 'Roads
                    ' (TYPE=1)' gives the name 'Roads' and the filter 'TYPE=1'.
                    n = Tmp.IndexOf("(")
                    If n <> -1 Then
                        fclass.FeatureClassName = Tmp.Substring(0, n).Trim
                        fclass.FeatureClassFilter = Tmp.Substring(n + 1, Tmp.LastIndexOf(")") - n - 1).Trim
                        fcdict.Add(Tmp)
                    Else
                        fclass.FeatureClassName = Tmp
                        ' Only the plain GLOBAALKONTROLLID header stays out of fcdict; its fields
                        ' go to gen_fields further down.
                        If UCase(ObjK) <> "GLOBAALKONTROLLID" Then
                            fcdict.Add(Tmp)
                        End If
                    End If

                    'Read definitions for fields
                    Dim ClassParams As ArrayList = New ArrayList(If(GetINISectionParameters(ConfFile, Tmp, ObjParKeys), New String() {}))
                    ' The If operator turned a missing section into an empty list, so a missing or
                    ' empty section lands here and the layer is not added.
                    If ObjParKeys = 0 Then
                        If FromEditor = False Then
                            Rep.Viga("Viga parameetrite failis, sektsioon '" & Tmp & "' on tühi!", "E")
                        Else
                            MsgBox("Viga parameetrite failis, sektsioon '" & Tmp & "' on tühi!")
                        End If
                    Else
                        For Each ParamString As String In ClassParams
                            '""Parameter Name = String With multiple tests"" 
                            p = Split(ParamString, "=", 2)
                            ' SplitTests returns one slot more than it fills, so the upper bound
                            ' equals the number of tests: 'a(1) b' gives three slots, two tests
                            ' and UBound 2.
                            NewTests = SplitTests(p(1))
                            Dim LastNewtestValue As Integer = UBound(NewTests)

                            aField = New Field
                            ' Going over MaxTestCount is reported, yet the tests are still handed
                            ' to the field below.
                            If LastNewtestValue > aField.MaxTestCount Then
                                If FromEditor = False Then
                                    Rep.Viga("Nähtusklassi " & fclass.FeatureClassName & " atribuudile " & p(0) & " on määratud liiga palju teste (maksimum " & aField.MaxTestCount & ")", "E")
                                Else
                                    MsgBox("Nähtusklassi " & fclass.FeatureClassName & " atribuudile " & p(0) & " on määratud liiga palju teste (maksimum " & aField.MaxTestCount & ")")
                                End If
                            End If
                            aField.FieldName = p(0)
                            ' A field name seen for the first time takes all its tests; a repeated
                            ' field line in the same section is merged into the stored field
                            ' instead.
                            If Not fclass.Fields.ContainsKey(aField.FieldName) Then
                                For i = 0 To LastNewtestValue - 1
                                    aField.AddTest(NewTests(i))
                                Next
                                fclass.Fields.Add(aField.FieldName, aField)
                            Else
                                TmpField = fclass.Fields.Item(aField.FieldName)     'Võtame olemasolev väli

                                '  Build array of the parameters of existing tests
                                ExistingTests = TmpField.Tests
                                ' Stops at the first empty slot of the field's test array; each
                                ' key joins class name, field name and the lowercased parameter
                                ' text, so the test name plays no part in it.
                                For LastTestNo = 0 To ExistingTests.Count - 1
                                    If ExistingTests(LastTestNo) Is Nothing Then Exit For
                                    ExistingTestNames.Add(fclass.FeatureClassName & "_" & TmpField.FieldName & "_" & ArrayListToString(ExistingTests(LastTestNo).Params).ToLower)
                                Next LastTestNo

                                'Antud tingimus ei peaks sisestatud paralleelsete väljade korral ka dubleerimist tegema. 
                                For i = 0 To LastNewtestValue - 1
                                    ' Stops at the trailing empty slot SplitTests leaves.
                                    If NewTests(i) Is Nothing Then Exit For
                                    ' Matching ignores case: a second line with '(A, B)' repeats a
                                    ' stored '(a, b)' and is skipped, while '(a, c)' is added.
                                    If Not ExistingTestNames.Contains(fclass.FeatureClassName & "_" & TmpField.FieldName & "_" & ArrayListToString(NewTests(i).Params).ToLower) Then
                                        TmpField.AddTest(NewTests(i))
                                    End If
                                Next
                                ' Writes TmpField back under the same key after its tests were
                                ' extended.
                                fclass.Fields.Remove(aField.FieldName)
                                fclass.Fields.Add(aField.FieldName, TmpField)
                            End If

                        Next


                        ' Only sections with parameter lines get here; the plain GLOBAALKONTROLLID
                        ' section replaces gen_fields with its field table instead of becoming a
                        ' feature class.
                        If UCase(ObjK) <> "GLOBAALKONTROLLID" Then
                            AddFeatureClass(fclass)
                        Else
                            gen_fields = fclass.Fields
                        End If
                    End If
                End If
            Next
        Catch fex As ABException
            ' ABException passes through unchanged instead of being wrapped in the generic message
            ' below.
            Throw
        Catch ex As Exception
            ' Reports the last frame of the exception's trace, the one nearest this handler; file
            ' and line are only filled when debug symbols are available.
            Dim miStackTrace As New StackTrace(ex, True)
            Dim lcErrMsg As String = String.Format("AbKontroll: viga parameetrite faili lugemisel,'{0}' fail {1} rida number {2} : {3}",
                        miStackTrace.GetFrame(miStackTrace.FrameCount - 1).GetMethod(),
                        miStackTrace.GetFrame(miStackTrace.FrameCount - 1).GetFileName(),
                        miStackTrace.GetFrame(miStackTrace.FrameCount - 1).GetFileLineNumber(),
                        ex.Message)
            If FromEditor = False Then
                Rep.Viga(lcErrMsg, "E")
            Else
                MsgBox("EditorID: viga AbKontrolli parameetrite faili lugemisel. Kontrolli Seadete lehel, kas abkontrolli parameetrite failile viitav kaustatee failinimega on korrektne. ", vbOKOnly + vbCritical, Title:="Viga")
            End If
        End Try
    End Sub
    ''' <summary>
    ''' Builds a comparable text from a test's parameter list: each element is a string array whose
    ''' parts are joined with no separator, and elements are joined with ', ', so the elements
    ''' ("a","b") and ("c") give 'ab, c'.
    ''' </summary>
    Private Function ArrayListToString(ArrLst As ArrayList) As String
        ArrayListToString = ""
        Dim OutputString As String
        Dim TmpArr() As String
        For i = 0 To ArrLst.Count - 1
            OutputString = ""
            TmpArr = ArrLst(i)
            For j = 0 To TmpArr.Count - 1
                OutputString = OutputString & TmpArr(j)
            Next
            ArrayListToString = ArrayListToString & OutputString
            If i < ArrLst.Count - 1 Then
                'add comma
                ArrayListToString = ArrayListToString & ", "
            End If
        Next
    End Function
    ''' <summary>
    ''' Parses a MAKRO value of the form 'NAME(body) NAME2(body2)' into a Collection keyed by name;
    ''' macros are separated by spaces and parentheses may nest inside a body.
    ''' </summary>
    Private Function SplitMacro(MacroString As String) As Collection


        Try

            Dim returnValue As New Collection


            Dim sTmp As String
            Dim sChar As String

            Dim MacroNameComposee As String = ""
            Dim MacroContentsComposee As String = ""

            Dim ParseMode As MacroParseMode

            ParseMode = MacroParseMode.MacroName
            sTmp = MacroString
            ' CharCount counts the characters left, the current one included; each pass reads the
            ' first character and then cuts it off with Right.
            For CharCount = Len(sTmp) To 1 Step -1
                sChar = Left(sTmp, 1)
                Select Case sChar
                    Case "("
                        Select Case ParseMode
                            Case MacroParseMode.MacroName
                                ParseMode = MacroParseMode.MacroContents
                            Case MacroParseMode.MacroNameEnd
                                ParseMode = MacroParseMode.MacroContents
                            Case MacroParseMode.MacroContents
                                MacroContentsComposee = MacroContentsComposee & sChar
                        End Select
                    Case ")"
                        Select Case ParseMode
                            Case MacroParseMode.MacroContents
                                'Check next char, if line end or Blank then do the same still
                                Dim NextChar As String = Mid(sTmp, 2, 1)
                                ' A ')' closes the body only at the end of the string or before a
                                ' space, so 'M1(a(b)c) M2(d)' yields M1 = 'a(b)c' and M2 = 'd';
                                ' any other ')' is kept as text.
                                If CharCount = 1 Or NextChar = " " Then
                                    ParseMode = MacroParseMode.MacroEnd
                                    returnValue.Add(MacroContentsComposee, MacroNameComposee)
                                    MacroNameComposee = ""
                                    MacroContentsComposee = ""
                                Else
                                    MacroContentsComposee = MacroContentsComposee & sChar
                                End If
                            ' A ')' outside a body is reported as a malformed macro and scanning
                            ' continues.
                            Case Else
                                Rep.Viga("Viga parameetrite failis makroga '" & MacroString & "'", "E")
                        End Select
                    Case " "
                        Select Case ParseMode
                            Case MacroParseMode.MacroName
                                ParseMode = MacroParseMode.MacroNameEnd
                            Case MacroParseMode.MacroContents
                                MacroContentsComposee = MacroContentsComposee & sChar
                        End Select
                    Case Else
                        Select Case ParseMode
                            ' Text after a space that ends the name is dropped until '(' opens the
                            ' body, so 'A B(x)' is stored under 'A'.
                            Case MacroParseMode.MacroNameEnd
                                ParseMode = MacroParseMode.MacroNameEnd
                            ' After a body, the next non-space character starts the next name;
                            ' spaces between macros match no branch and are skipped.
                            Case MacroParseMode.MacroEnd   'tasub selle jätta
                                ParseMode = MacroParseMode.MacroName
                                MacroNameComposee = MacroNameComposee & sChar
                            Case MacroParseMode.MacroName
                                MacroNameComposee = MacroNameComposee & sChar
                            Case MacroParseMode.MacroContents
                                MacroContentsComposee = MacroContentsComposee & sChar

                        End Select
                End Select
                sTmp = Right(sTmp, CharCount - 1)
            Next
            ' A last macro whose body never closed with a final ')' is still stored with what was
            ' read.
            If ParseMode <> MacroParseMode.MacroEnd Then
                'must be last line, let's compose it
                returnValue.Add(MacroContentsComposee, MacroNameComposee)
            End If
            Return returnValue
        Catch fex As ABException
            Throw
        Catch ex As Exception
            ' Any other failure, such as Collection.Add raising on a repeated macro name, is
            ' reported and Nothing is returned, which Read then stores as the macro table.
            Dim miStackTrace As New StackTrace(ex, True)
            Dim lcErrMsg As String = String.Format("Viga parameetrite failis makroga '{0}' fail: {1} rida number {2} : {3}",
                        miStackTrace.GetFrame(miStackTrace.FrameCount - 1).GetMethod(),
                        miStackTrace.GetFrame(miStackTrace.FrameCount - 1).GetFileName(),
                        miStackTrace.GetFrame(miStackTrace.FrameCount - 1).GetFileLineNumber(),
                        ex.Message)
            Rep.Viga(lcErrMsg, "E")
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Parses one field line's value into Test objects. Tests follow one another separated by
    ''' spaces, as in 'notnull in(a, b) range([1,5])'; commas separate parameters only inside a
    ''' test's parentheses, and a comma outside them reaches an error branch.
    ''' </summary>
    Private Function SplitTests(Tests As String) As Test()
        Dim NewTest As Test
        ' Always one slot longer than the number of tests held; Read relies on that trailing
        ' Nothing for its counts.
        Dim AllTests(-1) As Test
        Dim MacroInAct As TestParseMode
        Dim BracketsCount As Integer = 0
        Dim Params(-1) As String
        Dim MacroName As String = ""
        Try

            'read tests from array, split by comma ",". Each has name, optionally data and parentheses
            'for each test record create Test object with array of parameters and add it to the test list
            NewTest = New Test
            NewTest.Name = ""
            NewTest.Params = New ArrayList

            Dim sTmp As String
            Dim sChar As String
            Dim sCompose As String = ""                                                           'Formating variables
            Dim ParseMode As TestParseMode = TestParseMode.TestName
            sTmp = Tests
            Dim CountOuter As Integer = 0
            For CharCount = Len(sTmp) To 1 Step -1
                sChar = Left(sTmp, 1)
                Select Case sChar
                    Case "("
                        Select Case ParseMode
                            Case TestParseMode.TestName
                                'test name cannot follow open bracket, so we change mode
                                ParseMode = TestParseMode.TestParams
                            Case TestParseMode.TestNameEnd
                                'test name cannot follow open bracket, so we change mode
                                ParseMode = TestParseMode.TestParams
                            ' Any bracket inside a parameter opens a group; BracketsCount is
                            ' shared by (), [] and {}, so the kinds are not matched against each
                            ' other, and commas inside a group stay part of one parameter.
                            Case TestParseMode.TestParams, TestParseMode.TestGroup
                                ' '  nested brackets all allowed, so we start grouping
                                BracketsCount += 1
                                ParseMode = TestParseMode.TestGroup
                                sCompose = sCompose & sChar
                            Case Else
                                Rep.Viga(String.Format("Viga parameetrite failis testidega '{0}'", Tests), "E")
                        End Select
                    ' The count rises before the mode check, also when the bracket is then
                    ' reported as misplaced.
                    Case "[", "{"
                        BracketsCount += 1
                        Select Case ParseMode
                            Case TestParseMode.TestParams
                                'start grouping 
                                ParseMode = TestParseMode.TestGroup
                                sCompose = sCompose & sChar
                            Case TestParseMode.TestGroup
                                '     nested brackets all allowed
                                sCompose = sCompose & sChar
                            Case Else
                                Rep.Viga(String.Format("Viga parameetrite failis testidega '{0}'", Tests), "E")
                        End Select
                    Case "]", "}"
                        BracketsCount = BracketsCount - 1
                        Select Case ParseMode
                            Case TestParseMode.TestGroup
                                '     nested brackets all allowed
                                If BracketsCount = 0 Then
                                    ParseMode = TestParseMode.TestParams
                                End If
                                sCompose = sCompose & sChar
                            Case Else
                                Rep.Viga(String.Format("Viga parameetrite failis testidega '{0}'", Tests), "E")
                        End Select
                    Case ")"
                        Select Case ParseMode
                            Case TestParseMode.TestGroup
                                'if closes first open bracket, return to test
                                BracketsCount = BracketsCount - 1
                                ' Leaving the group only when the count returns to zero keeps
                                ' 'f((a,b),c)' as the two parameters '(a,b)' and 'c'.
                                If BracketsCount = 0 Then
                                    ParseMode = TestParseMode.TestParams
                                End If
                                sCompose = sCompose & sChar
                            Case TestParseMode.TestParams
                                'test just ended, change mode, add to list
                                ParseMode = TestParseMode.TestEnd
                                ' A blank last parameter, as in 't()' or 't(a, )', drops the whole
                                ' test after reporting it, parameters already added included.
                                If Len(Trim(sCompose)) = 0 Then
                                    Rep.Viga(String.Format("Vigane testiparameeter '{0}': {1}", sCompose, Tests), "E")
                                    NewTest = Nothing
                                Else
                                    TestSupport.ExpandGroup(sCompose, Params)
                                    NewTest.Params.Add(Params)
                                    CountOuter = CountOuter + 1
                                    ' Growing to CountOuter while writing CountOuter - 1 keeps the
                                    ' trailing empty slot.
                                    ReDim Preserve AllTests(CountOuter)
                                    AllTests(CountOuter - 1) = NewTest
                                End If
                                NewTest = New Test
                                NewTest.Name = ""
                                sCompose = ""
                                NewTest.Params = New ArrayList
                            Case Else
                                Rep.Viga(String.Format("Viga parameetrite failis testidega '{0}'", Tests), "E")
                        End Select
                    ' A '!' only has meaning inside parentheses; in other states it is skipped.
                    Case "!"
                        Select Case ParseMode
                            Case TestParseMode.TestMacroName
                                'level up
                                ParseMode = MacroInAct
                                sCompose = sCompose & GetMacroContents(MacroName)
                            Case TestParseMode.TestParams, TestParseMode.TestGroup
                                'tell macro name
                                MacroName = ""
                                MacroInAct = ParseMode
                                ParseMode = TestParseMode.TestMacroName
                        End Select

                    Case ","
                        'next param
                        Select Case ParseMode
                            Case TestParseMode.TestParams
                                ' A blank parameter between commas is reported and skipped without
                                ' ending the test.
                                If Len(Trim(sCompose)) = 0 Then
                                    Rep.Viga(String.Format("Vigane testiparameeter '{0}': {1}", sCompose, Tests), "E")
                                Else
                                    TestSupport.ExpandGroup(sCompose, Params)
                                    NewTest.Params.Add(Params)
                                End If
                                sCompose = ""
                            Case TestParseMode.TestGroup
                                sCompose = sCompose & sChar
                            Case Else
                                Rep.Viga(String.Format("Viga parameetrite failis testidega '{0}'", Tests), "E")
                        End Select
                    ' Spaces inside parentheses stay in the parameter text, so 'in(a, b)' passes '
                    ' b' with its leading space to ExpandGroup; a space after a bare name marks
                    ' the name as finished.
                    Case " "
                        Select Case ParseMode
                            Case TestParseMode.TestName
                                ParseMode = TestParseMode.TestNameEnd
                            Case TestParseMode.TestParams, TestParseMode.TestGroup
                                sCompose = sCompose & sChar
                        End Select
                    Case Else
                        Select Case ParseMode
                            Case TestParseMode.TestMacroName
                                MacroName = MacroName & sChar
                            ' A character after a finished bare name means that name was a test
                            ' without parentheses: it is stored and the character starts the next
                            ' test, so 'a b' gives tests 'a' and 'b'.
                            Case TestParseMode.TestNameEnd ' new null-argument test should begin 
                                If Len(Trim(sCompose)) = 0 Then
                                    CountOuter = CountOuter + 1
                                    ReDim Preserve AllTests(CountOuter)
                                    AllTests(CountOuter - 1) = NewTest
                                Else
                                    TestSupport.ExpandGroup(sCompose, Params)
                                    NewTest.Params.Add(Params)
                                    CountOuter = CountOuter + 1
                                    ReDim Preserve AllTests(CountOuter)
                                    AllTests(CountOuter - 1) = NewTest
                                End If
                                NewTest = New Test
                                NewTest.Name = ""
                                sCompose = ""
                                NewTest.Params = New ArrayList
                                ParseMode = TestParseMode.TestName
                                NewTest.Name = NewTest.Name & sChar
                            ' After a closed test, the next non-space character starts a new name.
                            Case TestParseMode.TestEnd
                                ParseMode = TestParseMode.TestName
                                NewTest.Name = NewTest.Name & sChar
                            Case TestParseMode.TestName
                                NewTest.Name = NewTest.Name & sChar
                            Case TestParseMode.TestParams, TestParseMode.TestGroup
                                sCompose = sCompose & sChar
                        End Select
                End Select
                sTmp = Right(sTmp, CharCount - 1)
            Next
            ' A test still being built when the string ends is stored here, e.g. the trailing name
            ' in 'a(1) b'; an empty input thus returns one test with an empty name.
            If ParseMode <> TestParseMode.TestEnd Then
                'must be last line, let's do it
                CountOuter = CountOuter + 1
                ReDim Preserve AllTests(CountOuter)
                AllTests(CountOuter - 1) = NewTest
            End If
            Return AllTests
        Catch fex As ABException
            Throw
        Catch ex As Exception
            Dim miStackTrace As New StackTrace(ex, True)
            Dim lcErrMsg As String = String.Format("Viga parameetrite failis testidega, '{0}' fail {1} rida number {2} : {3}",
                        miStackTrace.GetFrame(miStackTrace.FrameCount - 1).GetMethod(),
                        miStackTrace.GetFrame(miStackTrace.FrameCount - 1).GetFileName(),
                        miStackTrace.GetFrame(miStackTrace.FrameCount - 1).GetFileLineNumber(),
                        ex.Message)
            ' Any other failure is reported and Nothing is returned to the caller.
            Rep.Viga(lcErrMsg, "E")
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Looks up a macro body by name; Collection keys ignore case, and an unknown name is reported
    ''' and yields Nothing, which adds no text when SplitTests appends it.
    ''' </summary>
    Private Function GetMacroContents(ByVal Name As String) As String
        Try
            Dim SV As String
            SV = Macros.Item(Name)
            Return SV
        Catch fex As ABException
            Throw
        Catch ex As Exception
            Rep.Viga("Tundmatu makro: '" & Name & "'", "E")
            Return Nothing
        End Try
    End Function

    'INI file read functions
    ' returns number of pairs, "Entry name" & "=" & "Value"
    Private Function GetINISectionNames(ByRef inFile As String, ByRef outCount As Long) As String()
        ' Starts at 32 characters and doubles while the result fills the buffer to size minus two,
        ' the count these calls give back when the list was cut off.
        Dim HolderString As String
        Dim RetVal As Long, HolderLength As Long = 16
        Do
            HolderLength = HolderLength * 2
            HolderString = Space(CInt(HolderLength))
            RetVal = GetPrivateProfileSectionNames(HolderString, CInt(HolderLength), inFile)
        Loop While RetVal = HolderLength - 2
        If RetVal Then
            ' The buffer holds names separated by null characters plus a final extra null;
            ' dropping the last counted character before splitting turns 'a', null, 'b', null into
            ' 'a' and 'b'. When nothing is found, outCount keeps its old value.
            GetINISectionNames = Split(Left(HolderString, CInt(RetVal) - 1), vbNullChar)
            outCount = UBound(GetINISectionNames) + 1
        Else
            GetINISectionNames = Nothing
        End If
    End Function
    ''' <summary>
    ''' Same buffer growth as GetINISectionNames, but each element is a whole 'key=value' line of
    ''' the section, and outCount becomes 0 when the section is empty or absent.
    ''' </summary>
    Private Function GetINISectionParameters(ByRef inFile As String, ByRef SectionName As String, ByRef outCount As Long) As String()
        Dim HolderString As String
        Dim RetVal As Long, HolderLength As Long = 16
        Do
            HolderLength = HolderLength * 2
            HolderString = Space(CInt(HolderLength))
            RetVal = GetPrivateProfileSection(SectionName, HolderString, CInt(HolderLength), inFile)
        Loop While RetVal = HolderLength - 2
        If RetVal Then
            GetINISectionParameters = Split(Left(HolderString, CInt(RetVal) - 1), vbNullChar)
            outCount = UBound(GetINISectionParameters) + 1
        Else
            GetINISectionParameters = Nothing
            outCount = 0
        End If
    End Function
    Private Function GetConfParamString(ConfFile As String,
                                        Section As String, ParamName As String, def As String) As String
        Dim ReturnedString As String
        Dim ReturnStringMaxLength As Integer = 255      'Should be enough
        Dim RetVal As Integer
        ' The 255-character buffer limits how long a value can be; TrimComplete strips the null
        ' terminator and the unused space padding.
        ReturnedString = Space(ReturnStringMaxLength)
        RetVal = GetPrivateProfileString(Section, ParamName, def, ReturnedString, ReturnStringMaxLength, ConfFile)
        If RetVal < 0 Then
            GetConfParamString = ""
            Rep.Viga("Ei saa lugeda seadistusparameetrit " & ParamName & " failist " & ConfFile & " sektsioonist " & Section, "E")
        Else
            GetConfParamString = TrimComplete(ReturnedString)
        End If
    End Function
    Private Function GetConfParamBool(ConfFile As String,
                                     Section As String, ParamName As String, def As Boolean) As Boolean
        Dim ReturnedString As String
        Dim ReturnStringMaxLength As Integer = 255                  'Should be enough
        Dim RetVal As Integer                                       'Function Returnvalue
        Dim RetString As String
        ReturnedString = Space(ReturnStringMaxLength)
        ' Passing the default as text lets a missing key go through the same parsing as a written
        ' one.
        If def Then
            RetVal = GetPrivateProfileString(Section, ParamName, "true", ReturnedString, ReturnStringMaxLength, ConfFile)
        Else
            RetVal = GetPrivateProfileString(Section, ParamName, "false", ReturnedString, ReturnStringMaxLength, ConfFile)
        End If
        If RetVal < 0 Then
            GetConfParamBool = False
            Rep.Viga("Ei saa lugeda seadistusparameetrit " & ParamName & " failist " & ConfFile & " sektsioonist " & Section, "E")
        End If
        RetString = TrimComplete(ReturnedString).ToLower
        ' Accepts 'true', 'on' or any text Val reads as 1, e.g. '1' or '1.0'; 'yes' or '2' give
        ' False.
        If RetString = "true" Or RetString = "on" Or Val(RetString) = 1 Then
            GetConfParamBool = True
        Else
            GetConfParamBool = False
        End If
    End Function
    Public Function TrimComplete(ByVal sValue As String) As String
        '------------------------------------------------------------------------------------------------------------
        ' Trims specified string to remove leading and trailing spaces and all other
        ' unwanted characters put their by failed source of string given by caller.
        '------------------------------------------------------------------------------------------------------------
        Dim i As Long
        Dim lLength As Long
        Dim TmpValue As String

        TmpValue = sValue                   'To keep original string intact
        lLength = sValue.Length             'String length

        ' Every character with code 32 or lower counts as padding, so spaces, tabs and the nulls
        ' left by the profile calls are removed from both ends.
        If lLength > 0 Then
            'Determine index of first non-space character:
            For i = 1 To lLength
                If Asc(Mid(TmpValue, i, 1)) > 32 Then
                    Exit For
                End If
            Next i
            ' i passes lLength only when no character above 32 was found.
            If i > lLength Then
                'Special case: Given string is empty or contains only 'rubbish':
                TrimComplete = ""
                Exit Function
            End If
            'Remove leading spaces:
            TmpValue = Mid(TmpValue, i)
            lLength = TmpValue.Length
            'Determine position of last valid character:
            If lLength > 0 Then
                ' Scanning back stops at the last kept character, whose 1-based position is also
                ' the number of characters to keep: '  ab ' followed by a null becomes 'ab' after
                ' the two steps.
                For i = lLength To 1 Step -1
                    If Asc(Mid(TmpValue, i, 1)) > 32 Then
                        Exit For
                    End If
                Next i
            End If
            'Remove trailing spaces:
            TmpValue = TmpValue.Substring(0, i)
        End If
        TrimComplete = TmpValue
    End Function
End Class
