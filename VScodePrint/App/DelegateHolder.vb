Imports System.Windows.Threading

Namespace App
    ''' <summary>
    ''' Lets a window repaint while its own thread is busy.
    ''' </summary>
    Friend NotInheritable Class DelegateHolder

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Runs the element's dispatcher down to render priority, so its changes are drawn now.
        ''' </summary>
        Friend Shared Sub ForceRefresh(ByVal element As System.Windows.UIElement)
            element.Dispatcher.Invoke(DispatcherPriority.Render, New UpdateCallback(Sub()
                                                                                       End Sub))
        End Sub
    End Class
End Namespace
