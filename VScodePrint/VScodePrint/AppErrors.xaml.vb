' Shows a modal error report that the user can send by email. ShowError fills the subject and body
' from the exception, a note and the executing assembly's name and version, logs that text and
' opens the window as a dialog. Send URL-encodes the subject and body into a mailto link and
' launches it through the shell. A left mouse press anywhere drags the window through Win32
' messages, and its controls are translated on Load.
Option Explicit On
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Interop
Imports App
Namespace VScodePrint
Partial Class ErrorReportWindow
    ''' <summary>
    ''' Sent with HT_CAPTION, this non-client button-down message makes the system treat a press as
    ''' one on the title bar and start a window move.
    ''' </summary>
    Const WM_NCLBUTTONDOWN As Integer = &HA1
    Const HT_CAPTION As Integer = &H2
    Private reportBody As String = ""
    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Public Shared Function SendMessage(
    ByVal hWnd As IntPtr,
    ByVal Msg As Integer,
    ByVal wParam As Integer,
    ByVal lParam As Integer) _
    As Integer
    End Function
    <DllImport("user32.dll", EntryPoint:="ReleaseCapture")>
    Public Shared Function ReleaseCapture() _
        As Boolean
    End Function

    Public Sub New()
        InitializeComponent()
        Me.ucWindowTitle.Version = VersionText
        Me.Title = ""
    End Sub

    Private Sub Window_MouseDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles Me.MouseDown
        If e.LeftButton = MouseButtonState.Pressed Then
            ' Releases WPF's mouse capture so the system-driven move can follow the pointer.
            ReleaseCapture()
            SendMessage(
        DirectCast(PresentationSource.FromVisual(Me), HwndSource).Handle,
        WM_NCLBUTTONDOWN, HT_CAPTION, 0)
        End If
    End Sub
    Private Sub winError_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        TranslateControls()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub
    Private Sub TranslateControls()
        ActiveHandler.Translate(Me, grpEmailDetails, txtNotice, txtNoticeBottom, btnSend, btnClose)
    End Sub
    Private Function LaunchEMail(mailToURL As String) As Boolean
        ' UseShellExecute lets the shell open the mailto link with the registered mail program;
        ' disposing the Process object afterwards does not end that program.
        Dim proc As New Process()
        With proc.StartInfo
            .FileName = mailToURL
            .UseShellExecute = True
            .RedirectStandardOutput = False
        End With
        proc.Start()
        proc.Dispose()
        Return True
    End Function

    Private Sub btnSend_Click(eventSender As System.Object, eventArgs As System.EventArgs)
        Dim s As String = ""
        Try
            ' Subject and body are encoded separately, so an & or ? in the text cannot break the
            ' query string.
            s = "mailto:" + UrlEncode("support@vendor.example") + "?subject=" + UrlEncode(txtSubject.Text)
            s += "&body=" + UrlEncode(txtBody.Text)
            Dim success As Boolean = LaunchEMail(s)
        Catch ex As Exception
            Dim ret As MsgBoxResult = ShowMessage(String.Format(ActiveHandler.Translate(CommandCode.InvalidEmail, "Email address is invalid: {0}"), ex.Message), "", MsgBoxStyle.Critical)
        End Try
        ' Set even when launching failed; later ShowError calls return at once while IsErrorReported stays
        ' True. Close alone leaves it unset.
        IsErrorReported = True
        Me.Close()
    End Sub

    Friend Function UrlEncode(ByVal s As String) As String
        'Convert to URLEncoding, format EM%20AC%20P%20TI
        Dim sNew As String = ""
        Dim sAdd As String = ""
        Dim sHex As String = ""

        ' Trims, then keeps letters and digits, drops double quotes (34), and turns every other
        ' character into % plus its Asc code in hex, with a leading 0 for one-digit codes: "a b"
        ' gives "a%20b", and a carriage return (13, hex D) gives "%0D".
        sNew = Trim(s)
        For Count As Integer = 1 To Len(sNew)
            sAdd = Mid(sNew, Count, 1)
            Dim dec As Integer = Asc(sAdd)
            If ((dec >= 48 And dec <= 57) Or
                  (dec >= 97 And dec <= 122) Or
                  (dec >= 65 And dec <= 90)) Then
                sHex += sAdd

            ElseIf dec = 34 Then
            Else
                'need to do some encoding
                Dim hexCode As String = Hex(dec)
                If (hexCode.Length = 1) Then
                    hexCode = "0" + hexCode
                End If
                sHex += "%" + hexCode
            End If
        Next

        Return sHex
    End Function

    Friend Sub ShowError(ByVal ex As Exception, ByVal msg As String)

        Dim ai As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        ai = New Microsoft.VisualBasic.ApplicationServices.
            AssemblyInfo(Assembly.GetExecutingAssembly)

        If IsErrorReported = True Then Exit Sub
        Dim appTitle As String
        If msg Is Nothing Then msg = ""
        If (ai.Title.Length > 0) Then
            appTitle = ai.Title
        Else
            appTitle = System.IO.Path.GetFileNameWithoutExtension(ai.AssemblyName)
        End If
        ProductName = ai.AssemblyName
        VersionText = $"V{ai.Version.Major}.{ai.Version.Minor}.{ai.Version.Build}.{ai.Version.Revision}"
        VersionText = "Version " + VersionText
        txtSubject.Text = "Auto Error Report: " + ProductName + " " + VersionText
        ' Lines are joined with CRLF; Error and Stack trace appear only when there is an
        ' exception, while Notes always appears and is empty when msg is Nothing.
        reportBody = txtSubject.Text + vbCrLf
        If ex IsNot Nothing Then reportBody += "Error: " + ex.Message + vbCrLf
        reportBody += "Notes: " + msg + vbCrLf
        If ex IsNot Nothing Then reportBody += "Stack trace: " + ex.StackTrace

        txtBody.Text = reportBody
        ' A logging failure is swallowed so the dialog still shows.
        Try
            Logger.WriteMessage(reportBody)
        Catch
        End Try
        Me.ShowDialog()
    End Sub

    Private Sub WinError_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        ' The constructor read VersionText before ShowError set it, so the title is refreshed here.
        Me.ucWindowTitle.Version = VersionText
    End Sub

End Class
End Namespace
