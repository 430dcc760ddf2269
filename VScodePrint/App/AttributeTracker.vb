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
        Friend Delegate Sub AttributeChangedHandler(Name As String, AttributeName As String, OldValue As String, NewValue As String)

        ''' <summary>
        ''' Copies every value of the snapshot back into the settings file, raising AttributeChanged
        ''' for each one that changes, and reloads the active settings from it. A missing or broken
        ''' settings file is written anew. False when the snapshot is missing, broken or not a
        ''' settings document.
        ''' </summary>
        Friend Function Restore(ByVal snapshotFile As String, ByVal settingsFile As String) As Boolean
            Try
                If Not IO.File.Exists(snapshotFile) Then Return False
                mOriginalDocument = New XmlDocument
                mOriginalDocument.Load(snapshotFile)
                If mOriginalDocument.DocumentElement.Name <> msDocumentName Then Return False
                mDocument = New XmlDocument
                Try
                    mDocument.Load(settingsFile)
                Catch ex As Exception
                    mDocument = New XmlDocument
                End Try
                If mDocument.DocumentElement Is Nothing OrElse mDocument.DocumentElement.Name <> msDocumentName Then
                    mDocument.RemoveAll()
                    mDocument.AppendChild(mDocument.CreateElement(msDocumentName))
                End If
                CopyAttributes(mOriginalDocument.DocumentElement, mDocument.DocumentElement)
                mDocument.Save(settingsFile)
                If AddInGlobals.ActiveSink IsNot Nothing Then AddInGlobals.ActiveSink.LoadSettings(settingsFile)
                Return True
            Catch ex As Exception
                AddInGlobals.HandleExceptionSilently(ex, msDocumentName)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Copies the attributes of source to target, then each child element to the target's
        ''' child of the same name and position among its namesakes, added when it is missing.
        ''' </summary>
        Private Sub CopyAttributes(ByVal source As XmlElement, ByVal target As XmlElement)
            For Each attribute As XmlAttribute In source.Attributes
                Dim oldValue As String = target.GetAttribute(attribute.Name)
                If Not target.HasAttribute(attribute.Name) OrElse oldValue <> attribute.Value Then
                    target.SetAttribute(attribute.Name, attribute.Value)
                    RaiseEvent AttributeChanged(target.Name, attribute.Name, oldValue, attribute.Value)
                End If
            Next
            Dim seen As New Dictionary(Of String, Integer)
            For Each child As XmlNode In source.ChildNodes
                If TypeOf child Is XmlElement Then
                    Dim position As Integer = If(seen.ContainsKey(child.Name), seen(child.Name) + 1, 0)
                    seen(child.Name) = position
                    Dim peer As XmlElement = Nothing
                    Dim count As Integer = 0
                    For Each candidate As XmlNode In target.ChildNodes
                        If TypeOf candidate Is XmlElement AndAlso candidate.Name = child.Name Then
                            If count = position Then peer = DirectCast(candidate, XmlElement) : Exit For
                            count += 1
                        End If
                    Next
                    If peer Is Nothing Then peer = DirectCast(target.AppendChild(mDocument.CreateElement(child.Name)), XmlElement)
                    CopyAttributes(DirectCast(child, XmlElement), peer)
                End If
            Next
        End Sub

    End Class
End Namespace
