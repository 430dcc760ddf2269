' Lets the user pick an options file in a borderless WPF dialog and restore settings from it into
' the add-in's settings file. On load, the window translates its captions, ticks the
' default-options check box and creates the AttributeTracker that Apply later uses; closing the
' window releases it. Browse fills the file name box from an open-file dialog. Apply checks that
' the path is non-blank and exists before restoring, and sets DialogResult to True only when
' Restore reports success. Pressing the left button anywhere on the window drags it by simulating
' a click on the title bar.
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Input
Imports App

Namespace VScodePrint
Class BrowseOptionsWindow
    Inherits System.Windows.Window

    Private sComponentName As String = StringTable.GetString(12870)
    ' IF using borderless form,
    ' MUST have MouseDown event to move it
    Private Const WM_NCLBUTTONDOWN As Integer = &HA1
    ''' <summary>
    ''' WM_NCLBUTTONDOWN with HT_CAPTION tells Windows the left button went down on the title bar,
    ''' so the system's own move loop drags the window.
    ''' </summary>
    Private Const HT_CAPTION As Integer = &H2

    ' Using reflection, when assigning value, if user clicks on control directly, MouseDown
    ' event cannot be fired. We need this API to allow user drag borderless window
    <DllImportAttribute("user32.dll")>
    Public Shared Function SendMessage(hWnd As IntPtr, Msg As Integer, wParam As Integer, lParam As Integer) As Integer
    End Function

    <DllImportAttribute("user32.dll")>
    Public Shared Function ReleaseCapture() As Boolean
    End Function
    ' End borderless window

    Private WithEvents _objRestoreOptions As AttributeTracker

    Private Sub Window_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        ' No resize
        If e.LeftButton = MouseButtonState.Pressed Then
            ' The capture WPF takes on mouse down is released first so the move loop started by
            ' the next message gets the mouse.
            ReleaseCapture()
            ' HwndSource supplies the native handle of this window; SendMessage is synchronous and
            ' returns once the drag ends.
            SendMessage(DirectCast(PresentationSource.FromVisual(Me), System.Windows.Interop.HwndSource).Handle, WM_NCLBUTTONDOWN, HT_CAPTION, 0)
        End If
    End Sub

    Private Sub TranslateControls()
        ' Only the window and the controls in this array get localized text.
        AddInGlobals.ActiveHandler.Translate(Me, New Object() {grpLoadOptions, lblFilename, chkLoadDefaultOptions, btnBrowse, btnApply, btnClose})
    End Sub

    Private Sub win_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded

        Dim userData = AddInGlobals.ActiveSink.UserData
        TranslateControls()

        chkLoadDefaultOptions.IsChecked = True

        ' The tracker lives from load until Closed and is what Apply calls Restore on.
        _objRestoreOptions = New AttributeTracker

    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub btnApply_Click(sender As Object, e As RoutedEventArgs)

        ' With And, both sides are evaluated; the file must both have a non-blank name and exist,
        ' otherwise the Else branch reports the entered name as an error.
        If Not txtFilename.Text.Trim = "" And IO.File.Exists(txtFilename.Text) Then
            Try
                If txtFilename.Text.Trim = "" Then
                    AddInGlobals.ShowMessage(StringTable.GetString(23801), StringTable.GetString(66569), MsgBoxStyle.Information)
                    txtFilename.Focus()
                    Exit Sub
                End If
                ' Setting DialogResult to True closes a window shown with ShowDialog; when Restore
                ' returns False nothing is set and the window stays open.
                If _objRestoreOptions.Restore(txtFilename.Text, AddInGlobals.SettingsFile()) Then
                    Me.DialogResult = True
                End If
            Catch ex As System.Exception
                ' Any failure is shown with the file name and full exception text, then focus
                ' returns to the box so the path can be corrected.
                AddInGlobals.ShowMessage(String.Format(AddInGlobals.ActiveHandler.Translate(AddInGlobals.CommandCode.eMessage, StringTable.GetString(64428)), txtFilename.Text, ex.ToString), "", MsgBoxStyle.Information Or MsgBoxStyle.MsgBoxSetForeground)
                txtFilename.Focus()
            End Try
        Else
            AddInGlobals.ShowMessage(String.Format(AddInGlobals.ActiveHandler.Translate(AddInGlobals.CommandCode.eMessage, StringTable.GetString(62888)), txtFilename.Text), "", MsgBoxStyle.Critical)
            txtFilename.Focus()
        End If
    End Sub

    Private Sub btnBrowse_Click(sender As Object, e As RoutedEventArgs)
        Dim sTmp As String = ""
        Try
            AddInGlobals.Logger.WriteEntry(sComponentName, StringTable.GetString(66666), "")
            Dim dlg As New Microsoft.Win32.OpenFileDialog()
            dlg.Filter = AddInGlobals.ActiveHandler.Translate(AddInGlobals.CommandCode.eMessage, StringTable.GetString(66697))
            ' FilterIndex is 1-based, so 2 selects the second description/pattern pair in the
            ' translated filter string.
            dlg.FilterIndex = 2
            dlg.DefaultExt = StringTable.GetString(51435)
            ' The dialog itself refuses names of files that do not exist.
            dlg.CheckFileExists = True
            dlg.FileName = StringTable.GetString(66710)
            ' Display OpenFileDialog by calling ShowDialog method 
            If dlg.ShowDialog() = True Then
                txtFilename.Text = dlg.FileName
            End If
            dlg = Nothing
        Catch ex As Exception
            AddInGlobals.ShowMessage(ex, sTmp)
        End Try
    End Sub

    Private Sub winLoadOptions_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        _objRestoreOptions = Nothing
    End Sub

    Private Sub chkLoadDefaultOptions_Changed(sender As Object, e As RoutedEventArgs)
        ' IsChecked is a nullable Boolean; an indeterminate value is treated as False and takes
        ' the Else branch. Both branches leave the box and Browse enabled, so only the text
        ' differs.
        If chkLoadDefaultOptions.IsChecked Then
            txtFilename.Text = AddInGlobals.DefaultOptionFile()
            txtFilename.IsEnabled = True
            btnBrowse.IsEnabled = True
        Else
            txtFilename.Text = ""
            txtFilename.IsEnabled = True
            btnBrowse.IsEnabled = True
        End If
    End Sub

    Private Sub WinBrowseOptions_ContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        ' The version text is assigned once the window content has been rendered.
        ucWindowTitle.Version = AddInGlobals.VersionText
    End Sub

End Class
End Namespace
