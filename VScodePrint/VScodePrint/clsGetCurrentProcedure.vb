' Declares an empty public class with only a parameterless constructor.
Namespace VScodePrint
    Public Class clsGetCurrentProcedure
        Public Sub New()
        End Sub
    End Class
End Namespace
