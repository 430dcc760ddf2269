Imports System.Runtime.InteropServices
Imports System.Windows.Controls

Namespace VScodePrint
Partial Friend Class PrintOptionsWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' These fields are WithEvents, so any method declared with a Handles clause on one of them is
    ''' attached to whatever control the field currently holds. Assigning a different control to a
    ''' field detaches those handlers from the old control and attaches them to the new one.
    ''' Assigning Nothing leaves them attached to nothing.
    ''' </summary>
    Friend WithEvents IndexEndOfProjectRadio As System.Windows.Controls.RadioButton
    Friend WithEvents IndexEndOfSolutionRadio As System.Windows.Controls.RadioButton
    Friend WithEvents IndexEndOfOutputRadio As System.Windows.Controls.RadioButton
    Friend WithEvents LineNumbersExpander As System.Windows.Controls.Expander
    Friend WithEvents OutputLineNumbersCheckBox As System.Windows.Controls.CheckBox
    Friend WithEvents OutputLineNumbersPanel As System.Windows.Controls.StackPanel
    Friend WithEvents LineNumberIntervalBox As ucWpfNumericUpDown
    Friend WithEvents LineNumberIntervalLabel As System.Windows.Controls.Label
    Friend WithEvents ResetLineNumberGroupBox As System.Windows.Controls.GroupBox
    Friend WithEvents ResetLineNumbersNeverRadio As System.Windows.Controls.RadioButton
    Friend WithEvents ResetLineNumbersStartOfProcedureRadio As System.Windows.Controls.RadioButton
    Friend WithEvents ResetLineNumbersStartOfProjectItemRadio As System.Windows.Controls.RadioButton
    Friend WithEvents PageHeaderFooterExpander As System.Windows.Controls.Expander
    Friend WithEvents HeaderGroupBox As System.Windows.Controls.GroupBox
    Friend WithEvents HeaderLeftLabel As System.Windows.Controls.Label
    Friend WithEvents HeaderLeftComboBox As System.Windows.Controls.ComboBox
    Friend WithEvents HeaderCenterLabel As System.Windows.Controls.Label
    Friend WithEvents HeaderCenterComboBox As System.Windows.Controls.ComboBox
    Friend WithEvents HeaderRightLabel As System.Windows.Controls.Label
    Friend WithEvents cboHeaderRight As System.Windows.Controls.ComboBox
    Friend WithEvents FooterGroupBox As System.Windows.Controls.GroupBox
    Friend WithEvents FooterLeftLabel As System.Windows.Controls.Label
    Friend WithEvents FooterLeftComboBox As System.Windows.Controls.ComboBox
    Friend WithEvents FooterCenterLabel As System.Windows.Controls.Label
    Friend WithEvents FooterCenterComboBox As System.Windows.Controls.ComboBox
    Friend WithEvents FooterRightLabel As System.Windows.Controls.Label
    Friend WithEvents FooterRightComboBox As System.Windows.Controls.ComboBox
    Friend WithEvents PageLayoutExpander As System.Windows.Controls.Expander
    Friend WithEvents PaperSizeLabel As System.Windows.Controls.Label
    Friend WithEvents PaperSizesComboBox As System.Windows.Controls.ComboBox
    Friend WithEvents OrientationLabel As System.Windows.Controls.Label
    Friend WithEvents PortraitRadio As System.Windows.Controls.RadioButton
    Friend WithEvents LandscapeRadio As System.Windows.Controls.RadioButton
    Friend WithEvents MarginsLabel As System.Windows.Controls.Label
    Friend WithEvents MarginLeftBox As ucWpfNumericUpDown
    Friend WithEvents MarginRightBox As ucWpfNumericUpDown
    Friend WithEvents MarginTopBox As ucWpfNumericUpDown
    Friend WithEvents MarginBottomBox As ucWpfNumericUpDown
    Friend WithEvents UnitsLabel As System.Windows.Controls.Label
    Friend WithEvents MarginUnitsComboBox As System.Windows.Controls.ComboBox
    Friend WithEvents TocExpander As System.Windows.Controls.Expander
    Friend WithEvents OutputTocCheckBox As System.Windows.Controls.CheckBox
    Friend WithEvents TocIncludeMethodsCheckBox As System.Windows.Controls.CheckBox
    Friend WithEvents TocIncludePropertiesCheckBox As System.Windows.Controls.CheckBox
    Friend WithEvents TocSortMethodsAndPropertiesCheckBox As System.Windows.Controls.CheckBox
    Friend WithEvents TaskListExpander As System.Windows.Controls.Expander
    Friend WithEvents OutputTaskListCheckBox As System.Windows.Controls.CheckBox
    Friend WithEvents TaskListOutputAfterLabel As System.Windows.Controls.TextBlock
    Friend WithEvents WatermarkExpander As System.Windows.Controls.Expander
    Friend WithEvents OutputWatermarkCheckBox As System.Windows.Controls.CheckBox
    Friend WithEvents WatermarkFilenameLabel As System.Windows.Controls.Label
    Friend WithEvents BrowseWatermarkButton As System.Windows.Controls.Button
    Friend WithEvents WatermarkFilenameTextBox As System.Windows.Controls.TextBox
    Friend WithEvents OutputDeviceLabel As System.Windows.Controls.Label
    Friend WithEvents OutputDevicesComboBox As System.Windows.Controls.ComboBox
    Friend WithEvents PrintPreviewGrid As System.Windows.Controls.Grid
    Friend WithEvents PreviewLanguageLabel As System.Windows.Controls.Label
    Friend WithEvents PreviewLanguageComboBox As System.Windows.Controls.ComboBox

    ''' <summary>
    ''' SendMessage is synchronous. It returns only after the target window procedure has handled
    ''' the message, and what the result means depends on the message sent. It blocks if the target
    ''' thread is not pumping messages.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessage")>
    Public Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As Integer, lParam As Integer) As Integer
    End Function

    ''' <summary>
    ''' Replaces a 32-bit value in the window's data at offset nIndex and returns the previous
    ''' value, or zero on failure. A WPF window has a native handle only once its source is
    ''' initialized, so it must not be called before then.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SetWindowLong")>
    Private Shared Function SetWindowLong(hWnd As IntPtr, nIndex As Integer, dwNewLong As Integer) As Integer
    End Function
End Class
End Namespace
