Namespace App
    Partial Friend Class PrintState

        ''' <summary>
        ''' The kind of a run, as the parsers give it. The markup kinds are the FontCodes of
        ''' MainRenderer's font map; the code kinds (keyword to type) have no entry there and go
        ''' straight to their TOKEN_ style.
        ''' </summary>
        Friend Const CODE_PLAIN As FontCode = FontCode.Face4
        Friend Const CODE_COMMENT As FontCode = FontCode.Face14
        Friend Const CODE_TAG As FontCode = FontCode.Face0
        Friend Const CODE_ELEMENT As FontCode = FontCode.Face1
        Friend Const CODE_ATTRIBUTE As FontCode = FontCode.Face2
        Friend Const CODE_EQUALS As FontCode = FontCode.Face3
        Friend Const CODE_TEXT As FontCode = FontCode.Face6
        Friend Const CODE_VALUE As FontCode = FontCode.Face7
        Friend Const CODE_EXTENSION As FontCode = FontCode.Face8
        Friend Const CODE_SERVER As FontCode = FontCode.Face18
        Friend Const CODE_ENTITY As FontCode = FontCode.Face22
        Friend Const CODE_SCRIPT As FontCode = FontCode.Face23
        Friend Const CODE_CDATA As FontCode = FontCode.Face29
        Friend Const CODE_STYLE As FontCode = FontCode.Face32
        Friend Const CODE_KEYWORD As FontCode = FontCode.Face15
        Friend Const CODE_STRING As FontCode = FontCode.Face17
        Friend Const CODE_NUMBER As FontCode = FontCode.Face19
        Friend Const CODE_IDENTIFIER As FontCode = FontCode.Face20
        Friend Const CODE_OPERATOR As FontCode = FontCode.Face21
        Friend Const CODE_PREPROCESSOR As FontCode = FontCode.Face24
        Friend Const CODE_TYPE As FontCode = FontCode.Face26

        Private adRules As SettingsReader
        Private adSectionTag As String = ""

        ''' <summary>
        ''' The FontWeight (sample language) that runs of a source language carry.
        ''' </summary>
        Friend Shared Function WeightOf(ByVal language As AddInGlobals.SourceLanguage) As FontWeight
            Select Case language
                Case AddInGlobals.SourceLanguage.BASIC
                    Return FontWeight.LANG_BASIC
                Case AddInGlobals.SourceLanguage.CSHARP, AddInGlobals.SourceLanguage.FSHARP
                    Return FontWeight.LANG_CSHARP
                Case AddInGlobals.SourceLanguage.Cpp
                    Return FontWeight.LANG_CPP
                Case AddInGlobals.SourceLanguage.JAVASCRIPT
                    Return FontWeight.LANG_JAVASCRIPT
                Case AddInGlobals.SourceLanguage.SQL
                    Return FontWeight.Weight4
                Case AddInGlobals.SourceLanguage.Html
                    Return FontWeight.LANG_HTML
                Case AddInGlobals.SourceLanguage.XML
                    Return FontWeight.LANG_XML
                Case AddInGlobals.SourceLanguage.Xaml
                    Return FontWeight.LANG_XAML
                Case AddInGlobals.SourceLanguage.CSS
                    Return FontWeight.LANG_CSS
                Case Else
                    Return FontWeight.Weight9
            End Select
        End Function

        ''' <summary>
        ''' Starts a markup document (HTML, XML or XAML): its rules, outside any tag, section or
        ''' comment.
        ''' </summary>
        Friend Sub Load(ByVal language As AddInGlobals.SourceLanguage)
            adRules = New SettingsReader
            adRules.Load(language)
            adcurrentSectionHandleType = WeightOf(language)
            adoldSectionHandleType = adcurrentSectionHandleType
            adCursor = New CharCursor("")
            adText = New System.Text.StringBuilder
            adInTag = False
            adSectionTag = ""
        End Sub

        ''' <summary>
        ''' True when the last line ended inside a tag, a comment, a value or a script, style or
        ''' server block.
        ''' </summary>
        Friend ReadOnly Property IsOpen As Boolean
            Get
                Return adInTag OrElse adCursor.InComment OrElse adCursor.InString OrElse adcurrentSectionHandleType <> adoldSectionHandleType
            End Get
        End Property

        ''' <summary>
        ''' Splits one markup line into runs: tag marks, element and attribute names, "=", values,
        ''' entities, comments, CDATA, declarations and text. A tag, comment or value left open
        ''' goes on in the next line. In HTML the content of a script or style element is one run
        ''' up to its end tag, and so is a server block (&lt;% %&gt;). In XAML, xmlns attributes,
        ''' x: attributes, dotted property names and {markup extensions} have kinds of their own.
        ''' </summary>
        Friend Function ParseMarkup(ByVal line As String) As List(Of FontRun)
            adRuns = New List(Of FontRun)
            adCursor.Text = line
            Do Until adCursor.AtEnd
                If adCursor.InComment OrElse adCursor.InString Then
                    ReadRule()
                ElseIf adcurrentSectionHandleType <> adoldSectionHandleType Then
                    ReadSection()
                ElseIf adInTag Then
                    ReadInsideTag()
                Else
                    ReadContent()
                End If
            Loop
            Return adRuns
        End Function

        ''' <summary>
        ''' A comment, CDATA section or quoted value, by the language's rules.
        ''' </summary>
        Private Sub ReadRule()
            Dim cdata As Boolean = adCursor.StartsWith("<![CDATA[", False) OrElse (adCursor.InComment AndAlso adSpaceChar = "]"c)
            Dim run As FontRun = adCursor.ReadRun(adRules, adoldSectionHandleType, True)
            If run.Code = CODE_STRING Then
                run.Code = If(run.Text.Length > 1 AndAlso run.Text(1) = "{"c AndAlso adoldSectionHandleType = WeightOf(AddInGlobals.SourceLanguage.Xaml), CODE_EXTENSION, CODE_VALUE)
            ElseIf cdata Then
                run.Code = CODE_CDATA
            End If
            ' adSpaceChar remembers whether the open block is CDATA ("]") or a comment (" ").
            adSpaceChar = If(cdata AndAlso adCursor.InComment, "]"c, " "c)
            adRuns.Add(run)
        End Sub

        ''' <summary>
        ''' Script, style or server block content up to its end mark, or to the line's end.
        ''' </summary>
        Private Sub ReadSection()
            Dim rest As String = adCursor.ToString
            Dim close As Integer = rest.IndexOf(adSectionTag, StringComparison.OrdinalIgnoreCase)
            Dim code As FontCode = If(adSectionTag = "%>", CODE_SERVER, If(adSectionTag.EndsWith("script", StringComparison.OrdinalIgnoreCase), CODE_SCRIPT, CODE_STYLE))
            If close < 0 Then
                Add(code, adCursor.Take(rest.Length))
            Else
                If close > 0 Then Add(code, adCursor.Take(close))
                adcurrentSectionHandleType = adoldSectionHandleType
                If adSectionTag = "%>" Then Add(CODE_SERVER, adCursor.Take(2))
            End If
        End Sub

        Private Sub ReadContent()
            Dim c As Char = adCursor.Peek(0)
            For Each open As String In adRules.BlockComments.Keys
                If adCursor.StartsWith(open, False) Then
                    ReadRule()
                    Return
                End If
            Next
            If adCursor.StartsWith("<%", False) AndAlso adoldSectionHandleType = WeightOf(AddInGlobals.SourceLanguage.Html) Then
                Add(CODE_SERVER, adCursor.Take(2))
                adSectionTag = "%>"
                adcurrentSectionHandleType = WeightOf(AddInGlobals.SourceLanguage.BASIC)
            ElseIf c = "<"c AndAlso (adCursor.Peek(1) = "?"c OrElse adCursor.Peek(1) = "!"c) Then
                Dim close As Integer = adCursor.ToString.IndexOf(">"c)
                Add(CODE_TAG, adCursor.Take(If(close < 0, Integer.MaxValue, close + 1)))
            ElseIf c = "<"c AndAlso (Char.IsLetter(adCursor.Peek(1)) OrElse (adCursor.Peek(1) = "/"c AndAlso Char.IsLetter(adCursor.Peek(2)))) Then
                Dim closing As Boolean = adCursor.Peek(1) = "/"c
                Add(CODE_TAG, adCursor.Take(If(closing, 2, 1)))
                Dim name As String = adCursor.TakeWhile(AddressOf IsNameChar)
                Add(NameKind(name, CODE_ELEMENT), name)
                adInTag = True
                adSectionTag = ""
                If Not closing AndAlso adoldSectionHandleType = WeightOf(AddInGlobals.SourceLanguage.Html) Then
                    If String.Compare(name, "script", True) = 0 OrElse String.Compare(name, "style", True) = 0 Then adSectionTag = "</" & name
                End If
            ElseIf c = "&"c AndAlso adCursor.ToString.IndexOf(";"c) > 1 AndAlso adCursor.ToString.IndexOf(";"c) < 10 Then
                Add(CODE_ENTITY, adCursor.Take(adCursor.ToString.IndexOf(";"c) + 1))
            Else
                adText.Length = 0
                adText.Append(adCursor.Take(1))
                adText.Append(adCursor.TakeWhile(Function(n As Char) n <> "<"c AndAlso n <> "&"c))
                Add(If(adText.ToString.Trim.Length = 0, CODE_PLAIN, CODE_TEXT), adText.ToString)
            End If
        End Sub

        ''' <summary>
        ''' Inside a tag: attribute names, "=", quoted values and the tag's end. The end of a script
        ''' or style start tag opens its section.
        ''' </summary>
        Private Sub ReadInsideTag()
            Dim c As Char = adCursor.Peek(0)
            If Char.IsWhiteSpace(c) Then
                Add(CODE_PLAIN, adCursor.TakeWhile(AddressOf Char.IsWhiteSpace))
            ElseIf c = ">"c OrElse adCursor.StartsWith("/>", False) OrElse adCursor.StartsWith("?>", False) Then
                Add(CODE_TAG, adCursor.Take(If(c = ">"c, 1, 2)))
                adInTag = False
                If c = ">"c AndAlso adSectionTag.Length > 0 Then adcurrentSectionHandleType = WeightOf(AddInGlobals.SourceLanguage.JAVASCRIPT)
            ElseIf c = """"c OrElse c = "'"c Then
                ReadRule()
            ElseIf c = "="c Then
                Add(CODE_EQUALS, adCursor.Take(1))
            ElseIf IsNameChar(c) Then
                Dim name As String = adCursor.TakeWhile(AddressOf IsNameChar)
                Add(NameKind(name, CODE_ATTRIBUTE), name)
            Else
                Add(CODE_TAG, adCursor.Take(1))
            End If
        End Sub

        ''' <summary>
        ''' The kind of an element or attribute name: in XAML an xmlns name is a namespace, an x:
        ''' name a keyword and a dotted name a property.
        ''' </summary>
        Private Function NameKind(ByVal name As String, ByVal plainKind As FontCode) As FontCode
            If adoldSectionHandleType <> WeightOf(AddInGlobals.SourceLanguage.Xaml) Then Return plainKind
            If name.StartsWith("xmlns", StringComparison.Ordinal) Then Return CODE_SCRIPT
            If name.StartsWith("x:", StringComparison.Ordinal) Then Return CODE_SERVER
            If name.Contains(".") Then Return CODE_STYLE
            Return plainKind
        End Function

        Private Sub Add(ByVal code As FontCode, ByVal text As String)
            adRuns.Add(New FontRun(code, text, adoldSectionHandleType))
        End Sub

        Private Shared Function IsNameChar(ByVal c As Char) As Boolean
            Return CharCursor.IsWordChar(c) OrElse c = ":"c OrElse c = "-"c OrElse c = "."c
        End Function

        Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
            If Not adDisposedValue Then
                If disposing Then
                    If adCursor IsNot Nothing Then adCursor.Dispose()
                    If adRules IsNot Nothing Then adRules.Dispose()
                    adRuns = Nothing
                End If
            End If
            adDisposedValue = True
        End Sub
    End Class
End Namespace
