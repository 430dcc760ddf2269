' Hosts a WinForms print-preview control inside a WPF window and wires the window's own toolbar,
' zoom box and page display to it. The constructor builds the control. ContentRendered fills the
' zoom list and applies the saved zoom. The control's PreviewReady event then hooks the preview
' pane's PropertyChanged, sets the page display and raises Ready. Zoom, position and outline width
' go into the active sink's per-window settings as they change and again on closing, which is
' refused while the pane is busy or before a preview is ready.
Imports System.Windows
Imports System.Windows.Forms.Integration
Imports System.ComponentModel
Imports C1.Win.C1Preview
Imports BelveNex.PrintPreview
Imports App
Imports VScodePrint

Namespace VScodePrint
''' <summary>
''' Interaction logic for winPrintPreview.xaml
''' </summary>
 Partial Class winPrintPreview

    ''' <summary>
    ''' Parameterless signature of the Ready event, so listeners receive no data, only the notice
    ''' that the preview has finished.
    ''' </summary>
    Friend Delegate Sub ReadyHandler()

    ''' <summary>
    ''' Win32 SendMessage, used by Window_MouseDown to post a non-client mouse-down to this window's
    ''' handle.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="SendMessage")> _
    Public Shared Function SendMessage(hwnd As IntPtr, wMsg As Integer, wParam As Integer, lParam As Integer) As Integer
    End Function

    ''' <summary>
    ''' Win32 ReleaseCapture, which frees the mouse so Windows can run its own move loop after the
    ''' simulated title-bar press.
    ''' </summary>
    <System.Runtime.InteropServices.DllImport("user32.dll", EntryPoint:="ReleaseCapture")> _
    Public Shared Function ReleaseCapture() As Boolean
    End Function

    ''' <summary>
    ''' Component name passed to every logger entry written by this window.
    ''' </summary>
    Private Const COMPONENT_NAME As String = "winPrintPreview"

    ''' <summary>
    ''' Raised only at the end of the PreviewReady handler, after the page text and navigation
    ''' buttons have been set.
    ''' </summary>
    Friend Event Ready As ReadyHandler

    Public Sub New()

        Me.InitializeComponent()

        Call Initialize_Form()

    End Sub


    Private WithEvents _printPreviewPane As C1.Win.C1Preview.C1PreviewPane
    Private m_ZoomFactorChanging As Boolean
    Private m_ZoomModeChanging As Boolean
    Private m_PreviewScrollBarChanging As Boolean


    ''' <summary>
    ''' Declared WithEvents, so its PropertyChanged handler only starts firing once
    ''' Initialize_Objects assigns the pane.
    ''' </summary>
    Private WithEvents m_PrintPreviewPane As C1PreviewPane
    ''' <summary>
    ''' Created in Initialize_Form and declared WithEvents so the PreviewReady handler receives the
    ''' control's event.
    ''' </summary>
    Private WithEvents m_S1PrintPreviewControl As BelveNex.PrintPreview.S1PrintPreviewControl

    ' makes whole window draggable
    Private Const WM_NCLBUTTONDOWN As Integer = &HA1
    Private Const HT_CAPTION As Integer = &H2

    Friend ReadOnly Property S1PrintPreviewControl As BelveNex.PrintPreview.S1PrintPreviewControl
        Get
            Return m_S1PrintPreviewControl
        End Get
    End Property


    ''' <summary>
    ''' Pressing the left button anywhere on the window body starts a native window move, as if the
    ''' title bar had been pressed.
    ''' </summary>
    Private Sub Window_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseDown
        If e.LeftButton = System.Windows.Input.MouseButtonState.Pressed Then
            ReleaseCapture()
            ' The WPF window's Win32 handle comes from its HwndSource. HT_CAPTION tells Windows
            ' the press was on the caption.
            SendMessage(CType(System.Windows.PresentationSource.FromVisual(Me), System.Windows.Interop.HwndSource).Handle, WM_NCLBUTTONDOWN, HT_CAPTION, 0)
        End If
    End Sub

    ''' <summary>
    ''' Runs after first render, once the hosted control built in the constructor exists, so zoom
    ''' setup can safely use it.
    ''' </summary>
    Private Sub winPrintPreview_ContentRendered(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ContentRendered
        Call InitializeForm()

    End Sub

    Private Sub InitializeForm()
        Const THIS_METHOD As String = "frmPrintPreview.InitializeForm"
        Dim sMessage As String = ""

        Try
            AddInGlobals.Logger.WriteEntry(COMPONENT_NAME, THIS_METHOD, "")


            AddInGlobals.IsSuspended = False

            m_S1PrintPreviewControl = S1PrintPreviewControl

            _printPreviewPane = m_S1PrintPreviewControl.PreviewPane

            cboZoom.Items.Clear()

            ' Fixed factors carry numeric tags. The fit modes below carry ZoomModeEnum tags, which
            ' the selection handler uses to tell the two kinds apart.
            cboZoom.Items.Add(New Controls.ComboBoxItem() With {.Tag = 0.25, .Content = "25%"})
            cboZoom.Items.Add(New Controls.ComboBoxItem() With {.Tag = 0.5, .Content = "50%"})
            cboZoom.Items.Add(New Controls.ComboBoxItem() With {.Tag = 0.75, .Content = "75%"})
            cboZoom.Items.Add(New Controls.ComboBoxItem() With {.Tag = 1, .Content = "100%"})
            cboZoom.Items.Add(New Controls.ComboBoxItem() With {.Tag = 1.25, .Content = "125%"})
            cboZoom.Items.Add(New Controls.ComboBoxItem() With {.Tag = 1.5, .Content = "150%"})
            cboZoom.Items.Add(New Controls.ComboBoxItem() With {.Tag = 2, .Content = "200%"})
            cboZoom.Items.Add(New Controls.ComboBoxItem() With {.Tag = C1.Win.C1Preview.ZoomModeEnum.ActualSize, .Content = "Actual Size"})
            cboZoom.Items.Add(New Controls.ComboBoxItem() With {.Tag = C1.Win.C1Preview.ZoomModeEnum.FullPage, .Content = "Full Page"})
            cboZoom.Items.Add(New Controls.ComboBoxItem() With {.Tag = C1.Win.C1Preview.ZoomModeEnum.PageWidth, .Content = "Page Width"})
            cboZoom.Items.Add(New Controls.ComboBoxItem() With {.Tag = C1.Win.C1Preview.ZoomModeEnum.TwoPages, .Content = "Two Pages"})

            ' Save and Print follow IsExpanded here, but Initialize_Objects sets IsExpanded to
            ' False and disables both once the preview is ready.
            tbSave.IsEnabled = AddInGlobals.IsExpanded
            tbPrint.IsEnabled = AddInGlobals.IsExpanded
            ' The saved mode and then the saved factor are applied before the combo is synced to
            ' them.
            m_S1PrintPreviewControl.ZoomMode = AddInGlobals.ActiveSink.WindowSpecificSettings.PreviewZoomMode
            m_S1PrintPreviewControl.ZoomFactor = AddInGlobals.ActiveSink.WindowSpecificSettings.PreviewZoomFactor


            ' Setting SelectedItem raises cboZoom_SelectionChanged, which reapplies that item's
            ' zoom and writes it back to settings unless m_ZoomFactorChanging is set. If no factor
            ' tag equals the saved factor, nothing is selected; fit-mode tags are not factors.
            For Each cbo As Controls.ComboBoxItem In cboZoom.Items
                ' Tag and saved factor are compared by late binding. For example, a saved factor
                ' of 0.5 selects the "50%" item. A saved factor missing from the list, such as
                ' 0.3, leaves the current selection as it is.
                If Not TypeOf cbo.Tag Is C1.Win.C1Preview.ZoomModeEnum AndAlso cbo.Tag = AddInGlobals.ActiveSink.WindowSpecificSettings.PreviewZoomFactor Then
                    cboZoom.SelectedItem = cbo
                End If
            Next
            m_ZoomFactorChanging = False

            ucWindowTitle.Version = AddInGlobals.VersionText

        Catch ex As Exception
            ' Failures are reported through ShowMessage with the exception and an empty message
            ' text.
            AddInGlobals.ShowMessage(ex, sMessage)
        End Try

    End Sub


    Private Sub cboZoom_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles cboZoom.SelectionChanged
        Dim objItem As Controls.ComboBoxItem = CType(cboZoom.SelectedItem, Controls.ComboBoxItem)
        ' The flag is checked before the tag is read, so a suppressed change never touches the
        ' control or the settings.
        If m_ZoomFactorChanging Then Return
        ' The tag becomes text, and each numeric Case then compares that text as a number. A tag
        ' of 1.5 becomes "1.5" and matches Case 1.5, giving Custom mode at factor 1.5. Select Case
        ' stops at the first matching Case.
        Dim strTag As String = CType(objItem.Tag, String)
        If TypeOf objItem.Tag Is C1.Win.C1Preview.ZoomModeEnum Then
            m_S1PrintPreviewControl.ZoomMode = CType(objItem.Tag, C1.Win.C1Preview.ZoomModeEnum)
        Else
            Select Case strTag
                Case 4 : m_S1PrintPreviewControl.ZoomMode = C1.Win.C1Preview.ZoomModeEnum.Custom : m_S1PrintPreviewControl.ZoomFactor = 4
                Case 2 : m_S1PrintPreviewControl.ZoomMode = C1.Win.C1Preview.ZoomModeEnum.Custom : m_S1PrintPreviewControl.ZoomFactor = 2
                Case 1.5 : m_S1PrintPreviewControl.ZoomMode = C1.Win.C1Preview.ZoomModeEnum.Custom : m_S1PrintPreviewControl.ZoomFactor = 1.5
                Case 1.25 : m_S1PrintPreviewControl.ZoomMode = C1.Win.C1Preview.ZoomModeEnum.Custom : m_S1PrintPreviewControl.ZoomFactor = 1.25
                Case 1 : m_S1PrintPreviewControl.ZoomMode = C1.Win.C1Preview.ZoomModeEnum.Custom : m_S1PrintPreviewControl.ZoomFactor = 1
                Case 0.75 : m_S1PrintPreviewControl.ZoomMode = C1.Win.C1Preview.ZoomModeEnum.Custom : m_S1PrintPreviewControl.ZoomFactor = 0.75
                Case 0.5 : m_S1PrintPreviewControl.ZoomMode = C1.Win.C1Preview.ZoomModeEnum.Custom : m_S1PrintPreviewControl.ZoomFactor = 0.5
                Case 0.25 : m_S1PrintPreviewControl.ZoomMode = C1.Win.C1Preview.ZoomModeEnum.Custom : m_S1PrintPreviewControl.ZoomFactor = 0.25
                Case 0 : m_S1PrintPreviewControl.ZoomMode = C1.Win.C1Preview.ZoomModeEnum.ActualSize
                Case 1 : m_S1PrintPreviewControl.ZoomMode = C1.Win.C1Preview.ZoomModeEnum.FullPage
                Case 2 : m_S1PrintPreviewControl.ZoomMode = C1.Win.C1Preview.ZoomModeEnum.PageWidth
                Case 3 : m_S1PrintPreviewControl.ZoomMode = C1.Win.C1Preview.ZoomModeEnum.TwoPages
            End Select
        End If
        ' Both branches store the control's current factor and mode. In the Custom branch the mode
        ' written is Custom, which is what the control reports.
        If m_S1PrintPreviewControl.ZoomMode = C1.Win.C1Preview.ZoomModeEnum.Custom Then
            AddInGlobals.ActiveSink.WindowSpecificSettings.PreviewZoomFactor = m_S1PrintPreviewControl.ZoomFactor
            AddInGlobals.ActiveSink.WindowSpecificSettings.PreviewZoomMode = C1.Win.C1Preview.ZoomModeEnum.Custom
        Else
            AddInGlobals.ActiveSink.WindowSpecificSettings.PreviewZoomFactor = m_S1PrintPreviewControl.ZoomFactor
            AddInGlobals.ActiveSink.WindowSpecificSettings.PreviewZoomMode = m_S1PrintPreviewControl.ZoomMode
        End If

    End Sub

    Private Sub m_PrintPreviewPane_PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Handles m_PrintPreviewPane.PropertyChanged
        ' The flag stays True only while this handler updates the page display or the settings.
        m_PreviewScrollBarChanging = True
        Select Case e.PropertyName
            Case "Pages", "StartPageIdx"
                ' StartPageIdx is zero-based. For example, index 0 with 3 pages shows "Page 1 of
                ' 3", disables First and Previous, and enables Next and Last.
                Dim iPage As Integer = m_PrintPreviewPane.StartPageIdx + 1
                Dim iTotalPages As Integer = m_PrintPreviewPane.Pages.Count
                txtPage.Text = String.Format("Page {0} of {1}", iPage, iTotalPages)
                tbFirstPage.IsEnabled = iPage > 1
                tbPreviousPage.IsEnabled = iPage > 1
                tbNextPage.IsEnabled = iPage < iTotalPages
                tbLastPage.IsEnabled = iPage < iTotalPages
            Case "ZoomMode"
                ' A zoom change made in the pane itself is stored at once, with both mode and
                ' factor, so the settings match what the pane shows.
                AddInGlobals.ActiveSink.WindowSpecificSettings.PreviewZoomMode = m_PrintPreviewPane.ZoomMode
                AddInGlobals.ActiveSink.WindowSpecificSettings.PreviewZoomFactor = m_PrintPreviewPane.ZoomFactor
            Case "ZoomFactor"
                AddInGlobals.ActiveSink.WindowSpecificSettings.PreviewZoomMode = m_PrintPreviewPane.ZoomMode
                AddInGlobals.ActiveSink.WindowSpecificSettings.PreviewZoomFactor = m_PrintPreviewPane.ZoomFactor
        End Select

        m_PreviewScrollBarChanging = False


    End Sub

    ''' <summary>
    ''' Closing lets the window close only while IsPreviewReady is True. Setting it here means the window
    ''' can be closed once a preview has been produced.
    ''' </summary>
    Private Sub m_S1PrintPreviewControl_PreviewReady() Handles m_S1PrintPreviewControl.PreviewReady
        AddInGlobals.IsPreviewReady = True

        ' Must run before the lines below, because it assigns m_PrintPreviewPane, which they read.
        Call Initialize_Objects()

        ' Repeats the "Pages" logic of the PropertyChanged handler so the page box and the
        ' navigation buttons are set even without a later Pages change.
        Dim iPage As Integer = m_PrintPreviewPane.StartPageIdx + 1
        Dim iTotalPages As Integer = m_PrintPreviewPane.Pages.Count
        txtPage.Text = String.Format("Page {0} of {1}", iPage, iTotalPages)
        tbFirstPage.IsEnabled = iPage > 1
        tbPreviousPage.IsEnabled = iPage > 1
        tbNextPage.IsEnabled = iPage < iTotalPages
        tbLastPage.IsEnabled = iPage < iTotalPages

        RaiseEvent Ready()
    End Sub


    Private Sub tbFirstPage_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim bol As Boolean
        ' The Boolean returned by the pane's scroll and page commands is stored but not otherwise
        ' used.
        bol = m_S1PrintPreviewControl.PreviewPane.DoScrollTop
    End Sub

    Private Sub tbLastPage_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim bol As Boolean
        bol = m_S1PrintPreviewControl.PreviewPane.DoScrollBottom
    End Sub

    Private Sub tbNextPage_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim bol As Boolean
        bol = m_S1PrintPreviewControl.PreviewPane.DoGoNextPage
    End Sub

    Private Sub tbPageLayoutContinous_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Turns on continuous scrolling but leaves the current page layout as it is.
        m_S1PrintPreviewControl.PreviewPane.Continuous = True
    End Sub

    Private Sub tbPageLayoutFacing_click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Facing layout is paired with continuous scrolling; the Normal button below turns
        ' continuous off again.
        m_S1PrintPreviewControl.PreviewPane.PageLayout = C1.Win.C1Preview.PageLayoutEnum.Facing
        m_S1PrintPreviewControl.PreviewPane.Continuous = True
    End Sub

    Private Sub tbPageLayoutNormal_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        m_S1PrintPreviewControl.PreviewPane.PageLayout = C1.Win.C1Preview.PageLayoutEnum.Normal
        m_S1PrintPreviewControl.PreviewPane.Continuous = False
    End Sub

    Private Sub tbPreviousPage_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim bol As Boolean
        bol = m_S1PrintPreviewControl.PreviewPane.DoGoPreviousPage
    End Sub

    Private Sub tbPrint_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        m_S1PrintPreviewControl.Print(True)

    End Sub

    Private Sub tbSave_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        m_S1PrintPreviewControl.Export(False)
    End Sub
    ''' <summary>
    ''' There are three outcomes: close without saving when no control exists, cancel while the pane
    ''' is busy or no preview is ready, otherwise save settings and close.
    ''' </summary>
    Private Sub winPrintPreview_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        If (Not Me.m_S1PrintPreviewControl Is Nothing) Then
            If (Me.m_S1PrintPreviewControl.PreviewPane.Busy) Then
                e.Cancel = True
                Return
            End If
            If (AddInGlobals.IsPreviewReady) Then


                ' Position is stored as Left, Top, Height, Width joined by FS_DELIM in that order.
                ' For example, 100, 50, 600 and 800 become those four numbers separated by
                ' FS_DELIM, and any reader must split them in the same order.
                AddInGlobals.ActiveSink.WindowSpecificSettings.PreviewWindowPosition = CStr(Me.Left) & FS_DELIM & CStr(Me.Top) & FS_DELIM & CStr(Me.Height) & FS_DELIM & CStr(Me.Width)
                AddInGlobals.ActiveSink.WindowSpecificSettings.PreviewZoomMode = m_S1PrintPreviewControl.ZoomMode
                AddInGlobals.ActiveSink.WindowSpecificSettings.PreviewZoomFactor = m_S1PrintPreviewControl.ZoomFactor
                AddInGlobals.ActiveSink.WindowSpecificSettings.PreviewOutlineTabWidth = m_S1PrintPreviewControl.PreviewOutlineTabWidth
                ' The document is detached from the control after its zoom and outline width have
                ' been read.
                m_S1PrintPreviewControl.Document = Nothing

                AddInGlobals.Logger.WriteEntry(COMPONENT_NAME, "winPrintPreview_Closing", "Close Beginning")
                ' Runs after every preview setting above has been assigned, between the begin and
                ' end log entries.
                AddInGlobals.ActiveSink.SaveSettings("winPrintPreview_Closing", "")
                AddInGlobals.Logger.WriteEntry(COMPONENT_NAME, "winPrintPreview_Closing", "Close Ending")
                Return
            End If
            ' Reached when IsPreviewReady is False: the close is cancelled and nothing is saved.
            e.Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' Called from the PreviewReady handler and resets the window's state for a ready preview.
    ''' </summary>
    Private Sub Initialize_Objects()
        Const THIS_METHOD As String = "frmPrintPreview.Initialize_Objects"

        Try
            AddInGlobals.Logger.WriteEntry(COMPONENT_NAME, THIS_METHOD, "")

            ucWindowTitle.Version = AddInGlobals.VersionText

            ' init vars
            AddInGlobals.IsSuspended = False
            m_ZoomModeChanging = False

            ' Assigning the WithEvents field hooks the pane's PropertyChanged, so page and zoom
            ' changes start updating the window from here on.
            m_PrintPreviewPane = m_S1PrintPreviewControl.PreviewPane

            AddInGlobals.IsExpanded = False
            tbSave.IsEnabled = AddInGlobals.IsExpanded
            tbPrint.IsEnabled = AddInGlobals.IsExpanded

            m_PreviewScrollBarChanging = False

        Catch ex As Exception
            ' Errors are only logged, and the PreviewReady handler continues after this returns.
            AddInGlobals.Logger.WriteMessage(String.Format("Initialize_Objects failed: {0}", ex.ToString()))
        End Try
    End Sub

    ''' <summary>
    ''' Called from the constructor after InitializeComponent, so grdPrintPreview already exists
    ''' when the host is added.
    ''' </summary>
    Private Sub Initialize_Form()
        Dim host As New WindowsFormsHost()

        m_S1PrintPreviewControl = New BelveNex.PrintPreview.S1PrintPreviewControl()
        With m_S1PrintPreviewControl
            ' The control's own print and save actions and its toolbars are turned off. The
            ' window's tbPrint and tbSave buttons call Print and Export directly.
            .AllowPrint = False
            .AllowSave = False
            .BorderStyle = System.Windows.Forms.BorderStyle.None
            .ColorMode = False
            .Document = Nothing
            .ExportDirectory = Nothing
            .ExportFileName = Nothing
            .Landscape = False
            .Name = "S1PrintPreviewControl1"
            .NavigationPanel = True
            .PaperKind = System.Drawing.Printing.PaperKind.Custom
            .PrintDocument = Nothing
            .S1MultiDocument = Nothing
            .ShowToolBars = False
            ' Starting zoom only. InitializeForm replaces mode and factor with the saved settings
            ' after the first render.
            .ZoomFactor = 0.31678358F
            .ZoomMode = C1.Win.C1Preview.ZoomModeEnum.TwoPages
            ' The preview actions the control offers are set from a numeric flag value cast to
            ' C1PreviewActionFlags.
            m_S1PrintPreviewControl.AvailablePreviewActions = CType(40894496, C1.Win.C1Preview.C1PreviewActionFlags)
            .ShowNavigationPanel = True
            .ShowPrintableArea = True
            .Padding = New System.Windows.Forms.Padding(0, 0, 0, 0)
        End With

        ' The WinForms control needs a WindowsFormsHost to live in the WPF grid, and it appears
        ' only once the host is added.
        host.Child = m_S1PrintPreviewControl
        grdPrintPreview.Children.Add(host)
    End Sub

End Class
End Namespace
