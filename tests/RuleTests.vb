Imports abkontroll.ExpressionEvaluator

''' <summary>The value rules the checks and the parameter reader rest on.</summary>
Public Class RuleTests
    Inherits TestBase

    <Fact>
    Public Sub CompareNumericPlainAndIntervals()
        ' Each case is (value, spec, expected): 0 means a match, 1 a miss, -1 a spec that is
        ' neither a number nor an interval. "[" and "]" include the bound, "(" and ")" exclude it,
        ' and an empty side is unbounded.
        For Each c In {(5.0, "5", 0), (5.0, "6", 1), (-2.5, "-2.5", 0),
                       (2.0, "[2,5]", 0), (5.0, "[2,5]", 0), (5.1, "[2,5]", 1), (2.0, "[2,5)", 0), (5.0, "[2,5)", 1),
                       (2.0, "(2,5]", 1), (5.0, "(2,5]", 0), (2.0, "(2,5)", 1), (3.0, "(2,5)", 0),
                       (5.0, "(,5]", 0), (5.0, "(,5)", 1), (2.0, "[2,)", 0), (2.0, "(2,)", 1), (-9.0, "[,-8.5)", 0),
                       (5.0, "x", -1), (5.0, "+5", -1), (5.0, "<2,5>", -1), (5.0, "(,5>", -1), (5.0, "<2,)", -1)}
            Assert.True(c.Item3 = TestSupport.CompareNumeric(c.Item1, c.Item2), c.Item2)
        Next
        ' An empty spec, or an interval with a bound that is not a number, throws instead of
        ' returning -1.
        Assert.Throws(Of ABException)(Function() TestSupport.CompareNumeric(1, ""))
        Assert.Throws(Of ABException)(Function() TestSupport.CompareNumeric(1, "[a,5]"))
    End Sub

    <Fact>
    Public Sub CompareDatePlainAndIntervals()
        Dim d = New Date(2020, 1, 2)
        ' The same rules apply to dates written as yyyy-MM-dd.
        For Each c In {("2020-01-02", 0), ("2020-01-03", 1), ("[2020-01-01,2020-01-02]", 0), ("[2020-01-01,2020-01-02)", 1),
                       ("(2020-01-02,2020-01-05]", 1), ("(2020-01-01,2020-01-03)", 0), ("[2020-01-02,)", 0), ("(2020-01-02,)", 1),
                       ("(,2020-01-03)", 0), ("(,2020-01-02)", 1), ("x", -1), ("<2020-01-01,>", -1)}
            Assert.True(c.Item2 = TestSupport.CompareDate(d, c.Item1), c.Item1)
        Next
        ' The bare time "0:00:00" stands for the zero date 1899-12-30.
        Assert.Equal(0, TestSupport.CompareDate(New Date(1899, 12, 30), "0:00:00"))
        Assert.Throws(Of ABException)(Function() TestSupport.CompareDate(d, "[x,2020-01-01]"))
    End Sub

    <Fact>
    Public Sub QuoteAndUnquoteString()
        ' "null" becomes NULL. Numbers, dates, groups, intervals and "(x" are left bare; other
        ' text is quoted with inner quotes doubled, so the empty string becomes ''.
        Assert.Equal({"NULL", "12", "2020-01-02", "{a,b}", "[1,2)", "(x", "'a''b'", "''"},
                     {"null", "12", "2020-01-02", "{a,b}", "[1,2)", "(x", "a'b", ""}.Select(AddressOf TestSupport.QuoteString))
        ' The outer quotes are removed and doubled quotes are halved; unquoted text is returned as
        ' it is. A single quote inside quoted text throws.
        Assert.Equal({"a'b", "a", "abc"}, {"'a''b'", "'a'", "abc"}.Select(AddressOf TestSupport.UnquoteString))
        Assert.Throws(Of ABException)(Function() TestSupport.UnquoteString("'a'b'"))
    End Sub

    <Fact>
    Public Sub ExpandGroupSplitsOnlyGroups()
        Dim v As String() = Nothing
        ' Returns the item count and fills v. Braces split at commas outside intervals and quotes,
        ' items are trimmed, and quoted items are unquoted.
        Assert.Equal(3, TestSupport.ExpandGroup(" {a, [1,2) ,'x''y'}", v))
        Assert.Equal({"a", "[1,2)", "x'y"}, v)
        ' A quoted comma is not a separator, so the quoted text stays one item.
        Assert.Equal(1, TestSupport.ExpandGroup(" 'a,b' ", v))
        Assert.Equal({"a,b"}, v)
        ' An empty item, or input that is only blank, throws.
        Assert.Throws(Of ABException)(Function() TestSupport.ExpandGroup("{a,,b}", v))
        Assert.Throws(Of ABException)(Function() TestSupport.ExpandGroup(" ", v))
    End Sub

    <Fact>
    Public Sub TrimCompleteRemovesControlCharacters()
        Dim c As New Config
        ' Tabs, NUL, CR and LF are trimmed from both ends along with spaces; the inner space is
        ' kept.
        Assert.Equal({"a b", "", "", "x"}, {vbTab & " a b" & vbNullChar & "   ", "", vbCrLf & " ", "x"}.Select(AddressOf c.TrimComplete))
    End Sub

    <Fact>
    Public Sub PurifiedETAKName()
        ' A "db." prefix is removed and leading "_" segments are dropped, as in these pairs; a
        ' name without "_" is kept whole.
        Assert.Equal({"hoone_ka", "c", "kiht_p", "KIHT_A", "y_J", "plain", "plain"},
                     {"x_hoone_ka", "a_b_c", "db.kiht_p", "X_KIHT_A", "x_y_J", "plain", "db.plain"}.Select(AddressOf TestSupport.GetPurifiedETAKName))
    End Sub

    <Fact>
    Public Sub ExpressionFollowsVBPrecedence()
        ' VB precedence: ^ binds above unary minus (-2^2 = -4), and ^ runs left to right (2^3^2 =
        ' 64). Integer division rounds its operands first (7.5\2 = 8\2 = 4) and binds below *, so
        ' 8\2*2 = 8\4 = 2. % binds below \, so 9%5\2 = 9%2 = 1.
        For Each c In {("2+3*4", 14.0), ("-2^2", -4.0), ("2^3^2", 64.0), ("2^-1", 0.5), ("7\2", 3.0), ("7.5\2", 4.0), ("8\2*2", 2.0),
                       ("7.5%2", 1.5), ("9%5\2", 1.0), ("1+7%4", 4.0), ("10-4-3", 3.0), ("(2+3)*4", 20.0), ("1.5E+3/3", 500.0)}
            Assert.True(c.Item2 = New ExpressionNode(c.Item1).Evaluate(), c.Item1)
        Next
        ' Malformed text throws FormatException in the constructor.
        For Each Bad In {"2+", "(1", "1 2", "a", ""}
            Assert.Throws(Of FormatException)(Function() New ExpressionNode(Bad))
        Next
        ' ProcessCommand tolerates surrounding spaces, but bad input surfaces as
        ' ArgumentOutOfRangeException.
        Assert.Equal(6.0, TestSupport.ProcessCommand(" 2 * 3 "))
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() TestSupport.ProcessCommand("2+"))
    End Sub
End Class
