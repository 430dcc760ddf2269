Imports BelveNex.PrintPreview
Imports C1.C1Preview

Namespace App
Partial Friend Class ProjectPrintState

#Region "Interface"
    ''' <summary>
    ''' The number of task rows to print.
    ''' </summary>
    Friend ReadOnly Property Count As Integer
        Get
            Return pItems.Count
        End Get
    End Property

    Friend Sub Add(ByVal item As TaskItem)
        pItems.Add(item)
    End Sub

    ''' <summary>
    ''' Takes the rows ticked in the task list window.
    ''' </summary>
    Friend Sub Load(ByVal window As VScodePrint.TaskListWindow)
        pTaskList = window
        ' The Tasks collection is read from the window's resources under StringTable entry 69151.
        ' Only checked items are added, and rows already in pItems stay, so a second Load adds to
        ' them.
        For Each item As TaskItem In CType(window.Resources(StringTable.GetString(69151)), VScodePrint.Tasks)
            If item.IsChecked Then Add(item)
        Next
    End Sub

    ''' <summary>
    ''' Adds the task list to the document: its caption, then a numbered table of project, file,
    ''' line and description whose heading row repeats on every page.
    ''' </summary>
    Friend Function Render(ByVal document As S1PrintDocument) As S1RenderArea
        pBusy = True
        pPrintDocument = document
        pRenderArea = New S1RenderArea(document)
        pRenderArea.Paragraph(pCaption, document.getStyle(enFonts.TOKEN_Page_Header))
        ' Row 0 holds the headings and each item gets one row after it. For example, 3 items give
        ' a table of 4 rows by 5 columns.
        Dim table As New RenderTable(pItems.Count + 1, 5)
        Dim headings() As String = {"#", StringTable.GetString(40305), StringTable.GetString(16718), StringTable.GetString(50705), StringTable.GetString(50682)}
        For col As Integer = 0 To headings.Length - 1
            table.Cells(0, col).Text = headings(col)
        Next
        ' Marking the heading row as a page header repeats it at the top of each page the table
        ' spans.
        table.RowGroups(0, 1).Header = TableHeaderEnum.Page
        table.RowGroups(0, 1).Style.Parent = document.getStyle(enFonts.TOKEN_Page_Header)
        ' pCounter restarts for each Render and is both the row index and the printed number, so
        ' item k goes into row k.
        pCounter = 0
        For Each item As TaskItem In pItems
            pCounter += 1
            table.Cells(pCounter, 0).Text = CStr(pCounter)
            table.Cells(pCounter, 1).Text = item.ProjectName
            ' Only the file name is printed; the path is dropped.
            table.Cells(pCounter, 2).Text = System.IO.Path.GetFileName(item.Filename)
            table.Cells(pCounter, 3).Text = CStr(item.Line)
            table.Cells(pCounter, 4).Text = item.Description
        Next
        table.Style.Parent = document.getStyle(enFonts.TOKEN_Source_Code)
        table.Cols(0).Width = "10mm"
        table.Cols(3).Width = "12mm"
        pRenderArea.Children.Add(table)
        ' The area is placed in the document body here and also returned to the caller.
        document.Body.Children.Add(pRenderArea)
        pBusy = False
        Return pRenderArea
    End Function
#End Region

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ' Clears the rows and drops the window, document and area only on an explicit dispose.
            pItems.Clear()
            pTaskList = Nothing
            pPrintDocument = Nothing
            pRenderArea = Nothing
        End If
    End Sub

End Class
End Namespace
