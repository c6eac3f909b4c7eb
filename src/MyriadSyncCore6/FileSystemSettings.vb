' Holds settings shared by every storage back end: enabled state, stored tokens, retry count and
' retry delay, each raising PropertyChanged when it changes. ToXElement and ReadFromXElement save
' and restore a subset of them as XML, and derived settings classes override both to add their own
' values. Reading goes through the property setters, so restored values get the same change
' notifications and range handling as values set in code.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6

Namespace MyriadSyncCore6

	''' <summary>
	''' Common settings across cloud providers.
	''' </summary>
	<KnownType(GetType(OneDriveAppFileSystemSettings))>
	<KnownType(GetType(DropboxBackupAppFileSystemSettings))>
	<KnownType(GetType(DiskFileSystemSettings))>
	<KnownType(GetType(FTPFileSystemSettings))>
	Public Class FileSystemSettings
		Implements INotifyPropertyChanged

		Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

		Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
		End Sub

		Public Sub New()
		End Sub

		''' <summary>
		''' New settings start enabled.
		''' </summary>
		Private _IsEnabled As Boolean = True
		Public Property IsEnabled() As Boolean
			Get
				Return _IsEnabled
			End Get
			Set(ByVal value As Boolean)
				If Not _IsEnabled.Equals(value) Then
					_IsEnabled = value
					NotifyPropertyChanged(NameOf(IsEnabled))
				End If
			End Set
		End Property

		Private _InfoText As String
		Public Property InfoText As String
			Get
				Return _InfoText
			End Get
			Set(ByVal value As String)
				If _InfoText Is Nothing OrElse Not _InfoText.Equals(value) Then
					_InfoText = value
					NotifyPropertyChanged(NameOf(InfoText))
				End If
			End Set
		End Property

		Private _IsAuthenticated As Boolean
		Public Property IsAuthenticated As Boolean
			Get
				Return _IsAuthenticated
			End Get
			Set(ByVal value As Boolean)
				If Not _IsAuthenticated.Equals(value) Then
					_IsAuthenticated = value
					NotifyPropertyChanged(NameOf(IsAuthenticated))
				End If
			End Set
		End Property

		Private _AccessToken As String
		Public Property AccessToken As String
			Get
				Return _AccessToken
			End Get
			Set(ByVal value As String)
				If _AccessToken Is Nothing OrElse Not _AccessToken.Equals(value) Then
					_AccessToken = value
					NotifyPropertyChanged(NameOf(AccessToken))
				End If
			End Set
		End Property


		Private _RefreshToken As String
		Public Property RefreshToken As String
			Get
				Return _RefreshToken
			End Get
			Set(ByVal value As String)
				If _RefreshToken Is Nothing OrElse Not _RefreshToken.Equals(value) Then
					_RefreshToken = value
					NotifyPropertyChanged(NameOf(RefreshToken))
				End If
			End Set
		End Property

		Private _MyriadProfileName As String
		Public Property MyriadProfileName As String
			Get
				Return _MyriadProfileName
			End Get
			Set(ByVal value As String)
				If _MyriadProfileName Is Nothing OrElse Not _MyriadProfileName.Equals(value) Then
					_MyriadProfileName = value
					NotifyPropertyChanged(NameOf(MyriadProfileName))
				End If
			End Set
		End Property

		''' <summary>
		''' This value is used as the retry limit in FileSystem.BeginRetryAsync. The change test
		''' compares the raw value with the stored one before ModGeneral.ToRange with 1 and 10 is
		''' applied, so PropertyChanged fires whenever the raw value differs.
		''' </summary>
		Private _OperationAttemptCount As Integer = 3
		Public Property OperationAttemptCount As Integer
			Get
				Return _OperationAttemptCount
			End Get
			Set(ByVal value As Integer)
				If Not _OperationAttemptCount.Equals(value) Then
					_OperationAttemptCount = ModGeneral.ToRange(value, 1, 10)
					NotifyPropertyChanged(NameOf(OperationAttemptCount))
				End If
			End Set
		End Property

		''' <summary>
		''' The delay is in seconds, one countdown step per second in BeginRetryAsync, and is passed
		''' through ModGeneral.ToRange with 5 and 30.
		''' </summary>
		Private _OperationDelay As Integer = 10
		Public Property OperationDelay As Integer
			Get
				Return _OperationDelay
			End Get
			Set(ByVal value As Integer)
				If Not _OperationDelay.Equals(value) Then
					_OperationDelay = ModGeneral.ToRange(value, 5, 30)
					NotifyPropertyChanged(NameOf(OperationDelay))
				End If
			End Set
		End Property

		''' <summary>
		''' Writes only the tokens, IsEnabled and the two retry values; InfoText, IsAuthenticated
		''' and MyriadProfileName are not saved here.
		''' </summary>
		Public Overridable Function ToXElement(ByVal name As String) As XElement
			Dim el As XElement
			el = New XElement(name)
			el.Add(XmlFn.ToXElement(AccessToken, NameOf(AccessToken)))
			el.Add(XmlFn.ToXElement(RefreshToken, NameOf(RefreshToken)))
			el.Add(XmlFn.ToXElement(IsEnabled, NameOf(IsEnabled)))
			el.Add(XmlFn.ToXElement(OperationAttemptCount, NameOf(OperationAttemptCount)))
			el.Add(XmlFn.ToXElement(OperationDelay, NameOf(OperationDelay)))
			Return el
		End Function

		''' <summary>
		''' The last argument of each read is the fallback value; the attempt count falls back to 1,
		''' not to the field's initial 3.
		''' </summary>
		Public Overridable Sub ReadFromXElement(ByVal el As XElement)
			AccessToken = XmlFn.ReadSettingFromXml(el, NameOf(AccessToken), Nothing)
			RefreshToken = XmlFn.ReadSettingFromXml(el, NameOf(RefreshToken), Nothing)
			IsEnabled = XmlFn.ReadSettingFromXml(Of Boolean)(el, NameOf(IsEnabled), True)
			OperationAttemptCount = XmlFn.ReadSettingFromXml(Of Integer)(el, NameOf(OperationAttemptCount), 1)
			OperationDelay = XmlFn.ReadSettingFromXml(Of Integer)(el, NameOf(OperationDelay), 10)
		End Sub

	End Class
End Namespace
