Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class NumberEqualsValueConverter
    Implements IValueConverter

    ''' <summary>
    ''' Both sides are compared as Double, so a value of "3.0" matches a parameter of 3. A
    ''' non-numeric value or parameter gives UnsetValue.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        If IsNumeric(parameter) Then
            Dim TargetParameter As Double = CDbl(parameter)
            If IsNumeric(value) Then
                Return CDbl(value).Equals(TargetParameter)
            Else
                Return DependencyProperty.UnsetValue
            End If
        Else
            Return DependencyProperty.UnsetValue
        End If

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Checking writes the parameter back exactly as given, so a XAML string parameter
        ' stays a string. Unchecking leaves the source as it is.
        If value.Equals(True) Then 'Only change the underlying value if it's true, otherwise it's no longer equal...
            Return parameter
        Else
            Return Binding.DoNothing
        End If
    End Function

End Class
