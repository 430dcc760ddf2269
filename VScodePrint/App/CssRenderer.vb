' Sets up rendering with a ScriptScanner on top of RenderBase. It keeps the caller's source,
' outline scheme, index cache and outline hash by reference, and gives the source and hash to the
' base. Unlike the parser-based renderers, it makes no ConnectionAnalyser and has no member for
' refilling the outline scheme.
Imports Microsoft.VisualStudio
Imports System.Drawing.Printing
Imports C1.C1Report
Imports C1.C1Preview
Imports System.Windows.Forms
Imports BelveNex.Outlines
Imports EnvDTE
Namespace App
Partial Friend Class CssRenderer
    Inherits RenderBase

    Implements IDisposable

    Private Const ModuleName As String = "clsRenderCSS"

    Private mOutputCode As New ArrayList
    Private mLineStarts As New ArrayList
    Private mCommandFlag As Boolean
    Private mOptionFlag As Boolean

    Private mOutlineScheme As New SortedList

    Private mCurrentLine As Integer

    Private mCurrentOutline As BelveNex.Outlines.Outline
    Private mLineStyle As C1.C1Preview.Style
    Private mFileDirectory As String

    ''' <summary>
    ''' The IndexCache made here is dropped when the constructor stores the caller's Index, so index
    ''' entries go to the shared cache.
    ''' </summary>
    Private mIndexCache As New IndexCache
    Private mScanner As ScriptScanner
    Private mSourceCode As BelveNex.PrintPreview.S1RenderSourceCode

    Private mOutlineHash As SortedList

    Private mScope As AddInGlobals.ScopeKind
    Private mColorLine As AddInGlobals.SourceLine

    Private mDisposedValue As Boolean

    Friend Sub New(ByVal NotUsed As VScodePrint.SolutionExplorerWindow, _
             ByRef SourceCode As BelveNex.PrintPreview.S1RenderSourceCode, _
             ByRef OutlineScheme As SortedList, _
             ByRef Index As IndexCache, _
             ByRef OutlineHash As SortedList)

        ' RenderBase uses OutlineHash as its outline list and start-line outlines; with a Nothing
        ' hash it keeps no explorer and no outlines.
        MyBase.New(SourceCode, NotUsed, OutlineHash)
        With Me
            mSourceCode = SourceCode         'File to be rendered to PrintPreview
            mOutlineScheme = OutlineScheme
            mIndexCache = Index
            mOutlineHash = OutlineHash

            mOptionFlag = False
            mCommandFlag = False

            mScanner = New ScriptScanner
        End With
    End Sub

    Friend Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Calls the Dispose(Boolean) overload, then suppresses finalization so the clean-up does
        ' not run twice.
        GC.SuppressFinalize(Me)
    End Sub

End Class
End Namespace
