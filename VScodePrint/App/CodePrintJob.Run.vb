Imports System.IO
Imports EnvDTE
Imports C1.C1Preview
Imports BelveNex.PrintPreview
Imports BelveNex.Outlines
Imports Microsoft.VisualStudio.Shell.Interop
Imports VScodePrint

Namespace App
Partial Friend Class CodePrintJob

#Region "Job items"
    ''' <summary>
    ''' One project item of a run: its lines FirstLine to LastLine (1-based; LastLine 0 = to the
    ''' end) are printed.
    ''' </summary>
    Private Class JobItem
        ''' <summary>
        ''' The project item the file came from; RenderItem publishes it as
        ''' AddInGlobals.ActiveProjectItem and ReadMembers opens it in an editor window to read its
        ''' members and outlines.
        ''' </summary>
        Friend Item As ProjectItem
        Friend FileName As String
        ''' <summary>
        ''' Run compares this with the previous job's ProjectName and calls EndProject whenever it
        ''' changes, and AddReport files the item's document under it.
        ''' </summary>
        Friend ProjectName As String
        ''' <summary>
        ''' Set in GatherItems from the built-in file types or, failing that, the additional ones.
        ''' RenderLines picks the renderer by it.
        ''' </summary>
        Friend Language As AddInGlobals.SourceLanguage
        ''' <summary>
        ''' FirstLine 1 with LastLine 0 prints the whole file. RenderItem turns LastLine 0 into the
        ''' file's line count and slices only when FirstLine &gt; 1 or the last line falls short of
        ''' the end.
        ''' </summary>
        Friend FirstLine As Integer = 1
        Friend LastLine As Integer = 0
    End Class
#End Region

#Region "Interface"

    ''' <summary>
    ''' Prints, previews or exports what ActiveSink.PrintConfiguration.Mode names: the solution,
    ''' the active project or file, the namespace, class or procedure at the caret, the selection,
    ''' the items ticked in the explorer, a task list or the solution or project details. explorer
    ''' is Nothing for the task lists; itemKey (export only) keeps the one item whose path ends
    ''' with it.
    ''' </summary>
    Friend Sub Run(ByVal mode As AddInGlobals.ScanMode, ByVal explorer As SolutionExplorerWindow, ByVal itemKey As String)
        Const THIS_METHOD As String = "Run"
        ' isgo refuses a second run while one is still going. The Finally resets it, so a run that
        ' throws or returns early does not block the next one.
        If isgo Then Return
        Try
            isgo = True
            ' isCompleted is set True only when printing or exporting finishes, or when the
            ' preview window raises Ready. Each run starts it at False.
            isCompleted = False
            ' The stopwatch times the whole run. EndJob logs the time up to output, and the
            ' preview's Ready handler logs the time until the preview is ready.
            sw.Restart()
            AddInGlobals.Logger.WriteEntry(ClassName, THIS_METHOD, mode.ToString)
            ' Previewing skips the licence check. For print and export a failed check returns
            ' before BeginJob, so no progress window exists yet, and CloseProgress in the Finally
            ' then does nothing.
            If mode <> AddInGlobals.ScanMode.IS_PREVIEWING AndAlso Not IsLicensed(mode) Then Return
            m_winSolutionExplorer = explorer
            ' True only for the mode that prints the items ticked in the explorer.
            isManualPrintJob = (AddInGlobals.ActiveSink.PrintConfiguration.Mode = AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_ALL_PROJECTITEMS)
            ' BeginJob must come before any rendering. It empties the per-run collections and
            ' creates winProgress, which the loops below read for Cancelled and ReportStatus.
            BeginJob()

            Select Case AddInGlobals.ActiveSink.PrintConfiguration.Mode
                ' The three task-list modes build a single report, which ReadTaskList narrows to
                ' the solution, the active project or the active file. It is filed under the empty
                ' project name.
                Case AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_SOLUTION_TASK_LIST, AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_PROJECT_TASK_LIST, AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_PROJECTITEM_TASK_LIST
                    Using report As New ProjectPrintState
                        For Each task As TaskItem In ReadTaskList(AddInGlobals.ActiveSink.PrintConfiguration.Mode)
                            report.Add(task)
                        Next
                        m_TaskDoc = NewDocument(StringTable.GetString(50597), "", "", Nothing)
                        report.Render(m_TaskDoc)
                        AddReport(m_TaskDoc, "")
                    End Using

                Case AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_SOLUTION_DETAILS, AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_PROJECT_DETAILS
                    ' True prints the solution's table followed by every project's table; False
                    ' prints the active project's table only.
                    AddDetails(AddInGlobals.ActiveSink.PrintConfiguration.Mode = AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_SOLUTION_DETAILS)

                Case Else
                    ' lastProject stays Nothing until the first job, so EndProject is not called
                    ' for a run that gathered no items.
                    Dim lastProject As String = Nothing
                    Dim tasks As List(Of TaskItem) = Nothing
                    ' The solution's tasks are read once for the whole run, and only when task
                    ' output is on and a task list is available. Otherwise tasks stays Nothing and
                    ' RenderItem adds no task tables.
                    If AddInGlobals.ActiveSink.TaskList.Output AndAlso AddInGlobals.TaskList IsNot Nothing Then tasks = ReadTaskList(AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_SOLUTION_TASK_LIST)
                    For Each job As JobItem In GatherItems(explorer, itemKey)
                        If winProgress.Cancelled Then Exit For
                        ' A change of ProjectName between consecutive jobs closes the previous
                        ' project, so a per-project index follows that project's last item.
                        If lastProject IsNot Nothing AndAlso job.ProjectName <> lastProject Then EndProject(lastProject)
                        lastProject = job.ProjectName
                        RenderItem(job, tasks)
                    Next
                    ' Closes the last project, which no change of name inside the loop could
                    ' close.
                    If lastProject IsNot Nothing Then EndProject(lastProject)
            End Select

            If winProgress.Cancelled Then Return
            EndJob(mode)
        Catch ex As Exception
            ' Any failure is reported to the user and not rethrown. The Finally still closes the
            ' progress window and clears isgo.
            AddInGlobals.ShowMessage(ex, ClassName & "." & THIS_METHOD)
        Finally
            ' CloseProgress does nothing when EndJob already closed the window or BeginJob never
            ' opened it.
            CloseProgress()
            isgo = False
        End Try
    End Sub

    ''' <summary>
    ''' Prints, previews or exports the task rows ticked in the task list window.
    ''' </summary>
    Friend Sub SelectionExecute(ByVal mode As AddInGlobals.ScanMode, ByVal window As TaskListWindow, ByVal itemKey As String)
        Const THIS_METHOD As String = "SelectionExecute"
        ' Uses the same isgo guard as Run, so a task-list run and a Run cannot overlap.
        If isgo Then Return
        Try
            isgo = True
            isCompleted = False
            sw.Restart()
            AddInGlobals.Logger.WriteEntry(ClassName, THIS_METHOD, mode.ToString)
            If mode <> AddInGlobals.ScanMode.IS_PREVIEWING AndAlso Not IsLicensed(mode) Then Return
            ' Kept so that its Closed handler can clear the reference when the window goes away.
            m_winTaskList = window
            BeginJob()
            Using report As New ProjectPrintState
                ' Load reads the rows ticked in the window. Unlike Run, this path has no
                ' cancellation check before EndJob.
                report.Load(window)
                m_TaskDoc = NewDocument(StringTable.GetString(50597), "", "", Nothing)
                report.Render(m_TaskDoc)
                AddReport(m_TaskDoc, "")
            End Using
            EndJob(mode)
        Catch ex As Exception
            AddInGlobals.ShowMessage(ex, ClassName & "." & THIS_METHOD)
        Finally
            CloseProgress()
            isgo = False
        End Try
    End Sub

    ''' <summary>
    ''' The Options window's sample: the lines of the sample language rendered with the current
    ''' settings, members marking its procedures.
    ''' </summary>
    Friend Function RenderSample(ByVal sample As PrintState.FontWeight, ByVal members As SortedList, ByVal lines As Collection) As S1PrintDocument
        Dim text(lines.Count - 1) As String
        For I As Integer = 1 To lines.Count
            text(I - 1) = CStr(lines(I))
        Next
        ' Rules.LanguageOf maps the sample to the first language with that weight, and falls back
        ' to TEXT.
        Dim language As AddInGlobals.SourceLanguage = Rules.LanguageOf(sample)
        Dim doc As S1PrintDocument = NewDocument(language.ToString, "", "", members)
        ' Replaces the line range the last RenderItem set (StartLine, EndLine, Offset), so the
        ' sample is not numbered with another file's range.
        RenderBase.LineRange = New clsResetlineNumberMember
        ' The sample has no outlines, so Nothing is passed for them. The area goes straight into
        ' the body without AddReport, so it is neither filed nor generated here.
        doc.Body.Children.Add(RenderLines(doc, text, language, members, Nothing))
        Return doc
    End Function

#End Region

#Region "Licence"
    ''' <summary>
    ''' Print and export need a registered licence, a supported host and a name and code that are
    ''' not on the built-in key list; the level comes back through CheckRegistration's events.
    ''' </summary>
    Private Function IsLicensed(ByVal mode As AddInGlobals.ScanMode) As Boolean
        isVerified = False
        activeCommand = AddInGlobals.PrintCommand.bLICENSE_CHECK_NOT_EXECUTED
        ' CheckRegistration is declared WithEvents (the handler below uses Handles), so assigning
        ' it connects the handler and setting it to Nothing disconnects it again.
        CheckRegistration = New LicenseEvents
        CheckRegistration.GetRegistrationLevel(Trim(AddInGlobals.ActiveSink.UserData.RegisteredTo), Trim(AddInGlobals.ActiveSink.UserData.LicenseKey))
        CheckRegistration = Nothing
        ' Verified registration, a supported host version and a host that is not read-only must
        ' all hold. Otherwise the user gets a message and the run stops.
        If isVerified AndAlso isSupportedVersion AndAlso Not AddInGlobals.IsReadOnly Then Return True
        ' One string is chosen for printing and another for every other mode. It is placed into
        ' the translated message at {0}.
        Dim action As String = StringTable.GetString(If(mode = AddInGlobals.ScanMode.IS_PRINTING, 1477, 1488))
        AddInGlobals.ShowMessage(String.Format(AddInGlobals.ActiveHandler.Translate(AddInGlobals.CommandCode.ThisAllowed, StringTable.GetString(38257)), action), "", vbInformation Or vbMsgBoxSetForeground)
        Return False
    End Function

    ''' <summary>
    ''' Receives the level the check found. activeCommand keeps it, and isVerified is True only for
    ''' Registered.
    ''' </summary>
    Private Sub CheckRegistration_ProductCodeChanged(ByVal level As AddInGlobals.PrintCommand) Handles CheckRegistration.ProductCodeChanged
        activeCommand = level
        isVerified = (level = AddInGlobals.PrintCommand.Registered)
    End Sub
#End Region

#Region "Gathering"
    ''' <summary>
    ''' The project items of the run's scope, less excluded files and folders and file types that
    ''' are neither supported nor additional.
    ''' </summary>
    Private Function GatherItems(ByVal explorer As SolutionExplorerWindow, ByVal itemKey As String) As List(Of JobItem)
        Dim items As New List(Of ProjectItem)
        ' first and last apply to every gathered item. Only the caret and selection cases change
        ' them, and those gather a single item, so other modes print whole files.
        Dim first As Integer = 1
        Dim last As Integer = 0
        Dim dte As EnvDTE80.DTE2 = AddInGlobals.HostDte
        Select Case AddInGlobals.ActiveSink.PrintConfiguration.Mode
            Case AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_SOLUTION
                ' Solution scope: the files of every project, taken in the order the solution
                ' lists the projects.
                For Each project As Project In dte.Solution.Projects
                    AddItems(project.ProjectItems, items)
                Next
            Case AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_PROJECT
                Dim projects As Array = CType(dte.ActiveSolutionProjects, Array)
                ' An explicitly set project file wins over the active project. It is matched on
                ' full path, ignoring case. Without a match, nothing is gathered.
                If AddInGlobals.ActiveSink.ProjectFile <> "" Then
                    For Each project As Project In dte.Solution.Projects
                        If String.Equals(project.FullName, AddInGlobals.ActiveSink.ProjectFile, StringComparison.OrdinalIgnoreCase) Then AddItems(project.ProjectItems, items)
                    Next
                ElseIf projects IsNot Nothing AndAlso projects.Length > 0 Then
                    ' Otherwise the first of the host's active solution projects is used, or
                    ' failing that the project of the active document.
                    AddItems(CType(projects.GetValue(0), Project).ProjectItems, items)
                ElseIf dte.ActiveDocument IsNot Nothing Then
                    AddItems(dte.ActiveDocument.ProjectItem.ContainingProject.ProjectItems, items)
                End If
            Case AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_ALL_PROJECTITEMS
                ' explorer is Nothing only for the task-list modes, and those never reach
                ' GatherItems, so it is set here.
                items.AddRange(explorer.CheckedItems)
            Case AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_PROJECTITEM
                If dte.ActiveDocument IsNot Nothing Then items.Add(dte.ActiveDocument.ProjectItem)
            Case Else
                ' Namespace, class, procedure and selection: lines of the active document.
                If dte.ActiveDocument IsNot Nothing Then
                    items.Add(dte.ActiveDocument.ProjectItem)
                    Dim selection As TextSelection = CType(dte.ActiveDocument.Selection, TextSelection)
                    If AddInGlobals.ActiveSink.PrintConfiguration.Mode = AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_SELECTION Then
                        ' A selection prints the whole lines from the row where it starts to the
                        ' row where it ends, even if it begins or ends mid-line.
                        first = selection.TopPoint.Line
                        last = selection.BottomPoint.Line
                    Else
                        ' ElementAtCaret throws when no matching element surrounds the caret.
                        ' Run's handler then shows the message and nothing is printed.
                        Dim element As CodeElement = ElementAtCaret(dte.ActiveDocument.ProjectItem, selection.ActivePoint)
                        first = element.StartPoint.Line
                        last = element.EndPoint.Line
                    End If
                End If
        End Select

        Dim jobs As New List(Of JobItem)
        For Each item As ProjectItem In items
            Dim file As String = AddInGlobals.GetFullPath(item)
            ' Items without a path, or whose file is not on disk, are dropped before any other
            ' test.
            If file = "" OrElse Not System.IO.File.Exists(file) Then Continue For
            ' For export, only paths ending with itemKey are kept, ignoring case. A key "Form1.vb"
            ' keeps "...\Form1.vb" and also "...\MyForm1.vb", because the test is a plain suffix
            ' match.
            If itemKey <> "" AndAlso Not file.EndsWith(itemKey, StringComparison.OrdinalIgnoreCase) Then Continue For
            ' Exclusion is tested on the full path before the language, so an excluded file is
            ' dropped whatever its type.
            If Rules.IsExcluded(file, AddInGlobals.ActiveSink.ExcludeFoldersAndFiles) Then Continue For
            Dim language As AddInGlobals.SourceLanguage = AddInGlobals.SupportedFileType.GetItemLanguage(item)
            ' A type the host does not support gets a second chance through the additional file
            ' types, which Rules.AdditionalLanguage maps to TEXT.
            If language = AddInGlobals.SourceLanguage.UNKNOWN Then language = Rules.AdditionalLanguage(file, AddInGlobals.ActiveSink.AdditionalFileTypes)
            If language = AddInGlobals.SourceLanguage.UNKNOWN Then Continue For
            ' ProjectNameOf gives "" when the containing project cannot be read. Such items are
            ' then filed under the same "" key as the front documents.
            jobs.Add(New JobItem With {.Item = item, .FileName = file, .ProjectName = ProjectNameOf(item), .Language = language, .FirstLine = first, .LastLine = last})
        Next
        Return jobs
    End Function

    ''' <summary>
    ''' Every file of a project, folders and sub-projects of solution folders walked into.
    ''' </summary>
    Private Sub AddItems(ByVal projectItems As ProjectItems, ByVal items As List(Of ProjectItem))
        ' Leaf items can have no ProjectItems collection, which ends the recursion.
        If projectItems Is Nothing Then Return
        For Each item As ProjectItem In projectItems
            ' Only physical files are collected. Folders are not added, but the next line walks
            ' into them.
            If item.Kind = EnvDTE.Constants.vsProjectItemKindPhysicalFile Then items.Add(item)
            AddItems(item.ProjectItems, items)
            ' Entries that hold a sub-project, such as the projects under a solution folder, are
            ' walked through that project's own items.
            If item.SubProject IsNot Nothing Then AddItems(item.SubProject.ProjectItems, items)
        Next
    End Sub

    ''' <summary>
    ''' The namespace, class or procedure (function, else property) around the caret.
    ''' </summary>
    Private Function ElementAtCaret(ByVal item As ProjectItem, ByVal point As TextPoint) As CodeElement
        ' The order of kinds matters: for the procedure case a function around the caret is
        ' preferred, and a property is tried only when none is found.
        Dim kinds() As vsCMElement
        Select Case AddInGlobals.ActiveSink.PrintConfiguration.Mode
            Case AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_NAMESPACE
                kinds = {vsCMElement.vsCMElementNamespace}
            Case AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_CLASS
                kinds = {vsCMElement.vsCMElementClass, vsCMElement.vsCMElementModule, vsCMElement.vsCMElementStruct}
            Case Else
                kinds = {vsCMElement.vsCMElementFunction, vsCMElement.vsCMElementProperty}
        End Select
        For Each kind As vsCMElement In kinds
            Try
                ' When a kind has no element at the point, or the item has no code model, the call
                ' fails inside the Try and the next kind is tried.
                Dim element As CodeElement = item.FileCodeModel.CodeElementFromPoint(point, kind)
                If element IsNot Nothing Then Return element
            Catch ex As Exception
            End Try
        Next
        ' The message names the first kind tried, with its prefix removed and lower-cased.
        ' Namespace mode gives "No namespace at the caret.", and the procedure case gives
        ' "function".
        Throw New InvalidOperationException(String.Format("No {0} at the caret.", kinds(0).ToString.Replace("vsCMElement", "").ToLower))
    End Function

    Private Function ProjectNameOf(ByVal item As ProjectItem) As String
        Try
            ' ContainingProject can fail for items outside a normal project, so any error yields
            ' "".
            Return item.ContainingProject.Name
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' The tasks of the solution, of the active project or of the active file.
    ''' </summary>
    Private Function ReadTaskList(ByVal scope As AddInGlobals.ItemKind) As List(Of TaskItem)
        Dim tasks As New List(Of TaskItem)
        ' The solution's project items, which the loop looks up by the task's document path to
        ' find its project.
        Dim projectItems As Collection = AddInGlobals.GetProjectItems()
        Dim activeFile As String = ""
        Dim activeProject As String = ""
        ' With no active document, the active file and project stay "". Project scope then keeps
        ' no task, and file scope keeps only tasks with an empty document.
        If AddInGlobals.HostDte.ActiveDocument IsNot Nothing Then
            activeFile = AddInGlobals.HostDte.ActiveDocument.FullName
            activeProject = ProjectNameOf(AddInGlobals.HostDte.ActiveDocument.ProjectItem)
        End If
        Dim enumTasks As IVsEnumTaskItems = Nothing
        AddInGlobals.TaskList.EnumTaskItems(enumTasks)
        ' One-element buffers, so the enumerator is asked for one task at a time.
        Dim taskItems(0) As IVsTaskItem
        Dim fetched(0) As UInteger
        enumTasks.Reset()
        ' The loop stops when Next returns anything but S_OK or fetches no item.
        While enumTasks.Next(1, taskItems, fetched) = Microsoft.VisualStudio.VSConstants.S_OK AndAlso fetched(0) = 1
            Dim line As Integer = 0
            Dim document As String = ""
            Dim message As String = ""
            taskItems(0).Line(line)
            taskItems(0).Document(document)
            taskItems(0).get_Text(message)
            Dim projectName As String = ""
            ' A task whose file is not among the project items keeps an empty project name.
            If document <> "" AndAlso projectItems.Contains(document) Then projectName = ProjectNameOf(CType(projectItems(document), ProjectItem))
            Select Case scope
                Case AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_PROJECT_TASK_LIST
                    ' Project scope drops tasks with no known project, as well as tasks of other
                    ' projects. Solution scope, having no case here, keeps all tasks.
                    If projectName = "" OrElse projectName <> activeProject Then Continue While
                Case AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_PROJECTITEM_TASK_LIST
                    ' File scope compares the task's document with the active document's full
                    ' path, ignoring case.
                    If Not String.Equals(document, activeFile, StringComparison.OrdinalIgnoreCase) Then Continue While
            End Select
            tasks.Add(New TaskItem With {.Description = message, .ProjectName = projectName, .Filename = document, .Line = line + 1})
        End While
        Return tasks
    End Function
#End Region

#Region "Rendering"
    Private Sub BeginJob()
        ' The orientation is fixed here for the run. Combine copies it from this multi-document
        ' into each one it builds.
        m_S1MultiDocument = New S1MultiDocument With {.Landscape = (AddInGlobals.ActiveSink.PageSetup.Orientation = AddInGlobals.EnabledKind.Landscape)}
        ' The per-run collections are emptied so documents, blocks and index terms from an earlier
        ' run are not carried over.
        projectDocuments.Clear()
        commandnameBlocks.Clear()
        AllCBElements.Clear()
        indexCache.Clear()
        ' lstManifestItems receives {file name, area, members} per rendered item for the contents
        ' page. projectNames records the projects in the order AddReport first meets them.
        lstManifestItems = New Collection
        projectNames = New Collection
        ' A new progress window per run. Run and SelectionExecute close it through CloseProgress
        ' in their Finally blocks, and EndJob may close it earlier.
        winProgress = New ProgressWindow2
        winProgress.Show()
    End Sub

    ''' <summary>
    ''' A new document with the page setup, fonts, header and footer of the settings for one
    ''' project item (file and project may be empty).
    ''' </summary>
    Private Function NewDocument(ByVal caption As String, ByVal fileName As String, ByVal projectName As String, ByVal members As SortedList) As S1PrintDocument
        Dim solutionName As String = ""
        ' The solution's file name without its extension, e.g. "Shop" for "...\Shop.sln". It stays
        ' "" without a host or solution.
        If AddInGlobals.HostDte IsNot Nothing AndAlso AddInGlobals.HostDte.Solution IsNot Nothing Then solutionName = Path.GetFileNameWithoutExtension(AddInGlobals.HostDte.Solution.FullName)
        ' The Class Name field takes the first class or module among members, or "" when members
        ' is Nothing.
        Return Rules.NewDocument(caption, fileName, projectName, solutionName, Rules.ClassNameOf(members))
    End Function

    ''' <summary>
    ''' Renders one project item into its own document: its text, language, outlines and members,
    ''' then its tasks (of the solution's, when they are printed) and index when the settings ask.
    ''' </summary>
    Private Sub RenderItem(ByVal job As JobItem, ByVal tasks As List(Of TaskItem))
        ' The progress window shows just the file name, while the explorer's status bar gets the
        ' full path.
        winProgress.ReportStatus(Path.GetFileName(job.FileName))
        If m_winSolutionExplorer IsNot Nothing Then m_winSolutionExplorer.SetStatusText(job.FileName)
        ' The item and project are published in AddInGlobals before the members are read and the
        ' item is rendered.
        AddInGlobals.ActiveProjectItem = job.Item
        AddInGlobals.ActiveProject = job.ProjectName

        ' ReadMembers also replaces OutLineList with this file's outlines, so it must run before
        ' the slicing below shifts them.
        Dim members As SortedList = ReadMembers(job)
        ' fileMembers keeps the whole file's list, because members may be replaced by the shifted
        ' subset next.
        Dim fileMembers As SortedList = members

        Dim lines() As String = File.ReadAllLines(job.FileName)
        ' LastLine 0 means the file's end, and a larger value is clipped to it. For a 120-line
        ' file, a selection of 40–55 gives 55, and a range of 40–130 gives 120.
        Dim last As Integer = If(job.LastLine <= 0, lines.Length, Math.Min(job.LastLine, lines.Length))
        RenderBase.LineRange = New clsResetlineNumberMember With {.StartLine = job.FirstLine, .EndLine = last, .Offset = job.FirstLine - 1}
        ' A whole-file job skips the slice, so members and outlines keep their original line keys.
        If job.FirstLine > 1 OrElse last < lines.Length Then
            lines = Rules.Slice(lines, job.FirstLine, last)
            members = Rules.ShiftMembers(members, job.FirstLine, last)
            OutLineList = Rules.ShiftOutlines(OutLineList, job.FirstLine, last)
        End If

        ' The header's class name is taken from the whole file's members.
        m_ItemDoc = NewDocument(Path.GetFileName(job.FileName), job.FileName, job.ProjectName, fileMembers)
        ' The area is kept in the manifest so the contents page can point to where this item
        ' starts.
        Dim area As RenderObject = RenderLines(m_ItemDoc, lines, job.Language, members, OutLineList)
        m_ItemDoc.Body.Children.Add(area)
        ' The shifted members go into the manifest, so the contents lists only the members inside
        ' the printed range.
        lstManifestItems.Add(New Object() {Path.GetFileName(job.FileName), area, members})

        If tasks IsNot Nothing Then
            Using report As New ProjectPrintState
                For Each task As TaskItem In tasks
                    ' Only the tasks whose file path matches this item, ignoring case. The task
                    ' table goes into the same document after the listing.
                    If String.Equals(task.Filename, job.FileName, StringComparison.OrdinalIgnoreCase) Then report.Add(task)
                Next
                ' An item without tasks gets no empty table.
                If report.Count > 0 Then report.Render(m_ItemDoc)
            End Using
        End If
        ' A per-item index is added only when the index is on and placed per project item.
        ' AddIndex empties the collected terms, so each item's index holds only its own.
        If AddInGlobals.ActiveSink.ts.btx AndAlso AddInGlobals.ActiveSink.ts.bty = AddInGlobals.SideKind.fxProjectItem Then AddIndex(m_ItemDoc)
        ' Filing the document also generates its pages. The reference is then dropped because the
        ' document now lives in projectDocuments.
        AddReport(m_ItemDoc, job.ProjectName)
        m_ItemDoc = Nothing
        AddInGlobals.RefreshUi()
    End Sub

    ''' <summary>
    ''' The members of the item (a copy of clsProjectItemMembers' list by start line) and its
    ''' outlines (into OutLineList), read while the file is open in an editor.
    ''' </summary>
    Private Function ReadMembers(ByVal job As JobItem) As SortedList
        Dim members As SortedList = Nothing
        ' alreadyOpen starts True, so the Finally closes no window unless the open call reports
        ' that it opened one.
        Dim alreadyOpen As Boolean = True
        Dim window As EnvDTE.Window = Nothing
        ' OutLineList is reset first, so a failure below leaves empty outlines rather than the
        ' previous file's.
        OutLineList = New SortedList
        Try
            window = AddInGlobals.OpenProjectItemWindow(job.Item, alreadyOpen)
            ' A window is activated when the host has no active document after the item was
            ' opened.
            If AddInGlobals.HostDte.ActiveDocument Is Nothing AndAlso window IsNot Nothing Then window.Activate()
            ' Members stay Nothing unless pi and an explorer window are both set and
            ' LoadProjectItem succeeds. The new SortedList lets ShiftMembers build on its own
            ' list.
            If pi IsNot Nothing AndAlso m_winSolutionExplorer IsNot Nothing AndAlso pi.LoadProjectItem(job.Item, m_winSolutionExplorer) Then members = New SortedList(pi.ElementsByLine)
            OutLineList = New Outlines().GetOutlinedRegions(job.FileName, AddInGlobals.HostDte)
        Catch ex As Exception
            ' Errors are logged without a message, and whatever was read before the failure is
            ' returned.
            AddInGlobals.HandleExceptionSilently(ex, ClassName & ".ReadMembers")
        Finally
            ' A window this method opened is closed without saving. A window the user already had
            ' open stays open.
            If Not alreadyOpen AndAlso window IsNot Nothing Then window.Close(vsSaveChanges.vsSaveChangesNo)
        End Try
        Return members
    End Function

    ''' <summary>
    ''' Renders lines with the renderer of their language into a source listing in its own area.
    ''' </summary>
    Private Function RenderLines(ByVal doc As S1PrintDocument, ByVal lines() As String, ByVal language As AddInGlobals.SourceLanguage, ByVal members As SortedList, ByVal outlines As SortedList) As RenderObject
        Dim area As New S1RenderArea(doc)
        cbSourceCode = New S1RenderSourceCode(area)
        Dim explorer As SolutionExplorerWindow = m_winSolutionExplorer
        ' C# and F# share one renderer, as do HTML, XML and XAML. Every language not named here,
        ' TEXT included, uses the text renderer.
        Select Case language
            Case AddInGlobals.SourceLanguage.BASIC
                ' Each renderer is disposed right after Render. The index terms it collects
                ' persist, because they go into the shared indexCache, which AddIndex reads later.
                cbBasic = New BasicRenderer(explorer, cbSourceCode, outlines, indexCache, outlines)
                cbBasic.Render(doc, lines, language, members)
                cbBasic.Dispose()
            Case AddInGlobals.SourceLanguage.CSHARP, AddInGlobals.SourceLanguage.FSHARP
                cbCSharp = New OutlineRenderer(explorer, cbSourceCode, outlines, indexCache, outlines)
                cbCSharp.Render(doc, lines, language, members)
                cbCSharp.Dispose()
            Case AddInGlobals.SourceLanguage.Cpp
                cbCpp = New CppRenderer(explorer, cbSourceCode, outlines, indexCache, outlines)
                cbCpp.Render(doc, lines, language, members)
                cbCpp.Dispose()
            Case AddInGlobals.SourceLanguage.CSS
                cbCss = New CssRenderer(explorer, cbSourceCode, outlines, indexCache, outlines)
                cbCss.Render(doc, lines, language, members)
                cbCss.Dispose()
            Case AddInGlobals.SourceLanguage.JAVASCRIPT
                cbJavaScript = New BasicStyleRenderer(explorer, cbSourceCode, outlines, indexCache, outlines)
                cbJavaScript.Render(doc, lines, language, members)
                cbJavaScript.Dispose()
            Case AddInGlobals.SourceLanguage.SQL
                ' The SQL renderer is given no outlines.
                cbSql = New SqlRenderer(explorer, cbSourceCode, indexCache)
                cbSql.Render(doc, lines, language, members)
                cbSql.Dispose()
            Case AddInGlobals.SourceLanguage.Html, AddInGlobals.SourceLanguage.XML, AddInGlobals.SourceLanguage.Xaml
                cbMarkup = New MainRenderer(explorer, cbSourceCode, outlines, indexCache, outlines)
                cbMarkup.Render(doc, lines, language, members)
                cbMarkup.Dispose()
            Case Else
                ' The text renderer gets AllCBElements where the others get the outlines.
                cbText = New TextRenderer(explorer, cbSourceCode, AllCBElements, indexCache, outlines)
                cbText.Render(doc, lines, language, members)
                cbText.Dispose()
        End Select
        area.Children.Add(cbSourceCode)
        ' Cleared once the block belongs to the area, so the next call starts a new one.
        cbSourceCode = Nothing
        Return area
    End Function

    ''' <summary>
    ''' Lays out a finished document and files it under its project (in the order projects come).
    ''' </summary>
    Private Sub AddReport(ByVal doc As S1PrintDocument, ByVal projectName As String)
        ' The first document of a project adds its name to projectNames. Combine walks that list,
        ' so projects print in the order their first document was filed.
        If Not projectDocuments.ContainsKey(projectName) Then
            projectDocuments(projectName) = New List(Of S1PrintDocument)
            projectNames.Add(projectName)
        End If
        CType(projectDocuments(projectName), List(Of S1PrintDocument)).Add(doc)
        ' Generate lays out the pages when the document is filed. Contents relies on the items'
        ' areas being laid out by the time EndJob builds it.
        doc.Generate()
    End Sub

    ''' <summary>
    ''' Ends a project: its index when the index is printed per project.
    ''' </summary>
    Private Sub EndProject(ByVal projectName As String)
        ' Only when the index is on and placed per project. The index document is filed under the
        ' same project, so it follows that project's items.
        If AddInGlobals.ActiveSink.ts.btx AndAlso AddInGlobals.ActiveSink.ts.bty = AddInGlobals.SideKind.fxProject Then
            Dim doc As S1PrintDocument = NewDocument(projectName, "", projectName, Nothing)
            AddIndex(doc)
            AddReport(doc, projectName)
        End If
    End Sub

    ''' <summary>
    ''' Prints the index collected so far (terms with the page of each place) and empties it.
    ''' </summary>
    Private Sub AddIndex(ByVal doc As S1PrintDocument)
        ' With no collected terms, nothing is added, not even the heading.
        If indexCache.Entries.Count = 0 Then Return
        Dim index As New RenderToc
        For Each entry As IndexEntry In indexCache.Entries
            For Each place As IndexEntryOccurrence In entry.Occurrences
                ' One level-1 entry per occurrence, each pointing at its target, so a term used
                ' three times gives three rows with their pages.
                index.AddItem(entry.Text, place.Target, 1)
            Next
        Next
        doc.Body.Children.Add(New RenderText("Index", doc.getStyle(enFonts.TOKEN_Page_Header)))
        doc.Body.Children.Add(index)
        ' Emptying the cache makes the next index, for the next item, project or the solution,
        ' start from nothing.
        indexCache.Clear()
    End Sub

    ''' <summary>
    ''' The solution's or the active project's properties, a table each.
    ''' </summary>
    Private Sub AddDetails(ByVal wholeSolution As Boolean)
        Dim dte As EnvDTE80.DTE2 = AddInGlobals.HostDte
        Dim projects As New List(Of Project)
        If wholeSolution Then
            ' The solution's table comes first, under the empty project name; then one table per
            ' project follows.
            Using details As New PageMetrics
                Dim doc As S1PrintDocument = NewDocument(StringTable.GetString(1853), "", "", Nothing)
                details.Render(doc, Path.GetFileName(dte.Solution.FullName), dte.Solution.Properties, m_winSolutionExplorer)
                AddReport(doc, "")
            End Using
            For Each project As Project In dte.Solution.Projects
                projects.Add(project)
            Next
        Else
            Dim active As Array = CType(dte.ActiveSolutionProjects, Array)
            ' Project mode takes only the first active project. With none, no project table is
            ' printed.
            If active IsNot Nothing AndAlso active.Length > 0 Then projects.Add(CType(active.GetValue(0), Project))
        End If
        For Each project As Project In projects
            ' Cancelling stops before the next project. Run then skips EndJob.
            If winProgress.Cancelled Then Exit For
            winProgress.ReportStatus(project.Name)
            Using details As New PageMetrics
                Dim doc As S1PrintDocument = NewDocument(StringTable.GetString(1898), "", project.Name, Nothing)
                details.Render(doc, project.Name, project.Properties, m_winSolutionExplorer)
                AddReport(doc, project.Name)
            End Using
        Next
    End Sub
#End Region

#Region "Result"
    ''' <summary>
    ''' Puts the documents together (cover sheet, contents, the items, the solution's index) and
    ''' previews, prints or exports them.
    ''' </summary>
    Private Sub EndJob(ByVal mode As AddInGlobals.ScanMode)
        ' With the solution or output placement, the index takes every term not yet emptied by a
        ' per-item or per-project index, and is filed under "".
        If AddInGlobals.ActiveSink.ts.btx AndAlso (AddInGlobals.ActiveSink.ts.bty = AddInGlobals.SideKind.fxSolution OrElse AddInGlobals.ActiveSink.ts.bty = AddInGlobals.SideKind.fxOutput) Then
            Dim doc As S1PrintDocument = NewDocument(StringTable.GetString(8035), "", "", Nothing)
            AddIndex(doc)
            AddReport(doc, "")
        End If
        ' The bitmaps document is added only when the folder exists.
        If AddInGlobals.ActiveSink.Bitmaps.OutputBitmaps AndAlso Directory.Exists(AddInGlobals.ActiveSink.Bitmaps.FolderName) Then AddBitmaps(AddInGlobals.ActiveSink.Bitmaps.FolderName)
        Dim front As New List(Of S1PrintDocument)
        ' The cover sheet needs its file on disk. It is put before the contents in the front list.
        If AddInGlobals.ActiveSink.PrintOptions.OutputCoversheet AndAlso File.Exists(AddInGlobals.ActiveSink.PrintOptions.CoversheetName) Then front.Add(CoverSheet(AddInGlobals.ActiveSink.PrintOptions.CoversheetName))
        ' The contents are built only when items were rendered, so task-list and details runs get
        ' none.
        If AddInGlobals.ActiveSink.TableOfContents.Output AndAlso lstManifestItems.Count > 0 Then front.Add(Contents())

        winProgress.ReportStatus(StringTable.GetString(1453))
        ' The elapsed time is taken before output, so it excludes printing, exporting and showing
        ' the preview.
        dJobElapsedTime = sw.Elapsed.TotalSeconds
        ' Export combines the documents itself, once or once per project. Preview and print use a
        ' single combined document.
        If mode = AddInGlobals.ScanMode.IS_EXPORTING Then
            Export(front)
        Else
            m_S1MultiDocument = Combine(front, projectNames)
            ' The progress window is closed before the preview shows or printing starts.
            CloseProgress()
            If mode = AddInGlobals.ScanMode.IS_PREVIEWING Then
                ShowPreview()
            Else
                ' isCompleted is set as soon as Print returns. A preview sets it later, in the
                ' Ready handler.
                OutputControl(m_S1MultiDocument).Print(True)
                isCompleted = True
            End If
        End If
        AddInGlobals.Logger.WriteEntry(ClassName, "EndJob", String.Format("{0:N1} s", dJobElapsedTime))
    End Sub

    ''' <summary>
    ''' The pictures of the bitmaps folder, each under its file name, aligned as the settings say;
    ''' a file that is no picture is passed over.
    ''' </summary>
    Private Sub AddBitmaps(ByVal folder As String)
        Dim doc As S1PrintDocument = NewDocument(Path.GetFileName(folder), "", "", Nothing)
        ' The settings' Alignment is used as an index: 0 Left, 1 Center, 2 Right.
        Dim alignments() As AlignHorzEnum = {AlignHorzEnum.Left, AlignHorzEnum.Center, AlignHorzEnum.Right}
        For Each fileName As String In Directory.GetFiles(folder)
            Dim picture As RenderImage
            Try
                ' A file that is not a picture makes Image.FromFile throw. It is logged and
                ' skipped without a caption.
                picture = New RenderImage(Drawing.Image.FromFile(fileName))
            Catch ex As Exception
                AddInGlobals.HandleExceptionSilently(ex, ClassName & ".AddBitmaps")
                Continue For
            End Try
            picture.Style.TextAlignHorz = alignments(AddInGlobals.ActiveSink.Bitmaps.Alignment)
            doc.Body.Children.Add(New RenderText(Path.GetFileName(fileName), doc.getStyle(enFonts.TOKEN_Source_Code)))
            doc.Body.Children.Add(picture)
        Next
        ' The bitmaps are filed under "", alongside the front and solution-level documents.
        AddReport(doc, "")
    End Sub

    ''' <summary>
    ''' One multi-document of the front documents and the documents of the given projects.
    ''' </summary>
    Private Function Combine(ByVal front As List(Of S1PrintDocument), ByVal projects As ICollection) As S1MultiDocument
        ' Landscape comes from the run's current m_S1MultiDocument, isReg from the licence check,
        ' and the printer from the settings.
        Dim multi As New S1MultiDocument With {.Landscape = m_S1MultiDocument.Landscape, .isReg = isVerified, .Printer = AddInGlobals.ActiveSink.PrinterSetup.OutputDevice}
        For Each key As Object In projects
            ' The lookup uses each key as given. Export passes a one-key array to build a
            ' multi-document for a single project.
            For Each doc As S1PrintDocument In CType(projectDocuments(key), List(Of S1PrintDocument))
                multi.AddDocument(doc, False, False)
            Next
        Next
        ' The front list is walked from last to first, with 0 as the second argument, unlike the
        ' project documents, which pass False.
        For I As Integer = front.Count - 1 To 0 Step -1
            multi.AddDocument(front(I), 0, False)
        Next
        Return multi
    End Function

    ''' <summary>
    ''' Writes the run to the export folder, named after the solution, or a file per project when
    ''' the export settings say so (the front documents then go with each project).
    ''' </summary>
    Private Sub Export(ByVal front As List(Of S1PrintDocument))
        Dim folder As String = AddInGlobals.ActiveSink.ExportOptions.Name
        Dim solutionName As String = Path.GetFileNameWithoutExtension(AddInGlobals.HostDte.Solution.FullName)
        ' With per-project export off, one file holds the whole run; a solution "Shop" gives
        ' "Shop.pdf".
        If Not AddInGlobals.ActiveSink.ExportOptions.IsEnabled Then
            m_S1MultiDocument = Combine(front, projectNames)
            OutputControl(m_S1MultiDocument, folder, Rules.ExportFileName(solutionName, "")).Export(False)
        Else
            For Each key As Object In projectNames
                ' Each project gets its own copy of the front list, so the cover sheet and
                ' contents go into every file. Solution "Shop" with project "Core" gives
                ' "Shop_Core.pdf", and documents under the "" key give "Shop.pdf".
                m_S1MultiDocument = Combine(New List(Of S1PrintDocument)(front), New Object() {key})
                OutputControl(m_S1MultiDocument, folder, Rules.ExportFileName(solutionName, CStr(key))).Export(False)
            Next
        End If
        isCompleted = True
    End Sub

    ''' <summary>
    ''' The preview control that prints or exports a multi-document without a window.
    ''' </summary>
    Private Function OutputControl(ByVal document As S1MultiDocument, Optional ByVal folder As String = Nothing, Optional ByVal fileName As String = Nothing) As S1PrintPreviewControl
        ' Each call replaces the S1PrintPreviewControl field, so DisposeCore disposes only the
        ' latest control. Folder and file name stay Nothing when printing.
        S1PrintPreviewControl = New S1PrintPreviewControl With {
            .ColorMode = AddInGlobals.ActiveSink.CodeDisplayOptions.OutputInColor,
            .Landscape = document.Landscape,
            .PaperKind = AddInGlobals.ActiveSink.PageSetup.PaperKind,
            .ExportDirectory = folder,
            .ExportFileName = fileName}
        S1PrintPreviewControl.S1MultiDocument = document
        Return S1PrintPreviewControl
    End Function

    ''' <summary>
    ''' Shows the run in the preview window where it was last closed.
    ''' </summary>
    Private Sub ShowPreview()
        m_winPreview = New winPrintPreview
        Dim owner As New System.Windows.Interop.WindowInteropHelper(m_winPreview)
        ' The preview is owned by the host's main window when there is a host.
        If AddInGlobals.HostDte IsNot Nothing Then owner.Owner = New MainWindowOwner().Handle
        ' The saved position must be four numbers separated by FS_DELIM, in the order Left, Top,
        ' Height, Width. Anything else keeps the default startup location.
        Dim position() As String = Split(AddInGlobals.ActiveSink.WindowSpecificSettings.PreviewWindowPosition, AddInGlobals.FS_DELIM)
        If position.Length = 4 AndAlso position.All(Function(p) IsNumeric(p)) Then
            m_winPreview.WindowStartupLocation = System.Windows.WindowStartupLocation.Manual
            m_winPreview.Left = CDbl(position(0))
            m_winPreview.Top = CDbl(position(1))
            m_winPreview.Height = CDbl(position(2))
            m_winPreview.Width = CDbl(position(3))
        End If
        With m_winPreview.S1PrintPreviewControl
            .ColorMode = AddInGlobals.ActiveSink.CodeDisplayOptions.OutputInColor
            .Landscape = m_S1MultiDocument.Landscape
            .PaperKind = AddInGlobals.ActiveSink.PageSetup.PaperKind
            .ExportDirectory = AddInGlobals.ActiveSink.ExportOptions.Name
            ' Exporting from the preview uses the solution-named file, never a per-project one.
            .ExportFileName = Rules.ExportFileName(Path.GetFileNameWithoutExtension(AddInGlobals.HostDte.Solution.FullName), "")
        End With
        m_winPreview.Show()
        ' The document is assigned after Show. The control later raises Ready, which marks the run
        ' completed.
        m_winPreview.S1PrintPreviewControl.S1MultiDocument = m_S1MultiDocument
    End Sub

    Private Sub m_winPreview_Ready() Handles m_winPreview.Ready
        isCompleted = True
        AddInGlobals.Logger.WriteEntry(ClassName, "Ready", String.Format("{0:N1} s", sw.Elapsed.TotalSeconds))
    End Sub

    Private Sub m_winPreview_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles m_winPreview.Closed
        ' Closing the preview releases the window and the combined document it showed.
        m_winPreview = Nothing
        m_S1MultiDocument = Nothing
    End Sub

    Private Sub m_winTaskList_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles m_winTaskList.Closed
        m_winTaskList = Nothing
    End Sub

    ''' <summary>
    ''' The cover sheet: the text of its file (rich text read as plain text) on a page of its own.
    ''' </summary>
    Private Function CoverSheet(ByVal fileName As String) As S1PrintDocument
        Dim text As String = File.ReadAllText(fileName)
        ' Rich text is recognised only by its "{\rtf" prefix. A RichTextBox converts it to plain
        ' text, and any other file is printed as read.
        If text.StartsWith("{\rtf", StringComparison.Ordinal) Then
            Using box As New System.Windows.Forms.RichTextBox
                box.Rtf = text
                text = box.Text
            End Using
        End If
        Dim doc As S1PrintDocument = NewDocument(Path.GetFileName(fileName), fileName, "", Nothing)
        doc.Body.Children.Add(New RenderText(text, doc.getStyle(enFonts.TOKEN_Source_Code)))
        ' Generated here because the cover sheet is not passed through AddReport, which would
        ' otherwise lay it out.
        doc.Generate()
        Return doc
    End Function

    ''' <summary>
    ''' The contents: each item with the page it starts on and, as the settings say, its methods
    ''' and properties, sorted by name if asked.
    ''' </summary>
    Private Function Contents() As S1PrintDocument
        Dim doc As S1PrintDocument = NewDocument(StringTable.GetString(12430), "", "", Nothing)
        Dim layout As New PrintPreviewLayout(doc)
        With AddInGlobals.ActiveSink.TableOfContents
            For Each entry As Object() In lstManifestItems
                ' Each item is a level-1 entry pointing at its area. Its members are level-2
                ' entries pointing at the same area, so they show the page where the item starts.
                layout.AddEntry(CStr(entry(0)), CType(entry(1), RenderObject), 1)
                For Each member As AddInGlobals.CodeElementInfo In Rules.TocMembers(CType(entry(2), SortedList), .IncludeMethods, .IncludeProperties, .SortMethodsAndProperties)
                    layout.AddEntry(member.ElementText, CType(entry(1), RenderObject), 2)
                Next
            Next
        End With
        doc.Generate()
        Return doc
    End Function

    Private Sub CloseProgress()
        If winProgress IsNot Nothing Then
            winProgress.Close()
            winProgress = Nothing
        End If
    End Sub
#End Region

#Region "IDisposable"
    ''' <summary>
    ''' Closes the progress and preview windows, disposes the last output control, and empties the
    ''' shared collections. With disposing False nothing is done.
    ''' </summary>
    Protected Overridable Sub DisposeCore(ByVal disposing As Boolean)
        If disposing Then
            CloseProgress()
            If m_winPreview IsNot Nothing Then m_winPreview.Close()
            m_winPreview = Nothing
            m_winTaskList = Nothing
            m_winSolutionExplorer = Nothing
            m_S1MultiDocument = Nothing
            If S1PrintPreviewControl IsNot Nothing Then S1PrintPreviewControl.Dispose()
            S1PrintPreviewControl = Nothing
            OutLineList.Clear()
            AllCBElements.Clear()
            commandnameBlocks.Clear()
            projectDocuments.Clear()
            indexCache.Clear()
        End If
    End Sub
#End Region

#Region "Rules"
    ''' <summary>
    ''' The rules of a run that need no window or host: page setup, header and footer fields, the
    ''' files left out, additional file types, the sample language, line ranges, contents entries
    ''' and export names.
    ''' </summary>
    Friend NotInheritable Class Rules

        ''' <summary>
        ''' The private constructor keeps Rules from being instantiated, since all its members are
        ''' Shared.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' A document with the settings' fonts, colour, paper, orientation, margins, watermark,
        ''' header and footer, for a project item (file, project and class may be empty).
        ''' </summary>
        Friend Shared Function NewDocument(ByVal caption As String, ByVal fileName As String, ByVal projectName As String, ByVal solutionName As String, ByVal className As String) As S1PrintDocument
            ' The caption becomes the document's ID.
            Dim doc As New S1PrintDocument With {.ID = caption}
            With AddInGlobals.ActiveSink
                doc.Fonts = .CodeDisplayOptions
                doc.ColorMode = .CodeDisplayOptions.OutputInColor
                doc.PaperKind = .PageSetup.PaperKind
                doc.Landscape = (.PageSetup.Orientation = AddInGlobals.EnabledKind.Landscape)
                With .PageSetup.Margins
                    ' The margin fields are mapped as written: Default to top, Minimum to bottom,
                    ' Maximum to left, Step to right, each in the unit Label names.
                    doc.MarginTop = Margin(.[Default], .Label)
                    doc.MarginBottom = Margin(.Minimum, .Label)
                    doc.MarginLeft = Margin(.Maximum, .Label)
                    doc.MarginRight = Margin(.[Step], .Label)
                End With
                ' The watermark is loaded only when output is on and its file exists.
                If .Watermark.Output AndAlso File.Exists(.Watermark.Filename) Then doc.PageLayout.Watermark = New RenderImage(Drawing.Image.FromFile(.Watermark.Filename))
                ' The order here fixes FieldText's indexes: 0 file path, 1 project, 2 solution, 3
                ' class.
                Dim fields() As String = {fileName, projectName, solutionName, className}
                With .HeaderFooter
                    ' Header and footer are each three parts joined by "|", in the order middle,
                    ' start, end.
                    doc.SetPageHeaderFooter(FieldText(.Header.RangeMiddle, fields) & "|" & FieldText(.Header.RangeStart, fields) & "|" & FieldText(.Header.RangeEnd, fields),
                                            FieldText(.Footer.Middle, fields) & "|" & FieldText(.Footer.Start, fields) & "|" & FieldText(.Footer.End, fields), 1, False, False)
                End With
            End With
            Return doc
        End Function

        ''' <summary>
        ''' A margin in the unit the settings name (centimetres or inches).
        ''' </summary>
        Friend Shared Function Margin(ByVal value As Decimal, ByVal unitLabel As String) As Unit
            ' Centimetres when the label equals string 17436, otherwise inches. Any other label,
            ' including "", gives inches.
            Return New Unit(value, If(unitLabel = StringTable.GetString(17436), UnitTypeEnum.Cm, UnitTypeEnum.Inch))
        End Function

        ''' <summary>
        ''' The text of a header or footer part by its field ID; fields are the file, project,
        ''' solution and class names. Page numbers become the document's page tags.
        ''' </summary>
        Friend Shared Function FieldText(ByVal part As AddInGlobals.TextPart, ByVal fields() As String) As String
            ' IDs are compared with string-table texts. An empty ID, or the one matching string
            ' 16453, gives an empty part.
            Select Case part.ID
                Case "", StringTable.GetString(16453)
                    Return ""
                Case StringTable.GetString(16718)
                    ' One field gives just the file name, another the full path. Both are "" for
                    ' documents created without a file.
                    Return Path.GetFileName(fields(0))
                Case StringTable.GetString(39882)
                    Return fields(0)
                Case StringTable.GetString(40305)
                    Return fields(1)
                Case StringTable.GetString(16844)
                    Return fields(2)
                Case StringTable.GetString(16604)
                    Return fields(3)
                Case StringTable.GetString(52221)
                    ' The document's page tags, which are filled in with the numbers when the
                    ' pages are laid out.
                    Return "(PageNo)"
                Case StringTable.GetString(52304)
                    Return "(PageNo) / (PageCount)"
                Case StringTable.GetString(40042)
                    ' Date and time are taken when the document is created, in the current
                    ' culture's short formats.
                    Return Now.ToShortDateString
                Case StringTable.GetString(17108)
                    Return Now.ToShortTimeString
                Case StringTable.GetString(52395)
                    Return Now.ToShortDateString & " " & Now.ToShortTimeString
                Case StringTable.GetString(40384)
                    Return Environment.UserName
                Case StringTable.GetString(40429)
                    Return Environment.MachineName
                Case StringTable.GetString(16982)
                    Return StringTable.GetString(16982)
                Case StringTable.GetString(40661)
                    ' The file's last write time, or "" when fileName is empty or the file is
                    ' gone.
                    Return If(File.Exists(fields(0)), File.GetLastWriteTime(fields(0)).ToString, "")
            End Select
            ' An ID matching no field prints the part's own text as a literal.
            Return part.Text
        End Function

        ''' <summary>
        ''' Separators for list settings, so "bin;obj,*.designer.vb" and a list with one entry per
        ''' line both split into entries.
        ''' </summary>
        Private Shared ReadOnly ListSeparators() As Char = {";"c, ","c, "|"c, ControlChars.Cr, ControlChars.Lf}

        ''' <summary>
        ''' True when the file's name, or the name of a folder on its path, matches an entry of the
        ''' exclusion list (wildcards allowed, case ignored).
        ''' </summary>
        Friend Shared Function IsExcluded(ByVal fileName As String, ByVal exclusions As String) As Boolean
            ' An empty exclusion list excludes nothing.
            If String.IsNullOrEmpty(exclusions) Then Return False
            ' The path is split into its folder and file names. With the pattern "obj",
            ' "...\proj\obj\x.vb" matches on the part "obj".
            Dim parts() As String = fileName.ToLowerInvariant.Split(New Char() {"\"c, "/"c}, StringSplitOptions.RemoveEmptyEntries)
            For Each pattern As String In exclusions.ToLowerInvariant.Split(ListSeparators, StringSplitOptions.RemoveEmptyEntries)
                ' Trailing slashes are trimmed, so "obj\" works like "obj". Patterns use VB Like,
                ' where * ? # and [ ] are wildcards, and both sides are lower-cased.
                pattern = pattern.Trim.TrimEnd("\"c, "/"c)
                If pattern = "" Then Continue For
                ' The whole path is also tested, so a pattern such as "*\obj\*" can match across
                ' folders.
                If fileName.ToLowerInvariant Like pattern Then Return True
                For Each part As String In parts
                    If part Like pattern Then Return True
                Next
            Next
            Return False
        End Function

        ''' <summary>
        ''' TEXT when the file's extension is one of the additional file types (".log", "log" or
        ''' "*.log"), else UNKNOWN.
        ''' </summary>
        Friend Shared Function AdditionalLanguage(ByVal fileName As String, ByVal fileTypes As String) As AddInGlobals.SourceLanguage
            If Not String.IsNullOrEmpty(fileTypes) Then
                ' The extension includes its dot and is upper-cased. A file without an extension
                ' gives "" and matches no entry.
                Dim extension As String = Path.GetExtension(fileName).ToUpperInvariant
                For Each fileType As String In fileTypes.Split(ListSeparators, StringSplitOptions.RemoveEmptyEntries)
                    ' "*.log", ".log" and "log" all become ".LOG". An entry of just "*" becomes ""
                    ' and is skipped.
                    fileType = fileType.Trim.TrimStart("*"c).ToUpperInvariant
                    If fileType <> "" AndAlso Not fileType.StartsWith(".") Then fileType = "." & fileType
                    If fileType <> "" AndAlso fileType = extension Then Return AddInGlobals.SourceLanguage.TEXT
                Next
            End If
            Return AddInGlobals.SourceLanguage.UNKNOWN
        End Function

        ''' <summary>
        ''' The source language of a sample of the Options window.
        ''' </summary>
        Friend Shared Function LanguageOf(ByVal sample As PrintState.FontWeight) As AddInGlobals.SourceLanguage
            ' Languages are tried in enum value order, skipping UNKNOWN. The first whose weight
            ' equals the sample wins.
            For Each language As AddInGlobals.SourceLanguage In [Enum].GetValues(GetType(AddInGlobals.SourceLanguage))
                If language <> AddInGlobals.SourceLanguage.UNKNOWN AndAlso PrintState.WeightOf(language) = sample Then Return language
            Next
            Return AddInGlobals.SourceLanguage.TEXT
        End Function

        ''' <summary>
        ''' Lines first to last (1-based) of a file.
        ''' </summary>
        Friend Shared Function Slice(ByVal lines() As String, ByVal first As Integer, ByVal last As Integer) As String()
            Return lines.Skip(first - 1).Take(last - first + 1).ToArray
        End Function

        ''' <summary>
        ''' The members (CodeElementInfo by start line) within lines first to last, their lines
        ''' counted from first.
        ''' </summary>
        Friend Shared Function ShiftMembers(ByVal members As SortedList, ByVal first As Integer, ByVal last As Integer) As SortedList
            ' Nothing stays Nothing, so ClassNameOf and TocMembers then see no members.
            If members Is Nothing Then Return Nothing
            Dim shifted As New SortedList
            For Each entry As DictionaryEntry In members
                Dim member As AddInGlobals.CodeElementInfo = CType(entry.Value, AddInGlobals.CodeElementInfo)
                ' A member is kept when its start line, the key, lies in the range, even if it
                ' ends after last.
                If CInt(entry.Key) < first OrElse CInt(entry.Key) > last Then Continue For
                member.StartPointLine -= first - 1
                member.EndPointLine -= first - 1
                ' StartLine and EndLine are shifted only when above 0; 0 values are left at 0.
                If member.StartLine > 0 Then member.StartLine -= first - 1
                If member.EndLine > 0 Then member.EndLine -= first - 1
                shifted.Add(CInt(entry.Key) - first + 1, member)
            Next
            Return shifted
        End Function

        ''' <summary>
        ''' The outlines (by start line) that lie within lines first to last, counted from first.
        ''' </summary>
        Friend Shared Function ShiftOutlines(ByVal outlines As SortedList, ByVal first As Integer, ByVal last As Integer) As SortedList
            Dim shifted As New SortedList
            ' Unlike ShiftMembers, Nothing yields an empty list, not Nothing.
            If outlines Is Nothing Then Return shifted
            For Each outline As Outline In outlines.Values
                ' Only outlines lying wholly within the range are kept. One that starts or ends
                ' outside it is dropped.
                If outline.StartLine < first OrElse outline.EndLine > last Then Continue For
                ' New Outline objects are built, so the source list is left unchanged. Every
                ' copied field except the two lines is kept as it was.
                shifted.Add(outline.StartLine - first + 1, New Outline With {.StartLine = outline.StartLine - first + 1, .EndLine = outline.EndLine - first + 1,
                            .StartLineOffset = outline.StartLineOffset, .EndLineOffset = outline.EndLineOffset, .BannerText = outline.BannerText, .SpanText = outline.SpanText, .IsExpanded = outline.IsExpanded})
            Next
            Return shifted
        End Function

        ''' <summary>
        ''' The name of the first class or module among the members, for the Class Name field.
        ''' </summary>
        Friend Shared Function ClassNameOf(ByVal members As SortedList) As String
            If members IsNot Nothing Then
                For Each member As AddInGlobals.CodeElementInfo In members.Values
                    ' Members are taken in start-line order. Structs are not considered, and a
                    ' file with neither a class nor a module gives "".
                    If member.ElementKind = vsCMElement.vsCMElementClass OrElse member.ElementKind = vsCMElement.vsCMElementModule Then Return member.ElementText
                Next
            End If
            Return ""
        End Function

        ''' <summary>
        ''' The methods and properties of an item that the contents list: in line order, or by name
        ''' when sorted.
        ''' </summary>
        Friend Shared Function TocMembers(ByVal members As SortedList, ByVal methods As Boolean, ByVal properties As Boolean, ByVal sorted As Boolean) As List(Of AddInGlobals.CodeElementInfo)
            Dim entries As New List(Of AddInGlobals.CodeElementInfo)
            If members Is Nothing Then Return entries
            For Each member As AddInGlobals.CodeElementInfo In members.Values
                ' Only function and property elements are listed, each kind only when its option
                ' is on.
                If (methods AndAlso member.ElementKind = vsCMElement.vsCMElementFunction) OrElse (properties AndAlso member.ElementKind = vsCMElement.vsCMElementProperty) Then entries.Add(member)
            Next
            ' Sorting is by display text in the current culture, ignoring case. Unsorted entries
            ' keep the SortedList's start-line order.
            If sorted Then entries = entries.OrderBy(Function(m) m.ElementText, StringComparer.CurrentCultureIgnoreCase).ToList
            Return entries
        End Function

        ''' <summary>
        ''' The export file: the solution's name (the product's without a solution), with the
        ''' project's when each project gets a file.
        ''' </summary>
        Friend Shared Function ExportFileName(ByVal solutionName As String, ByVal projectName As String) As String
            ' Without a solution name, the string-table name is used instead. With project "Core",
            ' solution "Shop" gives "Shop_Core.pdf".
            If solutionName = "" Then solutionName = StringTable.GetString(1047)
            Return If(projectName = "", solutionName, solutionName & "_" & projectName) & ".pdf"
        End Function
    End Class
#End Region

End Class
End Namespace
