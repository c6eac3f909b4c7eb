' Two one-way converters report whether a bound value is Nothing, one True when a value is present
' and the other its exact negation.
Imports System.Globalization
Imports System.Windows.Data

Public Class ObjectHasValueConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Only Nothing counts as missing, so an empty string or 0 still gives True.
        Return Not (value Is Nothing)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Returns True exactly where ObjectHasValueConverter returns False, for the same input.
''' </summary>
Public Class ObjectIsNothingConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return value Is Nothing
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class
