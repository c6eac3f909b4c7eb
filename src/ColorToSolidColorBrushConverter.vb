' Wraps a Color in a SolidColorBrush and unwraps it again; the second converter can also override
' the alpha from a 0 to 1 parameter.
Imports System.Globalization
Imports System.Windows.Data

Public Class ColorToSolidColorBrushConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Nothing passes through; any other value must be a Color or CType throws.
        If value Is Nothing Then
            Return value
        End If

        Return New Windows.Media.SolidColorBrush(CType(value, Windows.Media.Color))
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim brush As Windows.Media.SolidColorBrush

        brush = TryCast(value, Windows.Media.SolidColorBrush)

        If brush IsNot Nothing Then
            ' Converting back unwraps the brush's Color; any non-brush value is returned
            ' unchanged.
            Return brush.Color
        Else
            Return value
        End If

    End Function
End Class

''' <summary>
''' Same as ColorToSolidColorBrushConverter, except a numeric parameter between 0 and 1 replaces the
''' color's alpha.
''' </summary>
Public Class ColorToSolidColorBrushWithAlphaConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then
            Return value
        End If

        Dim _color As Windows.Media.Color = CType(value, Windows.Media.Color)
        Dim alpha As Double = 0.0

        ' Parsing uses the current culture, and a missing, unparsable or out-of-range parameter
        ' keeps the color's own alpha.
        If parameter IsNot Nothing AndAlso Double.TryParse(CStr(parameter), alpha) Then
            If alpha >= 0.0 AndAlso alpha <= 1.0 Then
                ' Example: "0.5" gives 255 * 0.5 = 127.5, which CByte rounds to 128.
                _color.A = CByte(255 * alpha)
            End If
        End If

        Return New Windows.Media.SolidColorBrush(_color)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Dim brush As Windows.Media.SolidColorBrush

        brush = TryCast(value, Windows.Media.SolidColorBrush)

        If brush IsNot Nothing Then
            Return brush.Color
        Else
            Return value
        End If

    End Function
End Class
