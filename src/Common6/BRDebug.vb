Imports System.Runtime.CompilerServices

Namespace Common6

    ''' <summary>
    ''' The area a debug log line belongs to. Normal and Errors lines are always written while the
    ''' log is enabled; the others only while ___BRDebug.DebugMode is that area.
    ''' </summary>
    Public Enum DebugMode
        Normal = 0
        Verbose = 1
        Errors = 2
        Notifications = 3
        Sync = 4
        Custom5 = 5
        [Lib] = 6
        FileSystemInfo = 7
    End Enum

    Public Enum DebugIndent
        None
    End Enum

    ''' <summary>
    ''' The debug log. A library has no window, so lines go to System.Diagnostics.Trace, indented by
    ''' the depth of EnterMethod/ExitMethod calls. Reported errors are always logged, and a report
    ''' that is not silent also goes to standard error.
    ''' </summary>
    Public Module ___BRDebug

        Public Property DebugEnabled As Boolean
        Public Property DebugMode As DebugMode = DebugMode.Normal

        Private _depth As Integer

        Private Sub Write(mode As DebugMode, msg As String)
            If DebugEnabled AndAlso (mode = DebugMode.Normal OrElse mode = DebugMode.Errors OrElse mode = ___BRDebug.DebugMode) Then
                Trace.WriteLine($"{Date.Now:HH:mm:ss.fff} [{mode}] {New String(" "c, Math.Max(_depth, 0) * 2)}{msg}")
            End If
        End Sub

        Public Sub Append(msg As String, mode As DebugMode, indent As DebugIndent)
            Write(mode, msg)
        End Sub

        Public Sub Append2(mode As DebugMode, msg As String)
            Write(mode, msg)
        End Sub

        Public Sub AppendString(mode As DebugMode, msg As String)
            Write(mode, msg)
        End Sub

        Public Sub AppendException2(ex As Exception)
            Write(DebugMode.Errors, ex?.ToString)
        End Sub

        Public Sub AppendException(ex As Exception)
            AppendException2(ex)
        End Sub

        Public Sub EnterMethod(Optional msg As String = "", <CallerMemberName> Optional member As String = "")
            EnterMethod2(DebugMode.Normal, msg, member)
        End Sub

        Public Sub ExitMethod(Optional msg As String = "", <CallerMemberName> Optional member As String = "")
            ExitMethod2(DebugMode.Normal, msg, member)
        End Sub

        Public Sub AppendEnterMethod(Optional msg As String = "", <CallerMemberName> Optional member As String = "")
            EnterMethod2(DebugMode.Normal, msg, member)
        End Sub

        Public Sub AppendExitMethod(Optional msg As String = "", <CallerMemberName> Optional member As String = "")
            ExitMethod2(DebugMode.Normal, msg, member)
        End Sub

        Public Sub EnterMethod2(mode As DebugMode, msg As String, <CallerMemberName> Optional member As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
            Write(mode, $"> {member} {msg}")
            Threading.Interlocked.Increment(_depth)
        End Sub

        Public Sub ExitMethod2(mode As DebugMode, msg As String, <CallerMemberName> Optional member As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0)
            Threading.Interlocked.Decrement(_depth)
            Write(mode, $"< {member} {msg}")
        End Sub

        ''' <summary>
        ''' Reports a failed action. showDetails adds the exception's stack trace to the log.
        ''' </summary>
        Public Sub ReportError(action As String, ex As Exception, Optional silent As Boolean = False, Optional showDetails As Boolean = True)
            ReportError(action, If(showDetails, ex?.ToString, ex?.Message), silent)
        End Sub

        Public Sub ReportError(title As String, message As String, silent As Boolean)
            Trace.WriteLine($"{Date.Now:HH:mm:ss.fff} [Error] {title}: {message}")
            If Not silent Then Console.Error.WriteLine($"{title}: {message}")
        End Sub

    End Module

End Namespace
