Namespace App
    Friend Class IndexCache
        Private ReadOnly _moduleName As String
        ''' <summary>
        ''' String keys use the default comparer, so they are case-sensitive.
        ''' </summary>
        Private ReadOnly _entries As Dictionary(Of String, C1.C1Preview.IndexEntry)

        Public Sub New()
            _moduleName = StringTable.GetString(8094)
            _entries = New Dictionary(Of String, C1.C1Preview.IndexEntry)()
        End Sub
        ''' <summary>
        ''' Adds an occurrence of term at target (a member's first printed line), making the entry
        ''' on the term's first use.
        ''' </summary>
        Friend Sub Add(ByVal term As String, ByVal target As C1.C1Preview.RenderObject)
            Dim entry As C1.C1Preview.IndexEntry = Nothing
            If Not _entries.TryGetValue(term, entry) Then
                entry = New C1.C1Preview.IndexEntry(term)
                _entries.Add(term, entry)
            End If
            entry.Occurrences.Add(New C1.C1Preview.IndexEntryOccurrence(target))
        End Sub

        ''' <summary>
        ''' The entries in the order of their terms, for the printed index.
        ''' </summary>
        Friend ReadOnly Property Entries As List(Of C1.C1Preview.IndexEntry)
            Get
                Return _entries.OrderBy(Function(e) e.Key, StringComparer.CurrentCultureIgnoreCase).Select(Function(e) e.Value).ToList
            End Get
        End Property

        ''' <summary>
        ''' Forgets every entry, once their index is printed.
        ''' </summary>
        Friend Sub Clear()
            _entries.Clear()
        End Sub
    End Class
End Namespace
