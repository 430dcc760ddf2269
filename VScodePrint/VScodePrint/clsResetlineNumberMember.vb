' Holds a start line, an end line and an offset as plain fields, with no behavior.
Imports EnvDTE
Imports Microsoft.VisualStudio.Shell.Interop
Imports EnvDTE80

Namespace VScodePrint
    Public Class clsResetlineNumberMember
        Friend StartLine As Integer
        Friend EndLine As Integer
        Friend Offset As Integer
        Sub New()

        End Sub

    End Class
End Namespace
