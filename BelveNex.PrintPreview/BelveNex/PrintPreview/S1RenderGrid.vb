' A table whose cells are filled through a row/column cursor, with cell text given as strings
' split on a column separator ('|' by default) and a row separator (line feed). The order the code
' expects is ColumnFormats, which inserts a header row at index 0, styles it with HeaderStyle and
' sets each column's width and alignment from a spec string. ColumnHeadings then fills that row
' and moves the cursor to row 1, and rows are added with FillCells, InsertRow or the Append
' methods. The cursor (CurrentRowIndex, CurrentColumnIndex) is shared state: Append methods and
' FillCells advance it, while CellText and the per-cell setters only use its row.
Option Strict On
Option Explicit On
Imports System.ComponentModel
Imports System.Drawing
Imports C1.C1Preview
Imports C1.C1Report

Namespace BelveNex.PrintPreview
    <LicenseProvider(GetType(LicFileLicenseProvider))>
    Public Class S1RenderGrid
        Inherits RenderTable

        ''' <summary>
        ''' The area whose S1PrintDocument supplies the parent style for HeaderStyle and TextStyle.
        ''' </summary>
        Private _OutputCanvas As S1RenderArea

        Sub New()

        End Sub
        Sub New(ByVal objOutputCanvas As S1RenderArea)
            _OutputCanvas = objOutputCanvas
            _RowSeparator = ControlChars.Lf
            _ColumnSeparator = "|"c
            _CurrentColumnIndex = 0
            _CurrentRowIndex = 0
            ' HeaderStyle and TextStyle are both added to the children of the canvas document's
            ' style, so later changes to either affect every cell that uses it.
            _HeaderStyle = _OutputCanvas.S1PrintDocument.Style.Children.Add
            _TextStyle = _OutputCanvas.S1PrintDocument.Style.Children.Add
        End Sub

        ''' <summary>
        ''' Writes into the cell under the cursor without advancing the column, so a second call
        ''' overwrites the same cell.
        ''' </summary>
        Public Function CellText(ByVal Text As String) As RenderObject
            Dim td As New RenderText(Text)
            Me.Cells(_CurrentRowIndex, _CurrentColumnIndex).RenderObject = td
            Return td
        End Function

        Public Function CellText(ByVal col As Integer, ByVal Text As String) As RenderObject
            Dim td As New RenderText(Text)
            Me.Cells(_CurrentRowIndex, col).RenderObject = td
            Return td
        End Function

        ''' <summary>
        ''' The arguments are joined with the separator and split again, so a separator inside an
        ''' argument also starts a new cell: ("a|b", "c") fills three cells and moves
        ''' CurrentColumnIndex on by 3.
        ''' </summary>
        Public Function AppendCellText(ByVal ParamArray Texts() As String) As RenderObject
            Dim AllText As String = ""
            For Each Text As String In Texts
                If AllText = "" Then
                    AllText = Text
                Else
                    AllText &= ColumnSeparator & Text
                End If
            Next

            Dim lst() As String = AllText.Split(ColumnSeparator)
            ' Split always returns at least one piece, so td is set by the loop and the last
            ' cell's RenderText is returned.
            Dim td As RenderText = Nothing
            For i As Integer = 0 To lst.Length - 1
                td = New RenderText(lst(i), Me.TextStyle)
                ' The side the cell is aligned to gets 1mm of padding, the same rule used in
                ' ColumnHeadings and FillCells.
                If Me.Cells(CurrentRowIndex, CurrentColumnIndex).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Left Then
                    td.Style.Padding.Left = "1mm"
                ElseIf Me.Cells(CurrentRowIndex, CurrentColumnIndex).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Right Then
                    td.Style.Padding.Right = "1mm"
                End If
                Me.Cells(CurrentRowIndex, CurrentColumnIndex).RenderObject = td
                ' SplitIfLarge lets the row break across pages.
                Me.Rows(CurrentRowIndex).SplitBehavior = SplitBehaviorEnum.SplitIfLarge
                CurrentColumnIndex += 1
            Next

            Return td
        End Function

        ''' <summary>
        ''' Like AppendCellText but places a ready-made render object and advances the cursor by one
        ''' column.
        ''' </summary>
        Public Sub AppendCellObject(ByVal ro As C1.C1Preview.RenderObject)
            Me.Cells(CurrentRowIndex, CurrentColumnIndex).RenderObject = ro
            CurrentColumnIndex += 1
        End Sub

        ''' <summary>
        ''' These per-cell setters act on the cursor's row at the given column, not on the cursor's
        ''' column.
        ''' </summary>
        Public Sub CellBackColor(ByVal Column As Integer, ByVal clr As System.Drawing.Color)
            Me.Cells(_CurrentRowIndex, Column).CellStyle.BackColor = clr
        End Sub

        Public Sub CellSpan(ByVal Column As Integer, ByVal SpanCount As Integer)
            Me.Cells(_CurrentRowIndex, Column).SpanCols = SpanCount
        End Sub

        Public Sub CellTextAlignHorz(ByVal Column As Integer, ByVal Alignment As C1.C1Preview.AlignHorzEnum)
            Me.Cells(_CurrentRowIndex, Column).CellStyle.TextAlignHorz = Alignment
        End Sub

        Public Sub CellWordWrap(ByVal Column As Integer, ByVal WordWrap As Boolean)
            Me.Cells(_CurrentRowIndex, Column).CellStyle.WordWrap = WordWrap
        End Sub

        Public Sub ColumnFormats(ByVal ParamArray args() As String)
            Dim allArgs As String = ""
            For Each arg As String In args
                If allArgs = "" Then
                    allArgs = arg
                Else
                    allArgs &= ColumnSeparator.ToString & arg
                End If
            Next
            ColumnFormats(allArgs)
        End Sub

        ''' <summary> Set Columns formats for start
        ''' </summary>
        ''' <param name="ColumnFormat">Columns format for configuring Columns
        ''' length   the width in mm 35mm
        ''' alignment &lt; left ^ center &gt; right = justify
        ''' : Text turns 90 degrees + middle _ bottom
        ''' ~ no wrap to the next line </param>
        Public Sub ColumnFormats(ByVal ColumnFormat As String)
            ' Each piece sets one column, by position; the flag characters may appear anywhere in
            ' it and every other character is collected as the width.
            Dim Columns() As String = ColumnFormat.Split(ColumnSeparator)
            Dim sForm As String = ""
            Dim TestChar As Char
            ' Row 0 becomes the header row, so it must exist before ColumnHeadings writes into it;
            ' RowGroups(0, 1) covers just that row.
            Me.Rows.Insert(0, 1)                        'Column Header as extra row
            Me.RowGroups(0, 1).Style.Parent = HeaderStyle
            Me.RowGroups(0, 1).Style.AmbientParent = HeaderStyle
            For i As Integer = 0 To Columns.Length - 1
                Dim sSpec As String = Columns(i)
                Dim cellStyle As C1.C1Preview.Style = Me.Cols(i).Style
                sForm = ""
                ' Top is the default vertical alignment, replaced only if '+' or '_' occurs in the
                ' spec.
                cellStyle.TextAlignVert = C1.C1Preview.AlignVertEnum.Top
                For Each TestChar In sSpec
                    Select Case TestChar
                        Case "<"c : cellStyle.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Left
                        Case "^"c : cellStyle.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center
                        Case ">"c : cellStyle.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Right
                        Case "="c : cellStyle.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Justify
                        Case "+"c : cellStyle.TextAlignVert = C1.C1Preview.AlignVertEnum.Center
                        Case "_"c : cellStyle.TextAlignVert = C1.C1Preview.AlignVertEnum.Bottom
                        ' ':' rotates the text and centres it in a single step.
                        Case ":"c : cellStyle.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Center : cellStyle.TextAngle = 90
                        Case "~"c : cellStyle.WordWrap = False
                        ' '!' is accepted and ignored, so it never becomes part of the width.
                        Case "!"c
                        Case Else
                            sForm &= CStr(TestChar)
                    End Select
                Next
                ' "35<~" gives width "35mm", left aligned, no wrap; "20mm>" keeps its own suffix
                ' and gives "20mm". Non-flag characters are joined, so "3<5" also gives "35mm".
                If Not sForm.EndsWith("mm") Then
                    sForm &= "mm"
                End If
                Me.Cols(i).Width = sForm
            Next
        End Sub

        Public Sub ColumnHeadings(ByVal ParamArray args() As String)
            Dim AllText As String = ""
            For Each Text As String In args
                If AllText = "" Then
                    AllText = Text
                Else
                    AllText &= ColumnSeparator & Text
                End If
            Next
            ColumnHeadings(AllText)
        End Sub

        ''' <summary>
        ''' A leading '^' on a heading is removed and rotates that heading 90 degrees, left aligned
        ''' and vertically centred; other headings sit at the bottom of row 0.
        ''' </summary>
        Public Sub ColumnHeadings(ByVal ColumnColumnHeadings As String)
            Dim IsVert As Boolean = False
            Dim word As String = ""
            ' Auto sizing lets rows grow to fit rotated headings and wrapped text.
            RowSizingMode = TableSizingModeEnum.Auto
            Dim Columns() As String = ColumnColumnHeadings.Split(ColumnSeparator)
            For i As Integer = 0 To Columns.Length - 1
                word = Columns(i)
                IsVert = False
                If word.StartsWith("^"c) Then
                    word = Mid$(word, 2)
                    IsVert = True
                End If
                Dim td As New RenderText(word, Me.HeaderStyle)
                Me.Cells(0, i).Style.TextAlignVert = C1.C1Preview.AlignVertEnum.Bottom
                If IsVert Then
                    td.Style.TextAngle = 90
                    Me.Cells(0, i).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Left
                    Me.Cells(0, i).Style.TextAlignVert = C1.C1Preview.AlignVertEnum.Center
                Else
                    If Me.Cells(0, i).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Left Then
                        td.Style.Padding.Left = "1mm"
                    ElseIf Me.Cells(0, i).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Right Then
                        td.Style.Padding.Right = "1mm"
                    End If
                End If
                Me.Cells(0, i).RenderObject = td
            Next
            ' Data rows start right under the heading row.
            _CurrentRowIndex = 1
        End Sub

        Public Sub FillCells(ByVal ParamArray args() As String)
            Dim allArgs As String = ""
            For Each arg As String In args
                If allArgs = "" Then
                    allArgs = arg
                Else
                    allArgs &= ColumnSeparator.ToString & arg
                End If
            Next
            FillCells(allArgs)
        End Sub

        ''' <param name="Data">
        ''' The value to be added to the cell as an object
        '''</param>
        Public Sub FillCells(ByVal Data As String)
            ' Each row is appended after the table's existing rows, starting at the cursor's
            ' column.
            Dim c As Integer
            Dim cells() As String
            Dim AddRows As String() = Data.Split(RowSeparator)
            Dim td As RenderText
            Dim firstRow As Integer = Me.Rows.Count
            Dim firstColumn As Integer = CurrentColumnIndex
            For r As Integer = firstRow To firstRow + AddRows.Length - 1
                cells = AddRows(r - firstRow).Split(ColumnSeparator)
                ' The piece at index c goes into column c, so pieces before the starting column
                ' are not placed. With Rows.Count = 3, cursor column 0 and Data "a|b" & Lf &
                ' "c|d", rows 3 and 4 are filled, and the cursor ends at row 4, column 2.
                For c = firstColumn To cells.Length - 1
                    td = New RenderText(cells(c), Me.TextStyle)
                    If Me.Cells(r, c).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Left Then
                        td.Style.Padding.Left = "1mm"
                    ElseIf Me.Cells(r, c).Style.TextAlignHorz = C1.C1Preview.AlignHorzEnum.Right Then
                        td.Style.Padding.Right = "1mm"
                    End If
                    Me.Cells(r, c).RenderObject = td
                Next
                ' c holds the loop's exit value, one past the last piece, or firstColumn when the
                ' loop did not run.
                CurrentColumnIndex = c
                CurrentRowIndex = r
            Next
        End Sub

        ''' <summary>
        ''' The new row goes in before the current last row, so whatever row is kept last stays at
        ''' the end; the cursor moves to the start of the new row.
        ''' </summary>
        Public Sub InsertRow()
            Dim i As Integer = Me.Rows.Count - 1                                'Position of last row
            Me.Rows.Insert(i, 1)
            Me.Rows(i).SplitBehavior = SplitBehaviorEnum.SplitIfLarge
            _CurrentRowIndex = i
            _CurrentColumnIndex = 0
        End Sub

        ''' <summary>
        ''' The column can reach Cols.Count, one past the last column, but never beyond it.
        ''' </summary>
        Public Sub MoveToNextCell()
            If _CurrentColumnIndex < Me.Cols.Count Then
                _CurrentColumnIndex += 1
            End If
        End Sub

        ''' <summary>
        ''' Default property, so grid(i) returns column i.
        ''' </summary>
        Default Public ReadOnly Property Column(ByVal index As Integer) As C1.C1Preview.TableCol
            Get
                Return (Me.Cols(index))
            End Get
        End Property

        Private _ColumnSeparator As Char
        Public Property ColumnSeparator() As Char
            Get
                Return _ColumnSeparator
            End Get
            Set(ByVal value As Char)
                _ColumnSeparator = value
            End Set
        End Property

        Public ReadOnly Property CurrentCell() As C1.C1Preview.TableCell
            Get
                Return Me.Cells(_CurrentRowIndex, _CurrentColumnIndex)
            End Get
        End Property

        ''' <summary>
        ''' Uses the column before the cursor, which is the cell just written by AppendCellText or
        ''' AppendCellObject, since both advance the column after writing.
        ''' </summary>
        Public ReadOnly Property CurrentCellStyle() As C1.C1Preview.Style
            Get
                Return Me.Cells(Me.CurrentRowIndex, Me.CurrentColumnIndex - 1).Style
            End Get
        End Property

        Private _CurrentColumnIndex As Integer
        Public Property CurrentColumnIndex() As Integer
            Get
                Return _CurrentColumnIndex
            End Get
            Set(ByVal value As Integer)
                _CurrentColumnIndex = value
            End Set
        End Property

        Public ReadOnly Property CurrentRow() As C1.C1Preview.TableRow
            Get
                Return Me.Rows(_CurrentRowIndex)
            End Get
        End Property

        Private _CurrentRowIndex As Integer
        Public Property CurrentRowIndex As Integer
            Get
                Return _CurrentRowIndex
            End Get
            Set(value As Integer)
                _CurrentRowIndex = value
            End Set
        End Property

        Private _RowSeparator As Char
        Public Property RowSeparator() As Char
            Get
                Return _RowSeparator
            End Get
            Set(ByVal value As Char)
                _RowSeparator = value
            End Set
        End Property

        ''' <summary>
        ''' Counts columns, not cells.
        ''' </summary>
        Public ReadOnly Property CellCount As Integer
            Get
                Return Me.Cols.Count
            End Get
        End Property

        ''' <summary>
        ''' Set in the constructor; ColumnFormats makes HeaderStyle the parent of the header row and
        ''' headings use it, while data cells use TextStyle.
        ''' </summary>
        Public Property HeaderStyle As Style
        Public Property TextStyle As Style
    End Class
End Namespace
