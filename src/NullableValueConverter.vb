' Passes values through to the view unchanged and clears the source when the edited value is
' empty.
Imports System.Globalization
Imports System.Windows.Data

Public Class NullableValueConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return value
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Any value whose text is empty, such as "", writes back as Nothing.
        If value Is Nothing OrElse String.IsNullOrEmpty(value.ToString()) Then
            Return Nothing
        Else
            Return value
        End If
    End Function
End Class
