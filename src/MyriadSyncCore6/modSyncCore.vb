' Shared constants for backup and local sync: temp-file prefix, cloud folder, upload size limits,
' free-space thresholds, settings file names and hold times. Also helpers that test nullable
' dates, normalise and classify file names, pull a media id out of a file name and check whether a
' Graph drive item is deleted.
Imports GaldeLio.Common6
Imports Microsoft.Graph.Models
Imports System.Text.RegularExpressions

Namespace MyriadSyncCore6

    Public Module modSyncCore

        Public Const TEMPFILE_PREFIX As String = "PlayoutBackup_"
        Public Const CLOUD_MYRIAD_FOLDER As String = "Myriad6"
        Public Const DROPBOX_SINGLE_UPLOAD_LIMIT As Integer = 157286400 '150MB
        Public Const MYRIAD_BACKUP_APPNAME As String = "Myriad Playout Backup"
        Public Const DROPBOX_APP_KEY As String = "YOUR_DROPBOX_APP_KEY"
        Public Const DROPBOX_APP_SECRET As String = "YOUR_DROPBOX_APP_SECRET"
        Public Const ONEDRIVE_SINGLE_UPLOAD_LIMIT As Integer = 250 * 1024 * 1024  '250MB

        ''' <summary>
        ''' 3 × 1024³ gives 3,221,225,472 bytes.
        ''' </summary>
        Public Const CLOUD_SPACE_THRESHOLD As ULong = 3 * 1024 * 1024 * 1024UL   '3Gb
        Public Const LOCAL_SPACE_THRESHOLD As ULong = 3 * 1024 * 1024 * 1024UL   '3Gb

        Public Const PLAYOUTBACKUP_SETTINGS_FILENAME As String = "PlayoutBackupSettings.xml"
        Public Const LOCALSYNC_SETTINGS_FILENAME As String = "PlayoutLocalSyncSettings.xml"

        Public Const HOLD_FOR_MEDIA_FILE As Integer = 120
        Public Const HOLD_FOR_XML_FILE As Integer = 30

        ''' <summary>
        ''' A missing date counts as before any test date; an equal date does not.
        ''' </summary>
        Public Function IsNullOrBefore(ByVal value As Date?, ByVal testDate As Date) As Boolean
            Return Not value.HasValue OrElse value.Value < testDate
        End Function

        Public Function IsNullOrAfter(ByVal value As Date?, ByVal testDate As Date) As Boolean
            Return Not value.HasValue OrElse value.Value > testDate
        End Function

        Public Function ToNiceFilename(str As String) As String
            ' Any folder path is dropped, so "c:\x\Track01.MP3" becomes "TRACK01.mp3".
            Return System.IO.Path.GetFileNameWithoutExtension(str).ToUpper & System.IO.Path.GetExtension(str).ToLower
        End Function

        ''' <summary>
        ''' The untyped parameter is passed to Path.GetExtension, and the lower-casing means ".MP3"
        ''' is accepted.
        ''' </summary>
        Public Function IsAudioFile(filename) As Boolean
            Select Case System.IO.Path.GetExtension(filename).ToLower
                Case ".wav", ".mp2", ".mp3", ".wma", ".opus"
                    Return True
                Case Else
                    Return False
            End Select

        End Function

        Public Function IsFilenameTransportFile(filename As String) As Boolean
            Dim valid As Boolean = False
            Dim f As String = System.IO.Path.GetFileName(filename).ToLower

            'Expecting name is [m?y?r?][xxxxxx.zip] e.g. my052346.zip
            If (f.Length <> 12) Then
                valid = False
            Else
                Try
                    Dim pattern As String = "m?y?r?\d{5,8}.zip"
                    ' Regex.Match looks anywhere in the name because the pattern has no anchors.
                    valid = Regex.Match(f, pattern).Success

                Catch ex As Exception

                End Try
            End If

            Return valid
        End Function

        Public Function IsDriveItemDeleted(item As DriveItem) As Boolean
            ' A drive item with no Deleted facet counts as not deleted.
            If item.Deleted IsNot Nothing AndAlso item.Deleted.State = "deleted" Then
                Return True
            End If

            Return False
        End Function

        Public Function GetMediaIdFromFile(file As String) As Integer
            Dim mediaId As Integer = 0, mediaIdStr As String = ""

            Try
                Dim pattern As String = "m?y?r?\d{5,8}.*"
                Dim m As Match = Regex.Match(System.IO.Path.GetFileName(file).ToLower, pattern)
                If m.Success Then
                    ' For "MY052346.wav" the lower-cased match is "my052346.wav", which becomes
                    ' "my052346" here; its digits give 52346.
                    Dim eventKeyNum = System.IO.Path.GetFileNameWithoutExtension(m.Value)
                    For Each c As Char In eventKeyNum
                        If Char.IsDigit(c) Then mediaIdStr &= c
                    Next

                    ' Both a name that does not match and a failed conversion return 0, because
                    ' the catch swallows the error.
                    mediaId = Convert.ToInt32(mediaIdStr)
                End If

            Catch ex As Exception

            End Try

            Return mediaId
        End Function

    End Module

End Namespace
