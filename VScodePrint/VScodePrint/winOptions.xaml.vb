' Declares Win32 user32 entry points and message constants for a partial WPF options window, plus
' a sorted list field the window holds.
#Region "Imports statements"

Imports System.Runtime.InteropServices

#End Region

Namespace VScodePrint
    ''' <summary>
    ''' Control the printing of the code on a project by project (printing) basis
    ''' </summary>
    Partial Friend Class PrintOptionsWindow
        Inherits System.Windows.Window

        Const COMPONENT_NAME As String = "winOptions"

        <DllImport("user32.dll")> _
        Public Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As Integer
        End Function
        <DllImport("user32.dll")> _
        Private Shared Function GetWindowLong(ByVal hWnd As IntPtr, ByVal nIndex As Integer) As Integer

        End Function

        ''' <summary>
        ''' GetWindowLong and SetWindowLong read and replace a 32-bit window value; with GWL_STYLE
        ''' as nIndex, that value is the window's style bits.
        ''' </summary>
        <DllImport("user32.dll")> _
        Private Shared Function SetWindowLong([hWnd] As IntPtr, ByVal nIndex As Integer, ByVal dwNewLong As Integer) As Integer

        End Function
        <Runtime.InteropServices.DllImport("user32.dll")> _
        Private Shared Function ReleaseCapture() As Boolean
        End Function
        ''' <summary>
        ''' Sending WM_NCLBUTTONDOWN with HT_CAPTION after ReleaseCapture makes Windows treat a
        ''' mouse press as one on the title bar, which starts a window drag.
        ''' </summary>
        Private Const WM_NCLBUTTONDOWN = &HA1
        Private Const HT_CAPTION = 2
        Private Const GWL_STYLE As Integer = (-16)

#Region "Form member variables"

        ''' <summary>
        ''' SortedList keeps its entries ordered by key.
        ''' </summary>
        Dim _elementInfos As SortedList

#End Region

    End Class

End Namespace
