Imports EnvDTE
Imports EnvDTE80

Namespace App
Partial Friend Class AddInConnection

    ''' <summary>
    ''' The project item members that the handlers below clear when the code changes.
    ''' </summary>
    Friend WriteOnly Property ProjectMembers As VScodePrint.clsProjectItemMembers
        Set(ByVal value As VScodePrint.clsProjectItemMembers)
            projectItemMembers = value
        End Set
    End Property

    ''' <summary>
    ''' Attaches the handlers to the project item, project, code model and task list events of the
    ''' host. Each is looked up on its own, since the host may lack one (the events of a language
    ''' that is not installed); a failure is logged and the others are still attached. Then
    ''' IsFinished is set, so the next commands reuse the shared objects.
    ''' </summary>
    Friend Sub Initialize()
        Dim hostEvents As EnvDTE.Events = AddInGlobals.HostDte.Events
        For Each attach As Action In {Sub() _VBProjectItemsEvents = CType(hostEvents.GetObject("VBProjectItemsEvents"), ProjectItemsEvents),
                                      Sub() _CSharpProjectItemsEvents = CType(hostEvents.GetObject("CSharpProjectItemsEvents"), ProjectItemsEvents),
                                      Sub() _VBProjectsEvents = CType(hostEvents.GetObject("VBProjectsEvents"), ProjectsEvents),
                                      Sub() _CSharpProjectsEvents = CType(hostEvents.GetObject("CSharpProjectsEvents"), ProjectsEvents),
                                      Sub() _CodeModelEvents = CType(hostEvents, Events2).CodeModelEvents(Nothing),
                                      Sub() TaskListEvents = hostEvents.TaskListEvents("")}
            Try
                attach()
            Catch ex As Exception
                AddInGlobals.HandleExceptionSilently(ex, strName)
            End Try
        Next
        AddInGlobals.IsFinished = True
    End Sub

    ''' <summary>
    ''' Clears the cached project item, so the next run reads its members again.
    ''' </summary>
    Private Sub SetProjectItemHasChanged(ByVal name As String)
        If blnIsShuttingDown Then Return
        ProjectItemHasChanged = name
        If projectItemMembers IsNot Nothing Then projectItemMembers.SettProjectItemFileNameToBlank()
    End Sub

    Private Sub ProjectItems_ItemChanged(ByVal item As EnvDTE.ProjectItem) Handles _VBProjectItemsEvents.ItemAdded, _VBProjectItemsEvents.ItemRemoved, _CSharpProjectItemsEvents.ItemAdded, _CSharpProjectItemsEvents.ItemRemoved
        SetProjectItemHasChanged(item.Name)
    End Sub

    Private Sub ProjectItems_ItemRenamed(ByVal item As EnvDTE.ProjectItem, ByVal oldName As String) Handles _VBProjectItemsEvents.ItemRenamed, _CSharpProjectItemsEvents.ItemRenamed
        SetProjectItemHasChanged(oldName)
    End Sub

    Private Sub Projects_ItemChanged(ByVal project As EnvDTE.Project) Handles _VBProjectsEvents.ItemAdded, _VBProjectsEvents.ItemRemoved, _CSharpProjectsEvents.ItemAdded, _CSharpProjectsEvents.ItemRemoved
        SetProjectItemHasChanged(project.Name)
    End Sub

    Private Sub Projects_ItemRenamed(ByVal project As EnvDTE.Project, ByVal oldName As String) Handles _VBProjectsEvents.ItemRenamed, _CSharpProjectsEvents.ItemRenamed
        SetProjectItemHasChanged(oldName)
    End Sub

    Private Sub CodeModel_ElementAdded(ByVal element As EnvDTE.CodeElement) Handles _CodeModelEvents.ElementAdded
        SetProjectItemHasChanged(element.ProjectItem.Name)
    End Sub

    Private Sub CodeModel_ElementChanged(ByVal element As EnvDTE.CodeElement, ByVal change As vsCMChangeKind) Handles _CodeModelEvents.ElementChanged
        SetProjectItemHasChanged(element.ProjectItem.Name)
    End Sub

    Private Sub CodeModel_ElementDeleted(ByVal parent As Object, ByVal element As EnvDTE.CodeElement) Handles _CodeModelEvents.ElementDeleted
        SetProjectItemHasChanged(element.Name)
    End Sub

    ''' <summary>
    ''' A task was added, removed or changed: the task list is marked for reloading.
    ''' </summary>
    Private Sub TaskList_Changed(ByVal taskItem As EnvDTE.TaskItem) Handles TaskListEvents.TaskAdded, TaskListEvents.TaskRemoved
        AddInGlobals.IsMarked = True
    End Sub

    Private Sub TaskList_Modified(ByVal taskItem As EnvDTE.TaskItem, ByVal columnModified As vsTaskListColumn) Handles TaskListEvents.TaskModified
        AddInGlobals.IsMarked = True
    End Sub

    ''' <summary>
    ''' Setting the WithEvents fields to Nothing detaches their handlers.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            _VBProjectItemsEvents = Nothing
            _CSharpProjectItemsEvents = Nothing
            _VBProjectsEvents = Nothing
            _CSharpProjectsEvents = Nothing
            _CodeModelEvents = Nothing
            TaskListEvents = Nothing
            projectItemMembers = Nothing
        End If
    End Sub

End Class
End Namespace
