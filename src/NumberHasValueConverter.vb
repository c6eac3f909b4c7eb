' One-way converter that reports whether a numeric value is nonzero.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class NumberHasValueConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        If IsNumeric(value) Then
            ' Any nonzero number, including negatives and fractions like 0.1, gives True; 0 or "0"
            ' gives False.
            If CDbl(value) = 0 Then
                Return False
            Else
                Return True
            End If
        Else
            ' Non-numeric input, including Nothing, gives UnsetValue so the binding uses its
            ' fallback.
            Return DependencyProperty.UnsetValue
        End If

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class
