' Shows a UTC time as local time and converts edits back to UTC, with Nothing passing through and
' unparsable text giving UnsetValue.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Public Class UtcToLocalDateTimeConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then
            Return Nothing
        Else
            Try
                ' The value is parsed from its ToString text in the current culture and relabelled
                ' as UTC before conversion, e.g. 12:00 becomes 13:00 in a UTC+1 zone.
                Return DateTime.SpecifyKind(DateTime.Parse(value.ToString()), DateTimeKind.Utc).ToLocalTime()
            Catch ex As Exception
                Return DependencyProperty.UnsetValue
            End Try

        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        If value Is Nothing Then
            Return Nothing
        Else
            Try
                ' The reverse: the text is treated as local time and converted to UTC, so 13:00 at
                ' UTC+1 goes back to 12:00.
                Return DateTime.SpecifyKind(DateTime.Parse(value.ToString()), DateTimeKind.Local).ToUniversalTime()
            Catch ex As Exception
                Return DependencyProperty.UnsetValue
            End Try
        End If
    End Function
End Class
