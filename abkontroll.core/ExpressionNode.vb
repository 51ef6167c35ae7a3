Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace ExpressionEvaluator

    ''' <summary>
    ''' Arvavaldise puu sõlm: arv või tehe ühe või kahe alamsõlmega. Arvutab Double'itega nagu VB:
    ''' tehete järjekord ^ > unaarne - > * / > \ > % (Mod) > + -, kümnenderaldaja on punkt.
    ''' </summary>
    Public Class ExpressionNode
        ' Op is Nothing for a number; a unary operator has no RightNode.
        Private Op As String
        Private Value As Double
        Private LeftNode, RightNode As ExpressionNode

        ' Binary operator levels from the lowest precedence up.
        Private Shared ReadOnly Levels As String() = {"+-", "%", "\", "*/"}

        ''' <summary> Parses the expression; throws FormatException if it can't be evaluated. </summary>
        Public Sub New(expression As String)
            ' Tokens: numbers (12, 12.5, .5, 1E-05, 1.5E+3) and single non-blank characters.
            Dim t = (From m As Match In Regex.Matches(If(expression, ""), "[0-9]*\.?[0-9]+(?:[eE][-+]?[0-9]+)?|\S") Select m.Value).ToList()
            Dim i = 0
            Dim root = ParseBinary(0, t, i)
            If i < t.Count Then Throw New FormatException("Unexpected '" & t(i) & "' in expression '" & expression & "'")
            Op = root.Op : Value = root.Value : LeftNode = root.LeftNode : RightNode = root.RightNode
        End Sub

        Private Sub New(op As String, l As ExpressionNode, r As ExpressionNode)
            Me.Op = op : LeftNode = l : RightNode = r
        End Sub

        ''' <summary> Computes the value of the tree. </summary>
        Public Function Evaluate() As Double
            If Op Is Nothing Then Return Value
            Dim a = LeftNode.Evaluate()
            If RightNode Is Nothing Then Return If(Op = "-", -a, a)
            Dim b = RightNode.Evaluate()
            Select Case Op
                Case "^" : Return a ^ b
                Case "*" : Return a * b
                Case "/" : Return a / b
                Case "\" : Return CLng(a) \ CLng(b)
                Case "%" : Return a Mod b
                Case "+" : Return a + b
                Case Else : Return a - b
            End Select
        End Function

        Private Shared Function Peek(t As List(Of String), i As Integer) As String
            Return If(i < t.Count, t(i), Nothing)
        End Function

        ''' <summary> Left-associative binary operators of Levels(level) and above. </summary>
        Private Shared Function ParseBinary(level As Integer, t As List(Of String), ByRef i As Integer) As ExpressionNode
            If level = Levels.Length Then Return ParseUnary(t, i)
            Dim node = ParseBinary(level + 1, t, i)
            While i < t.Count AndAlso Levels(level).Contains(t(i))
                Dim op = t(i)
                i += 1
                node = New ExpressionNode(op, node, ParseBinary(level + 1, t, i))
            End While
            Return node
        End Function

        ''' <summary> Unary minus/plus, lower than ^: -2^2 = -4. </summary>
        Private Shared Function ParseUnary(t As List(Of String), ByRef i As Integer) As ExpressionNode
            Dim op = Peek(t, i)
            If op = "-" OrElse op = "+" Then
                i += 1
                Return New ExpressionNode(op, ParseUnary(t, i), Nothing)
            End If
            Return ParsePower(t, i)
        End Function

        ''' <summary> Left-associative ^; as in VB the exponent may carry a sign (2^-1 = 0.5). </summary>
        Private Shared Function ParsePower(t As List(Of String), ByRef i As Integer) As ExpressionNode
            Dim node = ParsePrimary(t, i)
            While Peek(t, i) = "^"
                i += 1
                Dim sign = Peek(t, i)
                node = New ExpressionNode("^", node, If(sign = "-" OrElse sign = "+", ParseUnary(t, i), ParsePrimary(t, i)))
            End While
            Return node
        End Function

        ''' <summary> A number or a parenthesised expression. </summary>
        Private Shared Function ParsePrimary(t As List(Of String), ByRef i As Integer) As ExpressionNode
            Dim tok = Peek(t, i)
            Dim v As Double
            i += 1
            If tok = "(" Then
                Dim node = ParseBinary(0, t, i)
                If Peek(t, i) <> ")" Then Throw New FormatException("Missing ')' in expression")
                i += 1
                Return node
            End If
            If tok Is Nothing Then Throw New FormatException("Expression ends where a number was expected")
            If Not Double.TryParse(tok, NumberStyles.Float, CultureInfo.InvariantCulture, v) Then Throw New FormatException("Unexpected '" & tok & "' where a number was expected")
            Return New ExpressionNode(Nothing, Nothing, Nothing) With {.Value = v}
        End Function
    End Class
End Namespace
