' Shows progress for a long-running job. Callers, possibly on another thread, send status text
' through ReportProgress or ReportStatus, which marshal it to the UI thread, and read Cancelled to
' see whether Abort was pressed. Closing the window runs an update check. After the first render,
' the title control is centred and its version refreshed.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Interop
Imports App
Namespace VScodePrint
Partial Class ProgressWindow2
    Private _done As Boolean = False
    Const WM_NCLBUTTONDOWN As Integer = &HA1
    Const HT_CAPTION As Integer = &H2
    Private _cancelled As Boolean = False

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
        Me.ucWindowTitle.Version = VersionText
        TranslateControls()
    End Sub

    Private Sub Window_MouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles Me.MouseDown
        If e.LeftButton = MouseButtonState.Pressed Then
            ReleaseCapture()
            SendMessage(
        DirectCast(PresentationSource.FromVisual(Me), HwndSource).Handle,
        WM_NCLBUTTONDOWN, HT_CAPTION, 0)
        End If
    End Sub

    ''' <summary>
    ''' Only sets the flag and refreshes; nothing here stops the work, and the flag is exposed
    ''' through Cancelled and never reset in this class.
    ''' </summary>
    Private Sub btnAbort_Click(sender As Object, e As RoutedEventArgs)
        _cancelled = True
        RefreshUi()
    End Sub

    Private Sub TranslateControls()
        ActiveHandler.Translate(Me, lblNotice, btnAbort)
    End Sub

    Public ReadOnly Property Cancelled As Boolean
        Get
            Return _cancelled
        End Get
    End Property

    Public Sub ReportProgress(status As String, progress As Single)
        ' BeginInvoke queues SetStatus on the window's dispatcher without waiting, so a worker
        ' thread may call this; the text appears once the UI thread runs the queued call.
        Me.Dispatcher.BeginInvoke(New UpdateCallback(Sub() SetStatus(status, progress)))
        RefreshUi()
    End Sub

    Public Sub SetStatus(status As String, progress As Single)
        txtStatus.Text = status
        btnAbort.IsEnabled = True
    End Sub

    Public Sub ReportStatus(status As String)
        ' Status-only updates pass -1 as the progress value.
        Me.ReportProgress(status, -1.0F)
    End Sub

    Private Sub WinGenerateProgress_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Dim checker As New UpdateChecker()
        Dim result As Boolean = checker.CheckForUpdates()
    End Sub

    Private Sub meContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        Dim CtrlWidth As Double = Me.ucWindowTitle.ActualWidth
        Dim CtrlHeight As Double = Me.ucWindowTitle.ActualHeight
        Dim BorderThickness As Double = 1
        ' Centres the title control inside a 1-unit border: a 402-wide window and a 200-wide title
        ' give (402 - 2 - 200) / 2 + 1 = 101.
        Dim XPos As Double = ((Me.ActualWidth - (BorderThickness * 2) - CtrlWidth) / 2) + BorderThickness
        Dim YPos As Double = ((Me.ActualHeight - (BorderThickness * 2) - CtrlHeight) / 2) + BorderThickness
        Canvas.SetLeft(Me.ucWindowTitle, XPos)
        Canvas.SetTop(Me.ucWindowTitle, YPos)
    End Sub

    Private Sub winUpdates_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        Dim checker As New UpdateChecker()
        Me.ucWindowTitle.Version = VersionText
    End Sub

End Class
End Namespace
