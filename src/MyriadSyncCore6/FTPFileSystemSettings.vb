Namespace MyriadSyncCore6
''' <summary>
''' FTP connection settings layered on the base file-system settings. Each setter raises a change
''' notification only when the value differs, and ToXElement and ReadFromXElement carry all eight
''' FTP properties to and from XML.
''' </summary>
Public Class FTPFileSystemSettings : Inherits FileSystemSettings

    Public Sub New()
        MyBase.new()
        ' Port starts at 21 before any XML is read, and ReadFromXElement also passes 21 as the
        ' fallback for Port.
        _Port = 21
    End Sub

#Region "Properties"
    Private _Host As String
    Public Property Host As String
        Get
            Return _Host
        End Get
        Set(ByVal value As String)
            ' The Nothing check is needed because Equals cannot be called on a null field. While
            ' the field is Nothing, any assignment passes, even Nothing, and notifies. After that,
            ' an identical string is skipped, so no redundant notification fires.
            If _Host Is Nothing OrElse Not _Host.Equals(value) Then
                _Host = value
                ' Host also becomes the base InfoText, so that text follows the host name. No
                ' other property here touches InfoText.
                InfoText = _Host
                NotifyPropertyChanged("Host")
            End If
        End Set
    End Property

    Private _Port As Integer
    Public Property Port As Integer
        Get
            Return _Port
        End Get
        Set(ByVal value As Integer)
            If Not _Port.Equals(value) Then
                _Port = value
                NotifyPropertyChanged("Port")
            End If
        End Set
    End Property

    Private _ftpProtocol As FTPFileSystem.FtpProtocolEnum
    Public Property FtpProtocol As FTPFileSystem.FtpProtocolEnum
        Get
            Return _ftpProtocol
        End Get
        Set(value As FTPFileSystem.FtpProtocolEnum)
            If Not _ftpProtocol.Equals(value) Then
                _ftpProtocol = value
                NotifyPropertyChanged("FtpProtocol")
            End If
        End Set
    End Property

    Private _RequireCredentials As Boolean
    Public Property RequireCredentials As Boolean
        Get
            Return _RequireCredentials
        End Get
        Set(ByVal value As Boolean)
            If Not _RequireCredentials.Equals(value) Then
                _RequireCredentials = value
                NotifyPropertyChanged("RequireCredentials")
            End If
        End Set
    End Property

    Private _Username As String
    Public Property Username As String
        Get
            Return _Username
        End Get
        Set(ByVal value As String)
            ' Same guard as Host: the ordinal string Equals blocks repeat notifications once the
            ' field is set.
            If _Username Is Nothing OrElse Not _Username.Equals(value) Then
                _Username = value
                NotifyPropertyChanged("Username")
            End If
        End Set
    End Property

    Private _Password As String
    Public Property Password As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            If _Password Is Nothing OrElse Not _Password.Equals(value) Then
                _Password = value
                NotifyPropertyChanged("Password")
            End If
        End Set
    End Property

    Private _DestinationPath As String
    Public Property DestinationPath As String
        Get
            Return _DestinationPath
        End Get
        Set(ByVal value As String)
            If _DestinationPath Is Nothing OrElse Not _DestinationPath.Equals(value) Then
                _DestinationPath = value
                NotifyPropertyChanged("DestinationPath")
            End If
        End Set
    End Property

    Private _PassiveMode As Boolean
    Public Property PassiveMode() As Boolean
        Get
            Return _PassiveMode
        End Get
        Set(ByVal value As Boolean)
            If Not _PassiveMode.Equals(value) Then
                _PassiveMode = value
                NotifyPropertyChanged("PassiveMode")
            End If
        End Set
    End Property

#End Region

#Region "Load"
    ''' <summary>
    ''' The base content is written first and the FTP fields are appended after it. Each element
    ''' name here must match the name read back in ReadFromXElement, or that setting falls back to
    ''' its default on load.
    ''' </summary>
    Public Overrides Function ToXElement(ByVal name As String) As XElement
        Dim el = MyBase.ToXElement(name)

        el.Add(XmlFn.ToXElementCData(Host, "Host"))
        el.Add(XmlFn.ToXElement(Port, "Port"))
        el.Add(XmlFn.ToXElement(RequireCredentials, "RequireCredentials"))
        el.Add(XmlFn.ToXElementCData(Username, "Username"))
        ' The password is added to the element only in encrypted form, produced by
        ' CryptoAES.Encrypt with fixed passphrase, salt and IV arguments.
        Dim EncryptedValue As String = CryptoAES.Encrypt(Password, "YOUR_PASSPHRASE", "YOUR_SALT", "YOUR_16CHAR_IV__")
        el.Add(XmlFn.ToXElementCData(EncryptedValue, "Password"))
        el.Add(XmlFn.ToXElementCData(DestinationPath, "DestinationPath"))
        el.Add(XmlFn.ToXElement(PassiveMode, "PassiveMode"))
        el.Add(XmlFn.ToXElement(FtpProtocol, "FtpProtocol"))

        Return el
    End Function

    ''' <summary>
    ''' Base settings are read first, then each FTP field with its own fallback: Nothing for the
    ''' strings, 21 for Port, False for both flags and Ftp for the protocol. Values are assigned
    ''' through the property setters, so every actual change raises its notification, and loading
    ''' Host also refreshes InfoText.
    ''' </summary>
    Public Overrides Sub ReadFromXElement(ByVal el As XElement)
        MyBase.ReadFromXElement(el)

        Host = XmlFn.ReadSettingFromXml(el, "Host", Nothing)
        Port = XmlFn.ReadSettingFromXml(Of Integer)(el, "Port", 21)
        RequireCredentials = XmlFn.ReadSettingFromXml(Of Boolean)(el, "RequireCredentials", False)
        Username = XmlFn.ReadSettingFromXml(el, "Username", Nothing)
        Dim EncryptedValue As String = XmlFn.ReadSettingFromXml(el, "Password", Nothing)
        ' Decrypt receives the same three arguments that ToXElement gave Encrypt, which is what
        ' lets a stored password come back as the original text.
        Password = CryptoAES.Decrypt(EncryptedValue, "YOUR_PASSPHRASE", "YOUR_SALT", "YOUR_16CHAR_IV__")
        DestinationPath = XmlFn.ReadSettingFromXml(el, "DestinationPath", Nothing)
        PassiveMode = XmlFn.ReadSettingFromXml(Of Boolean)(el, "PassiveMode", False)
        ' Ftp is the protocol used when the stored settings supply none.
        FtpProtocol = XmlFn.ReadSettingFromXml(Of FTPFileSystem.FtpProtocolEnum)(el, "FtpProtocol", FTPFileSystem.FtpProtocolEnum.Ftp)
    End Sub
#End Region
    
End Class
End Namespace
