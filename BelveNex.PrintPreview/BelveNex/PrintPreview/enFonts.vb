Namespace BelveNex.PrintPreview
''' <summary>
''' Style ids. Each name, upper-cased, is the FontFor key of the clsFontItem that gives the style,
''' so a settings file holds one font item per name. Code tokens, page parts, then the markup
''' elements of XML, XAML and HTML.
''' </summary>
Public Enum enFonts As Integer
    TOKEN_Source_Code = 1
    TOKEN_Line_Numbers = 2
    TOKEN_Syntax_Error = 3
    TOKEN_Keyword = 4
    TOKEN_Comment = 5
    TOKEN_String = 6
    TOKEN_Number = 7
    TOKEN_Identifier = 8
    TOKEN_Operator = 9
    TOKEN_Preprocessor = 10
    TOKEN_Type = 11
    TOKEN_Xml_Doc_Comment = 12
    TOKEN_Xml_Delimiter = 13
    TOKEN_Xml_Name = 14
    TOKEN_Xml_Text = 15
    TOKEN_Xml_Comment = 16
    TOKEN_Page_Header = 17
    TOKEN_Page_Footer = 18
    TOKEN_Xml_CData_Section = 19
    TOKEN_Xml_Attribute_Value = 20
    TOKEN_Line_Labels = 21
    TOKEN_Outline_Banner = 22
    TOKEN_Markup_Entity = 25
    TOKEN_Xaml_Delimiter = 31
    TOKEN_Xaml_Element_Name = 32
    TOKEN_Xaml_Attribute_Name = 33
    TOKEN_Xaml_Operator = 34
    TOKEN_Xaml_Text = 35
    TOKEN_Xaml_Attribute_Value = 36
    TOKEN_Xaml_Markup_Extension = 37
    TOKEN_Xaml_Keyword = 40
    TOKEN_Xaml_Comment = 41
    TOKEN_Xaml_Namespace = 42
    TOKEN_Xaml_Property = 43
    TOKEN_Html_Delimiter = 44
    TOKEN_Html_Element_Name = 45
    TOKEN_Html_Attribute_Name = 46
    TOKEN_Html_Operator = 47
    TOKEN_Html_Text = 48
    TOKEN_Html_Attribute_Value = 49
    TOKEN_Html_Server_Script = 50
    TOKEN_Html_Comment = 54
    TOKEN_Html_Script = 55
    TOKEN_Html_Style = 56
End Enum

''' <summary>
''' Which font set clsFonts uses: the custom one, or the editor one (printer colours or the text
''' editor's own).
''' </summary>
Public Enum enColorUsing As Integer
    CUSTOM_FONTS_AND_COLORS = 0
    PRINTER_FONTS_AND_COLORS = 1
    TEXT_EDITOR_FONTS_AND_COLORS = 2
End Enum
End Namespace
