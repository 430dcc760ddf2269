Imports BelveNex.PrintPreview
Imports System.Drawing
Imports Microsoft.VisualStudio.Shell

Namespace App
Partial Friend Class PrintOptions
    Implements IDisposable
    ''' <summary>
    ''' Print settings for one run. Most setters keep the value in memory and also write it to the
    ''' IDE options. Getters for settings the active font style can turn off report 2 while that
    ''' setting is off.
    ''' </summary>
    Private Const cls_colorizesource As String = "clsOptions"
    ''' <summary>
    ''' Only the IsDirty property changes this. None of the setters below mark the options dirty.
    ''' </summary>
    Private _isDirty As Boolean = False
    Private _lineSpacing As Integer
    Private _topMargin As Integer
    Private _leftMargin As Integer
    Private _rightMargin As Integer
    Private _bottomMargin As Integer
    Private _fontSize As Integer
    Private _tabWidth As Integer
    Private _lineNumberWidth As Integer
    Private _headerHeight As Integer
    Private _pageCount As Integer
    Friend _headerText As String
    Friend _footerText As String
    Friend _orientation As AddInGlobals.ShadeSettings
    Friend _pageSize As AddInGlobals.CodeFileInfo
    Friend _margins As AddInGlobals.LineState
    Friend _headerStyle As AddInGlobals.FlagText
    Friend _footerItems() As AddInGlobals.PairInfo
    Friend _lineNumbering As AddInGlobals.NamedFlag
    Friend _wrapping As AddInGlobals.CountFlags
    Friend _colouring As AddInGlobals.ToggleInfo
    Friend _fontName As String
    Friend _fonts As clsFonts = New clsFonts
    Friend _spacing As AddInGlobals.PrintFlags
    Friend _tabs As AddInGlobals.RangeAndSet
    Friend _borders As AddInGlobals.PrintSettings
    Friend _shading As AddInGlobals.FontFlagAmount
    Friend _watermark As AddInGlobals.PageSetup
    Friend _headers As AddInGlobals.ZoomState
    Friend _footers As AddInGlobals.SingleText
    Friend _columns As AddInGlobals.NameHolder
    Friend _zoom As AddInGlobals.FileSpec
    Friend _bookmarks As AddInGlobals.FourFlags
    Friend _outline As AddInGlobals.LevelAndKind
    Friend _exportSettings As AddInGlobals.OptionalText
    Friend _preview As AddInGlobals.FlagPair
    Friend _extras As Hashtable = New Hashtable
    Friend _useColour As Boolean = False
    Friend _printedAt As DateTime

    Public Sub New()
        _useColour = False
    End Sub

    Friend Property LineSpacing() As Integer
        Get
            ' This getter has no enabled check and always returns the stored value.
            Return _lineSpacing
        End Get
        Set(ByVal Value As Integer)
            ' The field is assigned before the options write. If the lookup or write throws, the
            ' in-memory value has already changed.
            _lineSpacing = Value
            Dim tempprops As EnvDTE.Properties
            Dim poption As EnvDTE.Property
            ' Properties(category, page) and Item(name) locate one option. Every setter here uses
            ' the same category and item name and differs only in the page.
            tempprops = AddInGlobals.HostDte.Properties(StringTable.GetString(4885), StringTable.GetString(5073))
            poption = tempprops.Item(StringTable.GetString(5084))
            poption.Value = Value
        End Set
    End Property

    Friend Property HeaderHeight() As Integer
        Get
            ' While the active font style turns this setting off, the getter reports 2. The stored
            ' value is kept and comes back once the setting is on again.
            If AddInGlobals.ActiveFontStyle.HeaderHeightEnabled Then
                Return _headerHeight
            Else
                Return 2
            End If
        End Get
        Set(ByVal Value As Integer)
            _headerHeight = Value
            Dim tempprops As EnvDTE.Properties
            Dim poption As EnvDTE.Property
            tempprops = AddInGlobals.HostDte.Properties(StringTable.GetString(4885), StringTable.GetString(5305))
            poption = tempprops.Item(StringTable.GetString(5084))
            poption.Value = Value
        End Set
    End Property

    Friend Property TopMargin() As Integer
        Get
            If AddInGlobals.ActiveFontStyle.TopMarginEnabled Then
                Return _topMargin
            Else
                Return 2
            End If
        End Get
        Set(ByVal Value As Integer)
            _topMargin = Value
            Dim tempprops As EnvDTE.Properties
            Dim poption As EnvDTE.Property
            tempprops = AddInGlobals.HostDte.Properties(StringTable.GetString(4885), StringTable.GetString(5187))
            poption = tempprops.Item(StringTable.GetString(5084))
            poption.Value = Value
        End Set
    End Property

    Friend Property LeftMargin() As Integer
        Get
            If AddInGlobals.ActiveFontStyle.LeftMarginEnabled Then
                Return _leftMargin
            Else
                Return 2
            End If
        End Get
        Set(ByVal Value As Integer)
            _leftMargin = Value
            Dim tempprops As EnvDTE.Properties
            Dim poption As EnvDTE.Property
            tempprops = AddInGlobals.HostDte.Properties(StringTable.GetString(4885), StringTable.GetString(7775))
            poption = tempprops.Item(StringTable.GetString(5084))
            poption.Value = Value
        End Set
    End Property

    Friend Property RightMargin() As Integer
        Get
            ' Unlike the top, left and bottom margins, this getter ignores the font style and
            ' always returns the stored value.
            Return _rightMargin
        End Get
        Set(ByVal Value As Integer)
            _rightMargin = Value
            Dim tempprops As EnvDTE.Properties
            Dim poption As EnvDTE.Property
            tempprops = AddInGlobals.HostDte.Properties(StringTable.GetString(4885), StringTable.GetString(4906))
            poption = tempprops.Item(StringTable.GetString(5084))
            poption.Value = Value
        End Set
    End Property

    Friend Property PageCount() As Integer
        Get
            If AddInGlobals.ActiveFontStyle.PageCountEnabled Then
                Return _pageCount
            Else
                Return 2
            End If
        End Get
        Set(ByVal Value As Integer)
            ' PageCount is held in memory only and is never written to the IDE options.
            _pageCount = Value
        End Set
    End Property

    Friend Property BottomMargin() As Integer
        Get
            If AddInGlobals.ActiveFontStyle.BottomMarginEnabled Then
                Return _bottomMargin
            Else
                Return 2
            End If
        End Get
        Set(ByVal Value As Integer)
            _bottomMargin = Value
            Dim tempprops As EnvDTE.Properties
            Dim poption As EnvDTE.Property
            tempprops = AddInGlobals.HostDte.Properties(StringTable.GetString(4885), StringTable.GetString(5239))
            poption = tempprops.Item(StringTable.GetString(5084))
            poption.Value = Value
        End Set
    End Property

    Friend Property FontSize() As Integer
        Get
            If AddInGlobals.ActiveFontStyle.FontSizeEnabled Then
                Return _fontSize
            Else
                Return 2
            End If
        End Get
        Set(ByVal Value As Integer)
            _fontSize = Value
            Dim tempprops As EnvDTE.Properties
            Dim poption As EnvDTE.Property
            tempprops = AddInGlobals.HostDte.Properties(StringTable.GetString(4885), StringTable.GetString(18076))
            poption = tempprops.Item(StringTable.GetString(5084))
            poption.Value = Value
        End Set
    End Property

    Friend Property TabWidth() As Integer
        Get
            ' This getter is not gated by the font style.
            Return _tabWidth
        End Get
        Set(ByVal Value As Integer)
            _tabWidth = Value
            Dim tempprops As EnvDTE.Properties
            Dim poption As EnvDTE.Property
            tempprops = AddInGlobals.HostDte.Properties(StringTable.GetString(4885), StringTable.GetString(5021))
            poption = tempprops.Item(StringTable.GetString(5084))
            poption.Value = Value
        End Set
    End Property

    Friend Property LineNumberWidth() As Integer
        Get
            ' This getter is not gated by the font style.
            Return _lineNumberWidth
        End Get
        Set(ByVal Value As Integer)
            _lineNumberWidth = Value
            Dim tempprops As EnvDTE.Properties
            Dim poption As EnvDTE.Property
            tempprops = AddInGlobals.HostDte.Properties(StringTable.GetString(4885), StringTable.GetString(4973))
            poption = tempprops.Item(StringTable.GetString(5084))
            poption.Value = Value
        End Set
    End Property

    Friend Property IsDirty() As Boolean
        Get
            Return _isDirty
        End Get
        Set(ByVal Value As Boolean)
            _isDirty = Value
        End Set
    End Property

#Region " IDisposable implementation "

    ' Track whether Dispose has been called.
    Private ______calledDispose As Boolean = False
    Friend Sub Dispose() Implements IDisposable.Dispose
        ' Runs the disposing path, then tells the GC not to call the finalizer for this object.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If ______calledDispose Then Exit Sub
        If disposing Then
            _extras.Clear()
        End If
        ______calledDispose = True
    End Sub

#End Region

End Class
End Namespace
