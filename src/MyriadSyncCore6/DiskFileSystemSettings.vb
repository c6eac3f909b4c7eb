Namespace MyriadSyncCore6
    ''' <summary>
    ''' Settings of a local or network folder destination.
    ''' </summary>
    Public Class DiskFileSystemSettings
        Inherits FileSystemSettings

        Private _Path As String
        Public Property Path As String
            Get
                Return _Path
            End Get
            Set(ByVal value As String)
                ' A Nothing path always takes the new value and raises the notification, even when
                ' that value is Nothing too; after that, only a different string does.
                If _Path Is Nothing OrElse Not _Path.Equals(value) Then
                    _Path = value
                    ' InfoText always mirrors the path after a change.
                    InfoText = _Path
                    NotifyPropertyChanged(NameOf(Path))
                End If
            End Set
        End Property

        Public Overrides Function ToXElement(ByVal name As String) As XElement
            Dim el = MyBase.ToXElement(name)
            el.Add(XmlFn.ToXElementCData(Path, "Path"))
            Return el
        End Function

        Public Overrides Sub ReadFromXElement(ByVal el As XElement)
            MyBase.ReadFromXElement(el)
            ' Goes through the setter, so a loaded path also sets InfoText and raises the
            ' notification; Nothing is the default when the element is absent.
            Path = XmlFn.ReadSettingFromXml(el, "Path", Nothing)
        End Sub

    End Class
End Namespace
