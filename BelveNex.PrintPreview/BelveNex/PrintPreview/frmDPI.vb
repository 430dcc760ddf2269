' Reports the horizontal and vertical screen resolution in dots per inch, creating and disposing a
' Graphics for this control on every read and converting its DPI to an integer.
Option Strict On
Namespace BelveNex.PrintPreview
Public Class frmDPI

    Dim DPI As Integer
    Dim m_DPIY As Integer
    Dim graph As Drawing.Graphics

    Public ReadOnly Property DPIX() As Integer
        Get
            graph = CreateGraphics()
            DPI = CInt(graph.DpiX)
            graph.Dispose()
            Return DPI
        End Get
    End Property

    Public ReadOnly Property DPIY() As Integer
        Get
            graph = CreateGraphics()
            m_DPIY = CInt(graph.DpiY)
            graph.Dispose()
            Return m_DPIY
        End Get
    End Property
End Class
End Namespace
