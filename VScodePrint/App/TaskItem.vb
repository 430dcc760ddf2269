' Holds one task entry (project name, description, file name and line number) and reports changes
' to whoever listens on PropertyChanged. Each setter compares the new value with the stored one
' and returns early if they match. Otherwise it stores the value, then calls NotifyPropertyChanged
' with a name read from StringTable, so listeners see only real changes.
Namespace App
    Partial Friend Class TaskItem
        Implements System.ComponentModel.INotifyPropertyChanged

        Sub New()
        End Sub

        Private _projectName As String = String.Empty

        Public Property ProjectName() As String
            Get
                Return _projectName
            End Get
            Set(ByVal value As String)
                ' VB string equality treats Nothing and an empty string as equal, so assigning
                ' Nothing while the field is empty changes nothing and raises no notification.
                If value = _projectName Then Return
                _projectName = value
                NotifyPropertyChanged(StringTable.GetString(50659))
            End Set
        End Property

        Private _description As String = String.Empty

        Public Property Description() As String
            Get
                Return _description
            End Get
            Set(ByVal value As String)
                If value = _description Then Return
                _description = value
                NotifyPropertyChanged(StringTable.GetString(50682))
            End Set
        End Property

        Private _filename As String = String.Empty

        Public Property Filename() As String
            Get
                Return _filename
            End Get
            Set(ByVal value As String)
                If value = _filename Then Return
                _filename = value
                NotifyPropertyChanged(StringTable.GetString(15714))
            End Set
        End Property


        Private _line As Integer = 0

        Public Property Line() As System.Int32
            Get
                Return _line
            End Get
            Set(ByVal value As System.Int32)
                ' Setting Line to 12 twice stores it once and notifies once; the second call
                ' returns here.
                If value = _line Then Return
                _line = value
                NotifyPropertyChanged(StringTable.GetString(50705))
            End Set
        End Property

        Private _image As System.Windows.Media.ImageSource = Nothing

        Private _selected As Boolean = False
        Friend Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    End Class
End Namespace
