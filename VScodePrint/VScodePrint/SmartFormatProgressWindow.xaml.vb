' Shows a borderless WPF progress window for Smart Format, with one bar for the current project,
' one for the whole solution, and a status line. The window is its own binding source:
' ResetProgress makes it the DataContext, and each bound property setter raises PropertyChanged.
' Callers report progress by calling UpdateProjectProgress and UpdateSolutionProgress, which turn
' counts into percentages. The Abort button sets a flag and raises Cancelled, and pressing the
' left button anywhere on the window lets the user drag it.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Controls
Imports App
Imports Microsoft.CodeAnalysis
Imports Microsoft.VisualBasic.CompilerServices
Imports Microsoft.VisualStudio.Shell
Imports BelveNex.Outlines
Imports BelveNex.Controls
Imports BelveNex.SolutionEnumerator

Namespace VScodePrint
Partial Friend Class SmartFormatProgressWindow
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Used with SendMessage so that the user can drag the window, which has no system title bar.
    ''' </summary>
    <DllImport("user32.dll")>
    Public Shared Function ReleaseCapture() As Boolean
    End Function

    <DllImport("user32.dll")>
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
    End Function

    ''' <summary>
    ''' WM_NCLBUTTONDOWN sent with HT_CAPTION tells Windows that the click landed on a caption, so
    ''' Windows starts its normal window-move loop.
    ''' </summary>
    Const WM_NCLBUTTONDOWN As Integer = 161
    Const HT_CAPTION As Integer = 2

    Private m_ProjectNode As BelveNex.Controls.TreeNode
    Private m_SolutionTree As BelveNex.Controls.wpfTreeview
    Private m_ProjectProgressVisibility As Visibility


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Me.ucWindowTitle.Version = AddInGlobals.VersionText
        Me.Title = "Smart Format"
        ' Runs after InitializeComponent because ResetProgress touches named elements such as
        ' grdSolutioneProgress.
        ResetProgress()
    End Sub

    ''' <summary>
    ''' Handlers of Cancelled receive ShowOutput; the Abort button always passes True.
    ''' </summary>
    Friend Delegate Sub AbortHandler(ShowOutput As Boolean)

    Friend Event Cancelled As AbortHandler

    Private AbortCompiling As Boolean = False

    Private Sub btnAbort_Click(sender As Object, e As RoutedEventArgs) Handles btnAbort.Click
        AbortCompiling = True
        ' The flag is set before the event is raised, so handlers already see the aborted state.
        RaiseEvent Cancelled(True)
    End Sub

    Private Sub Window_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles Me.MouseDown
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            ' WPF captured the mouse on button-down; releasing the capture lets the move loop that
            ' the message starts take over the input.
            Call ReleaseCapture()
            Dim r = SendMessage(DirectCast(PresentationSource.FromVisual(Me), Interop.HwndSource).Handle, WM_NCLBUTTONDOWN, HT_CAPTION, 0)
        End If
    End Sub

    ''' <summary>
    ''' Writes the backing fields directly, so no PropertyChanged is raised; the bindings read these
    ''' values when DataContext is assigned at the end. The solution bar is hidden until it is shown
    ''' through SolutionProgressVisibility.
    ''' </summary>
    Friend Sub ResetProgress()
        m_ProgressImageWidth = 16
        m_ProgressImageHeight = 16
        m_ProjectName = ""
        m_ProjectPercentComplete = 0
        m_SolutionName = ""
        m_SolutionPercentComplete = 0
        SolutionProgressVisibility = Visibility.Collapsed
        DataContext = Me
    End Sub

    Friend Sub UpdateProjectProgress(ProjectName As String, CompletedFiles As Integer, NumberOfFiles As Integer)
        Me.ProjectName = ProjectName
        If NumberOfFiles > 0 Then
            ' With 3 of 8 files the result is 37.5, which CInt rounds to even, giving 38. When
            ' NumberOfFiles is zero or negative, the previous percentage is kept.
            Me.ProjectPercentComplete = CInt((CompletedFiles / NumberOfFiles) * 100)
        End If
    End Sub

    Friend Sub UpdateSolutionProgress(ProjectName As String, CompletedProjects As Integer, NumberOfProjects As Integer)
        If NumberOfProjects > 0 Then
            Me.SolutionPercentComplete = CInt((CompletedProjects / NumberOfProjects) * 100)
        End If
        Me.SolutionName = ProjectName
        ' Runs after both the percentage and the name have been set, so one refresh covers both
        ' changes.
        AddInGlobals.RefreshUi()
    End Sub

    Private Sub meContentRendered(sender As Object, e As EventArgs) Handles Me.ContentRendered
        Dim WindowTitleWidth As Double = ucWindowTitle.ActualWidth
        Dim WindowTitleHeight As Double = ucWindowTitle.ActualHeight
        Dim BorderWidth As Double = 1
        ' Centres the title control inside a 1-pixel border. For a window 402 wide with a title
        ' 200 wide: (402 - 2 - 200) / 2 + 1 = 101.
        Dim WindowTitleLeft As Double = (Me.ActualWidth - (BorderWidth * 2) - WindowTitleWidth) / 2 + BorderWidth
        Dim WindowTitleTop As Double = (Me.ActualHeight - (BorderWidth * 2) - WindowTitleHeight) / 2 + BorderWidth
        Canvas.SetLeft(Me.ucWindowTitle, WindowTitleLeft)
        Canvas.SetTop(Me.ucWindowTitle, WindowTitleTop)
        Me.ucWindowTitle.Version = AddInGlobals.VersionText
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Public Sub RaisePropertyChanged(PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    ' Class SmartFormatProgress to allow Bindings
    Private m_ProgressImageHeight As Integer = 16
    Public Property ProgressImageHeight As Integer
        Get
            Return Me.m_ProgressImageHeight
        End Get
        Set(value As Integer)
            Me.m_ProgressImageHeight = value
            RaisePropertyChanged("ProgressImageHeight")
        End Set
    End Property
    Private m_ProgressImageWidth As Integer = 16
    Public Property ProgressImageWidth As Integer
        Get
            Return Me.m_ProgressImageWidth
        End Get
        Set(value As Integer)
            Me.m_ProgressImageWidth = value
            RaisePropertyChanged("ProgressImageWidth")
        End Set
    End Property

    Private m_ProjectPercentComplete As Double
    ''' <summary>
    ''' Sets the grid's Visibility directly rather than through a binding, so it raises no
    ''' notification and has no getter.
    ''' </summary>
    Public WriteOnly Property SolutionProgressVisibility As Visibility
        Set(value As Visibility)
            If grdSolutioneProgress.Visibility <> value Then
                Me.grdSolutioneProgress.Visibility = value
            End If
        End Set
    End Property
    Public WriteOnly Property ProjectProgressVisibility As Visibility
        Set(value As Visibility)
            If grdProjectProgress.Visibility <> value Then
                Me.grdProjectProgress.Visibility = value
            End If
        End Set
    End Property

    Public Property ProjectPercentComplete As Double
        Get
            Return Me.m_ProjectPercentComplete
        End Get
        Set(value As Double)
            ' The "Or value = 0" part makes a reset to zero always notify the bindings, even when
            ' the value is already zero.
            If Me.m_ProjectPercentComplete <> value Or value = 0 Then
                Me.m_ProjectPercentComplete = value
                RaisePropertyChanged("ProjectPercentComplete")
            End If
        End Set
    End Property

    Private m_SolutionPercentComplete As Double
    Public Property SolutionPercentComplete As Double
        Get
            Return Me.m_SolutionPercentComplete
        End Get
        Set(value As Double)
            If Me.m_SolutionPercentComplete <> value Or value = 0 Then
                Me.m_SolutionPercentComplete = value
                RaisePropertyChanged("SolutionPercentComplete")
            End If
        End Set
    End Property

    Private m_ProjectName As String = ""
    Public Property ProjectName As String
        Get
            Return Me.m_ProjectName
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing and "" as equal, so switching between them
            ' raises no notification.
            If Me.m_ProjectName <> value Then
                Me.m_ProjectName = value
                RaisePropertyChanged("ProjectName")
            End If
        End Set
    End Property

    Private m_SolutionName As String = ""
    Public Property SolutionName As String
        Get
            Return Me.m_SolutionName
        End Get
        Set(value As String)
            If Me.m_SolutionName <> value Then
                Me.m_SolutionName = value
                RaisePropertyChanged("SolutionName")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Bypasses binding and writes to the text block directly, then forces a refresh so the text
    ''' shows up while the caller is still busy.
    ''' </summary>
    Friend WriteOnly Property Status As String
        Set(value As String)
            Me.txtStatus.Text = value
            DelegateHolder.ForceRefresh(Me.txtStatus)
        End Set
    End Property

End Class
End Namespace
