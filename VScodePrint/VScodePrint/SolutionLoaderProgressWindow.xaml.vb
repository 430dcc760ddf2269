' Shows a borderless WPF window that reports status while a solution loads. Cancellation is polled
' rather than event-driven: btnAbort_Click only records the request in m_Cancel, and callers read
' it through Cancelled. As in the Smart Format window, a left-button press anywhere on the window
' starts a caption drag through ReleaseCapture and SendMessage.
Imports System.Windows
Imports App

Namespace VScodePrint
Friend Class SolutionLoaderProgressWindow
    Inherits Window
    ''' <summary>
    ''' &amp;HA1 and &amp;H2 are the same WM_NCLBUTTONDOWN and HT_CAPTION values as 161 and 2 in
    ''' SmartFormatProgressWindow.
    ''' </summary>
    Private Const WM_NCLBUTTONDOWN As Integer = &HA1
    Private Const HT_CAPTION As Integer = &H2

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")> Public Shared Function SendMessage(ByVal hWnd As System.IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function

    <System.Runtime.InteropServices.DllImportAttribute("user32.dll")> Public Shared Function ReleaseCapture() As Boolean
    End Function
    Private m_Cancel As Boolean = False
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Theme-aware foregrounds are applied to the window, the Abort button and the notice label
        ' before the version text is set.
        SetupThemeResourceDictionaries()
        ' Add any initialization after the InitializeComponent() call.
        Me.ucWindowTitle.Version = AddInGlobals.VersionText
    End Sub

    Private Sub Window_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        If (e.LeftButton = System.Windows.Input.MouseButtonState.Pressed) Then
            Dim Release As Boolean = ReleaseCapture()
            Dim Result As Integer = SendMessage(DirectCast(System.Windows.PresentationSource.FromVisual(Me), System.Windows.Interop.HwndSource).Handle, WM_NCLBUTTONDOWN, HT_CAPTION, 0)
        End If
    End Sub

    Private Sub ucWindowTitle_Loaded(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub btnAbort_Click(sender As Object, e As RoutedEventArgs)
        ' Once set, the flag is never cleared in this class, so Cancelled stays True for the life
        ' of the window.
        m_Cancel = True
    End Sub

    Private Sub SetupThemeResourceDictionaries()
        AddInGlobals.ActiveHandler.cpThemeAwareForegrounds(Me, btnAbort, lblNotice)
    End Sub
    Public ReadOnly Property Cancelled As Boolean
        Get
            Return m_Cancel
        End Get
    End Property

    Public Sub ShowStatusWithAbort(Message As String)
        Me.txtStatus.Text = Message
        ' Only this method enables the Abort button; SetStatus leaves its enabled state as it is.
        btnAbort.IsEnabled = True
        DelegateHolder.ForceRefresh(Me.txtStatus)
    End Sub
    Friend Sub SetStatus(Message As String)
        Me.txtStatus.Text = Message
        DelegateHolder.ForceRefresh(Me.txtStatus)
    End Sub
    Friend Sub SetNotice(Message As String)
        ' Unlike the status setters, this one does not force a refresh, so the notice may not
        ' appear until the UI thread is free.
        Me.lblNotice.Text = Message
    End Sub

    Private Sub WinSolutionLoaderProgress_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        Me.ucWindowTitle.Version = AddInGlobals.VersionText
    End Sub

    Friend Enum LoaderMode As Integer
        Standard = 0
        Alternate = 1
    End Enum

End Class
End Namespace
