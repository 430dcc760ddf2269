' Builds printable content for a preview document: an area that collects text blocks, horizontal
' rules and three-part header or footer tables, and measures strings. Each Paragraph overload
' creates a RenderText, links or pads its style and appends it to this area's own children, so
' items print in call order. Measuring briefly attaches a RenderText to the linked document's body
' and then removes it. The linked document must be set, through the document constructor or the
' S1PrintDocument property, before measuring or setting headers and footers.
Imports System.ComponentModel
Imports System.Drawing
Imports C1.C1Preview
Imports BelveNex.Outlines
Imports C1.Win.C1Report
Imports BelveNex.PrintPreview.Extensions

Namespace BelveNex.PrintPreview

''' <summary>
''' This class allows you to render objects to an S1PrintDocument.
''' To add text and change the way it will appear, call the Paragraph method.
''' </summary>
<LicenseProvider(GetType(LicFileLicenseProvider))>
Public Class S1RenderArea
	Inherits C1.C1Preview.RenderArea
	''' <summary>
	''' Style used by TextHeight and TextWidth; the document constructor creates it as a child of
	''' the document style, so it inherits from that style until replaced.
	''' </summary>
	Private _currentStyle As C1.C1Preview.Style
	''' <summary>
	''' Document that measurement and SetPageHeaderFooter work against; the parameterless
	''' constructor leaves it unset.
	''' </summary>
	Private _printDocument As S1PrintDocument
	''' <summary>
	''' Set by StartParagraph; Paragraph and the other members of this class do not read it.
	''' </summary>
	Private _paragraph As C1.C1Preview.RenderParagraph

	Public Sub New()
		MyBase.New()
	End Sub
	Public Sub New(doc As S1PrintDocument)
		_printDocument = doc
		' A new child of the document style starts out inheriting all of that style's settings.
		_currentStyle = _printDocument.Style.Children.Add()
	End Sub

	''' <summary>
	''' Calculate the height of a string, based on document's style.
	''' </summary>
	<Description("Returns the height a string in twips.")>
	Public Function [CalcHeight](Text As String, TextStyle As C1.C1Preview.Style) As Double
		Dim strf As System.Drawing.StringFormat = StringFormat.GenericTypographic
		Dim rt As New RenderText(Text, TextStyle)
		' The text is measured while it sits in the document body, so the document's styles apply
		' to it.
		Dim index As Integer = _printDocument.Body.Children.Add(rt)
		' The text is measured at its own size.
		Dim sz As SizeD = rt.CalcSize(Unit.Auto, Unit.Auto)
		' Removing the probe keeps the measured text out of the printed output.
		_printDocument.Body.Children.Remove(rt)
		Return sz.Height
	End Function

	''' <summary>
	''' Calculate the width a string will occupy.
	''' </summary>
	<Description("Returns the width of a string in twips.")>
	Public Function CalcText(Text As String, TextStyle As C1.C1Preview.Style) As Double
		Dim rtext As RenderText
		Dim strf As System.Drawing.StringFormat = StringFormat.GenericTypographic
		' Same attach, measure and detach sequence as CalcHeight, but it returns the width.
		Try
			rtext = New RenderText(Text, TextStyle)
			Dim index As Integer = _printDocument.Body.Children.Add(rtext)
			Dim sz As SizeD = rtext.CalcSize(Unit.Auto, Unit.Auto)
			_printDocument.Body.Children.Remove(rtext)
			rtext = Nothing
			Return sz.Width
		Catch ex As Exception
			ShowMessage("Cannot measure string '" + Text + "'" + ex.ToString(), MsgBoxStyle.Information)
		End Try
	End Function


	Public Function CreatePageFooter(FooterText As String, style As Style) As RenderTable
		Dim rtblPageFooter As New RenderTable(1, 3)
		Dim AStrings As String()

		' Expects exactly three parts, such as "Report|Page 1|Today", which fill the left, centre
		' and right cells. "A|B" gives only two parts, so the table comes back with empty,
		' unstyled cells.
		AStrings = FooterText.Split("|"c)
		If AStrings.Length = 3 Then
			rtblPageFooter.Cells(0, 0).Text = AStrings(0)
			rtblPageFooter.Cells(0, 1).Text = AStrings(1)
			rtblPageFooter.Cells(0, 2).Text = AStrings(2)
			rtblPageFooter.Cells(0, 0).Style.TextAlignHorz = AlignHorzEnum.Left
			rtblPageFooter.Cells(0, 1).Style.TextAlignHorz = AlignHorzEnum.Center
			rtblPageFooter.Cells(0, 2).Style.TextAlignHorz = AlignHorzEnum.Right
			' Setting both Parent and AmbientParent makes the table inherit ordinary and ambient
			' settings, such as font, from the given style.
			rtblPageFooter.Style.Parent = style
			rtblPageFooter.Style.AmbientParent = style

			If FooterText.Trim() <> "" Then
				' A grey rule above the footer, with a gap beneath it, separates the footer from
				' the page body.
				rtblPageFooter.Style.Borders.Top = New LineDef(0.5 * Inch, Color.DarkGray)
				rtblPageFooter.Style.Spacing.Top = 0.1 * Inch
			End If
		End If
		Return rtblPageFooter
	End Function

	Public Function CreatePageHeader(HeaderText As String, style As Style) As RenderTable
		Dim rtblPageHeader As New RenderTable(1, 3)
		Dim AStrings As String()
		rtblPageHeader = New RenderTable(1, 2)
		' Uses the same "left|centre|right" format as CreatePageFooter.
		AStrings = HeaderText.Split("|"c)
		If AStrings.Length = 3 Then
			rtblPageHeader.Cells(0, 0).Text = AStrings(0)
			rtblPageHeader.Cells(0, 1).Text = AStrings(1)
			rtblPageHeader.Cells(0, 2).Text = AStrings(2)
			rtblPageHeader.Cells(0, 0).Style.TextAlignHorz = AlignHorzEnum.Left
			rtblPageHeader.Cells(0, 1).Style.TextAlignHorz = AlignHorzEnum.Center
			rtblPageHeader.Cells(0, 2).Style.TextAlignHorz = AlignHorzEnum.Right
			rtblPageHeader.Style.Parent = style
			rtblPageHeader.Style.AmbientParent = style
			' A rule below the header, with spacing after it, separates the header from the body.
			rtblPageHeader.Style.Borders.Bottom = New LineDef(0.5 * Inch, Color.DarkGray)
			rtblPageHeader.Style.Spacing.Bottom = 0.1 * Inch
		End If
		Return rtblPageHeader
	End Function

	<Description("Renders text at the end of current line.")>
	Public Overloads Function Paragraph(value As String, style As Style, paddingLeft As Unit) As RenderObject
		' Unlike the other overloads, this one passes the style to the RenderText constructor
		' instead of linking it as Parent and AmbientParent.
		Dim rdr = New RenderText(value, style)
		rdr.Style.Padding.Left = paddingLeft
		' Appending to this area's children places the text after any earlier content, so output
		' follows call order.
		Dim index As Integer = Me.Children.Add(rdr)
		Return rdr
	End Function
	<Description("Renders text at the end of current line.")>
	Public Overloads Function Paragraph(value As String, paddingLeft As Unit) As RenderObject
		Dim rdr = New RenderText()
		rdr.Text = value
		rdr.Style.Padding.Left = paddingLeft
		Dim index As Integer = Me.Children.Add(rdr)
		Return rdr
	End Function
	<Description("Renders text at the end of current line.")>
	Public Overloads Function Paragraph(value As String) As RenderObject
		Dim rdr = New RenderText With {
				.Text = value
		}
		Dim index As Integer = Me.Children.Add(rdr)
		Return rdr
	End Function
	Public Overloads Function Paragraph(value As String, PaddingLeft As Unit, PaddingTop As Unit, PaddingBottom As Unit) As RenderObject
		Dim rdr = New RenderText()
		rdr.Text = value
		With rdr
			.Style.Padding.Left = PaddingLeft
			.Style.Padding.Top = PaddingTop
			.Style.Padding.Bottom = PaddingBottom
		End With

		Me.Children.Add(rdr)
		Return rdr
	End Function

	Public Overloads Function Paragraph(value As String, style As Style, PaddingLeft As Unit, PaddingTop As Unit, PaddingBottom As Unit) As RenderObject
		Dim rdr = New RenderText()
		rdr.Text = value
		With rdr
			' The text inherits from the given style, while the padding is set on its own style
			' and does not change the shared one.
			.Style.Parent = style
			.Style.AmbientParent = style
			.Style.Padding.Left = PaddingLeft
			.Style.Padding.Top = PaddingTop
			.Style.Padding.Bottom = PaddingBottom
		End With

		Dim index As Integer = Me.Children.Add(rdr)
		Return rdr
	End Function
	Public Overloads Function Paragraph(text As String, style As C1.C1Preview.Style) As RenderObject
		Dim rt = New RenderText
		rt.Text = text
		With rt
			.Style.Parent = style
			.Style.AmbientParent = style
		End With
		Dim index As Integer = Me.Children.Add(rt)
		Return rt
	End Function
	Public Overloads Function Paragraph(text As String, style As C1.C1Preview.Style, paddingTop As Unit, paddingBottom As Unit) As RenderObject
		Dim rt = New RenderText
		rt.Text = text
		With rt
			.Style.Parent = style
			.Style.AmbientParent = style
			.Style.Padding.Top = paddingTop
			.Style.Padding.Bottom = paddingBottom
		End With
		Me.Children.Add(rt)
		Return rt
	End Function

	Public Sub SetPageHeaderFooter(HeaderText As String, FooterText As String, Columns As Integer, ForceLandscape As Boolean, StartNewPage As Boolean)
		' Hands the whole job to the linked document; nothing happens in this area.
		_printDocument.SetPageHeaderFooter(HeaderText, FooterText, Columns, ForceLandscape, StartNewPage)
	End Sub

	Public Sub StartParagraph(Style As C1.C1Preview.Style)
		' Replaces any earlier paragraph and does not add it to the children.
		_paragraph = New RenderParagraph(Style)
	End Sub

	Public Property CurrentStyle() As C1.C1Preview.Style
		Get
			Return _currentStyle
		End Get
		Set(ByVal Value As C1.C1Preview.Style)
			_currentStyle = Value
		End Set
	End Property

	Public Property S1PrintDocument() As S1PrintDocument
		Get
			Return _printDocument
		End Get
		Set(ByVal Value As S1PrintDocument)
			_printDocument = Value
		End Set
	End Property

	<Description("Returns the height of a string, in twips.")>
	Default Public ReadOnly Property [TextHeight](Text As String) As Double
		Get
			Return CalcHeight(Text, _currentStyle)
		End Get
	End Property

	Public ReadOnly Property TextWidth(Text As String) As Double
		Get
			Return CalcText(Text, _currentStyle)
		End Get
	End Property

	Public Sub RenderLine(color As Color, Thickness As Unit, PaddingTop As Unit, PaddingBottom As Unit)
		' An empty table that only has a top border prints as a horizontal rule, with PaddingTop
		' and PaddingBottom setting the space above and below it.
		Dim rtab = New RenderTable
		With rtab
			.Style.Padding.Top = PaddingTop
			.Style.Padding.Bottom = PaddingBottom
			.Style.Borders.Top = New LineDef(Thickness, color)
		End With

		Dim index As Integer = Me.Children.Add(rtab)
	End Sub


End Class
End Namespace
