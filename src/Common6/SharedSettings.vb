Namespace Common6

    Public Class SharedSettings

        ''' <summary>
        ''' The outcome of loading a settings file.
        ''' </summary>
        Public Enum LoadSettingsResultEnum
            ''' <summary>The file was read, or the default file was written.</summary>
            Loaded = -1
            ''' <summary>The file could not be read or was refused.</summary>
            ReadFailed = 0
            ''' <summary>The folder or the first file could not be created.</summary>
            NotCreated = 1
        End Enum

    End Class

End Namespace
