Imports System.Globalization
Imports System.Windows.Data

Class PrefixValueConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Null or blank input gives Nothing instead of an empty prefix.
        If String.IsNullOrWhiteSpace(value) Then
            Return Nothing
        End If

        Dim str As String = value.ToString()
        Dim converterParam As Integer

        ' The parameter is the maximum number of characters, so "3" turns "Hello" into "Hel".
        ' A missing parameter, or one that is not an integer, returns the whole string.
        If Integer.TryParse(parameter?.ToString(), converterParam) AndAlso str.Length > converterParam Then
            Return str.Substring(0, converterParam)
        Else
            Return str
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' This converter doesn't go backwards
        Throw New NotSupportedException()
    End Function
End Class
