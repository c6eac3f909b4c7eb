' Negates an Integer both ways, returning 0 for anything that cannot be converted.
Imports System.Globalization
Imports System.Windows.Data

Public Class NegateIntegerConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            ' CInt rounds first, e.g. 2.5 becomes 2 and then -2; Nothing becomes 0. ConvertBack is
            ' identical because negating twice restores the value.
            Return -CInt(value)
        Catch
            Return 0
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Try
            Return -CInt(value)
        Catch
            Return 0
        End Try
    End Function

End Class
