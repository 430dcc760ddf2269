' A notice window with a Buy Now button, which opens a store page, and a Close button. Like the
' other borderless windows, it drags on a left mouse press, translates its controls on
' construction and centres its title control after the first render.
Option Explicit On
Option Infer On
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports App
Namespace VScodePrint
Partial Class NagWindow
    Const WM_NCLBUTTONDOWN As Integer = &HA1
    Const HT_CAPTION As Integer = &H2

    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Public Shared Function SendMessage(
    ByVal hWnd As IntPtr,
    ByVal Msg As Integer,
    ByVal wParam As Integer,
    ByVal lParam As Integer) _
    As Integer
    End Function
    <DllImport("user32.dll", EntryPoint:="ReleaseCapture")>
    Public Shared Function ReleaseCapture() As Boolean
    End Function

    Public Sub New()
        InitializeComponent()
        TranslateControls()
        Me.ucWindowTitle.Version = VersionText
    End Sub

    Private Sub Window_MouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles Me.MouseDown
        If e.LeftButton = MouseButtonState.Pressed Then
            ReleaseCapture()
            SendMessage(
        DirectCast(PresentationSource.FromVisual(Me), HwndSource).Handle,
        WM_NCLBUTTONDOWN, HT_CAPTION, 0)
        End If
    End Sub

    Private Sub meContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        Dim CtrlWidth As Double = Me.ucWindowTitle.ActualWidth
        Dim CtrlHeight As Double = Me.ucWindowTitle.ActualHeight
        Dim BorderThickness As Double = 1
        ' Half the space left inside a 1-unit border on each side, plus the border: height 202
        ' with a 100-high title gives (202 - 2 - 100) / 2 + 1 = 51.
        Dim XPos As Double = ((Me.ActualWidth - (BorderThickness * 2) - CtrlWidth) / 2) + BorderThickness
        Dim YPos As Double = ((Me.ActualHeight - (BorderThickness * 2) - CtrlHeight) / 2) + BorderThickness
        Canvas.SetLeft(Me.ucWindowTitle, XPos)
        Canvas.SetTop(Me.ucWindowTitle, YPos)
        ' VersionText may change after construction, so Version is set again.
        Me.ucWindowTitle.Version = VersionText
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub btnBuyNow_Click(sender As Object, e As RoutedEventArgs)
        Dim changeWindow As Process = Process.Start(
            New ProcessStartInfo("https://store.vendor.example/"))
        ' Marking the event handled stops the click from routing further up the element tree.
        e.Handled = True
    End Sub

    Private Sub TranslateControls()
        ActiveHandler.Translate(Me, lblNotice, btnClose, btnBuyNow)
    End Sub

End Class
End Namespace
