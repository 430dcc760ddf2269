Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media.Imaging

Namespace BelveNex.Controls

    ''' <summary>
    ''' A WPF tree of TreeNodes. Each row shows a check box bound to the node's IsChecked, the
    ''' image file that the node names and the node's text; the child rows come from its Nodes.
    ''' </summary>
    Public Class wpfTreeview
        Inherits TreeView

        Private ReadOnly _nodes As New ObservableCollection(Of TreeNode)

        Public Sub New()
            ItemsSource = _nodes
            ItemTemplate = CreateNodeTemplate()
        End Sub

        ''' <summary>The root nodes.</summary>
        Public ReadOnly Property Nodes As ObservableCollection(Of TreeNode)
            Get
                Return _nodes
            End Get
        End Property

        ''' <summary>The node of the selected row; Nothing while no row is selected.</summary>
        Public ReadOnly Property SelectedNode As TreeNode
            Get
                Return TryCast(SelectedItem, TreeNode)
            End Get
        End Property

        ''' <summary>Removes every node.</summary>
        Public Sub Clear()
            _nodes.Clear()
        End Sub

        ''' <summary>Every ticked node, in tree order, parents before their children.</summary>
        Public Function CheckedNodes() As List(Of TreeNode)
            Dim result As New List(Of TreeNode)
            For Each node As TreeNode In AllNodes()
                If node.IsChecked = True Then result.Add(node)
            Next
            Return result
        End Function

        ''' <summary>Every node, in tree order, parents before their children.</summary>
        Public Function AllNodes() As List(Of TreeNode)
            Dim result As New List(Of TreeNode)
            For Each node As TreeNode In _nodes
                AddWithChildren(node, result)
            Next
            Return result
        End Function

        ''' <summary>The first node whose FullPath is the one given (case-insensitive); Nothing if none.</summary>
        Public Function FindNode(fullPath As String) As TreeNode
            For Each node As TreeNode In AllNodes()
                If String.Equals(node.FullPath, fullPath, StringComparison.OrdinalIgnoreCase) Then Return node
            Next
            Return Nothing
        End Function

        Private Shared Sub AddWithChildren(node As TreeNode, result As List(Of TreeNode))
            result.Add(node)
            For Each child As TreeNode In node.Nodes
                AddWithChildren(child, result)
            Next
        End Sub

        Private Shared Function CreateNodeTemplate() As HierarchicalDataTemplate
            Dim template As New HierarchicalDataTemplate(GetType(TreeNode)) With {.ItemsSource = New Binding("Nodes")}

            Dim row As New FrameworkElementFactory(GetType(StackPanel))
            row.SetValue(StackPanel.OrientationProperty, Orientation.Horizontal)

            Dim check As New FrameworkElementFactory(GetType(CheckBox))
            check.SetBinding(CheckBox.IsCheckedProperty, New Binding("IsChecked") With {.Mode = BindingMode.TwoWay})
            check.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center)
            check.SetValue(UIElement.FocusableProperty, False)
            row.AppendChild(check)

            Dim picture As New FrameworkElementFactory(GetType(Image))
            picture.SetBinding(Image.SourceProperty, New Binding("ImageFilename") With {.Converter = New ImageFileConverter})
            picture.SetValue(FrameworkElement.WidthProperty, 16.0)
            picture.SetValue(FrameworkElement.HeightProperty, 16.0)
            picture.SetValue(FrameworkElement.MarginProperty, New Thickness(3, 0, 3, 0))
            row.AppendChild(picture)

            Dim caption As New FrameworkElementFactory(GetType(TextBlock))
            caption.SetBinding(TextBlock.TextProperty, New Binding("Text"))
            caption.SetValue(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Center)
            row.AppendChild(caption)

            template.VisualTree = row
            Return template
        End Function

        ''' <summary>Turns an image file name into the image shown; Nothing for "" or a missing file.</summary>
        Private Class ImageFileConverter
            Implements IValueConverter

            Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
                Dim filename As String = TryCast(value, String)
                If String.IsNullOrEmpty(filename) OrElse Not File.Exists(filename) Then Return Nothing
                Dim image As New BitmapImage
                image.BeginInit()
                image.CacheOption = BitmapCacheOption.OnLoad
                image.UriSource = New Uri(filename)
                image.EndInit()
                Return image
            End Function

            Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
                Return Binding.DoNothing
            End Function
        End Class
    End Class

End Namespace
