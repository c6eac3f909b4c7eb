Imports System.Globalization

Namespace Common6.XmlReadWrite

    ''' <summary>
    ''' Writes settings as XML elements and reads them back. Values are written in the invariant
    ''' culture, dates in round-trip form and enums by name; a Nothing string is an empty element.
    ''' Reading a missing or empty element, or a value that does not convert, gives the default.
    ''' </summary>
    Public Module XmlFn

        Public Function ToXElement(value As Boolean, name As String) As XElement
            Return New XElement(name, value.ToString(CultureInfo.InvariantCulture))
        End Function

        Public Function ToXElement(value As Integer, name As String) As XElement
            Return New XElement(name, value.ToString(CultureInfo.InvariantCulture))
        End Function

        Public Function ToXElement(value As String, name As String) As XElement
            Return New XElement(name, value)
        End Function

        Public Function ToXElement(value As Date, name As String) As XElement
            Return New XElement(name, value.ToString("o", CultureInfo.InvariantCulture))
        End Function

        Public Function ToXElement(Of T As Structure)(value As T, name As String) As XElement
            Return New XElement(name, value.ToString)
        End Function

        Public Function ToXElementCData(value As String, name As String) As XElement
            Return If(value Is Nothing, New XElement(name), New XElement(name, New XCData(value)))
        End Function

        Public Function ReadSettingFromXml(el As XElement, name As String, Optional defaultValue As String = Nothing) As String
            Dim child = el?.Element(name)
            Return If(child Is Nothing OrElse child.IsEmpty, defaultValue, child.Value)
        End Function

        Public Function ReadSettingFromXml(Of T)(el As XElement, name As String, defaultValue As T) As T
            Dim child = el?.Element(name)
            If child Is Nothing OrElse child.IsEmpty Then Return defaultValue
            Try
                If GetType(T).IsEnum Then Return CType([Enum].Parse(GetType(T), child.Value), T)
                If GetType(T) Is GetType(Date) Then Return CType(CObj(Date.Parse(child.Value, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)), T)
                Return CType(Convert.ChangeType(child.Value, GetType(T), CultureInfo.InvariantCulture), T)
            Catch ex As FormatException
                Return defaultValue
            Catch ex As ArgumentException
                Return defaultValue
            Catch ex As OverflowException
                Return defaultValue
            End Try
        End Function

    End Module

End Namespace
