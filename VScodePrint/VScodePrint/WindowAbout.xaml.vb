' Shows a borderless About window with registration details and the version, and offers a Buy Now
' link. The constructor translates captions, resets IsExpanded through EnableAllControls, then
' fills the registered-to and purchase-date fields or the unregistered caption, depending on
' IsExpanded. GetRegistrationLevel creates a LicenseEvents object whose KeyChanged,
' ProductCodeChanged and RegistrationDateChanged handlers store values in this window's fields,
' and then reads those fields to decide the result. After rendering, the title control is centred
' on the canvas. Dragging with the left button moves the window by simulating a title-bar click.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports App

Namespace VScodePrint
Class AboutWindow
    Inherits System.Windows.Window

    ' Has used for moving borderless VB form
#Region "Moving window"
    Private Const WM_NCLBUTTONDOWN As Integer = &HA1
    Private Const HT_CAPTION As Integer = &H2

    <DllImportAttribute("user32.dll")>
    Public Shared Function SendMessage(hWnd As IntPtr, Msg As Integer, wParam As Integer, lParam As Integer) As Integer
    End Function

    <DllImportAttribute("user32.dll")>
    Public Shared Function ReleaseCapture() As Boolean
    End Function
#End Region

    Private pRegLevel As AddInGlobals.PrintCommand
    Private sRegKey As String
    Private sRegCode As String
    Private sRegName As String
    Private sCodeString As String

    Friend WithEvents picFormTitle As System.Windows.Forms.PictureBox
    Private WithEvents m_CheckRegistration As LicenseEvents

    Public Sub New()
        Try
            InitializeComponent()
            Me.ucWindowTitle.Version = AddInGlobals.VersionText
            Dim sRegisteredTo As String = AddInGlobals.ActiveSink.UserData.RegisteredTo
            LoadDocumentation()
            EnableAllControls()
            If AddInGlobals.IsExpanded Then
                ' The purchase-date box shows whatever the RegistrationDateChanged handler left in
                ' sRegName.
                txtRegisteredTo.Text = sRegisteredTo
                txtPurchaseDate.Text = sRegName
                btnBuyNow.Visibility = Visibility.Collapsed
                txtPurchaseDate.Visibility = Visibility.Visible
            Else
                ' Unregistered: a translated caption replaces the name, Buy Now is shown and the
                ' date box is hidden but keeps its space.
                txtRegisteredTo.Text = AddInGlobals.ActiveHandler.Translate(AddInGlobals.CommandCode.eCaption, StringTable.GetString(23801))
                btnBuyNow.Visibility = Visibility.Visible
                txtPurchaseDate.Visibility = Visibility.Hidden
                txtPurchaseDate.Text = StringTable.GetString(66542)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub CheckRegistration(ByVal strRegisteredTo As String, ByVal strMachineCode As String)
        m_CheckRegistration = New LicenseEvents

        m_CheckRegistration.GetRegistrationLevel(strRegisteredTo, strMachineCode)

        ' Setting a WithEvents field to Nothing also detaches its handlers, so later events from
        ' that object no longer update this window.
        m_CheckRegistration = Nothing
    End Sub

    Private Sub LoadDocumentation()
        AddInGlobals.ActiveHandler.Translate(Me, grpRegistrationDetails, lblRegistedTo, lblPurchaseDate, btnClose, btnBuyNow)
    End Sub

    Private ReadOnly Property isDTESupported As Boolean
        Get
            Dim v As Integer = AddInGlobals.VisualStudioVersion()
            ' Accepts versions 14 through 17 inclusive.
            Return v >= 14 And v <= 17
        End Get
    End Property

    Private Function GetRegistrationLevel(ByVal strRegisteredTo As String, ByVal strMachineCode As String) As AddInGlobals.PrintCommand
        ' Both fields are reset before the check so values from an earlier call cannot leak into
        ' this result; only the event handlers can change them.
        pRegLevel = AddInGlobals.PrintCommand.eNone
        sCodeString = ""
        Call CheckRegistration(strRegisteredTo, strMachineCode)
        Dim arr() As String = AddInGlobals.LicenseKeys()


        For i As Integer = 0 To arr.Length() - 1
            ' Comparison is case-insensitive against either the machine code or the registered
            ' name; the first match sets IsReadOnly and stops the loop.
            Dim st As String = Placeholder.Decode(arr(i)).ToLower
            If st = strMachineCode.ToLower Or st = strRegisteredTo.ToLower Then
                AddInGlobals.IsReadOnly = True
                Exit For
            End If
        Next i

        ' sCodeString was set to "" just above, so Nothing here means the KeyChanged handler
        ' supplied Nothing.
        If sCodeString Is Nothing Then
            AddInGlobals.Logger.WriteMessage(String.Format(StringTable.GetString(66180)))
            Return AddInGlobals.PrintCommand.eTryway
        End If

        ' The machine code must have exactly five dash-separated parts, and the third must be four
        ' characters.
        Dim arrRegCode = strMachineCode.Split("-"c)
        If arrRegCode.Length() <> 5 Then
            Return AddInGlobals.PrintCommand.eNone
        End If

        Dim VerCode = arrRegCode(2)
        If VerCode.Length() <> 4 Then
            Return AddInGlobals.PrintCommand.eNone
        End If

        ' The first two characters are the major number and the last two the minor, both hex; for
        ' example "0F02" gives 15 and 2. Non-hex characters make Integer.Parse throw, and nothing
        ' here catches it.
        Dim strMajor = Integer.Parse(VerCode.Substring(0, 2), Globalization.NumberStyles.HexNumber)
        Dim strMinor = Integer.Parse(VerCode.Substring(2), Globalization.NumberStyles.HexNumber)

        AddInGlobals.Logger.WriteMessage(String.Format(StringTable.GetString(66235), My.Application.Info.Version.Major, strMajor))

        ' The stored level is returned only when the running major version does not exceed the
        ' encoded one; application major 16 against encoded 15 gives eNone.
        If My.Application.Info.Version.Major <= strMajor Then

            Return pRegLevel
        Else
            Return AddInGlobals.PrintCommand.eNone
        End If

    End Function

    Private Sub EnableAllControls()
        AddInGlobals.IsExpanded = False
    End Sub

    Private Sub SetCodeString(ByVal CodeName As String) Handles m_CheckRegistration.KeyChanged
        sCodeString = CodeName
    End Sub

    Private Sub SetRegistrationLevel(ByVal RegistrationLevel As AddInGlobals.PrintCommand) Handles m_CheckRegistration.ProductCodeChanged
        pRegLevel = RegistrationLevel
    End Sub

    Private Sub SetRegKey(ByVal strKey As Short) Handles m_CheckRegistration.VersionChanged
    End Sub

    Private Sub SetRegName(ByVal Name As String) Handles m_CheckRegistration.RegistrationDateChanged
        sRegName = ""
    End Sub

    Private Sub Window_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        ' No resize
        If e.LeftButton = MouseButtonState.Pressed Then
            Dim rtn = ReleaseCapture()
            Dim rtn2 = SendMessage(DirectCast(PresentationSource.FromVisual(Me), System.Windows.Interop.HwndSource).Handle, WM_NCLBUTTONDOWN, HT_CAPTION, 0)
        End If
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)

        Me.Close()

    End Sub

    Private Sub btnBuyNow_Click(sender As Object, e As RoutedEventArgs)

        ' Starts whatever target the string names; Handled stops the click from bubbling further.
        Dim p = Process.Start(New ProcessStartInfo(StringTable.GetString(66338)))
        e.Handled = True

    End Sub

    Private Sub meContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered

        Dim wWidth = CInt(ucWindowTitle.ActualWidth)
        Dim wHeight = CInt(ucWindowTitle.ActualHeight)

        Dim margin = 1
        ' Centres the title with a 1-unit margin on each side; the margins cancel, so a 400-wide
        ' window and 200-wide title give (400-2-200)/2+1 = 100.
        Dim nLeft As Double = (Me.ActualWidth - (margin * 2) - wWidth) / 2 + margin
        ' The vertical position is rounded to a whole number with CInt, while the horizontal one
        ' stays a Double.
        Dim nTop As Integer = CInt(((Me.ActualHeight - margin * 2 - wHeight) / 2 + margin))

        Canvas.SetLeft(ucWindowTitle, nLeft)
        Canvas.SetTop(ucWindowTitle, nTop)

        ucWindowTitle.Version = AddInGlobals.VersionText
    End Sub

End Class
End Namespace
