Namespace VScodePrint
<System.Windows.Markup.ContentProperty("")>
Public Class ucCopyright

    Private Sub hyperlink_RequestNavigate(ByVal sender As Object,
                                          ByVal e As System.Windows.Navigation.RequestNavigateEventArgs)

        System.Diagnostics.Process.Start(New System.Diagnostics.ProcessStartInfo(e.Uri.AbsoluteUri))
        ' Marking the event handled stops WPF from also attempting the navigation.
        e.Handled = True
    End Sub

End Class
End Namespace
