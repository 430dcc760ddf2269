' Registers the extension's menu commands with the Visual Studio shell and runs the print,
' preview, export, format and utility action each command stands for. InitializeAsync must run
' first: it moves to the UI thread, fetches the command service and builds the single instance,
' whose constructor registers every command ID against one shared handler and one
' BeforeQueryStatus callback. ExecuteCommand_Handler fetches the host services once, parses an
' optional argument string into the numbered Arguments slots, checks and logs them, and then calls
' Execute_Command. Execute_Command builds the shared helpers, checks registration, maps the
' command ID to an action and a target item, applies any solution, project or check-state file
' named in the arguments, and dispatches. State is shared through AddInGlobals and through the
' objCodeProcessor, objSolutionExplorer, objProjectItemMembers and ProgressWindow fields.
Imports System.ComponentModel.Design
Imports System.Globalization
Imports System.IO
Imports System.Security.Principal
Imports System.Windows
Imports System.Windows.Interop
Imports App
Imports EnvDTE80
Imports Microsoft.VisualStudio.Shell
Imports Microsoft.VisualStudio.Shell.Interop

Namespace VScodePrint
    Public NotInheritable Class Commands
        Implements System.IDisposable

        Public Const CommandId As Integer = &H100

        ''' <summary>
        ''' Paired with CommandSet, each value forms the CommandID that the shell reports when an
        ''' entry is chosen, so changing a value detaches its handler from that entry. The high byte
        ''' selects the scope and the low byte the verb: 257 to 260 are &amp;H101 to &amp;H104, and
        ''' they are registered without a handler.
        ''' </summary>
        Private Const cmdArgument_PREVIEW As UInteger = 257UI
        Private Const cmdArgument_PRINT As UInteger = 258UI
        Private Const cmdArgument_EXPORT As UInteger = 259UI
        Private Const cmdArgument_FORMATTING As UInteger = 260UI
        ''' <summary>
        ''' In the solution, project and project-item blocks the low byte runs from 1 to 7: odd
        ''' values are preview, print, export and format, and even values are the task-list variant
        ''' of the verb before them. For example, 1027 = &amp;H403 is print, and 1028 is its task
        ''' list.
        ''' </summary>
        Private Const cmdArgument_PREVIEWSOLUTION As UInteger = 1025UI
        Private Const cmdArgument_PREVIEWSOLUTIONTASKLIST As UInteger = 1026UI
        Private Const cmdArgument_PRINTSOLUTION As UInteger = 1027UI
        Private Const cmdArgument_PRINTSOLUTIONTASKLIST As UInteger = 1028UI
        Private Const cmdArgument_EXPORTSOLUTION As UInteger = 1029UI
        Private Const cmdArgument_EXPORTSOLUTIONTASKLIST As UInteger = 1030UI
        Private Const cmdArgument_FORMATSOLUTION As UInteger = 1031UI

        Private Const cmdArgument_PREVIEWPROJECT As UInteger = 1281UI
        Private Const cmdArgument_PREVIEWPROJECTTASKLIST As UInteger = 1282UI
        Private Const cmdArgument_PRINTPROJECT As UInteger = 1283UI
        Private Const cmdArgument_PRINTPROJECTTASKLIST As UInteger = 1284UI
        Private Const cmdArgument_EXPORTPROJECT As UInteger = 1285UI
        Private Const cmdArgument_EXPORTPROJECTTASKLIST As UInteger = 1286UI
        Private Const cmdArgument_FORMATPROJECT As UInteger = 1287UI

        Private Const cmdArgument_PREVIEWPROJECTITEM As UInteger = 1537UI
        Private Const cmdArgument_PREVIEWPROJECTITEMTASKLIST As UInteger = 1538UI
        Private Const cmdArgument_PRINTPROJECTITEM As UInteger = 1539UI
        Private Const cmdArgument_PRINTPROJECTITEMTASKLIST As UInteger = 1540UI
        Private Const cmdArgument_EXPORTPROJECTITEM As UInteger = 1541UI
        Private Const cmdArgument_EXPORTPROJECTITEMTASKLIST As UInteger = 1542UI
        Private Const cmdArgument_FORMATPROJECTITEM As UInteger = 1543UI

        ''' <summary>
        ''' From the namespace block through project details, each block is 256 apart (1793 =
        ''' &amp;H701 up to 3073 = &amp;HC01), and the low byte 1, 2 or 3 selects preview, print or
        ''' export.
        ''' </summary>
        Private Const cmdArgument_PREVIEWNAMESPACE As UInteger = 1793UI
        Private Const cmdArgument_PRINTNAMESPACE As UInteger = 1794UI
        Private Const cmdArgument_EXPORTNAMESPACE As UInteger = 1795UI
        Private Const cmdArgument_PREVIEWCLASS As UInteger = 2049UI
        Private Const cmdArgument_PRINTCLASS As UInteger = 2050UI
        Private Const cmdArgument_EXPORTCLASS As UInteger = 2051UI
        Private Const cmdArgument_PREVIEWPROCEDURE As UInteger = 2305UI
        Private Const cmdArgument_PRINTPROCEDURE As UInteger = 2306UI
        Private Const cmdArgument_EXPORTPROCEDURE As UInteger = 2307UI
        Private Const cmdArgument_PREVIEWSELECTION As UInteger = 2561UI
        Private Const cmdArgument_PRINTSELECTION As UInteger = 2562UI
        Private Const cmdArgument_EXPORTSELECTION As UInteger = 2563UI
        Private Const cmdArgument_PREVIEWSOLUTIONDETAILS As UInteger = 2817UI
        Private Const cmdArgument_PRINTSOLUTIONDETAILS As UInteger = 2818UI
        Private Const cmdArgument_EXPORTSOLUTIONDETAILS As UInteger = 2819UI
        Private Const cmdArgument_PREVIEWPROJECTDETAILS As UInteger = 3073UI
        Private Const cmdArgument_PRINTPROJECTDETAILS As UInteger = 3074UI
        Private Const cmdArgument_EXPORTPROJECTDETAILS As UInteger = 3075UI

        ''' <summary>
        ''' These IDs in the &amp;HD01 block name no target item, so Execute_Command leaves aItem at
        ''' NONE for them.
        ''' </summary>
        Private Const cmdArgument_TASKLIST As UInteger = 3329UI
        Private Const cmdArgument_CUSTOMSELECTION As UInteger = 3330UI
        Private Const cmdArgument_OPTIONS As UInteger = 3331UI
        Private Const cmdArgument_BUYNOW As UInteger = 3332UI
        Private Const cmdArgument_REGISTER As UInteger = 3333UI
        Private Const cmdArgument_HELP As UInteger = 3334UI
        Private Const cmdArgument_ABOUT As UInteger = 3335UI

        Private ReadOnly package As Microsoft.VisualStudio.Shell.AsyncPackage
        ''' <summary>
        ''' Set from the invoked command's ID before Execute_Command runs, because Execute_Command
        ''' reads its action from this field and not from a parameter.
        ''' </summary>
        Friend CurrentCommandId As UInteger
        ''' <summary>
        ''' When blnShowStatusBarInformation is True, the handler creates this window on each call.
        ''' Execute_Command calls PostStatus on it without a Nothing check and closes it before
        ''' dispatching, so the handler's own close later finds it already Nothing.
        ''' </summary>
        Friend ProgressWindow As MainWindow2 = Nothing
        ''' <summary>
        ''' Defaults to True. When True, the handler opens ProgressWindow and posts status text
        ''' while services load.
        ''' </summary>
        Private blnShowStatusBarInformation As Boolean = True
        ''' <summary>
        ''' True when the shell passed an InValue with the command, meaning the call came with an
        ''' argument string rather than from a plain menu click.
        ''' </summary>
        Private isArgumentCall As Boolean = False
        ''' <summary>
        ''' True when LoadKvPairs recognised at least one key. An argument string with only unknown
        ''' keys leaves this False and runs the command as if it had no arguments.
        ''' </summary>
        Private hasArguments As Boolean = False
        Private Shared instance_ As Commands
        Private blnDisposed As Boolean
        ''' <summary>
        ''' Shared because WriteToArgumentLog is Shared. A new stream is opened for each logged
        ''' line.
        ''' </summary>
        Private Shared tlogFile As System.IO.FileStream
        Private Const _section As String = "Parse"
        ''' <summary>
        ''' Slot numbers filled by LoadKvPairs: 0 is a folder that must exist, 1 is a file name
        ''' joined to that folder, 2 is a project file, 3 is a check-state file, 4 is a log file
        ''' path and 5 is a key passed to the export run. The handler clears the dictionary at the
        ''' start of each call.
        ''' </summary>
        Friend Arguments As New Dictionary(Of Integer, String)
        ''' <summary>
        ''' Holds a LicenseEvents only while DoCheckRegistration(String, String) runs. Its
        ''' KeyChanged, ProductCodeChanged, UserChanged and VersionChanged events write into
        ''' licenseKey, CheckState, verificationStatusCode and myfactor through the Handles methods
        ''' near the end of the class.
        ''' </summary>
        Private WithEvents CheckRegistration As LicenseEvents
        ''' <summary>
        ''' CheckLicense resets this to bLICENSE_CHECK_NOT_EXECUTED, and the ProductCodeChanged
        ''' event may then set it. CheckLicense returns it only when the key format and major
        ''' version pass.
        ''' </summary>
        Private CheckState As AddInGlobals.PrintCommand
        ''' <summary>
        ''' CheckLicense clears this, then the KeyChanged event sets it. Execute_Command later
        ''' overwrites it with the trimmed stored key for tracking.
        ''' </summary>
        Private licenseKey As String = ""
        Private verificationStatusCode As String = ""
        Private myfactor As Double
        Private objConnection As AddInConnection
        Private objSolutionExplorer As SolutionExplorerWindow
        Private objTaskListWindow As TaskListWindow
        Private objCodeProcessor As CodePrintJob
        Private objProjectItemMembers As clsProjectItemMembers
        ''' <summary>
        ''' Captured at the start of Execute_Command and read again after argument handling, because
        ''' an argument call may close and open a solution in between. The print, preview, format
        ''' and custom-selection branches refuse to run while it is False.
        ''' </summary>
        Private SolutionHasBeenOpen As Boolean = False
        Private nItemsSelected As Integer = 1
        ''' <summary>
        ''' The one GUID shared by every command this class registers; it is read from the string
        ''' table when the type loads.
        ''' </summary>
        Public Shared ReadOnly CommandSet As New Guid(StringTable.GetString(2724))
        ''' <summary>
        ''' An empty value means that WriteToArgumentLog writes to Logger only. The handler resets
        ''' it on every argument call.
        ''' </summary>
        Private Shared argumentLogPath As String = ""

        ''' <summary>
        ''' InitializeAsync assigns this; each call to InitializeAsync replaces the earlier
        ''' instance.
        ''' </summary>
        Public Shared Property Instance() As Commands
            Get
                Return instance_
            End Get
            Set(ByVal value As Commands)
                instance_ = value
            End Set
        End Property

        ''' <summary>
        ''' The package is returned directly because AsyncPackage implements IAsyncServiceProvider.
        ''' </summary>
        Private ReadOnly Property ServiceProvider() As Microsoft.VisualStudio.Shell.IAsyncServiceProvider
            Get
                Return Me.package
            End Get
        End Property

        ''' <summary>
        ''' Must run before any command can fire. The constructor calls AddCommand, which needs the
        ''' UI thread, and DisposalToken cancels the switch if the package is disposed first.
        ''' </summary>
        Public Shared Async Function InitializeAsync(ByVal package As Microsoft.VisualStudio.Shell.AsyncPackage) As System.Threading.Tasks.Task
            ' Switch to the main thread - the call to AddCommand in Commands'
            ' constructor requires the UI thread.
            Await ThreadHelper.JoinableTaskFactory.SwitchToMainThreadAsync(package.DisposalToken)
            ' CType passes a Nothing result through unchanged, so a missing service reaches the
            ' constructor as Nothing and is rejected there with ArgumentNullException.
            Dim commandService As OleMenuCommandService = CType(Await package.GetServiceAsync(GetType(IMenuCommandService)), OleMenuCommandService)

            Commands.Instance = New Commands(package, commandService)
        End Function

        ''' <summary>
        ''' Both arguments are checked before any registration, so a failed construction leaves no
        ''' commands half-registered.
        ''' </summary>
        Private Sub New(ByVal package As Microsoft.VisualStudio.Shell.AsyncPackage, ByVal commandService As OleMenuCommandService)
            If package Is Nothing Then
                Throw New ArgumentNullException(StringTable.GetString(2797))
            End If
            If commandService Is Nothing Then
                Throw New ArgumentNullException(StringTable.GetString(2812))
            End If
            Me.package = package

            ' These four entries get a Nothing handler, so choosing them runs nothing. They still
            ' receive BeforeQueryStatus, so their text is translated like the rest.
            SetCommand(commandService, cmdArgument_PREVIEW, Nothing)
            SetCommand(commandService, cmdArgument_PRINT, Nothing)
            SetCommand(commandService, cmdArgument_EXPORT, Nothing)
            SetCommand(commandService, cmdArgument_FORMATTING, Nothing)

            ' Every other entry shares ExecuteCommand_Handler, which tells the entries apart by
            ' the ID of the sending OleMenuCommand.
            SetCommand(commandService, cmdArgument_PREVIEWSOLUTION, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_PRINTSOLUTION, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_EXPORTSOLUTION, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_FORMATSOLUTION, AddressOf ExecuteCommand_Handler)

            SetCommand(commandService, cmdArgument_PREVIEWSOLUTIONTASKLIST, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_PRINTSOLUTIONTASKLIST, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_EXPORTSOLUTIONTASKLIST, AddressOf ExecuteCommand_Handler)

            SetCommand(commandService, cmdArgument_PREVIEWPROJECT, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_PRINTPROJECT, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_EXPORTPROJECT, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_FORMATPROJECT, AddressOf ExecuteCommand_Handler)

            SetCommand(commandService, cmdArgument_PREVIEWPROJECTTASKLIST, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_PRINTPROJECTTASKLIST, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_EXPORTPROJECTTASKLIST, AddressOf ExecuteCommand_Handler)

            SetCommand(commandService, cmdArgument_PREVIEWPROJECTITEM, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_PRINTPROJECTITEM, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_EXPORTPROJECTITEM, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_FORMATPROJECTITEM, AddressOf ExecuteCommand_Handler)

            SetCommand(commandService, cmdArgument_PREVIEWPROJECTITEMTASKLIST, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_PRINTPROJECTITEMTASKLIST, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_EXPORTPROJECTITEMTASKLIST, AddressOf ExecuteCommand_Handler)

            SetCommand(commandService, cmdArgument_PREVIEWNAMESPACE, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_PRINTNAMESPACE, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_EXPORTNAMESPACE, AddressOf ExecuteCommand_Handler)

            SetCommand(commandService, cmdArgument_PREVIEWCLASS, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_PRINTCLASS, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_EXPORTCLASS, AddressOf ExecuteCommand_Handler)

            SetCommand(commandService, cmdArgument_PREVIEWPROCEDURE, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_PRINTPROCEDURE, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_EXPORTPROCEDURE, AddressOf ExecuteCommand_Handler)

            SetCommand(commandService, cmdArgument_PREVIEWSELECTION, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_PRINTSELECTION, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_EXPORTSELECTION, AddressOf ExecuteCommand_Handler)

            SetCommand(commandService, cmdArgument_PREVIEWSOLUTIONDETAILS, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_PRINTSOLUTIONDETAILS, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_EXPORTSOLUTIONDETAILS, AddressOf ExecuteCommand_Handler)

            SetCommand(commandService, cmdArgument_PREVIEWPROJECTDETAILS, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_PRINTPROJECTDETAILS, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_EXPORTPROJECTDETAILS, AddressOf ExecuteCommand_Handler)

            SetCommand(commandService, cmdArgument_TASKLIST, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_CUSTOMSELECTION, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_OPTIONS, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_BUYNOW, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_REGISTER, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_HELP, AddressOf ExecuteCommand_Handler)
            SetCommand(commandService, cmdArgument_ABOUT, AddressOf ExecuteCommand_Handler)

            ' Runs PrintOptions.Verify once, when the commands are registered; the result stays in
            ' a local variable.
            Dim printSettings As New PrintOptions
            Dim isVerified As Boolean = printSettings.Verify()

        End Sub

        ''' <summary>
        ''' Builds one OleMenuCommand per ID and adds it to the service. Export-solution and
        ''' export-project also get a ParametersDescription, which lets the shell hand them an
        ''' argument string that arrives as InValue. That string is the text ExecuteCommand_Handler
        ''' parses into Arguments.
        ''' </summary>
        Private Sub SetCommand(ByVal commandService As OleMenuCommandService, ByVal CmdArgument As Integer, ByVal handler As EventHandler)
            Dim menuCommandID As CommandID = New CommandID(Commands.CommandSet, CmdArgument)
            Dim MnuItem As OleMenuCommand
            Select Case CmdArgument
                Case cmdArgument_EXPORTSOLUTION, cmdArgument_EXPORTPROJECT
                    MnuItem = New OleMenuCommand(handler, menuCommandID) With {.ParametersDescription = StringTable.GetString(67)}
                Case Else
                    MnuItem = New OleMenuCommand(handler, menuCommandID)
            End Select

            ' Hooked for every entry so that text, visibility and enabled state are worked out
            ' each time the shell asks, not fixed at registration.
            AddHandler MnuItem.BeforeQueryStatus, AddressOf Command_BeforeQueryStatus

            commandService.AddCommand(MnuItem)

        End Sub

        ''' <summary>
        ''' Called by the shell before it shows an entry. Labels are translated only after
        ''' ActiveHandler exists. Register is always visible while a debugger is attached; otherwise
        ''' it is hidden once IsExpanded is True. The listed print and export entries stay visible
        ''' but are enabled only when IsExpanded is True; for example, PRINTCLASS (2050) appears
        ''' greyed while it is False. Every other entry, including preview, format and the task-list
        ''' variants, is enabled and visible.
        ''' </summary>
        Private Sub Command_BeforeQueryStatus(ByVal sender As Object, ByVal e As EventArgs)
            Dim menuCommand As OleMenuCommand = TryCast(sender, OleMenuCommand)
            If menuCommand Is Nothing Then
                Return
            End If
            ' ActiveHandler stays Nothing until Execute_Command first builds the shared objects,
            ' so until the first command runs the entries keep their untranslated text.
            If AddInGlobals.ActiveHandler IsNot Nothing Then SetCommandText(menuCommand)

            Select Case CUInt(menuCommand.CommandID.ID)

                Case cmdArgument_REGISTER

                    If IsDebuggerAttached() Then
                        menuCommand.Visible = True
                        Return
                    End If
                    menuCommand.Visible = Not AddInGlobals.IsExpanded
                    Return

                Case cmdArgument_PRINTSOLUTION, cmdArgument_EXPORTSOLUTION,
                     cmdArgument_PRINTPROJECT, cmdArgument_EXPORTPROJECT,
                     cmdArgument_PRINTPROJECTITEM, cmdArgument_EXPORTPROJECTITEM,
                     cmdArgument_PRINTNAMESPACE, cmdArgument_EXPORTNAMESPACE,
                     cmdArgument_PRINTCLASS, cmdArgument_EXPORTCLASS,
                     cmdArgument_PRINTPROCEDURE, cmdArgument_EXPORTPROCEDURE,
                     cmdArgument_PRINTSELECTION, cmdArgument_EXPORTSELECTION

                    menuCommand.Enabled = AddInGlobals.IsExpanded
                    menuCommand.Visible = True
                    Return
            End Select

            menuCommand.Enabled = True
            menuCommand.Visible = True

        End Sub

        Private Function IsDebuggerAttached() As Boolean
            Return System.Diagnostics.Debugger.IsAttached
        End Function

        ''' <summary>
        ''' Makes the host main window the owner of the given WPF window, so the window stays above
        ''' the IDE and follows it. For arguments typed as Window, the Window overload below is
        ''' chosen instead of this Object one.
        ''' </summary>
        Friend Shared Sub SetOwner(ByVal owner As Object)
            Dim hwnd As Integer = CInt(AddInGlobals.HostDte.MainWindow.HWnd)

            Dim help As New WindowInteropHelper(owner)
            help.Owner = New IntPtr(hwnd)
        End Sub

        ''' <summary>
        ''' Shows a progress text in the host's status bar too, once the host is known.
        ''' </summary>
        Friend Shared Sub SetRichStatus(ByVal text As String)
            ' Does nothing until the handler has fetched HostDte on the first command.
            If AddInGlobals.HostDte IsNot Nothing Then AddInGlobals.HostDte.StatusBar.Text = text
        End Sub

        ''' <summary>
        ''' Async Sub: any failure, including one after an Await, is caught by the Try below and
        ''' shown as a critical message, because nothing outside this method could observe it. The
        ''' steps run in order: show progress, fetch host services once, read the command ID, parse
        ''' and log arguments, validate them, then run Execute_Command.
        ''' </summary>
        Private Async Sub ExecuteCommand_Handler(ByVal sender As Object, ByVal e As EventArgs)
            ThreadHelper.ThrowIfNotOnUIThread(StringTable.GetString(69403))
            Dim separatorLine As String = StringTable.GetString(69444)
            Dim commandLine As String = String.Empty

            Try
                Dim commandArgs As OleMenuCmdEventArgs = TryCast(e, OleMenuCmdEventArgs)
                ' The shell sends an OleMenuCmdEventArgs for these commands; a non-Nothing InValue
                ' marks a call made with an argument string.
                isArgumentCall = commandArgs.InValue IsNot Nothing

                ' Shown before the possibly slow service fetch, so the user sees progress at once.
                If blnShowStatusBarInformation Then
                    ProgressWindow = New MainWindow2
                    ProgressWindow.Show()
                    AddInGlobals.RefreshUi()
                End If

                ' The wait cursor covers only the service fetch and is cleared once the command ID
                ' is read.
                System.Windows.Input.Mouse.OverrideCursor = System.Windows.Input.Cursors.Wait

                ' The DTE and task-list services are fetched only on the first command and cached
                ' in AddInGlobals; later calls reuse them.
                If AddInGlobals.HostDte Is Nothing Then
                    If blnShowStatusBarInformation Then ProgressWindow.PostStatus(StringTable.GetString(69555), 0)
                    AddInGlobals.HostDte = CType(Await Me.package.GetServiceAsync(GetType(EnvDTE.DTE)), DTE2)
                    If blnShowStatusBarInformation Then ProgressWindow.PostStatus(StringTable.GetString(69586), 0)
                    AddInGlobals.TaskList = TryCast(Await Me.package.GetServiceAsync(GetType(SVsTaskList)), IVsTaskList)
                End If

                Dim menuCommand As OleMenuCommand = CType(sender, OleMenuCommand)
                CurrentCommandId = CUInt(menuCommand.CommandID.ID)
                System.Windows.Input.Mouse.OverrideCursor = Nothing

                Dim inValue As String = ""
                Dim message As String = ""
                ' Cleared on every call so that slots from an earlier call do not carry over.
                ' LoadKvPairs uses Add, which would otherwise throw on a key left from before.
                Arguments.Clear()

                If isArgumentCall Then
                    If ProgressWindow IsNot Nothing Then
                        ProgressWindow.PostStatus(StringTable.GetString(69627), 0)
                    End If
                    inValue = commandArgs.InValue.ToString()
                    message = String.Format(StringTable.GetString(69684), Me.GetType().FullName, inValue)
                    AddInGlobals.Logger.WriteMessage(message)
                    ' Fills the numbered slots. A key that appears twice in the same string makes
                    ' Add throw, which lands in this method's Catch.
                    LoadKvPairs(inValue)

                    argumentLogPath = ""
                    ' argumentLogPath is reset on each argument call so a log path from an earlier call is
                    ' not reused. It is set before the header lines so they reach the file as
                    ' well.
                    If Arguments.ContainsKey(4) Then
                        argumentLogPath = Arguments.Item(4)
                    ElseIf Arguments.ContainsKey(0) Then
                        ' Without slot 4, the log goes into the slot 0 folder under a name
                        ' built from product name, version and Now.Ticks, so each run gets its
                        ' own file. If that folder does not exist, the lines reach only Logger.
                        argumentLogPath = Path.Combine(Arguments.Item(0), String.Format(StringTable.GetString(27726), My.Application.Info.ProductName, My.Application.Info.Version, Now.Ticks))
                    End If

                    WriteToArgumentLog(StringTable.GetString(69769))
                    WriteToArgumentLog(separatorLine)
                    ' Header lines go out in slot order 0, 1, 4, 2, 3; slot 5 is not logged.
                    If Arguments.ContainsKey(0) Then
                        message = String.Format(StringTable.GetString(69868), Arguments.Item(0))
                        WriteToArgumentLog(message)
                    End If
                    If Arguments.ContainsKey(1) Then
                        message = String.Format(StringTable.GetString(69903), Arguments.Item(1))
                        WriteToArgumentLog(message)
                    End If
                    If Arguments.ContainsKey(4) Then
                        message = String.Format(StringTable.GetString(69938), Arguments.Item(4))
                        WriteToArgumentLog(message)
                    End If
                    If Arguments.ContainsKey(2) Then
                        message = String.Format(StringTable.GetString(69973), Arguments.Item(2))
                        WriteToArgumentLog(message)
                    End If
                    If Arguments.ContainsKey(3) Then
                        message = String.Format(StringTable.GetString(70006), Arguments.Item(3))
                        WriteToArgumentLog(message)
                    End If
                    WriteToArgumentLog(separatorLine)
                End If

                ' Read again here because a menu click skips LoadKvPairs and leaves the dictionary
                ' empty, so only argument calls can set this.
                hasArguments = Arguments.Count > 0
                Dim hasErrors As Boolean = False

                ' With arguments, slot 1 must be present and slot 0 must name an existing folder.
                ' Each problem is logged separately. For example, a string giving only slot 1
                ' fails because slot 0 is missing, and the command does not run.
                If hasArguments Then
                    If Not Arguments.ContainsKey(1) Then
                        hasErrors = True
                        message = String.Format(StringTable.GetString(70041))
                        WriteToArgumentLog(message)
                    End If

                    If Arguments.ContainsKey(0) Then
                        Dim folder As String = Arguments.Item(0)
                        If Not Directory.Exists(folder) Then
                            hasErrors = True
                            message = String.Format(StringTable.GetString(70132), folder)
                            WriteToArgumentLog(message)
                        End If
                    Else
                        hasErrors = True
                        message = String.Format(StringTable.GetString(70199))
                        WriteToArgumentLog(message)
                    End If

                End If

                ' Any validation error stops the command after one summary line. Calls without
                ' arguments always go on to Execute_Command.
                If hasArguments And hasErrors Then
                    message = String.Format(StringTable.GetString(70290))
                    WriteToArgumentLog(message)
                Else
                    Execute_Command()
                End If

            Catch ex As Exception
                ' Closed here as well, so a failure does not leave the progress window on screen
                ' behind the error message.
                If ProgressWindow IsNot Nothing Then
                    ProgressWindow.Close()
                    ProgressWindow = Nothing
                End If
                Dim result As MsgBoxResult = AddInGlobals.ShowMessage(String.Format(StringTable.GetString(70377), ex.ToString()), "", MsgBoxStyle.Critical)
            End Try

            ' Execute_Command normally closes the window already; this covers a return that did
            ' not reach that close.
            If ProgressWindow IsNot Nothing Then
                ProgressWindow.Close()
                ProgressWindow = Nothing
            End If

        End Sub

        ''' <summary>
        ''' Finds instance 0 of the tbSolutionExplorer tool window, creating it when needed, and
        ''' shows its frame. ThrowOnFailure turns a failing HRESULT from Show into an exception.
        ''' </summary>
        Private Sub ShowToolWindow(sender As Object, e As System.EventArgs)

            Dim toolWindow As ToolWindowPane = Me.package.FindToolWindow(GetType(tbSolutionExplorer), 0, True)
            If toolWindow Is Nothing OrElse toolWindow.Frame Is Nothing Then
                Throw New NotSupportedException(StringTable.GetString(70))
            End If

            Microsoft.VisualStudio.ErrorHandler.ThrowOnFailure(CType(toolWindow.Frame, IVsWindowFrame).Show())
        End Sub

        ''' <summary>
        ''' Runs one command end to end inside a Logger section that the Finally block always ends.
        ''' It relies on HostDte having been set and, for the status posts, on ProgressWindow
        ''' existing. Both are the handler's job, so other callers must prepare them first.
        ''' </summary>
        Public Sub Execute_Command()

            Dim executionType As String = ""
            Dim logIndex As Integer
            Dim aAction As ACTIONS
            Dim aItem As ACTION_ITEMS = ACTION_ITEMS.NONE
            Try
                AddInGlobals.Logger.BeginSection(StringTable.GetString(229), StringTable.GetString(240), "")
                ' Cleared on every run; CheckLicense, called from DoCheckRegistration, may set it
                ' to True again.
                AddInGlobals.IsReadOnly = False
                SolutionHasBeenOpen = AddInGlobals.HostDte.Solution.IsOpen
                ' While IsFinished is False, the shared objects are rebuilt on every call. Once it
                ' is True, those from an earlier call are reused, so objCodeProcessor and
                ' objSolutionExplorer must already exist.
                If AddInGlobals.IsFinished = False Then

                    ProgressWindow.PostStatus(StringTable.GetString(271), 0)
                    AddInGlobals.ActiveHandler = New ResourceDocuments

                    ProgressWindow.PostStatus(StringTable.GetString(318), 0)

                    AddInGlobals.CurrentCulture = New clsCulture
                    AddInGlobals.CurrentCulture.SelectLanguage()
                    ProgressWindow.PostStatus(StringTable.GetString(371), 0)

                    ' ActiveSink is assigned before objConnection.Initialize runs, so Initialize
                    ' sees the new options object.
                    objConnection = New AddInConnection
                    AddInGlobals.ActiveSink = New PrintOptions

                    objConnection.Initialize()

                    ProgressWindow.PostStatus(StringTable.GetString(414), 0)
                    ' One CodePrintJob is shared by the solution explorer, the task list window
                    ' and every run, so its settings and members persist between commands.
                    objCodeProcessor = New CodePrintJob

                    objSolutionExplorer = New SolutionExplorerWindow With {.CodeProcessor = objCodeProcessor}

                End If

                ' The print and export branches drop this object after use, so the next run starts
                ' with a fresh one. The processor and the connection are always given the same
                ' instance.
                If objProjectItemMembers Is Nothing Then objProjectItemMembers = New clsProjectItemMembers

                objCodeProcessor.ProjectMembers = objProjectItemMembers
                objConnection.ProjectMembers = objProjectItemMembers

                ' Runs before the command mapping on every call, so IsExpanded and IsReadOnly
                ' reflect the stored registration data before any menu refresh or run.
                DoCheckRegistration()
                ' The three indices start at 0, 1 and 1 on every run.
                AddInGlobals.ActiveIndex = 0
                AddInGlobals.SecondIndex = 1
                AddInGlobals.ThirdIndex = AddInGlobals.SecondIndex

                AddInGlobals.ActiveSink.Reset()

                ' Maps the ID to a verb and a scope. For example, 1283 (PRINTPROJECT) gives PRINT
                ' and PROJECT. aAction has no initializer, so an ID matched by no case would keep
                ' 0, which is EXPORT. Every ID registered with this handler has its own case.
                Select Case CurrentCommandId

                    Case cmdArgument_PREVIEWSOLUTION
                        aAction = ACTIONS.PREVIEW
                        aItem = ACTION_ITEMS.SOLUTION

                    Case cmdArgument_PRINTSOLUTION
                        aAction = ACTIONS.PRINT
                        aItem = ACTION_ITEMS.SOLUTION

                    Case cmdArgument_EXPORTSOLUTION
                        aAction = ACTIONS.EXPORT
                        aItem = ACTION_ITEMS.SOLUTION

                    Case cmdArgument_PREVIEWSOLUTIONTASKLIST
                        aAction = ACTIONS.PREVIEW
                        aItem = ACTION_ITEMS.SOLUTION_TASK_LIST

                    Case cmdArgument_PRINTSOLUTIONTASKLIST
                        aAction = ACTIONS.PRINT
                        aItem = ACTION_ITEMS.SOLUTION_TASK_LIST

                    Case cmdArgument_EXPORTSOLUTIONTASKLIST
                        aAction = ACTIONS.EXPORT
                        aItem = ACTION_ITEMS.SOLUTION_TASK_LIST

                    Case cmdArgument_FORMATSOLUTION
                        aAction = ACTIONS.FORMAT
                        aItem = ACTION_ITEMS.SOLUTION

                    Case cmdArgument_PREVIEWPROJECT
                        aAction = ACTIONS.PREVIEW
                        aItem = ACTION_ITEMS.PROJECT

                    Case cmdArgument_PRINTPROJECT
                        aAction = ACTIONS.PRINT
                        aItem = ACTION_ITEMS.PROJECT

                    Case cmdArgument_EXPORTPROJECT
                        aAction = ACTIONS.EXPORT
                        aItem = ACTION_ITEMS.PROJECT

                    Case cmdArgument_FORMATPROJECT
                        aAction = ACTIONS.FORMAT
                        aItem = ACTION_ITEMS.PROJECT

                    Case cmdArgument_PREVIEWPROJECTTASKLIST
                        aAction = ACTIONS.PREVIEW
                        aItem = ACTION_ITEMS.PROJECT_TASK_LIST

                    Case cmdArgument_PRINTPROJECTTASKLIST
                        aAction = ACTIONS.PRINT
                        aItem = ACTION_ITEMS.PROJECT_TASK_LIST

                    Case cmdArgument_EXPORTPROJECTTASKLIST
                        aAction = ACTIONS.EXPORT
                        aItem = ACTION_ITEMS.PROJECT_TASK_LIST

                    Case cmdArgument_PREVIEWPROJECTITEM
                        aAction = ACTIONS.PREVIEW
                        aItem = ACTION_ITEMS.PROJECTITEM
                    Case cmdArgument_PRINTPROJECTITEM
                        aAction = ACTIONS.PRINT
                        aItem = ACTION_ITEMS.PROJECTITEM
                    Case cmdArgument_EXPORTPROJECTITEM
                        aAction = ACTIONS.EXPORT
                        aItem = ACTION_ITEMS.PROJECTITEM

                    Case cmdArgument_FORMATPROJECTITEM
                        aAction = ACTIONS.FORMAT
                        aItem = ACTION_ITEMS.PROJECTITEM

                    Case cmdArgument_PREVIEWPROJECTITEMTASKLIST
                        aAction = ACTIONS.PREVIEW
                        aItem = ACTION_ITEMS.PROJECTITEM_TASK_LIST

                    Case cmdArgument_PRINTPROJECTITEMTASKLIST
                        aAction = ACTIONS.PRINT
                        aItem = ACTION_ITEMS.PROJECTITEM_TASK_LIST

                    Case cmdArgument_EXPORTPROJECTITEMTASKLIST
                        aAction = ACTIONS.EXPORT
                        aItem = ACTION_ITEMS.PROJECTITEM_TASK_LIST

                    Case cmdArgument_PREVIEWNAMESPACE
                        aAction = ACTIONS.PREVIEW
                        aItem = ACTION_ITEMS.NAMESPACE

                    Case cmdArgument_PRINTNAMESPACE
                        aAction = ACTIONS.PRINT
                        aItem = ACTION_ITEMS.NAMESPACE

                    Case cmdArgument_EXPORTNAMESPACE
                        aAction = ACTIONS.EXPORT
                        aItem = ACTION_ITEMS.NAMESPACE

                    Case cmdArgument_PREVIEWCLASS
                        aAction = ACTIONS.PREVIEW
                        aItem = ACTION_ITEMS.CLASS

                    Case cmdArgument_PRINTCLASS
                        aAction = ACTIONS.PRINT
                        aItem = ACTION_ITEMS.CLASS

                    Case cmdArgument_EXPORTCLASS
                        aAction = ACTIONS.EXPORT
                        aItem = ACTION_ITEMS.CLASS

                    Case cmdArgument_PREVIEWPROCEDURE
                        aAction = ACTIONS.PREVIEW
                        aItem = ACTION_ITEMS.PROCEDURE

                    Case cmdArgument_PRINTPROCEDURE
                        aAction = ACTIONS.PRINT
                        aItem = ACTION_ITEMS.PROCEDURE

                    Case cmdArgument_EXPORTPROCEDURE
                        aAction = ACTIONS.EXPORT
                        aItem = ACTION_ITEMS.PROCEDURE

                    Case cmdArgument_PREVIEWSELECTION
                        aAction = ACTIONS.PREVIEW
                        aItem = ACTION_ITEMS.SELECTION

                    Case cmdArgument_PRINTSELECTION
                        aAction = ACTIONS.PRINT
                        aItem = ACTION_ITEMS.SELECTION

                    Case cmdArgument_EXPORTSELECTION
                        aAction = ACTIONS.EXPORT
                        aItem = ACTION_ITEMS.SELECTION

                    Case cmdArgument_PREVIEWSOLUTIONDETAILS
                        aAction = ACTIONS.PREVIEW
                        aItem = ACTION_ITEMS.SOLUTION_DETAILS

                    Case cmdArgument_PRINTSOLUTIONDETAILS
                        aAction = ACTIONS.PRINT
                        aItem = ACTION_ITEMS.SOLUTION_DETAILS

                    Case cmdArgument_EXPORTSOLUTIONDETAILS
                        aAction = ACTIONS.EXPORT
                        aItem = ACTION_ITEMS.SOLUTION_DETAILS

                    Case cmdArgument_PREVIEWPROJECTDETAILS
                        aAction = ACTIONS.PREVIEW
                        aItem = ACTION_ITEMS.PROJECT_DETAILS

                    Case cmdArgument_PRINTPROJECTDETAILS
                        aAction = ACTIONS.PRINT
                        aItem = ACTION_ITEMS.PROJECT_DETAILS

                    Case cmdArgument_EXPORTPROJECTDETAILS
                        aAction = ACTIONS.EXPORT
                        aItem = ACTION_ITEMS.PROJECT_DETAILS

                    ' The utility commands leave aItem at NONE, so SetItemKind later leaves the
                    ' print Mode unchanged for them.
                    Case cmdArgument_TASKLIST
                        aAction = ACTIONS.TASK_LIST

                    Case cmdArgument_CUSTOMSELECTION
                        aAction = ACTIONS.CUSTOM_SELECTION
                        ' Sets Mode directly, because CUSTOM_SELECTION as an action leaves aItem
                        ' at NONE and SetItemKind would not set it.
                        AddInGlobals.ActiveSink.PrintConfiguration.Mode = AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_ALL_PROJECTITEMS

                    Case cmdArgument_OPTIONS
                        aAction = ACTIONS.OPTIONS

                    Case cmdArgument_BUYNOW
                        aAction = ACTIONS.BUY_NOW

                    Case cmdArgument_REGISTER
                        aAction = ACTIONS.REGISTER

                    Case cmdArgument_HELP
                        aAction = ACTIONS.HELP

                    Case cmdArgument_ABOUT
                        aAction = ACTIONS.ABOUT

                End Select

                ' Slots 0 and 1 are read without checks because the handler refuses any argument
                ' call that lacks either one. projectItemPath joins them, so a folder "C:\work"
                ' and a file "App.sln" give "C:\work\App.sln".
                If isArgumentCall AndAlso hasArguments Then
                    Dim solutionFolder As String = String.Empty
                    Dim projectItemFileName = Arguments.Item(1)
                    Dim projectDirectory = Arguments.Item(0)
                    Dim projectItemPath = Path.Combine(projectDirectory, projectItemFileName)
                    If Arguments.ContainsKey(1) Then

                        ' Only export-solution replaces the open solution. It closes the current
                        ' one with SaveFirst set to True, then opens projectItemPath. Any failure
                        ' turns the action into ABORT, so no later branch runs on a half-opened
                        ' solution.
                        Select Case CurrentCommandId
                            Case cmdArgument_EXPORTSOLUTION
                                Try
                                    ProgressWindow.PostStatus(String.Format(StringTable.GetString(465)), 0)
                                    CType(AddInGlobals.HostDte.Solution, Solution2).Close(True)
                                    ProgressWindow.PostStatus(String.Format(StringTable.GetString(570), projectItemPath), 0)
                                    AddInGlobals.HostDte.Solution.Open(projectItemPath)
                                    ProgressWindow.PostStatus(String.Format(StringTable.GetString(609), projectItemPath), 0)
                                Catch ex As Exception
                                    ProgressWindow.PostStatus(String.Format(StringTable.GetString(660), projectItemPath), 0)
                                    aAction = ACTIONS.ABORT
                                End Try

                        End Select
                    End If

                    ' Read again because the export-solution step may have opened or closed a
                    ' solution.
                    SolutionHasBeenOpen = AddInGlobals.HostDte.Solution.IsOpen

                    ' Slot 2 is joined to the slot 0 folder and opened through ActiveSink; the
                    ' returned flag is kept only in a local variable.
                    If Arguments.ContainsKey(2) Then
                        Dim projectFullFileName = Path.Combine(projectDirectory, Arguments.Item(2))
                        ProgressWindow.PostStatus(String.Format(StringTable.GetString(753), projectFullFileName), 0)
                        Dim isOpened = AddInGlobals.ActiveSink.OpenProject(projectFullFileName)
                    End If

                    ' Slot 3 names a check-state file. The tree is reloaded first so the stored
                    ' check states have nodes to land on, and Mode is then set to all project
                    ' items. SetItemKind is skipped later for these calls, so this Mode is kept.
                    If Arguments.ContainsKey(3) Then
                        Dim projectItemFullFileName = Path.Combine(projectDirectory, Arguments.Item(3))
                        ProgressWindow.PostStatus(String.Format(StringTable.GetString(810), projectItemPath), 0)
                        objSolutionExplorer.ReloadSolution()
                        ProgressWindow.PostStatus(String.Format(StringTable.GetString(883), projectItemFullFileName), 0)
                        objSolutionExplorer.LoadCheckStates(projectItemFullFileName)
                        ProgressWindow.PostStatus(String.Format(StringTable.GetString(982), projectItemFullFileName), 0)
                        AddInGlobals.ActiveSink.PrintConfiguration.Mode = AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_ALL_PROJECTITEMS
                    End If

                End If

                ' Usage tracking and logging sit in their own Try with an empty Catch, so a
                ' failure there never stops the command itself.
                Try
                    Dim trackedProduct As String = StringTable.GetString(1047)
                    verificationStatusCode = Trim(AddInGlobals.ActiveSink.UserData.RegisteredTo)
                    licenseKey = Trim(AddInGlobals.ActiveSink.UserData.LicenseKey)
                    Dim user As WindowsIdentity = WindowsIdentity.GetCurrent()
                    Dim chunkAfterSlash As String = user.Name.Substring(user.Name.IndexOf(StringTable.GetString(1134)) + 1)
                    ' Enum.GetName turns aAction and aItem into their member names, so renaming an
                    ' enum member changes the tracked and logged text.
                    AppEntry.Track(trackedProduct, AddInGlobals.ProductName, AddInGlobals.VersionText, verificationStatusCode, licenseKey, System.Enum.GetName(GetType(ACTIONS), aAction),
                           System.Enum.GetName(GetType(ACTION_ITEMS), aItem), user.Name, AddInGlobals.LogFilePath)

                    AddInGlobals.Logger.WriteEntry(StringTable.GetString(229), StringTable.GetString(240), String.Format(StringTable.GetString(1137), System.Enum.GetName(GetType(ACTIONS), aAction), System.Enum.GetName(GetType(ACTION_ITEMS), aItem)))

                    ' UsageCount wraps to 0 once it passes 1000.
                    If AddInGlobals.ActiveSink.UserData.UsageCount > 1000 Then AddInGlobals.ActiveSink.UserData.UsageCount = 0
                Catch ex As Exception
                End Try

                ' Closed before dispatch so that dialogs and runs are not covered by the progress
                ' window.
                If ProgressWindow IsNot Nothing Then
                    ProgressWindow.Close()
                    ProgressWindow = Nothing
                End If

                ' This overrides Mode for every item except MODULE, CUSTOM_SELECTION and NONE.
                ' Commands without an item keep NONE, so the Mode set earlier survives for them,
                ' as does the scope of a check-state file given in the argument.
                If Not (isArgumentCall AndAlso hasArguments AndAlso Arguments.ContainsKey(3)) Then SetItemKind(aItem)

                Select Case aAction

                    Case ACTIONS.PRINT
                        ' A project-item task list prints without the solution tree. Every other
                        ' item needs an open solution: the tree is reloaded, the members object is
                        ' cleared and dropped, and the run uses the explorer. Setting the field to
                        ' Nothing does not affect the processor, which still holds its own
                        ' ProjectMembers reference during Run.
                        If aItem = ACTION_ITEMS.PROJECTITEM_TASK_LIST Then
                            objCodeProcessor.Run(AddInGlobals.ScanMode.IS_PRINTING, Nothing, "")
                        Else
                            If SolutionHasBeenOpen Then
                                objSolutionExplorer.ReloadSolution()
                                objProjectItemMembers.ElementsByLine.Clear()
                                objProjectItemMembers.SettProjectItemFileNameToBlank()
                                objProjectItemMembers = Nothing

                                objCodeProcessor.Run(AddInGlobals.ScanMode.IS_PRINTING, objSolutionExplorer, "")
                            Else
                                Dim result As MsgBoxResult = AddInGlobals.ShowMessage(String.Format(StringTable.GetString(1152)), vbExclamation)
                            End If
                        End If

                    Case ACTIONS.PREVIEW

                        ' All three task lists preview without the solution tree, passing Nothing
                        ' in place of objSolutionExplorer.
                        If aItem = ACTION_ITEMS.SOLUTION_TASK_LIST Or
                        aItem = ACTION_ITEMS.PROJECT_TASK_LIST Or
                        aItem = ACTION_ITEMS.PROJECTITEM_TASK_LIST Then
                            objCodeProcessor.Run(AddInGlobals.ScanMode.IS_PREVIEWING, Nothing, "")
                        Else
                            ' Unlike print and export, preview clears the members object but keeps
                            ' it for the next run.
                            objProjectItemMembers.ElementsByLine.Clear()
                            objProjectItemMembers.SettProjectItemFileNameToBlank()
                            If SolutionHasBeenOpen Then
                                objSolutionExplorer.ReloadSolution()
                                objCodeProcessor.Run(AddInGlobals.ScanMode.IS_PREVIEWING, objSolutionExplorer, "")
                            Else
                                AddInGlobals.ShowMessage(String.Format(StringTable.GetString(1152)), vbExclamation)
                            End If

                        End If

                    Case ACTIONS.EXPORT

                        ' Export checks Solution.IsOpen live instead of SolutionHasBeenOpen, and
                        ' reloads the tree only when it is not already loaded. The members object
                        ' is always set earlier in this method, so the calls on it here run. Slot
                        ' 5, when present, becomes the key passed to Run; otherwise the key is
                        ' empty.
                        If aItem = ACTION_ITEMS.PROJECTITEM_TASK_LIST Then
                            objCodeProcessor.Run(AddInGlobals.ScanMode.IS_EXPORTING, Nothing, "")
                        Else
                            Dim projectItemKey = ""
                            If AddInGlobals.HostDte.Solution.IsOpen Then
                                If Not objSolutionExplorer.IsLoaded Then objSolutionExplorer.ReloadSolution()
                                If objProjectItemMembers IsNot Nothing Then
                                    With objProjectItemMembers
                                        If .ElementsByLine IsNot Nothing Then .ElementsByLine.Clear()
                                    End With
                                End If
                                objProjectItemMembers.SettProjectItemFileNameToBlank()
                                objProjectItemMembers = Nothing

                                If Arguments.ContainsKey(5) Then projectItemKey = Arguments.Item(5)

                                objCodeProcessor.Run(AddInGlobals.ScanMode.IS_EXPORTING, objSolutionExplorer, projectItemKey)
                            Else
                                AddInGlobals.ShowMessage(String.Format(StringTable.GetString(1267)), vbExclamation)
                            End If
                        End If

                    Case ACTIONS.FORMAT
                        ' executionType is set only here, so the error text built in the Catch
                        ' names an execution type only for format runs.
                        executionType = StringTable.GetString(1411)

                        If SolutionHasBeenOpen Then
                            ' A new SmartFormatBuffer is made for each format run.
                            Dim objFormatting As New SmartFormatBuffer
                            objFormatting.Format()
                        Else
                            Dim result As MsgBoxResult = AddInGlobals.ShowMessage(String.Format(StringTable.GetString(1267)), vbExclamation)
                        End If

                    Case ACTIONS.CUSTOM_SELECTION
                        If SolutionHasBeenOpen Then
                            DoDisplayPrintPropertiesDialogBox(Me.package)
                        Else
                            Dim result As MsgBoxResult = AddInGlobals.ShowMessage(String.Format(StringTable.GetString(1267)), vbExclamation)
                        End If

                    Case ACTIONS.TASK_LIST
                        DoShowTaskList()

                    Case ACTIONS.OPTIONS
                        DoShowOptionsDialogBox()

                    Case ACTIONS.REGISTER
                        DoShowRegisterDialogBox()

                    Case ACTIONS.BUY_NOW
                        DoShowWebWindow()

                    Case ACTIONS.HELP
                        DisplayHelp()

                    Case ACTIONS.ABOUT
                        DoShowAboutDialogBox()

                    ' Reached when the export-solution step failed to close or open the solution;
                    ' nothing runs.
                    Case ACTIONS.ABORT

                End Select

            Catch ex As Exception
                ' Everything not caught inside is shown to the user here, including a
                ' FormatException from CheckLicense parsing a bad key.
                AddInGlobals.ShowMessage(ex, String.Format(StringTable.GetString(1434), executionType, logIndex))
            Finally
                ' Runs on success and failure alike, so every BeginSection at the top is matched
                ' by an EndSection.
                AddInGlobals.Logger.WriteEntry(StringTable.GetString(229), StringTable.GetString(240), StringTable.GetString(1453))
                AddInGlobals.Logger.EndSection()
            End Try

        End Sub

        ''' <summary>
        ''' Loads the translation language on first use, then sets the entry text from a
        ''' string-table key passed through Translate. Entries that differ only in verb share one
        ''' label per scope. For example, PREVIEWCLASS, PRINTCLASS and EXPORTCLASS all get the same
        ''' class label. It relies on CurrentCulture, which Execute_Command sets right after
        ''' ActiveHandler.
        ''' </summary>
        Private Sub SetCommandText(ByVal sender As OleMenuCommand)

            If Not AddInGlobals.ActiveHandler.Loaded Then
                ' The load result is discarded. Loaded is checked on each query, so a failed load
                ' is tried again the next time an entry is shown.
                Dim isLoaded As Boolean = AddInGlobals.ActiveHandler.LoadLanguage(AddInGlobals.CurrentCulture.UiLanguage, False)
            End If

            Select Case CUInt(sender.CommandID.ID)

                Case cmdArgument_PREVIEW
                    sender.Text = AddInGlobals.ActiveHandler.Translate(StringTable.GetString(1462))
                    Return

                Case cmdArgument_PRINT
                    sender.Text = AddInGlobals.ActiveHandler.Translate(StringTable.GetString(1477))
                    Return

                Case cmdArgument_EXPORT
                    sender.Text = AddInGlobals.ActiveHandler.Translate(StringTable.GetString(1488))
                    Return

                Case cmdArgument_FORMATTING
                    sender.Text = AddInGlobals.ActiveHandler.Translate(StringTable.GetString(1411))
                    Return

                Case cmdArgument_PREVIEWSOLUTION,
                    cmdArgument_PRINTSOLUTION,
                    cmdArgument_EXPORTSOLUTION,
                    cmdArgument_FORMATSOLUTION
                    sender.Text = AddInGlobals.ActiveHandler.Translate(StringTable.GetString(1501))
                    Return

                Case cmdArgument_PREVIEWSOLUTIONTASKLIST,
                    cmdArgument_PRINTSOLUTIONTASKLIST,
                    cmdArgument_EXPORTSOLUTIONTASKLIST
                    sender.Text = AddInGlobals.ActiveHandler.Translate(StringTable.GetString(1532))
                    Return

                Case cmdArgument_PREVIEWPROJECTTASKLIST,
                    cmdArgument_PRINTPROJECTTASKLIST,
                    cmdArgument_EXPORTPROJECTTASKLIST
                    sender.Text = AddInGlobals.ActiveHandler.Translate(StringTable.GetString(1565))
                    Return

                Case cmdArgument_PREVIEWPROJECTITEMTASKLIST,
                    cmdArgument_PRINTPROJECTITEMTASKLIST,
                    cmdArgument_EXPORTPROJECTITEMTASKLIST
                    sender.Text = AddInGlobals.ActiveHandler.Translate(StringTable.GetString(1610))
                    Return

                Case cmdArgument_PREVIEWPROJECT,
                    cmdArgument_PRINTPROJECT,
                    cmdArgument_EXPORTPROJECT,
                    cmdArgument_FORMATPROJECT
                    sender.Text = AddInGlobals.ActiveHandler.Translate(StringTable.GetString(1663))
                    Return

                Case cmdArgument_PREVIEWPROJECTITEM,
                    cmdArgument_PRINTPROJECTITEM,
                    cmdArgument_EXPORTPROJECTITEM,
                    cmdArgument_FORMATPROJECTITEM
                    sender.Text = AddInGlobals.ActiveHandler.Translate(StringTable.GetString(1692))
                    Return

                Case cmdArgument_PREVIEWNAMESPACE,
                    cmdArgument_PRINTNAMESPACE,
                    cmdArgument_EXPORTNAMESPACE
                    sender.Text = AddInGlobals.ActiveHandler.Translate(StringTable.GetString(1729))
                    Return

                Case cmdArgument_PREVIEWCLASS,
                    cmdArgument_PRINTCLASS,
                    cmdArgument_EXPORTCLASS
                    sender.Text = AddInGlobals.ActiveHandler.Translate(StringTable.GetString(1762))
                    Return

                Case cmdArgument_PREVIEWPROCEDURE,
                    cmdArgument_PRINTPROCEDURE,
                    cmdArgument_EXPORTPROCEDURE
                    sender.Text = AddInGlobals.ActiveHandler.Translate(StringTable.GetString(1787))
                    Return

                Case cmdArgument_PREVIEWSELECTION,
                    cmdArgument_PRINTSELECTION,
                    cmdArgument_EXPORTSELECTION
                    sender.Text = AddInGlobals.ActiveHandler.Translate(StringTable.GetString(1820))
                    Return

                Case cmdArgument_PREVIEWSOLUTIONDETAILS,
                    cmdArgument_PRINTSOLUTIONDETAILS,
                    cmdArgument_EXPORTSOLUTIONDETAILS
                    sender.Text = AddInGlobals.ActiveHandler.Translate(StringTable.GetString(1853))
                    Return

                Case cmdArgument_PREVIEWPROJECTDETAILS,
                    cmdArgument_PRINTPROJECTDETAILS,
                    cmdArgument_EXPORTPROJECTDETAILS
                    sender.Text = AddInGlobals.ActiveHandler.Translate(StringTable.GetString(1898))
                    Return

                Case cmdArgument_TASKLIST
                    sender.Text = AddInGlobals.ActiveHandler.Translate(StringTable.GetString(1941))
                    Return
                Case cmdArgument_CUSTOMSELECTION
                    sender.Text = AddInGlobals.ActiveHandler.Translate(StringTable.GetString(1958))
                    Return
                Case cmdArgument_OPTIONS
                    sender.Text = AddInGlobals.ActiveHandler.Translate(StringTable.GetString(1989))
                    Return
                Case cmdArgument_BUYNOW
                    sender.Text = AddInGlobals.ActiveHandler.Translate(StringTable.GetString(2004))
                    Return
                Case cmdArgument_REGISTER
                    sender.Text = AddInGlobals.ActiveHandler.Translate(StringTable.GetString(2017))
                    Return

                Case cmdArgument_HELP
                    sender.Text = AddInGlobals.ActiveHandler.Translate(StringTable.GetString(2034))
                    Return

                Case cmdArgument_ABOUT
                    sender.Text = AddInGlobals.ActiveHandler.Translate(StringTable.GetString(2043))
                    Return

            End Select

        End Sub

        ''' <summary>
        ''' Overload for WPF windows: passes the host HWnd straight to WindowInteropHelper.Owner,
        ''' making the IDE main window the owner.
        ''' </summary>
        Friend Shared Sub SetOwner(ByVal owner As Window)
            Dim hwnd = AddInGlobals.HostDte.MainWindow.HWnd
            Dim help = New WindowInteropHelper(owner)
            help.Owner = hwnd
        End Sub

        ''' <summary>
        ''' Detaches the window from its owner; any exception is ignored, so a window that cannot
        ''' take the change is left as it is.
        ''' </summary>
        Friend Shared Sub ResetOwner(ByVal owner As Window)
            Try
                Dim help As New WindowInteropHelper(owner)

                help.Owner = Nothing
            Catch ex As Exception
            End Try

        End Sub

        ''' <summary>
        ''' Modal, and owned by the IDE window. Any failure is shown as text and not passed on to
        ''' Execute_Command.
        ''' </summary>
        Private Sub DoShowAboutDialogBox()

            Try
                Dim objAbout As New AboutWindow
                SetOwner(objAbout)
                Dim result = objAbout.ShowDialog()

            Catch ex As Exception
                AddInGlobals.ShowMessage(ex.ToString, "")
            End Try

        End Sub

        ''' <summary>
        ''' Hands a string-table entry to Process.Start through a ProcessStartInfo and does not wait
        ''' for the process.
        ''' </summary>
        Private Sub DoShowWebWindow()
            System.Diagnostics.Process.Start(New ProcessStartInfo(StringTable.GetString(2054)))
        End Sub

        ''' <summary>
        ''' A minimized explorer window is only restored. Otherwise it is loaded if needed,
        ''' activated and switched to its explorer tab. In both cases the IDE window then becomes
        ''' its owner.
        ''' </summary>
        Private Sub DoDisplayPrintPropertiesDialogBox(ByVal pkg As AsyncPackage)

            If objSolutionExplorer.WindowState = WindowState.Minimized Then
                objSolutionExplorer.WindowState = WindowState.Normal
            Else

                If Not objSolutionExplorer.IsLoaded Then objSolutionExplorer.ReloadSolution()

                objSolutionExplorer.ActivateWindow()

                objSolutionExplorer.ShowExplorerTab()

            End If

            SetOwner(objSolutionExplorer)

        End Sub

        Private Sub DisplayHelp()

            ' The same help file name is looked for under the install folder, or under the source
            ' folder while a debugger is attached.
            Dim helpPath = Path.Combine(AddInGlobals.InstallFolder(), StringTable.GetString(2163))
            If IsDebuggerAttached() Then helpPath = Path.Combine(AddInGlobals.SourceFolder(), StringTable.GetString(2163))

            Dim oHelp = System.Diagnostics.Process.Start(helpPath)

        End Sub

        ''' <summary>
        ''' Before the modal dialog opens, the current settings are saved to a temporary file made
        ''' from the assembly name. Confirming saves the new settings and sets IsMarked. Any other
        ''' close restores the settings file from that snapshot through AttributeTracker, undoing
        ''' changes the dialog may have applied while it was open. The Logger section is ended in
        ''' Finally whatever happens.
        ''' </summary>
        Private Sub DoShowOptionsDialogBox()
            Dim ClassName As String = ""
            Dim objOptDlgBox As PrintOptionsWindow = Nothing

            Try
                AddInGlobals.Logger.BeginSection(StringTable.GetString(229), StringTable.GetString(2204), "")

                Dim strPreviewReportFileName = ""

                objOptDlgBox = New PrintOptionsWindow

                SetOwner(objOptDlgBox)

                ' The snapshot path is the temp folder joined with the assembly name and a
                ' string-table suffix, so each run reuses the same file.
                strPreviewReportFileName = Path.Combine(Path.GetTempPath, My.Application.Info.AssemblyName & StringTable.GetString(2231))

                AddInGlobals.ActiveSink.SaveSettings(StringTable.GetString(2240), strPreviewReportFileName, True)

                objOptDlgBox.ShowDialog()

                AddInGlobals.Logger.WriteEntry(StringTable.GetString(229), StringTable.GetString(2204), StringTable.GetString(2343))

                If objOptDlgBox.DialogResult.HasValue And objOptDlgBox.DialogResult.Value Then

                    AddInGlobals.Logger.WriteEntry(StringTable.GetString(229), StringTable.GetString(2204), StringTable.GetString(2386))

                    AddInGlobals.ActiveSink.SaveSettings(StringTable.GetString(2485), "", True)

                    AddInGlobals.Logger.WriteEntry(StringTable.GetString(229), StringTable.GetString(2204), StringTable.GetString(2586))
                    AddInGlobals.IsMarked = True

                Else

                    Dim tracker As New AttributeTracker
                    AddInGlobals.Logger.WriteEntry(StringTable.GetString(229), StringTable.GetString(2204), StringTable.GetString(2619))
                    Dim restored = tracker.Restore(strPreviewReportFileName, AddInGlobals.SettingsFile())
                    AddInGlobals.Logger.WriteEntry(StringTable.GetString(229), StringTable.GetString(2204), StringTable.GetString(2586))

                End If
                objOptDlgBox = Nothing

            Catch ex As Exception
                AddInGlobals.ShowMessage(ex, ClassName)
            Finally
                AddInGlobals.Logger.EndSection()
                objOptDlgBox = Nothing
            End Try

        End Sub

        Private Sub DoShowTaskList()

            ' Each call opens a new modeless task list window; objTaskListWindow keeps only the newest
            ' one.
            Dim objTasklist = New TaskListWindow
            objTaskListWindow = objTasklist
            SetOwner(objTasklist)

            ' The window gets the shared CodePrintJob, so its task list reflects the same
            ' processor state as the print runs.
            objTasklist.CodeProcessor = objCodeProcessor

            objTasklist.Show()
        End Sub

        Private Sub DoShowRegisterDialogBox()

            Dim objRegistration = New RegistrationWindow
            SetOwner(objRegistration)

            ' Modal; the dialog result is not used here.
            Dim result = objRegistration.ShowDialog()

        End Sub

        ''' <summary>
        ''' Turns the target item into the print Mode. MODULE and CUSTOM_SELECTION have an empty
        ''' case, and NONE has no case, so all three leave Mode as it was. For example, PROCEDURE
        ''' gives TREEVIEW_DOUBLE_PROJECTS_PROCEDURE.
        ''' </summary>
        Private Sub SetItemKind(ByVal aItem As ACTION_ITEMS)
            Select Case aItem
                Case ACTION_ITEMS.SOLUTION
                    AddInGlobals.ActiveSink.PrintConfiguration.Mode = AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_SOLUTION
                Case ACTION_ITEMS.SOLUTION_TASK_LIST
                    AddInGlobals.ActiveSink.PrintConfiguration.Mode = AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_SOLUTION_TASK_LIST
                Case ACTION_ITEMS.SELECTION
                    AddInGlobals.ActiveSink.PrintConfiguration.Mode = AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_SELECTION
                Case ACTION_ITEMS.PROJECT
                    AddInGlobals.ActiveSink.PrintConfiguration.Mode = AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_PROJECT
                Case ACTION_ITEMS.PROJECT_TASK_LIST
                    AddInGlobals.ActiveSink.PrintConfiguration.Mode = AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_PROJECT_TASK_LIST
                Case ACTION_ITEMS.PROJECTITEM
                    AddInGlobals.ActiveSink.PrintConfiguration.Mode = AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_PROJECTITEM
                Case ACTION_ITEMS.PROJECTITEM_TASK_LIST
                    AddInGlobals.ActiveSink.PrintConfiguration.Mode = AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_PROJECTITEM_TASK_LIST
                Case ACTION_ITEMS.NAMESPACE
                    AddInGlobals.ActiveSink.PrintConfiguration.Mode = AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_NAMESPACE
                Case ACTION_ITEMS.CLASS
                    AddInGlobals.ActiveSink.PrintConfiguration.Mode = AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_CLASS
                Case ACTION_ITEMS.PROCEDURE
                    AddInGlobals.ActiveSink.PrintConfiguration.Mode = AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_PROCEDURE
                Case ACTION_ITEMS.SOLUTION_DETAILS
                    AddInGlobals.ActiveSink.PrintConfiguration.Mode = AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_SOLUTION_DETAILS
                Case ACTION_ITEMS.PROJECT_DETAILS
                    AddInGlobals.ActiveSink.PrintConfiguration.Mode = AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_PROJECT_DETAILS
                Case ACTION_ITEMS.MODULE, ACTION_ITEMS.CUSTOM_SELECTION
            End Select

        End Sub

        ''' <summary>
        ''' Creates a LicenseEvents just for this call and lets GetRegistrationLevel run. Its events
        ''' reach the Set* handlers only while the WithEvents field holds it, because setting the
        ''' field to Nothing unhooks them.
        ''' </summary>
        Private Sub DoCheckRegistration(ByVal sVerificationStatusCode As String, ByVal sLicenseKey As String)

            CheckRegistration = New LicenseEvents

            CheckRegistration.GetRegistrationLevel(sVerificationStatusCode, sLicenseKey)
            CheckRegistration = Nothing
        End Sub

        ''' <summary>
        ''' Reads the stored registration name and key. A blank name skips the check and leaves
        ''' IsExpanded unchanged. Results of OK and EXPIRED both set IsExpanded from the version
        ''' range test; any other result leaves it as it was.
        ''' </summary>
        Private Sub DoCheckRegistration()
            Dim sVerificationStatusCode = ""
            Dim sLicenseKey = ""
            sVerificationStatusCode = Trim(AddInGlobals.ActiveSink.UserData.RegisteredTo)
            sLicenseKey = Trim(AddInGlobals.ActiveSink.UserData.LicenseKey)

            If sVerificationStatusCode <> "" Then
                Select Case CheckLicense(sVerificationStatusCode, sLicenseKey)

                    Case AddInGlobals.PrintCommand.bLICENSE_IS_OK
                        AddInGlobals.IsExpanded = VerificationStatusCode_Expired

                    Case AddInGlobals.PrintCommand.bLICENSE_EXPIRED
                        AddInGlobals.IsExpanded = VerificationStatusCode_Expired

                End Select
            End If

        End Sub

        ''' <summary>
        ''' True only when AddInGlobals.VisualStudioVersion is from 14 through 17 inclusive. For
        ''' example, 17 gives True and 18 gives False.
        ''' </summary>
        Private ReadOnly Property VerificationStatusCode_Expired() As Boolean
            Get
                Dim VersionNumberThatCheckHasExpired = AddInGlobals.VisualStudioVersion()

                Return (VersionNumberThatCheckHasExpired >= 14) And (VersionNumberThatCheckHasExpired <= 17)

            End Get
        End Property

        ''' <summary>
        ''' Resets CheckState and licenseKey, then runs the registration check so its events refill
        ''' them. Next, each entry of AddInGlobals.LicenseKeys goes through Placeholder.Decode and
        ''' is compared, ignoring case, with both the key and the registered name; the first match
        ''' sets IsReadOnly. Last, the key from the event must have five dash-separated parts with a
        ''' four-character third part. The first two characters of that part, read as hex, must be
        ''' at least the app's major version. For example, "12" is 18, which passes an app major of
        ''' 17.
        ''' </summary>
        Private Function CheckLicense(ByVal sVerificationStatusCode As String, ByVal sLicenseKey As String) As AddInGlobals.PrintCommand

            CheckState = AddInGlobals.PrintCommand.bLICENSE_CHECK_NOT_EXECUTED
            licenseKey = ""
            DoCheckRegistration(sVerificationStatusCode, sLicenseKey)

            Dim licenseKeysEnumeration As String() = AddInGlobals.LicenseKeys()

            Dim count As Integer
            For count = 0 To licenseKeysEnumeration.Length - 1
                Dim originalLicenseKey = Placeholder.Decode(licenseKeysEnumeration(count)).ToLower()
                If originalLicenseKey = sLicenseKey.ToLower() Or originalLicenseKey = sVerificationStatusCode.ToLower() Then
                    AddInGlobals.IsReadOnly = True
                    Exit For
                End If
            Next

            ' Nothing means the event supplied no key. An empty string goes on, splits into one
            ' part and is reported as corrupted.
            If licenseKey Is Nothing Then
                Return AddInGlobals.PrintCommand.bLICENSE_CHECK_NOT_EXECUTED
            End If

            Dim LicenseParts = licenseKey.Split(New Char() {"-"c})
            If LicenseParts.Length <> 5 Then Return AddInGlobals.PrintCommand.bLICENSE_IS_CORRUPTED

            Dim ProductVersion = LicenseParts(2)
            If ProductVersion.Length <> 4 Then
                Return AddInGlobals.PrintCommand.bLICENSE_IS_CORRUPTED
            End If

            ' Integer.Parse throws FormatException if those two characters are not hex digits; the
            ' exception leaves through DoCheckRegistration to the Catch in Execute_Command.
            Dim ProductMajorVersion = Integer.Parse(ProductVersion.Substring(0, 2), NumberStyles.HexNumber)

            If My.Application.Info.Version.Major <= ProductMajorVersion Then
                Return CheckState
            End If

            Return AddInGlobals.PrintCommand.bLICENSE_IS_CORRUPTED

        End Function

        ''' <summary>
        ''' Event handlers for CheckRegistration: each one copies the raised value into the field
        ''' that CheckLicense reads back after the check.
        ''' </summary>
        Private Sub SetLicenseKey(ByVal value As String) Handles CheckRegistration.KeyChanged
            licenseKey = value
        End Sub

        Private Sub SetCheckState(ByVal value As AddInGlobals.PrintCommand) Handles CheckRegistration.ProductCodeChanged
            CheckState = value
        End Sub

        Private Sub SetLicensee(ByVal value As String) Handles CheckRegistration.UserChanged
            verificationStatusCode = value
        End Sub

        Private Sub SetLicenseFactor(ByVal value As Short) Handles CheckRegistration.VersionChanged
            myfactor = value
        End Sub

        ''' <summary>
        ''' Only records that Dispose ran; no resources are released here.
        ''' </summary>
        Private Sub Dispose(ByVal disposing As Boolean)
            If Not blnDisposed Then
            End If

            blnDisposed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Me.Dispose(True)
        End Sub

        ''' <summary>
        ''' Every line goes to Logger, and is also appended to argumentLogPath when a path is set. The file
        ''' is opened and closed for each line, so it is complete after every write and not held
        ''' open between calls. Write errors are swallowed so logging never stops a command.
        ''' </summary>
        Friend Shared Sub WriteToArgumentLog(ByVal sendbuf As String)
            Dim outfile As StreamWriter = Nothing

            Try
                AddInGlobals.Logger.WriteMessage(sendbuf)
                If Not argumentLogPath = "" Then
                    ' Append mode creates the file when it is missing and starts writing at its
                    ' end. A folder that does not exist throws, and that exception is swallowed
                    ' below.
                    tlogFile = New FileStream(argumentLogPath, FileMode.Append, FileAccess.Write)

                    outfile = New StreamWriter(tlogFile)
                    Dim MoveToNewLineAtEndOfFile = outfile.BaseStream.Seek(0, SeekOrigin.End)

                    ' Each line is formatted through a string-table pattern with the current time
                    ' and the text.
                    outfile.WriteLine(String.Format(StringTable.GetString(121), Now.ToString(), sendbuf))
                    outfile.Flush()
                    outfile.Close()
                End If

            Catch ex As Exception
                Return
            Finally
                ' Closing again in Finally covers a failure during WriteLine. A second Close after
                ' the normal one has no effect.
                If Not outfile Is Nothing Then outfile.Close()
            End Try

        End Sub

        ''' <summary>
        ''' Strips three string-table substrings from the argument text, trims it and splits it into
        ''' tokens. The tokens are then read as key and value pairs: i takes 0, 2, 4 and so on, so
        ''' "k1 v1 k2 v2" is read as two pairs. Six known keys map to slots 1, 4, 2, 0, 3 and 5, and
        ''' unknown keys are skipped. With an odd token count, the last key has no value and the
        ''' read past the end throws. A repeated key makes Add throw as well; the handler's Catch
        ''' reports both cases.
        ''' </summary>
        Private Sub LoadKvPairs(ByVal sValue As String)

            Dim argumentText = sValue.Replace(StringTable.GetString(138), "").Replace(StringTable.GetString(143), "").Replace(StringTable.GetString(148), "").Trim()

            Dim tokens = (New Tokenizer).Tokenize(argumentText)

            Dim i As Integer = 0

            For i = 0 To tokens.Count - 1 Step 2
                Dim key = tokens(i).Trim()
                Dim value = tokens(i + 1).Trim()
                Select Case key

                    Case StringTable.GetString(153)
                        Arguments.Add(1, value)
                    Case StringTable.GetString(164)
                        Arguments.Add(4, value)
                    Case StringTable.GetString(173)
                        Arguments.Add(2, value)
                    Case StringTable.GetString(190)
                        Arguments.Add(0, value)
                    Case StringTable.GetString(201)
                        Arguments.Add(3, value)
                    Case StringTable.GetString(214)
                        Arguments.Add(5, value)

                End Select
            Next

        End Sub

        ''' <summary>
        ''' Severity levels ordered from Trace at 0 to Fatal at 5, so a higher value means more
        ''' severe.
        ''' </summary>
        Friend Enum LogLevel As Integer
            Trace = 0
            Debug = 1
            Information = 2
            Warning = 3
            [Error] = 4
            Fatal = 5
        End Enum

        ''' <summary>
        ''' The verb Execute_Command dispatches on. ABORT is set only when the export-solution
        ''' argument step fails, and its branch does nothing.
        ''' </summary>
        Private Enum ACTIONS As Integer
            EXPORT = 0
            PREVIEW = 1
            PRINT = 2
            FORMAT = 3
            ABOUT = 4
            OPTIONS = 5
            BUY_NOW = 6
            TASK_LIST = 7
            CUSTOM_SELECTION = 8
            REGISTER = 9
            HELP = 10
            ABORT = 11
        End Enum

        ''' <summary>
        ''' The scope a verb applies to; SetItemKind turns it into the print Mode. NONE is the
        ''' starting value and stays for the utility commands, so their Mode is left alone.
        ''' </summary>
        Private Enum ACTION_ITEMS As Integer
            [CLASS] = 0
            [MODULE] = 1
            CUSTOM_SELECTION = 2
            [NAMESPACE] = 3
            PROCEDURE = 4
            PROJECT = 5
            PROJECT_TASK_LIST = 6
            PROJECT_DETAILS = 7
            PROJECTITEM = 8
            PROJECTITEM_TASK_LIST = 9
            SELECTION = 10
            SOLUTION = 11
            SOLUTION_TASK_LIST = 12
            SOLUTION_DETAILS = 13
            NONE = 14
        End Enum

    End Class
End Namespace
