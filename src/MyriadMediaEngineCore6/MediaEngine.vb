Imports System.Collections.ObjectModel
Imports System.IO

Namespace MyriadMediaEngineCore6

    ''' <summary>
    ''' A media item of the station's local library.
    ''' </summary>
    Public Class MediaItem
    End Class

    Public Class MediaEngCoreShared

        Public Enum MyriadVersionEnum
            V6 = 6
        End Enum

        ''' <summary>
        ''' The folder that holds every profile's folders; the user's local application data
        ''' unless a program points it elsewhere.
        ''' </summary>
        Public Shared Property DataDirectory As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)

        ''' <summary>
        ''' A profile's local files folder, where its settings files are kept.
        ''' </summary>
        Public Shared Function GetMyriadLocalFilesDirectory(profile As String, version As MyriadVersionEnum) As String
            Return Path.Combine(Profiles.GetLocalProfileDirectory(profile, $"Myriad v{CInt(version)}"), "Local Files")
        End Function

    End Class

    Public Class Profiles

        ''' <summary>
        ''' A profile's own folder under the product's folder in MediaEngCoreShared.DataDirectory.
        ''' </summary>
        Public Shared Function GetLocalProfileDirectory(profile As String, productFolder As String) As String
            Return Path.Combine(MediaEngCoreShared.DataDirectory, productFolder, "Profiles", profile)
        End Function

    End Class

    ''' <summary>
    ''' One line of the application log shown to the user.
    ''' </summary>
    Public Structure AppLogItemStruct

        Public Enum SourceTypeEnum
            FileSystem
        End Enum

        Public ReadOnly SourceType As SourceTypeEnum
        Public ReadOnly SourceInfo As String
        Public ReadOnly Details As String

        Public Sub New(sourceType As SourceTypeEnum, sourceInfo As String, details As String)
            Me.SourceType = sourceType
            Me.SourceInfo = sourceInfo
            Me.Details = details
        End Sub

    End Structure

    ''' <summary>
    ''' The application log, bindable by screens.
    ''' </summary>
    Public Class AppLog
        Inherits ObservableCollection(Of AppLogItemStruct)
    End Class

End Namespace
