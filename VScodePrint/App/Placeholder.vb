Namespace App
''' <summary>
''' Decodes the entries of the built-in key list (AddInGlobals.LicenseKeys).
''' </summary>
Friend Class Placeholder

    ''' <summary>
    ''' The key list holds no entry, and no decoder is written for it: an entry is given back as
    ''' it stands.
    ''' </summary>
    Friend Shared Function Decode(ByVal Value As String) As String
        Return Value
    End Function

End Class
End Namespace
