' Declares the designer-side part of a Windows Forms preview form: its image lists, menu, tooltip,
' components container and a print preview control. The constructor runs InitializeComponent
' before anything else. The form exposes a PreviewClosing event and declares the delegate types
' for closing and refresh handlers.
Imports C1.Win.C1Report
Imports C1.C1Preview
Imports System.ComponentModel
Imports System.CodeDom.Compiler
Imports Microsoft
Imports System.Windows.Interop
Imports VScodePrint
Imports Microsoft.Win32
Imports EnvDTE80
Imports Microsoft.VisualBasic
Imports System

Namespace App
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Friend Class PreviewForm
    Inherits System.Windows.Forms.Form

    Friend WithEvents imgToolbar As System.Windows.Forms.ImageList
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Private components As System.ComponentModel.IContainer
    Friend WithEvents imgOutlines As System.Windows.Forms.ImageList
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
#Disable Warning CA1001 ' Types that own disposable fields should be disposable
    Friend WithEvents S1PrintPreviewControl As BelveNex.PrintPreview.S1PrintPreviewControl
#Enable Warning CA1001 ' Types that own disposable fields should be disposable

    Private Const msMe As String = "frmPreview"
    Private previewShown As Boolean
    ''' <summary>
    ''' Raised without arguments; handlers must match PreviewClosingHandler, a Sub that takes no
    ''' parameters.
    ''' </summary>
    Public Event PreviewClosing As PreviewClosingHandler

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Delegate Sub PreviewClosingHandler()
    Public Delegate Sub PreviewRefreshHandler()

End Class
End Namespace
