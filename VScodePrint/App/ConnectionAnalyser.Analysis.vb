Imports BelveNex.PrintPreview

Namespace App
Partial Friend Class ConnectionAnalyser

    ''' <summary>
    ''' Keywords that open a block in Visual Basic and SQL, those that close one without End, those
    ''' that make a line open nothing, and the modifiers that may come first.
    ''' </summary>
    Private Shared ReadOnly BlockWords As String() = {"SUB", "FUNCTION", "PROPERTY", "CLASS", "MODULE", "STRUCTURE", "NAMESPACE", "ENUM", "INTERFACE", "SELECT", "TRY", "WITH", "USING", "SYNCLOCK", "FOR", "WHILE", "DO", "IF", "GET", "SET", "OPERATOR", "BEGIN"}
    Private Shared ReadOnly CloseWords As String() = {"NEXT", "LOOP", "WEND"}
    Private Shared ReadOnly SkipWords As String() = {"EXIT", "DECLARE", "DELEGATE", "MUSTOVERRIDE", "CONTINUE"}
    Private Shared ReadOnly Modifiers As String() = {"PUBLIC", "PRIVATE", "FRIEND", "PROTECTED", "SHARED", "STATIC", "OVERRIDES", "OVERRIDABLE", "NOTOVERRIDABLE", "OVERLOADS", "PARTIAL", "READONLY", "WRITEONLY", "NOTINHERITABLE", "MUSTINHERIT", "SHADOWS", "DEFAULT", "ASYNC", "ITERATOR", "WIDENING", "NARROWING"}

    ''' <summary>
    ''' Starts a project item: no block open, outside any region.
    ''' </summary>
    Friend Sub Initialize()
        arrVariables.Clear()
        arrOpenBlocks.Clear()
        arrDelegates.Clear()
        bModuleItemValid = False
        isInRegion = False
        intBlockStart = 0
        intBlockEnd = 0
        xReset = True
    End Sub

    ''' <summary>
    ''' Whether a line opens or closes a block: braces in C-like code and CSS, block keywords and
    ''' their End (or Next, Loop, Wend) in Visual Basic, BEGIN and END in SQL, #Region and its end,
    ''' and tags in markup. A line that closes as many as it opens gives None. The start lines of
    ''' the open blocks are kept (arrOpenBlocks); intBlockStart and intBlockEnd hold the last
    ''' block closed.
    ''' </summary>
    Friend Function Analyse(ByVal line As AddInGlobals.SourceLine) As ConnectionKind
        Dim balance As Integer = 0
        Dim words As New List(Of String)
        xReset = False
        For I As Integer = 0 To line.Runs.Count - 1
            Dim run As PrintState.FontRun = line.Runs(I)
            Select Case run.Code
                Case PrintState.CODE_OPERATOR, PrintState.CODE_PLAIN
                    If run.Text = "{" Then balance += 1
                    If run.Text = "}" Then balance -= 1
                Case PrintState.CODE_TAG
                    If run.Text = "<" AndAlso I + 1 < line.Runs.Count AndAlso line.Runs(I + 1).Code <> PrintState.CODE_TAG Then balance += 1
                    If run.Text = "</" OrElse run.Text = "/>" Then balance -= 1
                Case PrintState.CODE_KEYWORD
                    words.Add(run.Text.ToUpperInvariant)
                Case PrintState.CODE_PREPROCESSOR
                    Dim directive As String = run.Text.Replace(" ", "").ToLowerInvariant
                    If directive.StartsWith("#region") OrElse directive.StartsWith("#pragmaregion") Then
                        balance += 1
                        isInRegion = True
                    ElseIf directive.StartsWith("#endregion") OrElse directive.StartsWith("#pragmaendregion") Then
                        balance -= 1
                        isInRegion = False
                    End If
            End Select
        Next

        Dim first As PrintState.FontRun = line.Runs.FirstOrDefault(Function(r) r.Text.Trim.Length > 0)
        Dim sql As Boolean = first.Weight = PrintState.WeightOf(AddInGlobals.SourceLanguage.SQL)
        If (sql OrElse first.Weight = PrintState.WeightOf(AddInGlobals.SourceLanguage.BASIC)) AndAlso first.Code = PrintState.CODE_KEYWORD AndAlso Not words.Intersect(SkipWords).Any Then
            Dim last As PrintState.FontRun = line.Runs.LastOrDefault(Function(r) r.Code <> PrintState.CODE_COMMENT AndAlso r.Text.Trim.Length > 0)
            balance += KeywordBalance(words.SkipWhile(Function(w) Modifiers.Contains(w)).ToList, sql, String.Compare(last.Text, "Then", True) = 0)
        End If

        If balance > 0 Then
            arrOpenBlocks.Add(line.Number)
            Return ConnectionKind.Open
        ElseIf balance < 0 AndAlso arrOpenBlocks.Count > 0 Then
            intBlockStart = CInt(arrOpenBlocks(arrOpenBlocks.Count - 1))
            intBlockEnd = line.Number
            arrOpenBlocks.RemoveAt(arrOpenBlocks.Count - 1)
            Return ConnectionKind.Close
        End If
        Return ConnectionKind.None
    End Function

    ''' <summary>
    ''' +1 when the line's first keyword after the modifiers opens a block (If only when the line
    ''' ends in Then), -1 for End with a keyword, Next, Loop or Wend, and in SQL for END.
    ''' </summary>
    Private Shared Function KeywordBalance(ByVal words As List(Of String), ByVal sql As Boolean, ByVal endsInThen As Boolean) As Integer
        If words.Count = 0 Then Return 0
        Dim first As String = words(0)
        If first = "END" Then Return If(words.Count > 1 OrElse sql, -1, 0)
        If CloseWords.Contains(first) Then Return -1
        If Not BlockWords.Contains(first) Then Return 0
        If first = "IF" AndAlso Not endsInThen Then Return 0
        Return 1
    End Function

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            arrVariables.Clear()
            arrOpenBlocks.Clear()
            arrDelegates.Clear()
        End If
    End Sub
End Class
End Namespace
