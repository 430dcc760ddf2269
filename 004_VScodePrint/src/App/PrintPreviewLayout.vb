Imports C1.C1Report
Imports C1.C1Report.Design
Imports C1.C1Preview
Imports BelveNex.PrintPreview
Imports BelveNex.Controls
Imports EnvDTE80
Imports Microsoft.VisualStudio.OLE.Interop
Namespace App
    Friend Class PrintPreviewLayout
        Private Const mcUnitScale As Double = 720.0#
        ''' <summary>
        ''' The caption is read from the string table once per instance.
        ''' </summary>
        Private ReadOnly msCaption As String = StringTable.GetString(12430)
        Private mDocument As S1PrintDocument
        Private mToc As C1.C1Preview.RenderToc

        Private mProjectTree As wpfTreeview
        Private mMemberTree As wpfTreeview

        Private mAnchor As C1.C1Preview.C1Anchor = Nothing
    End Class
End Namespace
