' Shows the Visual Studio task list in a grid and starts printing, previewing or exporting through
' a code-print job. The constructor sets up the window once, localizes the toolbar, then fills the
' grid's task collection. LoadTaskItems walks the IDE task enumerator and turns each task into an
' App.TaskItem with its file, one-based line and, where it can be found, its project name. The
' Print, Preview and Export buttons each set a scan mode and printer mode, then pass the window to
' the job assigned through CodeProcessor. Every handler sends exceptions to MsgBoxMail instead of
' letting them escape.
Imports EnvDTE
Imports EnvDTE90
Imports Microsoft.VisualStudio.Shell.Interop
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Data
Imports System.Windows
Imports System.Windows.Controls
Namespace VScodePrint
Partial Friend Class TaskListWindow
    Inherits System.Windows.Window

    Const COMPONENT_NAME As String = "winTaskList"
    Const SW_SHOWMINIMIZED As Integer = &H2 'Makes the window minimized
    Const SW_SHOWNORMAL As Integer = 1 'Makes the window active and returned to default size and position

    ''' <summary>
    ''' Assigned only through the write-only CodeProcessor property; the button handlers call it
    ''' whenever the grid has items, so it must be set before the user can click them.
    ''' </summary>
    Dim CodeProcessor_ As App.CodePrintJob
    ''' <summary>
    ''' Guards FormLoad so the version text and DataContext are set only once; the constructor sets
    ''' it to False just before the first call.
    ''' </summary>
    Dim FormLoaded_ As Boolean
    Dim ColorControls() As System.Windows.Forms.TextBox = {}


    ''' <summary>
    ''' InitializeComponent must run first because FormLoad, the tooltip setup and LoadTaskItems all
    ''' use controls and resources that it creates.
    ''' </summary>
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        FormLoaded_ = False
        Me.FormLoad()
        Me.LocalizeStaticTooltips()
        Me.LoadTaskItems()

    End Sub

    ''' <summary>
    ''' The three labels get localized tooltips and the four toolbar buttons get a data context,
    ''' each through the active handler, with this window passed along as owner.
    ''' </summary>
    Private Sub LocalizeStaticTooltips()
        App.AddInGlobals.ActiveHandler.SetStaticTooltip(Me, lblPrint)
        App.AddInGlobals.ActiveHandler.SetStaticTooltip(Me, lblPreview)
        App.AddInGlobals.ActiveHandler.SetStaticTooltip(Me, lblExport)
        App.AddInGlobals.ActiveHandler.SetStaticDataContext(Me, tbPrint)
        App.AddInGlobals.ActiveHandler.SetStaticDataContext(Me, tbPreview)
        App.AddInGlobals.ActiveHandler.SetStaticDataContext(Me, tbExport)
        App.AddInGlobals.ActiveHandler.SetStaticDataContext(Me, tbRefresh)
    End Sub

    Private Sub FormLoad()
        If FormLoaded_ = False Then
            Me.ucWindowTitle.Version = App.AddInGlobals.VersionText
            ' Binding the window to itself lets XAML bindings reach its own properties.
            Me.DataContext = Me
            FormLoaded_ = True
        End If
    End Sub

    Friend WriteOnly Property CodeProcessor() As App.CodePrintJob
        Set(value As App.CodePrintJob)
            CodeProcessor_ = value
        End Set
    End Property

    Private Sub btnClose_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub

#Region " Funktionsaufrufe von der grafischen Oberfläche "

    ''' <summary>
    ''' Export uses the same TestPrinter mode as Print. When IsExpanded is False it only shows an
    ''' information message; otherwise it exports the selection if the grid holds any tasks.
    ''' </summary>
    Private Sub tbExport_Click(sender As Object, e As EventArgs) Handles tbExport.Click

        Const c_sFromFunction As String = ""

        Try

            App.AddInGlobals.Logger.WriteEntry(App.StringTable.GetString(12653), App.StringTable.GetString(62514), "")

            ' Clears the previous status before a new run so old messages do not remain.
            txtStatus.Text = ""

            Dim eProcessType As App.AddInGlobals.ScanMode = App.AddInGlobals.ScanMode.IS_EXPORTING
            App.AddInGlobals.ActiveSink.PrintConfiguration.Mode = App.AddInGlobals.ItemKind.TestPrinter
            ' eProcessType is fixed just above, so this branch depends only on
            ' IsExpanded.
            If eProcessType = App.AddInGlobals.ScanMode.IS_EXPORTING And (Not App.AddInGlobals.IsExpanded) Then
                Dim r As MsgBoxResult = App.AddInGlobals.ShowMessage(String.Format(App.AddInGlobals.ActiveHandler.Translate(App.AddInGlobals.CommandCode.ThisAllowed, App.StringTable.GetString(38257)), App.StringTable.GetString(1488)), "", vbInformation Or vbMsgBoxSetForeground)

                ' Subs in Codeprocessor vorhanden
            ElseIf dgTasks.HasItems Then

                ' The window is passed so the job can report back to it, for example through
                ' txtStatus.
                CodeProcessor_.SelectionExecute(eProcessType, Me, String.Empty)

            End If

        Catch ex As Exception
            ' Any exception, including one from an unassigned CodeProcessor, is shown through
            ' MsgBoxMail rather than ending the add-in.
            App.AddInGlobals.MsgBoxMail(ex, c_sFromFunction)
        End Try

    End Sub

    ''' <summary>
    ''' Preview differs from Print only in the PreviewPrinter mode and the IS_PREVIEWING scan mode.
    ''' </summary>
    Private Sub tbPreview_Click(sender As Object, e As EventArgs) Handles tbPreview.Click

        Const c_sFromFunction As String = ""

        Try

            App.AddInGlobals.Logger.WriteEntry(App.StringTable.GetString(12653), App.StringTable.GetString(62543), "")

            txtStatus.Text = ""

            Dim eProcessType As App.AddInGlobals.ScanMode = App.AddInGlobals.ScanMode.IS_PREVIEWING
            App.AddInGlobals.ActiveSink.PrintConfiguration.Mode = App.AddInGlobals.ItemKind.PreviewPrinter


            ' Subs in Codeprocessor vorhanden
            If dgTasks.HasItems Then

                CodeProcessor_.SelectionExecute(eProcessType, Me, String.Empty)

            End If

        Catch ex As Exception
            App.AddInGlobals.MsgBoxMail(ex, c_sFromFunction)
        End Try

    End Sub

    ''' <summary>
    ''' Print uses TestPrinter mode with IS_PRINTING and runs only when the grid has rows.
    ''' </summary>
    Private Sub tbPrint_Click(sender As Object, e As EventArgs) Handles tbPrint.Click

        Const c_sFromFunction As String = ""

        Try

            App.AddInGlobals.Logger.WriteEntry(App.StringTable.GetString(12653), App.StringTable.GetString(62574), "")

            txtStatus.Text = ""

            Dim eProcessType As App.AddInGlobals.ScanMode = App.AddInGlobals.ScanMode.IS_PRINTING
            App.AddInGlobals.ActiveSink.PrintConfiguration.Mode = App.AddInGlobals.ItemKind.TestPrinter

            ' Subs in Codeprocessor vorhanden
            If dgTasks.HasItems Then
                CodeProcessor_.SelectionExecute(eProcessType, Me, String.Empty)
            End If

        Catch ex As Exception
            App.AddInGlobals.MsgBoxMail(ex, c_sFromFunction)
        End Try

    End Sub

    Private Sub tbRefresh_Click(sender As Object, e As EventArgs) Handles tbRefresh.Click
        Const c_sFromFunction As String = ""

        Try

            App.AddInGlobals.Logger.WriteEntry(App.StringTable.GetString(12653), App.StringTable.GetString(62601), "")

            ' IsMarked is set to True before reloading, so the rebuilt list is treated as marked.
            App.AddInGlobals.IsMarked = True
            LoadTaskItems()

            ' sonst schaut die DataGrid-Column aus wie eine Textspalte (kein Marker bei IsChecked=True sichtbar)
            Me.DataContext = Nothing
            ' WPF does not raise a change when DataContext is set to the value it already has, so
            ' clearing it first forces every binding to be evaluated again.
            DataContext = Me
        Catch ex As Exception
            App.AddInGlobals.MsgBoxMail(ex, c_sFromFunction)
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Rebuilds the task collection from scratch. The project lookup is keyed by full document
    ''' path, and each IDE task becomes one TaskItem in enumeration order.
    ''' </summary>
    Public Sub LoadTaskItems()
        Const c_sFromFunction As String = ""
        Dim lstProjects As New Collection
        Dim currentProject As ProjectItem = Nothing
        Dim FilesList As New List(Of App.TaskItem)
        Try

            lstProjects = App.AddInGlobals.GetProjectItems()
            Dim enumTasks As IVsEnumTaskItems = Nothing
            Dim res As Integer = App.AddInGlobals.TaskList.EnumTaskItems(enumTasks)
            ' One-element arrays because Next fetches a single task per call into slot 0, and
            ' fetched(0) reports how many were actually returned.
            Dim taskItems(0) As IVsTaskItem
            Dim fetched(0) As UInteger
            ' Reset starts the enumerator at the first task, whatever its earlier position.
            Dim hr1 As Integer = enumTasks.Reset()

            FilesList.Clear()
            '
            ' Loop through all tasks in the task list.
            '
            While ((enumTasks.Next(1, taskItems, fetched) = Microsoft.VisualStudio.VSConstants.S_OK) AndAlso (fetched(0) = 1))

                ' The task list's line is zero-based; it is shown one-based.
                Dim line As Integer = Nothing
                Dim document As String = Nothing
                Dim message As String = Nothing

                '
                ' Get task text, line number, and document name.
                '
                Dim hr2 As Integer = taskItems(0).Line(line)
                Dim hr3 As Integer = taskItems(0).Document(document)
                Dim hr4 As Integer = taskItems(0).get_Text(message)

                Dim item As New App.TaskItem
                Dim projname As String = String.Empty
                item.Description = message
                item.ProjectName = ""
                ' Only the file name is shown, but the full path is kept in document for the
                ' project lookup below.
                item.Filename = System.IO.Path.GetFileName(document)
                item.Line = line + 1
                ' The project name stays empty when the path is not a key in the collection, the
                ' item is Nothing, it has no containing project, or reading Name throws.
                If lstProjects.Contains(document) Then
                    currentProject = CType(lstProjects.Item(document), ProjectItem)
                    If currentProject Is Nothing Then
                        projname = ""
                    Else
                        If currentProject.ContainingProject Is Nothing Then
                            projname = ""
                        Else
                            ' The inner Try keeps one unreadable project name from ending the
                            ' whole enumeration.
                            Try
                                projname = currentProject.ContainingProject.Name
                            Catch ex As Exception
                                projname = ""
                            End Try
                        End If

                    End If

                End If
                item.ProjectName = projname

                FilesList.Add(item)
            End While

        Catch ex As Exception
            ' Tasks already collected before an exception are still copied into the view below,
            ' because that copy happens after the Try.
            App.AddInGlobals.MsgBoxMail(ex, c_sFromFunction)
        End Try
        ' The Tasks instance held in the window resources is cleared and refilled in place, so
        ' anything bound to that same instance sees the new items.
        Dim codinglistView As Tasks = TryCast(Resources(App.StringTable.GetString(69151)), Tasks)
        codinglistView.Clear()
        For i As Integer = 0 To FilesList.Count - 1
            codinglistView.Add(FilesList(i))
        Next

        'file list is used only temporarily
        FilesList.Clear()

        txtStatus.Text = ""
    End Sub

    ''' <summary>
    ''' Creates a Windows Forms ListView inside the designer host of the given window, attaches it
    ''' to the root component, and gives it one column header with localized text. Property names
    ''' are read from the string table.
    ''' </summary>
    Private Sub AddListView(designerWindow As EnvDTE.Window)
        Const c_sFromFunction As String = ""

        Dim designerHost As IDesignerHost = CType(designerWindow.Object, IDesignerHost)
        Dim comp As IComponent = Nothing

        Try
            comp = designerHost.CreateComponent(GetType(ListView), App.StringTable.GetString(69162))
        Catch ex As Exception

        End Try
        TypeDescriptor.GetProperties(comp)(App.StringTable.GetString(69181)).SetValue(comp, designerHost.RootComponent)

        Dim listView1 As System.Windows.Forms.ListView = CType(comp, System.Windows.Forms.ListView)
        Dim columns As System.Windows.Forms.ListView.ColumnHeaderCollection = New System.Windows.Forms.ListView.ColumnHeaderCollection(listView1)

        ' Create and add a column header.
        Dim column1 As System.Windows.Forms.ColumnHeader = CType(designerHost.CreateComponent(GetType(System.Windows.Forms.ColumnHeader), App.StringTable.GetString(69194)), System.Windows.Forms.ColumnHeader)
        ' When the column's designer supports IComponentInitializer, its defaults are applied
        ' before the text is set.
        Dim dd As IComponentInitializer = TryCast(designerHost.GetDesigner(column1), IComponentInitializer)
        If dd IsNot Nothing Then
            dd.InitializeNewComponent(Nothing)
        End If
        column1.Text = App.StringTable.GetString(69221)
        Dim i As Integer = columns.Add(column1)

        ' Set the columns of the ListView control.
        TypeDescriptor.GetProperties(comp)(App.StringTable.GetString(69238)).SetValue(comp, columns)

    End Sub


    ''' <summary>
    ''' Removes every grouping from the grid's default collection view, so the tasks appear again as
    ''' a flat list.
    ''' </summary>
    Private Sub UngroupButton_Click(sender As Object, e As RoutedEventArgs)

        Dim view As ICollectionView = CollectionViewSource.GetDefaultView(dgTasks.ItemsSource)

        If view IsNot Nothing Then
            view.GroupDescriptions.Clear()
        End If
    End Sub

    Private Sub GroupButton_Click(sender As Object, e As RoutedEventArgs)

        ' The default view is shared by everything bound to the same ItemsSource, so grouping here
        ' affects all of them.
        Dim view As ICollectionView = CollectionViewSource.GetDefaultView(dgTasks.ItemsSource)

        ' Uses view.CanGroup to check whether grouping
        ' is a supported operation in view.
        If view IsNot Nothing And view.CanGroup Then

            ' First clear the current grouping
            view.GroupDescriptions.Clear()

            'create a new PropertyGroupDescription object
            view.GroupDescriptions.Add(
            New PropertyGroupDescription(App.StringTable.GetString(50659)))

        End If
    End Sub

    ''' <summary>
    ''' ContentRendered fires after the first render, so the version text is set again once the
    ''' title control is displayed.
    ''' </summary>
    Private Sub winTaskList_ContentRendered(sender As Object, e As EventArgs) Handles MyBase.ContentRendered
        Me.ucWindowTitle.Version = App.AddInGlobals.VersionText
    End Sub


End Class

''' <summary>
''' Signature for handlers that receive ColorEventArgs.
''' </summary>
Public Delegate Sub colorEventHandler(sender As Object, e As ColorEventArgs)

End Namespace
