' Provides an abstract base for storage back ends: derived classes supply connect, open, access
' checks and RunOperationAsync, while the base class supplies the operation lifecycle and the
' observable state around it. An operation is framed by PreOperation, which marks the instance
' busy and reports the start, and PostOperation, which records a result description and clears the
' busy state; BeginRetryAsync runs between failed attempts and counts down the retry delay. State
' such as IsBusy, CurrentOperation and ConnectedStatus raises PropertyChanged so a UI can bind to
' it. Read and write request counters are shared across threads through Interlocked.
' FileSystemItem carries one file or folder between a back end and its callers.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Threading
Imports System.Windows.Threading
Imports Newtonsoft.Json
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6
Namespace MyriadSyncCore6

	''' <summary>
	''' The KnownType list lets data contract serialization handle a FileSystem reference that holds
	''' any of these four derived types.
	''' </summary>
	<KnownType(GetType(OneDriveAppFileSystem))>
	<KnownType(GetType(DropboxBackupAppFileSystem))>
	<KnownType(GetType(DiskFileSystem))>
	<KnownType(GetType(FTPFileSystem))>
	Public MustInherit Class FileSystem
		Implements INotifyPropertyChanged

		Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

		Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
			RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
		End Sub

		''' <summary>
		''' Carries a failure out of an operation; IsAuth flags an authentication failure apart from
		''' other exceptions.
		''' </summary>
		Public Class FileSystemErrorInfo
			Public Exception As Exception
			Public IsAuth As Boolean
		End Class

		''' <summary>
		''' Values start at 1, and the Description texts are what EnumFunctions.EnumDescription
		''' shows in the retry status message.
		''' </summary>
		Public Enum FileSystemTypeEnum
			<Description("Dropbox")> DropboxBackupApp = 1
			<Description("OneDrive")> OneDriveBackupApp = 2
			<Description("Local or network folder")> Disk = 3
			<Description("FTP Server")> FTP = 4
		End Enum

		Public Enum ConnectedStatusEnum
			Disconnected
			Running
			<Description("Running (Connected)")> RunningConnected
		End Enum

		Public MustOverride ReadOnly Property FileSystemType As FileSystemTypeEnum
		Public MustOverride ReadOnly Property MustPrecreateDirectories As Boolean
		Public MustOverride ReadOnly Property KeepConnected As Boolean

		Public MustOverride Function ConnectAsync() As Task
		Public MustOverride Function DisconnectAsync() As Task
		Public MustOverride Function OpenAsync(ByVal settings As FileSystemSettings, ByVal backupSettings As PlayoutBackupSettings) As Task(Of BooleanResult)
		Public MustOverride Function VerifyAccessAsync() As Task
		Public MustOverride Function GetStorageAvailableAsync() As Task(Of ObjectResult(Of ULong))
		Public MustOverride Function GetItemLastModifiedUtcAsync(ByVal item As FileSystemItem) As Task(Of BooleanResult)
		''' <summary>
		''' Run the operation.
		''' </summary>
		Public MustOverride Function RunOperationAsync(ByVal operation As FileSystemOperation) As Task(Of FileSystemOperation)
		Public MustOverride ReadOnly Property Name As String

		Protected _isOpen As Boolean
		''' <summary>
		''' Shared with derived classes.
		''' </summary>
		Protected _lock As New Object

		Protected _readRequestCount As Long
		Protected _writeRequestCount As Long

		''' <summary>
		''' With reset set, Interlocked.Exchange returns the running count and sets it to zero in
		''' one atomic step, so an increment from another thread is never lost between the read and
		''' the reset.
		''' </summary>
		Public Function GetReadRequestCount(ByVal reset As Boolean)
			If reset Then
				Return Interlocked.Exchange(_readRequestCount, 0)
			Else
				Return Interlocked.Read(_readRequestCount)
			End If
		End Function

		Protected Sub IncrementReadRequests()
			Interlocked.Increment(_readRequestCount)
		End Sub

		Public Function GetWriteRequestCount(ByVal reset As Boolean)
			If reset Then
				Return Interlocked.Exchange(_writeRequestCount, 0)
			Else
				Return Interlocked.Read(_writeRequestCount)
			End If
		End Function

		Protected Sub IncrementWriteRequests()
			Interlocked.Increment(_writeRequestCount)
		End Sub

		''' <summary>
		''' Things such as updating progress.
		''' </summary>
		''' <param name="operation"></param>
		Public Overridable Sub PreOperation(ByVal operation As FileSystemOperation)
			' Set before the start callback, so a handler already sees the instance as busy.
			IsBusy = True
			If operation.SetAsCurrentOperation Then
				CurrentOperation = operation
			End If
			operation.Callback?.FileSystemOperationStarted(operation, Me)
		End Sub

		''' <summary>
		''' Things such as updating progress.
		''' </summary>
		Public Overridable Sub PostOperation(ByVal operation As FileSystemOperation)
			If operation.SetAsCurrentOperation Then
				CurrentOperation = Nothing
			End If
			' Only write operations update LastOperationDescription; an OK write that did nothing
			' keeps the previous description.
			If operation.OperationType = FileSystemOperation.OperationTypeEnum.WriteFile Then
				Select Case operation.Result
					Case FileSystemOperation.ResultEnum.OK
						If operation.DidSomething Then
							LastOperationDescription = String.Format(MyriadDatabaseCore6.My.Resources.BackupResources.NowValueBackedUpText, Now, operation.Source.Name)
						End If
					Case FileSystemOperation.ResultEnum.Cancelled
						LastOperationDescription = String.Format(MyriadDatabaseCore6.My.Resources.BackupResources.NowValueBackupAbortedText, Now, operation.Source.Name)
					Case FileSystemOperation.ResultEnum.Errored
						' The exception's Message is read with ?., so an errored operation with no
						' exception object still gets a description.
						LastOperationDescription = String.Format(MyriadDatabaseCore6.My.Resources.BackupResources.ValueBackupErrorMessageText, Now, operation.Source.Name, operation.ErrorInfo.Exception?.Message)
						operation.InformationText = Localisation.My.Resources.GeneralResources.FailedText
					Case FileSystemOperation.ResultEnum.QuotaError
						LastOperationDescription = String.Format(MyriadDatabaseCore6.My.Resources.BackupResources.ValueQuotaErrorText, Now, operation.Source.Name, operation.ErrorInfo.Exception?.Message)
					Case FileSystemOperation.ResultEnum.AuthError
						LastOperationDescription = String.Format(MyriadDatabaseCore6.My.Resources.BackupResources.ValueAuthenticationErrorText, Now, operation.Source.Name, operation.ErrorInfo.Exception?.Message)
				End Select
			End If
			' Progress is cleared before the completion callback, so a handler does not see stale
			' progress.
			HasProgress = False
			operation.Callback?.FileSystemOperationCompleted(operation, Me)
			IsBusy = False
		End Sub

		''' <summary>
		''' Runtime services such as the log and the dispatcher are kept out of JSON serialization.
		''' </summary>
		<JsonIgnore>
		Public Property AppLog As AppLog

		<JsonIgnore>
		Public Property Dispatcher As Dispatcher

		''' <summary>
		''' Filter an item, return false to filter it out.
		''' </summary>
		Public Property FilterItemMethod As Func(Of FileSystemItem, Boolean)

		Protected _settings As FileSystemSettings
		Public Property Settings As FileSystemSettings
			Get
				Return _settings
			End Get
			Set(ByVal value As FileSystemSettings)
				_settings = value
			End Set
		End Property

		''' <summary>
		''' Kept as an ordinary auto property.
		''' </summary>
		Public Property HasValidAuthentication As Boolean

		Private _IsSigningIn As Boolean
		Public Overridable ReadOnly Property IsSigningIn As Boolean
			Get
				Return _IsSigningIn
			End Get
		End Property

		''' <summary>
		''' These defaults succeed or finish at once; back ends with real sessions override them.
		''' </summary>
		Public Overridable Function CloseAsync() As Task(Of BooleanResult)
			Return Task.FromResult(Of BooleanResult)(BooleanResult.TrueResult())
		End Function

		Public Overridable Function SignInAsync(ByVal windowHandle As IntPtr) As Task
			Return Task.CompletedTask
		End Function

		Public Overridable Function ShutdownAsync() As Task
			Return Task.CompletedTask
		End Function

		Public Property LogAuthError As Boolean = True

		''' <summary>
		''' Guard for back-end methods that need OpenAsync to have succeeded; the message names the
		''' runtime type, such as the FTP or disk subclass.
		''' </summary>
		Protected Sub ThrowIfClosed()
			If Not _isOpen Then
				Throw New InvalidOperationException(String.Format(MyriadDatabaseCore6.My.Resources.BackupResources.TheValueIsClosedText, [GetType]().Name))
			End If
		End Sub

		''' <summary>
		''' Display message in app log.
		''' </summary>
		Protected Sub LogMessage(ByVal sourceType As AppLogItemStruct.SourceTypeEnum, ByVal sourceInfo As String, ByVal details As String, ByVal addtoUi As Boolean, ByVal exception As Exception)
			' The entry goes to the UI log only when asked for and a log is attached, but an
			' exception is written to the debug output either way.
			If addtoUi AndAlso (AppLog IsNot Nothing) Then
				Dim b As New AppLogItemStruct(sourceType, sourceInfo, details)
				AppLog.Add(b)
			End If
			If exception IsNot Nothing Then
				___BRDebug.Append2(DebugMode.Errors, $"Exception of type {exception.[GetType]().FullName}:")
				___BRDebug.AppendException2(exception)
			End If
		End Sub

		''' <summary>
		''' Default is for any errors to be left as is - failed. 
		''' </summary>
		''' <param name="attempt">This is the 0-based retry attempt, e.g. first retry will be 0. Accounts for the last attempt.</param>
		Public Overridable Async Function BeginRetryAsync(ByVal attempt As Integer, ByVal operation As FileSystemOperation) As Task
			operation.Callback?.StatusMessage(String.Format(Localisation.My.Resources.GeneralResources.Value012AttemptFailedTo56ColonText, EnumFunctions.EnumDescription(FileSystemType), Settings.InfoText, operation.Source.Name, attempt, Settings.OperationAttemptCount, EnumFunctions.EnumDescription(operation.OperationType), operation.ErrorInfo.Exception.Message), operation, Me)
			Dim Cancel As Boolean = False
			If (attempt >= Settings.OperationAttemptCount) OrElse (Settings.OperationDelay < 0) OrElse (operation.Result <> FileSystemOperation.ResultEnum.Errored) Then
				Exit Function
			End If
			' The progress display is indeterminate for the whole countdown and is reset after it,
			' including on cancel.
			ProgressIsIndeterminate = True
			Dim delayTime As Integer = Settings.OperationDelay
			' The loop runs delayTime + 1 one-second waits; with the default delay of 10 the shown
			' countdown goes 10, 9 … 0 over about eleven seconds, and the shown attempt number is
			' attempt + 1.
			For delay = 0 To delayTime
				Dim delayRemaining = Settings.OperationDelay - delay
				operation.InformationText = String.Format(Localisation.My.Resources.GeneralResources.ValueFailedRetryAttemptsInEllipsisText, operation.Source.Name, attempt + 1, Settings.OperationAttemptCount, delayRemaining)
				' Outside try incase cancelled
				Try
					' Task.Delay throws when the operation's token is cancelled; with no token
					' source it waits on CancellationToken.None and cannot be cancelled.
					Await Task.Delay(1000, If(operation.CancelTokenSource?.Token, Threading.CancellationToken.None))
				Catch ex As Exception
					Cancel = True
				End Try
				If Cancel Then
					Exit For
				End If
			Next
			ProgressIsIndeterminate = False
			' On cancellation the result becomes Cancelled, so PostOperation later reports an
			' aborted backup rather than an error.
			If Cancel Then
				' Cancelled, so finish up.
				operation.Result = FileSystemOperation.ResultEnum.Cancelled
			End If
		End Function

		''' <summary>
		''' Is the file system open i.e. was a refresh fully carried out and credentials can be used for writing?
		''' </summary>
		Public Property IsOpen As Boolean
			Get
				Return _isOpen
			End Get
			Protected Set(ByVal value As Boolean)
				_isOpen = value
			End Set
		End Property

		Private _ConnectedStatus As ConnectedStatusEnum
		Public Property ConnectedStatus As ConnectedStatusEnum
			Get
				Return _ConnectedStatus
			End Get
			Set(ByVal value As ConnectedStatusEnum)
				' PropertyChanged is raised only when the status actually changes.
				If Not _ConnectedStatus.Equals(value) Then
					_ConnectedStatus = value
					NotifyPropertyChanged(NameOf(ConnectedStatus))
				End If
			End Set
		End Property

		Private _FileOperations As New ObservableCollection(Of FileSystemOperation)
		<JsonIgnore>
		Public Property FileOperations As ObservableCollection(Of FileSystemOperation)
			Get
				Return _FileOperations
			End Get
			Set(ByVal value As ObservableCollection(Of FileSystemOperation))
				' While the stored value is Nothing, every assignment raises PropertyChanged, even
				' assigning Nothing again; after that, only a value that is not Equals the stored
				' one does.
				If _FileOperations Is Nothing OrElse Not _FileOperations.Equals(value) Then
					_FileOperations = value
					NotifyPropertyChanged(NameOf(FileOperations))
				End If
			End Set
		End Property

		Private _CurrentOperation As FileSystemOperation
		<JsonIgnore>
		Public Property CurrentOperation As FileSystemOperation
			Get
				Return _CurrentOperation
			End Get
			Set(ByVal value As FileSystemOperation)
				If _CurrentOperation Is Nothing OrElse Not _CurrentOperation.Equals(value) Then
					_CurrentOperation = value
					NotifyPropertyChanged(NameOf(CurrentOperation))
				End If
			End Set
		End Property

		Private _LastOperationDescription As String
		Public Property LastOperationDescription As String
			Get
				Return _LastOperationDescription
			End Get
			Set(ByVal value As String)
				If _LastOperationDescription Is Nothing OrElse Not _LastOperationDescription.Equals(value) Then
					_LastOperationDescription = value
					NotifyPropertyChanged(NameOf(LastOperationDescription))
				End If
			End Set
		End Property

		Private _IsBusy As Boolean
		Public Property IsBusy As Boolean
			Get
				Return _IsBusy
			End Get
			Set(ByVal value As Boolean)
				' Value-typed flags raise PropertyChanged only on a real change, so repeated
				' IsBusy = True calls stay quiet.
				If Not _IsBusy.Equals(value) Then
					_IsBusy = value
					NotifyPropertyChanged(NameOf(IsBusy))
				End If
			End Set
		End Property

		Private _HasProgress As Boolean
		Public Property HasProgress As Boolean
			Get
				Return _HasProgress
			End Get
			Set(ByVal value As Boolean)
				If Not _HasProgress.Equals(value) Then
					_HasProgress = value
					NotifyPropertyChanged(NameOf(HasProgress))
				End If
			End Set
		End Property

		Private _ProgressIsIndeterminate As Boolean
		Public Property ProgressIsIndeterminate As Boolean
			Get
				Return _ProgressIsIndeterminate
			End Get
			Set(ByVal value As Boolean)
				If Not _ProgressIsIndeterminate.Equals(value) Then
					_ProgressIsIndeterminate = value
					NotifyPropertyChanged(NameOf(ProgressIsIndeterminate))
				End If
			End Set
		End Property

	End Class
	''' <summary>
	''' A file or directory.
	''' </summary>
	Public Class FileSystemItem

		Public Property Name As String
		Public Property Path As String
		Public Property Size As ULong
		Private _Entity As Object
		''' <summary>
		''' Holds the back end's own object for the item, untyped so each provider can store its
		''' native type.
		''' </summary>
		Public Property Entity() As Object
			Get
				Return _Entity
			End Get
			Set(ByVal value As Object)
				_Entity = value
			End Set
		End Property

		Public Property IsFile As Boolean
		Public Property IsFolder As Boolean
		Public Property IsDeleted As Boolean

		''' <summary>
		''' A stream to the remote entity.
		''' </summary>
		Public Property EntityStream As Stream
		Public Property LastWriteTimeUtc As DateTime

		Public Sub New()
		End Sub

		Public Sub New(ByVal name As String)
			Me.Name = name
		End Sub

		''' <summary>
		''' Path, Size and EntityStream are not set here and keep their defaults until assigned.
		''' </summary>
		Public Sub New(ByVal name As String, ByVal item As Object, ByVal isFile As Boolean, ByVal isFolder As Boolean, ByVal isDeleted As Boolean, ByVal lastWriteTimeUtc As DateTime)
			Me.Name = name
			Me.Entity = item
			Me.IsFile = isFile
			Me.IsFolder = isFolder
			Me.IsDeleted = isDeleted
			Me.LastWriteTimeUtc = lastWriteTimeUtc
		End Sub

	End Class
End Namespace
