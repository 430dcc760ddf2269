' Hosts a Windows Forms NumericUpDown inside a WindowsFormsHost so WPF layouts can use it. The
' constructor builds the hosted control after InitializeComponent, because grdNumericUpDown must
' exist before the host is added to it. Each property passes straight through to the hosted
' control, and its ValueChanged is re-raised with the current value.
Namespace VScodePrint
Public Class ucWpfNumericUpDown

    ''' <summary>
    ''' Nothing until CreateNumericBox runs in the constructor; every property dereferences it.
    ''' </summary>
    Private mNumericUpDown As System.Windows.Forms.NumericUpDown


    Public Event ValueChanged(NewValue As Decimal)

    Public Property Value As Decimal
        Set(value As Decimal)
            ' Windows Forms throws when the value lies outside Minimum..Maximum, so set the range
            ' before the value.
            mNumericUpDown.Value = value
            mNumericUpDown.Refresh()

        End Set
        Get
            Return mNumericUpDown.Value
        End Get
    End Property

    Public Property Minimum As Decimal
        Set(value As Decimal)
            mNumericUpDown.Minimum = value
            mNumericUpDown.Refresh()
        End Set
        Get
            Return mNumericUpDown.Minimum
        End Get
    End Property
    Public Property Maximum As Decimal
        Set(value As Decimal)
            mNumericUpDown.Maximum = value
            mNumericUpDown.Refresh()
        End Set
        Get
            Return mNumericUpDown.Maximum
        End Get
    End Property

    Public Property DecimalPlaces As Integer
        Set(value As Integer)
            mNumericUpDown.DecimalPlaces = value
            mNumericUpDown.Refresh()
        End Set
        Get
            Return mNumericUpDown.DecimalPlaces
        End Get
    End Property

    Public Property Increment As Decimal
        Set(value As Decimal)
            mNumericUpDown.Increment = value
            mNumericUpDown.Refresh()
        End Set
        Get
            Return mNumericUpDown.Increment
        End Get
    End Property

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        CreateNumericBox()

    End Sub
    Private Sub CreateNumericBox()
        Dim oNumericUpDownWrapper As New System.Windows.Forms.Integration.WindowsFormsHost

        mNumericUpDown = New System.Windows.Forms.NumericUpDown
        ' Programmatic Value sets also fire this handler, not only user edits.
        AddHandler mNumericUpDown.ValueChanged, AddressOf NumericUpDown_ValueChanged
        oNumericUpDownWrapper.Child = mNumericUpDown
        Me.grdNumericUpDown.Children.Add(oNumericUpDownWrapper)

    End Sub

    Private Sub NumericUpDown_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The value is read back from the hosted control rather than taken from the event
        ' arguments.
        RaiseEvent ValueChanged(Value)
    End Sub

End Class
End Namespace
