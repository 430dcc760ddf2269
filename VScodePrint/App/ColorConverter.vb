Namespace App
    ''' <summary>
    ''' Converts between the WPF colours of the windows and the System.Drawing colours that the
    ''' settings store.
    ''' </summary>
    Friend NotInheritable Class ColorConverter

        Private Sub New()
        End Sub

        Friend Shared Function ToStoredColor(ByVal value As System.Windows.Media.Color) As System.Drawing.Color
            Return System.Drawing.Color.FromArgb(value.A, value.R, value.G, value.B)
        End Function

        Friend Shared Function ToMediaColor(ByVal value As System.Drawing.Color) As System.Windows.Media.Color
            Return System.Windows.Media.Color.FromArgb(value.A, value.R, value.G, value.B)
        End Function
    End Class
End Namespace
