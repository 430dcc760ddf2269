Imports Microsoft.VisualStudio
Imports System.ComponentModel
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports C1.C1Preview
Imports C1.C1Report
Imports BelveNex.Outlines
Imports EnvDTE

Namespace App
''' <summary>
''' Shared base for the language renderers. It holds the render source, its outline lists, the line
''' style and the owning settings.
''' </summary>
Friend Class RenderBase
    Private Const ModuleName As String = "clsRenderBase"

    Private mStyle As C1.C1Preview.Style
    Private mExplorer As VScodePrint.SolutionExplorerWindow
    'Local copy of the sourcefile.  We use it to build the report
    Private mRenderSource As BelveNex.PrintPreview.S1RenderSourceCode

    Private mCurrentLine As Integer
    ' Outlines keyed by their end line, so that we can find corresponding closed outlines
    Private mOutlinesByEndLine As SortedList
    Private mOutlines As SortedList

    Private mRenderFlag As Boolean
    Private mOwner As SettingsData
    Private mInitialized As Boolean

    ''' <summary>
    ''' OutlineScheme is handed to the render source even when it is Nothing. mExplorer and
    ''' mOutlines are set only when it is not Nothing. The end-line index is not built here; only
    ''' the Outlines setter builds it.
    ''' </summary>
    Friend Sub New(ByRef RenderSource As BelveNex.PrintPreview.S1RenderSourceCode, _
                      ByRef Explorer As VScodePrint.SolutionExplorerWindow, _
                      ByVal OutlineScheme As SortedList)
        MyBase.New()
        mInitialized = True
        'Track the file that we need to build
        mRenderSource = RenderSource
        mRenderSource.OutlinesByStartLineNumber = OutlineScheme
        If OutlineScheme IsNot Nothing Then
            mExplorer = Explorer
            mOutlines = OutlineScheme
        End If

        mRenderFlag = False
        ' Reads AddInGlobals.ActiveSink.Options, so the active sink must exist before any renderer
        ' is constructed.
        mRenderSource.OutputCodeInClosedOutlines = AddInGlobals.ActiveSink.Options.OutputCodeInClosedOutlines
        mInitialized = True
    End Sub

    Friend Property Style() As C1.C1Preview.Style
        Get
            Style = mStyle
        End Get
        Set(ByVal Value As C1.C1Preview.Style)
            mStyle = Value
        End Set
    End Property

    Public Property Outlines() As SortedList
        Get
            Outlines = mOutlines
        End Get
        Set(ByVal Value As SortedList)
            mOutlines = Value

            ' The end-line index is rebuilt from scratch on every assignment, so outlines from an
            ' earlier value never remain in it.
            If mOutlinesByEndLine Is Nothing Then
                mOutlinesByEndLine = New SortedList
            Else
                mOutlinesByEndLine.Clear()
            End If

            'Make the ending line hash of the Outline to retrieve
            Dim OutlineCount As Integer = mOutlines.Count - 1
            ' A Nothing value fails at the Count above. GetByIndex walks the outlines in the key
            ' order of the assigned list.
            For I As Integer = 0 To OutlineCount
                Dim CurrentOutline As BelveNex.Outlines.Outline = mOutlines.GetByIndex(I)
                ' When two outlines end on the same line, only the first one met is kept. Adding
                ' the second would throw, because SortedList rejects duplicate keys.
                If Not mOutlinesByEndLine.ContainsKey(CurrentOutline.EndLine) Then
                    'Add the outline into the list
                    mOutlinesByEndLine.Add(CurrentOutline.EndLine, CurrentOutline)
                End If
            Next

        End Set
    End Property

    Public Property Owner() As SettingsData
        Get
            Owner = mOwner
        End Get
        Set(ByVal Value As SettingsData)
            mOwner = Value
        End Set
    End Property

    Private ReadOnly Property SolutionFileName() As String
        Get
            ' Return the file portion (no path) of solution file
            Dim SolutionFile As String = AddInGlobals.HostDte.Solution.FullName
            ' The match on StringTable entry 1134 marks where the file name starts. If there is no
            ' match, the full solution name is returned unchanged.
            Dim FileIndex As Integer = SolutionFile.LastIndexOf(StringTable.GetString(1134))
            If FileIndex = -1 Then
                SolutionFile = AddInGlobals.HostDte.Solution.FullName
            Else
                ' Skips one character past the last match and keeps the rest of the name.
                SolutionFile = SolutionFile.Substring(FileIndex + 1)
                SolutionFile = AddInGlobals.ExistingPathOrFallback(SolutionFile, StringTable.GetString(8035))
            End If

            SolutionFileName = SolutionFile
        End Get
    End Property

    ''' <summary>
    ''' The mark in a comment that starts a new page at its line, and the words in a #Region line
    ''' that open designer-generated code.
    ''' </summary>
    Private Const PageBreakTag As String = "<PageBreak>"
    Private Const DesignerTag As String = "generated code"

    Private mDocument As BelveNex.PrintPreview.S1PrintDocument
    Private mMembers As SortedList
    Private mIndex As IndexCache
    Private mStyles As New Dictionary(Of BelveNex.PrintPreview.enFonts, C1.C1Preview.Style)
    Private mBlankLines As Integer
    Private mDesignerDepth As Integer
    Private mRowCount As Integer
    ''' <summary>
    ''' The print job's index (one per job) and its last line number, so that numbers that never
    ''' restart run on through the job's project items.
    ''' </summary>
    Private Shared sJobIndex As IndexCache
    Private Shared sJobLine As Integer
    ''' <summary>
    ''' The lines of the file that the project item's listing holds, and the offset that numbers
    ''' them as in the file.
    ''' </summary>
    Friend Shared LineRange As New VScodePrint.clsResetlineNumberMember

    ''' <summary>
    ''' Starts a project item: the document whose styles colour it, its members (the CodeElementInfo
    ''' of clsProjectItemMembers by start line, or Nothing) and the index that collects them. Line
    ''' numbers start again unless they never restart within the job.
    ''' </summary>
    Protected Sub BeginRender(ByVal document As BelveNex.PrintPreview.S1PrintDocument, ByVal members As SortedList, ByVal index As IndexCache)
        mDocument = document
        mMembers = members
        mIndex = index
        mStyles.Clear()
        mBlankLines = 1
        mDesignerDepth = 0
        mRowCount = 0
        mRenderFlag = True
        With AddInGlobals.ActiveSink.ConnectingLineOptions
            mRenderSource.ConnectionLineFormat = If(.DrawConnectingLines, .ConnectingLineFormat.Amount.ToString(AddInGlobals.InvariantCulture) & " " & .ConnectingLineFormat.Color.R & "," & .ConnectingLineFormat.Color.G & "," & .ConnectingLineFormat.Color.B, "")
        End With
        If AddInGlobals.ActiveSink.ty.bvl <> AddInGlobals.StyleKind.Never OrElse index IsNot sJobIndex Then sJobLine = 0
        sJobIndex = index
        mCurrentLine = sJobLine
    End Sub

    ''' <summary>
    ''' Prints one parsed line as the settings say: designer-generated code and comments left out
    ''' when they are off, runs of blank lines cut to one, a page break at a page-break tag, line
    ''' numbers at their interval, dividers and index entries at members, the alternative line
    ''' colour and the connecting line mark (the analyser's blocks when the editor gave no outlines;
    ''' the listing draws the outlines' own).
    ''' </summary>
    Protected Sub OutputLine(ByVal line As AddInGlobals.SourceLine, ByVal connection As BelveNex.PrintPreview.ConnectionKind)
        With AddInGlobals.ActiveSink
            If Not .Options.bui AndAlso IsDesignerCode(line) Then Return

            Dim runs As New List(Of PrintState.FontRun)
            Dim pageBreak As Boolean = False
            For Each run As PrintState.FontRun In line.Runs
                If run.Code = PrintState.CODE_COMMENT Then
                    If .Options.bus AndAlso run.Text.IndexOf(PageBreakTag, StringComparison.OrdinalIgnoreCase) >= 0 Then pageBreak = True
                    If Not .Options.buk Then Continue For
                End If
                runs.Add(run)
            Next
            Dim blank As Boolean = runs.All(Function(r) r.Text.Trim.Length = 0)
            If blank AndAlso line.Text.Trim.Length > 0 Then Return
            mBlankLines = If(blank, mBlankLines + 1, 0)
            If blank AndAlso .Options.buq AndAlso mBlankLines > 1 Then Return

            Dim element As Object = Nothing
            If mMembers IsNot Nothing AndAlso mMembers.ContainsKey(line.Number) Then element = mMembers(line.Number)
            If element IsNot Nothing AndAlso .ty.bvl = AddInGlobals.StyleKind.StartOfProcedure AndAlso IsProcedure(element) Then mCurrentLine = 0
            mCurrentLine += 1
            Dim number As Integer = If(.ty.bvl = AddInGlobals.StyleKind.StartOfProjectItem, line.Number + LineRange.Offset, mCurrentLine)
            Dim label As String = ""
            If .ty.bvk AndAlso (number = 1 OrElse number Mod Math.Max(1, CInt(.ty.bvm)) = 0) Then label = CStr(number)

            If Not mRenderSource.AddLine(line.Number, label) Then Return

            If pageBreak Then
                AddDivider(AddInGlobals.SortOrder.dlsPageBreak, Nothing)
            ElseIf element IsNot Nothing Then
                AddDivider(.BlockDividers(If(IsProcedure(element), 1, 2)).FirstKind, .BlockDividers(If(IsProcedure(element), 1, 2)).SecondKind)
            End If
            If element IsNot Nothing AndAlso .ts.btx AndAlso mIndex IsNot Nothing Then
                mIndex.Add(CType(element, AddInGlobals.CodeElementInfo).ElementText, mRenderSource.Cells(mRenderSource.CurrentRowIndex, 0).RenderObject)
            End If

            mRowCount += 1
            If .AlternativeLine.UseColors AndAlso mRowCount Mod 2 = 0 Then
                For Column As Integer = 0 To mRenderSource.Cols.Count - 1
                    mRenderSource.CellBackColor(Column, Color.FromArgb(CInt(Math.Min(255, 255 * .AlternativeLine.AlphaBlend / 100)), .AlternativeLine.Color))
                Next
            End If
            If .ConnectingLineOptions.DrawConnectingLines AndAlso connection <> BelveNex.PrintPreview.ConnectionKind.None AndAlso (mOutlines Is Nothing OrElse mOutlines.Count = 0) Then
                mRenderSource.MarkConnection(connection)
            End If

            For Each run As PrintState.FontRun In runs
                mRenderSource.AddSegment(run.Text, StyleOf(run))
            Next
        End With
    End Sub

    Private Sub AddDivider(ByVal kind As AddInGlobals.SortOrder, ByVal format As AddInGlobals.ShadeSettings)
        If kind = AddInGlobals.SortOrder.dlsNone Then Return
        Using divider As New BelveNex.PrintPreview.S1RenderDivider
            If kind = AddInGlobals.SortOrder.dlsPageBreak Then
                divider.Kind = BelveNex.PrintPreview.S1RenderDivider.DIVIDER_Kind.DIVIDER_NEW_PAGE
            Else
                divider.Kind = BelveNex.PrintPreview.S1RenderDivider.DIVIDER_Kind.DIVIDER_LINE
                divider.LineColor = format.Color
                divider.LineThickness = format.Amount
            End If
            mRenderSource.AddDivider(divider)
        End Using
    End Sub

    ''' <summary>
    ''' True for a procedure (function, property, event, delegate); classes and other types give
    ''' False.
    ''' </summary>
    Private Shared Function IsProcedure(ByVal element As Object) As Boolean
        Select Case CType(element, AddInGlobals.CodeElementInfo).ElementKind
            Case EnvDTE.vsCMElement.vsCMElementFunction, EnvDTE.vsCMElement.vsCMElementProperty, EnvDTE.vsCMElement.vsCMElementEvent, EnvDTE.vsCMElement.vsCMElementDelegate
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Tracks #Region lines: from a region whose name holds DesignerTag to its #End Region every
    ''' line is designer-generated code.
    ''' </summary>
    Private Function IsDesignerCode(ByVal line As AddInGlobals.SourceLine) As Boolean
        Dim directive As String = line.Text.Trim.Replace(" ", "").ToLowerInvariant
        If directive.StartsWith("#region", StringComparison.Ordinal) Then
            If mDesignerDepth > 0 OrElse line.Text.IndexOf(DesignerTag, StringComparison.OrdinalIgnoreCase) >= 0 Then mDesignerDepth += 1
        ElseIf mDesignerDepth > 0 AndAlso (directive.StartsWith("#endregion", StringComparison.Ordinal)) Then
            mDesignerDepth -= 1
            Return True
        End If
        Return mDesignerDepth > 0
    End Function

    ''' <summary>
    ''' The style of a run of a code language: its TOKEN_ style by kind, the source code style for
    ''' plain text.
    ''' </summary>
    Protected Overridable Function StyleOf(ByVal run As PrintState.FontRun) As C1.C1Preview.Style
        Select Case run.Code
            Case PrintState.CODE_KEYWORD
                Return GetStyle(BelveNex.PrintPreview.enFonts.TOKEN_Keyword)
            Case PrintState.CODE_COMMENT
                Return GetStyle(BelveNex.PrintPreview.enFonts.TOKEN_Comment)
            Case PrintState.CODE_STRING
                Return GetStyle(BelveNex.PrintPreview.enFonts.TOKEN_String)
            Case PrintState.CODE_NUMBER
                Return GetStyle(BelveNex.PrintPreview.enFonts.TOKEN_Number)
            Case PrintState.CODE_IDENTIFIER
                Return GetStyle(BelveNex.PrintPreview.enFonts.TOKEN_Identifier)
            Case PrintState.CODE_OPERATOR
                Return GetStyle(BelveNex.PrintPreview.enFonts.TOKEN_Operator)
            Case PrintState.CODE_PREPROCESSOR
                Return GetStyle(BelveNex.PrintPreview.enFonts.TOKEN_Preprocessor)
            Case PrintState.CODE_TYPE
                Return GetStyle(BelveNex.PrintPreview.enFonts.TOKEN_Type)
        End Select
        Return GetStyle(BelveNex.PrintPreview.enFonts.TOKEN_Source_Code)
    End Function

    ''' <summary>
    ''' The document's style for a font id, looked up once per project item.
    ''' </summary>
    Protected Function GetStyle(ByVal id As BelveNex.PrintPreview.enFonts) As C1.C1Preview.Style
        If Not mStyles.ContainsKey(id) Then mStyles(id) = mDocument.getStyle(id)
        Return mStyles(id)
    End Function

    ''' <summary>
    ''' Renders a project item's lines through a code parser: its language's rules become the
    ''' settings, and each parsed line goes out with the analyser's connection, between
    ''' BeginRender and EndRender.
    ''' </summary>
    Protected Sub RenderCode(ByVal parser As SharpParser, ByVal analyser As ConnectionAnalyser, ByVal document As BelveNex.PrintPreview.S1PrintDocument, ByVal lines() As String, ByVal language As AddInGlobals.SourceLanguage, ByVal members As SortedList, ByVal index As IndexCache)
        parser.Load(lines, language)
        parser.Detail = True
        Owner = parser.Rules.Settings
        analyser.Initialize()
        BeginRender(document, members, index)
        Do Until parser.AtEnd
            Dim line As AddInGlobals.SourceLine = parser.ParseLine()
            OutputLine(line, analyser.Analyse(line))
        Loop
        EndRender()
    End Sub

    ''' <summary>
    ''' Ends the project item's rendering and lets go of its document, members and styles.
    ''' </summary>
    Protected Sub EndRender()
        sJobLine = mCurrentLine
        mRenderFlag = False
        mStyles.Clear()
        mMembers = Nothing
        mDocument = Nothing
    End Sub

End Class
End Namespace
