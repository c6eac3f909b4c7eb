Namespace MyriadSyncCore6
    ''' <summary>
    ''' Settings of a Dropbox destination. The app's name, key and secret are set by the program;
    ''' the account id and name are saved with the destination.
    ''' </summary>
    Public Class DropboxBackupAppFileSystemSettings
        Inherits FileSystemSettings

        ''' <summary>
        ''' The app's name, key and secret are neither written by ToXElement nor read by
        ''' ReadFromXElement, so loading saved settings leaves them as the program set them.
        ''' </summary>
        Public Property AppName As String
        Public Property AppKey As String
        Public Property AppSecret As String

        Private _AccountId As String
        Public Property AccountId As String
            Get
                Return _AccountId
            End Get
            Set(ByVal value As String)
                ' As with the folder settings' Path, a Nothing id always takes the new value and
                ' notifies, even when that value is Nothing; afterwards only a different string
                ' does.
                If _AccountId Is Nothing OrElse Not _AccountId.Equals(value) Then
                    _AccountId = value
                    NotifyPropertyChanged(NameOf(AccountId))
                End If
            End Set
        End Property

        Private _AccountName As String
        Public Property AccountName As String
            Get
                Return _AccountName
            End Get
            Set(ByVal value As String)
                If _AccountName Is Nothing OrElse Not _AccountName.Equals(value) Then
                    _AccountName = value
                    ' InfoText follows the account name, not the id.
                    InfoText = _AccountName
                    NotifyPropertyChanged(NameOf(AccountName))
                End If
            End Set
        End Property

        Public Overrides Function ToXElement(ByVal name As String) As XElement
            Dim el = MyBase.ToXElement(name)
            el.Add(XmlFn.ToXElement(AccountId, "AccountId"))
            el.Add(XmlFn.ToXElement(AccountName, "AccountName"))
            Return el
        End Function

        Public Overrides Sub ReadFromXElement(ByVal el As XElement)
            MyBase.ReadFromXElement(el)
            ' Both values go through their setters, so loading raises change notifications and
            ' sets InfoText from the account name; the id is read first, and Nothing is the
            ' default for an absent element.
            AccountId = XmlFn.ReadSettingFromXml(el, "AccountId", Nothing)
            AccountName = XmlFn.ReadSettingFromXml(el, "AccountName", Nothing)
        End Sub

    End Class
End Namespace
