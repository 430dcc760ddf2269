' Keeps clsFontItem objects in a dictionary whose keys are the FontFor text upper-cased with
' BasPrintPreviewMain._defaultCulture. Every add, lookup and removal upper-cases the same way, so
' "Header" and "HEADER" reach the same entry. Both Add overloads refuse a key that is already
' present. Replace removes first and so overwrites, and the indexer setter either overwrites or
' adds.
Option Strict On
Imports System.Drawing
Imports System.Collections

Namespace BelveNex.PrintPreview
Public Class clsFontItems
    Inherits System.Collections.DictionaryBase

    Private Const COMPONENT_NAME As String = "clsFontItems"

    'our custom object for managing fonts
    Public Sub New()

    End Sub

    ''' <summary>
    ''' A duplicate key makes the underlying Hashtable throw ArgumentException, for example when
    ''' adding FontFor "Title" after "TITLE".
    ''' </summary>
    Public Sub Add(ByVal Font As clsFontItem)
        ' Call Item.Set if you want to allow the user to overwrite an item within the Dictionary. 
        Dictionary.Add(Font.FontFor.ToUpper(BasPrintPreviewMain._defaultCulture), Font)
    End Sub

    ''' <summary>
    ''' The key text also becomes the new item's FontFor, so the key and FontFor match.
    ''' </summary>
    Public Sub Add(ByVal DisplayItemNAme As String, ByVal ID As Integer, ByVal DisplayName As String, ByVal FontName As String, _
                    ByVal FontSize As Integer, ByVal FontForeground As Color, ByVal FontBackground As Color, _
                    ByVal FontBold As Boolean, ByVal FontItalic As Boolean, ByVal FontUnderlined As Boolean, _
                    ByVal isCodeFont As Boolean, ByVal AllowColorMaintenance As Boolean, _
                    ByVal ShowDisabled As Boolean)
        ' Call Item.Set if you want to allow the user to overwrite an item within the Dictionary. 
        Dictionary.Add(DisplayItemNAme.ToUpper(BasPrintPreviewMain._defaultCulture), New clsFontItem(DisplayItemNAme, ID, DisplayName, FontName, FontSize, FontForeground, FontBackground, FontBold, FontItalic, FontUnderlined, isCodeFont, AllowColorMaintenance, ShowDisabled))
    End Sub

    ''' <summary>
    ''' Removing a key that is not present does nothing.
    ''' </summary>
    Public Sub Remove(ByVal FontFor As String)
        Dictionary.Remove(FontFor.ToUpper(BasPrintPreviewMain._defaultCulture))
    End Sub

    Public Sub Remove(ByVal Font As clsFontItem)
        Dictionary.Remove(Font.FontFor.ToUpper(BasPrintPreviewMain._defaultCulture))
    End Sub

    ''' <summary>
    ''' Because it removes and then adds, an item that was not present is simply added.
    ''' </summary>
    Public Sub Replace(ByVal Font As clsFontItem)
        Dictionary.Remove(Font.FontFor.ToUpper(BasPrintPreviewMain._defaultCulture))
        Add(Font)
    End Sub

    Public Function Contains(ByVal Font As clsFontItem) As Boolean
        Return Dictionary.Contains(Font.FontFor.ToUpper(BasPrintPreviewMain._defaultCulture))
    End Function

    Public Function Contains(ByVal FontFor As String) As Boolean
        Return Dictionary.Contains(FontFor.ToUpper(BasPrintPreviewMain._defaultCulture))
    End Function

    Public Function Font(ByVal FontFor As String) As clsFontItem
        If (Contains(FontFor) = True) Then Return CType(Dictionary(FontFor.ToUpper(BasPrintPreviewMain._defaultCulture)), clsFontItem) Else Return Nothing
    End Function

    ''' <summary>
    ''' The key is the name of the enFonts member, upper-cased. A missing entry gives Nothing.
    ''' </summary>
    Public Function Font(ByVal fnt As enFonts) As clsFontItem
        Return CType(Dictionary(System.Enum.GetName(GetType(enFonts), fnt).ToUpper(BasPrintPreviewMain._defaultCulture)), clsFontItem)
    End Function

    Public Sub RemoveAll()
        Dictionary.Clear()
    End Sub

    Public Function Keys() As ICollection
        Return Dictionary.Keys
    End Function

    'custom indexer...accepts a string key and returns a clsFontItem
    Default Public Property Item(ByVal DisplayItemName As String) As clsFontItem
        Get
            ' A missing key returns Nothing rather than throwing.
            Return CType(Dictionary(DisplayItemName.ToUpper(BasPrintPreviewMain._defaultCulture)), clsFontItem)
        End Get
        Set(ByVal Value As clsFontItem)
            ' Stores the item under the given key, not under the item's FontFor.
            Dictionary(DisplayItemName.ToUpper(BasPrintPreviewMain._defaultCulture)) = Value
        End Set
    End Property
End Class
End Namespace
