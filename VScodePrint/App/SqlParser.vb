' Keeps the state of a line-by-line parse: the lines, their count and the current index, plus an
' open-comment flag, a detail flag and error and warning flags. The constructor clears all of
' them, and HasErrors and HasWarnings expose the last two read-only.
Imports System.ComponentModel
Imports System.Windows.Forms
Namespace App
Friend Class SqlParser

    Private Const ModuleName As String = "clsParseSQL"

    Private mDetail As Boolean
    Private mLineIndex As Integer
    Private mInComment As Boolean
    Private mHasErrors As Boolean

    Private mHasWarnings As Boolean

    Private mLines() As String
    Private mLineCount As Integer
    Private mCursor As CharCursor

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

End Class
End Namespace
