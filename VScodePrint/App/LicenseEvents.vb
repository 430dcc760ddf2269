Imports System.Windows.Forms

Namespace App
''' <summary>
''' Declares change events for the licence fields. Each delegate fixes its argument type, for
''' example the version as a Short and the registration date as a String.
''' </summary>
Friend Class LicenseEvents

    Friend Event VersionChanged As VersionHandler
    Friend Event UserChanged As UserHandler
    Friend Event KeyChanged As KeyHandler
    Friend Event ProductCodeChanged As ProductCodeHandler
    Friend Event RegistrationDateChanged As RegistrationDateHandler

    Friend Delegate Sub VersionHandler(ByVal Version As Short)
    Friend Delegate Sub UserHandler(ByVal User As String)
    Friend Delegate Sub KeyHandler(ByVal Key As String)
    Friend Delegate Sub ProductCodeHandler(ByVal ProductCode As AddInGlobals.PrintCommand)
    Friend Delegate Sub RegistrationDateHandler(ByVal RegisteredDate As String)

    ''' <summary>
    ''' Checks a name and code and reports the result through the events above. The algorithm
    ''' that turns them into a licence belongs to the maker's licence service, which cannot be
    ''' reached here, so every name and code is refused: no licensee, key, version or date, and
    ''' the Unregistered level.
    ''' </summary>
    Friend Sub GetRegistrationLevel(ByVal RegisteredTo As String, ByVal Code As String)
        RaiseEvent UserChanged("")
        RaiseEvent VersionChanged(0)
        RaiseEvent KeyChanged("")
        RaiseEvent RegistrationDateChanged("")
        RaiseEvent ProductCodeChanged(AddInGlobals.PrintCommand.Unregistered)
    End Sub

End Class
End Namespace
