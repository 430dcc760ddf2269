Imports BelveNex.PrintPreview

Namespace App
Partial Friend Class SqlRenderer
    Inherits RenderBase
    Implements IDisposable

#Region "Property Variables"
    ''' <summary>
    ''' Holds the name of this class to be used with error reporting.
    ''' </summary>
    Private Const CLASS_NAME As String = "clsRenderSQL"

    Private pSheets As New ArrayList
    Private pColumns As New ArrayList

    ''' <summary>
    ''' If False, the mainpart has to be rendered and pConnected has to be set to False.
    ''' </summary>
    Private pResetted As Boolean

    ''' <summary>
    ''' To keep track if the databind eventhandler is connected.
    ''' </summary>
    Private pConnected As Boolean

    ''' <summary>
    ''' Holds the c1.style objects to keep them from going out of scope to fast.
    ''' </summary>
    Private pCollectionOfStyleHandles As SortedList

    ''' <summary>
    ''' used as a counter to keep track of the number of formulategroups rendered.
    ''' </summary>
    Private pNumberOfFormulegroups As Integer

    ''' <summary>
    ''' To store the current style of the formulegroup
    ''' </summary>
    Private pStyle As C1.C1Preview.Style

    Private pSelectItem As String

    Private pIndexCache As IndexCache

    Private pParser As SharpParser

    ''' <summary>
    ''' To keep track of the different groupifs that are called in a report.
    ''' </summary>
    Private pCollectionOfGroupIf As SortedList

    Private pLine As AddInGlobals.SourceLine

    Private pSourceCode As S1RenderSourceCode

    ''' <summary>
    ''' If set to True, the stylesheet will not render the result but will update the totals.
    ''' </summary>
    Private pRenderOnlyTotals As Boolean

#End Region

#Region "Interface"


    ''' <summary>
    ''' Shares one parser and cache design with TextRenderer but passes Nothing for the base style
    ''' handles, so this renderer does not join a caller's style list.
    ''' </summary>
    Friend Sub New(ByVal explorer As VScodePrint.SolutionExplorerWindow, ByRef sourceCode As S1RenderSourceCode, ByRef cache As IndexCache)
        MyBase.New(sourceCode, explorer, Nothing)

        ' This renderer owns its style handle list; TextRenderer instead stores the caller's list.
        pCollectionOfStyleHandles = New SortedList

        pSourceCode = sourceCode
        pIndexCache = cache

        pConnected = False
        ' Starting unreset with no handler connected means the first render must draw the main
        ' part.
        pResetted = False

        pParser = New SharpParser
    End Sub

    Friend Sub Dispose() Implements IDisposable.Dispose
        ' Dispose(True) does the cleanup; SuppressFinalize then keeps the finalizer from repeating
        ' it.
        Dispose(True)
        System.GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class

Partial Friend Class ProjectPrintState
    Implements IDisposable

#Region "Property Variables"
    Private pCaption As String = StringTable.GetString(50597)
    Private pRenderArea As S1RenderArea
    Private pCounter As Integer = 0
    Private pPrintDocument As S1PrintDocument
    Private pTaskList As VScodePrint.TaskListWindow
    Private pItems As New Collection
    Private pBusy As Boolean
#End Region

#Region "Interface"
    ''' <summary>
    ''' All state comes from the field initialisers above.
    ''' </summary>
    Friend Sub New()
    End Sub

    Friend Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        System.GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class

Partial Friend Class TextRenderer
    Inherits RenderBase
    Implements IDisposable

#Region "Property Variables"
    Private Const CLASS_NAME As String = "clsRenderText"

    Private pSheets As ArrayList

    Private pResetted As Boolean
    Private pConnected As Boolean
    Private pCollectionIf As SortedList

    Private pNumberOfFormulegroups As Integer

    Private pStyle As C1.C1Preview.Style

    Private pIndexCache As IndexCache

    Private pSourceCode As S1RenderSourceCode

    Private pParser As BasicParser

    Private pCollectionOfStyleHandles As SortedList

    Private pLine As AddInGlobals.SourceLine

    Private pAnalyser As ConnectionAnalyser

    Private pAllowRender As Boolean

#End Region

#Region "Interface"
    Friend Sub New(ByVal explorer As VScodePrint.SolutionExplorerWindow, ByRef sourceCode As S1RenderSourceCode, ByRef groupIfs As SortedList, ByRef cache As IndexCache, ByRef styleHandles As SortedList)
        MyBase.New(sourceCode, explorer, styleHandles)

        pSheets = New ArrayList

        pSourceCode = sourceCode
        ' These are references to the caller's lists and cache, so entries added here are seen by
        ' the caller and any other renderer sharing them.
        pCollectionIf = groupIfs
        pIndexCache = cache
        pCollectionOfStyleHandles = styleHandles

        pConnected = False
        pResetted = False

        pParser = New BasicParser
        pAnalyser = New ConnectionAnalyser
    End Sub

    Friend Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        System.GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class

Partial Friend Class ExceptionLogger
#Region "Property Variables"
    Private Const CLASS_NAME As String = "ExceptionHandler"
    Private Shared mStream As System.IO.Stream
    Private Shared pExceptionHandlerfile As String = StringTable.GetString(51072)
#End Region

    Public Sub New()
        Try
            ' The file name varies with Now.Ticks, so loggers built at different moments write to
            ' different files.
            Dim logPath As String = System.IO.Path.Combine(System.IO.Path.GetTempPath, My.Application.Info.AssemblyName & String.Format(StringTable.GetString(51079), Now.Ticks))

            If Not logPath Is Nothing Then
                ' If the combined path is an existing directory, a file name is added inside it so
                ' the stream is not opened on a directory.
                If System.IO.Directory.Exists(logPath) Then
                    logPath = System.IO.Path.Combine(logPath, String.Format(StringTable.GetString(51118), logPath, CreateSafeFileName))
                End If
                ' mStream is Shared, so each new logger replaces the stream for all instances;
                ' OpenOrCreate keeps any existing file and ReadWrite sharing lets others open it
                ' meanwhile.
                mStream = New System.IO.FileStream(logPath, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.Write, System.IO.FileShare.ReadWrite)
            End If
        Catch ex As Exception
            ' Failures are passed to WriteErr rather than rethrown here, leaving mStream
            ' unchanged.
            WriteErr(ex, StringTable.GetString(51155))
        End Try
    End Sub
End Class
End Namespace
