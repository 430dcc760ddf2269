' Keeps the add-in's print settings in one object. One part is a set of scalar options whose
' setters also write the value into the host's DTE option properties; the other is many
' AddInGlobals setting groups plus the fonts in CodeDisplayOptions. The constructor creates every
' group and then reads the default options file and the user's settings file over them, in that
' order. SaveSettings and LoadSettings move the groups to and from one XML document by reflection:
' SettingsGroups picks the fields, WriteGroup and ReadGroup walk each group recursively, and the
' font helpers handle clsFonts. Dispose clears the paper size cache and disposes the fonts.
Imports BelveNex.PrintPreview
Imports System.Drawing
Imports Microsoft.VisualStudio.Shell
Imports System.ComponentModel
Imports System.Reflection
Imports System.Xml

Namespace App
Partial Friend Class PrintOptions
    Implements IDisposable
    ''' <summary>
    ''' Names this class as the log source for failures in OpenProject and LoadSettings;
    ''' SaveSettings logs under its tag instead.
    ''' </summary>
    Private Const CLASS_NAME As String = "clsOptions"
    Private _isDirty As Boolean = False
    ''' <summary>
    ''' Backing fields for the option properties below. Each setter stores the value here first and
    ''' then writes the host option, so the field holds the new value even if the host write throws.
    ''' </summary>
    Private _lineSpacing As Integer
    Private _topMargin As Integer
    Private _leftMargin As Integer
    Private _rightMargin As Integer
    Private _bottomMargin As Integer
    Private _fontSize As Integer
    Private _tabWidth As Integer
    Private _lineNumberWidth As Integer
    Private _headerHeight As Integer
    Private _pageCount As Integer
    ''' <summary>
    ''' These text fields are neither AddInGlobals groups nor clsFonts, so SettingsGroups leaves
    ''' them out and SaveSettings does not write them.
    ''' </summary>
    Friend _headerText As String
    Friend _footerText As String
    Friend _orientation As AddInGlobals.ShadeSettings
    ''' <summary>
    ''' Each group is saved as one element named after its field. Renaming a field therefore leaves
    ''' its saved values unread, and the field keeps its defaults.
    ''' </summary>
    Friend Bitmaps As AddInGlobals.CodeFileInfo
    Friend _margins As AddInGlobals.LineState
    Friend PrintOptions As AddInGlobals.FlagText
    ''' <summary>
    ''' The constructor sizes this array at three items. ReadGroup fills the items by position and
    ''' never resizes the array, so extra saved items are ignored.
    ''' </summary>
    Friend BlockDividers() As AddInGlobals.PairInfo
    Friend ty As AddInGlobals.NamedFlag
    Friend Options As AddInGlobals.CountFlags
    Friend ConnectingLineOptions As AddInGlobals.ToggleInfo
    Friend _fontName As String
    ''' <summary>
    ''' Created at declaration and not in the constructor. It is saved through the clsFonts branch
    ''' of WriteGroup and disposed by Dispose.
    ''' </summary>
    Friend CodeDisplayOptions As clsFonts = New clsFonts
    Friend PrintConfiguration As AddInGlobals.PrintFlags
    Friend HeaderFooter As AddInGlobals.RangeAndSet
    Friend TaskList As AddInGlobals.PrintSettings
    Friend AlternativeLine As AddInGlobals.FontFlagAmount
    Friend PageSetup As AddInGlobals.PageSetup
    Friend WindowSpecificSettings As AddInGlobals.ZoomState
    Friend PrinterSetup As AddInGlobals.SingleText
    Friend Watermark As AddInGlobals.NameHolder
    Friend UserData As AddInGlobals.FileSpec
    Friend TableOfContents As AddInGlobals.FourFlags
    Friend ts As AddInGlobals.LevelAndKind
    Friend ExportOptions As AddInGlobals.OptionalText
    Friend General As AddInGlobals.FlagPair
    ''' <summary>
    ''' This is not a settings group, so it is not saved; Dispose empties it.
    ''' </summary>
    Friend PaperSizeCache As Hashtable = New Hashtable
    Friend _useColour As Boolean = False
    Friend _printedAt As DateTime
    ''' <summary>
    ''' Written as attributes of the root element and not as a group. LoadSettings reads each one
    ''' back only when its attribute is present.
    ''' </summary>
    Friend ExcludeFoldersAndFiles As String = ""
    Friend AdditionalFileTypes As String = ""
    ''' <summary>
    ''' The attributes that a font item element holds; the element name is its FontFor.
    ''' </summary>
    Private Shared ReadOnly _fontAttributes() As String = {"ID", "DisplayName", "Name", "Size", "Foreground", "Background", "Bold", "Italic", "Underline", "isCodeFont", "AllowColorMaintenance", "ShowDisabled"}

    ''' <summary>
    ''' Starts with the shipped defaults, then reads the user's settings file over them.
    ''' </summary>
    Public Sub New()
        _useColour = False
        ' Every group must exist before the loads below. SettingsGroups skips fields that are
        ' Nothing and ReadGroup returns on Nothing, so a group left unset would load nothing.
        Bitmaps = New AddInGlobals.CodeFileInfo
        PrintOptions = New AddInGlobals.FlagText
        BlockDividers = New AddInGlobals.PairInfo() {New AddInGlobals.PairInfo, New AddInGlobals.PairInfo, New AddInGlobals.PairInfo}
        ty = New AddInGlobals.NamedFlag
        Options = New AddInGlobals.CountFlags
        ConnectingLineOptions = New AddInGlobals.ToggleInfo
        PrintConfiguration = New AddInGlobals.PrintFlags
        HeaderFooter = New AddInGlobals.RangeAndSet
        TaskList = New AddInGlobals.PrintSettings
        AlternativeLine = New AddInGlobals.FontFlagAmount
        PageSetup = New AddInGlobals.PageSetup
        WindowSpecificSettings = New AddInGlobals.ZoomState
        PrinterSetup = New AddInGlobals.SingleText
        Watermark = New AddInGlobals.NameHolder
        UserData = New AddInGlobals.FileSpec
        TableOfContents = New AddInGlobals.FourFlags
        ts = New AddInGlobals.LevelAndKind
        ExportOptions = New AddInGlobals.OptionalText
        General = New AddInGlobals.FlagPair
        ' The defaults load first and the user's file second. LoadSettings only overwrites values
        ' the file holds, so the user's values win and the defaults fill any gaps. A False result
        ' from either call is ignored here.
        LoadSettings(AddInGlobals.DefaultOptionFile())
        LoadSettings(AddInGlobals.SettingsFile())
    End Sub

    ''' <summary>
    ''' The getter returns only the stored field and never reads the host option back.
    ''' </summary>
    Friend Property LineSpacing() As Integer
        Get
            Return _lineSpacing
        End Get
        Set(ByVal Value As Integer)
            _lineSpacing = Value
            Dim tempprops As EnvDTE.Properties
            Dim poption As EnvDTE.Property
            ' Finds the host options page by two string-table keys and sets one of its properties.
            ' An error from the host propagates to the caller after the field has already changed.
            tempprops = AddInGlobals.HostDte.Properties(StringTable.GetString(4885), StringTable.GetString(5073))
            poption = tempprops.Item(StringTable.GetString(5084))
            poption.Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns 2 in place of the stored value while ActiveFontStyle.HeaderHeightEnabled is False.
    ''' After HeaderHeight = 12, it reads 2 with the flag off and 12 again once the flag is on,
    ''' because the setter kept 12.
    ''' </summary>
    Friend Property HeaderHeight() As Integer
        Get
            If AddInGlobals.ActiveFontStyle.HeaderHeightEnabled Then
                Return _headerHeight
            Else
                Return 2
            End If
        End Get
        Set(ByVal Value As Integer)
            _headerHeight = Value
            Dim tempprops As EnvDTE.Properties
            Dim poption As EnvDTE.Property
            tempprops = AddInGlobals.HostDte.Properties(StringTable.GetString(4885), StringTable.GetString(5305))
            poption = tempprops.Item(StringTable.GetString(5084))
            poption.Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Gated like HeaderHeight, by TopMarginEnabled.
    ''' </summary>
    Friend Property TopMargin() As Integer
        Get
            If AddInGlobals.ActiveFontStyle.TopMarginEnabled Then
                Return _topMargin
            Else
                Return 2
            End If
        End Get
        Set(ByVal Value As Integer)
            _topMargin = Value
            Dim tempprops As EnvDTE.Properties
            Dim poption As EnvDTE.Property
            tempprops = AddInGlobals.HostDte.Properties(StringTable.GetString(4885), StringTable.GetString(5187))
            poption = tempprops.Item(StringTable.GetString(5084))
            poption.Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Gated like HeaderHeight, by LeftMarginEnabled.
    ''' </summary>
    Friend Property LeftMargin() As Integer
        Get
            If AddInGlobals.ActiveFontStyle.LeftMarginEnabled Then
                Return _leftMargin
            Else
                Return 2
            End If
        End Get
        Set(ByVal Value As Integer)
            _leftMargin = Value
            Dim tempprops As EnvDTE.Properties
            Dim poption As EnvDTE.Property
            tempprops = AddInGlobals.HostDte.Properties(StringTable.GetString(4885), StringTable.GetString(7775))
            poption = tempprops.Item(StringTable.GetString(5084))
            poption.Value = Value
        End Set
    End Property

    ''' <summary>
    ''' No enable flag gates this getter, so it always returns the stored value.
    ''' </summary>
    Friend Property RightMargin() As Integer
        Get
            Return _rightMargin
        End Get
        Set(ByVal Value As Integer)
            _rightMargin = Value
            Dim tempprops As EnvDTE.Properties
            Dim poption As EnvDTE.Property
            tempprops = AddInGlobals.HostDte.Properties(StringTable.GetString(4885), StringTable.GetString(4906))
            poption = tempprops.Item(StringTable.GetString(5084))
            poption.Value = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter is gated by PageCountEnabled. The setter only stores the value and writes nothing
    ''' to the host.
    ''' </summary>
    Friend Property PageCount() As Integer
        Get
            If AddInGlobals.ActiveFontStyle.PageCountEnabled Then
                Return _pageCount
            Else
                Return 2
            End If
        End Get
        Set(ByVal Value As Integer)
            _pageCount = Value
        End Set
    End Property

    ''' <summary>
    ''' Gated like HeaderHeight, by BottomMarginEnabled.
    ''' </summary>
    Friend Property BottomMargin() As Integer
        Get
            If AddInGlobals.ActiveFontStyle.BottomMarginEnabled Then
                Return _bottomMargin
            Else
                Return 2
            End If
        End Get
        Set(ByVal Value As Integer)
            _bottomMargin = Value
            Dim tempprops As EnvDTE.Properties
            Dim poption As EnvDTE.Property
            tempprops = AddInGlobals.HostDte.Properties(StringTable.GetString(4885), StringTable.GetString(5239))
            poption = tempprops.Item(StringTable.GetString(5084))
            poption.Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Gated like HeaderHeight, by FontSizeEnabled.
    ''' </summary>
    Friend Property FontSize() As Integer
        Get
            If AddInGlobals.ActiveFontStyle.FontSizeEnabled Then
                Return _fontSize
            Else
                Return 2
            End If
        End Get
        Set(ByVal Value As Integer)
            _fontSize = Value
            Dim tempprops As EnvDTE.Properties
            Dim poption As EnvDTE.Property
            tempprops = AddInGlobals.HostDte.Properties(StringTable.GetString(4885), StringTable.GetString(18076))
            poption = tempprops.Item(StringTable.GetString(5084))
            poption.Value = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter is ungated, and the setter mirrors the value to the host like the others.
    ''' </summary>
    Friend Property TabWidth() As Integer
        Get
            Return _tabWidth
        End Get
        Set(ByVal Value As Integer)
            _tabWidth = Value
            Dim tempprops As EnvDTE.Properties
            Dim poption As EnvDTE.Property
            tempprops = AddInGlobals.HostDte.Properties(StringTable.GetString(4885), StringTable.GetString(5021))
            poption = tempprops.Item(StringTable.GetString(5084))
            poption.Value = Value
        End Set
    End Property

    Friend Property LineNumberWidth() As Integer
        Get
            Return _lineNumberWidth
        End Get
        Set(ByVal Value As Integer)
            _lineNumberWidth = Value
            Dim tempprops As EnvDTE.Properties
            Dim poption As EnvDTE.Property
            tempprops = AddInGlobals.HostDte.Properties(StringTable.GetString(4885), StringTable.GetString(4973))
            poption = tempprops.Item(StringTable.GetString(5084))
            poption.Value = Value
        End Set
    End Property

    Friend Property IsDirty() As Boolean
        Get
            Return _isDirty
        End Get
        Set(ByVal Value As Boolean)
            _isDirty = Value
        End Set
    End Property

#Region " Settings file "

    ''' <summary>
    ''' Run when the package loads: reads the settings file, or the defaults when there is none or
    ''' it cannot be read, and then writes the settings file from them. False when neither reads.
    ''' </summary>
    Friend Function Verify() As Boolean
        ' A readable settings file ends the check here, without rewriting the file.
        If LoadSettings(AddInGlobals.SettingsFile()) Then Return True
        If Not LoadSettings(AddInGlobals.DefaultOptionFile()) Then Return False
        ' SaveSettings with no file name writes to the settings file, so the defaults just read
        ' become the user's file.
        Return SaveSettings("Verify")
    End Function

    ''' <summary>
    ''' Starts a run over the whole solution; a command sets another scope after this.
    ''' </summary>
    Friend Sub Reset()
        PrintConfiguration.Mode = AddInGlobals.ItemKind.TREEVIEW_DOUBLE_PROJECTS_SOLUTION
        ProjectFile = ""
    End Sub

    ''' <summary>
    ''' The project that a project run takes instead of the selected one: the file that
    ''' OpenProject opened for the command's argument, "" otherwise.
    ''' </summary>
    Friend ProjectFile As String = ""

    ''' <summary>
    ''' Adds the project file to the host's open solution unless it is already there, and makes it
    ''' the project of the run. False when the file does not exist or the host refuses it.
    ''' </summary>
    Friend Function OpenProject(ByVal projectFile As String) As Boolean
        Try
            ' A missing file returns before ProjectFile changes, so the previous project stays in
            ' place.
            If Not IO.File.Exists(projectFile) Then Return False
            ' Set before the solution is touched, so it holds the new path even when AddFromFile
            ' then fails and False is returned.
            Me.ProjectFile = projectFile
            For Each project As EnvDTE.Project In AddInGlobals.HostDte.Solution.Projects
                ' Compares full paths case-insensitively, so a project already in the solution is
                ' not added a second time.
                If String.Equals(project.FullName, projectFile, StringComparison.OrdinalIgnoreCase) Then Return True
            Next
            ' False as the second argument adds the project to the open solution and keeps that
            ' solution open.
            AddInGlobals.HostDte.Solution.AddFromFile(projectFile, False)
            Return True
        Catch ex As Exception
            AddInGlobals.HandleExceptionSilently(ex, CLASS_NAME)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes every settings group to fileName, or to the settings file when it is "". The tag
    ''' names the occasion in the log. With showErrors a failure is shown, otherwise only logged.
    ''' </summary>
    Friend Function SaveSettings(ByVal tag As String, Optional ByVal fileName As String = "", Optional ByVal showErrors As Boolean = False) As Boolean
        Try
            ' An empty name means the user's settings file, so the log entry below shows the real
            ' target.
            If fileName = "" Then fileName = AddInGlobals.SettingsFile()
            AddInGlobals.Logger.WriteEntry(CLASS_NAME, tag, fileName)
            Dim document As New XmlDocument
            ' The root name comes from the string table, and LoadSettings rejects any file whose
            ' root name differs.
            Dim root As XmlElement = document.CreateElement(StringTable.GetString(23227))
            document.AppendChild(root)
            root.SetAttribute("ExcludeFoldersAndFiles", ExcludeFoldersAndFiles)
            root.SetAttribute("AdditionalFileTypes", AdditionalFileTypes)
            ' GetFields gives no guaranteed field order, so element order may vary between runs.
            ' LoadSettings looks groups up by name and does not depend on that order.
            For Each group As FieldInfo In SettingsGroups()
                WriteGroup(root, group.Name, group.GetValue(Me))
            Next
            ' XmlDocument.Save overwrites an existing file. Nothing is written if an earlier step
            ' threw.
            document.Save(fileName)
            Return True
        Catch ex As Exception
            ' Either way the failure becomes a False result, and no exception leaves the method.
            If showErrors Then AddInGlobals.ShowMessage(ex, tag) Else AddInGlobals.HandleExceptionSilently(ex, tag)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the groups that a settings file holds over the current values; values it lacks keep
    ''' theirs. False when the file is missing, broken or not a settings document.
    ''' </summary>
    Friend Function LoadSettings(ByVal fileName As String) As Boolean
        Try
            ' A missing file is a normal False result, not an error, and it changes nothing.
            If Not IO.File.Exists(fileName) Then Return False
            Dim document As New XmlDocument
            document.Load(fileName)
            Dim root As XmlElement = document.DocumentElement
            ' A file with a different root name changes nothing, not even the two root attributes.
            If root.Name <> StringTable.GetString(23227) Then Return False
            If root.HasAttribute("ExcludeFoldersAndFiles") Then ExcludeFoldersAndFiles = root.GetAttribute("ExcludeFoldersAndFiles")
            If root.HasAttribute("AdditionalFileTypes") Then AdditionalFileTypes = root.GetAttribute("AdditionalFileTypes")
            For Each group As FieldInfo In SettingsGroups()
                ' root(name) returns the first child element with that name, or Nothing. A group
                ' absent from the file therefore keeps its current values.
                If root(group.Name) IsNot Nothing Then ReadGroup(root(group.Name), group.GetValue(Me))
            Next
            Return True
        Catch ex As Exception
            ' Values read before an exception stay applied, so a half-read file can leave a mix of
            ' old and new values.
            AddInGlobals.HandleExceptionSilently(ex, CLASS_NAME)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The fields that hold a settings group: the fonts, and each AddInGlobals class or array of
    ''' them that is set.
    ''' </summary>
    Private Function SettingsGroups() As List(Of FieldInfo)
        Dim groups As New List(Of FieldInfo)
        ' Includes public and non-public instance fields alike, so a private field of a qualifying
        ' type counts too.
        For Each field As FieldInfo In GetType(PrintOptions).GetFields(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
            ' An array is judged by its element type, so BlockDividers, an array of
            ' AddInGlobals.PairInfo, qualifies as one group.
            Dim fieldType As Type = If(field.FieldType.IsArray, field.FieldType.GetElementType, field.FieldType)
            ' Keeps fields whose type is clsFonts or is nested inside AddInGlobals, and only while
            ' they hold a value.
            If field.GetValue(Me) IsNot Nothing AndAlso (fieldType Is GetType(clsFonts) OrElse fieldType.DeclaringType Is GetType(AddInGlobals)) Then groups.Add(field)
        Next
        Return groups
    End Function

    ''' <summary>
    ''' True for a type stored as an attribute: text, numbers, flags, enums and colours.
    ''' </summary>
    Private Shared Function IsPlainValue(ByVal valueType As Type) As Boolean
        ' String is tested first. Any other type counts only if its TypeConverter reads from a
        ' string; a type without one is written as a nested element instead.
        Return valueType Is GetType(String) OrElse TypeDescriptor.GetConverter(valueType).CanConvertFrom(GetType(String))
    End Function

    ''' <summary>
    ''' Writes one group as an element: its plain values as attributes, its parts as child
    ''' elements, an array as one child per item, and the fonts as one child per font item.
    ''' </summary>
    Private Sub WriteGroup(ByVal parent As XmlElement, ByVal name As String, ByVal group As Object)
        ' A Nothing group or nested field writes no element, and ReadGroup then leaves the
        ' matching value as it is.
        If group Is Nothing Then Return
        Dim element As XmlElement = parent.OwnerDocument.CreateElement(name)
        parent.AppendChild(element)
        If TypeOf group Is clsFonts Then
            Dim fonts As clsFonts = DirectCast(group, clsFonts)
            ' ColorUsing is written by its enum name and OutputInColor as True or False. These are
            ' the forms that Enum.Parse and CBool read back.
            element.SetAttribute("ColorUsing", fonts.ColorUsing.ToString)
            element.SetAttribute("OutputInColor", fonts.OutputInColor.ToString)
            WriteFontItems(element, "CustomFontItems", fonts.CustomFontItems)
            WriteFontItems(element, "EditorFontItems", fonts.EditorFontItems)
        ElseIf TypeOf group Is Array Then
            For Each item As Object In DirectCast(group, Array)
                ' Each item's element is named by its type, so items are told apart only by
                ' position. ReadGroup reads them back in the same order.
                WriteGroup(element, item.GetType.Name, item)
            Next
        Else
            ' Every instance field is written, public or not, so adding a field to a group type
            ' adds it to the file.
            For Each field As FieldInfo In group.GetType.GetFields(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
                If IsPlainValue(field.FieldType) Then
                    ' Invariant-culture text keeps numbers and colours independent of the
                    ' machine's locale. A Nothing string becomes an empty attribute.
                    element.SetAttribute(field.Name, TypeDescriptor.GetConverter(field.FieldType).ConvertToInvariantString(field.GetValue(group)))
                Else
                    ' Any other field is recursed into as a child element named after the field.
                    WriteGroup(element, field.Name, field.GetValue(group))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Writes one container element with a child for each font item. Unlike WriteGroup, it reads
    ''' clsFontItem properties and not fields.
    ''' </summary>
    Private Sub WriteFontItems(ByVal parent As XmlElement, ByVal name As String, ByVal items As clsFontItems)
        Dim element As XmlElement = parent.OwnerDocument.CreateElement(name)
        parent.AppendChild(element)
        ' Sorting by ID keeps the output order stable. Two items with the same ID make
        ' SortedList.Add throw, and SaveSettings then returns False.
        Dim sorted As New SortedList
        For Each entry As DictionaryEntry In items
            sorted.Add(DirectCast(entry.Value, clsFontItem).ID, entry.Value)
        Next
        For Each item As clsFontItem In sorted.Values
            ' The item's FontFor becomes the element name, so it must be a valid XML name or
            ' CreateElement throws.
            Dim itemElement As XmlElement = parent.OwnerDocument.CreateElement(item.FontFor)
            element.AppendChild(itemElement)
            For Each attribute As String In _fontAttributes
                ' Each name in _fontAttributes must be a property of clsFontItem. Otherwise
                ' GetProperty returns Nothing and the next line throws.
                Dim itemProperty As PropertyInfo = GetType(clsFontItem).GetProperty(attribute)
                itemElement.SetAttribute(attribute, TypeDescriptor.GetConverter(itemProperty.PropertyType).ConvertToInvariantString(itemProperty.GetValue(item, Nothing)))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Reads an element written by WriteGroup into the group's values.
    ''' </summary>
    Private Sub ReadGroup(ByVal element As XmlElement, ByVal group As Object)
        If group Is Nothing Then Return
        If TypeOf group Is clsFonts Then
            Dim fonts As clsFonts = DirectCast(group, clsFonts)
            ' Enum.Parse is case-sensitive here, and an unknown name throws, which ends the whole
            ' load.
            If element.HasAttribute("ColorUsing") Then fonts.ColorUsing = CType([Enum].Parse(GetType(enColorUsing), element.GetAttribute("ColorUsing")), enColorUsing)
            If element.HasAttribute("OutputInColor") Then fonts.OutputInColor = CBool(element.GetAttribute("OutputInColor"))
            If element("CustomFontItems") IsNot Nothing Then ReadFontItems(element("CustomFontItems"), fonts.CustomFontItems)
            If element("EditorFontItems") IsNot Nothing Then ReadFontItems(element("EditorFontItems"), fonts.EditorFontItems)
        ElseIf TypeOf group Is Array Then
            Dim items As Array = DirectCast(group, Array)
            Dim index As Integer = 0
            For Each child As XmlNode In element.ChildNodes
                ' Non-element nodes such as comments and whitespace are skipped without using up
                ' an index. With three items and four child elements, the fourth element is
                ' ignored; with two elements, the third item keeps its value.
                If TypeOf child Is XmlElement AndAlso index < items.Length Then
                    ReadGroup(DirectCast(child, XmlElement), items.GetValue(index))
                    index += 1
                End If
            Next
        Else
            For Each field As FieldInfo In group.GetType.GetFields(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
                If IsPlainValue(field.FieldType) Then
                    ' Only attributes that are present are read. A value the converter cannot
                    ' parse throws and ends the load.
                    If element.HasAttribute(field.Name) Then field.SetValue(group, TypeDescriptor.GetConverter(field.FieldType).ConvertFromInvariantString(element.GetAttribute(field.Name)))
                ElseIf element(field.Name) IsNot Nothing Then
                    ' The nested object must already exist. A field that is Nothing stays Nothing,
                    ' because ReadGroup returns at once.
                    ReadGroup(element(field.Name), field.GetValue(group))
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Adds or replaces one font item per child element; the element name is the item's FontFor.
    ''' </summary>
    Private Sub ReadFontItems(ByVal element As XmlElement, ByVal items As clsFontItems)
        For Each child As XmlNode In element.ChildNodes
            If TypeOf child Is XmlElement Then
                ' Each element gets a new item, so attributes the element lacks keep clsFontItem's
                ' own defaults and not the previous item's values.
                Dim item As New clsFontItem With {.FontFor = child.Name}
                For Each attribute As String In _fontAttributes
                    Dim itemProperty As PropertyInfo = GetType(clsFontItem).GetProperty(attribute)
                    If DirectCast(child, XmlElement).HasAttribute(attribute) Then
                        itemProperty.SetValue(item, TypeDescriptor.GetConverter(itemProperty.PropertyType).ConvertFromInvariantString(DirectCast(child, XmlElement).GetAttribute(attribute)), Nothing)
                    End If
                Next
                ' Cleared last, after all the property sets, so the item reaches the collection
                ' with hasChanged False.
                item.hasChanged = False
                items.Replace(item)
            End If
        Next
    End Sub

#End Region

#Region " IDisposable implementation "

    ' Track whether Dispose has been called.
    Private _disposed As Boolean = False
    Friend Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' A second Dispose returns here and does nothing.
        If _disposed Then Exit Sub
        If disposing Then
            ' This cleanup runs only when disposing is True, as it is from the public Dispose.
            PaperSizeCache.Clear()
            CodeDisplayOptions.Dispose()
        End If
        _disposed = True
    End Sub

#End Region

End Class
End Namespace
