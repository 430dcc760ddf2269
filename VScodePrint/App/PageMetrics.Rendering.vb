Imports BelveNex.PrintPreview
Imports C1.C1Preview

Namespace App
Partial Friend Class PageMetrics

    ''' <summary>
    ''' Adds a details table to the document: the caption and title, then one row per property
    ''' (name, value), the name column a third of the width between the margins. Properties whose
    ''' value cannot be read, or is an object, are left out.
    ''' </summary>
    Friend Function Render(ByVal document As S1PrintDocument, ByVal title As String, ByVal properties As EnvDTE.Properties, ByVal explorer As VScodePrint.SolutionExplorerWindow) As S1RenderArea
        mDocument = document
        mExplorer = explorer
        mRenderArea = New S1RenderArea(document)
        mRenderArea.Paragraph(mCaption & ": " & title, document.getStyle(enFonts.TOKEN_Page_Header))
        mTable = New RenderTable(0, 2)
        mTable.Style.Parent = document.getStyle(enFonts.TOKEN_Source_Code)
        mTable.Cols(0).Width = New Unit(AvailableWidth \ 3, UnitTypeEnum.TWIPS)
        If properties IsNot Nothing Then
            For Each item As EnvDTE.Property In properties
                Dim name As String = ""
                Dim value As Object = Nothing
                Try
                    name = item.Name
                    value = item.Value
                Catch ex As Exception
                    Continue For
                End Try
                If value IsNot Nothing AndAlso Not (TypeOf value Is String OrElse value.GetType.IsPrimitive OrElse TypeOf value Is [Enum] OrElse TypeOf value Is Date) Then Continue For
                Dim row As Integer = mTable.Rows.Count
                mTable.Cells(row, 0).Text = name
                mTable.Cells(row, 1).Text = If(value Is Nothing, "", value.ToString)
                If mExplorer IsNot Nothing Then mExplorer.SetStatusText(name)
            Next
        End If
        mRenderArea.Children.Add(mTable)
        document.Body.Children.Add(mRenderArea)
        mPageNumber += 1
        Return mRenderArea
    End Function

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not mDisposedValue Then
            If disposing Then
                mTable = Nothing
                mRenderArea = Nothing
                mDocument = Nothing
                mExplorer = Nothing
            End If
        End If
        mDisposedValue = True
    End Sub

End Class
End Namespace
