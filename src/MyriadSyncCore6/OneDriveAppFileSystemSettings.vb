Imports System.Xml.Linq

Imports GaldeLio.Common6
Imports Microsoft.Identity.Client

Namespace MyriadSyncCore6
''' <summary>
''' Settings for a OneDrive app file system that add account details and an encrypted auth payload
''' to the base XML persistence.
''' </summary>
Public Class OneDriveAppFileSystemSettings
    Inherits FileSystemSettings

    ''' <summary>
    ''' Password, salt and init vector passed to CryptoAES in both ToXElement and ReadFromXElement,
    ''' so they must stay the same for saved AuthPayload values to decrypt.
    ''' </summary>
    Private Const CryptoPassword As String = "<crypto-password>"
    Private Const CryptoSalt As String = "<crypto-salt>"
    Private Const CryptoInitVector As String = "<crypto-init-vector>"

    Private _Authentication As AuthenticationResult
    ''' <summary>
    ''' Kept out of JSON and not written to XML, so it exists only in memory. Each accepted set
    ''' recomputes IsAuthenticated as non-null with ExpiresOn later than now in UTC, so a token
    ''' expiring in one minute gives True.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore> Public Property Authentication As AuthenticationResult
        Get
            Return _Authentication
        End Get
        Set(value As AuthenticationResult)
            ' When the field is Nothing any value is accepted, so assigning Nothing twice still
            ' raises the notification.
            If _Authentication Is Nothing OrElse Not _Authentication.Equals(value) Then
                _Authentication = value
                Me.IsAuthenticated = (_Authentication IsNot Nothing AndAlso _Authentication.ExpiresOn.ToUniversalTime > DateAndTime.Now.ToUniversalTime)
                NotifyPropertyChanged(NameOf(Authentication))
            End If
        End Set
    End Property

    Private _AppID As String
    Public Property AppID As String
        Get
            Return _AppID
        End Get
        Set(value As String)
            If _AppID Is Nothing OrElse Not _AppID.Equals(value) Then
                _AppID = value
                NotifyPropertyChanged(NameOf(AppID))
            End If
        End Set
    End Property

    Private _AuthPayload As String
    Public Property AuthPayload As String
        Get
            Return _AuthPayload
        End Get
        Set(value As String)
            If _AuthPayload Is Nothing OrElse Not _AuthPayload.Equals(value) Then
                _AuthPayload = value
                NotifyPropertyChanged(NameOf(AuthPayload))
            End If
        End Set
    End Property

    Private _AccountName As String
    Public Property AccountName As String
        Get
            Return _AccountName
        End Get
        Set(value As String)
            If _AccountName Is Nothing OrElse Not _AccountName.Equals(value) Then
                _AccountName = value
                ' InfoText mirrors the account name and is updated before the change notification
                ' fires.
                Me.InfoText = _AccountName
                NotifyPropertyChanged(NameOf(AccountName))
            End If
        End Set
    End Property

    Private _AccountIdentifier As String
    Public Property AccountIdentifier As String
        Get
            Return _AccountIdentifier
        End Get
        Set(value As String)
            If _AccountIdentifier Is Nothing OrElse Not _AccountIdentifier.Equals(value) Then
                _AccountIdentifier = value
                NotifyPropertyChanged(NameOf(AccountIdentifier))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Base elements come first, then the account fields, and AuthPayload is encrypted and wrapped
    ''' in CDATA.
    ''' </summary>
    Public Overrides Function ToXElement(name As String) As XElement
        Dim xe = MyBase.ToXElement(name)

        xe.Add(XmlFn.ToXElement(AccountName, "AccountName"))
        xe.Add(XmlFn.ToXElement(AccountIdentifier, "AccountIdentifier"))
        xe.Add(XmlFn.ToXElementCData(CryptoAES.Encrypt(AuthPayload, CryptoPassword, CryptoSalt, CryptoInitVector), "AuthPayload"))
        Return xe
    End Function

    ''' <summary>
    ''' Reads the names that ToXElement writes, defaulting to Nothing when one is absent, and
    ''' assigns through the property setters so change notifications and InfoText update.
    ''' </summary>
    Public Overrides Sub ReadFromXElement(el As XElement)
        MyBase.ReadFromXElement(el)

        Me.AccountName = XmlFn.ReadSettingFromXml(el, "AccountName", CStr(Nothing))
        Me.AccountIdentifier = XmlFn.ReadSettingFromXml(el, "AccountIdentifier", CStr(Nothing))
        Dim encPayload = XmlFn.ReadSettingFromXml(el, "AuthPayload", CStr(Nothing))
        ' Decryption uses the same constants as encryption, so the round trip restores the plain
        ' payload.
        Me.AuthPayload = CryptoAES.Decrypt(encPayload, CryptoPassword, CryptoSalt, CryptoInitVector)
    End Sub

End Class
End Namespace
