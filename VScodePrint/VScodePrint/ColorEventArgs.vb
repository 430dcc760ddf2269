' Carries one Color through an event; the value is fixed at construction and exposed read-only.
Namespace VScodePrint
Public Class ColorEventArgs
    Inherits EventArgs

    Private m_color As Color

    Public Sub New(ByVal newcolor As Color)
        m_color = newcolor
    End Sub

    Public ReadOnly Property color As Color
        Get
            Return m_color
        End Get
    End Property

End Class
End Namespace
