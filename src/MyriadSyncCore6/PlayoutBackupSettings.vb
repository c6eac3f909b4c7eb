' Holds the settings of a playout backup profile, raises a change notification for each of them,
' and saves them to or loads them from an XML file. LoadProfileAsync must run first: it records
' the profile name and database, builds the settings file path in the profile's local files
' folder, then either parses that file through ReadFromXElementAsync or writes defaults through
' SaveProfileAsync, which calls ToXElement. Backup destinations live in the observable FileSystems
' collection, and its changes keep EnabledFileSystems in step. Reading can also merge the
' subscriptions stored by the database's notification manager with one new entry for each
' backup-destination notification type that has none.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text.Json.Serialization
Imports System.Xml.Serialization
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Notifications
Imports GaldeLio.MyriadMediaEngineCore6

Namespace MyriadSyncCore6
''' <summary>
''' Every setter below compares the new value with the stored one and raises PropertyChanged only
''' when they differ. For List and collection properties Equals compares references, so assigning a
''' different list with the same contents still raises the event.
''' </summary>
Public Class PlayoutBackupSettings
    Implements INotifyPropertyChanged

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Protected Friend, so derived classes and other code in this assembly can raise
    ''' PropertyChanged for a property they changed.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Writes each scalar setting as a child element named after its property, then a syncItems
    ''' block and a destinations block. ReadFromXElementAsync looks these names up inside a
    ''' "settings" child, so renaming any of them here means renaming it there too. TempFolder,
    ''' NotificationSubscriptions and EnabledFileSystems are not written.
    ''' </summary>
    Public Function ToXElement(name As String) As XElement
        Dim el As New XElement(name)
        el.Add(XmlFn.ToXElement(Me.TransferDBBackups, "TransferDBBackups"))
        el.Add(XmlFn.ToXElement(Me.TransferDBBackupsMins, "TransferDBBackupsMins"))
        el.Add(XmlFn.ToXElement(Me.TransferDBBackupsSourcePath, "TransferDBBackupsSourcePath"))
        el.Add(XmlFn.ToXElement(Me.AutoStart, "AutoStart"))
        el.Add(XmlFn.ToXElement(Me.IsEnabled, "IsEnabled"))
        el.Add(XmlFn.ToXElement(Me.IsCollapsed, "IsCollapsed"))
        el.Add(XmlFn.ToXElement(Me.WriteDelaySeconds, "WriteDelaySeconds"))
        el.Add(XmlFn.ToXElement(Me.DeleteDelaySeconds, "DeleteDelaySeconds"))
        el.Add(XmlFn.ToXElement(Me.StartMinimised, "StartMinimised"))
        el.Add(XmlFn.ToXElement(Me.MinimiseToSystemTray, "MinimiseToSystemTray"))
        el.Add(XmlFn.ToXElement(Me.MyriadDatabaseName, "MyriadDatabaseName"))
        el.Add(XmlFn.ToXElement(Me.FullCheckHours, "FullCheckHours"))

        ' Each media sync group writes its own element; ReadFromXElementAsync reads them back as
        ' syncGroup elements.
        Dim elSyncItems = <syncItems></syncItems>
        For Each iGrp In Me.MediaSyncItems
            elSyncItems.Add(iGrp.ToXElement)
        Next
        el.Add(elSyncItems)

        Dim elDestinations = <destinations></destinations>
        For Each d In Me.FileSystems
            ' The type attribute is the FileSystemType enum name, and ReadFromXElementAsync
            ' matches it against the strings "Disk", "DropboxBackupApp", "OneDriveBackupApp" and
            ' "FTP". Renaming an enum member would make saved destinations of that type
            ' unreadable.
            Dim elDestination = <destination type=<%= d.FileSystemType.ToString %>>
                                    <%= d.Settings.ToXElement("settings") %>
                                </destination>
            elDestinations.Add(elDestination)
        Next
        el.Add(elDestinations)

        ToXElement = el
    End Function

    Private Sub _FileSystems_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _FileSystems.CollectionChanged
        ' Runs on every add, remove, replace or clear in the current FileSystems collection and
        ' rebuilds the enabled list, skipping null entries and entries without settings. Switching
        ' Settings.IsEnabled on an item already in the collection raises no CollectionChanged, so
        ' the list is not refreshed by that alone.
        Me.EnabledFileSystems = (From fs In Me._FileSystems Where fs IsNot Nothing AndAlso fs.Settings IsNot Nothing AndAlso fs.Settings.IsEnabled).ToList
    End Sub

    Private _NotificationSubscriptions As New List(Of Subscription)
    Public Property NotificationSubscriptions As List(Of Subscription)
        Get
            Return _NotificationSubscriptions
        End Get

        Set(value As List(Of Subscription))
            ' When the stored list is Nothing, every assignment is taken as a change and notifies,
            ' even when Nothing is assigned again.
            If _NotificationSubscriptions Is Nothing OrElse Not Me._NotificationSubscriptions.Equals(value) Then
                Me._NotificationSubscriptions = value
                Me.NotifyPropertyChanged("NotificationSubscriptions")
            End If
        End Set
    End Property

    Private _MyriadDatabaseName As String
    Public Property MyriadDatabaseName As String
        Get
            Return Me._MyriadDatabaseName
        End Get

        Set(value As String)
            ' The same Nothing rule applies here: while the name is Nothing, any assignment
            ' notifies.
            If Me._MyriadDatabaseName Is Nothing OrElse Not Me._MyriadDatabaseName.Equals(value) Then
                Me._MyriadDatabaseName = value
                Me.NotifyPropertyChanged("MyriadDatabaseName")
            End If
        End Set
    End Property

    Private _StartMinimised As Boolean
    Public Property StartMinimised As Boolean
        Get
            Return Me._StartMinimised
        End Get

        Set(value As Boolean)
            If Not Me._StartMinimised.Equals(value) Then
                Me._StartMinimised = value
                Me.NotifyPropertyChanged("StartMinimised")
            End If
        End Set
    End Property

    Private _MinimiseToSystemTray As Boolean
    Public Property MinimiseToSystemTray As Boolean
        Get
            Return Me._MinimiseToSystemTray
        End Get

        Set(value As Boolean)
            If Not Me._MinimiseToSystemTray.Equals(value) Then
                Me._MinimiseToSystemTray = value
                Me.NotifyPropertyChanged("MinimiseToSystemTray")
            End If
        End Set
    End Property

    Private _EnabledFileSystems As List(Of FileSystem)
    Public Property EnabledFileSystems As List(Of FileSystem)
        Get
            Return _EnabledFileSystems
        End Get

        Private Set(value As List(Of FileSystem))
            ' Private setter, so only this class derives the enabled list, from FileSystems.
            If (Me._EnabledFileSystems Is Nothing OrElse Not Me._EnabledFileSystems.Equals(value)) Then
                Me._EnabledFileSystems = value
                Me.NotifyPropertyChanged("EnabledFileSystems")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Declared WithEvents so that assigning a new collection through the setter moves the
    ''' CollectionChanged handler onto it and off the old one.
    ''' </summary>
    Private WithEvents _FileSystems As New ObjectModel.ObservableCollection(Of FileSystem)
    Public Property FileSystems As ObjectModel.ObservableCollection(Of FileSystem)

        Get
            Return Me._FileSystems
        End Get

        Set(value As ObjectModel.ObservableCollection(Of FileSystem))
            If Me._FileSystems Is Nothing OrElse Not Me._FileSystems.Equals(value) Then
                Me._FileSystems = value

                ' Assigning a collection raises no CollectionChanged event, so the enabled list is
                ' rebuilt here from the items already in it.
                If Me._FileSystems Is Nothing Then
                    Me.EnabledFileSystems = Nothing
                Else
                    Me.EnabledFileSystems = (From f In Me._FileSystems Where f.Settings.IsEnabled).ToList
                End If

                Me.NotifyPropertyChanged("FileSystems")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A fresh instance starts at 10 seconds. On read the value is passed to ModGeneral.ToRange
    ''' with the limits 0 and 300.
    ''' </summary>
    Private _WriteDelaySeconds As Integer = 10
    Public Property WriteDelaySeconds As Integer
        Get
            Return Me._WriteDelaySeconds
        End Get

        Set(value As Integer)
            If Not Me._WriteDelaySeconds.Equals(value) Then
                Me._WriteDelaySeconds = value
                Me.NotifyPropertyChanged("WriteDelaySeconds")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A fresh instance starts at 30 seconds; on read it gets the same 0 to 300 limits as
    ''' WriteDelaySeconds.
    ''' </summary>
    Private _DeleteDelaySeconds As Integer = 30
    Public Property DeleteDelaySeconds As Integer
        Get
            Return Me._DeleteDelaySeconds
        End Get

        Set(value As Integer)
            If Not Me._DeleteDelaySeconds.Equals(value) Then
                Me._DeleteDelaySeconds = value
                Me.NotifyPropertyChanged("DeleteDelaySeconds")
            End If
        End Set
    End Property

    ''' <summary>
    ''' A fresh instance starts at 8, but a file without a FullCheckHours element reads as 4.
    ''' </summary>
    Private _FullCheckHours As Integer = 8
    Public Property FullCheckHours As Integer
        Get
            Return Me._FullCheckHours
        End Get

        Set(value As Integer)
            If Not Me._FullCheckHours.Equals(value) Then
                Me._FullCheckHours = value
                Me.NotifyPropertyChanged("FullCheckHours")
            End If
        End Set
    End Property

    Private _TransferDBBackupsSourcePath As String
    Public Property TransferDBBackupsSourcePath As String
        Get
            Return Me._TransferDBBackupsSourcePath
        End Get

        Set(value As String)
            If Me._TransferDBBackupsSourcePath Is Nothing OrElse Not Me._TransferDBBackupsSourcePath.Equals(value) Then
                Me._TransferDBBackupsSourcePath = value
                Me.NotifyPropertyChanged("TransferDBBackupsSourcePath")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 60 here and also when the element is missing on read.
    ''' </summary>
    Private _TransferDBBackupsMins As Integer = 60
    Public Property TransferDBBackupsMins As Integer
        Get
            Return Me._TransferDBBackupsMins
        End Get

        Set(value As Integer)
            If Not Me._TransferDBBackupsMins.Equals(value) Then
                Me._TransferDBBackupsMins = value
                Me.NotifyPropertyChanged("TransferDBBackupsMins")
            End If
        End Set
    End Property

    Private _TransferDBBackups As Boolean
    Public Property TransferDBBackups As Boolean
        Get
            Return Me._TransferDBBackups
        End Get

        Set(value As Boolean)
            If Not Me._TransferDBBackups.Equals(value) Then
                Me._TransferDBBackups = value
                Me.NotifyPropertyChanged("TransferDBBackups")
            End If
        End Set
    End Property

    Private _AutoStart As Boolean
    Public Property AutoStart As Boolean
        Get
            Return Me._AutoStart
        End Get

        Set(value As Boolean)
            If Not Me._AutoStart.Equals(value) Then
                Me._AutoStart = value
                Me.NotifyPropertyChanged("AutoStart")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Defaults to True here and also when the element is missing on read.
    ''' </summary>
    Private _IsEnabled As Boolean = True
    Public Property IsEnabled As Boolean
        Get
            Return Me._IsEnabled
        End Get

        Set(value As Boolean)
            If Not Me._IsEnabled.Equals(value) Then
                Me._IsEnabled = value
                Me.NotifyPropertyChanged("IsEnabled")
            End If
        End Set
    End Property

    Private _IsCollapsed As Boolean = False
    Public Property IsCollapsed As Boolean
        Get
            Return Me._IsCollapsed
        End Get

        Set(value As Boolean)
            If Not Me._IsCollapsed.Equals(value) Then
                Me._IsCollapsed = value
                Me.NotifyPropertyChanged("IsCollapsed")
            End If
        End Set
    End Property

    Private _MediaSyncItems As New List(Of MediaSyncGroupBase)
    ''' <summary>
    ''' Excluded from System.Text.Json serialization, so these groups are stored only through the
    ''' XML written by ToXElement.
    ''' </summary>
    <JsonIgnore>
    Public Property MediaSyncItems As List(Of MediaSyncGroupBase)
        Get
            Return _MediaSyncItems
        End Get
        Set(value As List(Of MediaSyncGroupBase))
            If Me._MediaSyncItems Is Nothing OrElse Not Me._MediaSyncItems.Equals(value) Then
                Me._MediaSyncItems = value
                Me.NotifyPropertyChanged("MediaSyncItems")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Starts as the system temporary folder; it is not saved to or read from the settings file.
    ''' </summary>
    Private _TempFolder As String = System.IO.Path.GetTempPath()
    Public Property TempFolder As String
        Get
            Return Me._TempFolder
        End Get
        Set(value As String)
            If Me._TempFolder Is Nothing OrElse Not Me._TempFolder.Equals(value) Then
                Me._TempFolder = value
                Me.NotifyPropertyChanged("TempFolder")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns True only when the file is written. Success is reported to the debug log; a failed
    ''' write goes through ReportError, whose display depends on silentMode.
    ''' </summary>
    Public Async Function SaveProfileAsync(silentMode As Boolean, writeNotifications As Boolean) As Threading.Tasks.Task(Of Boolean)
        ___BRDebug.EnterMethod()
        ' In Visual Basic a Nothing string equals "", so this branch also covers an instance on
        ' which LoadProfileAsync has not set a filename.
        If Me._SettingsFilename = "" Then
            ' Awaiting a completed task lets the method return False without running anything
            ' asynchronously.
            Await Task.CompletedTask
            ___BRDebug.ExitMethod2(DebugMode.Lib, "No settings filename")
            Return False
        Else
            ' Create the xml document containing the settings
            Dim doc As XDocument = Nothing
            If doc Is Nothing Then
                doc = New XDocument
                doc.Add(<playoutBackupSettings></playoutBackupSettings>)
            End If

            Dim el = doc.Root
            ' Clears the root, then adds one "settings" element built by ToXElement, which is the
            ' child ReadFromXElementAsync looks for.
            el.RemoveAll()
            el.Add(Me.ToXElement("settings"))

            ' Save it
            Try
                ' Writes the root element and its contents to the profile's settings file,
                ' replacing any file already there.
                el.Save(Me._SettingsFilename)
                ___BRDebug.ExitMethod("OK")
                Return True
            Catch ex As Exception
                ' The message names the file that failed, and silentMode decides how the error is
                ' shown.
                ___BRDebug.ReportError(String.Format(Global.GaldeLio.My.Resources.BackupResources.SavingThePlayoutBackupSettingsToValueErrorText, Me._SettingsFilename), ex, silentMode)
                ___BRDebug.ExitMethod("Failed")
                Return False
            End Try
        End If
    End Function

    ''' <summary>
    ''' Expects the file's root element; the values are read from its "settings" child. It returns
    ''' True once that root passes the legacy and null checks, whatever the settings contain.
    ''' Destinations are rebuilt and sorted, sync groups replace any held before, and subscriptions
    ''' are merged only when readNotifications is set.
    ''' </summary>
    Public Async Function ReadFromXElementAsync(el As XElement, readNotifications As Boolean, showLegacyWarning As Boolean) As Threading.Tasks.Task(Of Boolean)
        ' Read settings from the XElement
        ___BRDebug.EnterMethod2(DebugMode.Lib, "")

        ' A root named syncSettings marks the old format. It is refused and nothing is read; the
        ' warning appears only when showLegacyWarning is set.
        If el IsNot Nothing AndAlso el.Name = "syncSettings" Then
            ' Legacy settings
            ' Display error message
            If showLegacyWarning Then ___BRDebug.ReportError(Global.GaldeLio.My.Resources.BackupResources.ReadingPlayoutBackupSettingsErrorText, String.Format(Global.GaldeLio.My.Resources.BackupResources.MigrationOfLegacySettingsToThisVersionNotSupportedErrorText, vbLf), False)

            ___BRDebug.ExitMethod2(DebugMode.Lib, "Legacy settings not supported")
            Return False
        ElseIf el Is Nothing Then
            'No settings at all
            ___BRDebug.ExitMethod2(DebugMode.Lib, "No settings element")
            Return False
        End If

        ' Each value falls back to the default given in its call when its element is absent.
        Dim elSettings = el.Element("settings")
        Me.TransferDBBackups = XmlFn.ReadSettingFromXml(Of Boolean)(elSettings, "TransferDBBackups", False)
        Me.TransferDBBackupsMins = XmlFn.ReadSettingFromXml(elSettings, "TransferDBBackupsMins", 60)
        Me.TransferDBBackupsSourcePath = XmlFn.ReadSettingFromXml(elSettings, "TransferDBBackupsSourcePath")
        ' A missing AutoStart reads as True, while a fresh instance holds False.
        Me.AutoStart = XmlFn.ReadSettingFromXml(Of Boolean)(elSettings, "AutoStart", True)
        Me.IsEnabled = XmlFn.ReadSettingFromXml(Of Boolean)(elSettings, "IsEnabled", True)
        Me.IsCollapsed = XmlFn.ReadSettingFromXml(Of Boolean)(elSettings, "IsCollapsed", False)
        ' The delay is passed to ModGeneral.ToRange with the limits 0 and 300 before it is stored.
        Me.WriteDelaySeconds = ModGeneral.ToRange(XmlFn.ReadSettingFromXml(elSettings, "WriteDelaySeconds", 10), 0, 300)
        Me.DeleteDelaySeconds = ModGeneral.ToRange(XmlFn.ReadSettingFromXml(elSettings, "DeleteDelaySeconds", 30), 0, 300)
        Me.StartMinimised = XmlFn.ReadSettingFromXml(Of Boolean)(elSettings, "StartMinimised", False)
        Me.MinimiseToSystemTray = XmlFn.ReadSettingFromXml(Of Boolean)(elSettings, "MinimiseToSystemTray", False)
        Me.MyriadDatabaseName = XmlFn.ReadSettingFromXml(elSettings, "MyriadDatabaseName")
        Me.FullCheckHours = XmlFn.ReadSettingFromXml(elSettings, "FullCheckHours", 4)

        ' Destinations are collected in src, then assigned as one new collection sorted by the
        ' text "Name (InfoText)". For example, two disk entries with InfoText "C:\b" and "D:\a"
        ' sort as "X (C:\b)" before "X (D:\a)" when both have the name X. The assignment goes
        ' through the FileSystems setter, so EnabledFileSystems is rebuilt.
        Dim elDests = elSettings.Element("destinations")
        Dim src As New List(Of FileSystem)
        If elDests IsNot Nothing Then
            For Each elDest As XElement In elDests.Elements("destination")
                Dim fs As FileSystem = Nothing
                ' An unknown type string matches no case and leaves fs as Nothing, so that
                ' destination is dropped. Disk, OneDrive and FTP destinations copy a path, account
                ' name or host into InfoText, which is then used for sorting.
                Select Case elDest.Attribute("type").Value.ToString
                    Case "Disk"
                        Dim s As New DiskFileSystemSettings
                        s.ReadFromXElement(elDest.Element("settings"))
                        fs = New GaldeLio.MyriadSyncCore6.DiskFileSystem
                        fs.Settings = s
                        fs.Settings.InfoText = s.Path
                    Case "DropboxBackupApp"
                        Dim s As New DropboxBackupAppFileSystemSettings
                        s.AppName = MYRIAD_BACKUP_APPNAME
                        s.AppKey = DROPBOX_APP_KEY
                        s.AppSecret = DROPBOX_APP_SECRET
                        s.ReadFromXElement(elDest.Element("settings"))
                        fs = New GaldeLio.MyriadSyncCore6.DropboxBackupAppFileSystem
                        fs.Settings = s
                    Case "OneDriveBackupApp"
                        Dim s As New OneDriveAppFileSystemSettings
                        s.AppID = "YOUR_ONEDRIVE_APP_ID"
                        s.ReadFromXElement(elDest.Element("settings"))
                        fs = New GaldeLio.MyriadSyncCore6.OneDriveAppFileSystem
                        fs.Settings = s
                        fs.Settings.InfoText = s.AccountName
                    Case "FTP"
                        Dim s As New GaldeLio.MyriadSyncCore6.FTPFileSystemSettings
                        s.ReadFromXElement(elDest.Element("settings"))
                        fs = New GaldeLio.MyriadSyncCore6.FTPFileSystem
                        fs.Settings = s
                        fs.Settings.InfoText = s.Host
                End Select

                ' After the duplicate check, each kept destination also takes the current profile
                ' name, which is Nothing if LoadProfileAsync has not run.
                If fs IsNot Nothing Then
                    Dim addIt = True
                    ' A Dropbox or OneDrive destination is skipped when an earlier destination of
                    ' this read (collected in src) is of that type, so only the first of each is
                    ' kept. Disk and FTP destinations are never skipped by this check.
                    Dim existingBackup = (From f In src Where f.FileSystemType = fs.FileSystemType).FirstOrDefault

                    If existingBackup IsNot Nothing Then
                        Select Case existingBackup.FileSystemType
                            Case FileSystem.FileSystemTypeEnum.DropboxBackupApp
                                addIt = False
                            Case FileSystem.FileSystemTypeEnum.OneDriveBackupApp
                                addIt = False
                        End Select
                    End If

                    If addIt Then
                        ' Add the name of the profile to this file system if that's possible/valid
                        fs.Settings.MyriadProfileName = Me._ProfileName

                        ' Add it to the list of filesystems
                        src.Add(fs)
                    End If
                End If
            Next
        End If

        ' Order and sort by options - LIKE IN THE CONTROL
        Me.FileSystems = New ObjectModel.ObservableCollection(Of FileSystem)(From fs In src Order By $"{fs.Name} ({fs.Settings.InfoText})")

        ' same for sync items, which replace any read before
        Me.MediaSyncItems.Clear()
        ' A missing syncItems element leaves MediaSyncItems empty, since it has just been cleared.
        Dim elSyncItems = elSettings.Element("syncItems")
        If elSyncItems IsNot Nothing Then
            ' A group without an itemType element is read as MediaRange.
            For Each item In elSyncItems.Elements("syncGroup")
                ' Get the item type and use it to select the type of item to create
                Dim type = XmlFn.ReadSettingFromXml(Of SyncItemTypesEnum)(item, "itemType", SyncItemTypesEnum.MediaRange)

                ' Only MediaRange groups create an item and add it to MediaSyncItems.
                Select Case type
                    Case SyncItemTypesEnum.MediaRange
                        Dim i As New MediaSyncGroupMediaRange
                        i.ReadFromXElement(item)
                        Me.MediaSyncItems.Add(i)
                    Case SyncItemTypesEnum.MediaItemType

                End Select
            Next
        End If

        ' Read the stored subscriptions and add any that are missing
        If readNotifications Then
            ' Reads the stored subscriptions for the backup-destination class. A null result, or a
            ' null Result, leaves NotificationSubscriptions as it was.
            Dim result = Await Me._MyriadDatabase.NotificationManager.Storage.ReadSubscriptionsAsync(NotificationClassEnum.BackupDestination, Nothing)
            If result Is Nothing OrElse result.Result Is Nothing Then
                ' Do nothing
            Else
                Dim subscriptions As List(Of Subscription) = result.Result

                ' Walks every NotificationTypeEnum value and adds a default subscription, with no
                ' reference, for each backup-destination type that has none yet. Zero and exact
                ' multiples of 1000 are passed over. For example, 2000 is skipped, while 2001 is
                ' added only if it belongs to this class and no stored subscription already has
                ' it.
                For Each notiType In System.Enum.GetValues(GetType(NotificationTypeEnum))
                    Dim sbType = CType(notiType, NotificationTypeEnum)

                    If sbType = 0 Then
                        'do nothing
                    ElseIf Subscription.GetNotificationClassForType(sbType) <> NotificationClassEnum.BackupDestination Then
                        'do nothing
                    ElseIf sbType Mod 1000 = 0 Then
                        'do nothing
                    ElseIf subscriptions.Any(Function(s) s.NotificationType = sbType) Then
                        'already exists
                    Else
                        ' The list returned by storage is changed in place and then filtered,
                        ' sorted and stored.
                        subscriptions.Add(New Subscription With {.NotificationType = sbType, .NotificationReference = Nothing})
                    End If

                Next notiType

                'Only keep subscriptions of this notification class and sort by channel reference and notification type
                subscriptions.RemoveAll(Function(s) s.NotificationClass <> NotificationClassEnum.BackupDestination)
                ' Sorted by ChannelReference first and NotificationType second; the sorted copy
                ' replaces the property, so PropertyChanged is raised.
                Me.NotificationSubscriptions = (From s In subscriptions Order By s.ChannelReference, s.NotificationType).ToList
            End If
        End If

        ___BRDebug.ExitMethod2(DebugMode.Lib, "")
        Return True
    End Function


    ''' <summary>
    ''' Set by LoadProfileAsync and given to each destination read from the file.
    ''' </summary>
    Private _ProfileName As String
    ''' <summary>
    ''' Empty until LoadProfileAsync builds it, and SaveProfileAsync refuses to write while it is
    ''' empty.
    ''' </summary>
    Private _SettingsFilename As String
    Private _MyriadDatabase As MyriadDatabase

    'The settings are stored in the local files directory of the profile
    'The settings file itself is called "PlayoutBackupSettings.xml"
    Public Async Function LoadProfileAsync(profile As String, myriadDatabase As MyriadDatabase, readNotifications As Boolean, silentMode As Boolean) As Threading.Tasks.Task(Of SharedSettings.LoadSettingsResultEnum)
        ' Returns NotCreated when the folder cannot be made or the first save fails, ReadFailed
        ' when the file cannot be opened, parsed or accepted, and Loaded otherwise. The database
        ' kept here is used later when subscriptions are read.
        ___BRDebug.EnterMethod2(DebugMode.Lib, "ProfileName:" & profile)

        Me._ProfileName = profile
        Me._MyriadDatabase = myriadDatabase
        ' Clearing raises CollectionChanged, so EnabledFileSystems becomes empty before anything
        ' is read.
        Me.FileSystems.Clear()

        ' A blank or whitespace name falls back to Profile1, and that name is used for the folder
        ' and given to each destination.
        If String.IsNullOrWhiteSpace(Me._ProfileName) Then
            Me._ProfileName = "Profile1" 'Default profile
        End If

        ' The settings file is kept in the profile's local files directory, under the file name
        ' held in PLAYOUTBACKUP_SETTINGS_FILENAME, joined with a backslash.
        Dim localFilesDirectory = MediaEngCoreShared.GetMyriadLocalFilesDirectory(Me._ProfileName, MediaEngCoreShared.MyriadVersionEnum.V6)

        'Make sure that the directory exists - if it doesn't create it
        Try
            ' A folder that cannot be created ends the load with NotCreated, and no settings
            ' filename is recorded.
            If Not Directory.Exists(localFilesDirectory) Then
                ___BRDebug.Append("Creating " & localFilesDirectory, DebugMode.Lib, DebugIndent.None)
                Directory.CreateDirectory(localFilesDirectory)
            End If
        Catch ex As Exception
            ___BRDebug.ReportError(String.Format(Global.GaldeLio.My.Resources.GeneralResources.CreatingTheFileLocationValueErrorText, localFilesDirectory), ex, silentMode)
            ___BRDebug.ExitMethod()
            Return SharedSettings.LoadSettingsResultEnum.NotCreated
        End Try

        'The settings file is stored in that directory
        Me._SettingsFilename = localFilesDirectory & "\" & PLAYOUTBACKUP_SETTINGS_FILENAME

        ' Load the settings from the settings xml file if it exists
        If File.Exists(Me._SettingsFilename) Then

            Dim doc As XDocument
            Try
                ' Opened read-only, with sharing that still lets other processes read, write or
                ' delete the file while it is parsed.
                Using fs As FileStream = File.Open(Me._SettingsFilename, FileMode.Open, IO.FileAccess.Read, FileShare.Read Or FileShare.Write Or FileShare.Delete)
                    doc = XDocument.Load(fs)
                End Using
            Catch ex As System.Exception
                ___BRDebug.ReportError(String.Format(Global.GaldeLio.My.Resources.GeneralResources.ReadingSettingsFromFilenameErrorText, Me._SettingsFilename), ex, silentMode)
                ___BRDebug.ExitMethod()
                ' An open or parse failure returns ReadFailed and leaves the current values
                ' untouched, apart from the cleared destinations.
                Return SharedSettings.LoadSettingsResultEnum.ReadFailed
            End Try

            Dim success As Boolean
            ' The root element is passed on, and the legacy warning is shown only when not in
            ' silent mode.
            If doc IsNot Nothing Then
                success = Await Me.ReadFromXElementAsync(doc.Root, readNotifications, Not silentMode)
            End If

            If success Then
                Return SharedSettings.LoadSettingsResultEnum.Loaded
            Else
                Return SharedSettings.LoadSettingsResultEnum.ReadFailed
            End If
        Else
            ' Save default settings so that the settings file gets created for the first time
            Dim success = Await Me.SaveProfileAsync(silentMode:=False, writeNotifications:=False)

            ' With no file yet, the current defaults are written so the file exists from then on.
            ' This save always passes silentMode False, so a failure is reported whatever the
            ' caller asked for.
            If success Then
                Return SharedSettings.LoadSettingsResultEnum.Loaded
            Else
                Return SharedSettings.LoadSettingsResultEnum.NotCreated
            End If
        End If
    End Function

End Class
End Namespace
