Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Windows.Shapes

Namespace BelveNex.WPFTools

    ''' <summary>
    ''' A drop-down list of the named WPF colours, each shown as a swatch and its name. SelectedColor
    ''' holds the colour chosen; a colour set from code that has no name is added to the list as
    ''' "#AARRGGBB". SelectedColorChanged is raised whenever SelectedColor changes.
    ''' </summary>
    Public Class CustomColorPicker
        Inherits ComboBox

        ''' <summary>
        ''' Two-way by default, so a binding gets the user's pick written back; the callback keeps
        ''' the list selection and the event in step with every change.
        ''' </summary>
        Public Shared ReadOnly SelectedColorProperty As DependencyProperty = DependencyProperty.Register("SelectedColor", GetType(Color), GetType(CustomColorPicker),
            New FrameworkPropertyMetadata(Colors.Black, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnSelectedColorChanged))

        ''' <summary>
        ''' Bubbling lets handlers on any ancestor element receive the change.
        ''' </summary>
        Public Shared ReadOnly SelectedColorChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("SelectedColorChanged", RoutingStrategy.Bubble,
            GetType(RoutedPropertyChangedEventHandler(Of Color)), GetType(CustomColorPicker))

        ''' <summary>
        ''' True only while SelectItem sets SelectedItem, so OnSelectionChanged does not write that
        ''' selection back into SelectedColor.
        ''' </summary>
        Private _isSelecting As Boolean

        Public Sub New()
            ' Every public static Colors property becomes an entry; where two names share one
            ' value, SelectItem picks the one earlier in the list.
            For Each colorProperty As PropertyInfo In GetType(Colors).GetProperties(BindingFlags.Public Or BindingFlags.Static)
                Items.Add(New ColorItem(colorProperty.Name, CType(colorProperty.GetValue(Nothing, Nothing), Color)))
            Next
            ItemTemplate = CreateItemTemplate()
            ' The default Black raises no change callback, so its entry is selected here.
            SelectItem(SelectedColor)
        End Sub

        ''' <summary>The colour chosen.</summary>
        Public Property SelectedColor As Color
            Get
                Return CType(GetValue(SelectedColorProperty), Color)
            End Get
            Set(value As Color)
                SetValue(SelectedColorProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Handlers go to the routed-event store, so those attached on ancestors or in markup
        ''' receive the same event.
        ''' </summary>
        Public Custom Event SelectedColorChanged As RoutedPropertyChangedEventHandler(Of Color)
            AddHandler(value As RoutedPropertyChangedEventHandler(Of Color))
                [AddHandler](SelectedColorChangedEvent, value)
            End AddHandler
            RemoveHandler(value As RoutedPropertyChangedEventHandler(Of Color))
                [RemoveHandler](SelectedColorChangedEvent, value)
            End RemoveHandler
            RaiseEvent(sender As Object, e As RoutedPropertyChangedEventArgs(Of Color))
                [RaiseEvent](e)
            End RaiseEvent
        End Event

        ''' <summary>
        ''' WPF calls this only when the stored value really changes; the list entry is selected
        ''' before handlers hear of the change.
        ''' </summary>
        Private Shared Sub OnSelectedColorChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim picker As CustomColorPicker = CType(d, CustomColorPicker)
            picker.SelectItem(CType(e.NewValue, Color))
            picker.RaiseEvent(New RoutedPropertyChangedEventArgs(Of Color)(CType(e.OldValue, Color), CType(e.NewValue, Color), SelectedColorChangedEvent))
        End Sub

        ''' <summary>
        ''' A user pick sets SelectedColor, whose callback runs SelectItem, finds this same entry
        ''' and, with _isSelecting set, does not loop back here.
        ''' </summary>
        Protected Overrides Sub OnSelectionChanged(e As SelectionChangedEventArgs)
            MyBase.OnSelectionChanged(e)
            Dim item As ColorItem = TryCast(SelectedItem, ColorItem)
            If item IsNot Nothing AndAlso Not _isSelecting Then SelectedColor = item.Color
        End Sub

        ''' <summary>Selects the list entry of the colour, adding one when the colour has none.</summary>
        Private Sub SelectItem(value As Color)
            Dim match As ColorItem = Nothing
            ' A linear search; the first entry with an equal colour wins.
            For Each item As ColorItem In Items
                If item.Color = value Then
                    match = item
                    Exit For
                End If
            Next
            ' The new entry is appended, so setting the same unnamed colour again reuses it rather
            ' than adding another.
            If match Is Nothing Then
                match = New ColorItem(value.ToString(), value)
                Items.Add(match)
            End If
            _isSelecting = True
            SelectedItem = match
            _isSelecting = False
        End Sub

        Private Shared Function CreateItemTemplate() As DataTemplate
            ' The template is built in code; its bindings read the Brush and Name of each
            ' ColorItem.
            Dim template As New DataTemplate(GetType(ColorItem))
            Dim row As New FrameworkElementFactory(GetType(StackPanel))
            row.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal)

            Dim swatch As New FrameworkElementFactory(GetType(Rectangle))
            swatch.SetBinding(Shape.FillProperty, New Binding("Brush"))
            swatch.SetValue(Shape.StrokeProperty, Brushes.Gray)
            swatch.SetValue(FrameworkElement.WidthProperty, 14.0)
            swatch.SetValue(FrameworkElement.HeightProperty, 14.0)
            swatch.SetValue(FrameworkElement.MarginProperty, New Thickness(0, 0, 4, 0))
            row.AppendChild(swatch)

            Dim caption As New FrameworkElementFactory(GetType(TextBlock))
            caption.SetBinding(TextBlock.TextProperty, New Binding("Name"))
            row.AppendChild(caption)

            template.VisualTree = row
            Return template
        End Function

        ''' <summary>One entry of the list: a colour, its name and a brush of it for the swatch.</summary>
        Public Class ColorItem
            ''' <summary>
            ''' The brush is frozen, so it cannot change and may be shared by every swatch drawn for
            ''' the entry.
            ''' </summary>
            Public Sub New(name As String, color As Color)
                Me.Name = name
                Me.Color = color
                Brush = New SolidColorBrush(color)
                Brush.Freeze()
            End Sub

            Public ReadOnly Property Name As String
            Public ReadOnly Property Color As Color
            Public ReadOnly Property Brush As SolidColorBrush
        End Class
    End Class

End Namespace
