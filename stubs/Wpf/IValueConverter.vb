' Stand-in for WPF's System.Windows.Data.IValueConverter (PresentationFramework, not on Mono): the interface alone.

Namespace System.Windows.Data

    Public Interface IValueConverter
        Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object
        Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object
    End Interface

End Namespace
