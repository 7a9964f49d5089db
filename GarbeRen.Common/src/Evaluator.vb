''' <summary>
''' Evaluates the boolean text that OptionRule.SolveRule builds: the terms 1=1 (true) and 0=1
''' (false) joined by "and", "or", "not" and parentheses. "not" binds tightest, then "and",
''' then "or". Anything else throws an ArgumentException.
''' </summary>
Public Class Evaluator

    ''' <summary>
    ''' Tokens and cursor are instance state that each Eval resets, so one instance must not run two
    ''' evaluations at the same time.
    ''' </summary>
    Private _tokens As List(Of String)
    Private _pos As Integer

    Public Function Eval(expression As String) As Boolean
        _tokens = Tokenize(expression)
        _pos = 0
        ' Nothing, an empty string or whitespace only all tokenize to an empty list and throw
        ' here.
        If _tokens.Count = 0 Then Throw New ArgumentException("Empty expression.")
        Dim result = ParseOr()
        ' Tokens left after a full parse mean trailing text: "1=1 1=1" parses the first term and
        ' then throws on the second.
        If _pos < _tokens.Count Then Throw New ArgumentException($"Unexpected '{_tokens(_pos)}'.")
        Return result
    End Function

    Private Shared Function Tokenize(expression As String) As List(Of String)
        ' Brackets are padded with spaces so "(1=1)" splits into "(", "1=1", ")". Lowercasing lets
        ' "AND" and "Or" match. A term must have no spaces inside, because "1 = 1" splits into
        ' three tokens and throws.
        Dim spaced = If(expression, "").ToLowerInvariant().Replace("(", " ( ").Replace(")", " ) ")
        Return spaced.Split({" "c, vbTab(0), vbCr(0), vbLf(0)}, StringSplitOptions.RemoveEmptyEntries).ToList()
    End Function

    Private Function Peek() As String
        Return If(_pos < _tokens.Count, _tokens(_pos), Nothing)
    End Function

    Private Function ParseOr() As Boolean
        Dim value = ParseAnd()
        ' Because ParseAnd sits below ParseOr, "1=1 or 0=1 and 0=1" groups as 1=1 or (0=1 and
        ' 0=1), which gives True.
        While Peek() = "or"
            _pos += 1
            Dim right = ParseAnd()
            ' The right operand is always parsed before combining, so the cursor moves past it
            ' even when value is already True.
            value = value Or right
        End While
        Return value
    End Function

    Private Function ParseAnd() As Boolean
        Dim value = ParseNot()
        While Peek() = "and"
            _pos += 1
            Dim right = ParseNot()
            value = value And right
        End While
        Return value
    End Function

    Private Function ParseNot() As Boolean
        If Peek() = "not" Then
            _pos += 1
            ' Recursion lets not repeat: "not not 0=1" gives False.
            Return Not ParseNot()
        End If
        Return ParseTerm()
    End Function

    Private Function ParseTerm() As Boolean
        Dim token = Peek()
        ' The cursor moves even at the end of input. A Nothing token then reaches Case Else and
        ' throws, so "1=1 and" fails instead of returning.
        _pos += 1
        Select Case token
            Case "1=1"
                Return True
            Case "0=1"
                Return False
            Case "("
                Dim value = ParseOr()
                If Peek() <> ")" Then Throw New ArgumentException("Missing ')'.")
                _pos += 1
                Return value
            Case Else
                Throw New ArgumentException($"Unexpected '{token}'.")
        End Select
    End Function

End Class
