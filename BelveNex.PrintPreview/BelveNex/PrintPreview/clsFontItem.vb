' Holds one font setting: face name, point size, foreground and background colors, and bold,
' italic and underline flags, plus display flags and a changed flag. The constructor with
' arguments and Add fill every field the same way, so Add refills an existing item in place. Most
' property setters also set hasChanged. The flag stays set until a caller clears it through the
' hasChanged property, and nothing in the class clears it. clsFontItems keys each item by its
' FontFor.
Option Strict On
Imports System.Drawing

Namespace BelveNex.PrintPreview
''' <summary>
''' An item from the empty constructor has Nothing names, Color.Empty colors, size 0 and all flags
''' False.
''' </summary>
Public Class clsFontItem

    ''' <summary>
    ''' FontFor is the lookup key: clsFontItems stores the item under its upper-cased value when it
    ''' is added.
    ''' </summary>
    Dim m_FontFor As String 'developer for what font usage
    'The running id of this font item - unique per toFontFor...This can change on save
    Dim m_Id As Integer
    'The display name of this font...always guaranteed to be not empty and unique
    Dim m_DisplayName As String
    'The font name to be used for this item...if empty then use default...NON Unicode
    Dim m_Name As String
    'The font size in points of this item...unicode
    Dim m_Size As Double
    'Foreground color...unicode
    Dim m_Foreground As Color
    'Background color..unicode
    Dim m_Background As Color
    'Bold...unicode
    Dim m_Bold As Boolean
    'Italic...unicode
    Dim m_Italic As Boolean
    'Underline ...unicode
    Dim m_Underline As Boolean
    'are we displaying a font based on the FontItem editor
    Dim m_isCodeFont As Boolean
    'Allow .net color palette maintenace?
    Dim m_AllowColorMaintenance As Boolean
    'have we changed the data inside?
    Dim m_hasChanged As Boolean

    Dim g_enUS As New System.Globalization.CultureInfo("en-US")

    'custom constructors
    Public Sub New()

        'define an empty FontItem
    End Sub

    ''' <summary>
    ''' The item is built with hasChanged False, so a new item counts as unchanged. The whole-number
    ''' size widens into the Double field, so 10 is stored as 10.0.
    ''' </summary>
    Public Sub New(ByVal FontFor As String, ByVal Id As Integer, ByVal DisplayName As String, ByVal FontName As String, _
                   ByVal FontSize As Integer, ByVal FontForeground As Color, ByVal FontBackground As Color, _
                   ByVal FontBold As Boolean, ByVal FontItalic As Boolean, ByVal FontUnderline As Boolean, ByVal isCodeFont As Boolean, _
                   ByVal AllowColorMainenance As Boolean, ByVal ShowDisabled As Boolean)
        'define a FontItem with predecided KVP
        m_FontFor = FontFor
        m_Id = Id
        m_DisplayName = DisplayName
        m_Name = FontName
        m_Size = FontSize
        m_Foreground = FontForeground
        m_Background = FontBackground
        m_Bold = FontBold
        m_Italic = FontItalic
        m_Underline = FontUnderline
        m_isCodeFont = isCodeFont
        m_AllowColorMaintenance = AllowColorMainenance
        Me.ShowDisabled = ShowDisabled
    End Sub

    ''' <summary>
    ''' Overwrites every setting but leaves hasChanged as it was: an item already marked changed
    ''' stays marked, and an unchanged one stays unchanged.
    ''' </summary>
    Public Sub Add(ByVal FontFor As String, ByVal Id As Integer, ByVal DisplayName As String, ByVal FontName As String, _
                  ByVal FontSize As Integer, ByVal FontForeground As Color, ByVal FontBackground As Color, _
                  ByVal FontBold As Boolean, ByVal FontItalic As Boolean, ByVal FontUnderline As Boolean, ByVal isCodeFont As Boolean, ByVal AllowColorMainenance As Boolean, _
                  ByVal ShowDisabled As Boolean)
        m_FontFor = FontFor
        m_Id = Id
        m_DisplayName = DisplayName
        m_Name = FontName
        m_Size = FontSize
        m_Foreground = FontForeground
        m_Background = FontBackground
        m_Bold = FontBold
        m_Italic = FontItalic
        m_Underline = FontUnderline
        m_isCodeFont = isCodeFont
        m_AllowColorMaintenance = AllowColorMainenance
        Me.ShowDisabled = ShowDisabled
    End Sub

    ''' <summary>
    ''' Changing FontFor on an item already in a clsFontItems leaves it under its old key. Remove,
    ''' Contains and Replace called with the item then look it up by the new value.
    ''' </summary>
    Public Property FontFor As String
        Get
            Return m_FontFor
        End Get
        Set(ByVal value As String)
            m_FontFor = value
        End Set
    End Property

    Public Property ID As Integer
        Get
            Return m_Id
        End Get
        Set(ByVal value As Integer)
            m_Id = value
            ' Assigning the property marks the item changed even when the new value equals the old
            ' one.
            m_hasChanged = True
        End Set
    End Property

    Public Property DisplayName As String
        Get
            Return m_DisplayName
        End Get
        Set(ByVal value As String)
            m_DisplayName = value
            m_hasChanged = True
        End Set
    End Property

    Public Property Name As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            m_Name = value
            m_hasChanged = True
        End Set
    End Property

    Public Property Size As Double
        Get
            Return m_Size
        End Get
        Set(ByVal value As Double)
            m_Size = value
            m_hasChanged = True
        End Set
    End Property

    Public Property Foreground As Color
        Get
            Return m_Foreground
        End Get
        Set(ByVal value As Color)
            m_Foreground = value
            m_hasChanged = True
        End Set
    End Property

    Public Property Background As Color
        Get
            Return m_Background
        End Get
        Set(ByVal value As Color)
            m_Background = value
            m_hasChanged = True
        End Set
    End Property

    Public Property Bold As Boolean
        Get
            Return m_Bold
        End Get
        Set(ByVal value As Boolean)
            m_Bold = value
        End Set
    End Property

    Public Property Italic As Boolean
        Get
            Return m_Italic
        End Get
        Set(ByVal value As Boolean)
            m_Italic = value
            m_hasChanged = True
        End Set
    End Property

    Public Property Underline As Boolean
        Get
            Return m_Underline
        End Get
        Set(ByVal value As Boolean)
            m_Underline = value
            m_hasChanged = True
        End Set
    End Property

    Public Property isCodeFont As Boolean
        Get
            Return m_isCodeFont
        End Get
        Set(ByVal value As Boolean)
            m_isCodeFont = value
        End Set
    End Property

    Public Property AllowColorMaintenance As Boolean
        Get
            Return m_AllowColorMaintenance
        End Get
        Set(ByVal value As Boolean)
            m_AllowColorMaintenance = value
        End Set
    End Property

    ''' <summary>
    ''' Only this setter can set the flag back to False.
    ''' </summary>
    Public Property hasChanged As Boolean
        Get
            Return m_hasChanged
        End Get

        Set(ByVal value As Boolean)
            m_hasChanged = value
        End Set
    End Property

    ''' <summary>
    ''' Auto-implemented and filled by both the constructor and Add. Setting it does not touch
    ''' hasChanged.
    ''' </summary>
    Public Property ShowDisabled As Boolean

End Class
End Namespace
