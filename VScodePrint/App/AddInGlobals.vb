Imports System.Globalization
Imports System.IO
Imports Microsoft.VisualStudio.Shell.Interop

Namespace App
    ''' <summary>
    ''' The extension's shared state: the host, the settings, the translator, the logger and the
    ''' flags that the commands and windows share, with the helpers they call. No field holds a
    ''' WPF type, so the module loads without WPF.
    ''' </summary>
    Friend Module AddInGlobals

        ''' <summary>
        ''' Separates the parts of a stored window position.
        ''' </summary>
        Friend Const FS_DELIM As String = "|"

#Region " Host and shared objects "
        Friend HostDte As EnvDTE80.DTE2
        Friend TaskList As IVsTaskList
        Friend ActiveSink As PrintOptions
        Friend ActiveHandler As ResourceDocuments
        Friend CurrentCulture As VScodePrint.clsCulture
        Friend Logger As New TraceConfig
        Friend ActiveFontStyle As New FontStyleFlags
        Friend ActiveProject As String = ""
        Friend ActiveProjectItem As EnvDTE.ProjectItem
        Friend ReadOnly InvariantCulture As CultureInfo = CultureInfo.InvariantCulture
        Private mSupportedFileType As VScodePrint.clsSupportedFileType

        ''' <summary>
        ''' The extension-to-language map, loaded from the data file on first use.
        ''' </summary>
        Friend ReadOnly Property SupportedFileType() As VScodePrint.clsSupportedFileType
            Get
                If mSupportedFileType Is Nothing Then
                    mSupportedFileType = New VScodePrint.clsSupportedFileType
                    mSupportedFileType.LoadSupportedTypes()
                End If
                Return mSupportedFileType
            End Get
        End Property
#End Region

#Region " Flags "
        ''' <summary>
        ''' True while a valid licence unlocks print and export.
        ''' </summary>
        Friend IsExpanded As Boolean = False
        ''' <summary>
        ''' True when the name or code matched an entry of the built-in key list.
        ''' </summary>
        Friend IsReadOnly As Boolean = False
        ''' <summary>
        ''' True once the shared objects are built; while False each command builds them again.
        ''' </summary>
        Friend IsFinished As Boolean = False
        Friend IsMarked As Boolean = False
        Friend IsPreviewing As Boolean = False
        Friend IsPrinting As Boolean = False
        Friend IsSuspended As Boolean = False
        Friend IsPreviewReady As Boolean = False
        ''' <summary>
        ''' True once an error report was sent in this session.
        ''' </summary>
        Friend IsErrorReported As Boolean = False
        Friend ActiveIndex As Integer
        Friend SecondIndex As Integer
        Friend ThirdIndex As Integer
        Friend ProductName As String = ""
        Friend VersionText As String = ""
        ''' <summary>
        ''' The path of the current log file.
        ''' </summary>
        Friend LogFilePath As String = ""
#End Region

#Region " Host version and licence "
        ''' <summary>
        ''' The major version of the Visual Studio host, 0 when there is none.
        ''' </summary>
        Friend Function VisualStudioVersion() As Integer
            Try
                If HostDte Is Nothing Then Return 0
                Return CInt(Split(HostDte.Version, ".")(0))
            Catch ex As Exception
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' The built-in key list, each entry encoded for Placeholder.Decode. It holds no entry.
        ''' </summary>
        Friend Function LicenseKeys() As String()
            Return New String() {}
        End Function
#End Region

#Region " Folders and files "
        ''' <summary>
        ''' The folder the extension is installed in.
        ''' </summary>
        Friend Function InstallFolder() As String
            ' CodeBase names the original file even where the assembly runs from a shadow copy.
            Return Path.GetDirectoryName(New Uri(GetType(AddInGlobals).Assembly.CodeBase).LocalPath)
        End Function

        ''' <summary>
        ''' The folder of the data files that ship with the extension.
        ''' </summary>
        Friend Function GetDataFolder() As String
            Return InstallFolder()
        End Function

        ''' <summary>
        ''' The project folder when running from its build output (bin\Debug\net48).
        ''' </summary>
        Friend Function SourceFolder() As String
            Return Path.GetFullPath(Path.Combine(InstallFolder(), "..", "..", ".."))
        End Function

        ''' <summary>
        ''' The user's settings file, in the product folder under the application data folder.
        ''' </summary>
        Friend Function SettingsFile() As String
            Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "VScodePrint")
            If Not Directory.Exists(folder) Then Directory.CreateDirectory(folder)
            Return Path.Combine(folder, "VScodePrint.Settings.xml")
        End Function

        ''' <summary>
        ''' The default settings that ship with the extension.
        ''' </summary>
        Friend Function DefaultOptionFile() As String
            Return Path.Combine(InstallFolder(), "VScodePrint.DefaultOptions.xml")
        End Function

        ''' <summary>
        ''' Gives fileName when such a file or folder exists, else fallback.
        ''' </summary>
        Friend Function ExistingPathOrFallback(ByVal fileName As String, ByVal fallback As String) As String
            If File.Exists(fileName) OrElse Directory.Exists(fileName) Then Return fileName
            Return fallback
        End Function
#End Region

#Region " Solution helpers "
        ''' <summary>
        ''' Every project item of the open solution, keyed by its full path.
        ''' </summary>
        Friend Function GetProjectItems() As Collection
            Dim items As New Collection
            If HostDte Is Nothing OrElse HostDte.Solution Is Nothing Then Return items
            For Each project As EnvDTE.Project In HostDte.Solution.Projects
                AddProjectItems(project.ProjectItems, items)
            Next
            Return items
        End Function

        Private Sub AddProjectItems(ByVal projectItems As EnvDTE.ProjectItems, ByVal items As Collection)
            If projectItems Is Nothing Then Exit Sub
            For Each item As EnvDTE.ProjectItem In projectItems
                Dim fullPath As String = GetFullPath(item)
                If fullPath <> "" AndAlso Not items.Contains(fullPath) Then items.Add(item, fullPath)
                AddProjectItems(item.ProjectItems, items)
                ' A solution folder holds its projects as sub-projects.
                If item.SubProject IsNot Nothing Then AddProjectItems(item.SubProject.ProjectItems, items)
            Next
        End Sub

        Friend Function GetFullPath(ByVal item As EnvDTE.ProjectItem) As String
            Try
                Return item.FileNames(1)
            Catch ex As Exception
                Return ""
            End Try
        End Function

        Friend Function GetContainingProject(ByVal item As EnvDTE.ProjectItem) As EnvDTE.Project
            If item Is Nothing Then Return Nothing
            Return item.ContainingProject
        End Function

        Friend Function HasProperty(ByVal project As EnvDTE.Project, ByVal propertyName As String) As Boolean
            Try
                Return project.Properties.Item(propertyName) IsNot Nothing
            Catch ex As Exception
                Return False
            End Try
        End Function

        Friend Function HasCodeModel(ByVal item As EnvDTE.ProjectItem) As Boolean
            Try
                Return item IsNot Nothing AndAlso item.FileCodeModel IsNot Nothing
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Opens the item in a code window; alreadyOpen tells whether it was open before.
        ''' </summary>
        Friend Function OpenProjectItemWindow(ByVal item As EnvDTE.ProjectItem, ByRef alreadyOpen As Boolean) As EnvDTE.Window
            alreadyOpen = item.IsOpen(EnvDTE.Constants.vsViewKindCode)
            Return item.Open(EnvDTE.Constants.vsViewKindCode)
        End Function

        ''' <summary>
        ''' The text of one line; a length of -1 keeps the whole line.
        ''' </summary>
        Friend Function GetLineText(ByVal point As EnvDTE.EditPoint, ByVal line As Integer, ByVal length As Integer) As String
            Dim text As String = point.GetLines(line, line + 1)
            If length >= 0 AndAlso text.Length > length Then text = text.Substring(0, length)
            Return text
        End Function

        Friend Function StripText(ByVal text As String, ByVal part As String) As String
            Return text.Replace(part, "")
        End Function
#End Region

#Region " User interface "
        ''' <summary>
        ''' Lets pending window messages run, so the UI repaints during long work.
        ''' </summary>
        Friend Sub RefreshUi()
            System.Windows.Forms.Application.DoEvents()
        End Sub

        ''' <summary>
        ''' Makes sure the translator holds the documents of the UI language before texts are
        ''' translated.
        ''' </summary>
        Friend Sub SetIniTranslationKeys()
            If ActiveHandler Is Nothing Then ActiveHandler = New ResourceDocuments
            If Not ActiveHandler.Loaded Then
                ActiveHandler.LoadLanguage(If(CurrentCulture Is Nothing, "", CurrentCulture.UiLanguage), False)
            End If
        End Sub
#End Region

#Region " Messages and errors "
        ''' <summary>
        ''' Writes a message and its detail to the log.
        ''' </summary>
        Friend Sub WriteLog(Optional ByVal message As String = "", Optional ByVal detail As String = "")
            If message <> "" OrElse detail <> "" Then Logger.WriteMessage(Trim(message & " " & detail))
        End Sub

        Friend Function ShowMessage(ByVal text As String, ByVal caption As String, Optional ByVal style As MsgBoxStyle = MsgBoxStyle.OkOnly) As MsgBoxResult
            If caption = "" Then caption = ProductName
            Return MsgBox(text, style, caption)
        End Function

        Friend Function ShowMessage(ByVal text As String, ByVal style As MsgBoxStyle) As MsgBoxResult
            Return ShowMessage(text, "", style)
        End Function

        ''' <summary>
        ''' Logs the error and shows it with the place it came from.
        ''' </summary>
        Friend Sub ShowMessage(ByVal ex As Exception, ByVal source As String)
            HandleExceptionSilently(ex, source)
            ShowMessage(source & vbCrLf & ex.Message, "", MsgBoxStyle.Critical Or MsgBoxStyle.MsgBoxSetForeground)
        End Sub

        ''' <summary>
        ''' Logs the error without showing it.
        ''' </summary>
        Friend Sub HandleExceptionSilently(ByVal ex As Exception, ByVal source As String)
            Logger.WriteEntry(source, ex.GetType().Name, ex.ToString())
        End Sub

        ''' <summary>
        ''' Logs the error and offers to report it by mail, once per session; after a report was
        ''' sent the error is shown in a message box.
        ''' </summary>
        Friend Sub MsgBoxMail(ByVal ex As Exception, ByVal source As String)
            If IsErrorReported Then
                ShowMessage(ex, source)
            Else
                HandleExceptionSilently(ex, source)
                Dim reportWindow As New VScodePrint.ErrorReportWindow
                reportWindow.ShowError(ex, source)
            End If
        End Sub
#End Region

#Region " Types "
        ''' <summary>
        ''' Licence levels and check results.
        ''' </summary>
        Friend Enum PrintCommand As Integer
            eNone = 0
            eTryway = 1
            Registered = 2
            Unregistered = 3
            UpgradeRequired = 4
            bLICENSE_CHECK_NOT_EXECUTED = 10
            bLICENSE_IS_OK = 11
            bLICENSE_EXPIRED = 12
            bLICENSE_IS_CORRUPTED = 13
            Upgrade8888 = 8888
            Upgrade8889 = 8889
            Upgrade8890 = 8890
            Upgrade8891 = 8891
            Upgrade8892 = 8892
            Upgrade8893 = 8893
            Upgrade8896 = 8896
            Upgrade8897 = 8897
            Upgrade9010 = 9010
            Upgrade9011 = 9011
            Upgrade9012 = 9012
            Upgrade9013 = 9013
            Upgrade9015 = 9015
            Upgrade9016 = 9016
        End Enum

        Friend Enum ScanMode As Integer
            IS_PREVIEWING = 0
            IS_PRINTING = 1
            IS_EXPORTING = 2
        End Enum

        ''' <summary>
        ''' The scope of a run.
        ''' </summary>
        Friend Enum ItemKind As Integer
            TREEVIEW_DOUBLE_PROJECTS_SOLUTION = 0
            TREEVIEW_DOUBLE_PROJECTS_SOLUTION_TASK_LIST
            TREEVIEW_DOUBLE_PROJECTS_SOLUTION_DETAILS
            TREEVIEW_DOUBLE_PROJECTS_PROJECT
            TREEVIEW_DOUBLE_PROJECTS_PROJECT_TASK_LIST
            TREEVIEW_DOUBLE_PROJECTS_PROJECT_DETAILS
            TREEVIEW_DOUBLE_PROJECTS_PROJECTITEM
            TREEVIEW_DOUBLE_PROJECTS_PROJECTITEM_TASK_LIST
            TREEVIEW_DOUBLE_PROJECTS_NAMESPACE
            TREEVIEW_DOUBLE_PROJECTS_CLASS
            TREEVIEW_DOUBLE_PROJECTS_PROCEDURE
            TREEVIEW_DOUBLE_PROJECTS_SELECTION
            TREEVIEW_DOUBLE_PROJECTS_ALL_PROJECTITEMS
            TestPrinter
            PreviewPrinter
        End Enum

        Friend Enum SourceLanguage As Integer
            UNKNOWN = 0
            BASIC
            CSHARP
            Cpp
            CSS
            FSHARP
            Html
            JAVASCRIPT
            SQL
            TEXT
            Xaml
            XML
        End Enum

        ''' <summary>
        ''' Translation groups of the UI texts.
        ''' </summary>
        Friend Enum CommandCode As Integer
            DocumentIdentifier = 0
            OptionsDialog
            SHBmp
            ThisAllowed
            eCaption
            eMessage
            InvalidEmail
        End Enum

        ''' <summary>
        ''' Where the index is printed.
        ''' </summary>
        Friend Enum SideKind As Integer
            fxProjectItem = 0
            fxProject
            fxSolution
            fxOutput
        End Enum

        ''' <summary>
        ''' When line numbers start again at 1.
        ''' </summary>
        Friend Enum StyleKind As Integer
            Never = 0
            StartOfProcedure
            StartOfProjectItem
        End Enum

        ''' <summary>
        ''' Alignment of the bitmaps.
        ''' </summary>
        Friend Enum CodeKind As Integer
            Left = 0
            Center
            Right
        End Enum

        ''' <summary>
        ''' Page orientation.
        ''' </summary>
        Friend Enum EnabledKind As Integer
            Portrait = 0
            Landscape
        End Enum

        Friend Enum AlignmentKind As Integer
            LeftToRight = 0
        End Enum

        ''' <summary>
        ''' Block divider kinds, as BelveNex.PrintPreview's S1RenderDivider NONE, NEW_PAGE and LINE.
        ''' </summary>
        Friend Enum SortOrder As Integer
            dlsNone = 0
            dlsPageBreak
            dlsDrawLine
        End Enum

        ''' <summary>
        ''' Where the task list is printed.
        ''' </summary>
        Friend Enum BorderStyle2 As Integer
            None = 0
        End Enum

        ''' <summary>
        ''' Sort order of the task list.
        ''' </summary>
        Friend Enum AnchorMode As Integer
            None = 0
        End Enum

        Friend Enum ScopeKind As Integer
            None = 0
        End Enum

        ''' <summary>
        ''' One code element of a project item: StartPointLine is its start line (the list key) and
        ''' EndPointLine its end line.
        ''' </summary>
        Friend Structure CodeElementInfo
            Friend ElementText As String
            Friend StartPointLine As Integer
            Friend EndPointLine As Integer
            Friend StartLine As Integer
            Friend EndLine As Integer
            Friend ElementKind As EnvDTE.vsCMElement
            Friend CodeElement As Object
        End Structure

        Friend Class BufferState
            Friend BufferFont As PrintState.FontWeight
            Friend BufferDirection As AlignmentKind
            Friend IsOpen As Boolean
            Friend IsDirty As Boolean
        End Class

        ''' <summary>
        ''' One source line with its colour runs.
        ''' </summary>
        Friend Class SourceLine
            Friend Number As Integer
            Friend Text As String = ""
            ''' <summary>
            ''' True when the line starts inside a block comment or string.
            ''' </summary>
            Friend InComment As Boolean
            Friend Runs As New List(Of PrintState.FontRun)
        End Class

        ''' <summary>
        ''' Which page settings the active font style turns on; a setting that is off reads 2.
        ''' </summary>
        Friend Class FontStyleFlags
            Friend HeaderHeightEnabled As Boolean = True
            Friend TopMarginEnabled As Boolean = True
            Friend LeftMarginEnabled As Boolean = True
            Friend PageCountEnabled As Boolean = True
            Friend BottomMarginEnabled As Boolean = True
            Friend FontSizeEnabled As Boolean = True
        End Class

        ''' <summary>
        ''' One header or footer part: the text shown and the field it stands for.
        ''' </summary>
        Friend Class TextPart
            Friend Text As String = ""
            Friend ID As String = ""
        End Class

        ''' <summary>
        ''' Page header parts.
        ''' </summary>
        Friend Class RangeSet
            Friend RangeStart As New TextPart
            Friend RangeMiddle As New TextPart
            Friend RangeEnd As New TextPart
        End Class

        ''' <summary>
        ''' Page footer parts.
        ''' </summary>
        Friend Class PositionSet
            Friend Start As New TextPart
            Friend Middle As New TextPart
            Friend [End] As New TextPart
        End Class
#End Region

#Region " Settings groups "
        ''' <summary>
        ''' The licence record: name, code, the licence upgraded from, and the use counter.
        ''' </summary>
        Friend Class FileSpec
            Friend RegisteredTo As String = ""
            Friend LicenseKey As String = ""
            ''' <summary>
            ''' Name of the licence upgraded from.
            ''' </summary>
            Friend FileExtension As String = ""
            ''' <summary>
            ''' Code of the licence upgraded from.
            ''' </summary>
            Friend FileFolder As String = ""
            Friend UsageCount As Integer = 0
        End Class

        ''' <summary>
        ''' The scope of the run.
        ''' </summary>
        Friend Class PrintFlags
            Friend Mode As ItemKind = ItemKind.TREEVIEW_DOUBLE_PROJECTS_SOLUTION
        End Class

        ''' <summary>
        ''' General output flags: designer code (bui), comments (buk), blank lines (buq) and
        ''' page-break tags in comments (bus).
        ''' </summary>
        Friend Class CountFlags
            Friend bui As Boolean = False
            Friend OutputCodeInClosedOutlines As Boolean = True
            Friend buk As Boolean = True
            Friend buq As Boolean = False
            Friend bus As Boolean = False
        End Class

        ''' <summary>
        ''' Index: output flag (btx) and where it goes (bty).
        ''' </summary>
        Friend Class LevelAndKind
            Friend btx As Boolean = False
            Friend bty As SideKind = SideKind.fxProjectItem
        End Class

        ''' <summary>
        ''' Line numbers: output flag (bvk), when they restart (bvl) and the interval (bvm).
        ''' </summary>
        Friend Class NamedFlag
            Friend bvk As Boolean = True
            Friend bvl As StyleKind = StyleKind.Never
            Friend bvm As Decimal = 1
        End Class

        ''' <summary>
        ''' A line's colour and thickness.
        ''' </summary>
        Friend Class ShadeSettings
            Friend Color As Color = Color.Black
            Friend Amount As Single = 1
        End Class

        Friend Class ToggleInfo
            Friend DrawConnectingLines As Boolean = False
            Friend ConnectingLineFormat As New ShadeSettings
        End Class

        ''' <summary>
        ''' A block divider: its kind and line.
        ''' </summary>
        Friend Class PairInfo
            Friend FirstKind As SortOrder = SortOrder.dlsNone
            Friend SecondKind As New ShadeSettings
        End Class

        Friend Class FlagText
            Friend OutputCoversheet As Boolean = False
            Friend CoversheetName As String = ""
        End Class

        Friend Class OptionalText
            Friend IsEnabled As Boolean = False
            Friend Name As String = ""
        End Class

        ''' <summary>
        ''' Alternate background of every other line.
        ''' </summary>
        Friend Class FontFlagAmount
            Friend UseColors As Boolean = False
            Friend Color As Color = Color.LightSlateGray
            Friend AlphaBlend As Decimal = 30
        End Class

        Friend Class CodeFileInfo
            Friend OutputBitmaps As Boolean = False
            Friend FolderName As String = ""
            Friend Alignment As CodeKind = CodeKind.Left
        End Class

        Friend Class FlagPair
            Friend PreviewLanguage As PrintState.FontWeight = PrintState.FontWeight.LANG_BASIC
        End Class

        Friend Class SingleText
            Friend OutputDevice As String = ""
        End Class

        ''' <summary>
        ''' Page margins in the unit that Label names: Default is the top, Minimum the bottom,
        ''' Maximum the left and Step the right margin.
        ''' </summary>
        Friend Class LineState
            Friend Label As String = ""
            Friend [Default] As Decimal = 2
            Friend Minimum As Decimal = 2
            Friend Maximum As Decimal = 2
            Friend [Step] As Decimal = 2
        End Class

        Friend Class PageSetup
            Friend PaperKind As System.Drawing.Printing.PaperKind = System.Drawing.Printing.PaperKind.A4
            Friend Orientation As EnabledKind = EnabledKind.Portrait
            Friend Margins As New LineState
        End Class

        Friend Class RangeAndSet
            Friend Header As New RangeSet
            Friend Footer As New PositionSet
        End Class

        Friend Class PrintSettings
            Friend Output As Boolean = False
            Friend OutputAfter As BorderStyle2 = BorderStyle2.None
            Friend SortOrder As AnchorMode = AnchorMode.None
        End Class

        Friend Class FourFlags
            Friend Output As Boolean = False
            Friend IncludeMethods As Boolean = True
            Friend IncludeProperties As Boolean = True
            Friend SortMethodsAndProperties As Boolean = False
        End Class

        Friend Class NameHolder
            Friend Output As Boolean = False
            Friend Filename As String = ""
        End Class

        ''' <summary>
        ''' The preview window's zoom, position (Left, Top, Height, Width joined by FS_DELIM) and
        ''' outline pane width.
        ''' </summary>
        Friend Class ZoomState
            Friend PreviewZoomMode As C1.Win.C1Preview.ZoomModeEnum = C1.Win.C1Preview.ZoomModeEnum.PageWidth
            Friend PreviewZoomFactor As Double = 1
            Friend PreviewWindowPosition As String = ""
            Friend PreviewOutlineTabWidth As Integer = 0
        End Class
#End Region

    End Module

    Friend Delegate Sub UpdateCallback()
End Namespace
