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
    Private mReportFile As VScodePrint.SolutionExplorerWindow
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
    ''' OutlineScheme is handed to the render source even when it is Nothing. mReportFile and
    ''' mOutlines are set only when it is not Nothing. The end-line index is not built here; only
    ''' the Outlines setter builds it.
    ''' </summary>
    Friend Sub New(ByRef RenderSource As BelveNex.PrintPreview.S1RenderSourceCode, _
                      ByRef ReportFile As VScodePrint.SolutionExplorerWindow, _
                      ByVal OutlineScheme As SortedList)
        MyBase.New()
        mInitialized = True
        'Track the file that we need to build
        mRenderSource = RenderSource
        mRenderSource.OutlinesByStartLineNumber = OutlineScheme
        If OutlineScheme IsNot Nothing Then
            mReportFile = ReportFile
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
                SolutionFile = AddInGlobals.FileAndDirExists2(SolutionFile, StringTable.GetString(8035))
            End If

            SolutionFileName = SolutionFile
        End Get
    End Property

End Class
End Namespace
