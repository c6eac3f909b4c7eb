Imports System.ComponentModel
Imports System.Threading
Imports GaldeLio.Common6

Namespace MyriadSyncCore6

    ''' <summary>
    ''' Told by a file system when an operation starts and completes, and of each failed attempt.
    ''' The library's caller implements it.
    ''' </summary>
    Public Interface IFileSystemOperationCallback
        Sub FileSystemOperationStarted(operation As FileSystemOperation, fileSystem As FileSystem)
        Sub FileSystemOperationCompleted(operation As FileSystemOperation, fileSystem As FileSystem)
        Sub StatusMessage(text As String, operation As FileSystemOperation, fileSystem As FileSystem)
    End Interface

    ''' <summary>
    ''' One operation for a file system's RunOperationAsync: what to do, on which items, and, once
    ''' run, its result, result items and error.
    ''' </summary>
    Public Class FileSystemOperation
        Implements INotifyPropertyChanged

        Public Enum OperationTypeEnum
            <Description("create folder")> CreateFolder
            <Description("delete file")> DeleteFile
            <Description("delete folder")> DeleteFolder
            <Description("get file")> GetFile
            <Description("get folder")> GetFolder
            <Description("list folder")> ListFolder
            <Description("read file")> ReadFileContent
            <Description("write file")> WriteFile
        End Enum

        ''' <summary>
        ''' OK is the default: a run that succeeds leaves it as it is.
        ''' </summary>
        Public Enum ResultEnum
            OK
            Cancelled
            Errored
            QuotaError
            AuthError
        End Enum

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

        Public Property OperationType As OperationTypeEnum
        Public Property Result As ResultEnum
        Public Property Source As FileSystemItem
        Public Property Destination As FileSystemItem
        Public Property ResultItems As New List(Of FileSystemItem)
        Public Property ErrorInfo As New FileSystem.FileSystemErrorInfo
        Public Property CancelTokenSource As CancellationTokenSource
        Public Property Progress As ProgressClass
        Public Property Callback As IFileSystemOperationCallback
        Public Property SetAsCurrentOperation As Boolean
        Public Property DidSomething As Boolean
        Public Property RecycleOnDelete As Boolean
        Public Property AttemptCount As Integer

        ''' <summary>
        ''' The most items a listing returns; 0 for no limit.
        ''' </summary>
        Public Property MaxListResults As Integer

        Private _IsActive As Boolean
        Public Property IsActive As Boolean
            Get
                Return _IsActive
            End Get
            Set(ByVal value As Boolean)
                If Not _IsActive.Equals(value) Then
                    _IsActive = value
                    NotifyPropertyChanged(NameOf(IsActive))
                End If
            End Set
        End Property

        Private _InformationText As String
        Public Property InformationText As String
            Get
                Return _InformationText
            End Get
            Set(ByVal value As String)
                If _InformationText Is Nothing OrElse Not _InformationText.Equals(value) Then
                    _InformationText = value
                    NotifyPropertyChanged(NameOf(InformationText))
                End If
            End Set
        End Property

    End Class

End Namespace
