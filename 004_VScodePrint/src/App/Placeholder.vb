Namespace App
''' <summary>
''' Decodes the entries of the built-in key list (AddInGlobals.LicenseKeys).
''' </summary>
Friend Class Placeholder

    ''' <summary>
    ''' An entry is stored with spaces as placeholders; removing them gives the name or code that
    ''' the checks compare with.
    ''' </summary>
    Friend Shared Function Decode(ByVal Value As String) As String
        Return Replace(Value, " ", "")
    End Function

End Class
End Namespace
