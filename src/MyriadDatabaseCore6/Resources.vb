' The classes that read this folder's .resx files (their manifest names are set in GaldeLio.vbproj).
' Each text is read in the current UI culture when the class is first used.
Namespace MyriadDatabaseCore6.My.Resources

    ''' <summary>
    ''' A separate class from the BackupResources in My.Resources: it reads the resource set named
    ''' GaldeLio.MyriadDatabaseCore6.My.Resources.BackupResources, so BackingUpValueText, defined in
    ''' both classes, comes from two different .resx files and the two values can differ.
    ''' </summary>
    Public Class BackupResources
        ''' <summary>
        ''' Must stay above the properties: shared initializers run in declaration order, so a
        ''' property declared before this line would call GetString on Nothing and the class would
        ''' fail to initialize.
        ''' </summary>
        Private Shared ReadOnly ResourceManager As New Global.System.Resources.ResourceManager("GaldeLio.MyriadDatabaseCore6.My.Resources.BackupResources", GetType(BackupResources).Assembly)
        Public Shared ReadOnly Property BackingUpValueText As String = ResourceManager.GetString(NameOf(BackingUpValueText))
        Public Shared ReadOnly Property DirectoryValueIsInvalidErrorText As String = ResourceManager.GetString(NameOf(DirectoryValueIsInvalidErrorText))
        Public Shared ReadOnly Property DirectoryValueIsInvalidOrUnreachableErrorText As String = ResourceManager.GetString(NameOf(DirectoryValueIsInvalidOrUnreachableErrorText))
        Public Shared ReadOnly Property NowValueBackedUpText As String = ResourceManager.GetString(NameOf(NowValueBackedUpText))
        Public Shared ReadOnly Property NowValueBackupAbortedText As String = ResourceManager.GetString(NameOf(NowValueBackupAbortedText))
        Public Shared ReadOnly Property TheValueIsClosedText As String = ResourceManager.GetString(NameOf(TheValueIsClosedText))
        Public Shared ReadOnly Property ValueAuthenticationErrorText As String = ResourceManager.GetString(NameOf(ValueAuthenticationErrorText))
        Public Shared ReadOnly Property ValueBackupErrorMessageText As String = ResourceManager.GetString(NameOf(ValueBackupErrorMessageText))
        Public Shared ReadOnly Property ValueQuotaErrorText As String = ResourceManager.GetString(NameOf(ValueQuotaErrorText))
    End Class

End Namespace
