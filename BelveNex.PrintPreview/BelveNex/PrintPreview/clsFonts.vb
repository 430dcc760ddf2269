' Keeps two clsFontItems sets, custom and editor, and picks one by the ColorUsing mode. The custom
' mode, and any value not listed, select the custom set, while the printer and text editor modes
' share the editor set. CurrentFontItems works out the choice again from the mode on every read,
' so replacing a set through CustomFontItems or EditorFontItems takes effect at once. Dispose
' empties and drops both sets, and afterwards those properties return Nothing.
Option Strict On
Imports System
Namespace BelveNex.PrintPreview
Public Class clsFonts
    Implements IDisposable

    'Output in color?
    Dim m_ColorMode As Boolean
    'uing custom fonts or editor fonts 
    Dim m_colorUsing As enColorUsing

    'custom fonts
    Dim m_CustomFontItems As clsFontItems
    'editor fonts
    Dim m_EditorFontItems As clsFontItems

    'pointer to the current font set
    Dim m_CurrentFontItems As clsFontItems

    'our custom object for managing fonts
    Public Sub New()

        ' Both sets start empty, and the custom mode is selected.
        m_CustomFontItems = New clsFontItems
        m_EditorFontItems = New clsFontItems

        'what are we working with
        m_colorUsing = enColorUsing.CUSTOM_FONTS_AND_COLORS

        'current font set
        m_CurrentFontItems = m_CustomFontItems
    End Sub

    Public Property OutputInColor As Boolean
        Get
            Return m_ColorMode
        End Get
        Set(ByVal value As Boolean)
            m_ColorMode = value
        End Set
    End Property

    Public Property ColorUsing As enColorUsing
        Get
            Return m_colorUsing
        End Get
        Set(ByVal value As enColorUsing)
            m_colorUsing = value

            ' Keeps m_CurrentFontItems in step with the mode. CurrentFontItems does not read this
            ' field.
            Select Case m_colorUsing
                Case enColorUsing.CUSTOM_FONTS_AND_COLORS
                    m_CurrentFontItems = m_CustomFontItems
                Case enColorUsing.PRINTER_FONTS_AND_COLORS
                    m_CurrentFontItems = m_EditorFontItems
                Case enColorUsing.TEXT_EDITOR_FONTS_AND_COLORS
                    m_CurrentFontItems = m_EditorFontItems
                Case Else
                    m_CurrentFontItems = m_CustomFontItems
            End Select
        End Set
    End Property

    Public Property EditorFontItems As clsFontItems
        Get
            Return m_EditorFontItems
        End Get
        Set(ByVal value As clsFontItems)
            m_EditorFontItems = value
        End Set
    End Property

    Public Property CustomFontItems As clsFontItems
        Get
            Return m_CustomFontItems
        End Get
        Set(ByVal value As clsFontItems)
            m_CustomFontItems = value
        End Set
    End Property

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' A second call finds the sets already dropped and does nothing.
        If disposing AndAlso m_CustomFontItems IsNot Nothing Then
            ' Each set is emptied before its reference is dropped, so a caller still holding a set
            ' also sees it empty.
            m_CustomFontItems.RemoveAll()
            m_CustomFontItems = Nothing
            m_EditorFontItems.RemoveAll()
            m_EditorFontItems = Nothing
        End If
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Public ReadOnly Property CurrentFontItems As clsFontItems
        Get
            Select Case m_colorUsing
                Case enColorUsing.CUSTOM_FONTS_AND_COLORS
                    ' Assigning to the property name sets the getter's return value.
                    CurrentFontItems = m_CustomFontItems
                Case enColorUsing.PRINTER_FONTS_AND_COLORS
                    CurrentFontItems = m_EditorFontItems
                Case enColorUsing.TEXT_EDITOR_FONTS_AND_COLORS
                    CurrentFontItems = m_EditorFontItems
                Case Else
                    CurrentFontItems = m_CustomFontItems
            End Select
        End Get
    End Property

End Class
End Namespace
