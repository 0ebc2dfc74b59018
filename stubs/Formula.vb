' Stand-in for the Crystal Reports run time (CRAXDRT): evaluates record selection formulas.
Option Compare Text
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Imports System.Globalization
Imports Microsoft.VisualBasic

Namespace CRAXDRT

    ''' <summary>Fields, parameters, literals, [arrays], comparisons, IN, NOT, AND, OR; // starts a comment.</summary>
    Friend Module Formula

        Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

        Private Class Token
            Public Kind As String   ' "value", "field", "param", "sym" or "end"
            Public Text As String   ' source text; the name for fields and parameters; lower case for symbols
            Public Value As Object  ' the literal value for "value"
        End Class

        ''' <summary>An empty formula selects every record. Malformed formulas raise error vbObjectError + 32339.</summary>
        Friend Function Evaluate(ByVal Text As String, ByVal GetField As Func(Of String, Object), ByVal GetParam As Func(Of String, Object)) As Boolean
            Dim p As New Parser With {.Tokens = Tokenize(Text), .GetField = GetField, .GetParam = GetParam}
            If p.Tokens.Count = 1 Then Return True
            Dim v As Object = p.OrExpr()
            If p.Peek().Kind <> "end" Then Fail("unexpected " & Describe(p.Peek()))
            Return ToBool(v)
        End Function

        Private Sub Fail(ByVal Detail As String)
            Err.Raise(vbObjectError + 32339, "CRAXDRT", "Error in formula: " & Detail)
        End Sub

        Private Function Describe(ByVal t As Token) As String
            Select Case t.Kind
                Case "end" : Return "end of formula"
                Case "field" : Return "{" & t.Text & "}"
                Case "param" : Return "{?" & t.Text & "}"
                Case Else : Return "'" & t.Text & "'"
            End Select
        End Function

        Private Sub Add(ByVal List As List(Of Token), ByVal Kind As String, ByVal Text As String, Optional ByVal Value As Object = Nothing)
            List.Add(New Token With {.Kind = Kind, .Text = Text, .Value = Value})
        End Sub

        Private Function Tokenize(ByVal Text As String) As List(Of Token)
            Dim list As New List(Of Token)
            Dim s As String = If(Text, "")
            Dim i As Integer = 0
            Do While i < s.Length
                Dim c As Char = s(i)
                Dim j As Integer = i + 1
                If Char.IsWhiteSpace(c) Then
                    ' skip
                ElseIf c = "/"c AndAlso j < s.Length AndAlso s(j) = "/"c Then
                    j = s.IndexOfAny(New Char() {ChrW(13), ChrW(10)}, i)
                    If j < 0 Then j = s.Length
                ElseIf c = "{"c Then
                    j = s.IndexOf("}"c, i)
                    If j < 0 Then Fail("missing '}'")
                    Dim name As String = s.Substring(i + 1, j - i - 1).Trim()
                    If name.TrimStart("?"c).Trim().Length = 0 Then Fail("missing name in {" & name & "}")
                    If name.StartsWith("?") Then Add(list, "param", name.Substring(1).Trim()) Else Add(list, "field", name)
                    j += 1
                ElseIf c = """"c OrElse c = "'"c Then
                    ' A doubled quote inside the string stands for one quote.
                    Dim sb As New System.Text.StringBuilder
                    Do
                        If j >= s.Length Then Fail("missing closing quote")
                        If s(j) = c AndAlso (j + 1 >= s.Length OrElse s(j + 1) <> c) Then Exit Do
                        sb.Append(s(j))
                        j += If(s(j) = c, 2, 1)
                    Loop
                    j += 1
                    Add(list, "value", s.Substring(i, j - i), sb.ToString())
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso j < s.Length AndAlso Char.IsDigit(s(j))) Then
                    Do While j < s.Length AndAlso (Char.IsDigit(s(j)) OrElse s(j) = "."c)
                        j += 1
                    Loop
                    Dim d As Decimal
                    If Not Decimal.TryParse(s.Substring(i, j - i), NumberStyles.AllowDecimalPoint, Inv, d) Then Fail("bad number '" & s.Substring(i, j - i) & "'")
                    Add(list, "value", s.Substring(i, j - i), d)
                ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                    Do While j < s.Length AndAlso (Char.IsLetterOrDigit(s(j)) OrElse s(j) = "_"c)
                        j += 1
                    Loop
                    Dim word As String = s.Substring(i, j - i).ToLowerInvariant()
                    Select Case word
                        Case "true", "false" : Add(list, "value", word, word = "true")
                        Case "and", "or", "not", "in" : Add(list, "sym", word)
                        ' Any other word raises the formula error here, including Crystal's
                        ' built-in functions such as IsNull and ToText and its keyword operators
                        ' such as Xor, Like, StartsWith and To, all of which Crystal formulas
                        ' accept.
                        Case Else : Fail("unknown word '" & s.Substring(i, j - i) & "'")
                    End Select
                ElseIf j < s.Length AndAlso (s.Substring(i, 2) = "<=" OrElse s.Substring(i, 2) = ">=" OrElse s.Substring(i, 2) = "<>") Then
                    Add(list, "sym", s.Substring(i, 2))
                    j += 1
                ElseIf "=<>()[],".IndexOf(c) >= 0 Then
                    Add(list, "sym", c.ToString())
                Else
                    ' Arithmetic and string operators such as +, -, * and & stop here with the
                    ' formula error, whereas Crystal formulas allow them.
                    Fail("unexpected character '" & c & "'")
                End If
                i = j
            Loop
            Add(list, "end", "")
            Return list
        End Function

        ''' <summary>Recursive descent over the tokens, evaluating as it goes.</summary>
        Private Class Parser
            Public Tokens As List(Of Token)
            Public Pos As Integer
            Public GetField, GetParam As Func(Of String, Object)

            Public Function Peek() As Token
                Return Tokens(Pos)
            End Function

            Private Function Accept(ByVal Sym As String) As Boolean
                If Peek().Kind <> "sym" OrElse Peek().Text <> Sym Then Return False
                Pos += 1 : Return True
            End Function

            Private Sub Expect(ByVal Sym As String)
                If Not Accept(Sym) Then Fail("expected '" & Sym & "' but found " & Describe(Peek()))
            End Sub

            Public Function OrExpr() As Object
                Dim v As Object = AndExpr()
                Do While Accept("or")
                    v = ToBool(v) Or ToBool(AndExpr())  ' no short circuit: the rest is still parsed
                Loop
                Return v
            End Function

            Private Function AndExpr() As Object
                Dim v As Object = NotExpr()
                Do While Accept("and")
                    v = ToBool(v) And ToBool(NotExpr())
                Loop
                Return v
            End Function

            Private Function NotExpr() As Object
                If Accept("not") Then Return Not ToBool(NotExpr())
                Return Comparison()
            End Function

            Private Function Comparison() As Object
                Dim a As Object = Primary()
                Dim t As Token = Peek()
                If t.Kind <> "sym" Then Return a
                Select Case t.Text
                    Case "=", "<>", "<", ">", "<=", ">="
                        Pos += 1
                        Return Compare(a, Primary(), t.Text)
                    Case "in"
                        Pos += 1
                        Dim b As Object = Primary()
                        If Not TypeOf b Is Object() Then Return Compare(a, b, "=")
                        For Each item As Object In DirectCast(b, Object())
                            If Compare(a, item, "=") Then Return True
                        Next
                        Return False
                End Select
                Return a
            End Function

            Private Function Primary() As Object
                Dim t As Token = Peek()
                If t.Kind = "end" Then Fail("unexpected end of formula")
                Pos += 1
                Select Case t.Kind
                    Case "value" : Return t.Value
                    Case "field" : Return GetField(t.Text)
                    Case "param" : Return GetParam(t.Text)
                End Select
                If t.Text = "(" Then
                    Dim v As Object = OrExpr()
                    Expect(")") : Return v
                ElseIf t.Text = "[" Then
                    Dim items As New List(Of Object)
                    Do Until Accept("]")
                        If items.Count > 0 Then Expect(",")
                        items.Add(Primary())
                    Loop
                    Return items.ToArray()
                End If
                Fail("unexpected " & Describe(t))
                Return Nothing
            End Function
        End Class

        ''' <summary>A bare value as a condition: null is False, otherwise as CBool (strings: true/false or a number).</summary>
        Private Function ToBool(ByVal v As Object) As Boolean
            Dim x As Boolean
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return False
            If TypeOf v Is Object() Then Fail("an array cannot be used as a condition")
            If Not TryBool(v, x) Then Fail("'" & Convert.ToString(v, Inv) & "' is not a condition")
            Return x
        End Function

        ''' <summary>False whenever either side is null, for every operator including &lt;&gt;.</summary>
        Private Function Compare(ByVal a As Object, ByVal b As Object, ByVal Op As String) As Boolean
            If a Is Nothing OrElse b Is Nothing OrElse TypeOf a Is DBNull OrElse TypeOf b Is DBNull Then Return False
            If TypeOf a Is Object() OrElse TypeOf b Is Object() Then Fail("an array can only follow IN")
            Dim c As Integer = CompareValues(a, b)
            Select Case Op
                Case "=" : Return c = 0
                Case "<>" : Return c <> 0
                Case "<" : Return c < 0
                Case ">" : Return c > 0
                Case "<=" : Return c <= 0
                Case Else : Return c >= 0
            End Select
        End Function

        ''' <summary>Booleans, then dates, then numbers; anything that does not convert compares as ordinal strings.</summary>
        Private Function CompareValues(ByVal a As Object, ByVal b As Object) As Integer
            Dim ta As TypeCode = Type.GetTypeCode(a.GetType())
            Dim tb As TypeCode = Type.GetTypeCode(b.GetType())
            If ta = TypeCode.Boolean OrElse tb = TypeCode.Boolean Then
                Dim x, y As Boolean
                If TryBool(a, x) AndAlso TryBool(b, y) Then Return x.CompareTo(y)
            ElseIf ta = TypeCode.DateTime OrElse tb = TypeCode.DateTime Then
                Dim x, y As DateTime
                If TryDate(a, x) AndAlso TryDate(b, y) Then Return x.CompareTo(y)
            ElseIf IsNumber(ta) OrElse IsNumber(tb) Then
                Dim x, y As Decimal
                If TryNumber(a, x) AndAlso TryNumber(b, y) Then Return x.CompareTo(y)
                Dim p, q As Double ' outside the Decimal range
                If Double.TryParse(Convert.ToString(a, Inv), NumberStyles.Float, Inv, p) AndAlso
                   Double.TryParse(Convert.ToString(b, Inv), NumberStyles.Float, Inv, q) Then Return p.CompareTo(q)
            End If
            Return String.CompareOrdinal(Convert.ToString(a, Inv), Convert.ToString(b, Inv))
        End Function

        Private Function IsNumber(ByVal t As TypeCode) As Boolean
            Return t >= TypeCode.SByte AndAlso t <= TypeCode.Decimal
        End Function

        Private Function TryNumber(ByVal v As Object, ByRef d As Decimal) As Boolean
            If Not (TypeOf v Is String OrElse IsNumber(Type.GetTypeCode(v.GetType()))) Then Return False
            Return Decimal.TryParse(Convert.ToString(v, Inv).Trim(), NumberStyles.Float, Inv, d)
        End Function

        Private Function TryBool(ByVal v As Object, ByRef x As Boolean) As Boolean
            Dim d As Decimal
            If TypeOf v Is Boolean OrElse IsNumber(Type.GetTypeCode(v.GetType())) Then x = CBool(v) : Return True
            If Not TypeOf v Is String Then Return False
            If Boolean.TryParse(CStr(v).Trim(), x) Then Return True
            If TryNumber(v, d) Then x = (d <> 0) : Return True
            Return False
        End Function

        Private Function TryDate(ByVal v As Object, ByRef x As DateTime) As Boolean
            If TypeOf v Is DateTime Then x = CDate(v) : Return True
            If Not TypeOf v Is String Then Return False
            Return DateTime.TryParse(CStr(v), Inv, DateTimeStyles.None, x) OrElse DateTime.TryParse(CStr(v), x)
        End Function

    End Module

End Namespace
