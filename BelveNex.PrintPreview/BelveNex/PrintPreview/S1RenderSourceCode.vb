Imports System.ComponentModel
Imports C1.C1Preview
Imports BelveNex.Outlines

Namespace BelveNex.PrintPreview
''' <summary>
''' The listing of one source file: a table with one row per printed line holding the line
''' label, the outline mark, four connection-line columns, the code as coloured segments and a
''' continuation marker for wrapped lines. The first and the last row repeat at the top and the
''' bottom of every page and letter the connection lines that run on over the page break. A
''' collapsed outline prints its banner instead of its code unless OutputCodeInClosedOutlines.
''' </summary>
<LicenseProvider(GetType(LicFileLicenseProvider))>
Public Class S1RenderSourceCode
    Inherits S1RenderGrid

    Private Const COL_LINE_NUMBER As Integer = 0
    Private Const COL_OUTLINE_MARK As Integer = 1
    Private Const COL_FIRST_CONNECTION As Integer = 2
    Private Const CONNECTION_COLUMNS As Integer = 4
    Private Const COL_CODE As Integer = 6
    Private Const COL_MARKER As Integer = 7
    Private Const CONNECTION_USERDATA As String = "1 DarkGray"

    ''' <summary>
    ''' A connection line being drawn: its column, first row, and the source line it ends on
    ''' (0 when it ends by MarkConnection).
    ''' </summary>
    Private Class OpenConnection
        Friend Column As Integer
        Friend StartRow As Integer
        Friend EndLine As Integer
    End Class

    Private m_PrintDocument As S1PrintDocument
    Private m_Outlines As SortedList
    Private m_OutputCodeInClosedOutlines As Boolean
    Private m_Connections As New List(Of OpenConnection)
    Private m_Line As RenderParagraph
    Private m_HiddenToLine As Integer
    Private m_LineNumberStyle As C1.C1Preview.Style
    Private m_LabelStyle As C1.C1Preview.Style
    Private m_CodeStyle As C1.C1Preview.Style
    Private m_BannerStyle As C1.C1Preview.Style

    Public Sub New(ByVal objOutputCanvas As S1RenderArea)
        MyBase.New(objOutputCanvas)
        m_PrintDocument = objOutputCanvas.S1PrintDocument
        m_LineNumberStyle = StyleFor(enFonts.TOKEN_Line_Numbers)
        m_LabelStyle = StyleFor(enFonts.TOKEN_Line_Labels)
        m_CodeStyle = StyleFor(enFonts.TOKEN_Source_Code)
        m_BannerStyle = StyleFor(enFonts.TOKEN_Outline_Banner)

        Me.Cols(COL_LINE_NUMBER).Width = "12mm"
        Me.Cols(COL_OUTLINE_MARK).Width = "4mm"
        For intX As Integer = 0 To CONNECTION_COLUMNS - 1
            Me.Cols(COL_FIRST_CONNECTION + intX).Width = "3mm"
        Next
        Me.Cols(COL_MARKER).Width = "8mm"
        Me.Cols(COL_LINE_NUMBER).Style.TextAlignHorz = AlignHorzEnum.Right

        ' Row 0 heads every page, row 1 ends every page; lines are inserted in between.
        LabelRow(0)
        LabelRow(1)
        Me.RowGroups(0, 1).Header = TableHeaderEnum.Page
        Me.RowGroups(1, 1).Footer = TableFooterEnum.Page
    End Sub

    Private Sub LabelRow(ByVal Row As Integer)
        For intX As Integer = 0 To CONNECTION_COLUMNS - 1
            Dim label As New s1RenderConnectionLineLabel
            label.Style.Parent = m_LabelStyle
            Me.Cells(Row, COL_FIRST_CONNECTION + intX).RenderObject = label
        Next
        Me.Cells(Row, COL_CODE).RenderObject = New RenderText("", m_LabelStyle)
    End Sub

    ''' <summary>
    ''' The document's style for a font id, or the text style when the fonts hold none.
    ''' </summary>
    Private Function StyleFor(ByVal StyleId As enFonts) As C1.C1Preview.Style
        If m_PrintDocument.Styles.Contains([Enum].GetName(GetType(enFonts), StyleId)) Then Return m_PrintDocument.getStyle(StyleId)
        Return Me.TextStyle
    End Function

    ''' <summary>
    ''' Outlines by their 1-based start line (BelveNex.Outlines' Outline); Nothing when the file has none.
    ''' </summary>
    Public Property OutlinesByStartLineNumber() As SortedList
        Get
            Return m_Outlines
        End Get
        Set(ByVal Value As SortedList)
            m_Outlines = Value
        End Set
    End Property

    Public Property OutputCodeInClosedOutlines() As Boolean
        Get
            Return m_OutputCodeInClosedOutlines
        End Get
        Set(ByVal Value As Boolean)
            m_OutputCodeInClosedOutlines = Value
        End Set
    End Property

    ''' <summary>
    ''' The connection lines' "width color" (see S1RenderConnectionLine); empty draws none.
    ''' </summary>
    Public Property ConnectionLineFormat() As String = CONNECTION_USERDATA

    ''' <summary>
    ''' Starts the printed line of source line LineNumber (1-based). Returns False when the line
    ''' is not printed (inside a collapsed outline, whose banner is printed at its start line);
    ''' segments added then are dropped.
    ''' </summary>
    Public Function AddLine(ByVal LineNumber As Integer, Optional ByVal Label As String = Nothing) As Boolean
        m_Line = Nothing
        If LineNumber <= m_HiddenToLine Then Return False
        CloseConnections(LineNumber - 1)

        Dim objOutline As Outline = Nothing
        If m_Outlines IsNot Nothing AndAlso m_Outlines.ContainsKey(LineNumber) Then objOutline = CType(m_Outlines(LineNumber), Outline)

        NewRow(If(Label, CStr(LineNumber)))
        If objOutline IsNot Nothing AndAlso objOutline.IsCollapsed AndAlso Not m_OutputCodeInClosedOutlines Then
            MarkOutline(enOutlineKind.Closed)
            Dim banner As String = If(String.IsNullOrEmpty(objOutline.BannerText), "...", objOutline.BannerText)
            Me.Cells(CurrentRowIndex, COL_CODE).RenderObject = New RenderText(banner, m_BannerStyle)
            m_HiddenToLine = objOutline.EndLine
            Return False
        End If

        m_Line = New RenderParagraph(m_CodeStyle)
        Me.Cells(CurrentRowIndex, COL_CODE).RenderObject = m_Line
        If objOutline IsNot Nothing Then
            MarkOutline(If(objOutline.IsCollapsed, enOutlineKind.Closed, enOutlineKind.Open))
            OpenConnectionAt(objOutline.EndLine)
        End If
        CloseConnections(LineNumber)
        Return True
    End Function

    ''' <summary>
    ''' Adds a piece of the current line in its style (the source code style when Nothing).
    ''' </summary>
    Public Sub AddSegment(ByVal Text As String, ByVal SegmentStyle As C1.C1Preview.Style)
        If m_Line Is Nothing Then Return
        m_Line.Content.AddText(Text, If(SegmentStyle, m_CodeStyle))
    End Sub

    ''' <summary>
    ''' Marks the current line in a connection: Open starts a line in the next free column, Close
    ''' ends the innermost one here, OpenClose does both on this line alone.
    ''' </summary>
    Public Sub MarkConnection(ByVal Kind As ConnectionKind)
        If m_Line Is Nothing Then Return
        Select Case Kind
            Case ConnectionKind.Open
                OpenConnectionAt(0)
            Case ConnectionKind.OpenClose
                OpenConnectionAt(0)
                m_Connections.RemoveAt(m_Connections.Count - 1)
            Case ConnectionKind.Close
                For intX As Integer = m_Connections.Count - 1 To 0 Step -1
                    If m_Connections(intX).EndLine = 0 Then m_Connections.RemoveAt(intX) : Exit For
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Divides the listing before the current line: with a line over it, or by starting it on a
    ''' new page.
    ''' </summary>
    Public Sub AddDivider(ByVal Divider As S1RenderDivider)
        If CurrentRowIndex < 1 Then Return
        Select Case Divider.Kind
            Case S1RenderDivider.DIVIDER_Kind.DIVIDER_LINE
                Me.CurrentRow.Style.Borders.Top = New LineDef(New Unit(Divider.LineThickness, UnitTypeEnum.Point), Divider.LineColor)
            Case S1RenderDivider.DIVIDER_Kind.DIVIDER_NEW_PAGE
                Me.CurrentRow.BreakBefore = BreakEnum.Page
        End Select
    End Sub

    Private Sub NewRow(ByVal Label As String)
        InsertRow()
        Me.Cells(CurrentRowIndex, COL_LINE_NUMBER).RenderObject = New RenderText(Label, m_LineNumberStyle)
        Me.Cells(CurrentRowIndex, COL_MARKER).RenderObject = New S1RenderContinuationMarker
        ' Every line has its connection cells, so the labels' upward search stops at the first.
        For intX As Integer = 0 To CONNECTION_COLUMNS - 1
            Me.Cells(CurrentRowIndex, COL_FIRST_CONNECTION + intX).SpanRows = 1
        Next
        For Each objConnection As OpenConnection In m_Connections
            If objConnection.Column >= 0 Then Me.Cells(objConnection.StartRow, objConnection.Column).SpanRows = CurrentRowIndex - objConnection.StartRow + 1
        Next
    End Sub

    Private Sub MarkOutline(ByVal Kind As enOutlineKind)
        Dim sMark As String = If(Kind = enOutlineKind.Closed, "+", "-")
        Me.Cells(CurrentRowIndex, COL_OUTLINE_MARK).RenderObject = New RenderText(sMark, m_LabelStyle)
    End Sub

    Private Sub OpenConnectionAt(ByVal EndLine As Integer)
        Dim objConnection As New OpenConnection With {.Column = -1, .StartRow = CurrentRowIndex, .EndLine = EndLine}
        For intX As Integer = COL_FIRST_CONNECTION To COL_FIRST_CONNECTION + CONNECTION_COLUMNS - 1
            If Not m_Connections.Exists(Function(c) c.Column = intX) Then objConnection.Column = intX : Exit For
        Next
        If objConnection.Column >= 0 AndAlso Not String.IsNullOrEmpty(ConnectionLineFormat) Then
            Dim line As New S1RenderConnectionLine With {.UserData = ConnectionLineFormat}
            Me.Cells(CurrentRowIndex, objConnection.Column).RenderObject = line
        End If
        m_Connections.Add(objConnection)
    End Sub

    ''' <summary>
    ''' Ends the outline connections whose end line is at or before LastLine.
    ''' </summary>
    Private Sub CloseConnections(ByVal LastLine As Integer)
        m_Connections.RemoveAll(Function(c) c.EndLine > 0 AndAlso c.EndLine <= LastLine)
    End Sub

End Class
End Namespace
