Imports System.ComponentModel
Imports System.Windows.Forms
Namespace App
Friend Class SharpParser
    Private Const ModuleName As String = "clsParseSharp"

    Private mDetail As Boolean
    Private mCursor As CharCursor
    Private mLineIndex As Integer
    Private mInComment As Boolean
    Private mHasErrors As Boolean
    Private mHasWarnings As Boolean

    Private mLines() As String
    Private mLineCount As Integer

    ''' <summary>
    ''' Starts with no lines loaded, the line index at zero, detail off, outside any comment, and
    ''' with both the error and warning flags clear.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        mLineIndex = 0

        mHasErrors = False
        mHasWarnings = False

        mDetail = False
        mInComment = False

        mLineCount = 0
        mLineIndex = 0
    End Sub

    ''' <summary>
    ''' Exposes mHasErrors read-only, so only this class can change it.
    ''' </summary>
    Friend ReadOnly Property HasErrors As Boolean
        Get
            HasErrors = mHasErrors
        End Get
    End Property

    Friend ReadOnly Property HasWarnings As Boolean
        Get
            HasWarnings = mHasWarnings
        End Get
    End Property
    Private mRules As SettingsReader
    Private mWeight As PrintState.FontWeight

    ''' <summary>
    ''' Takes the lines of a source file and the rules of its language (C#, SQL, or that of a
    ''' parser built on this one), and starts at the first line, outside any comment, with both
    ''' flags clear.
    ''' </summary>
    Friend Sub Load(ByVal lines() As String, ByVal language As AddInGlobals.SourceLanguage)
        mLines = lines
        mLineCount = lines.Length
        mLineIndex = 0
        mInComment = False
        mHasErrors = False
        mHasWarnings = False
        mRules = New SettingsReader
        mRules.Load(language)
        mWeight = PrintState.WeightOf(language)
        mCursor = New CharCursor("")
    End Sub

    ''' <summary>
    ''' With detail on, identifiers and operators get runs of their own; off, they stay plain.
    ''' </summary>
    Friend Property Detail As Boolean
        Get
            Return mDetail
        End Get
        Set(ByVal value As Boolean)
            mDetail = value
        End Set
    End Property

    Friend ReadOnly Property AtEnd As Boolean
        Get
            Return mLineIndex >= mLineCount
        End Get
    End Property

    ''' <summary>
    ''' The language's rules, for the renderer that owns this parser.
    ''' </summary>
    Friend ReadOnly Property Rules As SettingsReader
        Get
            Return mRules
        End Get
    End Property

    ''' <summary>
    ''' Splits the next line into runs. A block comment or string left open goes on in the next
    ''' line; one still open after the last line sets HasErrors, and a string open at a line's end
    ''' sets HasWarnings.
    ''' </summary>
    Friend Function ParseLine() As AddInGlobals.SourceLine
        Dim line As New AddInGlobals.SourceLine
        line.Number = mLineIndex + 1
        line.Text = mLines(mLineIndex)
        line.InComment = mInComment
        mCursor.Text = line.Text
        Do Until mCursor.AtEnd
            line.Runs.Add(mCursor.ReadRun(mRules, mWeight, mDetail))
        Loop
        If mCursor.InString Then mHasWarnings = True
        mInComment = mCursor.InComment OrElse mCursor.InString
        mLineIndex += 1
        If mLineIndex = mLineCount AndAlso mInComment Then mHasErrors = True
        Return line
    End Function

End Class
End Namespace
