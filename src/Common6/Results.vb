Namespace Common6

    ''' <summary>
    ''' The outcome of a call that succeeds or fails, with the exception when it failed.
    ''' </summary>
    Public Class BooleanResult

        Public ReadOnly Property Result As Boolean
        Public ReadOnly Property Exception As Exception

        Public Sub New(result As Boolean, exception As Exception)
            Me.Result = result
            Me.Exception = exception
        End Sub

        Public Shared Function TrueResult() As BooleanResult
            Return New BooleanResult(True, Nothing)
        End Function

        Public Shared Function FalseResult() As BooleanResult
            Return New BooleanResult(False, Nothing)
        End Function

    End Class

    ''' <summary>
    ''' A value, or a result code and the exception that stopped it being read.
    ''' </summary>
    Public Class ObjectResult(Of T)

        Public ReadOnly Property Result As T
        Public ReadOnly Property ResultCode As Integer
        Public Property Exception As Exception

        Public Sub New()
        End Sub

        Public Sub New(value As T)
            Result = value
        End Sub

        Public Sub New(resultCode As Integer, ex As Exception)
            Me.ResultCode = resultCode
            Exception = ex
        End Sub

    End Class

End Namespace
