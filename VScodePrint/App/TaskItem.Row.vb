Namespace App
    Partial Friend Class TaskItem

        ''' <summary>
        ''' The tick of the row in the task-list grid.
        ''' </summary>
        Public Property IsChecked() As Boolean
            Get
                Return _selected
            End Get
            Set(ByVal value As Boolean)
                ' Returning early on an unchanged value means PropertyChanged is raised only for
                ' real changes, so the grid is not refreshed by repeated assignments.
                If value = _selected Then Return
                _selected = value
                NotifyPropertyChanged("IsChecked")
            End Set
        End Property

        ''' <summary>
        ''' The icon of the row's task.
        ''' </summary>
        Public Property Image() As System.Windows.Media.ImageSource
            Get
                Return _image
            End Get
            Set(ByVal value As System.Windows.Media.ImageSource)
                ' The check compares references, so a different ImageSource object showing the
                ' same picture still counts as a change.
                If value Is _image Then Return
                _image = value
                NotifyPropertyChanged("Image")
            End Set
        End Property

        ''' <summary>
        ''' The name passed must match the property's name exactly, because listeners pick out the
        ''' change by that string.
        ''' </summary>
        Public Sub NotifyPropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub
    End Class
End Namespace
