' Wraps the ComponentOne C1PrintDocument with fixed page defaults, text-measurement helpers,
' printer and paper-size queries, page header and footer builders, and a style registry built from
' font items. Styles are created either in bulk through the Fonts setter or one at a time through
' AddStyle. Each new style is a child of the root Style and is recorded twice: in Styles under its
' font-item name, and in mStylesCollection under a font/colour composite key. The getStyle
' overloads read those registries. SetPageHeaderFooter asks for the page header and footer styles,
' so Fonts should be assigned before it is called. The measurement methods add a RenderText to
' Body only long enough to size it.
Imports C1.C1Preview
Imports System.ComponentModel
Imports System.Drawing.Printing

Namespace BelveNex.PrintPreview

    <LicenseProvider(GetType(System.ComponentModel.LicFileLicenseProvider))>
    Public Class S1PrintDocument : Inherits C1PrintDocument : Implements IDisposable

        ''' <summary>
        ''' Prefix written into the error log entries of the measurement methods.
        ''' </summary>
        Private Const ModuleName As String = "S1PrintDocument"

        ''' <summary>
        ''' Backing flag for IsEmpty; the constructor sets it to True and nothing else in this class
        ''' changes it.
        ''' </summary>
        Private _EmptyDocument As Boolean
        Private _printer As String
        ''' <summary>
        ''' Maps a font-item name (FontFor, or the font dictionary key) to its Style. VB Collection
        ''' keys ignore case, which lets getStyle find entries by upper-cased enum names.
        ''' </summary>
        Public Styles As New Collection
        ''' <summary>
        ''' Keyed by FONT|SIZE|TEXTCOLOR|BACKCOLOR|BOLD in upper case. Only the first Style stored
        ''' under a key is kept, so font items that look identical share one entry.
        ''' </summary>
        Private mStylesCollection As New Collection

        'MODULE ONLY SETTINGS
        Private _isReg As Boolean
        ''' <summary>
        ''' Backing field for roLineNumber; this class only stores and returns it.
        ''' </summary>
        Private _roLineNumber As RenderObject

        'TEXTSTYLE CACHE/RECYCLER
        Private cacheStyle As C1.C1Preview.Style = Nothing
        ''' <summary>
        ''' CharWidth keeps the last Style it measured and that width here. A later call whose style
        ''' matches on font name, size, bold and italic gets cachedValue without measuring again.
        ''' </summary>
        Private cachedValue As Double

        ''' <summary>
        ''' Sets the Default page layout to colour, portrait, Letter paper with two-inch margins on
        ''' every side. It makes twips both the default and the resolved unit, which is why the
        ''' measurement descriptions speak of twips.
        ''' </summary>
        Public Sub New()
            With Me.PageLayouts.Default.PageSettings
                .Color = True
                .Landscape = False
                .PaperKind = PaperKind.Letter
                .BottomMargin = New Unit(2, UnitTypeEnum.Inch)
                .LeftMargin = New Unit(2, UnitTypeEnum.Inch)
                .RightMargin = New Unit(2, UnitTypeEnum.Inch)
                .TopMargin = New Unit(2, UnitTypeEnum.Inch)
            End With
            AllowNonReflowableDocs = True
            PageLayouts.PrintFooterOnFirstPage = True
            PageLayouts.PrintHeaderOnFirstPage = True
            ' Tags embedded in text are delimited by parentheses instead of the library's default
            ' delimiters.
            TagOpenParen = "("
            TagCloseParen = ")"
            ResolvedUnit = UnitTypeEnum.TWIPS
            DefaultUnit = UnitTypeEnum.TWIPS
            ' Page settings default from the printer and text is measured against printer metrics,
            ' so the widths from CharWidth and CalcText follow printed output.
            UsePrinterForDefaultPageSettings = True
            MeasurementDevice = MeasurementDeviceEnum.Printer
            ' The document starts flagged as empty; callers read and change the flag through
            ' IsEmpty.
            IsEmpty = True
        End Sub


        ''' <summary>
        ''' Free-form identifier. Dispose writes it to the verbose log so a disposed document can be
        ''' traced.
        ''' </summary>
        <Description("Returns or sets the document ID.")> _
        Public Property ID() As String
            Get
                Return _docID
            End Get
            Set(ByVal Value As String)
                _docID = Value
            End Set
        End Property
        Private _docID As String

        ''' <summary>
        ''' Reads and writes the colour setting of the current PageLayout, not the Default layout
        ''' the constructor configured. The same holds for Landscape, the margin properties and
        ''' PaperKind below.
        ''' </summary>
        <Description("Returns or sets the color mode on color printers.")> _
        Property ColorMode() As Boolean
            Get
                Return Me.PageLayout.PageSettings.Color
            End Get
            Set(ByVal Value As Boolean)
                Me.PageLayout.PageSettings.Color = Value
            End Set
        End Property

        ''' <summary>
        ''' Measures one "%" in the given style and uses it as a per-character width. Only one
        ''' result is cached. Example: measuring Consolas 10 regular stores its width; a later call
        ''' with another Style that is also Consolas 10 regular returns that width at once, while
        ''' Consolas 12 is measured and replaces the cache. Text colour and underline play no part
        ''' in the match.
        ''' </summary>
        <Description("Returns the width of a string in twips.")> _
        Public Function CharWidth(ByVal TextStyle As C1.C1Preview.Style) As Double
            Dim sf As StringFormat = StringFormat.GenericTypographic
            Dim DoCalc As Boolean = True
            ' size of this string should recalculated?
            If cacheStyle IsNot Nothing Then
                If cacheStyle.FontName = TextStyle.FontName AndAlso cacheStyle.FontSize = TextStyle.FontSize AndAlso cacheStyle.FontBold = TextStyle.FontBold AndAlso cacheStyle.FontItalic = TextStyle.FontItalic Then DoCalc = False
            End If
            If (DoCalc = False) Then Return cachedValue

            Dim Result As Double
            Try
                ' The RenderText sits in Body only while CalcSize runs and is removed straight
                ' after, so measuring leaves no content in the printed document.
                Dim rt As New RenderText("%", TextStyle)
                Dim idx As Integer = Body.Children.Add(rt)
                Dim n As SizeD = rt.CalcSize(Unit.Char, Unit.Char)
                Body.Children.Remove(rt) : rt = Nothing
                ' return the result
                Result = n.Width
            Catch ex As Exception
                ' On failure the error is logged and Result stays 0; that 0 is still cached for
                ' this style below.
                _logger.WriteErrorEntry(ModuleName + "::CalcText()" + ex.ToString)
            End Try
            cacheStyle = TextStyle
            cachedValue = Result
            Return Result
        End Function

        ''' <summary>
        ''' Uses the same add, measure and remove sequence as CharWidth, but for any text and with
        ''' no cache, so every call measures. A failure is logged and 0 is returned.
        ''' </summary>
        <Description("Returns the width of a string in twips.")> _
        Public Function CalcTextUsingC1TextLine(ByVal Text As String, ByVal TextStyle As C1.C1Preview.Style) As Double
            Dim sf As StringFormat = StringFormat.GenericTypographic
            Dim Result As Double
            Try
                Dim rt As New RenderText(Text, TextStyle)
                Dim idx As Integer = Body.Children.Add(rt)
                Dim n As SizeD = rt.CalcSize(Unit.Char, Unit.Char)
                Body.Children.Remove(rt) : rt = Nothing
                Result = n.Width
            Catch ex As Exception
                _logger.WriteErrorEntry(ModuleName + "::CalcText()" + ex.ToString)
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Behaves the same as CalcTextUsingC1TextLine: the text is measured in the given style
        ''' inside this document's Body, and 0 is returned if measuring throws.
        ''' </summary>
        <Description("Returns the width of a string in twips.")> _
        Public Function CalcText(ByVal Text As String, ByVal TextStyle As C1.C1Preview.Style) As Double
            Dim sf As StringFormat = StringFormat.GenericTypographic
            Dim Result As Double
            Try
                Dim rt As New RenderText(Text, TextStyle)
                Dim idx As Integer = Body.Children.Add(rt)
                Dim n As SizeD = rt.CalcSize(Unit.Char, Unit.Char)
                Body.Children.Remove(rt) : rt = Nothing
                Result = n.Width
            Catch ex As Exception
                _logger.WriteErrorEntry(ModuleName + "::CalcText()" + ex.ToString)
            End Try
            Return Result
        End Function

        ''' <summary>
        ''' Measures with a Font instead of a Style, inside a throwaway C1PrintDocument whose
        ''' resolved unit is twips, so this document's Body is never touched. Any exception is
        ''' swallowed and 0 is returned.
        ''' </summary>
        Private Function CalcText(ByVal szText As String, ByVal fntText As Drawing.Font) As Double
            Dim rt As RenderText = Nothing
            Dim xResult As Double = 0
            Try
                Dim rpt As New C1.C1Preview.C1PrintDocument
                rt = New RenderText(szText, fntText)
                rpt.ResolvedUnit = UnitTypeEnum.TWIPS
                Dim idx As Integer = rpt.Body.Children.Add(rt)
                xResult = rt.CalcSize(Unit.Auto, Unit.Auto).Width
                rpt.Dispose()
            Catch ex As Exception
            End Try
            Return xResult
        End Function

        Property IsEmpty() As Boolean
            Get
                Return _EmptyDocument
            End Get
            Set(ByVal Value As Boolean)
                _EmptyDocument = Value
            End Set
        End Property

        ''' <summary>
        ''' Shadows the base member so callers get the orientation of the current PageLayout.
        ''' </summary>
        <Browsable(False), DefaultValue(False), Description("Returns or sets the paper orientation.")> _
        Public Shadows Property Landscape() As [Boolean]
            Get
                Return Me.PageLayout.PageSettings.Landscape
            End Get
            Set(ByVal Value As [Boolean])
                Me.PageLayout.PageSettings.Landscape = Value
            End Set
        End Property

        ''' <summary>
        ''' Margins are Unit values, so callers may give them in any unit; the constructor's default
        ''' is two inches.
        ''' </summary>
        <Description("Returns or sets the Bottom margin, in twips.")> _
        Public Shadows Property MarginBottom() As Unit
            Get
                Return Me.PageLayout.PageSettings.BottomMargin
            End Get
            Set(ByVal Value As Unit)
                Me.PageLayout.PageSettings.BottomMargin = Value
            End Set
        End Property

        <Description("Returns or sets the left margin, in twips.")> _
        Public Shadows Property MarginLeft() As Unit
            Get
                Return Me.PageLayout.PageSettings.LeftMargin
            End Get
            Set(ByVal Value As Unit)
                Me.PageLayout.PageSettings.LeftMargin = Value
            End Set
        End Property

        <Description("Returns or sets the right margin, in twips.")> _
        Public Shadows Property MarginRight() As Unit
            Get
                Return Me.PageLayout.PageSettings.RightMargin
            End Get
            Set(ByVal Value As Unit)
                Me.PageLayout.PageSettings.RightMargin = Value
            End Set
        End Property

        <Description("Returns or sets the Top margin, in twips.")> _
        Public Shadows Property MarginTop() As Unit
            Get
                Return Me.PageLayout.PageSettings.TopMargin
            End Get
            Set(ByVal Value As Unit)
                Me.PageLayout.PageSettings.TopMargin = Value
            End Set
        End Property

        ''' <summary>
        ''' Despite its description, this gets and sets the paper kind of the current PageLayout and
        ''' does no availability check.
        ''' </summary>
        <Description("Returns whether a given page size is available on the current printer.")> _
        Public Shadows Property PaperKind() As PaperKind
            Get
                Return Me.PageLayout.PageSettings.PaperKind
            End Get
            Set(ByVal Value As PaperKind)
                Me.PageLayout.PageSettings.PaperKind = Value
            End Set
        End Property

        ''' <summary>
        ''' Only stores the name; nothing in this class passes it to the page settings or to
        ''' PaperSizes.
        ''' </summary>
        <Description("Get/set the name of the current printer.")> _
        Public Shadows Property Printer() As String
            Get
                Return _printer
            End Get
            Set(ByVal Value As String)
                _printer = Value
            End Set
        End Property

        ''' <summary>
        ''' Builds a new Collection on every read, with each installed printer name as both item and
        ''' key. Collection.Add throws on a duplicate key.
        ''' </summary>
        <Description("Returns a list of installed printers.")> _
        Public ReadOnly Property Printers() As Collection
            Get
                Dim c1Printers As New Collection
                Dim sPrinter As String
                Dim nCount As Integer
                For nCount = 0 To Drawing.Printing.PrinterSettings.InstalledPrinters.Count - 1
                    sPrinter = Drawing.Printing.PrinterSettings.InstalledPrinters(nCount)
                    c1Printers.Add(sPrinter, sPrinter)
                Next
                Return c1Printers
            End Get
        End Property

        ''' <summary>
        ''' True only when BusyState is Finished; any other state, such as generation still running,
        ''' gives False.
        ''' </summary>
        <Description("Returns true if c1Printer is ready for use.")> _
        Public Shadows ReadOnly Property Ready() As Boolean
            Get
                Return (Me.BusyState = BusyStateEnum.Finished)
            End Get
        End Property

        ''' <summary>
        ''' The setter stores into _isReg, but the getter returns False whatever was assigned.
        ''' </summary>
        Public Shadows Property isReg() As Boolean
            Get
                Return False
            End Get
            Set(ByVal Value As Boolean)
                _isReg = Value
            End Set
        End Property

        Public Shadows Property roLineNumber() As RenderObject
            Get
                Return _roLineNumber
            End Get
            Set(ByVal Value As RenderObject)
                _roLineNumber = Value
            End Set
        End Property

        ''' <summary>
        ''' Works on the document's root Style, the parent under which AddStyle and Fonts create
        ''' their child styles.
        ''' </summary>
        <Description("Returns or sets the color used to print text.")> _
        Public Shadows Property TextColor() As Color
            Get
                Return Style.TextColor
            End Get
            Set(ByVal Value As Color)
                Style.TextColor = Value
            End Set
        End Property

        ''' <summary>
        ''' Registers an image loaded from filename in the document Dictionary under key. If the key
        ''' already exists, nothing is loaded and the existing image stays.
        ''' </summary>
        Public Sub AddImage(ByVal key As String, ByVal filename As String)
            If (Dictionary.IndexOfName(key) < 0) Then Dictionary.Add(New DictionaryImage(key, Drawing.Image.FromFile(filename)))
        End Sub

        ''' <summary>
        ''' The same rule applies to an Image already in memory: the first image registered under a
        ''' key wins.
        ''' </summary>
        Public Sub AddImage(ByVal key As String, ByVal image As Drawing.Image)
            If (Dictionary.IndexOfName(key) < 0) Then Dictionary.Add(New DictionaryImage(key, image))
        End Sub



        ''' <summary>
        ''' Builds a child of the root Style from one font item and registers it in both
        ''' collections. A white background is stored as transparent, and with ColorMode off the
        ''' text becomes black on transparent. Example: Consolas, 10, named Black on White, bold
        ''' gives the key CONSOLAS|10|BLACK|TRANSPARENT|TRUE.
        ''' </summary>
        Public Sub AddStyle(ByVal objFontItem As clsFontItem, ByVal ColorMode As Boolean)
            Dim oStyle As C1.C1Preview.Style
            Dim sName As String = ""
            Try
                oStyle = Style.Children.Add()
                With oStyle
                    .FontName = objFontItem.Name
                    .FontSize = CSng(objFontItem.Size)
                    .FontItalic = objFontItem.Italic
                    .FontBold = objFontItem.Bold
                    .FontUnderline = objFontItem.Underline
                    If (objFontItem.Background = Color.Transparent) Then
                        .BackColor = Color.Transparent
                    Else
                        .BackColor = objFontItem.Background
                    End If
                    .TextColor = objFontItem.Foreground
                    'UNCERTAIN CODE: WHY SO MANY WHITE BACKGROUND FIELDS?
                    If (.BackColor = Color.White) Then .BackColor = Color.Transparent
                    If (Not ColorMode) Then
                        .TextColor = Color.Black
                        .BackColor = Color.Transparent
                    End If
                    'Update collection
                End With

                ' Removing the old entry first lets a re-added font item replace its Style instead
                ' of making Collection.Add throw on the duplicate key.
                If Styles.Contains(objFontItem.FontFor) Then
                    Styles.Remove(objFontItem.FontFor)
                End If

                Styles.Add(oStyle, objFontItem.FontFor)
                Dim key As String = String.Format("{0}|{1}|{2}|{3}|{4}", oStyle.FontName, oStyle.FontSize, oStyle.TextColor.Name, oStyle.BackColor.Name, oStyle.FontBold).ToUpper(_defaultCulture)
                ' If the composite key is already present, the original Style keeps it; the new
                ' Style can then be reached only through Styles.
                If Not Me.mStylesCollection.Contains(key) Then Me.mStylesCollection.Add(oStyle, key)
            Catch vError As Exception
                Call LogException(vError, sName)
            End Try
        End Sub

        ''' <summary>
        ''' Builds a one-row, three-column table from text split on '|': left, centred and
        ''' right-aligned cells that take parentStyle, with a dark grey rule and spacing of ten
        ''' times TWIPS on top. Text that does not split into exactly three parts gives an empty,
        ''' unstyled table. SetPageHeaderFooter uses it for the page footer.
        ''' </summary>
        Private Function CreateParagraphOld(ByVal text As String, ByVal parentStyle As C1.C1Preview.Style) As RenderTable
            ' create the paragraph
            Dim p As New RenderTable(1, 3)
            Dim rows() As String = text.Split(New Char() {"|"c})
            If (rows.Length = 3) Then
                p.Cells(0, 0).Text = rows(0)
                p.Cells(0, 1).Text = rows(1)
                p.Cells(0, 2).Text = rows(2)
                ' .. can use string data to set most other properties
                p.Cells(0, 0).Style.TextAlignHorz = AlignHorzEnum.Left
                p.Cells(0, 1).Style.TextAlignHorz = AlignHorzEnum.Center
                p.Cells(0, 2).Style.TextAlignHorz = AlignHorzEnum.Right
                p.Style.Parent = parentStyle
                ' Both links are set because the library takes ambient properties, such as font
                ' and colour, from AmbientParent and non-ambient ones from Parent.
                p.Style.AmbientParent = parentStyle
                If (text.Trim <> " ") Then
                    p.Style.Borders.Top = New LineDef(TWIPS, Color.DarkGray)
                    p.Style.Spacing.Top = TWIPS * 10
                End If
            End If
            Return p
        End Function  'called from SetPageHeader


        ''' <summary>
        ''' Header counterpart of CreateParagraphOld. It uses the same three-part layout split on
        ''' '|' and the same style links, but puts the dark grey rule and the spacing below the text
        ''' instead of above.
        ''' </summary>
        Private Function CreateParagraph(ByVal text As String, ByVal parentStyle As C1.C1Preview.Style) As RenderTable
            Dim p As New RenderTable(1, 3)
            p = New RenderTable(1, 2)
            Dim rows() As String = text.Split(New Char() {"|"c})
            If (rows.Length = 3) Then
                p.Cells(0, 0).Text = rows(0)
                p.Cells(0, 1).Text = rows(1)
                p.Cells(0, 2).Text = rows(2)
                p.Cells(0, 0).Style.TextAlignHorz = AlignHorzEnum.Left
                p.Cells(0, 1).Style.TextAlignHorz = AlignHorzEnum.Center
                p.Cells(0, 2).Style.TextAlignHorz = AlignHorzEnum.Right
                p.Style.Parent = parentStyle
                p.Style.AmbientParent = parentStyle
                p.Style.Borders.Bottom = New LineDef(TWIPS, Color.DarkGray)
                p.Style.Spacing.Bottom = TWIPS * 10
            End If
            Return p
        End Function

        ''' <summary>
        ''' Looks up mStylesCollection with a FOREGROUND|BACKGROUND|BOLD key, upper-cased with '#'
        ''' removed. With ColorMode off the colours become Black and Transparent, and an empty
        ''' background counts as Transparent. Example: ("#FF0000", "", True, True) gives
        ''' FF0000|TRANSPARENT|TRUE. Returns Nothing when the key is absent; this overload never
        ''' creates a style.
        ''' </summary>
        Public Function getStyle(ByVal Foreground As String, ByVal Background As String, ByVal Bold As Boolean, ByVal ColorMode As Boolean) As C1.C1Preview.Style
            Dim sKey As String = ""
            Dim oStyle As C1.C1Preview.Style = Nothing
            Try
                If Not ColorMode Then
                    Foreground = Color.Black.Name
                    Background = Color.Transparent.Name
                End If
                If Background = vbNullString Then Background = Color.Transparent.Name
                Dim key As String = String.Format("{0}|{1}|{2}", Foreground, Background, Bold).ToUpper(_defaultCulture).Replace("#", String.Empty)
                ' The key is wrapped in bars only for the log entry.
                sKey = String.Format("|{0}|", key)
                If (Me.mStylesCollection.Contains(key)) Then oStyle = Me.mStylesCollection.Item(key)
            Catch vError As Exception
                Call LogException(vError, sKey)
            End Try

            Return oStyle
        End Function

        ''' <summary>
        ''' Unlike the other overloads, this one creates the style when none matches. With ColorMode
        ''' off it overwrites the caller's objFontItem colours with black and transparent before
        ''' building the key, so the caller's item is changed.
        ''' </summary>
        Public Function getStyle(ByVal objFontItem As clsFontItem, ByVal ColorMode As Boolean) As C1.C1Preview.Style
            Dim sKey As String = ""
            Dim oStyle As C1.C1Preview.Style = Nothing

            Try
                If Not ColorMode Then
                    objFontItem.Foreground = Color.Black
                    objFontItem.Background = Color.Transparent
                End If
                ' Example: Courier New, 9, named Blue on White, not bold gives COURIER
                ' NEW|9|BLUE|TRANSPARENT|FALSE.
                Dim key As String = String.Format("{0}|{1}|{2}|{3}|{4}", objFontItem.Name, objFontItem.Size, objFontItem.Foreground.Name, If(objFontItem.Background = Color.White, Color.Transparent, objFontItem.Background).Name, objFontItem.Bold).ToUpper(_defaultCulture).Replace("#", String.Empty)
                sKey = String.Format("|{0}|", key)
                ' When no match exists the style is built through AddStyle and then read back
                ' under the same key, which stores a white background as transparent.
                If (Me.mStylesCollection.Contains(key)) Then
                    oStyle = Me.mStylesCollection.Item(key)
                Else
                    Me.AddStyle(objFontItem, ColorMode)
                    ' If AddStyle failed internally, Item throws on the missing key; the Catch
                    ' logs it and Nothing is returned.
                    oStyle = Me.mStylesCollection.Item(key)
                End If
            Catch vError As Exception
                Call LogException(vError, sKey)
            End Try

            Return oStyle
        End Function

        ''' <summary>
        ''' Finds a Style registered in Styles under the upper-cased enum member name and never
        ''' creates one. A missing page header style falls back to the page footer style, and
        ''' missing line numbers fall back to line labels. If nothing is found, a message box is
        ''' shown and Nothing is returned, which SetPageHeaderFooter passes straight on.
        ''' </summary>
        Public Function getStyle(ByVal StyleId As enFonts) As C1.C1Preview.Style
            Dim sKey As String = ""
            Dim mStyle As C1.C1Preview.Style = Nothing
            Try
                Dim sName As String = [Enum].GetName(GetType(enFonts), StyleId).ToUpper(_defaultCulture)
                ' The empty Catch turns a missing key, which Collection.Item reports by throwing,
                ' into Nothing so the fallback can run.
                Try : mStyle = CType(Styles.Item(sName), C1.C1Preview.Style) : Catch : End Try
                If mStyle Is Nothing Then
                    'PATCH FOR 03/06/2022
                    Select Case sName
                        Case "TOKEN_PAGE_HEADER"
                            sName = "TOKEN_PAGE_FOOTER"
                            ' The fallback lookups are outside the inner Try, so a missing
                            ' fallback throws to the outer Catch, which logs it before the message
                            ' is shown.
                            mStyle = CType(Styles.Item(sName), C1.C1Preview.Style)
                        Case "TOKEN_LINE_NUMBERS"
                            sName = "TOKEN_LINE_LABELS"
                            mStyle = CType(Styles.Item(sName), C1.C1Preview.Style)
                    End Select
                End If
            Catch vError As Exception
                Call LogException(vError, sKey)
            End Try

            If mStyle Is Nothing Then Call ShowMessage(String.Format("STYLE DEFINITION {0} MISSING.", StyleId), MsgBoxStyle.Exclamation)
            Return mStyle
        End Function 'returns existing styles only; base error fix

        ''' <summary>
        ''' Returns the same list as the Printers property, built the same way.
        ''' </summary>
        <Description("Get the list of installed printers.")> _
        Public Function InstalledPrinters() As Collection
            Dim c1Printers As New Collection
            Dim sPrinter As String
            Dim nCount As Integer
            For nCount = 0 To Drawing.Printing.PrinterSettings.InstalledPrinters.Count - 1
                sPrinter = Drawing.Printing.PrinterSettings.InstalledPrinters(nCount)
                c1Printers.Add(sPrinter, sPrinter)
            Next
            Return c1Printers
        End Function

        ''' <summary>
        ''' Returns the paper sizes the named printer reports, keyed by RawKind. The first entry for
        ''' each RawKind is kept, and any size whose Kind is not a defined PaperKind member is
        ''' skipped. An invalid printer name gives an empty collection.
        ''' </summary>
        <Description("Get the list of papersizes supported by the installed current printer.")> _
        Public Function PaperSizes(ByVal PrinterName As String) As Collection
            Dim c1PaperSizes As New Collection
            Dim doc As PrintDocument = New PrintDocument
            ' create the Printer Settings object with 
            ' your printer name
            Dim ps As PrinterSettings = New PrinterSettings()
            ps.PrinterName = PrinterName ' any printer name you want
            If (Not ps.IsValid) Then
                ' invalid printer name
                ' note that if you don't supply a printer
                ' name, it uses the default printer
            Else
                Dim p As System.Drawing.Printing.PaperSize
                For Each p In ps.PaperSizes
                    If ([Enum].IsDefined(p.Kind.GetType, p.Kind)) Then
                        If Not c1PaperSizes.Contains(p.RawKind) Then
                            ' RawKind is an Integer, which Collection.Add turns into a string key,
                            ' so Contains uses the same value to find repeats.
                            c1PaperSizes.Add(p, p.RawKind)
                        End If
                    End If
                Next
            End If
            doc.Dispose()
            ps = Nothing
            Return c1PaperSizes
        End Function

        ''' <summary>
        ''' Sets the header through CreateParagraph and the footer through CreateParagraphOld, then
        ''' adds Columns columns to the current PageLayout. Each call adds to the columns already
        ''' there, and ForceLandscape can only switch to landscape, never back. Example:
        ''' "Title|Module|Page" gives three aligned header cells, while "Title" alone gives an empty
        ''' header table.
        ''' </summary>
        Public Sub SetPageHeaderFooter(ByVal HeaderText As String, ByVal FooterText As String, ByVal Columns As Integer, ByVal ForceLandscape As Boolean, ByVal StartNewPage As Boolean)
            'SO, ONLY SET THIS UP ONCE PER PAGE STYLE, OR DONT BOTHER AT ALL

            Me.PageLayout.PageHeader = Me.CreateParagraph(HeaderText, Me.getStyle(enFonts.TOKEN_Page_Header))
            Me.PageLayout.PageFooter = Me.CreateParagraphOld(FooterText, Me.getStyle(enFonts.TOKEN_Page_Footer))

            ' With Columns 0 or less the loop does not run and no columns are added.
            For intX As Integer = 1 To Columns 'FOR TRUE COLUMNS
                Me.PageLayout.Columns.Add()
            Next
            If (ForceLandscape) Then Me.PageLayout.PageSettings.Landscape = True
        End Sub

        Public WriteOnly Property StartOnOddPage() As Boolean
            Set(ByVal Value As Boolean)
            End Set
        End Property


        ''' <summary>
        ''' Rebuilds every style from the current font set. All three style collections are cleared,
        ''' then each font-item key gets one child Style, stored in Styles under that key and in
        ''' mStylesCollection under its composite key. The colour steps run in a fixed order: copy
        ''' the background, map listed backgrounds to white, turn white into transparent, set the
        ''' text colour, possibly take the line-number item's foreground, and finally force black on
        ''' transparent when OutputInColor is off.
        ''' </summary>
        Public WriteOnly Property Fonts() As clsFonts
            Set(ByVal Value As clsFonts)
                Dim objFonts As clsFonts = Value
                Dim sKey As String = ""
                Dim objFontItem As clsFontItem
                Dim objSEL As clsFontItem
                Dim objALN As clsFontItem
                Dim mStyle As C1.C1Preview.Style
                Dim enumFont As IDictionaryEnumerator = Nothing
                Dim objFontItems As clsFontItems = Nothing

                ' Keys are walked with an enumerator taken before the Try; each key is then looked
                ' up again for its font item.
                objFontItems = objFonts.CurrentFontItems
                enumFont = CType(objFontItems.Keys.GetEnumerator, IDictionaryEnumerator)

                Try
                    ' Clearing all three before rebuilding keeps Styles, mStylesCollection and the
                    ' root's children in step with the new font set.
                    Styles.Clear()
                    Me.mStylesCollection.Clear()
                    Me.Style.Children.Clear()

                    'SHOULD WORK BOTH WAYS
                    objSEL = objFontItems.Item([Enum].GetName(GetType(enFonts), enFonts.TOKEN_Source_Code).ToUpper(_defaultCulture))
                    ' The line-number item supplies the text colour in the printer-colour branch
                    ' below.
                    objALN = objFontItems.Item(enFonts.Token_Line_Numbers.ToString)

                    Do Until Not enumFont.MoveNext
                        objFontItem = objFontItems.Item(CStr(enumFont.Key))
                        mStyle = Me.Style.Children.Add
                        With mStyle
                            .FontName = objFontItem.Name
                            .FontSize = CSng(objFontItem.Size)
                            .FontItalic = objFontItem.Italic
                            .FontBold = objFontItem.Bold
                            .FontUnderline = objFontItem.Underline
                            If (objFontItem.Background = Color.Transparent) Then
                                .BackColor = Color.Transparent
                            Else
                                .BackColor = objFontItem.Background
                            End If

                            '**************************************************************************************************************************************************
                            'BACKGROUND COLOR MUST BE TRANSPARENT IF NOT THE DEFAULT THEME WHITE, ELSE THE COLOR USED MUST BE GRABBED OFF THE EDITOR
                            Select Case objFonts.ColorUsing
                                Case enColorUsing.PRINTER_FONTS_AND_COLORS
                                    ' In printer mode, an item whose background equals any of
                                    ' these five TranslateColor results gets a white background,
                                    ' which the white check below then makes transparent.
                                    If ((objFontItem.Background = TranslateColor("0") Or
                                        objFontItem.Background = TranslateColor("1973790") Or
                                        objFontItem.Background = TranslateColor("&HFFFFE1") Or
                                        objFontItem.Background = TranslateColor("14474460") Or
                                        objFontItem.Background = TranslateColor("16777215"))) Then
                                        .BackColor = Color.White
                                    End If
                                Case enColorUsing.TEXT_EDITOR_FONTS_AND_COLORS 'THIS IS A PERFECT MATCH!
                            End Select
                            '**************************************************************************************************************************************************

                            If (.BackColor = Color.White) Then .BackColor = Color.Transparent
                            ' The text colour is set after the background so the next block can
                            ' override it.
                            .TextColor = objFontItem.Foreground

                            '**************************************************************************************************************************************************
                            Select Case objFonts.ColorUsing
                                Case enColorUsing.PRINTER_FONTS_AND_COLORS
                                    ' This test reads the font item's own Background, not
                                    ' .BackColor, so the same items match here even though their
                                    ' style background has already changed.
                                    If ((objFontItem.Background = TranslateColor("0") Or
                                        objFontItem.Background = TranslateColor("1973790") Or
                                        objFontItem.Background = TranslateColor("&HFFFFE1") Or
                                        objFontItem.Background = TranslateColor("14474460") Or
                                        objFontItem.Background = TranslateColor("16777215"))) Then
                                        ' Those items print in the line-number item's foreground
                                        ' instead of their own.
                                        .TextColor = objALN.Foreground
                                    End If
                                Case enColorUsing.TEXT_EDITOR_FONTS_AND_COLORS 'THIS IS A PERFECT MATCH!
                            End Select
                            '**************************************************************************************************************************************************

                            'Do Not send color to screen *always* send color to printer
                            If Not objFonts.OutputInColor Then
                                ' This runs last, so monochrome output overrides every colour
                                ' choice above.
                                .TextColor = Color.Black
                                .BackColor = Color.Transparent
                            End If
                            'Update collection
                        End With

                        ' The font dictionary key is the name getStyle(enFonts) later looks up as
                        ' an upper-cased enum member name.
                        Styles.Add(mStyle, CStr(enumFont.Key))
                        Dim key As String = String.Format("{0}|{1}|{2}|{3}|{4}", mStyle.FontName, mStyle.FontSize, mStyle.TextColor.Name, mStyle.BackColor.Name, mStyle.FontBold).ToUpper(_defaultCulture)
                        ' As in AddStyle, the first Style stored under a composite key wins.
                        If Not Me.mStylesCollection.Contains(key) Then Me.mStylesCollection.Add(mStyle, key)
                    Loop
                Catch vError As Exception
                    Call LogException(vError, sKey)
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Accepts three forms. Numbers, including VB hex literals that start with &amp;H, go
        ''' through FromWin32, which reads the low byte as red, so "255" gives red. Strings IsAlpha
        ''' accepts are taken as colour names, and strings starting with '#' are parsed as HTML
        ''' colours. Anything else gives WhiteSmoke.
        ''' </summary>
        Public Function TranslateColor(ByVal Value As String) As Color
            If (IsNumeric(Value)) Then Return ColorTranslator.FromWin32(CInt(Value.Trim))
            If (IsAlpha(Value)) Then Return Color.FromName(Value.Trim)
            If (Value.StartsWith("#")) Then Return ColorTranslator.FromHtml(Value.Trim)
            Return Color.WhiteSmoke
        End Function

        ''' <summary>
        ''' Logs the document ID, then calls the base Dispose(True) and suppresses finalization so
        ''' the finalizer does not run after explicit disposal.
        ''' </summary>
        Public Overloads Sub Dispose() Implements System.IDisposable.Dispose
            _logger.WriteVerboseLine(String.Format("S1:Debug:S1PrintDocument.Disposing:GUID:{0}:", _docID))
            Dispose(True) : GC.SuppressFinalize(Me)
        End Sub

    End Class

End Namespace
