Imports System.Collections.ObjectModel
Imports System.ComponentModel

Namespace BelveNex.Controls

    ''' <summary>
    ''' A node of the wpfTreeview: its text, the image file shown beside it, its check state,
    ''' the item it stands for, its parent and its child nodes. It holds no WPF type, so the
    ''' solution walk can build a tree of them anywhere.
    ''' </summary>
    Public Class TreeNode
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private _text As String = ""
        Private _imageFilename As String = ""
        Private _parent As TreeNode
        Private ReadOnly _nodes As New ObservableCollection(Of TreeNode)

        Public Sub New()
        End Sub

        Public Sub New(text As String)
            _text = text
        End Sub

        ''' <summary>The caption of the node.</summary>
        Public Property Text As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = value
                OnPropertyChanged(NameOf(Text))
            End Set
        End Property

        ''' <summary>The image file shown beside the caption; "" while none is set.</summary>
        Public Property ImageFilename As String
            Get
                Return _imageFilename
            End Get
            Set(value As String)
                _imageFilename = value
                OnPropertyChanged(NameOf(ImageFilename))
            End Set
        End Property

        ''' <summary>The item the node stands for (a project item, a hierarchy id, ...).</summary>
        Public Property Tag As Object

        ''' <summary>The node that holds this one; Nothing for a root.</summary>
        Public ReadOnly Property Parent As TreeNode
            Get
                Return _parent
            End Get
        End Property

        ''' <summary>The child nodes, in the order they were added.</summary>
        Public ReadOnly Property Nodes As ObservableCollection(Of TreeNode)
            Get
                Return _nodes
            End Get
        End Property

        ''' <summary>Adds a child node with the text given and returns it.</summary>
        Public Function Add(text As String) As TreeNode
            Dim node As New TreeNode(text)
            Add(node)
            Return node
        End Function

        ''' <summary>Adds a child node and makes this node its parent.</summary>
        Public Sub Add(node As TreeNode)
            node._parent = Me
            _nodes.Add(node)
        End Sub

        Protected Sub OnPropertyChanged(name As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub

        Public Overrides Function ToString() As String
            Return _text
        End Function
    End Class

End Namespace
