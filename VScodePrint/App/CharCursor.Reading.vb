Namespace App
    Partial Friend Class CharCursor

        ''' <summary>
        ''' The closing text of the block comment or string that is still open. With the stage it
        ''' survives a new Text, so a comment or string can run on over the next lines.
        ''' </summary>
        Private mClose As String = ""
        Private mEscape As String = ""

        ''' <summary>
        ''' True while a block comment is open: Stage1 is a block comment, Stage2 a string.
        ''' </summary>
        Friend ReadOnly Property InComment As Boolean
            Get
                Return mStage = CursorStage.Stage1
            End Get
        End Property

        Friend ReadOnly Property InString As Boolean
            Get
                Return mStage = CursorStage.Stage2
            End Get
        End Property

        ''' <summary>
        ''' The character count positions ahead, or Nothing (Chr(0)) past the end.
        ''' </summary>
        Friend Function Peek(ByVal count As Integer) As Char
            If mPosition + count < mLength AndAlso mPosition + count >= 0 Then Return mChars(mPosition + count)
            Return ChrW(0)
        End Function

        ''' <summary>
        ''' True when the text at the cursor begins with value.
        ''' </summary>
        Friend Function StartsWith(ByVal value As String, ByVal ignoreCase As Boolean) As Boolean
            If String.IsNullOrEmpty(value) OrElse mPosition + value.Length > mLength Then Return False
            Return String.Compare(New String(mChars, mPosition, value.Length), value, ignoreCase, AddInGlobals.InvariantCulture) = 0
        End Function

        ''' <summary>
        ''' Takes count characters (no more than are left) and moves past them.
        ''' </summary>
        Friend Function Take(ByVal count As Integer) As String
            count = Math.Min(count, mLength - mPosition)
            Dim part As String = New String(mChars, mPosition, count)
            mPosition += count
            Return part
        End Function

        ''' <summary>
        ''' Takes the characters from the cursor on while test holds.
        ''' </summary>
        Friend Function TakeWhile(ByVal test As Func(Of Char, Boolean)) As String
            Dim start As Integer = mPosition
            Do While mPosition < mLength AndAlso test(mChars(mPosition))
                mPosition += 1
            Loop
            Return New String(mChars, start, mPosition - start)
        End Function

        ''' <summary>
        ''' Takes the text up to and with closeText. An escape character skips the character after
        ''' it; when it is closeText itself, a doubled closeText stays inside. When closeText is not
        ''' found the rest of the line is taken and the stage is kept, so the next line goes on
        ''' inside the comment or string.
        ''' </summary>
        Friend Function TakeUntil(ByVal closeText As String, ByVal escape As String, ByVal stage As CursorStage) As String
            Dim start As Integer = mPosition
            Do While mPosition < mLength
                If escape.Length > 0 AndAlso escape <> closeText AndAlso StartsWith(escape, False) Then
                    mPosition = Math.Min(mPosition + escape.Length + 1, mLength)
                ElseIf StartsWith(closeText, False) Then
                    mPosition += closeText.Length
                    If escape = closeText AndAlso StartsWith(closeText, False) Then
                        mPosition += closeText.Length
                    Else
                        mStage = CursorStage.Stage0
                        Return New String(mChars, start, mPosition - start)
                    End If
                Else
                    mPosition += 1
                End If
            Loop
            mStage = stage
            mClose = closeText
            mEscape = escape
            Return New String(mChars, start, mPosition - start)
        End Function

        ''' <summary>
        ''' Reads the next run of a code line by the language's rules: the rest of an open block
        ''' comment or string, white space, a preprocessor line, a line or block comment, a string,
        ''' a number, a keyword or identifier, or an operator. With detail off, identifiers and
        ''' operators go out as plain text.
        ''' </summary>
        Friend Function ReadRun(ByVal rules As SettingsReader, ByVal language As PrintState.FontWeight, ByVal detail As Boolean) As PrintState.FontRun
            Dim ignoreCase As Boolean = Not rules.IsCaseSensitive
            Dim code As PrintState.FontCode = PrintState.CODE_PLAIN
            Dim text As String

            If mStage = CursorStage.Stage1 Then
                Return New PrintState.FontRun(PrintState.CODE_COMMENT, TakeUntil(mClose, "", CursorStage.Stage1), language)
            ElseIf mStage = CursorStage.Stage2 Then
                Return New PrintState.FontRun(PrintState.CODE_STRING, TakeUntil(mClose, mEscape, CursorStage.Stage2), language)
            End If

            Dim c As Char = mChars(mPosition)
            If Char.IsWhiteSpace(c) Then
                Return New PrintState.FontRun(code, TakeWhile(AddressOf Char.IsWhiteSpace), language)
            End If
            If rules.Preprocessor.Length > 0 AndAlso StartsWith(rules.Preprocessor, False) AndAlso New String(mChars, 0, mPosition).Trim.Length = 0 Then
                Return New PrintState.FontRun(PrintState.CODE_PREPROCESSOR, Take(mLength), language)
            End If
            If rules.IsLineCommentEnabled Then
                For Each marker As String In rules.LineComments
                    If StartsWith(marker, ignoreCase) AndAlso Not (Char.IsLetter(marker(0)) AndAlso (IsWordChar(Peek(-1)) OrElse IsWordChar(Peek(marker.Length)))) Then
                        Return New PrintState.FontRun(PrintState.CODE_COMMENT, Take(mLength), language)
                    End If
                Next
            End If
            If rules.IsBlockCommentEnabled Then
                For Each open As String In rules.BlockComments.Keys
                    If StartsWith(open, False) Then
                        text = Take(open.Length) & TakeUntil(CStr(rules.BlockComments(open)), "", CursorStage.Stage1)
                        Return New PrintState.FontRun(PrintState.CODE_COMMENT, text, language)
                    End If
                Next
            End If
            If rules.IsStringEnabled Then
                For Each open As String In rules.StringOpeners
                    If StartsWith(open, False) Then
                        text = Take(open.Length) & TakeUntil(rules.StringClose(open), rules.StringEscape(open), CursorStage.Stage2)
                        Return New PrintState.FontRun(PrintState.CODE_STRING, text, language)
                    End If
                Next
            End If

            If Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(Peek(1))) Then
                text = TakeWhile(Function(n As Char) Char.IsLetterOrDigit(n) OrElse n = "."c OrElse n = "_"c)
                If rules.IsNumericEnabled Then code = PrintState.CODE_NUMBER
            ElseIf IsWordChar(c) Then
                text = TakeWhile(AddressOf IsWordChar)
                If rules.IsKeyword(text) Then
                    code = PrintState.CODE_KEYWORD
                ElseIf detail Then
                    code = PrintState.CODE_IDENTIFIER
                End If
            Else
                text = Take(1)
                If detail Then code = PrintState.CODE_OPERATOR
            End If
            Return New PrintState.FontRun(code, text, language)
        End Function

        Friend Shared Function IsWordChar(ByVal c As Char) As Boolean
            Return Char.IsLetterOrDigit(c) OrElse c = "_"c
        End Function

        ''' <summary>
        ''' Releases the buffer; the cursor is then at its end.
        ''' </summary>
        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            If Not mDisposed Then
                If disposing Then
                    mChars = New Char() {}
                    mPosition = 0
                    mLength = 0
                End If
            End If
            mDisposed = True
        End Sub
    End Class
End Namespace
