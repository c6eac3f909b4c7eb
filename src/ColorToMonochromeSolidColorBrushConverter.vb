' Builds a gray SolidColorBrush from a Color by averaging its channels and keeping its alpha;
' other values pass through both ways unchanged.
Imports System.Globalization
Imports System.Windows.Data

Public Class ColorToMonochromeSolidColorBrushConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf value Is Windows.Media.Color Then
            Dim _colorIn = CType(value, Windows.Media.Color)
            ' CInt on R first makes the sum an Integer so it cannot overflow Byte; e.g.
            ' (200+100+50)/3 = 116.67 rounds to 117.
            Dim _grayScale As Integer = CInt((CInt(_colorIn.R) + _colorIn.G + _colorIn.B) / 3.0)
            Dim _colorOut As Windows.Media.Color
            _colorOut.R = CByte(_grayScale)
            _colorOut.G = CByte(_grayScale)
            _colorOut.B = CByte(_grayScale)
            _colorOut.A = _colorIn.A

            Return New Windows.Media.SolidColorBrush(_colorOut)
        Else
            Return value
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return value
    End Function
End Class
