' Shows a Boolean source as a checked state and writes it back, with Inverse flipping both
' directions so a second radio button can stand for False.
Imports System.Globalization
Imports System.Windows.Data

Public Class BoolRadioConverter
    Implements IValueConverter

    Public Property Inverse As Boolean

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim val = CBool(value)
        Return If(Inverse, Not val, val)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Only checking (True) writes a value back, so with Inverse set a checked button yields
        ' False; unchecking returns Nothing.
        Return If(CBool(value), CObj(Not Inverse), Nothing)
    End Function

End Class
