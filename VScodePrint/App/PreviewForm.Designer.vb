Namespace App
Partial Friend Class PreviewForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.imgToolbar = New System.Windows.Forms.ImageList(Me.components)
        Me.imgOutlines = New System.Windows.Forms.ImageList(Me.components)
        Me.MainMenu1 = New System.Windows.Forms.MainMenu(Me.components)
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.S1PrintPreviewControl = New BelveNex.PrintPreview.S1PrintPreviewControl()
        Me.SuspendLayout()
        '
        'S1PrintPreviewControl
        '
        Me.S1PrintPreviewControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.S1PrintPreviewControl.Name = "S1PrintPreviewControl"
        '
        'PreviewForm
        '
        Me.ClientSize = New System.Drawing.Size(900, 700)
        Me.Controls.Add(Me.S1PrintPreviewControl)
        Me.Menu = Me.MainMenu1
        Me.Name = msMe
        Me.ResumeLayout(False)
    End Sub

End Class
End Namespace
