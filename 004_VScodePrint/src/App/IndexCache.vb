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
    End Class
End Namespace
