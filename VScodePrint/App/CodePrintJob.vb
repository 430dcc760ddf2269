' Holds the state of one code printing run inside the Visual Studio host: the per-language
' renderers, the preview documents, outline lists, progress and preview windows, and timing
' fields. Callers read the renderers through read-only properties and hand in the project's
' members through a write-only property. The solution path and the host version number are read
' from the host on each property access and are not cached. Disposal goes through DisposeCore with
' True, following the usual IDisposable pattern.
Option Strict On

Imports Microsoft.VisualBasic
Imports System
Imports System.Diagnostics
Imports EnvDTE
Imports C1.C1Preview
Imports System.ComponentModel
Imports EnvDTE80
Imports BelveNex.SolutionEnumerator.SolutionEnumerator
Imports C1.Win.C1Report
Imports BelveNex.PrintPreview
Imports System.Windows.Forms
Imports BelveNex.Outlines
Imports System.DirectoryServices.AccountManagement
Imports VScodePrint

Namespace App
Partial Friend Class CodePrintJob : Implements IDisposable


    Private Const ClassName As String = "clsCodeProcessor"

#Region "Variables"
    Private elapsedTicks As Long
    Private isIntellisense As Boolean
    Private startFile As String
    Private isDevEnv As Boolean
    Private isgo As Boolean

    Private OutLineList As New SortedList
    Private ostopwatch As Long
    Private omillisec As Integer
    Private omainOutline As Outline = Nothing
    Private S1PrintPreviewControl As S1PrintPreviewControl
    Private printoutlineindex As Integer
    Private printoutlinedepth As Integer
    Private printStyle As C1.C1Preview.Style

    Private isEventSet As Boolean
    Private codeblockHeader As AddInGlobals.ScopeKind
    Private commandnameBlocks As New Hashtable
    Private projectDocuments As New Hashtable
    Private winProgress As ProgressWindow2

    Private isVerified As Boolean
    Private isLibrary As Boolean
    Private projectNames As Collection

    Private indexCache As New IndexCache
    Private pi As clsProjectItemMembers
    Private cbBasic As BasicRenderer
    Private cbSql As SqlRenderer
    Private cbCpp As CppRenderer
    Private cbCss As CssRenderer
    Private cbJavaScript As BasicStyleRenderer
    Private cbMarkup As MainRenderer
    Private cbCSharp As OutlineRenderer
    Private cbText As TextRenderer

    Private AllCBElements As New SortedList

    Private lstManifestItems As Collection
    Private isCircularReference As Boolean

    Private activeCommand As AddInGlobals.PrintCommand

    Private m_jobcodeblocks As String = ""
    Private m_JobHeading As String = ""

    Private dJobElapsedTime As Double

    Private cbSourceCode As S1RenderSourceCode
    Private PrintDoc1 As S1PrintDocument
    Private m_ItemDoc As S1PrintDocument
    Private m_TaskDoc As S1PrintDocument

    ''' <summary>
    ''' Created with the job but not running; it measures nothing until Start is called.
    ''' </summary>
    Private sw As New System.Diagnostics.Stopwatch

    Private outlineTree As BelveNex.Controls.wpfTreeview = Nothing
    Private memberTree As BelveNex.Controls.wpfTreeview = Nothing
    Private isManualPrintJob As Boolean

    Private isCompleted As Boolean = False

#End Region

#Region "Winform properties"

    ''' <summary>
    ''' WithEvents lets methods in this class subscribe through Handles clauses; assigning a new
    ''' object to one of these fields moves those handlers to it, and assigning Nothing detaches
    ''' them.
    ''' </summary>
    Private WithEvents m_winSolutionExplorer As SolutionExplorerWindow
    Private WithEvents m_winTaskList As TaskListWindow
    Private WithEvents m_S1MultiDocument As S1MultiDocument
    Private WithEvents m_winPreview As winPrintPreview
    Private WithEvents CheckRegistration As LicenseEvents

#End Region

    Friend Sub New()
    End Sub

#Region "Properties"

    ''' <summary>
    ''' Each renderer property returns its field as stored and creates nothing on demand, so it
    ''' yields Nothing until that field has been set.
    ''' </summary>
    Friend ReadOnly Property BasicRenderer() As BasicRenderer
        Get
            Return cbBasic
        End Get
    End Property

    Friend ReadOnly Property SqlRenderer() As SqlRenderer
        Get
            Return cbSql
        End Get
    End Property

    Friend ReadOnly Property CppRenderer() As CppRenderer
        Get
            Return cbCpp
        End Get
    End Property

    Friend ReadOnly Property CssRenderer() As CssRenderer
        Get
            Return cbCss
        End Get
    End Property

    ''' <summary>
    ''' The property type, not the field name, says which renderer comes back: BasicStyleRenderer
    ''' returns cbJavaScript, and below it MainRenderer returns cbMarkup and OutlineRenderer returns
    ''' cbCSharp.
    ''' </summary>
    Friend ReadOnly Property BasicStyleRenderer() As BasicStyleRenderer
        Get
            Return cbJavaScript
        End Get
    End Property

    Friend ReadOnly Property MainRenderer() As MainRenderer
        Get
            Return cbMarkup
        End Get
    End Property

    Friend ReadOnly Property OutlineRenderer() As OutlineRenderer
        Get
            Return cbCSharp
        End Get
    End Property

    Friend ReadOnly Property TextRenderer() As TextRenderer
        Get
            Return cbText
        End Get
    End Property

    ''' <summary>
    ''' Write-only: the value is kept in pi and cannot be read back through this property.
    ''' </summary>
    Friend WriteOnly Property ProjectMembers As clsProjectItemMembers
        Set(ByVal value As clsProjectItemMembers)
            pi = value
        End Set
    End Property

    ''' <summary>
    ''' Takes the text after the last dot in the solution's full path and removes every "sln" from
    ''' it with a case-sensitive Replace, so for "C:\Src\Team.Web.sln" only the "sln" after the
    ''' final dot is examined; a path with no dot is returned unchanged.
    ''' </summary>
    Private ReadOnly Property sDomainName As String
        Get
            Dim sProjectSolutionName As String
            Dim iSolnDot As Integer
            sProjectSolutionName = AddInGlobals.HostDte.Solution.FullName
            iSolnDot = sProjectSolutionName.LastIndexOf(".")
            If iSolnDot = -1 Then
                sProjectSolutionName = AddInGlobals.HostDte.Solution.FullName
            Else
                sProjectSolutionName = Replace(sProjectSolutionName.Substring(iSolnDot + 1), "sln", "")

            End If
            Return sProjectSolutionName
        End Get
    End Property
#End Region

#Disable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' Passing True marks an explicit Dispose rather than finalization, and the garbage collector
    ''' is then told not to run a finalizer for this object.
    ''' </summary>
    Friend Sub Dispose() Implements IDisposable.Dispose
        DisposeCore(True)
        GC.SuppressFinalize(Me)
    End Sub
#Enable Warning IDE1006 ' Naming Styles

    Private ReadOnly Property isSupportedVersion As Boolean
        Get
            Dim iVersion As Integer = AddInGlobals.VisualStudioVersion()
            ' VB And evaluates both comparisons; the result is True only for versions 14 through
            ' 17 inclusive, so 16 passes while 13 and 18 fail.
            Return iVersion >= 14 And iVersion <= 17
        End Get

    End Property

End Class
End Namespace
