' Three one-way converters treat a value as blank when it is not a String or holds only
' whitespace, and report or replace that blankness.
Imports System.Globalization
Imports System.Windows.Data

Public Class StringHasValueConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Only a String with a non-whitespace character gives True; "  " gives False.
        If TypeOf (value) Is String Then
            If String.IsNullOrWhiteSpace(DirectCast(value, String)) Then
                Return False
            Else
                Return True
            End If
        Else
            ' Any non-string, even the number 5 or Nothing, counts as having no text.
            Return False
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class

''' <summary>
''' The exact negation of StringHasValueConverter for every input.
''' </summary>
Public Class StringIsNullOrWhiteSpaceConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        If TypeOf (value) Is String Then
            Return String.IsNullOrWhiteSpace(CType(value, String))
        Else
            ' Non-strings, including Nothing and numbers, count as blank and give True.
            Return True
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Replaces blank strings with Nothing for display and leaves everything else alone.
''' </summary>
Public Class EmptyStringToNullConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim str = TryCast(value, String)
        If str IsNot Nothing Then
            If String.IsNullOrWhiteSpace(str) Then
                Return Nothing
            Else
                ' Non-blank strings keep their surrounding whitespace, e.g. " a " stays " a ".
                Return str
            End If
        End If
        ' Non-string values, including Nothing, pass through unchanged.
        Return value
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
