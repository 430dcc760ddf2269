Imports Microsoft.VisualStudio
Imports System.Drawing.Printing
Imports C1.C1Report
Imports C1.C1Preview
Imports System.Windows.Forms
Imports BelveNex.Outlines
Imports fontsenum = BelveNex.PrintPreview.enFonts

Namespace App
Partial Friend Class MainRenderer
    Inherits RenderBase
    Implements IDisposable

    Private Const ModuleName As String = "clsRenderBasic"
#Region "Member Variable Declarations"

    Private mOutputCode As New ArrayList
    Private mCommandFlag As Boolean
    Private mLineCount As Integer = 0

    Private mOptionFlag As Boolean

    Private mOutlineScheme As New SortedList

    Private mCurrentLine As Integer

    Private mCurrentOutline As BelveNex.Outlines.Outline
    Private mBufferState As AddInGlobals.BufferState

    Private mLineStyle As C1.C1Preview.Style

    Private mFirstPage As Boolean
    Private mReportFile As VScodePrint.SolutionExplorerWindow
    Private mFileName As String
    Private mFontMap As FontMap

    Private mRenderTransform As New IndexCache
    Private mPrintState As PrintState
    Private mBasicRenderer As BasicRenderer
    Private mOutlineRenderer As OutlineRenderer
    Private mSourceCode As BelveNex.PrintPreview.S1RenderSourceCode

    Private mOutlineHash As SortedList

    Private mScope As AddInGlobals.ScopeKind
    Private mColorLine As AddInGlobals.SourceLine

    Private mPreviousScope As AddInGlobals.ScopeKind
    Private mDisposedValue As Boolean
#End Region 'Member Variable Declarations

    ''' <summary>
    ''' NotUsed goes only to the base constructor and is never stored here. The field initialisers
    ''' for the outline scheme and index cache are replaced by the arguments.
    ''' </summary>
    Friend Sub New(ByVal NotUsed As VScodePrint.SolutionExplorerWindow, _
                   ByRef SourceCode As BelveNex.PrintPreview.S1RenderSourceCode, _
                   ByRef OutlineScheme As SortedList, _
                   ByRef RenderTransform As IndexCache, _
                   ByRef OutlineHash As SortedList)

        MyBase.New(SourceCode, NotUsed, OutlineHash)
        mSourceCode = SourceCode         'File to be rendered to PrintPreview
        mOutlineScheme = OutlineScheme
        mRenderTransform = RenderTransform
        mOutlineHash = OutlineHash

        mOptionFlag = False
        mCommandFlag = False

        mPrintState = New PrintState
        ' mReportFile is still Nothing at this point, so both child renderers receive Nothing for
        ' it. They share this renderer's outline scheme, index cache and outline hash, so a change
        ' made through one is seen by all three.
        mBasicRenderer = New BasicRenderer(mReportFile, mSourceCode, mOutlineScheme, mRenderTransform, mOutlineHash)
        mOutlineRenderer = New OutlineRenderer(mReportFile, mSourceCode, mOutlineScheme, mRenderTransform, mOutlineHash)
        mFontMap = New FontMap
        mFirstPage = True

        ' The buffer starts closed and not dirty, running left to right with Weight0.
        mBufferState = New AddInGlobals.BufferState
        With mBufferState
            .BufferFont = PrintState.FontWeight.Weight0
            .BufferDirection = AddInGlobals.AlignmentKind.LeftToRight
            .IsOpen = False
            .IsDirty = False
        End With

        ' Each entry maps one FontCode to four values given in the order Consolas, Verdana,
        ' Tahoma, ArialMT. Codes not listed, such as Face5, Face15 or Face30, get no entry.
        With mFontMap
            .Add(New FontEntry(PrintState.FontCode.Face0, CType(13, fontsenum), CType(44, fontsenum), CType(31, fontsenum), CType(1, fontsenum)))
            .Add(New FontEntry(PrintState.FontCode.Face1, CType(14, fontsenum), CType(45, fontsenum), CType(32, fontsenum), CType(1, fontsenum)))
            .Add(New FontEntry(PrintState.FontCode.Face2, CType(14, fontsenum), CType(46, fontsenum), CType(33, fontsenum), CType(1, fontsenum)))
            .Add(New FontEntry(PrintState.FontCode.Face3, CType(1, fontsenum), CType(47, fontsenum), CType(34, fontsenum), CType(1, fontsenum)))
            .Add(New FontEntry(PrintState.FontCode.Face4, CType(1, fontsenum), CType(1, fontsenum), CType(1, fontsenum), CType(1, fontsenum)))
            .Add(New FontEntry(PrintState.FontCode.Face6, CType(15, fontsenum), CType(48, fontsenum), CType(35, fontsenum), CType(15, fontsenum)))
            .Add(New FontEntry(PrintState.FontCode.Face7, CType(20, fontsenum), CType(49, fontsenum), CType(36, fontsenum), CType(1, fontsenum)))
            .Add(New FontEntry(PrintState.FontCode.Face8, CType(1, fontsenum), CType(1, fontsenum), CType(37, fontsenum), CType(1, fontsenum)))
            .Add(New FontEntry(PrintState.FontCode.Face9, CType(1, fontsenum), CType(1, fontsenum), CType(1, fontsenum), CType(1, fontsenum)))
            .Add(New FontEntry(PrintState.FontCode.Face10, CType(1, fontsenum), CType(1, fontsenum), CType(1, fontsenum), CType(1, fontsenum)))
            .Add(New FontEntry(PrintState.FontCode.Face11, CType(1, fontsenum), CType(1, fontsenum), CType(1, fontsenum), CType(1, fontsenum)))
            .Add(New FontEntry(PrintState.FontCode.Face12, CType(1, fontsenum), CType(1, fontsenum), CType(1, fontsenum), CType(1, fontsenum)))
            .Add(New FontEntry(PrintState.FontCode.Face13, CType(1, fontsenum), CType(1, fontsenum), CType(1, fontsenum), CType(1, fontsenum)))
            .Add(New FontEntry(PrintState.FontCode.Face14, CType(16, fontsenum), CType(54, fontsenum), CType(41, fontsenum), CType(1, fontsenum)))
            .Add(New FontEntry(PrintState.FontCode.Face18, CType(1, fontsenum), CType(50, fontsenum), CType(40, fontsenum), CType(1, fontsenum)))
            .Add(New FontEntry(PrintState.FontCode.Face22, CType(25, fontsenum), CType(25, fontsenum), CType(25, fontsenum), CType(1, fontsenum)))
            .Add(New FontEntry(PrintState.FontCode.Face23, CType(1, fontsenum), CType(55, fontsenum), CType(42, fontsenum), CType(1, fontsenum)))
            .Add(New FontEntry(PrintState.FontCode.Face29, CType(19, fontsenum), CType(1, fontsenum), CType(1, fontsenum), CType(1, fontsenum)))
            ' Face31 uses the same four values as Face7.
            .Add(New FontEntry(PrintState.FontCode.Face31, CType(20, fontsenum), CType(49, fontsenum), CType(36, fontsenum), CType(1, fontsenum)))
            .Add(New FontEntry(PrintState.FontCode.Face32, CType(1, fontsenum), CType(56, fontsenum), CType(43, fontsenum), CType(1, fontsenum)))
            .Add(New FontEntry(PrintState.FontCode.Face33, CType(3, fontsenum), CType(3, fontsenum), CType(3, fontsenum), CType(1, fontsenum)))
        End With
    End Sub

    Friend Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put clean-up code in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#Region "Enumerations"

    ''' <summary>
    ''' Holds the four font choices for one FontCode.
    ''' </summary>
    Friend Structure FontEntry
        Private mCode As PrintState.FontCode
        Private mPrimary As fontsenum
        Private mSecondary As fontsenum
        Private mTertiary As fontsenum
        Private mQuaternary As fontsenum

        ''' <summary>
        ''' The constructor stores Verdana in mTertiary and Tahoma in mSecondary, so Secondary
        ''' returns the fourth argument and Tertiary the third. For example, Face0 gives Primary 13,
        ''' Secondary 31, Tertiary 44 and Quaternary 1.
        ''' </summary>
        Friend Sub New(ByVal HandleType As PrintState.FontCode, ByVal Consolas As fontsenum, ByVal Verdana As fontsenum, ByVal Tahoma As fontsenum, ByVal ArialMT As fontsenum)
            mCode = HandleType
            mPrimary = Consolas
            mSecondary = Tahoma
            mTertiary = Verdana
            mQuaternary = ArialMT
        End Sub
        Friend Property Code() As PrintState.FontCode
            Get
                Code = mCode
            End Get
            Set(ByVal value As PrintState.FontCode)
                mCode = value
            End Set
        End Property

        Friend Property Primary() As fontsenum
            Get
                Primary = mPrimary
            End Get
            Set(ByVal Value As fontsenum)
                mPrimary = Value
            End Set
        End Property
        Friend Property Tertiary() As fontsenum
            Get
                Tertiary = mTertiary
            End Get
            Set(ByVal Value As fontsenum)
                mTertiary = Value
            End Set
        End Property
        Friend Property Secondary() As fontsenum
            Get
                Secondary = mSecondary
            End Get
            Set(ByVal Value As fontsenum)
                mSecondary = Value
            End Set
        End Property
        Friend Property Quaternary() As fontsenum
            Get
                Quaternary = mQuaternary
            End Get
            Set(ByVal Value As fontsenum)
                mQuaternary = Value
            End Set
        End Property
    End Structure
    Partial Private Class FontMap
        Inherits DictionaryBase

    End Class

#End Region

End Class
End Namespace
