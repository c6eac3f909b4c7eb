' The classes that read this folder's .resx files (their manifest names are set in GaldeLio.vbproj).
' Each text is read in the current UI culture when the class is first used.
Namespace My.Resources

    ''' <summary>
    ''' Each class here wraps one .resx file and owns its own ResourceManager, so the first use of
    ''' one class loads only its own texts, not those of the other three classes.
    ''' </summary>
    Public Class GeneralResources
        ''' <summary>
        ''' Declared first because shared initializers run in order and every property below calls
        ''' it. It looks in the assembly holding this class, and its satellite assemblies for other
        ''' cultures, for the resource set of this manifest name; if none is found, GetString throws
        ''' MissingManifestResourceException and the class fails to initialize.
        ''' </summary>
        Private Shared ReadOnly ResourceManager As New Global.System.Resources.ResourceManager("GaldeLio.My.Resources.GeneralResources", GetType(GeneralResources).Assembly)
        ''' <summary>
        ''' NameOf makes each key the property's own name, so renaming a property also changes the
        ''' key it reads from the .resx file.
        ''' </summary>
        Public Shared ReadOnly Property CreatingTheFileLocationValueErrorText As String = ResourceManager.GetString(NameOf(CreatingTheFileLocationValueErrorText))
        Public Shared ReadOnly Property DownloadingPercentageEllipsisText As String = ResourceManager.GetString(NameOf(DownloadingPercentageEllipsisText))
        Public Shared ReadOnly Property ErrorConnectingToValueMessageText As String = ResourceManager.GetString(NameOf(ErrorConnectingToValueMessageText))
        Public Shared ReadOnly Property ErrorinfoExceptionPropertyCannotBeNullText As String = ResourceManager.GetString(NameOf(ErrorinfoExceptionPropertyCannotBeNullText))
        Public Shared ReadOnly Property ErrorText2 As String = ResourceManager.GetString(NameOf(ErrorText2))
        Public Shared ReadOnly Property FailedCodeMessageText As String = ResourceManager.GetString(NameOf(FailedCodeMessageText))
        Public Shared ReadOnly Property FailedText As String = ResourceManager.GetString(NameOf(FailedText))
        Public Shared ReadOnly Property FailedToCreateDirectoryValueText As String = ResourceManager.GetString(NameOf(FailedToCreateDirectoryValueText))
        Public Shared ReadOnly Property FilesystemitemItemNotMetadataText As String = ResourceManager.GetString(NameOf(FilesystemitemItemNotMetadataText))
        Public Shared ReadOnly Property MoreInformationColonText As String = ResourceManager.GetString(NameOf(MoreInformationColonText))
        Public Shared ReadOnly Property NotAuthenticatedText As String = ResourceManager.GetString(NameOf(NotAuthenticatedText))
        Public Shared ReadOnly Property OpenAsyncText As String = ResourceManager.GetString(NameOf(OpenAsyncText))
        Public Shared ReadOnly Property ReadingSettingsFromFilenameErrorText As String = ResourceManager.GetString(NameOf(ReadingSettingsFromFilenameErrorText))
        ''' <summary>
        ''' A key absent from the .resx, for the current culture and the neutral fallback alike,
        ''' makes GetString return Nothing rather than throw, so that property is Nothing and code
        ''' that formats or joins it must allow for it.
        ''' </summary>
        Public Shared ReadOnly Property UploadFailedText As String = ResourceManager.GetString(NameOf(UploadFailedText))
    End Class

    ''' <summary>
    ''' Not the same class as MyriadDatabaseCore6.My.Resources.BackupResources: it reads
    ''' GaldeLio.My.Resources.BackupResources, so BackingUpValueText is defined in both and each
    ''' returns the text of its own .resx file.
    ''' </summary>
    Public Class BackupResources
        ''' <summary>
        ''' Same order rule as in GeneralResources: this field must precede the properties that read
        ''' it.
        ''' </summary>
        Private Shared ReadOnly ResourceManager As New Global.System.Resources.ResourceManager("GaldeLio.My.Resources.BackupResources", GetType(BackupResources).Assembly)
        Public Shared ReadOnly Property AndValueOtherErrorsText As String = ResourceManager.GetString(NameOf(AndValueOtherErrorsText))
        Public Shared ReadOnly Property AuthenticatingDropboxAccessOKText As String = ResourceManager.GetString(NameOf(AuthenticatingDropboxAccessOKText))
        Public Shared ReadOnly Property AuthenticatingWithOneDriveErrorText As String = ResourceManager.GetString(NameOf(AuthenticatingWithOneDriveErrorText))
        Public Shared ReadOnly Property BackingUpValueText As String = ResourceManager.GetString(NameOf(BackingUpValueText))
        Public Shared ReadOnly Property FailedToReadObjectInfoForValueErrorText As String = ResourceManager.GetString(NameOf(FailedToReadObjectInfoForValueErrorText))
        Public Shared ReadOnly Property MigrationOfLegacySettingsToThisVersionNotSupportedErrorText As String = ResourceManager.GetString(NameOf(MigrationOfLegacySettingsToThisVersionNotSupportedErrorText))
        Public Shared ReadOnly Property MustReAuthenticateMyriadPlayoutBackupText As String = ResourceManager.GetString(NameOf(MustReAuthenticateMyriadPlayoutBackupText))
        Public Shared ReadOnly Property MyriadPlayoutBackupAuthenticationFailedText As String = ResourceManager.GetString(NameOf(MyriadPlayoutBackupAuthenticationFailedText))
        Public Shared ReadOnly Property MyriadPlayoutBackupBackupErrorsText As String = ResourceManager.GetString(NameOf(MyriadPlayoutBackupBackupErrorsText))
        Public Shared ReadOnly Property MyriadPlayoutBackupBackupStoppedText As String = ResourceManager.GetString(NameOf(MyriadPlayoutBackupBackupStoppedText))
        Public Shared ReadOnly Property MyriadPlayoutBackupEncounteredAuthenticationErrorsText As String = ResourceManager.GetString(NameOf(MyriadPlayoutBackupEncounteredAuthenticationErrorsText))
        Public Shared ReadOnly Property MyriadPlayoutBackupHasStoppedNoMoreFilesText As String = ResourceManager.GetString(NameOf(MyriadPlayoutBackupHasStoppedNoMoreFilesText))
        Public Shared ReadOnly Property MyriadPlayoutBackupRunningOnValueHasEncounteredErrorsText As String = ResourceManager.GetString(NameOf(MyriadPlayoutBackupRunningOnValueHasEncounteredErrorsText))
        Public Shared ReadOnly Property NoMoreFilesWillBeBackedUpToTheseDestinationsColonText As String = ResourceManager.GetString(NameOf(NoMoreFilesWillBeBackedUpToTheseDestinationsColonText))
        Public Shared ReadOnly Property NoMoreFilesWillBeBackedUpToValueText As String = ResourceManager.GetString(NameOf(NoMoreFilesWillBeBackedUpToValueText))
        Public Shared ReadOnly Property NowValueDeletedText As String = ResourceManager.GetString(NameOf(NowValueDeletedText))
        Public Shared ReadOnly Property ReadingPlayoutBackupSettingsErrorText As String = ResourceManager.GetString(NameOf(ReadingPlayoutBackupSettingsErrorText))
        Public Shared ReadOnly Property RevokeTokenAsyncText As String = ResourceManager.GetString(NameOf(RevokeTokenAsyncText))
        Public Shared ReadOnly Property SavingThePlayoutBackupSettingsToValueErrorText As String = ResourceManager.GetString(NameOf(SavingThePlayoutBackupSettingsToValueErrorText))
        Public Shared ReadOnly Property SettingsAreOfTheWrongTypeErrorText As String = ResourceManager.GetString(NameOf(SettingsAreOfTheWrongTypeErrorText))
        Public Shared ReadOnly Property SignedInButCannotUseAccountWithMyriadPlayoutBackupErrorText As String = ResourceManager.GetString(NameOf(SignedInButCannotUseAccountWithMyriadPlayoutBackupErrorText))
        Public Shared ReadOnly Property VerifyAccessText As String = ResourceManager.GetString(NameOf(VerifyAccessText))
    End Class

    ''' <summary>
    ''' Its two texts are fixed once, when the class initializes, and keep that culture for as long
    ''' as the program runs, whatever the UI culture becomes later.
    ''' </summary>
    Public Class SyncResources
        Private Shared ReadOnly ResourceManager As New Global.System.Resources.ResourceManager("GaldeLio.My.Resources.SyncResources", GetType(SyncResources).Assembly)
        Public Shared ReadOnly Property FolderText As String = ResourceManager.GetString(NameOf(FolderText))
        ''' <summary>
        ''' Keys are matched case-sensitively by default, so FTPServerText must appear in the .resx
        ''' with exactly this casing.
        ''' </summary>
        Public Shared ReadOnly Property FTPServerText As String = ResourceManager.GetString(NameOf(FTPServerText))
    End Class

    ''' <summary>
    ''' Holds a single text; reading it still creates this class's ResourceManager and loads its
    ''' resource set on first use.
    ''' </summary>
    Public Class InternetResources
        Private Shared ReadOnly ResourceManager As New Global.System.Resources.ResourceManager("GaldeLio.My.Resources.InternetResources", GetType(InternetResources).Assembly)
        ''' <summary>
        ''' Like every property here it has no setter, so code outside the class cannot replace the
        ''' text once it is read.
        ''' </summary>
        Public Shared ReadOnly Property AuthenticatingDropboxAccessFailedValueText As String = ResourceManager.GetString(NameOf(AuthenticatingDropboxAccessFailedValueText))
    End Class

End Namespace
