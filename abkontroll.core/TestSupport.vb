Imports System.Globalization
Imports System.Text.RegularExpressions
Imports ESRI.ArcGIS.Geodatabase


Module TestSupport

    ''' <summary>
    ''' State for UnquoteString: QuoteChar means an inner quote has just been seen, and the next
    ''' quote, if any, is the second half of an escaped pair.
    ''' </summary>
    Private Enum QuoteParseMode
        QuoteNormal = 1
        QuoteChar = 2
    End Enum

    ''' <summary>
    ''' State for ExpandGroup: SubGroup is set by an opening ( or [ so that commas inside an
    ''' interval stay in the current item; it is a flag, not a depth count, so the first ) or ] ends
    ''' it.
    ''' </summary>
    Private Enum GroupParseMode
        Normal = 1
        SubGroup = 2
    End Enum

    ''' <summary>
    ''' Tests Val1 against Val2, which is either a plain number or an interval such as [3,7), (0,]
    ''' or [,10]. Square brackets include the bound, round ones exclude it, and an empty side is
    ''' unbounded.
    ''' </summary>
    Public Function CompareNumeric(ByVal Val1 As Double, ByVal Val2 As String) As Integer
        ' result starts at -1 and stays there on any path that sets nothing, including an
        ' exception such as Substring failing on an empty Val2.
        Dim result As Integer = -1
        Try
            If Not IsNumeric(Val1) Then
                result = -1
                Return result
            End If

            ' kas väärtus peale ei koosne koolonitest, siis võib olla lihtsalt number
            If ((Val2.Substring(0, 1) >= "0") And (Val2.Substring(0, 1) <= "9")) Or (Left(Val2, 1) = "-" And (Mid(Val2, 2, 1) >= "0" And Mid(Val2, 2, 1) <= "9")) Then
                ' Reached when Val2 starts with a digit, or with a minus followed by a digit. It
                ' is parsed with the invariant culture, so the decimal separator is a dot. A
                ' leading + or . is not read as a plain number: it falls through to the interval
                ' parser, where the missing comma gives -1.
                If Val1 = Double.Parse(Val2, NumberStyles.Any, CultureInfo.InvariantCulture) Then
                    result = 0
                Else
                    result = 1
                End If
                Return result

            End If

            ' For VB, vaata veel, kas üleüldse on koolon/vahemik
            Dim MinChar As String = Val2.Substring(0, 1)
            Dim MaxChar As String = Val2.Substring(Val2.Length - 1, 1)

            ' Kõigepealt vaata minimumi
            Dim Min As Nullable(Of Double)
            Dim Max As Nullable(Of Double)

            ' InStr is 1-based: for [3,7) cPos is 3, so cPos = 2 means nothing stands between the
            ' opening bracket and the comma, i.e. no lower bound.
            Dim cPos As Integer = InStr(Val2, ",")
            If cPos = 0 Then
                result = -1
                Return result
            End If

            If cPos = 2 Then
                Min = Nothing
            Else
                ' The lower bound is the text between the bracket and the comma: for [3,7),
                ' Substring(1, 3 - 2) gives 3.
                Min = Double.Parse(Val2.Substring(1, cPos - 2), NumberStyles.Any, CultureInfo.InvariantCulture)
            End If

            ' Length - cPos = 1 means the comma sits directly before the closing bracket, so there
            ' is no upper bound.
            If Val2.Length - cPos = 1 Then
                Max = Nothing
            Else
                ' Used as a 0-based start index, cPos points just past the comma: for [3,7),
                ' Length 5 and cPos 3 give Substring(3, 1) = 7.
                Max = Double.Parse(Val2.Substring(cPos, Val2.Length - cPos - 1), NumberStyles.Any, CultureInfo.InvariantCulture)
            End If

            ' With an open lower end only MaxChar matters, and a closing character other than ] or
            ' ) leaves result at -1. Example: Val1 = 7 against [,7) gives 7 < 7, which is false,
            ' so 1.
            If Min Is Nothing Then
                If MaxChar = "]" Then
                    If Val1 <= Max Then
                        result = 0
                    Else
                        result = 1
                    End If
                ElseIf MaxChar = ")" Then
                    If Val1 < Max Then
                        result = 0
                    Else
                        result = 1
                    End If
                End If

            ElseIf Max Is Nothing Then
                If MinChar = "[" Then
                    If Val1 >= Min Then
                        result = 0
                    Else
                        result = 1
                    End If
                ElseIf MinChar = "(" Then
                    If Val1 > Min Then
                        result = 0
                    Else
                        result = 1
                    End If
                End If

            Else
                ' With both bounds present, the bracket pair picks inclusive or exclusive tests.
                ' For example, Val1 = 7 gives 0 with [3,7] but 1 with [3,7). A bracket pair not
                ' listed leaves -1.
                If MinChar = "[" And MaxChar = "]" Then
                    If Val1 >= Min And Val1 <= Max Then
                        result = 0
                    Else
                        result = 1
                    End If
                ElseIf MinChar = "[" And MaxChar = ")" Then
                    If Val1 >= Min And Val1 < Max Then
                        result = 0
                    Else
                        result = 1
                    End If
                ElseIf MinChar = "(" And MaxChar = "]" Then
                    If Val1 > Min And Val1 <= Max Then
                        result = 0
                    Else
                        result = 1
                    End If
                ElseIf MinChar = "(" And MaxChar = ")" Then
                    If Val1 > Min And Val1 < Max Then
                        result = 0
                    Else
                        result = 1
                    End If
                Else
                    result = -1
                End If
            End If

        Catch abex As ABException
            ' ABException passes through untouched; every other exception is reported below and
            ' the function then returns -1.
            Throw
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            ' Takes the file name and line number for the report from the last frame of the
            ' exception's stack trace; file data is present only when debug symbols are available.
            Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)
            Rep.Viga(String.Format("Viga faili '{0}' funktsioonis CompareNumeric {1} {2}, rida number {3} : {4}", sf.GetFileName, Val1, Val2, sf.GetFileLineNumber(), ex.Message), "E")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' CDate of a bare 0:00:00 would give that time on the year-1 date, so this value is mapped to
    ''' the OLE Automation base date instead; any other text goes straight to CDate, which throws if
    ''' it is not a date.
    ''' </summary>
    Private Function CDateWithNull(Value As String) As Date
        If Value = "0:00:00" Then
            Return CDate("1899-12-30")
        Else
            Return CDate(Value)
        End If
    End Function

    ''' <summary>
    ''' Follows the same contract as CompareNumeric, but for dates. Val2 is either a single date
    ''' compared for equality, or an interval like [A,B), (A,] or [,B] whose bounds go through
    ''' CDateWithNull. Returns 0, 1 or -1 with the same meanings.
    ''' </summary>
    Public Function CompareDate(ByVal Val1 As Date, ByVal Val2 As String) As Integer
        Dim result As Integer = -1
        Try
            If Not IsDate(Val1) Then
                result = -1
                Return result
            End If

            ' A single date is tested first, so the interval parser runs only when IsDate rejects
            ' the whole Val2; equality is exact, including the time part.
            If IsDate(Val2) Then
                If Val1 = CDateWithNull(Val2) Then
                    result = 0
                Else
                    result = 1
                End If
                Return result
            End If

            ' For VB, vaata veel, kas üleüldse on koolon/vahemik
            Dim MinChar As String = Val2.Substring(0, 1)
            Dim MaxChar As String = Val2.Substring(Val2.Length - 1, 1)

            ' Kõigepealt vaata minimumi
            Dim Min As Nullable(Of Date)
            Dim Max As Nullable(Of Date)

            Dim cPos As Integer = InStr(Val2, ",")
            If cPos = 0 Then
                result = -1
                Return result
            End If

            If cPos = 2 Then
                Min = Nothing
            Else
                ' Mid is 1-based, so Mid(Val2, 2, cPos - 2) takes the same text as Substring(1,
                ' cPos - 2) in CompareNumeric: the characters between the opening bracket and the
                ' comma.
                Min = CDateWithNull(Mid(Val2, 2, cPos - 2))
            End If

            If Val2.Length - cPos = 1 Then
                Max = Nothing
            Else
                ' Mid starting at cPos + 1 takes the text after the comma, up to but not including
                ' the closing bracket.
                Max = CDateWithNull(Mid(Val2, cPos + 1, Val2.Length - cPos - 1))
            End If

            If Min Is Nothing Then
                If MaxChar = "]" Then
                    If Val1 <= Max Then
                        result = 0
                    Else
                        result = 1
                    End If
                ElseIf MaxChar = ")" Then
                    If Val1 < Max Then
                        result = 0
                    Else
                        result = 1
                    End If
                End If

            ElseIf Max Is Nothing Then
                If MinChar = "[" Then
                    If Val1 >= Min Then
                        result = 0
                    Else
                        result = 1
                    End If
                ElseIf MinChar = "(" Then
                    If Val1 > Min Then
                        result = 0
                    Else
                        result = 1
                    End If
                End If

            Else
                If MinChar = "[" And MaxChar = "]" Then
                    If Val1 >= Min And Val1 <= Max Then
                        result = 0
                    Else
                        result = 1
                    End If
                ElseIf MinChar = "[" And MaxChar = ")" Then
                    If Val1 >= Min And Val1 < Max Then
                        result = 0
                    Else
                        result = 1
                    End If
                ElseIf MinChar = "(" And MaxChar = "]" Then
                    If Val1 > Min And Val1 <= Max Then
                        result = 0
                    Else
                        result = 1
                    End If
                ElseIf MinChar = "(" And MaxChar = ")" Then
                    If Val1 > Min And Val1 < Max Then
                        result = 0
                    Else
                        result = 1
                    End If
                Else
                    result = -1
                End If
            End If

        Catch abex As ABException
            Throw
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)
            Rep.Viga(String.Format("Viga faili '{0}' funktsioonis CompareDate {1} {2}, rida number {3} : {4}", sf.GetFileName, Val1, Val2, sf.GetFileLineNumber(), ex.Message), "E")
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Wraps text in single quotes and doubles any inner quote, the form that UnquoteString
    ''' reverses, so O'Brien becomes 'O''Brien'. Any casing of NULL comes back as NULL, and numbers,
    ''' dates and text starting with {, [ or ( come back unchanged. On an unexpected exception it
    ''' reports and returns an empty string.
    ''' </summary>
    Public Function QuoteString(ByVal InString As String) As String
        Try
            If String.Compare(InString, "NULL", True) = 0 Then
                Return UCase(InString)
            End If

            If IsNumeric(InString) Or IsDate(InString) Or Left(InString, 1) = "{" Or Left(InString, 1) = "[" Or Left(InString, 1) = "(" Then
                Return InString
            End If

            Dim CharString As String

            Dim s1 As String = "'"
            Dim t As String
            Dim l As Integer
            t = InString
            l = t.Length
            ' Walks the string one character at a time, cutting the first character off t on each
            ' pass; an empty input skips the loop and gives ''.
            Do While l > 0
                CharString = Left(t, 1)
                If CharString = "'" Then
                    s1 = s1 & CharString & CharString
                Else
                    s1 = s1 & CharString
                End If
                t = Right(t, l - 1)
                l = t.Length
            Loop

            Return s1 & "'"
        Catch abex As ABException
            Throw
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)
            Rep.Viga(String.Format("Viga faili '{0}' funktsioonis QuoteString {1}, rida number {2} : {3}", sf.GetFileName, InString, sf.GetFileLineNumber(), ex.Message), "E")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Reverses QuoteString: a quote in the first or last position is dropped, a doubled inner
    ''' quote becomes one quote, and other characters are copied. Example: 'O''Brien' gives O'Brien.
    ''' </summary>
    Public Function UnquoteString(ByVal InString As String) As String
        Dim CharString As String
        Dim NewString As String = ""
        Dim l As Integer
        Dim t As String
        Dim QuoteMode As QuoteParseMode
        Dim QuoteCharCount As Integer
        Dim OldLen As Integer

        Try
            OldLen = InString.Length
            t = InString
            QuoteMode = QuoteParseMode.QuoteNormal

            l = t.Length
            Do While l > 0
                CharString = Left(t, 1)
                If CharString = "'" Then
                    ' kas tuleb lugeda ' või on ' märgi otsas
                    If l > 1 And l < OldLen Then
                        ' The first quote of a pair only switches to QuoteChar and is dropped; the
                        ' second quote is kept and brings the count to 2.
                        If QuoteMode = QuoteParseMode.QuoteChar Then
                            ' teine juhtum
                            NewString = NewString + CharString
                            QuoteCharCount += 1
                        Else
                            ' esimene juht
                            QuoteMode = QuoteParseMode.QuoteChar
                            QuoteCharCount = 1
                        End If

                    End If

                Else
                    If QuoteMode = QuoteParseMode.QuoteChar Then
                        ' At the first non-quote after inner quotes, an odd count means an
                        ' unpaired quote, which is reported through Rep.Viga. In that case the
                        ' mode stays QuoteChar, and the character is copied either way.
                        If (QuoteCharCount Mod 2) = 1 Then
                            ' veaolukord
                            Rep.Viga("Parameeter " & InString & " sisaldab üleliigseid ' sümboleid", "E")
                        Else
                            QuoteMode = QuoteParseMode.QuoteNormal
                        End If
                    End If
                    NewString = NewString + CharString
                End If
                t = Right(t, l - 1)
                l = t.Length
            Loop
            Return NewString
        Catch abex As ABException
            Throw
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)
            Rep.Viga(String.Format("Viga faili '{0}' funktsioonis UnQuoteString {1}, rida number {2} : {3}", sf.GetFileName, InString, sf.GetFileLineNumber(), ex.Message), "E")
            ' On an unexpected exception, the text built so far is returned.
            Return NewString
        End Try
    End Function

    ''' <summary>
    ''' Jagab grupi {a,b,...} väärtusteks; kui parameeter ei ole loogelistes sulgudes, siis on tulemuseks üks väärtus
    ''' </summary>
    ''' <param name="ParamString"></param>
    ''' <param name="StringList"></param>
    ''' <returns></returns>
    Public Function ExpandGroup(ByVal ParamString As String, ByRef StringList() As String) As Integer
        ' Count is both the return value and the next index. Each item is added with ReDim
        ' Preserve, so the caller's array ends up with exactly Count elements, whatever its
        ' earlier size. Example: {NULL, [2,5), 7} yields NULL, [2,5) and 7 and returns 3.
        Dim Count As Integer = 0
        Dim t As String

        Try
            ' Vaatame esmalt, kas tegemist gruppi või lihtsalt skaalaparameetriga
            ' eeldus: parameetri puhul ei alusta märgist "{"

            t = ParamString.Trim
            ' An empty or all-blank ParamString fails in Substring here; it is reported in the
            ' Catch and 0 is returned.
            If t.Substring(0, 1) = "{" Then
                ' grupp

                ' kõigepealt võta sulud ära
                t = t.Substring(1, t.Length - 2)

                ' The first and last characters have been removed, assuming the group ends with }.
                ' Commas split items only in Normal mode, and quotes give no protection, so a
                ' comma inside a quoted value still splits it.
                Dim l As Integer = t.Length
                Dim CString As String
                Dim ParamV As String = ""
                Dim GroupL As GroupParseMode = GroupParseMode.Normal

                Do While l > 0
                    CString = t.Substring(0, 1)
                    ' String haaval läbi vaatame
                    If CString = "(" Or CString = "[" Then
                        GroupL = GroupParseMode.SubGroup
                        ParamV = ParamV + CString
                    ElseIf CString = ")" Or CString = "]" Then
                        GroupL = GroupParseMode.Normal
                        ParamV = ParamV + CString
                    ElseIf CString = "," Then
                        If GroupL = GroupParseMode.Normal Then
                            ' uus parameeter
                            Dim ParamV1 As String = ParamV.Trim
                            ' An empty item, as in {1,,2}, is reported but still stored as an
                            ' empty string.
                            If ParamV1.Length = 0 Then
                                Rep.Viga("Ebakorrektne kontrolli parameeter " & ParamString & "'", "E")

                            End If
                            ReDim Preserve StringList(Count)
                            StringList(Count) = UnquoteString(ParamV1)
                            Count += 1
                            ParamV = ""
                        Else
                            ParamV = ParamV + CString
                        End If
                    Else
                        ParamV = ParamV + CString
                    End If
                    t = Right(t, l - 1)
                    l = t.Length
                Loop
                ' viimane väärtus
                Dim ParamV2 As String = ParamV.Trim
                ' The text after the last comma is the final item; a trailing comma leaves it
                ' empty, and it is then reported and stored.
                If ParamV2.Length = 0 Then
                    Rep.Viga("Ebakorrektne kontrolli parameeter '" & ParamString & "'", "E")
                End If
                ReDim Preserve StringList(Count)
                StringList(Count) = UnquoteString(ParamV2)
                Count += 1
            Else
                Dim ParamV As String = t.Trim
                If ParamV.Length = 0 Then
                    Rep.Viga("Ebakorrektne kontrolli parameeter '" & ParamString & "'", "E")

                End If
                ' A plain parameter becomes a one-element array and is unquoted like group items.
                ReDim Preserve StringList(Count)
                StringList(Count) = UnquoteString(ParamV)
                Count = 1
            End If
        Catch abex As ABException
            Throw
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)
            Rep.Viga(String.Format("Viga faili '{0}' funktsioonis QuoteString {1}, rida number {2} : {3}", sf.GetFileName, ParamString, sf.GetFileLineNumber(), ex.Message), "E")
        End Try
        Return Count

    End Function

    ''' <summary>
    ''' Returns the angle at the vertex where pLine1 ends and pLine2 starts, measured from pLine1
    ''' reversed to pLine2. pLine1 is reversed in place to read its backward direction and then
    ''' restored, so the caller's object changes briefly. Example: pLine1 (0,0)-(1,0) reversed
    ''' points at π and pLine2 (1,0)-(1,1) points at π/2, giving π/2, or 90 degrees; a straight
    ''' continuation gives 180.
    ''' </summary>
    Public Function CalcAngleBetweenLines(ByVal pLine1 As ESRI.ArcGIS.Geometry.ILine, ByVal pLine2 As ESRI.ArcGIS.Geometry.ILine,
                                          bAsDegrees As Boolean) As Double
        pLine1.ReverseOrientation()
        Dim Dir1 As Double = pLine1.Angle
        ' ILine.Angle can be negative; adding 2π maps each direction into 0..2π so that the
        ' difference below stays consistent.
        If Dir1 < 0 Then Dir1 = 2 * Math.PI + Dir1
        pLine1.ReverseOrientation()
        Dim Dir2 As Double = pLine2.Angle
        If Dir2 < 0 Then Dir2 = 2 * Math.PI + Dir2

        Dim Direction As Double = Dir1 - Dir2

        If Direction < 0 Then
            Direction = 2 * Math.PI + Direction
        End If
        If bAsDegrees Then
            Direction = Direction * 180.0 / Math.PI

        End If
        ' Folds reflex angles so the result is at most 180, e.g. 270 becomes 90. The test compares
        ' with 180 in the current unit, so with bAsDegrees False a radian value is never folded
        ' and can reach up to 2π.
        If Direction > 180 Then
            Direction = 180 - Direction + 180

        End If
        Return Direction
    End Function




    ''' <summary>
    ''' Matches the value of field FieldIndex in row F against the items of ParamList, such as those
    ''' ExpandGroup produces. Returns 0 on the first matching item and 1 when none match. Returns -1
    ''' for a field type other than numeric, date or string, or after a reported exception.
    ''' </summary>
    Public Function CompareValues(ByVal F As ESRI.ArcGIS.Geodatabase.IRow, ByVal FieldIndex As Integer, ByVal ParamList() As String) As Integer
        Dim SingleParam As String
        Dim i As Integer
        Dim SText As String

        Try
            CompareValues = -1

            For i = 0 To UBound(ParamList)
                SingleParam = ParamList(i)

                ' A NULL parameter matches only a null value, and any other parameter only a
                ' non-null one, so in "{NULL,5}" both null and 5 match.
                If String.Compare(SingleParam, "NULL", True) = 0 Then
                    ' tuleb kontrollida kas null
                    If IsDBNull(F.Value(FieldIndex)) Then
                        Return 0
                    End If
                    Continue For

                Else
                    ' A null value cannot match a non-NULL item, so that item is skipped; a null
                    ' value tested against {5} therefore ends with 1, not -1.
                    If IsDBNull(F.Value(FieldIndex)) Then
                        Continue For
                    End If

                    ' The field type is checked per item, after the NULL test. So on an
                    ' unsupported type, {NULL} still returns 0 for a null value, while any other
                    ' item returns -1 at once.
                    Select Case F.Fields.Field(FieldIndex).Type
                        Case esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeOID
                            ' OID counts as numeric; both single numbers and intervals are handled
                            ' by CompareNumeric.
                            If TestSupport.CompareNumeric(F.Value(FieldIndex), SingleParam) = 0 Then
                                Return 0
                            End If
                        Case esriFieldType.esriFieldTypeDate
                            If TestSupport.CompareDate(F.Value(FieldIndex), SingleParam) = 0 Then
                                Return 0
                            End If
                        Case esriFieldType.esriFieldTypeString
                            ' The item is used as a regular expression anchored at both ends, so
                            ' A.* matches any text starting with A and a plain word must match the
                            ' whole value; regex metacharacters in the item keep their regex
                            ' meaning.
                            If System.Text.RegularExpressions.Regex.Match(F.Value(FieldIndex), "^" + SingleParam + "$").Success Then
                                Return 0
                            End If

                        Case Else
                            CompareValues = -1
                            Exit Function
                    End Select
                End If
            Next
            CompareValues = 1
        Catch abex As ABException
            Throw
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)
            SText = ""
            ' Joins the parameters with commas for the error report.
            For i = 0 To UBound(ParamList)
                If i <> 0 Then SText = SText + ", "
                SText = SText + ParamList(i)
            Next

            Rep.Viga(String.Format("Viga faili '{0}' funktsioonis CompareValues {1}, rida number {2} : {3}", sf.GetFileName, SText, sf.GetFileLineNumber(), ex.Message), "E")
        End Try

    End Function

    ''' <summary>
    ''' Trims the expression and evaluates it with ExpressionEvaluator. Any failure, including an
    ''' ABException, becomes an ArgumentOutOfRangeException with a fixed message, and the original
    ''' exception is not attached.
    ''' </summary>
    Public Function ProcessCommand(command As String) As Double
        Dim value As Double
        Try
            Dim evaluator = New ExpressionEvaluator.ExpressionNode(command.Trim)
            value = evaluator.Evaluate()
        Catch ex As Exception
            Throw New ArgumentOutOfRangeException("Invalid Expression - please use something VB could evaluate")
        End Try
        Return value

    End Function

    ''' <summary>
    ''' Returns 1 if some feature of pFtrCls other than F, found by relation gcond with pGeom, has
    ''' its first or last vertex at the same X and Y as pGeom but a different Z; otherwise 0.
    ''' Coordinates are compared exactly, with no tolerance.
    ''' </summary>
    Public Function PointZNotEqual(pGeom As ESRI.ArcGIS.Geometry.IPoint, gcond As ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum, pFtrCls As ESRI.ArcGIS.Geodatabase.IFeatureClass, F As ESRI.ArcGIS.Geodatabase.IFeature) As Integer
        Dim pSpatialFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass()

        pSpatialFilter.Geometry = pGeom
        pSpatialFilter.SpatialRel = gcond
        ' The geometry field name is fixed to SHAPE, so the filter relies on the feature class
        ' using that field name.
        pSpatialFilter.GeometryField = "SHAPE"

        Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = pFtrCls.Search(pSpatialFilter, False)
        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature = pFeatureCursor.NextFeature()
        Do While Not pFeature Is Nothing
            ' F itself is skipped by OID, so the checked feature is never compared with its own
            ' endpoints.
            If pFeature.OID <> F.OID Then
                ' The shape is read as a point collection and only its start and end vertices are
                ' compared; interior vertices that touch pGeom are ignored.
                Dim pPtColl As ESRI.ArcGIS.Geometry.IPointCollection = pFeature.Shape
                Dim p As ESRI.ArcGIS.Geometry.IPoint

                p = pPtColl.Point(0)
                If p.X = pGeom.X And p.Y = pGeom.Y And p.Z <> pGeom.Z Then
                    Return 1
                End If

                p = pPtColl.Point(pPtColl.PointCount - 1)
                If p.X = pGeom.X And p.Y = pGeom.Y And p.Z <> pGeom.Z Then
                    Return 1
                End If
            End If
            pFeature = pFeatureCursor.NextFeature
        Loop
        Return 0

    End Function

    ''' <summary>
    '''  Leiame geomeetria ruumilise suhte nähtusklassi objektidega, tagastame 1, kui
    ''' leidub vähemalt 1 muu vastav objekt, kui ei leitud, siis 0
    ''' </summary>
    ''' <param name="pGeom">geomeetria, mille järgi otsitakse</param>
    ''' <param name="gcond">ruumiline suhe</param>
    ''' <param name="pFtrCls">nähtusklass, kust otsitakse</param>
    ''' <param name="F">kontrollitav objekt, mis otsingust välja jäetakse</param>
    ''' <param name="selset">valikuhulk, mille seast otsitakse</param>
    ''' <returns></returns>
    Public Function PointToGeomRelation(pGeom As ESRI.ArcGIS.Geometry.IGeometry, gcond As ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum, pFtrCls As ESRI.ArcGIS.Geodatabase.IFeatureClass, F As ESRI.ArcGIS.Geodatabase.IFeature, Optional selset As ESRI.ArcGIS.Geodatabase.ISelectionSet = Nothing) As Integer
        Dim pSpatialFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter
        Dim pFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor = Nothing

        pSpatialFilter = New ESRI.ArcGIS.Geodatabase.SpatialFilterClass()
        pSpatialFilter.Geometry = pGeom
        pSpatialFilter.SpatialRel = gcond
        pSpatialFilter.GeometryField = "SHAPE"
        ' With a selection set, the search is limited to its rows; ISelectionSet.Search returns an
        ' ICursor through its ByRef argument, which is then used as a feature cursor.
        If selset Is Nothing Then
            pFeatureCursor = pFtrCls.Search(pSpatialFilter, False)
        Else
            selset.Search(pSpatialFilter, False, pCursor)
            pFeatureCursor = pCursor
        End If

        pFeature = pFeatureCursor.NextFeature
        Do While Not pFeature Is Nothing
            ' The loop stops at the first found feature that is not F, so one such feature is
            ' enough for 1.
            If pFeature.OID <> F.OID Then
                Return 1
            End If
            pFeature = pFeatureCursor.NextFeature
        Loop
        Return 0
    End Function

    ''' <summary>
    ''' Returns the vertex shared by two lines, taken from Line1: its FromPoint if that matches
    ''' either end of Line2 by X and Y, otherwise its ToPoint. When no ends match, Line1's ToPoint
    ''' is still returned. Example: (0,0)-(1,0) and (1,0)-(1,1) give (1,0).
    ''' </summary>
    Public Function PointFromAngle(Line1 As ESRI.ArcGIS.Geometry.ILine, Line2 As ESRI.ArcGIS.Geometry.ILine) As ESRI.ArcGIS.Geometry.IPoint
        Dim result As ESRI.ArcGIS.Geometry.IPoint = New ESRI.ArcGIS.Geometry.PointClass

        If (Line1.FromPoint.X = Line2.FromPoint.X AndAlso Line1.FromPoint.Y = Line2.FromPoint.Y) Or (Line1.FromPoint.X = Line2.ToPoint.X AndAlso Line1.FromPoint.Y = Line2.ToPoint.Y) Then
            result.PutCoords(Line1.FromPoint.X, Line1.FromPoint.Y)
            ' Only X and Y decide the match; Z is copied from Line1 even if the matching end of
            ' Line2 has a different height.
            result.Z = Line1.FromPoint.Z
        ElseIf (Line1.ToPoint.X = Line2.FromPoint.X AndAlso Line1.ToPoint.Y = Line2.FromPoint.Y) Or (Line1.ToPoint.X = Line2.ToPoint.X AndAlso Line1.ToPoint.Y = Line2.ToPoint.Y) Then
            result.PutCoords(Line1.ToPoint.X, Line1.ToPoint.Y)
            result.Z = Line1.ToPoint.Z
        Else
            result.PutCoords(Line1.ToPoint.X, Line1.ToPoint.Y)
            result.Z = Line1.ToPoint.Z
        End If
        Return result

    End Function

    ''' <summary>
    ''' Reports an exception raised while processing field FieldIndex of row R. The report names the
    ''' dataset, field and object ID, plus the method, file and line from the last frame of the
    ''' exception's stack trace. R.Table is used as an IDataset to get its name.
    ''' </summary>
    Public Sub ReportError(ByVal Ex As Exception, R As ESRI.ArcGIS.Geodatabase.IRow, ByVal FieldIndex As Integer)
        Dim st As New StackTrace(Ex, True)
        Dim ds As ESRI.ArcGIS.Geodatabase.IDataset = R.Table
        Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)

        Dim s1 As String = String.Format("{0}/{1} ID: {2}", ds.Name, R.Fields.Field(FieldIndex).Name, R.OID)
        Rep.Viga(String.Format("Viga objekti {0} töötlemisel faili '{1}' funktsioonis {2}, rida number {3} : {4}",
                            s1, sf.GetFileName, sf.GetMethod, sf.GetFileLineNumber, Ex.Message), "E")
    End Sub

    ''' <summary>
    ''' Koostab etteantud töökataloogis asuvatest tabelitest(table) ja klassidest(featureclass) nimekirja,
    ''' mida hiljem kasutatakse selleks, et kontroll saaks kindlaks teha, kas tabeliga, mida ta kasutab, on
    ''' kogu kihistruktuur loodud. 
    ''' </summary>
    ''' <param name="ws"> töökataloog, kust otsitakse tabelid</param>
    ''' <returns> nimekiri tabelitest ja nähtusklassidest </returns>
    Public Function GetNamesInWS(ws As ESRI.ArcGIS.Geodatabase.IWorkspace) As List(Of String)
        Dim tnames As New List(Of String)
        Dim ed As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
        Dim d1 As ESRI.ArcGIS.Geodatabase.IDatasetName

        ' Lists datasets of every type but keeps only feature classes and tables. Feature datasets
        ' are opened one level down so their members are listed too, while the feature dataset
        ' name itself is not added. Names are lowercased, so lookups in this list must use
        ' lowercase.
        ed = ws.DatasetNames(esriDatasetType.esriDTAny)
        ' A workspace that returns no enumerator gives an empty list.
        If ed Is Nothing Then
            Return tnames
        End If
        ed.Reset()
        d1 = ed.Next()
        Do While Not d1 Is Nothing
            If TypeOf d1 Is ESRI.ArcGIS.Geodatabase.IFeatureDatasetName Then
                Dim ed1 As ESRI.ArcGIS.Geodatabase.IEnumDatasetName
                Dim d2 As ESRI.ArcGIS.Geodatabase.IDatasetName
                ed1 = d1.SubsetNames
                If Not ed1 Is Nothing Then
                    ed1.Reset()
                    d2 = ed1.Next
                    Do While Not d2 Is Nothing
                        If d2.Type = esriDatasetType.esriDTFeatureClass Or d2.Type = esriDatasetType.esriDTTable Then
                            tnames.Add(d2.Name.ToLower)
                        End If
                        d2 = ed1.Next()
                    Loop
                End If
            Else
                If d1.Type = esriDatasetType.esriDTFeatureClass Or d1.Type = esriDatasetType.esriDTTable Then
                    tnames.Add(d1.Name.ToLower)
                End If
            End If
            d1 = ed.Next()
        Loop
        Return tnames
    End Function

    ''' <summary>
    ''' Loads the non-null values of column vali from a table in the workspace of row R as integers
    ''' and stores them in intable under table &amp; "_" &amp; vali. The key uses the table argument
    ''' as given, even when a different layer name is resolved below.
    ''' </summary>
    Public Sub FillInTableDict(vali As String, table As String, R As ESRI.ArcGIS.Geodatabase.IRow)
        Dim sname As String
        Dim ws As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim cursor As ESRI.ArcGIS.Geodatabase.ICursor
        Dim r2 As ESRI.ArcGIS.Geodatabase.IRow
        Dim ilist As New List(Of Integer)

        Try
            If Not fcnames.Contains(table) Then
                ' A name not in fcnames is reduced with GetPurifiedETAKName, then replaced by an
                ' fcnames entry ending in _name or .name; with several such entries, the last one
                ' wins. Example: x_y_road reduces to road, and an entry pre_road is chosen. If
                ' nothing matches, the reduced lowercase name is used.
                sname = GetPurifiedETAKName(table).ToLower
                For Each fcname As String In fcnames
                    If fcname.EndsWith(sname.ToLower) Then
                        If fcname <> sname.ToLower Then
                            If fcname.Substring(fcname.Length - sname.Length - 1).ToUpper = "_" + sname.ToUpper Or fcname.Substring(fcname.Length - sname.Length - 1).ToUpper = "." + sname.ToUpper Then
                                sname = fcname
                            End If

                        End If
                    End If
                Next
            Else
                sname = table
            End If
            ws = CType(R.Table, ESRI.ArcGIS.Geodatabase.IDataset).Workspace
            Dim wext As ESRI.ArcGIS.Geodatabase.IWorkspace2 = ws

            ' A name that is neither a table nor a feature class is reported through Rep.Viga
            ' before OpenTable is attempted.
            If Not wext.NameExists(esriDatasetType.esriDTTable, sname) And Not wext.NameExists(esriDatasetType.esriDTFeatureClass, sname) Then
                Rep.Viga(String.Format("Nähtusklassi/tabelit '{0}' ei eksisteeri andmebaasis {1}!", sname, ws.PathName), "E")
            End If
            cursor = CType(ws, ESRI.ArcGIS.Geodatabase.IFeatureWorkspace).OpenTable(sname).Search(Nothing, False)
            r2 = cursor.NextRow
            Do While Not r2 Is Nothing
                ' FindField is looked up again for each row, and CInt rounds fractional values to
                ' whole numbers.
                If Not IsDBNull(r2.Value(r2.Fields.FindField(vali))) Then
                    ilist.Add(CInt(r2.Value(r2.Fields.FindField(vali))))
                End If
                r2 = cursor.NextRow
            Loop
            intable.Add(table & "_" & vali, ilist)
        Catch abex As ABException
            Throw
        Catch ex As Exception
            Dim st As New StackTrace(ex, True)
            Dim sf As StackFrame = st.GetFrame(st.FrameCount - 1)
            Rep.Viga(String.Format("Viga failis '{0}', funktsioonis {1}, rida number {2} : {3}", sf.GetFileName, sf.GetMethod, sf.GetFileLineNumber, ex.Message), "E")
        End Try


    End Sub


    ''' <summary>
    ''' kuna etak kihunimed teevad erandeid nimedega asjade puhul, siis tuleb teha algkujule
    ''' </summary>
    ''' <param name="n">ETAK kihi või tabeli nimi</param>
    Public Function GetPurifiedETAKName(n As String) As String
        ' Strips prefixes from a layer name. Names ending in _p, _a, _j or _ka, in any case, keep
        ' their last two underscore parts; other names with underscores keep only the last part;
        ' anything up to the last dot is then removed. Examples: db.pre_road_a gives road_a,
        ' db.pre_road gives road, db.road gives road.
        Dim names As String()
        Dim result As String
        If n.EndsWith("_p", StringComparison.CurrentCultureIgnoreCase) Or n.EndsWith("_a", StringComparison.CurrentCultureIgnoreCase) Or
            n.EndsWith("_j", StringComparison.CurrentCultureIgnoreCase) Or n.EndsWith("_ka", StringComparison.CurrentCultureIgnoreCase) Then
            names = n.Split("_"c)
            result = names(names.Length - 2) & "_" & names(names.Length - 1)
        ElseIf n.Contains("_") Then
            names = n.Split("_"c)
            result = names(names.Length - 1)
        Else
            result = n
        End If
        If result.Contains(".") Then
            names = result.Split("."c)
            result = names(names.Length - 1)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Replaces field names of row R with their numeric values, then evaluates the result with
    ''' ExpressionEvaluator. Tokens are split at * / \ + - ^ %; a token that parses as an
    ''' invariant-culture number is kept, and any other is looked up as a field name. The word
    ''' geomeetria, in any case, stands for the geometry field. Returns NaN as soon as a field value
    ''' is not numeric. Example: LEN*2 with LEN = 12.5 becomes 12.5*2, which gives 25.
    ''' </summary>
    Public Function EvaluateExpressionString(ExpStr As String, R As ESRI.ArcGIS.Geodatabase.IRow) As Double
        ' Evaluaatori defineerimine
        Dim MathExpChars() As Char = {"*"c, "/"c, "\"c, "+"c, "-"c, "^"c, "%"c}
        Dim i As Integer
        Dim SingleParam As String
        Dim gMathExp As String
        Dim MathExpression As String
        Dim GeomFldName As String
        gMathExp = ""
        MathExpression = ""
        ' Only a feature class has a geometry field; for a plain table GeomFldName stays Nothing,
        ' and a geomeetria token is reported.
        If TypeOf R.Table Is ESRI.ArcGIS.Geodatabase.IFeatureClass Then
            GeomFldName = FindGeomFieldName(CType(R.Table, ESRI.ArcGIS.Geodatabase.IFeatureClass))
        Else
            GeomFldName = Nothing
        End If

        For i = 0 To ExpStr.Length - 1
            If Array.IndexOf(MathExpChars, ExpStr(i)) < 0 Then
                ' & ends a field-name token without adding an operator, and the field's text is
                ' appended as CStr gives it, so A&B with A = 3 and B = 5 produces the text 35.
                If ExpStr(i) = "&" Then
                    If gMathExp.ToLower = "geomeetria" Then
                        If GeomFldName Is Nothing Then
                            Rep.Viga($"Tabelitel puudub ruumikuju. Ei saa arvutada avaldist '{ExpStr}'!", "E")
                        Else
                            gMathExp = GeomFldName
                        End If
                    End If
                    If IsNumeric(R.Value(R.Table.Fields.FindField(gMathExp))) Then
                        MathExpression = MathExpression + CStr(R.Value(R.Table.Fields.FindField(gMathExp)))
                        gMathExp = ""
                        Continue For
                    Else
                        Return Double.NaN
                    End If

                Else
                    gMathExp = gMathExp + ExpStr(i)
                End If
            Else
                Dim result As Double
                ' esmalt kontrollime, kas oli just number
                If Double.TryParse(gMathExp, NumberStyles.Any, CultureInfo.InvariantCulture, result) Then
                    ' kõigepealt parandame stringi
                    MathExpression = MathExpression + gMathExp + ExpStr(i)
                    gMathExp = ""
                    Continue For
                Else
                    If gMathExp.ToLower = "geomeetria" Then
                        If GeomFldName Is Nothing Then
                            Rep.Viga($"Tabelitel puudub ruumikuju. Ei saa arvutada avaldist '{ExpStr}'!", "E")
                        Else
                            gMathExp = GeomFldName
                        End If
                    End If

                    ' CStr formats with the current culture, so the value is parsed back with that
                    ' culture and rewritten with the invariant one, giving the evaluator a dot as
                    ' decimal separator whatever the locale.
                    SingleParam = CStr(R.Value(R.Table.Fields.FindField(gMathExp)))

                    If Double.TryParse(SingleParam, NumberStyles.Any, CultureInfo.CurrentCulture, result) Then
                        MathExpression = MathExpression & result.ToString(CultureInfo.InvariantCulture) & ExpStr(i)
                        gMathExp = ""
                        Continue For
                    Else
                        Return Double.NaN
                    End If
                End If
            End If
        Next

        ' The token after the last operator is handled the same way, but no operator is appended.
        Dim result1 As Double
        ' esmalt kontrollime, kas oli just number
        If Double.TryParse(gMathExp, NumberStyles.Any, CultureInfo.InvariantCulture, result1) Then
            ' kõigepealt parandame stringi
            MathExpression = MathExpression + gMathExp
        Else
            If gMathExp.ToLower = "geomeetria" Then
                If GeomFldName Is Nothing Then
                    Rep.Viga($"Tabelitel puudub ruumikuju. Ei saa arvutada avaldist '{ExpStr}'!", "E")
                Else
                    gMathExp = GeomFldName
                End If
            End If
            SingleParam = CStr(R.Value(R.Table.Fields.FindField(gMathExp)))

            If Double.TryParse(SingleParam, NumberStyles.Any, CultureInfo.CurrentCulture, result1) Then
                MathExpression = MathExpression & result1.ToString(CultureInfo.InvariantCulture)
            Else
                Return Double.NaN
            End If
        End If
        ' The rebuilt text is trimmed and evaluated; errors from the evaluator are not caught
        ' here.
        Dim ExpEvaluator = New ExpressionEvaluator.ExpressionNode(MathExpression.Trim)

        Return ExpEvaluator.Evaluate()
    End Function




End Module
