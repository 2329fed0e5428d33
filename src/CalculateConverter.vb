' Converts one way for WPF bindings by adding a numeric parameter to the bound value.
Imports System.Windows.Data
Imports System.Globalization


Public Class CalculateConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' For example, value 10 with parameter "5" gives 15, because CDbl turns the parameter into
        ' 5.
        Return value + CDbl(parameter)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Updating the source from the target is not supported.
        Return Nothing
    End Function

End Class
