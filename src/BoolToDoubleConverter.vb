' Turns a Boolean into a Double: the parameter's numeric value when True and 0.0 when False;
' converting back always gives Nothing.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

<ValueConversion(GetType(Boolean), GetType(Double))>
Public Class BoolToDoubleConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Try
            ' Example: True with parameter "0.5" gives 0.5. A value or parameter that fails
            ' conversion throws, and UnsetValue lets the binding use its fallback.
            Return If(CType(value, Boolean), System.Convert.ToDouble(parameter), 0.0)
        Catch
            Return DependencyProperty.UnsetValue
        End Try
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function
End Class
