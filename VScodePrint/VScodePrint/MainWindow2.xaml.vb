' Builds the version text shown in the title control from the executing assembly's metadata and a
' resource format, and keeps it in AddInGlobals.VersionText. The constructor sets that text once,
' and ContentRendered sets it again after centering the title control on the window. A left-button
' press anywhere the window receives MouseDown hands the drag over to Windows so the window moves.
' PostStatus queues the text update on the window's dispatcher and also passes it straight to
' Commands.SetRichStatus on the caller's thread.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Threading
Imports App

Namespace VScodePrint
Partial Friend Class MainWindow2

    ''' <summary>
    ''' Win32 non-client left-button-down message; paired with HT_CAPTION, Windows handles the press
    ''' as if the title bar were grabbed.
    ''' </summary>
    Const WM_NCLBUTTONDOWN As Integer = 161
    Const HT_CAPTION As Integer = 2

    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function

    <DllImport("user32.dll", EntryPoint:="ReleaseCapture")>
    Public Shared Function ReleaseCapture() As Boolean
    End Function

    Sub New()
        InitializeComponent()

        Dim ai As New ApplicationServices.AssemblyInfo(Reflection.Assembly.GetExecutingAssembly())
        Dim strTitle As String
        If ai.Title.Length > 0 Then
            strTitle = ai.Title
        Else
            strTitle = System.IO.Path.GetFileNameWithoutExtension(ai.AssemblyName)
        End If

        AddInGlobals.ProductName = ai.ProductName
        ' The format string receives major, minor, build and revision as arguments 0 to 3, and the
        ' edition label is then put in front.
        AddInGlobals.VersionText = String.Format(My.Resources.rs_Version, ai.Version.Major, ai.Version.Minor, ai.Version.Build, ai.Version.Revision)
        AddInGlobals.VersionText = My.Resources.rs_EditionLabel & AddInGlobals.VersionText
        ucWindowTitle.Version = AddInGlobals.VersionText
    End Sub

    Private Sub Window_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        If e.LeftButton = MouseButtonState.Pressed Then
            Dim bRCRet As Boolean
            ' Releasing mouse capture first lets the system's move loop own the mouse; both return
            ' values are kept but never checked.
            bRCRet = ReleaseCapture()

            Dim iSM As Integer
            ' The HwndSource only exists once the window has a Win32 handle, which is true by the
            ' time it receives mouse input.
            Dim hwndSource = DirectCast(PresentationSource.FromVisual(Me), System.Windows.Interop.HwndSource)
            iSM = SendMessage(hwndSource.Handle, WM_NCLBUTTONDOWN, _
                        HT_CAPTION, 0)

        End If
    End Sub

    Private Sub meContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        Dim Width As Integer = CInt(ucWindowTitle.ActualWidth)
        Dim Height As Integer = CInt(ucWindowTitle.ActualHeight)

        Dim BorderWidth As Integer = 1
        ' Centers inside a 1-pixel border, e.g. window 402 wide and title 200 wide gives
        ' (402-2-200)/2+1 = 101.
        Dim CanvasLeft As Double = (Me.ActualWidth - (BorderWidth * 2) - Width) / 2 + BorderWidth
        Dim CanvasTop As Integer = CInt((Me.ActualHeight - (BorderWidth * 2) - Height) / 2 + BorderWidth)

        Canvas.SetLeft(ucWindowTitle, CanvasLeft)
        Canvas.SetTop(ucWindowTitle, CanvasTop)

        ucWindowTitle.Version = AddInGlobals.VersionText
    End Sub

    Public Sub PostStatus(strMsg As String, sngProgress As Single)
        ' BeginInvoke queues the label update on the UI thread, so this can be called from a
        ' worker thread without blocking.
        Dim op As DispatcherOperation = Dispatcher.BeginInvoke(New UpdateCallback(Sub() SetStatusText(strMsg, sngProgress)))
        Commands.SetRichStatus(strMsg)
    End Sub
    Public Sub SetStatusText(strMsg As String, sngProgress As Single)
        txtStatus.Text = strMsg
    End Sub
    ''' <summary>
    ''' -1 is passed as the progress argument when no progress is given.
    ''' </summary>
    Public Sub PostStatus(strMsg As String)
        PostStatus(strMsg, -1)
    End Sub

End Class
End Namespace
