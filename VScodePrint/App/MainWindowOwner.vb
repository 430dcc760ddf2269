' Wraps the host IDE's main window handle as an IWin32Window so Windows Forms dialogs can take it
' as their owner.
Namespace App
Friend Class MainWindowOwner
    Implements System.Windows.Forms.IWin32Window

    Public Sub New()
    End Sub

    Public ReadOnly Property Handle As IntPtr Implements System.Windows.Forms.IWin32Window.Handle
        Get
            Return AddInGlobals.HostDte.MainWindow.HWnd
        End Get
    End Property

End Class
End Namespace
