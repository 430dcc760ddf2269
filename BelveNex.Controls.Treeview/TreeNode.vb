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
        Private _isChecked As Boolean? = False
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

        ''' <summary>
        ''' The tick of the node's check box: True, False, or Nothing while only some of its child
        ''' nodes are ticked. Setting it ticks or clears the child nodes alike and updates the parents.
        ''' </summary>
        Public Property IsChecked As Boolean?
            Get
                Return _isChecked
            End Get
            Set(value As Boolean?)
                SetIsChecked(value, True, True)
            End Set
        End Property

        ''' <summary>The texts of the root and of every node down to this one, joined by "\".</summary>
        Public ReadOnly Property FullPath As String
            Get
                If _parent Is Nothing Then Return _text
                Return _parent.FullPath & "\" & _text
            End Get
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

        Private Sub SetIsChecked(value As Boolean?, updateChildren As Boolean, updateParent As Boolean)
            If Nullable.Equals(value, _isChecked) Then Return
            _isChecked = value
            If updateChildren AndAlso value.HasValue Then
                For Each child As TreeNode In _nodes
                    child.SetIsChecked(value, True, False)
                Next
            End If
            If updateParent AndAlso _parent IsNot Nothing Then _parent.UpdateCheckState()
            OnPropertyChanged(NameOf(IsChecked))
        End Sub

        ''' <summary>Sets this node's tick from its child nodes: their common state, or Nothing when they differ.</summary>
        Private Sub UpdateCheckState()
            Dim state As Boolean? = _nodes(0)._isChecked
            For Each child As TreeNode In _nodes
                If Not Nullable.Equals(state, child._isChecked) Then
                    state = Nothing
                    Exit For
                End If
            Next
            SetIsChecked(state, False, True)
        End Sub

        Protected Sub OnPropertyChanged(name As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub

        Public Overrides Function ToString() As String
            Return _text
        End Function
    End Class

End Namespace
