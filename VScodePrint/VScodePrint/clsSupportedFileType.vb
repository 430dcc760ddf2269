' Maps file extensions to AddInGlobals.SourceLanguage values in a DictionaryBase keyed by
' upper-cased extension, with a LanguageMapping as each value. LoadSupportedTypes reads an XML
' file from the data folder and passes each node's extension and language name to AddExtension,
' which turns the name into a SourceLanguage. Lookups upper-case their argument before searching,
' so they match keys added through AddExtension regardless of case. GetItemLanguage and
' IsSupportedItem take a host project item's extension and ask the shared
' AddInGlobals.SupportedFileType instance.
Imports System.IO
Imports System.Xml
Imports App

Namespace VScodePrint
    Public Class clsSupportedFileType
        Inherits DictionaryBase

        Private ReadOnly _moduleName As String
        Private _document As XmlDocument

        Public Sub New()
            _moduleName = StringTable.GetString(7873)
        End Sub

        Friend Sub LoadSupportedTypes()
            AddInGlobals.WriteLog()
            Dim errorInfo As String = ""
            Try
                AddInGlobals.Logger.WriteEntry(_moduleName, StringTable.GetString(3789), "")
                _document = New XmlDocument()
                Dim fileName As String = Path.Combine(AddInGlobals.GetDataFolder(), StringTable.GetString(7464))
                ' A missing file is only logged. Entries already in the collection stay, and no
                ' error is shown.
                If File.Exists(fileName) Then
                    _document.Load(fileName)
                    ' Each selected node must carry both attributes. A missing one throws, and the
                    ' catch below stops the load with the earlier nodes already added.
                    Dim nodes As XmlNodeList = _document.SelectNodes(StringTable.GetString(7515))
                    For Each node As XmlNode In nodes
                        Dim extension As String = node.Attributes(StringTable.GetString(7546)).Value.ToLower(AddInGlobals.InvariantCulture)
                        Dim languageName As String = node.Attributes(StringTable.GetString(7573)).Value.ToLower(AddInGlobals.InvariantCulture)
                        ' Skips an extension that is already present, comparing upper-cased but
                        ' untrimmed text. Only text with extra spaces reaches AddExtension's
                        ' replacement of an existing key.
                        If Not ContainsExtension(extension) Then
                            AddExtension(extension, languageName)
                        End If
                    Next
                Else
                    AddInGlobals.WriteLog(String.Format(StringTable.GetString(7590), fileName), "")
                End If
            Catch ex As Exception
                AddInGlobals.ShowMessage(ex, errorInfo)
            End Try
        End Sub

        Friend Sub AddExtension(ByVal extension As String, ByVal languageName As String)
            ' Both values are trimmed and upper-cased, so " .vb " becomes ".VB" before it is used
            ' as a key.
            extension = extension.Trim().ToUpper(AddInGlobals.InvariantCulture)
            languageName = languageName.Trim().ToUpper(AddInGlobals.InvariantCulture)
            Dim language As AddInGlobals.SourceLanguage
            Dim mapping As LanguageMapping
            ' The first matching Case decides, and several Cases map to the same language. A name
            ' that matches none still stores the extension, as UNKNOWN.
            Select Case languageName
                Case StringTable.GetString(7744)
                    language = AddInGlobals.SourceLanguage.BASIC
                Case StringTable.GetString(7755)
                    language = AddInGlobals.SourceLanguage.Cpp
                Case StringTable.GetString(5305)
                    language = AddInGlobals.SourceLanguage.Cpp
                Case StringTable.GetString(7762)
                    language = AddInGlobals.SourceLanguage.CSHARP
                Case StringTable.GetString(7775)
                    language = AddInGlobals.SourceLanguage.CSS
                Case StringTable.GetString(7782)
                    language = AddInGlobals.SourceLanguage.FSHARP
                Case StringTable.GetString(4906), StringTable.GetString(7795)
                    language = AddInGlobals.SourceLanguage.Html
                Case StringTable.GetString(7806)
                    language = AddInGlobals.SourceLanguage.CSHARP
                Case StringTable.GetString(7813)
                    language = AddInGlobals.SourceLanguage.JAVASCRIPT
                Case StringTable.GetString(7834)
                    language = AddInGlobals.SourceLanguage.SQL
                Case StringTable.GetString(5021)
                    language = AddInGlobals.SourceLanguage.Xaml
                Case StringTable.GetString(4973)
                    language = AddInGlobals.SourceLanguage.XML
                Case StringTable.GetString(7841)
                    language = AddInGlobals.SourceLanguage.XML
                Case StringTable.GetString(7850), StringTable.GetString(7857)
                    language = AddInGlobals.SourceLanguage.XML
                Case StringTable.GetString(7864)
                    language = AddInGlobals.SourceLanguage.TEXT
                Case Else
                    language = AddInGlobals.SourceLanguage.UNKNOWN
            End Select
            ' Indexing the inner dictionary with a missing key yields Nothing, so a new extension
            ' skips the replacement check.
            mapping = CType(Dictionary(extension), LanguageMapping)
            If mapping IsNot Nothing Then
                Dim currentLanguage As AddInGlobals.SourceLanguage = mapping.Language
                ' A known extension with a different language is removed so that the lines below
                ' re-add it; with the same language, the existing mapping is kept. For example, an
                ' extension stored as Cpp and re-added with a name that maps to XML ends up as
                ' XML.
                If Dictionary.Contains(extension) AndAlso currentLanguage <> language Then
                    Dictionary.Remove(extension)
                End If
            End If
            If Not Dictionary.Contains(extension) Then
                Dictionary.Add(extension, New LanguageMapping(extension, language))
            End If
        End Sub

        ''' <summary>
        ''' Unlike AddExtension, this does no trimming or upper-casing. A key added in lower case is
        ''' not found by ContainsExtension or Item, and an existing key makes Add throw
        ''' ArgumentException.
        ''' </summary>
        Friend Sub AddEntry(ByVal extension As String, ByVal language As AddInGlobals.SourceLanguage)
            Dictionary.Add(extension, New LanguageMapping(extension, language))
        End Sub

        ''' <summary>
        ''' Upper-cases with the invariant culture before searching, so ".vb" looks up ".VB".
        ''' </summary>
        Friend Function ContainsExtension(ByVal extension As String) As Boolean
            Return Dictionary.Contains(extension.ToUpper(AddInGlobals.InvariantCulture))
        End Function

        Friend Sub ClearEntries()
            Dictionary.Clear()
        End Sub

        Friend Function GetItemLanguage(ByVal item As EnvDTE.ProjectItem) As AddInGlobals.SourceLanguage
            Dim language As AddInGlobals.SourceLanguage = AddInGlobals.SourceLanguage.UNKNOWN
            If item IsNot Nothing Then
                ' Path.GetExtension keeps the leading dot and returns "" for a name without an
                ' extension, so keys must be stored with their dot to match.
                Dim extension As String = Path.GetExtension(AddInGlobals.GetFullPath(item))
                ' Looks up through the shared AddInGlobals.SupportedFileType, not through Me.
                language = AddInGlobals.SupportedFileType.GetLanguageByExtension(extension.ToUpper(AddInGlobals.InvariantCulture))
            End If
            Return language
        End Function

        Friend Function IsSupportedItem(ByVal item As EnvDTE.ProjectItem) As Boolean
            Dim supported As Boolean
            If item IsNot Nothing Then
                Dim extension As String = Path.GetExtension(AddInGlobals.GetFullPath(item)).ToUpper(AddInGlobals.InvariantCulture)
                ' An extension stored with the UNKNOWN language counts as unsupported, the same as
                ' one not stored at all.
                supported = Not (AddInGlobals.SupportedFileType.GetLanguageByExtension(extension.ToUpper(AddInGlobals.InvariantCulture)) = AddInGlobals.SourceLanguage.UNKNOWN)
            Else
                supported = False
            End If
            Return supported
        End Function

        Public Function Keys() As ICollection
            ' Returns the keys as stored, which are upper-case for those added through
            ' AddExtension.
            Return Dictionary.Keys
        End Function

        Friend Function GetLanguageByExtension(ByVal extension As String) As AddInGlobals.SourceLanguage
            Dim language As AddInGlobals.SourceLanguage
            ' A missing extension gives UNKNOWN instead of an error.
            If ContainsExtension(extension) Then
                language = Me.Item(extension).Language
            Else
                language = AddInGlobals.SourceLanguage.UNKNOWN
            End If
            Return language
        End Function

        Default Friend ReadOnly Property Item(ByVal extension As String) As LanguageMapping
            Get
                Dim mapping As LanguageMapping
                ' Returns Nothing for an extension that is not present, so callers must check
                ' before using the mapping.
                If ContainsExtension(extension) Then
                    mapping = CType(Dictionary(extension.ToUpper(AddInGlobals.InvariantCulture)), LanguageMapping)
                Else
                    mapping = Nothing
                End If
                Return mapping
            End Get
        End Property
    End Class
End Namespace
