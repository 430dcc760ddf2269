' Renders source through a JScriptParser and a ConnectionAnalyser on top of RenderBase. The
' constructor keeps the caller's source, outline scheme, index cache and outline hash by
' reference, and passes the source and the outline hash to RenderBase as its outline list.
' OutlinesSource refills the shared scheme in place, so each holder of that list sees the change.
Imports Microsoft.VisualStudio
Imports C1.C1Preview
Imports System.Drawing.Printing
Imports C1.C1Report
Imports Microsoft.VisualBasic
Imports EnvDTE
Imports System.IO
Imports BelveNex.Outlines

Namespace App
Partial Friend Class BasicStyleRenderer
    Inherits RenderBase
    Implements IDisposable

    Private mLineCount As Integer = 0
    Private Const ModuleName As String = "clsRenderBasic"
    Private mOutputCode As New ArrayList
    Private mLineStarts As New ArrayList
    Private mCommandFlag As Boolean
    Private mOptionFlag As Boolean

    ''' <summary>
    ''' The empty list made here is replaced by the caller's list in the constructor, so
    ''' OutlinesSource clears and fills the caller's list rather than a private one.
    ''' </summary>
    Private mOutlineScheme As New SortedList

    Private mCurrentLine As Integer

    Private mCurrentOutline As BelveNex.Outlines.Outline
    Private mLineStyle As C1.C1Preview.Style
    Private mFileDirectory As String

    Private mIndexCache As IndexCache
    Private mParser As JScriptParser
    Private mSourceCode As BelveNex.PrintPreview.S1RenderSourceCode

    Private mOutlineHash As SortedList

    Private mColorLine As AddInGlobals.SourceLine

    Private mAnalyser As ConnectionAnalyser
    Private mDisposedValue As Boolean

    Friend Sub New(ByVal NotUsed As VScodePrint.SolutionExplorerWindow, _
                   ByRef SourceCode As BelveNex.PrintPreview.S1RenderSourceCode, _
                   ByRef OutlineScheme As SortedList, _
                   ByRef Index As IndexCache, _
                   ByRef OutlineHash As SortedList)

        ' The base receives OutlineHash as its outline list; a Nothing hash leaves the base with
        ' no explorer and no outlines.
        MyBase.New(SourceCode, NotUsed, OutlineHash)
        With Me
            mSourceCode = SourceCode         'File to be rendered to PrintPreview
            mOutlineScheme = OutlineScheme
            mIndexCache = Index
            mOutlineHash = OutlineHash

            mOptionFlag = False
            mCommandFlag = False

            mParser = New JScriptParser
            mAnalyser = New ConnectionAnalyser

        End With
    End Sub

    Friend WriteOnly Property OutlinesSource() As SortedList
        Set(ByVal Value As SortedList)
            With Me
                ' Cleared before Count is read: passing this same list as Value empties it, and a
                ' Nothing Value throws after the entries are already gone.
                .mOutlineScheme.Clear()
                Dim Count As Integer = Value.Count - 1
                For I As Integer = 0 To Count
                    .mOutlineScheme.Add(Value.GetKey(I), Value.GetByIndex(I))
                Next
            End With

        End Set
    End Property

    Friend Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put clean-up code in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        ' Dispose(True) does the clean-up, then SuppressFinalize keeps the finalizer from running
        ' it again.
        GC.SuppressFinalize(Me)
    End Sub

End Class
End Namespace
