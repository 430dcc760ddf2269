Imports System.IO
Imports System.Xml

Namespace App
    Partial Friend Class SettingsReader

        ''' <summary>
        ''' The language definition file, in the data folder: one Language element per language.
        ''' </summary>
        Private Const LanguagesFile As String = "VScodePrint.Languages.xml"

        ''' <summary>
        ''' Reads the rules of one language from the language definition file in the data folder.
        ''' </summary>
        Friend Sub Load(ByVal language As AddInGlobals.SourceLanguage)
            Load(Path.Combine(AddInGlobals.GetDataFolder(), LanguagesFile), language)
        End Sub

        ''' <summary>
        ''' Reads the Language element whose Name is the language's name (any case): its flags, the
        ''' keywords, line comment markers, block comments (open to close), strings (open to close,
        ''' and open to escape) and the preprocessor mark. A language without an element keeps no
        ''' rules, so its text stays plain.
        ''' </summary>
        Friend Sub Load(ByVal fileName As String, ByVal language As AddInGlobals.SourceLanguage)
            Dim name As String = [Enum].GetName(GetType(AddInGlobals.SourceLanguage), language).ToUpper(AddInGlobals.InvariantCulture)
            _settings = New SettingsData
            _settings._name = name
            _settings._keywords = New String() {}
            For Each table As Hashtable In New Hashtable() {_keywordTable, _lineCommentTable, _blockCommentTable, _stringCloseTable, _stringEscapeTable}
                table.Clear()
            Next

            Dim document As New XmlDocument
            document.Load(fileName)
            For Each node As XmlElement In document.DocumentElement.SelectNodes("Language")
                If node.GetAttribute("Name").ToUpper(AddInGlobals.InvariantCulture) <> name Then Continue For

                _settings._caseSensitive = (node.GetAttribute("CaseSensitive") = "True")
                _settings._numericEnabled = (node.GetAttribute("Numbers") = "True")
                _settings._preprocessor = node.GetAttribute("Preprocessor")
                For Each item As XmlElement In node.SelectNodes("LineComment")
                    _lineCommentTable(item.InnerText) = item.InnerText
                Next
                For Each item As XmlElement In node.SelectNodes("BlockComment")
                    _blockCommentTable(item.GetAttribute("Open")) = item.GetAttribute("Close")
                Next
                For Each item As XmlElement In node.SelectNodes("String")
                    _stringCloseTable(item.GetAttribute("Open")) = item.GetAttribute("Close")
                    _stringEscapeTable(item.GetAttribute("Open")) = item.GetAttribute("Escape")
                Next
                Dim words As XmlNode = node.SelectSingleNode(KeywordsNode)
                If words IsNot Nothing Then
                    Keywords = words.InnerText.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                End If
            Next

            _settings._lineCommentEnabled = _lineCommentTable.Count > 0
            _settings._blockCommentEnabled = _blockCommentTable.Count > 0
            _settings._stringEnabled = _stringCloseTable.Count > 0
            _settings._minLength = Integer.MaxValue
            MaxLength = 0
            For Each word As String In Keywords
                _keywordTable(If(IsCaseSensitive, word, word.ToUpper(AddInGlobals.InvariantCulture))) = word
                MaxLength = Math.Max(MaxLength, word.Length)
                _settings._minLength = Math.Min(_settings._minLength, word.Length)
            Next
        End Sub

        ''' <summary>
        ''' The loaded rules, for the renderer that owns them.
        ''' </summary>
        Friend ReadOnly Property Settings As SettingsData
            Get
                Return _settings
            End Get
        End Property

        ''' <summary>
        ''' True for a keyword of the language, compared in its case rule. Words shorter or longer
        ''' than every keyword are turned away without a lookup.
        ''' </summary>
        Friend Function IsKeyword(ByVal word As String) As Boolean
            If word.Length < MinLength OrElse word.Length > MaxLength Then Return False
            Return _keywordTable.ContainsKey(If(IsCaseSensitive, word, word.ToUpper(AddInGlobals.InvariantCulture)))
        End Function

        Friend ReadOnly Property Preprocessor As String
            Get
                Return _settings._preprocessor
            End Get
        End Property

        ''' <summary>
        ''' The line comment markers, longest first.
        ''' </summary>
        Friend ReadOnly Property LineComments As String()
            Get
                Return LongestFirst(_lineCommentTable.Keys)
            End Get
        End Property

        Friend ReadOnly Property BlockComments As Hashtable
            Get
                Return _blockCommentTable
            End Get
        End Property

        ''' <summary>
        ''' The texts that open a string, longest first, so @" wins over ".
        ''' </summary>
        Friend ReadOnly Property StringOpeners As String()
            Get
                Return LongestFirst(_stringCloseTable.Keys)
            End Get
        End Property

        Friend ReadOnly Property StringClose(ByVal open As String) As String
            Get
                Return CStr(_stringCloseTable(open))
            End Get
        End Property

        Friend ReadOnly Property StringEscape(ByVal open As String) As String
            Get
                Return CStr(_stringEscapeTable(open))
            End Get
        End Property

        Private Shared Function LongestFirst(ByVal keys As ICollection) As String()
            Dim list As New List(Of String)
            For Each key As String In keys
                list.Add(key)
            Next
            list.Sort(Function(a, b) b.Length.CompareTo(a.Length))
            Return list.ToArray
        End Function

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not _disposed Then
                If disposing Then
                    For Each table As Hashtable In New Hashtable() {_keywordTable, _lineCommentTable, _blockCommentTable, _stringCloseTable, _stringEscapeTable}
                        table.Clear()
                    Next
                    _settings = Nothing
                End If
            End If
            _disposed = True
        End Sub
    End Class
End Namespace
