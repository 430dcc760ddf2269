Namespace VScodePrint

''' <summary>
''' Class to provide the statusinformation that will be shown.
''' </summary>
Public Class StatusUpdate

End Class

''' <summary>
''' Class containing ValueConverter implementations, to be used in xaml data bindings.
''' </summary>
Public Class LinesOutputValueConverter
    Implements System.Windows.Data.IValueConverter

    ''' <summary>
    ''' One shared instance serves all XAML bindings; the converter holds no state.
    ''' </summary>
    Public Shared Instance As New LinesOutputValueConverter()

    Private Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' The invariant culture is used instead of the binding's culture, so the text is the same
        ' in every locale.
        Return String.Format(System.Globalization.CultureInfo.InvariantCulture, App.StringTable.GetString(51218), value)

    End Function

    Private Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' One-way only: a TwoWay binding throws here.
        Throw New System.NotSupportedException()
    End Function
End Class

End Namespace
