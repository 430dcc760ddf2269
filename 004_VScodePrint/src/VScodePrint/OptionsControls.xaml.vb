Namespace VScodePrint
Partial Class PrintOptionsWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Every control field here is declared WithEvents, so any Handles clause in this class
    ''' attaches when the field is assigned. Assigning another instance moves those handlers to it,
    ''' and setting a field to Nothing detaches them. Friend access lets any code in this assembly
    ''' read or replace these fields.
    ''' </summary>
    Friend WithEvents expAlternativeLineColor As System.Windows.Controls.Expander

    Friend WithEvents chkUseAlternativeLineColors As System.Windows.Controls.CheckBox

    Friend WithEvents lblAlternativeLineBackgroundColor As System.Windows.Controls.Label

    Friend WithEvents clrAlternativeLineColor As BelveNex.WPFTools.CustomColorPicker

    Friend WithEvents lblTransparency As System.Windows.Controls.Label

    ''' <summary>
    ''' Despite its txt prefix, this is a ucWpfNumericUpDown and not a TextBox, so TextBox members
    ''' are not available on it.
    ''' </summary>
    Friend WithEvents txtAlternativeLineColorAlphaBlend As ucWpfNumericUpDown

    Friend WithEvents btnAlternativeLineColorDefault As System.Windows.Controls.Button

    Friend WithEvents expBitmaps As System.Windows.Controls.Expander

    Friend WithEvents chkOutputBitmaps As System.Windows.Controls.CheckBox

    Friend WithEvents lblBitmapsFoldername As System.Windows.Controls.Label

    Friend WithEvents btnBrowseBitmaps As System.Windows.Controls.Button

    Friend WithEvents txtBitmapsFolderName As System.Windows.Controls.TextBox

    Friend WithEvents lblAlignment As System.Windows.Controls.Label

    Friend WithEvents rbtnBitmapsAlignmentLeft As System.Windows.Controls.RadioButton

    Friend WithEvents rbtnBitmapsAlignmentCenter As System.Windows.Controls.RadioButton

    Friend WithEvents rbtnBitmapsAlignmentRight As System.Windows.Controls.RadioButton

    Friend WithEvents expConnectingLines As System.Windows.Controls.Expander

    Friend WithEvents chkDrawConnectingLines As System.Windows.Controls.CheckBox

    Friend WithEvents pnlConnectingLinesDetails As System.Windows.Controls.StackPanel

    Friend WithEvents clrConnectingLines As BelveNex.WPFTools.CustomColorPicker

    Friend WithEvents rbtnConnectingLinesThickness_1 As System.Windows.Controls.RadioButton

    Friend WithEvents rbtnConnectingLinesThickness_2 As System.Windows.Controls.RadioButton

    Friend WithEvents rbtnConnectingLinesThickness_3 As System.Windows.Controls.RadioButton

    Friend WithEvents rbtnConnectingLinesThickness_4 As System.Windows.Controls.RadioButton

    Friend WithEvents expCoversheet As System.Windows.Controls.Expander

    Friend WithEvents ChkOutputCoversheet As System.Windows.Controls.CheckBox

    Friend WithEvents lblCoversheetFilename As System.Windows.Controls.Label

    Friend WithEvents btnBrowseCoversheetFilename As System.Windows.Controls.Button

    Friend WithEvents txtCoversheetFilename As System.Windows.Controls.TextBox

    Friend WithEvents expDividers As System.Windows.Controls.Expander

    Friend WithEvents lblDividerItem As System.Windows.Controls.Label

    Friend WithEvents lstDividerItem As System.Windows.Controls.ListBox

    Friend WithEvents lblDividerKind As System.Windows.Controls.Label

    Friend WithEvents rbtnDividerKindNone As System.Windows.Controls.RadioButton

    Friend WithEvents rbtnDividerKindPageBreak As System.Windows.Controls.RadioButton

    Friend WithEvents rbtnDividerKindDrawLine As System.Windows.Controls.RadioButton

    Friend WithEvents pnlDividerLineDetails As System.Windows.Controls.StackPanel

    Friend WithEvents lblDividerLineColor As System.Windows.Controls.Label

    Friend WithEvents clrDividerLineColor As BelveNex.WPFTools.CustomColorPicker

    Friend WithEvents lblDivideLineThickeness As System.Windows.Controls.Label

    Friend WithEvents pnlDividerLinesThickness As System.Windows.Controls.StackPanel

    Friend WithEvents rbtnDividerLineThickness_1 As System.Windows.Controls.RadioButton

    Friend WithEvents rbtnDividerLineThickness_2 As System.Windows.Controls.RadioButton

    Friend WithEvents rbtnDividerLineThickness_3 As System.Windows.Controls.RadioButton

    Friend WithEvents rbtnDividerLineThickness_4 As System.Windows.Controls.RadioButton

    Friend WithEvents rbtnDividerLineThickness_5 As System.Windows.Controls.RadioButton

    Friend WithEvents expFontsAndColors As System.Windows.Controls.Expander

    Friend WithEvents lblDisplayItems As System.Windows.Controls.Label

    Friend WithEvents lstDisplayItems As System.Windows.Controls.ListBox

    Friend WithEvents lblFontName As System.Windows.Controls.Label

    Friend WithEvents cboFontNames As System.Windows.Controls.ComboBox

    Friend WithEvents lblFontSize As System.Windows.Controls.Label

    Friend WithEvents cboFontSizes As System.Windows.Controls.ComboBox

    Friend WithEvents chkFontBold As System.Windows.Controls.CheckBox

    Friend WithEvents chkOutputInColor As System.Windows.Controls.CheckBox

    Friend WithEvents pnlOutputInColor As System.Windows.Controls.StackPanel

    Friend WithEvents lblFontForeground As System.Windows.Controls.Label

    Friend WithEvents clrFontForeground As BelveNex.WPFTools.CustomColorPicker

    Friend WithEvents lblFontBackground As System.Windows.Controls.Label

    Friend WithEvents clrFontBackground As BelveNex.WPFTools.CustomColorPicker

    Friend WithEvents expExcludeFilesAndFolders As System.Windows.Controls.Expander

    Friend WithEvents lblExcludeFilesAndFolders As System.Windows.Controls.Label

    Friend WithEvents txtExcludeFilesAndFolders As System.Windows.Controls.TextBox

    ''' <summary>
    ''' Unlike txtExcludeFilesAndFolders above it, this is a TextBlock, which displays text but
    ''' cannot be edited by the user.
    ''' </summary>
    Friend WithEvents tbExcludeFilesAndFolders As System.Windows.Controls.TextBlock

    Friend WithEvents expExport As System.Windows.Controls.Expander

    Friend WithEvents chkExportCreateNewFileForEachProject As System.Windows.Controls.CheckBox

    Friend WithEvents lblExportPath As System.Windows.Controls.Label

    Friend WithEvents btnBrowseExportPath As System.Windows.Controls.Button

    Friend WithEvents txtExportPath As System.Windows.Controls.TextBox

    Friend WithEvents expGeneral As System.Windows.Controls.Expander

    Friend WithEvents chkOutputDesignerGeneratedSourceCode As System.Windows.Controls.CheckBox

    Friend WithEvents chkOutputComments As System.Windows.Controls.CheckBox

    Friend WithEvents chkOutputCollapsedOutlines As System.Windows.Controls.CheckBox

    Friend WithEvents chkManageBlankLines As System.Windows.Controls.CheckBox

    Friend WithEvents chkAllowPageBreakTagsInComments As System.Windows.Controls.CheckBox

    Friend WithEvents expIndex As System.Windows.Controls.Expander

    Friend WithEvents chkOutputIndex As System.Windows.Controls.CheckBox

    Friend WithEvents rbtnIndexEndofProjectItem As System.Windows.Controls.RadioButton

End Class
End Namespace
