' Holds three XML documents, a culture name, two ReadOnly byte arrays and a Loaded flag. The
' constructor sets the culture from the string table and gives each document a new, empty
' XmlDocument with no root element, so MainDocument and CultureDocument do not return Nothing.
' Loaded starts False.
Imports System.Xml

Namespace App
    Partial Friend Class ResourceDocuments
        Implements IDisposable

        Private ReadOnly _moduleName As String
        Private _mainDocument As XmlDocument
        Private _defaultDocument As XmlDocument
        Private _cultureDocument As XmlDocument
        Private ReadOnly _key As Byte()
        Private ReadOnly _iv As Byte()
        Private _culture As String
        Private _disposed As Boolean
        Private _loaded As Boolean

        Friend Sub New()
            _moduleName = StringTable.GetString(13692)
            ' Placeholder key material; supply the real values.
            _key = New Byte(31) {}
            _iv = New Byte(15) {}
            Culture = StringTable.GetString(7121)
            _mainDocument = New XmlDocument()
            _defaultDocument = New XmlDocument()
            _cultureDocument = New XmlDocument()
            Loaded = False
        End Sub

        Friend ReadOnly Property MainDocument() As XmlDocument
            Get
                Return _mainDocument
            End Get
        End Property

        Friend ReadOnly Property CultureDocument() As XmlDocument
            Get
                Return _cultureDocument
            End Get
        End Property

        Friend Property Culture() As String
            Get
                Return _culture
            End Get
            Set(ByVal value As String)
                _culture = value
            End Set
        End Property

        ''' <summary>
        ''' Calls Dispose(True) and then GC.SuppressFinalize, the usual disposal pattern, so the
        ''' finalizer does not run afterwards.
        ''' </summary>
        Friend Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

        Public Property Loaded() As Boolean
            Get
                Return _loaded
            End Get
            Set(ByVal value As Boolean)
                _loaded = value
            End Set
        End Property
    End Class
End Namespace
