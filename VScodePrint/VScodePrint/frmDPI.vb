Imports System.Data.OleDb

#Disable Warning BC42105, BC42106

Namespace VScodePrint
Public Class frmDPI
    Dim iDpiX As Integer
    Dim iDpiY As Integer
    Dim newGraphics As Graphics


    Public Sub New()
        InitializeComponent()
    End Sub


#Disable Warning CA1721 ' Property names should not match get methods
    ''' <summary>
    ''' Creates a new Graphics on this form on every read and converts the Single DpiX to Integer,
    ''' so a reading of 96.0 returns 96.
    ''' </summary>
    Public ReadOnly Property DPIX As Integer
#Enable Warning CA1721 ' Property names should not match get methods
        Get
            newGraphics = Me.CreateGraphics
            iDpiX = newGraphics.DpiX
            newGraphics.Dispose()
            Return iDpiX
        End Get
    End Property

#Disable Warning CA1721 ' Property names should not match get methods
    ''' <summary>
    ''' Same as DPIX, for the vertical axis.
    ''' </summary>
    Public ReadOnly Property DPIY As Integer
#Enable Warning CA1721 ' Property names should not match get methods
        Get
            newGraphics = Me.CreateGraphics
            iDpiY = newGraphics.DpiY
            newGraphics.Dispose()
            Return iDpiY
        End Get
    End Property

End Class
End Namespace
