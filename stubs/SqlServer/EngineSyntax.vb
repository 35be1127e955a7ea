' Stand-in for Microsoft SQL Server: splits a T-SQL batch into tokens and statements for the engine.
Partial Public Class Engine

#Region "Declarations"
    Private Enum TokKind
        Space
        Word
        Str
        Ident
        Var
        Num
        Sym
    End Enum

    ''' <summary>One token. Value is a string's or a quoted name's content, otherwise the text.</summary>
    Private Class Tok
        Public Kind As TokKind
        Public Text As String
        Public Value As String
        Public Line As Integer
    End Class

    ''' <summary>One statement of a batch: all its tokens, the significant ones (no spaces or comments), and its first line.</summary>
    Private Class Stmt
        Public Tokens As New List(Of Tok)
        Public Sig As New List(Of Tok)
        Public Line As Integer

        Public Sub Add(tToken As Tok)
            If Tokens.Count = 0 Then Line = tToken.Line
            Tokens.Add(tToken)
            If tToken.Kind <> TokKind.Space Then Sig.Add(tToken)
        End Sub

        Public ReadOnly Property Text As String
            Get
                Return String.Concat(Tokens.Select(Function(t) t.Text))
            End Get
        End Property

        ''' <summary>The upper-case text of significant token i, "" past the end.</summary>
        Public Function Upper(i As Integer) As String
            Return If(i < Sig.Count, Sig(i).Text.ToUpperInvariant(), "")
        End Function

        ''' <summary>Like Upper, for words only.</summary>
        Public Function Word(i As Integer) As String
            Return If(i < Sig.Count AndAlso Sig(i).Kind = TokKind.Word, Sig(i).Text.ToUpperInvariant(), "")
        End Function

        Public Function Sym(i As Integer, strSymbol As String) As Boolean
            Return i < Sig.Count AndAlso Sig(i).Kind = TokKind.Sym AndAlso Sig(i).Text = strSymbol
        End Function

        Public Function Find(strWord As String, Optional intFrom As Integer = 0) As Integer
            For i As Integer = intFrom To Sig.Count - 1
                If Word(i) = strWord Then Return i
            Next
            Return -1
        End Function

        ''' <summary>The content of the first string literal after the word, Nothing when there is none.</summary>
        Public Function StringAfter(strWord As String) As String
            Dim i As Integer = Find(strWord)
            If i < 0 Then Return Nothing
            Dim tString As Tok = Sig.Skip(i).FirstOrDefault(Function(t) t.Kind = TokKind.Str)
            Return If(tString Is Nothing, Nothing, tString.Value)
        End Function

        ''' <summary>The number after "word =", or intDefault.</summary>
        Public Function NumberAfter(strWord As String, intDefault As Integer) As Integer
            Dim i As Integer = Find(strWord)
            If i < 0 OrElse Not Sym(i + 1, "=") OrElse i + 2 >= Sig.Count OrElse Sig(i + 2).Kind <> TokKind.Num Then Return intDefault
            Return CInt(Sig(i + 2).Text)
        End Function

        Public Function SyntaxError(i As Integer) As EngineError
            Dim tToken As Tok = If(i < Sig.Count, Sig(i), Sig(Sig.Count - 1))
            Return New EngineError(102, "Incorrect syntax near '" & tToken.Text & "'.", tToken.Line)
        End Function

        Public Sub Expect(ByRef i As Integer, strSymbol As String)
            If Not Sym(i, strSymbol) Then Throw SyntaxError(i)
            i += 1
        End Sub

        ''' <summary>Reads a name of one to three parts ([db].[dbo].[t], dbo.t, ..t) and returns its last part.</summary>
        Public Function NameAt(ByRef i As Integer) As String
            Dim strName As String = Nothing
            While i < Sig.Count
                If Sym(i, ".") Then
                    i += 1
                ElseIf (Sig(i).Kind = TokKind.Word OrElse Sig(i).Kind = TokKind.Ident) AndAlso (strName Is Nothing OrElse Sym(i - 1, ".")) Then
                    ' Each later part replaces the earlier one, so a database or schema prefix is
                    ' dropped and never checked. SQL Server resolves the object within those
                    ' parts.
                    strName = Sig(i).Value
                    i += 1
                Else
                    Exit While
                End If
            End While
            If strName Is Nothing Then Throw SyntaxError(i)
            Return strName
        End Function

        ''' <summary>Reads one operand: a parenthesised group, a signed number, a function call or a single token; returns its text.</summary>
        Public Function ReadExpression(ByRef i As Integer) As String
            Dim sbText As New Text.StringBuilder
            Dim intDepth As Integer = 0
            Do
                If i >= Sig.Count Then Throw SyntaxError(i)
                If Sym(i, "(") Then intDepth += 1
                If Sym(i, ")") Then intDepth -= 1
                sbText.Append(Sig(i).Text)
                i += 1
            Loop While intDepth > 0 OrElse ((Sym(i - 1, "-") OrElse Sym(i - 1, "+")) AndAlso sbText.Length = 1) OrElse (Sig(i - 1).Kind = TokKind.Word AndAlso Sym(i, "("))
            Return sbText.ToString()
        End Function
    End Class

    ''' <summary>Words that begin a statement when they appear outside parentheses.</summary>
    Private Shared ReadOnly s_setStarters As New HashSet(Of String) From {"SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "ALTER", "DROP", "SET", "PRINT", "USE", "BACKUP", "RESTORE", "EXEC", "EXECUTE", "BEGIN", "COMMIT", "ROLLBACK", "DECLARE", "TRUNCATE"}
#End Region

#Region "Methods"
    Private Shared Function Tokenize(strSql As String) As List(Of Tok)
        Dim lstTokens As New List(Of Tok)
        Dim i As Integer = 0
        Dim intLine As Integer = 1

        While i < strSql.Length
            Dim chrFirst As Char = strSql(i)
            Dim chrNext As Char = If(i + 1 < strSql.Length, strSql(i + 1), ChrW(0))
            Dim j As Integer = i + 1
            Dim tkKind As TokKind = TokKind.Sym
            Dim strValue As String = Nothing

            If Char.IsWhiteSpace(chrFirst) Then
                While j < strSql.Length AndAlso Char.IsWhiteSpace(strSql(j))
                    j += 1
                End While
                tkKind = TokKind.Space
            ElseIf chrFirst = "-"c AndAlso chrNext = "-"c Then
                j = strSql.IndexOf(ChrW(10), i)
                If j < 0 Then j = strSql.Length
                tkKind = TokKind.Space
            ElseIf chrFirst = "/"c AndAlso chrNext = "*"c Then
                j = strSql.IndexOf("*/", i + 2, StringComparison.Ordinal)
                j = If(j < 0, strSql.Length, j + 2)
                tkKind = TokKind.Space
            ElseIf chrFirst = "'"c OrElse ((chrFirst = "N"c OrElse chrFirst = "n"c) AndAlso chrNext = "'"c) Then
                strValue = ReadQuoted(strSql, If(chrFirst = "'"c, i, i + 1), "'"c, j, intLine)
                tkKind = TokKind.Str
            ElseIf chrFirst = "["c OrElse chrFirst = """"c Then
                strValue = ReadQuoted(strSql, i, If(chrFirst = "["c, "]"c, """"c), j, intLine)
                tkKind = TokKind.Ident
            ElseIf chrFirst = "@"c OrElse Char.IsLetter(chrFirst) OrElse chrFirst = "_"c OrElse chrFirst = "#"c Then
                While j < strSql.Length AndAlso (Char.IsLetterOrDigit(strSql(j)) OrElse "_#$@".Contains(strSql(j)))
                    j += 1
                End While
                tkKind = If(chrFirst = "@"c, TokKind.Var, TokKind.Word)
            ElseIf Char.IsDigit(chrFirst) OrElse (chrFirst = "."c AndAlso Char.IsDigit(chrNext)) Then
                While j < strSql.Length AndAlso (Char.IsLetterOrDigit(strSql(j)) OrElse strSql(j) = "."c)
                    j += 1
                End While
                tkKind = TokKind.Num
            End If

            Dim strText As String = strSql.Substring(i, j - i)
            lstTokens.Add(New Tok With {.Kind = tkKind, .Text = strText, .Value = If(strValue, strText), .Line = intLine})
            intLine += strText.Count(Function(c) c = ChrW(10))
            i = j
        End While

        Return lstTokens
    End Function

    ''' <summary>Reads from the opening quote at intStart to its closing chrClose, where a doubled chrClose stands for one.</summary>
    Private Shared Function ReadQuoted(strSql As String, intStart As Integer, chrClose As Char, ByRef intEnd As Integer, intLine As Integer) As String
        Dim sbValue As New Text.StringBuilder
        Dim i As Integer = intStart + 1
        While i < strSql.Length
            If strSql(i) = chrClose Then
                If i + 1 < strSql.Length AndAlso strSql(i + 1) = chrClose Then
                    i += 1
                Else
                    intEnd = i + 1
                    Return sbValue.ToString()
                End If
            End If
            sbValue.Append(strSql(i))
            i += 1
        End While
        If chrClose = "'"c Then Throw New EngineError(105, "Unclosed quotation mark after the character string '" & sbValue.ToString() & "'.", intLine)
        Throw New EngineError(105, "Unclosed quotation mark before the character string '" & sbValue.ToString() & "'.", intLine)
    End Function

    ''' <summary>
    ''' Splits at semicolons and at a statement's first word outside parentheses. CREATE or ALTER
    ''' PROCEDURE takes the rest of the batch, as on a server.
    ''' </summary>
    Private Shared Function SplitBatch(lstTokens As List(Of Tok)) As List(Of Stmt)
        Dim lstStatements As New List(Of Stmt)
        Dim stCurrent As New Stmt
        Dim intDepth As Integer = 0
        Dim blnRest As Boolean = False
        Dim strPrevious As String = ""

        For Each tToken As Tok In lstTokens
            If tToken.Kind = TokKind.Space Then
                If stCurrent.Sig.Count > 0 Then stCurrent.Add(tToken)
                Continue For
            End If

            Dim strUpper As String = tToken.Text.ToUpperInvariant()
            If Not blnRest AndAlso intDepth = 0 AndAlso stCurrent.Sig.Count > 0 Then
                Dim blnSemicolon As Boolean = tToken.Kind = TokKind.Sym AndAlso tToken.Text = ";"
                ' Any listed word outside parentheses that Continues does not accept starts a new
                ' statement here. So WITH c AS (SELECT 1) SELECT * FROM c splits before its second
                ' SELECT, and a MERGE splits at its UPDATE. SQL Server parses each of these as one
                ' statement.
                If blnSemicolon OrElse (tToken.Kind = TokKind.Word AndAlso s_setStarters.Contains(strUpper) AndAlso Not Continues(stCurrent, strUpper, strPrevious)) Then
                    lstStatements.Add(stCurrent)
                    stCurrent = New Stmt
                    If blnSemicolon Then Continue For
                End If
            End If
            If tToken.Kind = TokKind.Sym AndAlso tToken.Text = ";" AndAlso stCurrent.Sig.Count = 0 Then Continue For

            If tToken.Kind = TokKind.Sym AndAlso tToken.Text = "(" Then intDepth += 1
            If tToken.Kind = TokKind.Sym AndAlso tToken.Text = ")" Then intDepth -= 1
            stCurrent.Add(tToken)
            If stCurrent.Sig.Count = 2 AndAlso (strUpper = "PROC" OrElse strUpper = "PROCEDURE") AndAlso (stCurrent.Word(0) = "CREATE" OrElse stCurrent.Word(0) = "ALTER") Then blnRest = True
            strPrevious = strUpper
        Next

        If stCurrent.Sig.Count > 0 Then lstStatements.Add(stCurrent)
        Return lstStatements
    End Function

    ''' <summary>True when a starting word belongs to the statement before it: UPDATE ... SET, INSERT ... SELECT, UNION SELECT, ALTER ... SET/DROP/ROLLBACK/ALTER.</summary>
    Private Shared Function Continues(stCurrent As Stmt, strWord As String, strPrevious As String) As Boolean
        Select Case stCurrent.Word(0)
            Case "ALTER"
                If strWord = "SET" OrElse strWord = "DROP" OrElse strWord = "ROLLBACK" OrElse strWord = "ALTER" Then Return True
            Case "UPDATE"
                If strWord = "SET" Then Return True
            Case "INSERT"
                If (strWord = "SELECT" OrElse strWord.StartsWith("EXEC")) AndAlso stCurrent.Find("VALUES") < 0 Then Return True
        End Select
        Return strWord = "SELECT" AndAlso {"UNION", "ALL", "EXCEPT", "INTERSECT"}.Contains(strPrevious)
    End Function
#End Region

End Class
