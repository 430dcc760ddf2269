Imports App

Namespace VScodePrint
Public Class Tokenizer

#Region "Declarations"

    Private Const minusSign As Char = "-"
    Private Const forwardSlash As Char = "/"
    Private Const backSlash As Char = "\"

#End Region 'Declarations

#Region "Methods"

    ''' <summary>
    ''' Splits a line into tokens after trimming it; linetext must not be Nothing. Quote characters
    ''' are dropped. Outside quotes, minus and slash end the token and are dropped. Spaces stay in
    ''' the token, but spaces alone make no token. Example: -a "x/y" /b gives "a x/y", " b". An
    ''' empty or blank line gives an empty list.
    ''' </summary>
    Friend Function Tokenize(ByVal linetext As String) As TokenList
        Dim tokens As New TokenList
        Dim iIndex As Integer
        Dim inQuote As Boolean = False
        Dim token As New System.Text.StringBuilder
        Dim chr As String
        Dim charArray() As Char
        Dim openQuote As String = ""

        linetext = linetext.Trim()
        If linetext <> String.Empty Then

            charArray = linetext.ToCharArray()
            For iIndex = 0 To charArray.Length - 1
                chr = charArray(iIndex)
                Select Case chr
                    Case "'", """"

                        ' A quote opens only when none is open, so the other quote kind inside it
                        ' is kept as text.
                        If openQuote = "" Then
                            openQuote = chr
                            inQuote = Not inQuote
                            Continue For
                        Else
                            If openQuote = chr Then
                                inQuote = Not inQuote
                                openQuote = ""
                                ' An opening quote does not flush pending text, so text before a
                                ' quote joins the quoted token.
                                If token.Length > 0 Then
                                    tokens.Add(token.ToString())
                                    token = New System.Text.StringBuilder
                                End If
                                Continue For
                            Else
                                token.Append(chr)
                                Continue For
                            End If
                        End If

                    Case minusSign, forwardSlash
                        If inQuote Then
                            token.Append(chr)
                            Continue For
                        Else
                            ' A separator with no pending text, or only spaces, is dropped, so runs
                            ' like "--" add no empty tokens.
                            If token.ToString().Trim().Length > 0 Then
                                tokens.Add(token.ToString())
                                token = New System.Text.StringBuilder
                                Continue For
                            End If
                        End If
                    Case Else
                        token.Append(chr)
                End Select
            Next
        End If

        If token.Length > 0 Then
            tokens.Add(token.ToString())
        End If

        Return tokens

    End Function

#End Region 'Methods


End Class
End Namespace
