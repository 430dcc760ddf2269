Imports System.Collections.Generic
Imports EnvDTE
Imports Microsoft.VisualStudio.Shell.Interop
Imports EnvDTE80

Namespace App
    ''' <summary>
    ''' Smart Format: formats the code files of the solution, the active project or the active
    ''' file with the host's format-document command, then sets the blank lines and indentation
    ''' around each code element as its ElementFormat rule says.
    ''' </summary>
    Friend Class SmartFormatBuffer
        Private Const mcClassName As String = "clsSmartFormat"

        ''' <summary>
        ''' ReadOnly fixes only the reference; the list contents can still change.
        ''' </summary>
        Private ReadOnly mReplacementList As List(Of String)
        ''' <summary>
        ''' The rules, keyed by the element kind's name without its vsCMElement prefix.
        ''' </summary>
        Private ReadOnly mElementFormats As ElementFormatCollection
        Private mAborted As Boolean

        ''' <summary>
        ''' Trimmed lines starting with one of these (comments, attributes) belong to the element
        ''' below them, so the blank lines before an element go above them.
        ''' </summary>
        Private Shared ReadOnly mLeadingLines() As String = {"'", "//", "/*", "*", "<", "["}

        Sub New()
            mReplacementList = New List(Of String)
            mElementFormats = New ElementFormatCollection
            For Each rule As ElementFormat In New ElementFormat() {
                    New ElementFormat("Namespace", 1, 0, 0, 1, True, True),
                    New ElementFormat("Module", 1, 0, 0, 1, True, True),
                    New ElementFormat("Class", 1, 0, 0, 1, True, True),
                    New ElementFormat("Struct", 1, 0, 0, 1, True, True),
                    New ElementFormat("Interface", 1, 0, 0, 1, True, True),
                    New ElementFormat("Enum", 1, 0, 0, 1, True, True),
                    New ElementFormat("Function", 1, 0, 0, 1, True, True),
                    New ElementFormat("Property", 1, 0, 0, 1, True, True)}
                mElementFormats(rule.ElementName) = rule
            Next
        End Sub

#Region "Format"
        ''' <summary>
        ''' Formats the files of the run's scope (ActiveSink.PrintConfiguration.Mode): supported
        ''' file types that are not excluded. The progress window shows the solution's and the
        ''' project's progress; its Abort stops the run before the next file.
        ''' </summary>
        Friend Sub Format()
            Const sProcName As String = "Format"
            Dim progress As VScodePrint.SmartFormatProgressWindow = Nothing
            Try
                Dim dte As DTE2 = AddInGlobals.HostDte
                Dim projects As New List(Of Project)
                Dim activeItem As ProjectItem = Nothing
                mAborted = False
                progress = New VScodePrint.SmartFormatProgressWindow
                AddHandler progress.Cancelled, AddressOf Progress_Cancelled

                Select Case AddInGlobals.ActiveSink.PrintConfiguration.Mode
                    Case AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_SOLUTION
                        For Each project As Project In dte.Solution.Projects
                            AddProject(project, projects)
                        Next
                        progress.SolutionProgressVisibility = System.Windows.Visibility.Visible
                    Case AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_PROJECT
                        Dim selected As Array = CType(dte.ActiveSolutionProjects, Array)
                        If selected IsNot Nothing AndAlso selected.Length > 0 Then
                            projects.Add(CType(selected.GetValue(0), Project))
                        ElseIf dte.ActiveDocument IsNot Nothing Then
                            projects.Add(dte.ActiveDocument.ProjectItem.ContainingProject)
                        End If
                    Case AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_PROJECTITEM
                        If dte.ActiveDocument IsNot Nothing Then activeItem = dte.ActiveDocument.ProjectItem
                End Select
                progress.Show()

                If activeItem IsNot Nothing Then
                    Dim items As New List(Of ProjectItem)
                    If IsCodeFile(activeItem) Then items.Add(activeItem)
                    FormatItems(activeItem.ContainingProject.Name, items, progress)
                End If
                Dim solutionName As String = System.IO.Path.GetFileNameWithoutExtension(dte.Solution.FullName)
                For index As Integer = 0 To projects.Count - 1
                    progress.UpdateSolutionProgress(solutionName, index, projects.Count)
                    If mAborted Then Exit For
                    Dim items As New List(Of ProjectItem)
                    AddItems(projects(index).ProjectItems, items)
                    FormatItems(projects(index).Name, items, progress)
                Next
                If Not mAborted Then progress.UpdateSolutionProgress(solutionName, projects.Count, projects.Count)
            Catch ex As Exception
                AddInGlobals.ShowMessage(ex, mcClassName & "." & sProcName)
            Finally
                If progress IsNot Nothing Then progress.Close()
            End Try
        End Sub

        Private Sub Progress_Cancelled(ByVal ShowOutput As Boolean)
            mAborted = True
        End Sub

        ''' <summary>
        ''' A project, or the projects inside a solution folder.
        ''' </summary>
        Private Sub AddProject(ByVal project As Project, ByVal projects As List(Of Project))
            If project Is Nothing Then Exit Sub
            If project.Kind = ProjectKinds.vsProjectKindSolutionFolder Then
                For Each item As ProjectItem In project.ProjectItems
                    AddProject(item.SubProject, projects)
                Next
            Else
                projects.Add(project)
            End If
        End Sub

        ''' <summary>
        ''' The code files of a project, its folders walked into.
        ''' </summary>
        Private Sub AddItems(ByVal projectItems As ProjectItems, ByVal items As List(Of ProjectItem))
            If projectItems Is Nothing Then Exit Sub
            For Each item As ProjectItem In projectItems
                If IsCodeFile(item) Then items.Add(item)
                AddItems(item.ProjectItems, items)
            Next
        End Sub

        ''' <summary>
        ''' A file of a supported type that the exclusion list does not name.
        ''' </summary>
        Private Function IsCodeFile(ByVal item As ProjectItem) As Boolean
            If item.Kind <> EnvDTE.Constants.vsProjectItemKindPhysicalFile Then Return False
            If Not AddInGlobals.SupportedFileType.IsSupportedItem(item) Then Return False
            Return Not CodePrintJob.Rules.IsExcluded(AddInGlobals.GetFullPath(item), AddInGlobals.ActiveSink.ExcludeFoldersAndFiles)
        End Function

        Private Sub FormatItems(ByVal projectName As String, ByVal items As List(Of ProjectItem), ByVal progress As VScodePrint.SmartFormatProgressWindow)
            For index As Integer = 0 To items.Count - 1
                progress.UpdateProjectProgress(projectName, index, items.Count)
                AddInGlobals.RefreshUi()
                If mAborted Then Exit Sub
                progress.Status = AddInGlobals.GetFullPath(items(index))
                FormatItem(items(index))
            Next
            progress.UpdateProjectProgress(projectName, items.Count, items.Count)
        End Sub

        ''' <summary>
        ''' Opens the file, formats it, applies the rules, saves it and closes the window unless
        ''' the file was open before. An error is logged and the run goes on with the next file.
        ''' </summary>
        Private Sub FormatItem(ByVal item As ProjectItem)
            Const sProcName As String = "FormatItem"
            Dim alreadyOpen As Boolean = True
            Dim window As Window = Nothing
            Try
                window = AddInGlobals.OpenProjectItemWindow(item, alreadyOpen)
                window.Activate()
                Try
                    AddInGlobals.HostDte.ExecuteCommand("Edit.FormatDocument")
                Catch ex As Exception
                    ' Not every language offers the command; the rules still apply.
                    AddInGlobals.HandleExceptionSilently(ex, mcClassName & "." & sProcName)
                End Try
                Dim document As TextDocument = CType(window.Document.Object("TextDocument"), TextDocument)
                Dim start As EditPoint = document.StartPoint.CreateEditPoint()
                Dim text As String = start.GetText(document.EndPoint)
                Dim newLine As String = If(text.Contains(vbCrLf), vbCrLf, vbLf)
                Dim lines As New List(Of String)(text.Split(New String() {newLine}, StringSplitOptions.None))
                ApplyRules(lines, ReadElements(item))
                If Not mReplacementList.SequenceEqual(lines) Then
                    start.ReplaceText(document.EndPoint, String.Join(newLine, mReplacementList), vsEPReplaceTextOptions.vsEPReplaceTextKeepMarkers)
                End If
                window.Document.Save()
            Catch ex As Exception
                AddInGlobals.HandleExceptionSilently(ex, mcClassName & "." & sProcName)
            Finally
                If window IsNot Nothing AndAlso Not alreadyOpen Then window.Close(vsSaveChanges.vsSaveChangesNo)
            End Try
        End Sub

        ''' <summary>
        ''' The code elements of the file with their first and last lines, nested ones included.
        ''' </summary>
        Private Function ReadElements(ByVal item As ProjectItem) As List(Of AddInGlobals.CodeElementInfo)
            Dim elements As New List(Of AddInGlobals.CodeElementInfo)
            If AddInGlobals.HasCodeModel(item) Then AddElements(item.FileCodeModel.CodeElements, elements)
            Return elements
        End Function

        Private Sub AddElements(ByVal codeElements As CodeElements, ByVal elements As List(Of AddInGlobals.CodeElementInfo))
            For Each element As CodeElement In codeElements
                Try
                    elements.Add(New AddInGlobals.CodeElementInfo With {.ElementText = element.Name, .ElementKind = element.Kind, .StartLine = element.StartPoint.Line, .EndLine = element.EndPoint.Line, .CodeElement = element})
                    AddElements(element.Children, elements)
                Catch ex As Exception
                    ' Elements without a place in the file (imports of some languages) are skipped.
                End Try
            Next
        End Sub
#End Region

#Region "Rules"
        ''' <summary>
        ''' Fills the buffer with the lines as the element rules want them: each gap of blank lines
        ''' before an element, after its header, before its end line and after it gets the rule's
        ''' count (an element's inside count wins over a nested element's count, and of two rules
        ''' for one gap the larger wins), and an element whose rule says no indent has its body
        ''' moved one level left. Lines are 0-based here, the elements' lines 1-based.
        ''' </summary>
        Friend Function ApplyRules(ByVal lines As IList(Of String), ByVal elements As IEnumerable(Of AddInGlobals.CodeElementInfo)) As List(Of String)
            Dim around As New Dictionary(Of Integer, Integer)
            Dim inside As New Dictionary(Of Integer, Integer)
            Dim outdent(lines.Count - 1) As Integer
            Dim nextText(lines.Count) As Integer
            nextText(lines.Count) = -1
            For index As Integer = lines.Count - 1 To 0 Step -1
                nextText(index) = If(lines(index).Trim = "", nextText(index + 1), index)
            Next

            For Each element As AddInGlobals.CodeElementInfo In elements
                Dim rule As ElementFormat = mElementFormats([Enum].GetName(GetType(vsCMElement), element.ElementKind).Substring(11))
                Dim first As Integer = element.StartLine - 1
                Dim last As Integer = element.EndLine - 1
                If rule Is Nothing OrElse Not rule.Format OrElse first < 0 OrElse last >= lines.Count Then Continue For
                Do While first > 0 AndAlso IsLeadingLine(lines(first - 1))
                    first -= 1
                Loop
                ' The gap before an element counts only where text stands above it.
                If first > 0 AndAlso nextText(0) < first Then SetGap(around, first, rule.Before)
                If nextText(last + 1) <> -1 Then SetGap(around, nextText(last + 1), rule.After)
                If last > element.StartLine - 1 Then
                    Dim header As Integer = element.StartLine - 1
                    If nextText(header + 1) < last AndAlso lines(nextText(header + 1)).Trim = "{" Then header = nextText(header + 1)
                    SetGap(inside, nextText(header + 1), rule.InsideStart)
                    SetGap(inside, last, rule.InsideEnd)
                    If Not rule.Indent AndAlso nextText(header + 1) < last Then
                        Dim unit As Integer = IndentOf(lines(nextText(header + 1))) - IndentOf(lines(header))
                        For index As Integer = header + 1 To last - 1
                            outdent(index) += Math.Max(unit, 0)
                        Next
                    End If
                End If
            Next

            mReplacementList.Clear()
            For index As Integer = 0 To lines.Count - 1
                Dim gap As Integer = -1
                If inside.ContainsKey(nextText(index)) Then
                    gap = inside(nextText(index))
                ElseIf around.ContainsKey(nextText(index)) Then
                    gap = around(nextText(index))
                End If
                If lines(index).Trim = "" Then
                    ' Blank lines of a ruled gap give way to the rule's count.
                    If gap < 0 Then mReplacementList.Add(lines(index))
                Else
                    For count As Integer = 1 To gap
                        mReplacementList.Add("")
                    Next
                    mReplacementList.Add(lines(index).Substring(Math.Min(outdent(index), IndentOf(lines(index)))))
                End If
            Next
            Return mReplacementList
        End Function

        Private Shared Sub SetGap(ByVal gaps As Dictionary(Of Integer, Integer), ByVal line As Integer, ByVal count As Integer)
            Dim current As Integer
            If line < 0 Then Exit Sub
            If gaps.TryGetValue(line, current) Then count = Math.Max(current, count)
            gaps(line) = count
        End Sub

        Private Shared Function IsLeadingLine(ByVal line As String) As Boolean
            Dim text As String = line.Trim
            Return text <> "" AndAlso mLeadingLines.Any(Function(prefix) text.StartsWith(prefix, StringComparison.Ordinal))
        End Function

        Private Shared Function IndentOf(ByVal line As String) As Integer
            Return line.Length - line.TrimStart(" "c, ControlChars.Tab).Length
        End Function
#End Region
    End Class
End Namespace
