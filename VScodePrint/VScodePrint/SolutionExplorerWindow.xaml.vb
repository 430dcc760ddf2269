Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Input
Imports App
Imports BelveNex.Controls
Imports BelveNex.SolutionEnumerator
Imports EnvDTE
Imports Microsoft.VisualStudio.Shell.Interop

Namespace VScodePrint
''' <summary>
''' The custom selection: the open solution as a tree with a check box on each node, and Preview,
''' Print and Export buttons that run the CodePrintJob for the ticked items. The ticks can be saved
''' to a check-state file and loaded again, one line per node: its state, a tab, its full path.
''' </summary>
Partial Friend Class SolutionExplorerWindow
    Inherits System.Windows.Window

    Const COMPONENT_NAME As String = "winSolutionExplorer"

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

    Private m_CodeProcessor As CodePrintJob
    Private m_IsLoaded As Boolean = False
    Private m_Loader As SolutionLoaderProgressWindow
    ''' <summary>
    ''' The icons that EnumerateSolution saves, keyed by extension and open or closed state; kept
    ''' over reloads so each icon is harvested once.
    ''' </summary>
    Private ReadOnly m_ImageList As New SortedList

    Public Sub New()
        InitializeComponent()
        Me.ucWindowTitle.Version = AddInGlobals.VersionText
    End Sub

    ''' <summary>The print job that Preview, Print and Export run.</summary>
    Friend Property CodeProcessor As CodePrintJob
        Get
            Return m_CodeProcessor
        End Get
        Set(value As CodePrintJob)
            m_CodeProcessor = value
        End Set
    End Property

    ''' <summary>True once ReloadSolution has filled the tree and was not aborted.</summary>
    Friend Shadows ReadOnly Property IsLoaded As Boolean
        Get
            Return m_IsLoaded
        End Get
    End Property

    ''' <summary>The project items ticked in the tree, folders left out, in tree order.</summary>
    Friend ReadOnly Property CheckedItems As List(Of ProjectItem)
        Get
            Dim items As New List(Of ProjectItem)
            For Each node As TreeNode In tvSolution.CheckedNodes()
                Dim item As ProjectItem = TryCast(node.Tag, ProjectItem)
                If item IsNot Nothing AndAlso item.Kind <> EnvDTE.Constants.vsProjectItemKindPhysicalFolder AndAlso item.Kind <> EnvDTE.Constants.vsProjectItemKindVirtualFolder Then
                    items.Add(item)
                End If
            Next
            Return items
        End Get
    End Property

    Friend Sub SetStatusText(text As String)
        Me.txtStatus.Text = text
        DelegateHolder.ForceRefresh(Me.txtStatus)
    End Sub

    ''' <summary>
    ''' Fills the tree from the open solution through EnumerateSolution, while the loader window
    ''' shows each item; its Abort leaves the tree empty and IsLoaded False.
    ''' </summary>
    Friend Sub ReloadSolution()
        Dim loader As New SolutionLoaderProgressWindow
        m_IsLoaded = False
        tvSolution.Clear()
        Try
            AddInGlobals.Logger.WriteEntry(COMPONENT_NAME, "ReloadSolution", AddInGlobals.HostDte.Solution.FullName)
            loader.SetNotice(AddInGlobals.ActiveHandler.Translate("Loading the solution"))
            loader.Show()
            loader.ShowStatusWithAbort(AddInGlobals.HostDte.Solution.FullName)
            m_Loader = loader

            Dim imageFolder As String = Path.Combine(Path.GetTempPath(), My.Application.Info.AssemblyName)
            Directory.CreateDirectory(imageFolder)
            Dim walk As New EnumerateSolution(AddInGlobals.HostDte, m_ImageList, imageFolder, False)
            AddHandler walk.Changed, AddressOf Solution_Changed
            walk.LoadSolution(True, False)

            If loader.Cancelled Then
                tvSolution.Clear()
            Else
                m_IsLoaded = True
            End If
            SetStatusText("")
        Finally
            m_Loader = Nothing
            loader.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Makes the node for an item and hangs it under its parent. After Abort the node is left out
    ''' of the tree, so the rest of the walk adds nothing.
    ''' </summary>
    Private Sub Solution_Changed(hierarchy As IVsHierarchy, ParentNode As TreeNode, ByRef Node As TreeNode, Item As Object, ItemID As Object, Name As String)
        Node = New TreeNode(Name) With {.Tag = Item}
        If m_Loader IsNot Nothing AndAlso m_Loader.Cancelled Then Return
        If ParentNode Is Nothing Then
            tvSolution.Nodes.Add(Node)
        Else
            ParentNode.Add(Node)
        End If
        If m_Loader IsNot Nothing Then m_Loader.SetStatus(Name)
        AddInGlobals.RefreshUi()
    End Sub

    ''' <summary>
    ''' Clears every tick, then ticks or clears each node named in the check-state file. Lines
    ''' whose node is not in the tree are skipped.
    ''' </summary>
    Friend Sub LoadCheckStates(filename As String)
        For Each node As TreeNode In tvSolution.Nodes
            node.IsChecked = False
        Next
        For Each line As String In File.ReadAllLines(filename)
            Dim parts() As String = line.Split(New Char() {ControlChars.Tab}, 2)
            If parts.Length < 2 Then Continue For
            Dim node As TreeNode = tvSolution.FindNode(parts(1))
            Dim state As Boolean
            If node IsNot Nothing Then
                node.IsChecked = If(Boolean.TryParse(parts(0), state), state, CType(Nothing, Boolean?))
            End If
        Next
    End Sub

    ''' <summary>Writes every node's state and full path to the check-state file.</summary>
    Friend Sub SaveCheckStates(filename As String)
        Dim lines As New List(Of String)
        For Each node As TreeNode In tvSolution.AllNodes()
            lines.Add(String.Format("{0}{1}{2}", node.IsChecked, ControlChars.Tab, node.FullPath))
        Next
        File.WriteAllLines(filename, lines)
    End Sub

    ''' <summary>Shows the window in front, restored, with Print and Export enabled as the licence allows.</summary>
    Friend Sub ActivateWindow()
        Me.Show()
        If Me.WindowState = WindowState.Minimized Then Me.WindowState = WindowState.Normal
        Me.Activate()
        EnableRunButtons()
    End Sub

    Friend Sub ShowExplorerTab()
        Me.tcExplorer.SelectedItem = Me.tabExplorer
    End Sub

    ''' <summary>
    ''' Hands the window's content to another host (the tool window) and returns it; the window's
    ''' handlers keep working on it there.
    ''' </summary>
    Friend Function DetachContent() As UIElement
        Dim element As UIElement = CType(Me.Content, UIElement)
        Me.Content = Nothing
        Return element
    End Function

    Private Sub EnableRunButtons()
        ' Like the print and export menu items, these two follow the licence flag.
        Me.tbPrint.IsEnabled = AddInGlobals.IsExpanded
        Me.tbExport.IsEnabled = AddInGlobals.IsExpanded
    End Sub

    Private Sub RunSelection(mode As AddInGlobals.ScanMode)
        Try
            AddInGlobals.Logger.WriteEntry(COMPONENT_NAME, "RunSelection", mode.ToString())
            If CheckedItems.Count = 0 Then
                SetStatusText(AddInGlobals.ActiveHandler.Translate("Tick the items to process"))
                Return
            End If
            ' Another command may have changed the scope since this window was opened.
            AddInGlobals.ActiveSink.PrintConfiguration.Mode = AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_ALL_PROJECTITEMS
            m_CodeProcessor.Run(mode, Me, "")
        Catch ex As Exception
            AddInGlobals.ShowMessage(ex, COMPONENT_NAME)
        End Try
    End Sub

    Private Sub tbPreview_Click(sender As Object, e As RoutedEventArgs) Handles tbPreview.Click
        RunSelection(AddInGlobals.ScanMode.IS_PREVIEWING)
    End Sub

    Private Sub tbPrint_Click(sender As Object, e As RoutedEventArgs) Handles tbPrint.Click
        RunSelection(AddInGlobals.ScanMode.IS_PRINTING)
    End Sub

    Private Sub tbExport_Click(sender As Object, e As RoutedEventArgs) Handles tbExport.Click
        RunSelection(AddInGlobals.ScanMode.IS_EXPORTING)
    End Sub

    Private Sub tbRefresh_Click(sender As Object, e As RoutedEventArgs) Handles tbRefresh.Click
        Try
            If AddInGlobals.HostDte.Solution.IsOpen Then ReloadSolution()
        Catch ex As Exception
            AddInGlobals.ShowMessage(ex, COMPONENT_NAME)
        End Try
    End Sub

    Private Sub btnLoadSelection_Click(sender As Object, e As RoutedEventArgs) Handles btnLoadSelection.Click
        Dim dlg As New Microsoft.Win32.OpenFileDialog With {.Filter = CheckStateFilter()}
        If dlg.ShowDialog(Me) = True Then
            Try
                LoadCheckStates(dlg.FileName)
            Catch ex As Exception
                AddInGlobals.ShowMessage(ex, COMPONENT_NAME)
            End Try
        End If
    End Sub

    Private Sub btnSaveSelection_Click(sender As Object, e As RoutedEventArgs) Handles btnSaveSelection.Click
        Dim dlg As New Microsoft.Win32.SaveFileDialog With {.Filter = CheckStateFilter()}
        If dlg.ShowDialog(Me) = True Then
            Try
                SaveCheckStates(dlg.FileName)
            Catch ex As Exception
                AddInGlobals.ShowMessage(ex, COMPONENT_NAME)
            End Try
        End If
    End Sub

    Private Function CheckStateFilter() As String
        Return AddInGlobals.ActiveHandler.Translate("Check states (*.txt)|*.txt|All files (*.*)|*.*")
    End Function

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.Hide()
    End Sub

    ''' <summary>The window is kept for the next command, so closing it only hides it.</summary>
    Private Sub winSolutionExplorer_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        e.Cancel = True
        Me.Hide()
    End Sub

    ''' <summary>The content's own Loaded, so captions and buttons are set in the tool window as well.</summary>
    Private Sub dpExplorer_Loaded(sender As Object, e As RoutedEventArgs) Handles dpExplorer.Loaded
        EnableRunButtons()
        Try
            Me.Title = AddInGlobals.ActiveHandler.Translate(Me.Title)
            AddInGlobals.ActiveHandler.Translate(Me, New Object() {lblPreview, lblPrint, lblExport, lblRefresh, tabExplorer, btnLoadSelection, btnSaveSelection, btnClose})
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Window_MouseDown(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseDown
        If e.LeftButton = MouseButtonState.Pressed Then
            ReleaseCapture()
            Dim rtn = SendMessage(DirectCast(PresentationSource.FromVisual(Me), System.Windows.Interop.HwndSource).Handle, WM_NCLBUTTONDOWN, HT_CAPTION, 0)
        End If
    End Sub

End Class
End Namespace
