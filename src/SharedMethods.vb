Imports GaldeLio.Common6

Public Class SharedMethods

    ''' <summary>
    ''' Create a directory. Return TRUE if it was created or exists. Return FALSE if not created, an error is reported if the directory does not exist
    ''' </summary>
    ''' <param name="directory"></param>
    ''' <returns></returns>
    Public Shared Function CreateDirectory(directory As String, Optional silentMode As Boolean = False) As Boolean

        ' Every failure is logged and returned as False rather than thrown, and silentMode is
        ' handed to ReportError on both failure paths.
        EnterMethod(String.Format("Directory='{0}',SilentMode={1}", directory, silentMode.ToString))

        'Normalise arguments
        '-------------------------------
        If directory.EndsWith("\") Then directory = directory.Substring(0, directory.Length - 1)

        'Sanity checks on passed parameters
        '-----------------------------------
        If directory = "" Then
            ' A path that was only "\" ends up here once its trailing separator is stripped.
            ExitMethod("No Directory specified (post removal of any trailing \)")
            Return False
        End If

        'First, test to see if the directory exists
        '--------------------------------------------------
        Try
            ' An existing folder counts as success, so callers can call this before every
            ' write without checking first.
            If System.IO.Directory.Exists(directory) Then
                'Already exists, exit as success.
                ExitMethod("Directory already exists")
                Return True
            End If
        Catch ex As Exception
            ReportError(String.Format("checking to see if the folder '{0}' exists", directory), ex, silentMode, False)
            ExitMethod()
            Return False
        End Try

        'Directory doesn't exist, try and create it
        '----------------------------------------------------
        Try
            Append("Need to create folder", DebugMode.Normal, DebugIndent.None)
            Dim DirInfo As System.IO.DirectoryInfo
            ' Directory.CreateDirectory also creates any missing parent folders. It does not
            ' fail if the folder appeared after the existence check above.
            DirInfo = System.IO.Directory.CreateDirectory(directory)
            If DirInfo Is Nothing Then
                ExitMethod("Really not sure what happened then, somehow a nothing was returned from CreateDirectory")
                Return False
            Else
                ExitMethod("Success")
                Return True
            End If

        Catch ex As Exception
            ReportError(String.Format("checking to see if the folder '{0}' exists", directory), ex, silentMode, False)
            ExitMethod()
            Return False
        End Try

    End Function


End Class
