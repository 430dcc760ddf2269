Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Xml
Imports Microsoft.VisualStudio.PlatformUI

Namespace App
    Partial Friend Class ResourceDocuments

        ''' <summary>
        ''' The language documents are embedded in the assembly under this prefix. The main
        ''' document lists the languages, each with its document, and names the default one.
        ''' </summary>
        Private Const ResourcePrefix As String = "Languages."
        Private Const MainDocumentName As String = "Languages.xml"

        ''' <summary>
        ''' Loads the main document, the default language document and the document of language.
        ''' A language that the main document does not list gets the default document. Failures
        ''' are shown when showErrors is True and only logged otherwise; Loaded then stays False.
        ''' </summary>
        Friend Function LoadLanguage(ByVal language As String, ByVal showErrors As Boolean) As Boolean
            Try
                _mainDocument = LoadDocument(MainDocumentName)
                Dim defaultLanguage As String = _mainDocument.DocumentElement.GetAttribute("Default")
                _defaultDocument = LoadDocument(DocumentName(defaultLanguage))
                Dim fileName As String = DocumentName(language)
                If fileName = "" Then
                    _cultureDocument = _defaultDocument
                    Culture = defaultLanguage
                Else
                    _cultureDocument = LoadDocument(fileName)
                    Culture = language
                End If
                Loaded = True
            Catch ex As Exception
                Loaded = False
                If showErrors Then
                    AddInGlobals.ShowMessage(ex, _moduleName)
                Else
                    AddInGlobals.HandleExceptionSilently(ex, _moduleName)
                End If
            End Try
            Return Loaded
        End Function

        ''' <summary>
        ''' The text of the current language for text, or text itself when no document holds it.
        ''' </summary>
        Friend Function Translate(ByVal text As String) As String
            Return FindText("", text)
        End Function

        ''' <summary>
        ''' Looks text up in the group of code first, then among the general texts.
        ''' </summary>
        Friend Function Translate(ByVal code As AddInGlobals.CommandCode, ByVal text As String) As String
            Return FindText(code.ToString(), text)
        End Function

        ''' <summary>
        ''' Replaces the caption of each control by its translation, looked up in the group named
        ''' after the owner's class first. Controls without a text caption are left as they are.
        ''' </summary>
        Friend Sub Translate(ByVal owner As Object, ByVal ParamArray controls() As Object)
            Dim group As String = owner.GetType().Name
            For Each control As Object In controls
                If TypeOf control Is HeaderedContentControl AndAlso TypeOf control.Header Is String Then
                    control.Header = FindText(group, control.Header)
                ElseIf TypeOf control Is ContentControl AndAlso TypeOf control.Content Is String Then
                    control.Content = FindText(group, control.Content)
                ElseIf TypeOf control Is TextBlock Then
                    control.Text = FindText(group, control.Text)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Gives the control its translated caption as tooltip.
        ''' </summary>
        Friend Sub SetStaticTooltip(ByVal owner As Object, ByVal control As ContentControl)
            control.ToolTip = FindText(owner.GetType().Name, CStr(control.Content))
        End Sub

        ''' <summary>
        ''' Binds the element to the owner, whatever data context its parents have.
        ''' </summary>
        Friend Sub SetStaticDataContext(ByVal owner As Object, ByVal element As FrameworkElement)
            element.DataContext = owner
        End Sub

        ''' <summary>
        ''' Lets the foreground of each control follow the text colour of the Visual Studio theme.
        ''' </summary>
        Friend Sub cpThemeAwareForegrounds(ByVal owner As Object, ByVal ParamArray controls() As FrameworkElement)
            For Each control As FrameworkElement In controls
                control.SetResourceReference(TextElement.ForegroundProperty, EnvironmentColors.ToolWindowTextBrushKey)
            Next
        End Sub

        Private Function FindText(ByVal group As String, ByVal key As String) As String
            If Not Loaded Then LoadLanguage(Culture, False)
            For Each document As XmlDocument In New XmlDocument() {_cultureDocument, _defaultDocument}
                If document.DocumentElement Is Nothing Then Continue For
                Dim found As XmlElement = Nothing
                If group <> "" Then found = FindEntry(document.DocumentElement.SelectSingleNode("Group[@Code='" & group & "']"), key)
                If found Is Nothing Then found = FindEntry(document.DocumentElement, key)
                If found IsNot Nothing Then Return found.InnerText
            Next
            Return key
        End Function

        Private Shared Function FindEntry(ByVal parent As XmlNode, ByVal key As String) As XmlElement
            If parent Is Nothing Then Return Nothing
            For Each entry As XmlElement In parent.SelectNodes("Text")
                If entry.GetAttribute("Key") = key Then Return entry
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The document of language as the main document lists it, or "" when it is not listed.
        ''' </summary>
        Private Function DocumentName(ByVal language As String) As String
            For Each entry As XmlElement In _mainDocument.DocumentElement.SelectNodes("Language")
                If String.Equals(entry.GetAttribute("Code"), language, StringComparison.OrdinalIgnoreCase) Then Return entry.GetAttribute("File")
            Next
            Return ""
        End Function

        Private Shared Function LoadDocument(ByVal fileName As String) As XmlDocument
            Dim document As New XmlDocument()
            Using stream As Stream = GetType(ResourceDocuments).Assembly.GetManifestResourceStream(ResourcePrefix & fileName)
                If stream Is Nothing Then Throw New FileNotFoundException(ResourcePrefix & fileName)
                document.Load(stream)
            End Using
            Return document
        End Function

        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not _disposed Then
                If disposing Then
                    _mainDocument = New XmlDocument()
                    _defaultDocument = New XmlDocument()
                    _cultureDocument = New XmlDocument()
                    Loaded = False
                End If
            End If
            _disposed = True
        End Sub
    End Class
End Namespace
