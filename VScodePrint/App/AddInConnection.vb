' Holds the add-in's hooks into the Visual Studio automation model. WithEvents fields receive
' project, project item, code model, task list and license events, next to a command bar button, a
' print job and project item member data. Two version properties report whether the host's major
' version lies from 14 through 17. A write-only flag records shutdown. Disposal runs the Boolean
' Dispose overload and then suppresses finalization.
Imports EnvDTE
Imports EnvDTE80
Imports Microsoft.VisualStudio.CommandBars

Namespace App
Partial Friend Class AddInConnection

    Implements IDisposable

#Region "Declarations"

    Private Const strName As String = "clsConnect"

    Private WithEvents _VBProjectItemsEvents As ProjectItemsEvents
    Private WithEvents _CSharpProjectItemsEvents As ProjectItemsEvents
    Private WithEvents _VBProjectsEvents As ProjectsEvents
    Private WithEvents _CSharpProjectsEvents As ProjectsEvents
    Private myListBox As AddInGlobals.PrintCommand
    Private ProjectItemHasChanged As String
    Private cbAnalyseCode As CommandBarButton
    Private myVSTarget As CodePrintJob
    Private projectItemMembers As VScodePrint.clsProjectItemMembers
    Private isDebugging As Boolean
    Private WithEvents _CodeModelEvents As CodeModelEvents
    Private WithEvents _CheckRegistration As LicenseEvents
    Private blnIsShuttingDown As Boolean = False

#End Region 'Declarations

#Region "Properties"

    <ContextStatic()>
    Public WithEvents TaskListEvents As EnvDTE.TaskListEvents

    ''' <summary>
    ''' True when AddInGlobals.VisualStudioVersion returns a major version from 14 through 17
    ''' inclusive: 16 gives True, 18 gives False.
    ''' </summary>
    Private ReadOnly Property is142to177 As Boolean
        Get

            Dim intMajor As Integer = AddInGlobals.VisualStudioVersion()
            Return CBool(intMajor >= 14 And intMajor <= 17)
        End Get
    End Property

    ''' <summary>
    ''' Uses the same range test as is142to177, so both properties give the same result for any
    ''' version.
    ''' </summary>
    Private ReadOnly Property is142to177_VS2019 As Boolean
        Get
            Dim intMajor As Integer = AddInGlobals.VisualStudioVersion()

            Return CBool(intMajor >= 14 And intMajor <= 17)
        End Get
    End Property

    ''' <summary>
    ''' The value is only stored in blnIsShuttingDown, which starts False.
    ''' </summary>
    Friend WriteOnly Property IsShuttingDown As Boolean
        Set(value As Boolean)
            blnIsShuttingDown = value
        End Set
    End Property

#End Region 'Properties


    ''' <summary>
    ''' Dispose(True) does the cleanup, and SuppressFinalize then keeps the garbage collector from
    ''' finalizing the object again.
    ''' </summary>
    Friend Sub Dispose() Implements IDisposable.Dispose

        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub

End Class
End Namespace
