' The classes that read this folder's .resx files (their manifest names are set in GaldeLio.vbproj).
' Each text is read in the current UI culture when the class is first used.
Namespace Localisation.My.Resources

    Public Class GeneralResources
        Private Shared ReadOnly ResourceManager As New Global.System.Resources.ResourceManager("GaldeLio.Localisation.My.Resources.GeneralResources", GetType(GeneralResources).Assembly)
        Public Shared ReadOnly Property DownloadingPercentageEllipsisText As String = ResourceManager.GetString(NameOf(DownloadingPercentageEllipsisText))
        Public Shared ReadOnly Property FailedText As String = ResourceManager.GetString(NameOf(FailedText))
        Public Shared ReadOnly Property ReadyText As String = ResourceManager.GetString(NameOf(ReadyText))
        Public Shared ReadOnly Property Value012AttemptFailedTo56ColonText As String = ResourceManager.GetString(NameOf(Value012AttemptFailedTo56ColonText))
        Public Shared ReadOnly Property ValueFailedRetryAttemptsInEllipsisText As String = ResourceManager.GetString(NameOf(ValueFailedRetryAttemptsInEllipsisText))
    End Class

End Namespace
