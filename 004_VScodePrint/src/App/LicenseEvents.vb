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

End Class
End Namespace
