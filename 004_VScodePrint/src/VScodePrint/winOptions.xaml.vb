#Region "Imports statements"

Imports System.Runtime.InteropServices

#End Region

Namespace VScodePrint
    ''' <summary>
    ''' Control the printing of the code on a project by project (printing) basis
    ''' </summary>
    <Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
    Partial Friend Class PrintOptionsWindow
        Inherits System.Windows.Window
        Implements System.Windows.Markup.IComponentConnector

        Const COMPONENT_NAME As String = "winOptions"

        ''' <summary>
        ''' SendMessage does not return until the target window procedure has handled the message.
        ''' It is the only Public import here; the others stay Private to this class.
        ''' </summary>
        <DllImport("user32.dll")> _
        Public Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        End Function
        <DllImport("user32.dll")> _
        Private Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer

        End Function

        ''' <summary>
        ''' SetWindowLong replaces the whole value at nIndex, so style changes should read the
        ''' current bits with GetWindowLong, alter only the bits wanted and write the result back.
        ''' It returns the previous value, and zero on failure. Integer is wide enough here because
        ''' window style bits fit in 32 bits.
        ''' </summary>
        <DllImport("user32.dll")> _
        Private Shared Function SetWindowLong([hWnd] As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer

        End Function
        ''' <summary>
        ''' Mouse capture must be released before WM_NCLBUTTONDOWN is sent. Otherwise this window
        ''' keeps the mouse and the system never starts its own move loop.
        ''' </summary>
        <Runtime.InteropServices.DllImport("user32.dll")> _
        Private Shared Function ReleaseCapture() As Boolean
        End Function
        ''' <summary>
        ''' This is the non-client left-button-down message. Sent with HT_CAPTION as wParam, it
        ''' makes Windows act as if the title bar was pressed and start a window drag. The constant
        ''' is typed as Integer from its literal, matching the msg parameter of SendMessage.
        ''' </summary>
        Private Const WM_NCLBUTTONDOWN = &HA1
        ''' <summary>
        ''' This hit-test code names the caption area. It goes in wParam of WM_NCLBUTTONDOWN, so the
        ''' value must stay 2 for the drag to start.
        ''' </summary>
        Private Const HT_CAPTION = 2
        ''' <summary>
        ''' Passed as nIndex to GetWindowLong and SetWindowLong to reach the window style bits.
        ''' Negative indexes select system values rather than the window's extra bytes.
        ''' </summary>
        Private Const GWL_STYLE As Integer = (-16)

#Region "Form member variables"

        Friend WithEvents PrintPreviewControl As BelveNex.PrintPreview.S1PrintPreviewControl

        ''' <summary>
        ''' The non-generic SortedList keeps entries ordered by key. Keys must be comparable with
        ''' each other and must not be Nothing, and adding a key already present throws
        ''' ArgumentException.
        ''' </summary>
        Dim _elementInfos As SortedList

#End Region

#Region "Controls"

        ''' <summary>
        ''' This field is typed as this class itself, so once assigned, the window's own events can
        ''' be handled through Handles clauses on it like any other control.
        ''' </summary>
        Friend WithEvents WinOptions As PrintOptionsWindow
        Friend WithEvents WindowTitle As ucWindowTitle
        Friend WithEvents SaveAsButton As System.Windows.Controls.Button
        Friend WithEvents RestoreButton As System.Windows.Controls.Button
        Friend WithEvents DoneButton As System.Windows.Controls.Button
        Friend WithEvents CancelButton As System.Windows.Controls.Button
        Friend WithEvents ExpanderGrid As System.Windows.Controls.Grid
        Friend WithEvents ExpanderTitleLabel As System.Windows.Controls.Label
        Friend WithEvents ExpanderContainer As System.Windows.Controls.DockPanel
        Friend WithEvents MainScrollViewer As System.Windows.Controls.ScrollViewer
        Friend WithEvents ExpanderParent As System.Windows.Controls.Grid
        Friend WithEvents AdditionalFileTypesExpander As System.Windows.Controls.Expander
        Friend WithEvents AdditionalFileTypesLabel As System.Windows.Controls.TextBlock
        Friend WithEvents AdditionalFileTypesTextBox As System.Windows.Controls.TextBox
        Friend WithEvents ExpandToggleButton As System.Windows.Controls.Primitives.ToggleButton
        Friend WithEvents ListBoxItems As System.Windows.Controls.ListBox
        Friend WithEvents AlternativeLineColorExpander As System.Windows.Controls.Expander
        Friend WithEvents UseAlternativeLineColorsCheckBox As System.Windows.Controls.CheckBox
        Friend WithEvents AlternativeLineBackgroundColorLabel As System.Windows.Controls.Label
        Friend WithEvents AlternativeLineColorPicker As BelveNex.WPFTools.CustomColorPicker
        Friend WithEvents TransparencyLabel As System.Windows.Controls.Label
        Friend WithEvents AlternativeLineAlphaBlendBox As ucWpfNumericUpDown
        Friend WithEvents AlternativeLineColorDefaultButton As System.Windows.Controls.Button
        Friend WithEvents BitmapsExpander As System.Windows.Controls.Expander
        Friend WithEvents OutputBitmapsCheckBox As System.Windows.Controls.CheckBox
        Friend WithEvents BitmapsFolderNameLabel As System.Windows.Controls.Label
        Friend WithEvents BrowseBitmapsButton As System.Windows.Controls.Button
        Friend WithEvents BitmapsFolderNameTextBox As System.Windows.Controls.TextBox
        Friend WithEvents AlignmentLabel As System.Windows.Controls.Label
        Friend WithEvents BitmapsAlignmentLeftRadio As System.Windows.Controls.RadioButton
        Friend WithEvents BitmapsAlignmentCenterRadio As System.Windows.Controls.RadioButton
        Friend WithEvents BitmapsAlignmentRightRadio As System.Windows.Controls.RadioButton
        Friend WithEvents ConnectingLinesExpander As System.Windows.Controls.Expander
        Friend WithEvents DrawConnectingLinesCheckBox As System.Windows.Controls.CheckBox
        Friend WithEvents ConnectingLinesDetailsPanel As System.Windows.Controls.StackPanel
        Friend WithEvents ConnectingLinesColorPicker As BelveNex.WPFTools.CustomColorPicker
        Friend WithEvents ConnectingLinesThickness1Radio As System.Windows.Controls.RadioButton
        Friend WithEvents ConnectingLinesThickness2Radio As System.Windows.Controls.RadioButton
        Friend WithEvents ConnectingLinesThickness3Radio As System.Windows.Controls.RadioButton
        Friend WithEvents ConnectingLinesThickness4Radio As System.Windows.Controls.RadioButton
        Friend WithEvents CoversheetExpander As System.Windows.Controls.Expander
        Friend WithEvents OutputCoversheetCheckBox As System.Windows.Controls.CheckBox
        Friend WithEvents CoversheetFilenameLabel As System.Windows.Controls.Label
        Friend WithEvents BrowseCoversheetButton As System.Windows.Controls.Button
        Friend WithEvents CoversheetFilenameTextBox As System.Windows.Controls.TextBox
        Friend WithEvents DividersExpander As System.Windows.Controls.Expander
        Friend WithEvents DividerItemLabel As System.Windows.Controls.Label
        Friend WithEvents DividerItemListBox As System.Windows.Controls.ListBox
        Friend WithEvents DividerKindLabel As System.Windows.Controls.Label
        Friend WithEvents DividerKindNoneRadio As System.Windows.Controls.RadioButton
        Friend WithEvents DividerKindPageBreakRadio As System.Windows.Controls.RadioButton
        Friend WithEvents DividerKindDrawLineRadio As System.Windows.Controls.RadioButton
        Friend WithEvents DividerLineDetailsPanel As System.Windows.Controls.StackPanel
        Friend WithEvents DividerLineColorLabel As System.Windows.Controls.Label
        Friend WithEvents DividerLineColorPicker As BelveNex.WPFTools.CustomColorPicker
        Friend WithEvents DividerLineThicknessLabel As System.Windows.Controls.Label
        Friend WithEvents DividerLinesThicknessPanel As System.Windows.Controls.StackPanel
        Friend WithEvents DividerLineThickness1Radio As System.Windows.Controls.RadioButton
        Friend WithEvents DividerLineThickness2Radio As System.Windows.Controls.RadioButton
        Friend WithEvents DividerLineThickness3Radio As System.Windows.Controls.RadioButton
        Friend WithEvents DividerLineThickness4Radio As System.Windows.Controls.RadioButton
        Friend WithEvents DividerLineThickness5Radio As System.Windows.Controls.RadioButton
        Friend WithEvents FontsAndColorsExpander As System.Windows.Controls.Expander
        Friend WithEvents DisplayItemsLabel As System.Windows.Controls.Label
        Friend WithEvents DisplayItemsListBox As System.Windows.Controls.ListBox
        Friend WithEvents FontNameLabel As System.Windows.Controls.Label
        Friend WithEvents FontNamesComboBox As System.Windows.Controls.ComboBox
        Friend WithEvents FontSizeLabel As System.Windows.Controls.Label
        Friend WithEvents FontSizesComboBox As System.Windows.Controls.ComboBox
        Friend WithEvents FontBoldCheckBox As System.Windows.Controls.CheckBox
        Friend WithEvents OutputInColorCheckBox As System.Windows.Controls.CheckBox
        Friend WithEvents OutputInColorPanel As System.Windows.Controls.StackPanel
        Friend WithEvents FontForegroundLabel As System.Windows.Controls.Label
        Friend WithEvents FontForegroundColorPicker As BelveNex.WPFTools.CustomColorPicker
        Friend WithEvents FontBackgroundLabel As System.Windows.Controls.Label
        Friend WithEvents FontBackgroundColorPicker As BelveNex.WPFTools.CustomColorPicker
        Friend WithEvents ExcludeFilesAndFoldersExpander As System.Windows.Controls.Expander
        Friend WithEvents ExcludeFilesAndFoldersLabel As System.Windows.Controls.Label
        Friend WithEvents ExcludeFilesAndFoldersTextBox As System.Windows.Controls.TextBox
        Friend WithEvents ExcludeFilesAndFoldersTextBlock As System.Windows.Controls.TextBlock
        Friend WithEvents ExportExpander As System.Windows.Controls.Expander
        Friend WithEvents ExportNewFilePerProjectCheckBox As System.Windows.Controls.CheckBox
        Friend WithEvents ExportPathLabel As System.Windows.Controls.Label
        Friend WithEvents BrowseExportPathButton As System.Windows.Controls.Button
        Friend WithEvents ExportPathTextBox As System.Windows.Controls.TextBox
        Friend WithEvents GeneralExpander As System.Windows.Controls.Expander
        Friend WithEvents OutputDesignerSourceCheckBox As System.Windows.Controls.CheckBox
        Friend WithEvents OutputCommentsCheckBox As System.Windows.Controls.CheckBox
        Friend WithEvents OutputCollapsedOutlinesCheckBox As System.Windows.Controls.CheckBox
        Friend WithEvents ManageBlankLinesCheckBox As System.Windows.Controls.CheckBox
        Friend WithEvents AllowPageBreakTagsInCommentsCheckBox As System.Windows.Controls.CheckBox
        Friend WithEvents IndexExpander As System.Windows.Controls.Expander
        Friend WithEvents OutputIndexCheckBox As System.Windows.Controls.CheckBox
        Friend WithEvents IndexEndOfProjectItemRadio As System.Windows.Controls.RadioButton
        Friend WithEvents HeaderRightComboBox As System.Windows.Controls.ComboBox

        Dim _contentLoaded As Boolean

#End Region

    End Class

End Namespace
