Namespace App
''' <summary>
''' Splits CSS lines into coloured runs by the rules of the language definition file.
''' </summary>
Friend Class ScriptScanner
    Private Const ModuleName As String = "clsScanCSS"

    Private mCursor As CharCursor
    Private mLineIndex As Integer
    Private mInComment As Boolean
    Private mHasErrors As Boolean
    Private mHasWarnings As Boolean

    Private mLines() As String
    Private mLineCount As Integer

    ''' <summary>
    ''' Starts with no lines loaded, the line index at zero, detail off, outside any comment, and
    ''' with both the error and warning flags clear.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        mInComment = False
        mLineCount = 0
        mLineIndex = 0
    End Sub

    Friend ReadOnly Property HasErrors As Boolean
        Get
            HasErrors = mHasErrors
        End Get
    End Property

    Friend ReadOnly Property HasWarnings As Boolean
        Get
            HasWarnings = mHasWarnings
        End Get
    End Property

    Private mRules As SettingsReader
    Private mWeight As PrintState.FontWeight
    ''' <summary>
    ''' How deep the line is inside braces: 0 in a selector, more in a rule's block.
    ''' </summary>
    Private mDepth As Integer
    ''' <summary>
    ''' True after a property's ":" until its ";" or the block's end.
    ''' </summary>
    Private mInValue As Boolean

    ''' <summary>
    ''' Takes the lines of a style sheet and the CSS rules, and starts outside any block or comment.
    ''' </summary>
    Friend Sub Load(ByVal lines() As String)
        mLines = lines
        mLineCount = lines.Length
        mLineIndex = 0
        mInComment = False
        mHasErrors = False
        mHasWarnings = False
        mDepth = 0
        mInValue = False
        mRules = New SettingsReader
        mRules.Load(AddInGlobals.SourceLanguage.CSS)
        mWeight = PrintState.WeightOf(AddInGlobals.SourceLanguage.CSS)
        mCursor = New CharCursor("")
    End Sub

    Friend ReadOnly Property AtEnd As Boolean
        Get
            Return mLineIndex >= mLineCount
        End Get
    End Property

    ''' <summary>
    ''' Splits the next line into runs: selectors, at-rules, property names, values, numbers and
    ''' colours, strings, comments and punctuation. Blocks and comments go on across lines; a "}"
    ''' without its "{" sets HasWarnings, and a block or comment still open after the last line
    ''' sets HasErrors.
    ''' </summary>
    Friend Function ParseLine() As AddInGlobals.SourceLine
        Dim line As New AddInGlobals.SourceLine
        line.Number = mLineIndex + 1
        line.Text = mLines(mLineIndex)
        line.InComment = mInComment
        mCursor.Text = line.Text
        Do Until mCursor.AtEnd
            line.Runs.Add(ReadRun())
        Loop
        mInComment = mCursor.InComment OrElse mCursor.InString
        mLineIndex += 1
        If mLineIndex = mLineCount AndAlso (mInComment OrElse mDepth > 0) Then mHasErrors = True
        Return line
    End Function

    Private Function ReadRun() As PrintState.FontRun
        Dim c As Char = mCursor.Peek(0)
        Dim code As PrintState.FontCode
        Dim text As String
        If mCursor.InComment OrElse mCursor.InString OrElse Char.IsWhiteSpace(c) OrElse c = """"c OrElse c = "'"c OrElse mCursor.StartsWith("/*", False) Then
            Return mCursor.ReadRun(mRules, mWeight, True)
        End If
        If c = "{"c OrElse c = "}"c OrElse c = ":"c OrElse c = ";"c Then
            Select Case c
                Case "{"c
                    mDepth += 1
                Case "}"c
                    If mDepth = 0 Then mHasWarnings = True
                    mDepth = Math.Max(0, mDepth - 1)
                    mInValue = False
                Case ":"c
                    If mDepth > 0 Then mInValue = True
                Case ";"c
                    mInValue = False
            End Select
            Return New PrintState.FontRun(PrintState.CODE_OPERATOR, mCursor.Take(1), mWeight)
        End If

        If c = "@"c Then
            text = mCursor.Take(1) & mCursor.TakeWhile(AddressOf IsNameChar)
            code = PrintState.CODE_PREPROCESSOR
        ElseIf mDepth > 0 AndAlso mInValue Then
            If c = "#"c OrElse Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(mCursor.Peek(1))) Then
                text = mCursor.Take(1) & mCursor.TakeWhile(Function(n As Char) Char.IsLetterOrDigit(n) OrElse n = "."c OrElse n = "%"c)
                code = PrintState.CODE_NUMBER
            ElseIf c = "!"c OrElse IsNameChar(c) Then
                text = mCursor.Take(1) & mCursor.TakeWhile(AddressOf IsNameChar)
                code = If(mRules.IsKeyword(text.TrimStart("!"c)), PrintState.CODE_KEYWORD, PrintState.CODE_PLAIN)
            Else
                text = mCursor.Take(1)
                code = PrintState.CODE_OPERATOR
            End If
        ElseIf mDepth > 0 AndAlso IsNameChar(c) Then
            text = mCursor.TakeWhile(AddressOf IsNameChar)
            code = PrintState.CODE_IDENTIFIER
        Else
            text = mCursor.Take(1) & mCursor.TakeWhile(Function(n As Char) Not Char.IsWhiteSpace(n) AndAlso "{},/""'".IndexOf(n) < 0)
            code = PrintState.CODE_TYPE
        End If
        Return New PrintState.FontRun(code, text, mWeight)
    End Function

    Private Shared Function IsNameChar(ByVal c As Char) As Boolean
        Return CharCursor.IsWordChar(c) OrElse c = "-"c
    End Function
End Class
End Namespace
