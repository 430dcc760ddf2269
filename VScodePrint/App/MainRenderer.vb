' Builds the top-level renderer. It keeps the caller's source and its shared outline and index
' lists, and makes a PrintState plus a BasicRenderer and an OutlineRenderer that work on those
' same lists. It starts a closed, clean buffer state and fills a FontMap that gives each font code
' one font id per kind of text. FontEntry holds one such row, and its four properties read the ids
' back by position.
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

    ''' <summary>
    ''' This SortedList and the IndexCache below are replaced by the caller's objects in the
    ''' constructor before the child renderers are built.
    ''' </summary>
    Private mOutlineScheme As New SortedList

    Private mCurrentLine As Integer

    Private mCurrentOutline As BelveNex.Outlines.Outline
    Private mBufferState As AddInGlobals.BufferState

    Private mLineStyle As C1.C1Preview.Style

    Private mFirstPage As Boolean
    Private mExplorer As VScodePrint.SolutionExplorerWindow
    Private mFileName As String
    Private mFontMap As FontMap

    Private mIndexCache As New IndexCache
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

    Friend Sub New(ByVal NotUsed As VScodePrint.SolutionExplorerWindow, _
                   ByRef SourceCode As BelveNex.PrintPreview.S1RenderSourceCode, _
                   ByRef OutlineScheme As SortedList, _
                   ByRef Index As IndexCache, _
                   ByRef OutlineHash As SortedList)

        ' RenderBase receives OutlineHash as its outline list; a Nothing hash leaves the base
        ' without an explorer or outlines.
        MyBase.New(SourceCode, NotUsed, OutlineHash)
        mSourceCode = SourceCode         'File to be rendered to PrintPreview
        mOutlineScheme = OutlineScheme
        mIndexCache = Index
        mOutlineHash = OutlineHash

        mOptionFlag = False
        mCommandFlag = False

        ' A new PrintState starts in Mode14 with paging not complete.
        mPrintState = New PrintState
        ' mExplorer is still Nothing at this point, so both child renderers receive Nothing for
        ' it. They share this renderer's outline scheme, index cache and outline hash, so a change
        ' made through one is seen by all three.
        mBasicRenderer = New BasicRenderer(mExplorer, mSourceCode, mOutlineScheme, mIndexCache, mOutlineHash)
        mOutlineRenderer = New OutlineRenderer(mExplorer, mSourceCode, mOutlineScheme, mIndexCache, mOutlineHash)
        mFontMap = New FontMap
        mFirstPage = True

        mBufferState = New AddInGlobals.BufferState
        With mBufferState
            .BufferFont = PrintState.FontWeight.Weight0
            .BufferDirection = AddInGlobals.AlignmentKind.LeftToRight
            .IsOpen = False
            .IsDirty = False
        End With

        ' Each entry maps one FontCode to four values given in the order XML, HTML, XAML,
        ' other text. Codes not listed, such as Face5, Face15 or Face30, get no entry.
        With mFontMap
            ' FontEntry swaps the middle two values, so here Secondary is TOKEN_Xaml_Delimiter and
            ' Tertiary is TOKEN_Html_Delimiter, while Primary is TOKEN_Xml_Delimiter and
            ' Quaternary is TOKEN_Source_Code.
            .Add(New FontEntry(PrintState.FontCode.Face0, fontsenum.TOKEN_Xml_Delimiter, fontsenum.TOKEN_Html_Delimiter, fontsenum.TOKEN_Xaml_Delimiter, fontsenum.TOKEN_Source_Code))
            .Add(New FontEntry(PrintState.FontCode.Face1, fontsenum.TOKEN_Xml_Name, fontsenum.TOKEN_Html_Element_Name, fontsenum.TOKEN_Xaml_Element_Name, fontsenum.TOKEN_Source_Code))
            .Add(New FontEntry(PrintState.FontCode.Face2, fontsenum.TOKEN_Xml_Name, fontsenum.TOKEN_Html_Attribute_Name, fontsenum.TOKEN_Xaml_Attribute_Name, fontsenum.TOKEN_Source_Code))
            .Add(New FontEntry(PrintState.FontCode.Face3, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Html_Operator, fontsenum.TOKEN_Xaml_Operator, fontsenum.TOKEN_Source_Code))
            ' Face4 and Face9 to Face13 use TOKEN_Source_Code in all four places, so those codes
            ' print alike whatever the kind of text.
            .Add(New FontEntry(PrintState.FontCode.Face4, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Source_Code))
            ' Face6 is the only entry whose last value is not TOKEN_Source_Code, so other text
            ' with this code prints in the XML text style.
            .Add(New FontEntry(PrintState.FontCode.Face6, fontsenum.TOKEN_Xml_Text, fontsenum.TOKEN_Html_Text, fontsenum.TOKEN_Xaml_Text, fontsenum.TOKEN_Xml_Text))
            ' Face7 and Face31 carry the same four values and so print identically.
            .Add(New FontEntry(PrintState.FontCode.Face7, fontsenum.TOKEN_Xml_Attribute_Value, fontsenum.TOKEN_Html_Attribute_Value, fontsenum.TOKEN_Xaml_Attribute_Value, fontsenum.TOKEN_Source_Code))
            .Add(New FontEntry(PrintState.FontCode.Face8, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Xaml_Markup_Extension, fontsenum.TOKEN_Source_Code))
            .Add(New FontEntry(PrintState.FontCode.Face9, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Source_Code))
            .Add(New FontEntry(PrintState.FontCode.Face10, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Source_Code))
            .Add(New FontEntry(PrintState.FontCode.Face11, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Source_Code))
            .Add(New FontEntry(PrintState.FontCode.Face12, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Source_Code))
            .Add(New FontEntry(PrintState.FontCode.Face13, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Source_Code))
            .Add(New FontEntry(PrintState.FontCode.Face14, fontsenum.TOKEN_Xml_Comment, fontsenum.TOKEN_Html_Comment, fontsenum.TOKEN_Xaml_Comment, fontsenum.TOKEN_Source_Code))
            ' For Face18, Face23 and Face32 only the HTML and XAML values differ from the plain
            ' source-code style.
            .Add(New FontEntry(PrintState.FontCode.Face18, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Html_Server_Script, fontsenum.TOKEN_Xaml_Keyword, fontsenum.TOKEN_Source_Code))
            .Add(New FontEntry(PrintState.FontCode.Face22, fontsenum.TOKEN_Markup_Entity, fontsenum.TOKEN_Markup_Entity, fontsenum.TOKEN_Markup_Entity, fontsenum.TOKEN_Source_Code))
            .Add(New FontEntry(PrintState.FontCode.Face23, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Html_Script, fontsenum.TOKEN_Xaml_Namespace, fontsenum.TOKEN_Source_Code))
            ' Face29 differs from source code only for XML, where it gives the CDATA style.
            .Add(New FontEntry(PrintState.FontCode.Face29, fontsenum.TOKEN_Xml_CData_Section, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Source_Code))
            .Add(New FontEntry(PrintState.FontCode.Face31, fontsenum.TOKEN_Xml_Attribute_Value, fontsenum.TOKEN_Html_Attribute_Value, fontsenum.TOKEN_Xaml_Attribute_Value, fontsenum.TOKEN_Source_Code))
            .Add(New FontEntry(PrintState.FontCode.Face32, fontsenum.TOKEN_Source_Code, fontsenum.TOKEN_Html_Style, fontsenum.TOKEN_Xaml_Property, fontsenum.TOKEN_Source_Code))
            ' Face33 marks syntax errors in XML, HTML and XAML, but other text with this code
            ' prints as plain source code.
            .Add(New FontEntry(PrintState.FontCode.Face33, fontsenum.TOKEN_Syntax_Error, fontsenum.TOKEN_Syntax_Error, fontsenum.TOKEN_Syntax_Error, fontsenum.TOKEN_Source_Code))
        End With
    End Sub

    Friend Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put clean-up code in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        ' Dispose(True) does the clean-up; SuppressFinalize then keeps the finalizer from
        ' repeating it.
        GC.SuppressFinalize(Me)
    End Sub

#Region "Enumerations"

    ''' <summary>
    ''' FontEntry is a Structure, so an entry read out of a collection is a copy; setting its
    ''' properties changes only that copy and not the stored entry.
    ''' </summary>
    Friend Structure FontEntry
        Private mCode As PrintState.FontCode
        Private mPrimary As fontsenum
        Private mSecondary As fontsenum
        Private mTertiary As fontsenum
        Private mQuaternary As fontsenum

        ''' <summary>
        ''' The constructor stores Html in mTertiary and Xaml in mSecondary, so Secondary
        ''' returns the fourth argument and Tertiary the third. For example, Face0 gives Primary 13,
        ''' Secondary 31, Tertiary 44 and Quaternary 1.
        ''' </summary>
        Friend Sub New(ByVal HandleType As PrintState.FontCode, ByVal Xml As fontsenum, ByVal Html As fontsenum, ByVal Xaml As fontsenum, ByVal Other As fontsenum)
            mCode = HandleType
            mPrimary = Xml
            mSecondary = Xaml
            mTertiary = Html
            mQuaternary = Other
        End Sub
        ''' <summary>
        ''' The font code the entry was built for; the constructor's first argument.
        ''' </summary>
        Friend Property Code() As PrintState.FontCode
            Get
                Code = mCode
            End Get
            Set(ByVal value As PrintState.FontCode)
                mCode = value
            End Set
        End Property

        ''' <summary>
        ''' Gives the constructor's Xml argument; for Face2 this is TOKEN_Xml_Name.
        ''' </summary>
        Friend Property Primary() As fontsenum
            Get
                Primary = mPrimary
            End Get
            Set(ByVal Value As fontsenum)
                mPrimary = Value
            End Set
        End Property
        ''' <summary>
        ''' For Face2 this gives TOKEN_Html_Attribute_Name.
        ''' </summary>
        Friend Property Tertiary() As fontsenum
            Get
                Tertiary = mTertiary
            End Get
            Set(ByVal Value As fontsenum)
                mTertiary = Value
            End Set
        End Property
        ''' <summary>
        ''' For Face2 this gives TOKEN_Xaml_Attribute_Name.
        ''' </summary>
        Friend Property Secondary() As fontsenum
            Get
                Secondary = mSecondary
            End Get
            Set(ByVal Value As fontsenum)
                mSecondary = Value
            End Set
        End Property
        ''' <summary>
        ''' The value for other text; TOKEN_Source_Code in every entry the constructor adds except
        ''' Face6.
        ''' </summary>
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
