Imports System.ComponentModel

Namespace Common6

    Public Class EnumFunctions

        ''' <summary>
        ''' The value's Description attribute, or its name when it has none.
        ''' </summary>
        Public Shared Function EnumDescription(value As [Enum]) As String
            Dim field = value.GetType.GetField(value.ToString)
            Dim attr = If(field Is Nothing, Nothing, CType(Attribute.GetCustomAttribute(field, GetType(DescriptionAttribute)), DescriptionAttribute))
            Return If(attr Is Nothing, value.ToString, attr.Description)
        End Function

    End Class

End Namespace
