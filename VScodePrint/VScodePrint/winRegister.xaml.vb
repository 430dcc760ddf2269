' Runs a WPF registration window in which the user enters a licence name and code, plus an older
' licence when an upgrade is needed. Apply trims and validates the text boxes, then asks
' CheckCodeRegistered for a PrintCommand level. That method gets the level through a short-lived
' App.LicenseEvents object whose events fill this window's fields. A Registered result, or a
' passing upgrade check, writes the licence into ActiveSink.UserData. Settings are saved and the
' window closes only when isDTESupported accepts the running Visual Studio version. Pressing the
' mouse anywhere on the window starts a caption drag, and the title control is centred once layout
' has finished.
Namespace VScodePrint
Partial Friend Class RegistrationWindow
    ''' <summary>
    ''' Win32 call used with SendMessage so that a mouse press anywhere on the window moves it like
    ''' a title-bar drag.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll")> _
    Public Shared Function ReleaseCapture() As Boolean
    End Function

    <System.Runtime.InteropServices.DllImport("user32.dll")> _
    Public Shared Function SendMessage(ByVal Hwnd As IntPtr, ByVal wmsg As Integer, ByVal wparam As Integer, ByVal lparam As Integer) As Integer
    End Function

    Private Const COMPONENT_NAME As String = "winRegister"

    ' common consts 
    Const WM_NCLBUTTONDOWN As Integer = &HA1
    Const HT_CAPTION As Integer = &H2

    ' commonly used events 
    Friend Delegate Sub RegisteredVersionHandler(ByRef Version As Int16)
    Friend Delegate Sub RegisteredUserHandler(ByRef User As String)
    Friend Delegate Sub RegisteredKeyHandler(ByRef Key As String)

    Friend Event RegisteredVersion As RegisteredVersionHandler
    Friend Event RegisteredUser As RegisteredUserHandler
    Friend Event RegisteredKey As RegisteredKeyHandler

    ''' <summary>
    ''' Exists only while CheckRegisteredUserNew runs; WithEvents routes its KeyChanged,
    ''' VersionChanged, UserChanged and ProductCodeChanged events to the handlers at the end of the
    ''' class.
    ''' </summary>
    Private WithEvents CheckRegistration As App.LicenseEvents

    ''' <summary>
    ''' These four fields are filled by the LicenseEvents handlers, and CheckCodeRegistered reads
    ''' RegisteredCode and RegistrationLevel afterwards.
    ''' </summary>
    Private RegisteredTo As String
    Private VersionNo As Int16
    Private RegisteredCode As String
    Private RegistrationLevel As App.AddInGlobals.PrintCommand


#Region "Main Form Routines"

    ''' <summary>
    ''' Translates the captions, shows the add-in version in the title control, enables both upgrade
    ''' boxes and puts focus in the name box.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.

        FormInitialise()
        ucWindowTitle.Version = App.AddInGlobals.VersionText
        txtUpgrade_RegisteredTo.IsEnabled = True
        txtUpgrade_RegistrationCode.IsEnabled = True

        Dim succeded As Boolean = txtRegisteredTo.Focus
    End Sub
    ''' <summary>
    ''' Releasing capture and then sending WM_NCLBUTTONDOWN with HT_CAPTION makes Windows run its
    ''' own window-move loop. The handle comes from the window's HwndSource.
    ''' </summary>
    Private Sub Window_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        If e.LeftButton = System.Windows.Input.MouseButtonState.Pressed Then
            Dim success As Boolean = ReleaseCapture()
            Dim res As Integer = SendMessage(CType(System.Windows.PresentationSource.FromVisual(Me), System.Windows.Interop.HwndSource).Handle, WM_NCLBUTTONDOWN, HT_CAPTION, 0)
        End If
    End Sub

    Private Sub FormInitialise()
        App.AddInGlobals.ActiveHandler.Translate(Me, grpRegistranDetails, lblRegisteredTo, lblRegisteredCode, grpUpgradeFrom, lblUpgrade_RegisteredTo, lblUpgrade_RegistrationCode, btnApply, btnClose)
    End Sub

    ''' <summary>
    ''' Marking the event handled stops the click routing further once the window is closing.
    ''' </summary>
    Private Sub btnClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Me.Close()
        e.Handled = True
    End Sub

    Private Sub btnApply_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        RegistrationProcess()
        e.Handled = True
    End Sub


#End Region

#Region "Registration Code"


    ''' <summary>
    ''' The LicenseEvents handlers run while GetRegistrationLevel executes. Setting the field to
    ''' Nothing afterwards detaches them, so a later object cannot overwrite the fields.
    ''' </summary>
    Private Sub CheckRegisteredUserNew(sRegisteredTo As String, sRegisteredCode As String)
        CheckRegistration = New App.LicenseEvents
        CheckRegistration.GetRegistrationLevel(sRegisteredTo, sRegisteredCode)
        CheckRegistration = Nothing

    End Sub


    ''' <summary>
    ''' Sends the product name, version text, stored name and key, and two string-table values to
    ''' App.AppEntry.Track. It then counts the call in UserData.UsageCount.
    ''' </summary>
    Private Sub coPutInit()
        Dim sCommand As String = String.Format(App.StringTable.GetString(68492), App.StringTable.GetString(68549), App.StringTable.GetString(68566))
        Try
            ' RegisteredTo and RegisteredCode are read back from UserData here, replacing any
            ' values the LicenseEvents handlers left in them.
            If App.AddInGlobals.ActiveSink.UserData.UsageCount Mod 1 = 0 Then
                Dim Product As String = App.StringTable.GetString(1047)
                RegisteredTo = Trim$(App.AddInGlobals.ActiveSink.UserData.RegisteredTo)
                RegisteredCode = Trim$(App.AddInGlobals.ActiveSink.UserData.LicenseKey)
                App.AppEntry.Track(Product, New String() {App.AddInGlobals.ProductName, App.AddInGlobals.VersionText, RegisteredTo, RegisteredCode, App.StringTable.GetString(2017), App.StringTable.GetString(68566)})
            End If
            ' Counter for number of operations
            App.AddInGlobals.ActiveSink.UserData.UsageCount += 1
            ' See if okay to revert back to silent operation
            If App.AddInGlobals.ActiveSink.UserData.UsageCount > 1000 Then App.AddInGlobals.ActiveSink.UserData.UsageCount = 0
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Handles Apply. Blank name or code fields stop processing with a message and focus on the
    ''' empty box. The new licence is classified, and only an UpgradeRequired result goes on to the
    ''' upgrade fields at label 10000.
    ''' </summary>
    Private Sub RegistrationProcess()
        Dim rv As App.AddInGlobals.PrintCommand
        Dim strNewRegisteredTo As String = Trim(txtRegisteredTo.Text)
        Dim strNewRegisteredCode As String = Trim(txtRegisteredCode.Text)

        'Check if Name is not null
        If (strNewRegisteredTo = "") Then
            App.AddInGlobals.ShowMessage(App.StringTable.GetString(68575), "", MsgBoxStyle.OkOnly)
            Dim flag As Boolean = txtRegisteredTo.Focus()
            Exit Sub
        End If
        'Check if Code is not null
        If (strNewRegisteredCode = "") Then
            App.AddInGlobals.ShowMessage(App.StringTable.GetString(68575), "", MsgBoxStyle.OkOnly)
            Dim flag As Boolean = txtRegisteredCode.Focus()
            Exit Sub
        End If

        rv = CheckCodeRegistered(strNewRegisteredTo, strNewRegisteredCode)

        ' Cleared before every outcome and set back to True only on a successful save below.
        App.AddInGlobals.IsExpanded = False

        Select Case rv
            Case App.AddInGlobals.PrintCommand.Registered
                With App.AddInGlobals.ActiveSink.UserData
                    .RegisteredTo = strNewRegisteredTo
                    .LicenseKey = strNewRegisteredCode
                    ' A fresh registration has no upgrade source, so the two fields that the
                    ' upgrade path fills are blanked.
                    .FileExtension = ""
                    .FileFolder = ""
                End With

                ' When the Visual Studio version is outside 14 to 17, UserData has already been
                ' changed. However, nothing is saved, no message is shown and the window stays
                ' open.
                If isDTESupported Then
                    App.AddInGlobals.IsExpanded = True
                    ' coPutInit runs before SaveSettings, so the incremented UsageCount is part of
                    ' what gets saved.
                    coPutInit()

                    App.AddInGlobals.ActiveSink.SaveSettings(App.StringTable.GetString(68593), "", True)
                    Dim ms As Microsoft.VisualBasic.MsgBoxResult =
                            App.AddInGlobals.ShowMessage(App.StringTable.GetString(68610), "", MsgBoxStyle.Information)
                    Me.Close()
                End If

                Exit Sub
            Case App.AddInGlobals.PrintCommand.UpgradeRequired
                ' The new key is valid but needs a previous licence, so control jumps past the
                ' Select to check the upgrade boxes.
                GoTo 10000
            Case App.AddInGlobals.PrintCommand.Unregistered
                App.AddInGlobals.ShowMessage(App.StringTable.GetString(68584), "", vbOKOnly)
                Dim flag As Boolean = txtRegisteredCode.Focus()

                Exit Sub
            Case Else
                Exit Sub
        End Select

10000:
        '****************Checking Upgrade Code Here **********************
        Dim strUpgradeFrom_RegisteredTo As String = Trim$(txtUpgrade_RegisteredTo.Text)
        Dim strUpgradeFrom_RegisteredCode As String = Trim$(txtUpgrade_RegistrationCode.Text)

        If (strUpgradeFrom_RegisteredTo = "") Then
            App.AddInGlobals.ShowMessage(App.StringTable.GetString(68575), "", MsgBoxStyle.OkOnly)
            Dim flag As Boolean = txtUpgrade_RegisteredTo.Focus()
            Exit Sub
        End If
        'Check if Code is not null
        If (strUpgradeFrom_RegisteredCode = "") Then
            App.AddInGlobals.ShowMessage(App.StringTable.GetString(68575), "", MsgBoxStyle.OkOnly)
            Dim flag As Boolean = txtUpgrade_RegistrationCode.Focus()
            Exit Sub
        End If


        ' Or, unlike OrElse, evaluates every call even after one returns True. Each call passes
        ' the upgrade name and code to LicenseInfo.ano.
        If CheckCodeVSRegistered(strUpgradeFrom_RegisteredTo, strUpgradeFrom_RegisteredCode, App.AddInGlobals.PrintCommand.Upgrade8888) _
            Or CheckCodeVSRegistered(strUpgradeFrom_RegisteredTo, strUpgradeFrom_RegisteredCode, App.AddInGlobals.PrintCommand.Upgrade8889) _
            Or CheckCodeVSRegistered(strUpgradeFrom_RegisteredTo, strUpgradeFrom_RegisteredCode, App.AddInGlobals.PrintCommand.Upgrade8890) _
            Or CheckCodeVSRegistered(strUpgradeFrom_RegisteredTo, strUpgradeFrom_RegisteredCode, App.AddInGlobals.PrintCommand.Upgrade8891) _
            Or CheckCodeVSRegistered(strUpgradeFrom_RegisteredTo, strUpgradeFrom_RegisteredCode, App.AddInGlobals.PrintCommand.Upgrade8892) _
            Or CheckCodeVSRegistered(strUpgradeFrom_RegisteredTo, strUpgradeFrom_RegisteredCode, App.AddInGlobals.PrintCommand.Upgrade8893) _
            Or CheckCodeVSRegistered(strUpgradeFrom_RegisteredTo, strUpgradeFrom_RegisteredCode, App.AddInGlobals.PrintCommand.Upgrade8896) _
            Or CheckCodeVSRegistered(strUpgradeFrom_RegisteredTo, strUpgradeFrom_RegisteredCode, App.AddInGlobals.PrintCommand.Upgrade8897) _
            Or CheckCodeVSRegistered(strUpgradeFrom_RegisteredTo, strUpgradeFrom_RegisteredCode, App.AddInGlobals.PrintCommand.Upgrade9010) _
            Or CheckCodeVSRegistered(strUpgradeFrom_RegisteredTo, strUpgradeFrom_RegisteredCode, App.AddInGlobals.PrintCommand.Upgrade9011) _
            Or CheckCodeVSRegistered(strUpgradeFrom_RegisteredTo, strUpgradeFrom_RegisteredCode, App.AddInGlobals.PrintCommand.Upgrade9012) _
            Or CheckCodeVSRegistered(strUpgradeFrom_RegisteredTo, strUpgradeFrom_RegisteredCode, App.AddInGlobals.PrintCommand.Upgrade9013) _
            Or CheckCodeVSRegistered(strUpgradeFrom_RegisteredTo, strUpgradeFrom_RegisteredCode, App.AddInGlobals.PrintCommand.Upgrade9015) _
            Or CheckCodeVSRegistered(strUpgradeFrom_RegisteredTo, strUpgradeFrom_RegisteredCode, App.AddInGlobals.PrintCommand.Upgrade9016) Then

            ' RegisteredTo and LicenseKey keep the new licence, while FileExtension and FileFolder keep
            ' the licence being upgraded from.
            With App.AddInGlobals.ActiveSink.UserData
                ' On a valid upgrade the new licence is kept, and the old name and code are stored
                ' in FileExtension and FileFolder.
                .RegisteredTo = strNewRegisteredTo
                .LicenseKey = strNewRegisteredCode
                .FileExtension = strUpgradeFrom_RegisteredTo
                .FileFolder = strUpgradeFrom_RegisteredCode
            End With

            ' As in the Registered branch, an unsupported Visual Studio version leaves UserData
            ' changed but unsaved and keeps the window open.
            If (isDTESupported()) Then
                App.AddInGlobals.IsExpanded = True
                coPutInit()

                App.AddInGlobals.ActiveSink.SaveSettings(App.StringTable.GetString(68619), "", True)
                Dim ms As Microsoft.VisualBasic.MsgBoxResult =
                            App.AddInGlobals.ShowMessage(App.StringTable.GetString(68610), "", MsgBoxStyle.Information)
                Me.Close()
                Exit Sub
            End If

        Else
            Dim ms As Microsoft.VisualBasic.MsgBoxResult =
            App.AddInGlobals.ShowMessage(App.StringTable.GetString(68644), "", MsgBoxStyle.Information)
            Dim flag As Boolean = txtUpgrade_RegisteredTo.Focus()

        End If

    End Sub

    ''' <summary>
    ''' True for Visual Studio major versions 14 through 17 inclusive. For example, 16 passes and 18
    ''' fails.
    ''' </summary>
    Private ReadOnly Property isDTESupported() As Boolean
        Get
            Dim vsversion As Integer = App.AddInGlobals.VisualStudioVersion()
            Return (vsversion >= 14 And vsversion <= 17)
        End Get
    End Property

    Private Function CheckCodeVSRegistered(sRegisteredTo As String, sRegisteredCode As String, ByRef vsver As App.AddInGlobals.PrintCommand) As Boolean
        Dim objCheckRegister As New App.LicenseInfo
        Return (objCheckRegister.ano(sRegisteredCode, sRegisteredTo))
    End Function

    ''' <summary>
    ''' Returns the level for a name and code. The fields are reset first, so a run that raises no
    ''' KeyChanged event leaves RegisteredCode empty and yields Unregistered.
    ''' </summary>
    Private Function CheckCodeRegistered(sRegisteredTo As String, sRegisteredCode As String) As App.AddInGlobals.PrintCommand
        RegistrationLevel = App.AddInGlobals.PrintCommand.Unregistered
        RegisteredCode = ""
        'Next check for specific versions and code types
        CheckRegisteredUserNew(sRegisteredTo, sRegisteredCode)
        Dim nI As Integer
        Dim sSupportedTo() As String = App.AddInGlobals.LicenseKeys()
        Dim sNewReg1 As String
        ' Each entry from LicenseKeys is decoded and compared without regard to case against both
        ' the code and the name. The first match sets IsReadOnly and ends the loop, but the level
        ' is still computed below.
        For nI = 0 To sSupportedTo.Length - 1
            sNewReg1 = App.Placeholder.Decode(sSupportedTo(nI)).ToLower
            If (sNewReg1 = sRegisteredCode.ToLower) Or (sNewReg1 = sRegisteredTo.ToLower) Then
                App.AddInGlobals.IsReadOnly = True
                Exit For
            End If
        Next


        If RegisteredCode Is Nothing Then
            Return App.AddInGlobals.PrintCommand.Unregistered
        End If

        ' The key accepted by LicenseEvents must split on '-' into exactly five parts. An empty
        ' key splits into one part and fails here.
        Dim sSplit1() As String = RegisteredCode.Split("-"c)
        If sSplit1.Length <> 5 Then
            Return App.AddInGlobals.PrintCommand.Unregistered
        End If

        'to support the old 4 digit version numbers eg 7.3.5.2
        Dim strVersion As String = sSplit1(2)
        If strVersion.Length <> 4 Then
            Return App.AddInGlobals.PrintCommand.Unregistered
        End If

        'upper 2 digits specify the V# digit
        'ie for version 7 80 registration means v7.x
        'lower 2 digits specify the V.# digit
        'ie for version 7.3 81 registration means v7.3x
        Dim nMajorVersion As Integer = Int32.Parse(strVersion.Substring(0, 2), Globalization.NumberStyles.HexNumber)
        Dim nMinorVersion As Integer = Int32.Parse(strVersion.Substring(2), Globalization.NumberStyles.HexNumber)

        Dim nCurrentMajorVersion As Integer = My.Application.Info.Version.Major
        ' The key is honoured while the assembly's major version does not exceed the licensed one.
        ' With licensed major 16, builds 1 to 16 get RegistrationLevel, and build 17 gets
        ' Unregistered.
        If nCurrentMajorVersion <= nMajorVersion Then
            Return RegistrationLevel
        End If

        Return App.AddInGlobals.PrintCommand.Unregistered

    End Function

    Private Sub CheckRegistration_RegisteredKey(Key As String) Handles CheckRegistration.KeyChanged
        RegisteredCode = Key
    End Sub


    Private Sub CheckRegistration_RegisteredVersion(version As Int16) Handles CheckRegistration.VersionChanged
        VersionNo = version

    End Sub

    Private Sub CheckRegistration_RegisteredUser(User As String) Handles CheckRegistration.UserChanged
        RegisteredTo = User
    End Sub

    Private Sub CheckRegistration_RegisteredLevel(Level As App.AddInGlobals.PrintCommand) Handles CheckRegistration.ProductCodeChanged
        RegistrationLevel = Level
    End Sub


#End Region

    ''' <summary>
    ''' ActualWidth and ActualHeight are only valid after layout, so the title is positioned here
    ''' rather than in the constructor. With a 1-unit inset, a 400-wide window and a 200-wide title
    ''' give Left = (400 − 2 − 200) / 2 + 1 = 100.
    ''' </summary>
    Private Sub meContentRendered(sender As System.Object, e As System.EventArgs) Handles Me.ContentRendered
        Dim ucTitleWidth As Double = ucWindowTitle.ActualWidth
        Dim ucTitleHeight As Double = ucWindowTitle.ActualHeight
        Dim ucTitle2Win As Double = 1.0
        Dim ucCanvasLeft As Double = (Me.ActualWidth - ucTitle2Win * 2 - ucTitleWidth) / 2 + ucTitle2Win
        Dim ucCanvasTop As Double = (Me.ActualHeight - ucTitle2Win * 2 - ucTitleHeight) / 2 + ucTitle2Win

        System.Windows.Controls.Canvas.SetLeft(ucWindowTitle, ucCanvasLeft)
        System.Windows.Controls.Canvas.SetTop(ucWindowTitle, ucCanvasTop)
        ucWindowTitle.Version = App.AddInGlobals.VersionText
        btnApply.Visibility = System.Windows.Visibility.Visible

    End Sub

End Class
End Namespace
