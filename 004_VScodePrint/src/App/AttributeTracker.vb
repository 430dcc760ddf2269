Imports System.Xml

Namespace App
    Friend Class AttributeTracker

        Private ReadOnly msDocumentName As String = StringTable.GetString(23227)
        Private mDocument As XmlDocument = New XmlDocument
        Private mOriginalDocument As XmlDocument = New XmlDocument
        ''' <summary>
        ''' Carries the element name, the attribute name, and its old and new values.
        ''' </summary>
        Friend Event AttributeChanged As AttributeChangedHandler
        Friend Delegate Sub AttributeChangedHandler(Name As String, AttributeName As String, OldVAlue As String, NewValue As String)

    End Class
End Namespace
