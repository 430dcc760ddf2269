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

        ''' <summary>
        ''' Starts the contents in the document: its caption, then the list.
        ''' </summary>
        Friend Sub New(ByVal document As S1PrintDocument)
            mDocument = document
            mAnchor = New C1.C1Preview.C1Anchor(msCaption)
            mDocument.Body.Children.Add(New RenderText(msCaption, mDocument.getStyle(enFonts.TOKEN_Page_Header)))
            mToc = New C1.C1Preview.RenderToc
            mDocument.Body.Children.Add(mToc)
        End Sub

        ''' <summary>
        ''' A line of the contents: text, the page its target starts on, indented by level.
        ''' </summary>
        Friend Sub AddEntry(ByVal text As String, ByVal target As RenderObject, ByVal level As Integer)
            mToc.AddItem(text, target, level)
        End Sub
    End Class
End Namespace
