Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices

Namespace Common6

    Public Module DatabaseMethods

        ''' <summary>
        ''' Runs ExecuteReaderAsync, trying again up to retries more times after a SqlException (a
        ''' deadlock or a dropped connection), waiting delayMs between tries. The last failure is
        ''' thrown.
        ''' </summary>
        <Extension>
        Public Async Function ExecuteReaderRetryAsync(cmd As SqlCommand, retries As Integer, delayMs As Integer) As Task(Of SqlDataReader)
            Dim attempt As Integer = 0
            Do
                Try
                    Return Await cmd.ExecuteReaderAsync().ConfigureAwait(False)
                Catch ex As SqlException When attempt < retries
                    ___BRDebug.Append2(DebugMode.Errors, $"Query failed (attempt {attempt + 1} of {retries + 1}): {ex.Message}")
                End Try
                attempt += 1
                Await Task.Delay(delayMs).ConfigureAwait(False)
            Loop
        End Function

    End Module

End Namespace
