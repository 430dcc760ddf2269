Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports C1.Win.C1Preview
Imports App.Logging

Namespace BelveNex.PrintPreview
''' <summary>
''' Shows an S1PrintDocument or S1MultiDocument in a preview pane, with a toolbar (paging, zoom,
''' page layout, print, export, navigation panel) and a navigation panel listing the pages.
''' Print and Export work on the pages the pane shows.
''' </summary>
<LicenseProvider(GetType(LicFileLicenseProvider))>
Public Class S1PrintPreviewControl
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Fill-docked pane that renders the document; the toolbar, the list and the Print and Export
    ''' methods all act on it.
    ''' </summary>
    Private m_PreviewPane As C1PreviewPane
    Private m_ToolBar As ToolStrip
    ''' <summary>
    ''' Page list kept in step with the pane: item i (0-based) stands for page i, so "Page 1" is
    ''' index 0.
    ''' </summary>
    Private m_Navigation As ListBox
    Private m_PrintButton As ToolStripButton
    Private m_SaveButton As ToolStripButton
    Private m_AvailablePreviewActions As C1PreviewActionFlags
    ''' <summary>
    ''' Copied into the page settings' Color by Print before the dialog opens, so the dialog starts
    ''' from it.
    ''' </summary>
    Private m_ColorMode As Boolean = True
    Private m_Landscape As Boolean
    Private m_PaperKind As PaperKind = PaperKind.Letter
    ''' <summary>
    ''' Host-level switch; the panel shows only when this and m_ShowNavigationPanel are both True.
    ''' </summary>
    Private m_NavigationPanel As Boolean = True
    ''' <summary>
    ''' User-level switch flipped by the toolbar's "Navigation panel" button.
    ''' </summary>
    Private m_ShowNavigationPanel As Boolean = True
    Private m_ShowPrintableArea As Boolean
    ''' <summary>
    ''' Empty or Nothing makes Export use the system temp folder.
    ''' </summary>
    Private m_ExportDirectory As String
    ''' <summary>
    ''' Empty or Nothing makes Export use "Preview.png".
    ''' </summary>
    Private m_ExportFileName As String

    ''' <summary>
    ''' Raised when a document has been laid out in the pane.
    ''' </summary>
    Public Event PreviewReady()

    Public Sub New()
        m_PreviewPane = New C1PreviewPane With {.Dock = DockStyle.Fill}
        ' IntegralHeight False lets the docked list fill its full height instead of shrinking to a
        ' whole number of items.
        m_Navigation = New ListBox With {.Dock = DockStyle.Left, .Width = 120, .IntegralHeight = False}
        m_ToolBar = New ToolStrip With {.Dock = DockStyle.Top, .GripStyle = ToolStripGripStyle.Hidden}
        ' First and Last scroll the pane to its top or bottom rather than setting a page index.
        AddButton("First page", ImageResources.Arrow_First_24, Sub() m_PreviewPane.DoScrollTop())
        AddButton("Previous page", ImageResources.Arrow_Left_24, Sub() m_PreviewPane.DoGoPreviousPage())
        AddButton("Next page", ImageResources.Arrow_Right_24, Sub() m_PreviewPane.DoGoNextPage())
        AddButton("Last page", ImageResources.Arrow_Last_24, Sub() m_PreviewPane.DoScrollBottom())
        ' Each click multiplies the zoom factor: from 1.0, Zoom in gives 1.25 and then 1.5625, and
        ' Zoom out from 1.25 returns to 1.0.
        AddButton("Zoom out", ImageResources.Minus_24, Sub() Zoom(1 / 1.25F))
        AddButton("Zoom in", ImageResources.Plus_24, Sub() Zoom(1.25F))
        AddButton("Actual size", ImageResources.zoom_in, Sub() ZoomMode = ZoomModeEnum.ActualSize)
        ' Single page turns continuous scrolling off, Two pages turns it on, and Continuous sets
        ' only the flag, keeping whatever layout is current.
        AddButton("Single page", ImageResources.Page_single_48x48, Sub() SetLayout(PageLayoutEnum.Normal, False))
        AddButton("Two pages", ImageResources.Page_Two_48x48, Sub() SetLayout(PageLayoutEnum.Facing, True))
        AddButton("Continuous", ImageResources.Page_continous_48x48, Sub() m_PreviewPane.Continuous = True)
        ' The Print and Export buttons are kept so that AllowPrint and AllowSave can enable or
        ' disable them.
        m_PrintButton = AddButton("Print", ImageResources.Print_LargeImage, Sub() Print(True))
        m_SaveButton = AddButton("Export", ImageResources.if_file_extension_pdf_64239, Sub() Export(True))
        AddButton("Navigation panel", ImageResources.View_page_outline_24, Sub() ShowNavigationPanel = Not ShowNavigationPanel)
        ' After Items.Clear the index is -1; the guard keeps that from reaching StartPageIdx.
        AddHandler m_Navigation.SelectedIndexChanged, Sub() If m_Navigation.SelectedIndex >= 0 Then m_PreviewPane.StartPageIdx = m_Navigation.SelectedIndex
        AddHandler m_PreviewPane.PropertyChanged, AddressOf PreviewPane_PropertyChanged
        ' With docking, the last control added is laid out first, so the toolbar spans the full
        ' width, the list takes the left edge below it, and the pane fills what is left.
        Controls.Add(m_PreviewPane)
        Controls.Add(m_Navigation)
        Controls.Add(m_ToolBar)
    End Sub

    Private Function AddButton(ByVal text As String, ByVal image As Image, ByVal action As Action) As ToolStripButton
        ' The action is wrapped so it fits the Click handler signature; only the image shows on
        ' the bar.
        Dim button As New ToolStripButton(text, image, Sub() action()) With {.DisplayStyle = ToolStripItemDisplayStyle.Image}
        m_ToolBar.Items.Add(button)
        Return button
    End Function

    Private Sub Zoom(ByVal factor As Single)
        ' The current factor is read before the mode switches to Custom, so scaling starts from
        ' the zoom now on screen, including one set by a fit mode.
        Dim zoomNow As Single = m_PreviewPane.ZoomFactor
        m_PreviewPane.ZoomMode = ZoomModeEnum.Custom
        m_PreviewPane.ZoomFactor = zoomNow * factor
    End Sub

    Private Sub SetLayout(ByVal layout As PageLayoutEnum, ByVal continuous As Boolean)
        m_PreviewPane.PageLayout = layout
        m_PreviewPane.Continuous = continuous
    End Sub

    Private Sub PreviewPane_PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' Keeps the page list in step with the pane, whichever side the change starts from.
        Select Case e.PropertyName
            Case "Pages"
                m_Navigation.Items.Clear()
                ' Rebuilt whenever the page set changes: three pages give "Page 1" to "Page 3" at
                ' indices 0 to 2.
                For i As Integer = 1 To m_PreviewPane.Pages.Count
                    m_Navigation.Items.Add(String.Format("Page {0}", i))
                Next
            Case "StartPageIdx"
                ' The start page can be past the list, for example before the list is rebuilt, so
                ' the selection is set only for an index the list already holds.
                If m_PreviewPane.StartPageIdx < m_Navigation.Items.Count Then m_Navigation.SelectedIndex = m_PreviewPane.StartPageIdx
        End Select
    End Sub

    ''' <summary>
    ''' Changes made straight on the pane skip this control's logic; setting its Document here
    ''' raises no PreviewReady.
    ''' </summary>
    Public ReadOnly Property PreviewPane() As C1PreviewPane
        Get
            Return m_PreviewPane
        End Get
    End Property

    ''' <summary>
    ''' The shown document: an S1PrintDocument (laid out here), an S1MultiDocument, or Nothing.
    ''' </summary>
    Public Property Document() As Object
        Get
            Return m_PreviewPane.Document
        End Get
        Set(ByVal Value As Object)
            m_PreviewPane.Document = Value
            ' Setting Nothing clears the pane silently. The typed setters below go through here,
            ' so they raise the event too.
            If Value IsNot Nothing Then RaiseEvent PreviewReady()
        End Set
    End Property

    Public Property PrintDocument() As S1PrintDocument
        Get
            ' TryCast gives Nothing for any other document type, so at most one of the two typed
            ' getters returns a document.
            Return TryCast(m_PreviewPane.Document, S1PrintDocument)
        End Get
        Set(ByVal Value As S1PrintDocument)
            Document = Value
        End Set
    End Property

    Public Property S1MultiDocument() As S1MultiDocument
        Get
            Return TryCast(m_PreviewPane.Document, S1MultiDocument)
        End Get
        Set(ByVal Value As S1MultiDocument)
            Document = Value
        End Set
    End Property

    Public Property ZoomMode() As ZoomModeEnum
        Get
            Return m_PreviewPane.ZoomMode
        End Get
        Set(ByVal Value As ZoomModeEnum)
            m_PreviewPane.ZoomMode = Value
        End Set
    End Property

    Public Property ZoomFactor() As Single
        Get
            Return m_PreviewPane.ZoomFactor
        End Get
        Set(ByVal Value As Single)
            m_PreviewPane.ZoomFactor = Value
        End Set
    End Property

    Public Property AvailablePreviewActions() As C1PreviewActionFlags
        Get
            Return m_AvailablePreviewActions
        End Get
        Set(ByVal Value As C1PreviewActionFlags)
            m_AvailablePreviewActions = Value
        End Set
    End Property

    ''' <summary>
    ''' Enables the toolbar's Print button; Print itself always works.
    ''' </summary>
    Public Property AllowPrint() As Boolean
        Get
            ' The enabled state lives on the button itself, and no field holds it.
            Return m_PrintButton.Enabled
        End Get
        Set(ByVal Value As Boolean)
            m_PrintButton.Enabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Enables the toolbar's Export button; Export itself always works.
    ''' </summary>
    Public Property AllowSave() As Boolean
        Get
            Return m_SaveButton.Enabled
        End Get
        Set(ByVal Value As Boolean)
            m_SaveButton.Enabled = Value
        End Set
    End Property

    ''' <summary>
    ''' Printing in colour (the printer page setting).
    ''' </summary>
    Public Property ColorMode() As Boolean
        Get
            Return m_ColorMode
        End Get
        Set(ByVal Value As Boolean)
            m_ColorMode = Value
        End Set
    End Property

    Public Property Landscape() As Boolean
        Get
            Return m_Landscape
        End Get
        Set(ByVal Value As Boolean)
            m_Landscape = Value
        End Set
    End Property

    Public Property PaperKind() As PaperKind
        Get
            Return m_PaperKind
        End Get
        Set(ByVal Value As PaperKind)
            m_PaperKind = Value
        End Set
    End Property

    Public Property NavigationPanel() As Boolean
        Get
            Return m_NavigationPanel
        End Get
        Set(ByVal Value As Boolean)
            m_NavigationPanel = Value
            ' The same condition is set in both setters, so the order in which the host and the
            ' user change them does not matter.
            m_Navigation.Visible = m_NavigationPanel AndAlso m_ShowNavigationPanel
        End Set
    End Property

    Public Property ShowNavigationPanel() As Boolean
        Get
            Return m_ShowNavigationPanel
        End Get
        Set(ByVal Value As Boolean)
            m_ShowNavigationPanel = Value
            m_Navigation.Visible = m_NavigationPanel AndAlso m_ShowNavigationPanel
        End Set
    End Property

    Public Property ShowPrintableArea() As Boolean
        Get
            Return m_ShowPrintableArea
        End Get
        Set(ByVal Value As Boolean)
            m_ShowPrintableArea = Value
        End Set
    End Property

    Public Property ShowToolBars() As Boolean
        Get
            Return m_ToolBar.Visible
        End Get
        Set(ByVal Value As Boolean)
            m_ToolBar.Visible = Value
        End Set
    End Property

    ''' <summary>
    ''' Width of the navigation panel, in pixels.
    ''' </summary>
    Public ReadOnly Property PreviewOutlineTabWidth() As Integer
        Get
            ' Starts at the 120 set in the constructor.
            Return m_Navigation.Width
        End Get
    End Property

    Public Property ExportDirectory() As String
        Get
            Return m_ExportDirectory
        End Get
        Set(ByVal Value As String)
            m_ExportDirectory = Value
        End Set
    End Property

    Public Property ExportFileName() As String
        Get
            Return m_ExportFileName
        End Get
        Set(ByVal Value As String)
            m_ExportFileName = Value
        End Set
    End Property

    ''' <summary>
    ''' Prints the shown pages on the document's printer (the default one when it names none), or
    ''' on the one picked in the print dialog.
    ''' </summary>
    Public Sub Print(ByVal ShowDialog As Boolean)
        Dim settings As New PrinterSettings
        ' A non-empty Printer on the print document takes over from the system default printer,
        ' which a new PrinterSettings starts with.
        If PrintDocument IsNot Nothing AndAlso Not String.IsNullOrEmpty(PrintDocument.Printer) Then settings.PrinterName = PrintDocument.Printer
        ' A multi-document supplies the printer only when no single print document is shown.
        If PrintDocument Is Nothing AndAlso S1MultiDocument IsNot Nothing Then settings.PrinterName = S1MultiDocument.Printer
        settings.DefaultPageSettings.Color = m_ColorMode
        If ShowDialog Then
            Using dlg As New PrintDialog With {.PrinterSettings = settings, .UseEXDialog = True}
                ' The dialog edits the same settings object, so the printer and options picked are
                ' the ones printed with. Cancel returns without printing.
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            End Using
        End If
        ' A failure is logged and shown to the user and not rethrown, so callers never see the
        ' exception.
        Try
            m_PreviewPane.Print(settings)
        Catch ex As Exception
            LogException(ex, "S1PrintPreviewControl.Print")
            ShowMessage(ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the shown pages to files named from ExportFileName in ExportDirectory (the temp
    ''' folder and "Preview.png" when unset), one image per page; the dialog lets the user pick the
    ''' name, and the first file is then opened. Returns the files written.
    ''' </summary>
    Public Function Export(ByVal ShowDialog As Boolean) As String()
        ' Example: with ExportDirectory unset and ExportFileName "Report.png", the target is
        ' Report.png in the temp folder.
        Dim sDirectory As String = If(String.IsNullOrEmpty(m_ExportDirectory), IO.Path.GetTempPath(), m_ExportDirectory)
        Dim sFile As String = IO.Path.Combine(sDirectory, If(String.IsNullOrEmpty(m_ExportFileName), "Preview.png", m_ExportFileName))
        If ShowDialog Then
            ' The dialog opens on the computed folder and name, with PNG as the first filter.
            Using dlg As New SaveFileDialog With {.InitialDirectory = sDirectory, .FileName = IO.Path.GetFileName(sFile), .Filter = "PNG images (*.png)|*.png|All files (*.*)|*.*"}
                ' Cancel returns an empty array, not Nothing, so callers can always read Length.
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Return New String() {}
                sFile = dlg.FileName
            End Using
        End If
        ' Export writes to the chosen path, and its returned list, not sFile, is what the caller
        ' gets.
        Dim files As String() = m_PreviewPane.Export(sFile)
        ' Only a dialog-driven export opens its result, and only the first file, so silent exports
        ' never launch a viewer.
        If ShowDialog AndAlso files.Length > 0 Then
            Try
                ' A failure to open is only logged; the files are still written and returned.
                ShellExecuteA(0, "open", files(0), "", "", 1)
            Catch ex As Exception
                LogException(ex, "S1PrintPreviewControl.Export")
            End Try
        End If
        Return files
    End Function

End Class
End Namespace
