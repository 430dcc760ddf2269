Option Strict On
Option Explicit On
Imports System.ComponentModel
Imports System.Drawing

Namespace BelveNex.PrintPreview
    ''' <summary>
    ''' Describes how a report section ends: with nothing, a line, or a page break.
    ''' </summary>
    <LicenseProvider(GetType(LicFileLicenseProvider))>
    Public Class S1RenderDivider
        Implements IDisposable

        ''' <summary>
        ''' MIN and MAX are bounds around the real kinds, so a valid kind satisfies MIN &lt; k &lt;
        ''' MAX. The values are NONE=1, LINE=2, NEW_PAGE=3 and MAX=4.
        ''' </summary>
        Public Enum DIVIDER_Kind As Integer
            MIN = 0
            DIVIDER_NONE        'no divider
            DIVIDER_LINE        'divider line
            DIVIDER_NEW_PAGE    'start a new page
            MAX
        End Enum

        ''' <summary>
        ''' Defaults to MIN (0), not DIVIDER_NONE, until Kind is set.
        ''' </summary>
        Private _Kind As DIVIDER_Kind
        Private _LineColor As Color
        Private _LineThickness As Single
        Private disposedValue As Boolean    'to detect redundant calls

        Public Property Kind() As DIVIDER_Kind
            Get
                Return _Kind
            End Get
            Set(ByVal value As DIVIDER_Kind)
                _Kind = value
            End Set
        End Property
        Public Property LineColor() As Color
            Get
                Return _LineColor
            End Get
            Set(ByVal value As Color)
                _LineColor = value
            End Set
        End Property
        Public Property LineThickness() As Single
            Get
                Return _LineThickness
            End Get
            Set(ByVal value As Single)
                _LineThickness = value
            End Set
        End Property

#Region " IDisposable Support "

        ' IDisposable
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            ' Nothing is held that needs releasing, so the only effect is the flag.
            If Not Me.disposedValue Then
                If disposing Then

                End If
            End If
            Me.disposedValue = True
        End Sub

#Region " IDisposable Support "
        ' Do not change or add Overridable to these methods.
        ' Put cleanup code in Dispose(ByVal disposing As Boolean).
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

#End Region

    End Class

End Namespace
