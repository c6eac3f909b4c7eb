Namespace MyriadSyncCore6
''' <summary>
''' An exception that represents a state of confusion within the app
''' It may be possible to recover the app and allow work to resume
''' </summary>
Public Class CloudStateException
    Inherits Exception

    Public ReadOnly Property StopSync As Boolean

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Public Sub New(message As String, stopSync As Boolean)
        MyBase.New(message)
        Me._StopSync = stopSync
    End Sub

    Public Sub New(message As String, innerException As Exception, stopSync As Boolean)
        MyBase.New(message, innerException)
        Me._StopSync = stopSync
    End Sub

End Class
End Namespace
