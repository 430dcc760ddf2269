' Derives from AxHost because AxHost's shared GetIPictureDispFromPicture is protected.
' GetPictureDisp uses it to turn a System.Drawing.Image into a COM IPictureDisp.
Imports App

Namespace VScodePrint
    Public Class ImageToPictureDispConverter
        Inherits System.Windows.Forms.AxHost

        Friend Sub New()
            MyBase.New(StringTable.GetString(7914))
        End Sub

        Friend Function GetPictureDisp(ByVal image As System.Drawing.Image) As stdole.IPictureDisp
            Return CType(System.Windows.Forms.AxHost.GetIPictureDispFromPicture(image), stdole.IPictureDisp)
        End Function
    End Class
End Namespace
