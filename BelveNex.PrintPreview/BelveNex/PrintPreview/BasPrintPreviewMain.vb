' Shared helpers for the print preview: a message box kept on top, string reversal, character
' checks and conversion, case-insensitive text splitting around a match, and error logging. It
' also holds module-wide state (the preview flag, graphics device, logger and culture) and
' declares Win32 calls for window system menus and shell launching. The functions are independent
' of each other and keep no state between calls, except the shared fields that other code reads
' and writes.
Imports System.Text
Imports App.Logging

Namespace BelveNex.PrintPreview
Public Module BasPrintPreviewMain

    ' Is Display Version of Report
    Friend _isPreviewActive As Boolean

    ' Settings on unable / disable
    Private Const SC_CLOSE As Int32 = &HF060&
    Private Const MF_ENABLED As Int32 = 0
    Private Const MF_GRAYED As Int32 = 1
    Private Const MF_DISABLED As Int32 = 2

    ' Default Graph Device
    Friend _previewGraphics As Graphics

    ' System menu of a window
    Friend Declare Function GetSystemMenu Lib "user32" _
        (ByVal hWnd As IntPtr, ByVal bRevert As Boolean) As IntPtr

    ''' <summary>
    ''' With a handle from GetSystemMenu, SC_CLOSE and the MF_ flags, this grays or enables the
    ''' window's Close command.
    ''' </summary>
    Friend Declare Function EnableMenuItem Lib "user32" _
        (ByVal hMenu As IntPtr, ByVal uIDEnableItem As Int32, _
        ByVal uEnable As Int32) As Boolean

    Friend _logger As New FileLogger

    Friend _defaultCulture As New System.Globalization.CultureInfo("")

    Public Enum ConnectionKind
        None = 1
        Open = 2
        Close = 3
        OpenClose = 4
        Continuous = 5
    End Enum
    Public Enum enOutlineKind
        Connection = 1
        Open = 2
        Closed = 3
        [End] = 4
        None = 5
    End Enum

    ' Show MsgBox on last Form and on Top
    Friend Function ShowMessage(ByVal Msg As String, ByVal Style As MsgBoxStyle) As MsgBoxResult

        ' A literal backslash followed by n becomes a line break, so one message string can span
        ' lines; SystemModal and SetForeground keep the box above other windows.
        Return MsgBox(Msg.Replace("\" & "n", vbCrLf), vbMsgBoxSetForeground Or Style Or MsgBoxStyle.SystemModal)

    End Function

    ' Reverse string
    Friend Function ReverseString(ByVal input As String) As String

        ' Empty and one-character strings are already their own reverse, so they are returned
        ' unchanged.
        If input.Length <= 1 Then
            Return input
        Else
            Dim builder As New System.Text.StringBuilder()
            For i As Integer = input.Length - 1 To 0 Step -1
                builder.Append(input(i))
            Next
            Return builder.ToString()
        End If

    End Function

#Region "Shell async"

    Friend Declare Function ShellExecuteA Lib "shell32.dll" _
        Alias "ShellExecuteA" (ByVal hwnd As Int32, ByVal _
        lpOperation As String, ByVal lpFile As String, ByVal _
        lpParameters As String, ByVal lpDirectory As _
        String, ByVal nShowCmd As Int32) As Int32

#End Region

#Region "ToChars"
    Public Function ToChars(ByVal text As String) As Char()
        ' The text is encoded to UTF-16 bytes and decoded again, which yields the string's
        ' characters in order.
        Return Encoding.Unicode.GetChars(Encoding.Unicode.GetBytes(text))
    End Function
#End Region

#Region "IsAlpha"
    Public Function IsAlpha(strToCheck As String) As Boolean
        Dim objAlphaPattern As New System.Text.RegularExpressions.Regex("[^a-zA-Z]")
        ' The pattern matches any character outside ASCII letters, so the result is True only when
        ' no such character exists; an empty string therefore gives True.
        Return Not objAlphaPattern.IsMatch(strToCheck)
    End Function
#End Region

#Region "IsAlphaNumeric"
    Public Function IsAlphaNumeric(strToCheck As String) As Boolean
        Dim objAlphaNumericPattern As New System.Text.RegularExpressions.Regex("[^a-zA-Z0-9]")
        Return Not objAlphaNumericPattern.IsMatch(strToCheck)
    End Function
#End Region

    ' Log an Error
    Friend Sub LogException(ByVal ex As Exception, ByVal Methode As String)

        ' A missing method name is passed on as an empty string, and each call uses its own
        ' reporter, which is disposed right after logging.
        If Methode Is Nothing Then Methode = ""
        With New ErrorReporter
            .LogError(ex, Methode)
            .Dispose()
        End With

    End Sub

    ' nimmt den Text nach dem Treffer 
    Friend Function TextAfter(ByRef TextVar As String, ByRef SubTextVar As String) As String

        Dim iPos As Integer

        ' CompareMethod.Text makes the search case-insensitive; a result of 0 means no match and
        ' yields an empty string.
        iPos = InStr(1, TextVar, SubTextVar, CompareMethod.Text)
        If iPos = False Then
            TextAfter = ""
        Else
            ' For "key=value" and "=", iPos is 4, so the text starts at 5 and "value" is returned.
            TextAfter = Mid$(TextVar, Len(SubTextVar) + iPos, Len(TextVar) - iPos)
        End If

    End Function

    ' nimmt den Text vor dem Treffer 
    Friend Function TextBefore(ByRef TextVar As String, ByRef SubTextVar As String) As String

        Dim iPos As Integer

        iPos = InStr(1, TextVar, SubTextVar, CompareMethod.Text)
        If iPos = False Then
            TextBefore = ""
        Else
            ' For "key=value" and "=", the first 3 characters, "key", are returned.
            TextBefore = Mid$(TextVar, 1, iPos - 1)
        End If

    End Function

    ' Convert Char Apex to Char normal
    ' Use for read chive / print chive
    Friend Function ConvertCharset(ByVal ApexChaine As String) As String

        Dim iLoops As Integer
        Dim iAsc As Integer
        Dim cZeichen As Char
        Dim sChaine As String

        ' Char-Vars on empty setzen
        sChaine = ""
        cZeichen = Nothing

        For iLoops = 1 To Len(ApexChaine)

            cZeichen = CType(Mid$(ApexChaine, iLoops, 1), Char)
            iAsc = Asc(cZeichen)

            ' Ascii Kode minimieren
            If iAsc >= 192 And iAsc <= 217 Then               'Small # Lines
                cZeichen = Chr(Asc(cZeichen) - 127) 'den betreffenden Graphikwert subtrahieren
            ElseIf iAsc >= 218 And iAsc <= 243 Then           'Bis # Lines
                cZeichen = Chr(Asc(cZeichen) - 121) 'den betreffenden Graphikwert subtrahieren
            ElseIf iAsc >= 244 And iAsc <= 253 Then           'Piece # Lines
                cZeichen = Chr(Asc(cZeichen) - 196) 'den betreffenden Graphikwert subtrahieren
            ElseIf iAsc = 32 Then
                cZeichen = Chr(32)
            End If

            ' Characters outside these ranges are kept unchanged.
            sChaine = sChaine & cZeichen

        Next
        ConvertCharset = sChaine

    End Function

End Module
End Namespace
