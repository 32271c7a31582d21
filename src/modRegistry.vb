' Resolves Windows known-folder paths through the shell and manages registry keys, mainly to
' register a folder as a trusted location for Access macros. KnownFolder turns a SYSTEM_FOLDERS
' member into its known-folder GUID string and hands it to SHGetKnownFolderPath.
' AddAllSecurePathAccess walks the numbered Location subkeys for each Office version, using
' RegistryKeyExist and RegistrySecurePathKeyExist, which are both built on OpenRegistryKey. It
' then writes a new entry through AddAccessSecurePathKey, which gets its key from
' CreateRegistryKey. The REGISTRYLOCATION value picks the hive in both the open and the create
' helper, and the caller must close or dispose the keys they return.
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Module modRegistry

    ''' <summary>
    ''' Selects the hive root. OpenRegistryKey and CreateRegistryKey map each member to the matching
    ''' Registry field, so a new member needs a Case in both or it falls into their error branch.
    ''' </summary>
    Public Enum REGISTRYLOCATION
        HKEY_CLASSES_ROOT
        HKEY_CURRENT_USER
        HKEY_LOCAL_MACHINE
        HKEY_USERS
        HKEY_CURRENT_CONFIG
    End Enum

    ''' <summary>
    ''' Each member is matched to one known-folder GUID string in KnownFolder, so a new member needs
    ''' its own Case there before it can be resolved.
    ''' </summary>
    Public Enum SYSTEM_FOLDERS
        NetworkFolder
        ComputerFolder
        InternetFolder
        ControlPanelFolder
        PrintersFolder
        SyncManagerFolder
        SyncSetupFolder
        ConflictFolder
        SyncResultsFolder
        RecycleBinFolder
        ConnectionsFolder
        Fonts
        Desktop
        Startup
        Programs
        StartMenu
        Recent
        SendTo
        Documents
        Favorites
        NetHood
        PrintHood
        Templates
        CommonStartup
        CommonPrograms
        CommonStartMenu
        PublicDesktop
        ProgramData
        CommonTemplates
        PublicDocuments
        RoamingAppData
        LocalAppData
        LocalAppDataLow
        InternetCache
        Cookies
        History
        System
        SystemX86
        Windows
        Profile
        Pictures
        ProgramFilesX86
        ProgramFilesCommonX86
        ProgramFilesX64
        ProgramFilesCommonX64
        ProgramFiles
        ProgramFilesCommon
        AdminTools
        CommonAdminTools
        Music
        Videos
        PublicPictures
        PublicMusic
        PublicVideos
        ResourceDir
        LocalizedResourcesDir
        CommonOEMLinks
        CDBurning
        UserProfiles
        Playlists
        SamplePlaylists
        SampleMusic
        SamplePictures
        SampleVideos
        PhotoAlbums
        PublicFolder
        ChangeRemovePrograms
        AppUpdates
        AddNewPrograms
        Downloads
        PublicDownloads
        SavedSearches
        QuickLaunch
        Contacts
        SidebarParts
        SidebarDefaultParts
        TreeProperties
        PublicGameTasks
        GameTasks
        SavedGames
        Games
        RecordedTV
        SEARCH_MAPI
        SEARCH_CSC
        Links
        UsersFiles
        SearchHome
        OriginalImages
    End Enum

    ''' <summary>
    ''' Vedere msdn per ottenere le cartella di sistema conosciute.
    ''' oppure vedere le funzioni in System.Environment.GetFolderPath che sono limitate rispetto a questa
    ''' </summary>
    Public Function KnownFolder(ByVal Folder As SYSTEM_FOLDERS) As String
        ' Exactly one Case below overwrites this. The strings are brace-wrapped GUID literals that
        ' New Guid parses just before the shell call.
        Dim FolderID As String = ""
        Select Case Folder
            Case SYSTEM_FOLDERS.NetworkFolder
                FolderID = "{D20BEEC4-5CA8-4905-AE3B-BF251EA09B53}"
            Case SYSTEM_FOLDERS.ComputerFolder
                FolderID = "{0AC0837C-BBF8-452A-850D-79D08E667CA7}"
            Case SYSTEM_FOLDERS.InternetFolder
                FolderID = "{4D9F7874-4E0C-4904-967B-40B0D20C3E4B}"
            Case SYSTEM_FOLDERS.ControlPanelFolder
                FolderID = "{82A74AEB-AEB4-465C-A014-D097EE346D63}"
            Case SYSTEM_FOLDERS.PrintersFolder
                FolderID = "{76FC4E2D-D6AD-4519-A663-37BD56068185}"
            Case SYSTEM_FOLDERS.SyncManagerFolder
                FolderID = "{43668BF8-C14E-49B2-97C9-747784D784B7}"
            Case SYSTEM_FOLDERS.SyncSetupFolder
                FolderID = "{0F214138-B1D3-4a90-BBA9-27CBC0C5389A}"
            Case SYSTEM_FOLDERS.ConflictFolder
                FolderID = "{4bfefb45-347d-4006-a5be-ac0cb0567192}"
            Case SYSTEM_FOLDERS.SyncResultsFolder
                FolderID = "{289a9a43-be44-4057-a41b-587a76d7e7f9}"
            Case SYSTEM_FOLDERS.RecycleBinFolder
                FolderID = "{B7534046-3ECB-4C18-BE4E-64CD4CB7D6AC}"
            Case SYSTEM_FOLDERS.ConnectionsFolder
                FolderID = "{6F0CD92B-2E97-45D1-88FF-B0D186B8DEDD}"
            Case SYSTEM_FOLDERS.Fonts
                FolderID = "{FD228CB7-AE11-4AE3-864C-16F3910AB8FE}"
            Case SYSTEM_FOLDERS.Desktop
                FolderID = "{B4BFCC3A-DB2C-424C-B029-7FE99A87C641}"
            Case SYSTEM_FOLDERS.Startup
                FolderID = "{B97D20BB-F46A-4C97-BA10-5E3608430854}"
            Case SYSTEM_FOLDERS.Programs
                FolderID = "{A77F5D77-2E2B-44C3-A6A2-ABA601054A51}"
            Case SYSTEM_FOLDERS.StartMenu
                FolderID = "{625B53C3-AB48-4EC1-BA1F-A1EF4146FC19}"
            Case SYSTEM_FOLDERS.Recent
                FolderID = "{AE50C081-EBD2-438A-8655-8A092E34987A}"
            Case SYSTEM_FOLDERS.SendTo
                FolderID = "{8983036C-27C0-404B-8F08-102D10DCFD74}"
            Case SYSTEM_FOLDERS.Documents
                FolderID = "{FDD39AD0-238F-46AF-ADB4-6C85480369C7}"
            Case SYSTEM_FOLDERS.Favorites
                FolderID = "{1777F761-68AD-4D8A-87BD-30B759FA33DD}"
            Case SYSTEM_FOLDERS.NetHood
                FolderID = "{C5ABBF53-E17F-4121-8900-86626FC2C973}"
            Case SYSTEM_FOLDERS.PrintHood
                FolderID = "{9274BD8D-CFD1-41C3-B35E-B13F55A758F4}"
            Case SYSTEM_FOLDERS.Templates
                FolderID = "{A63293E8-664E-48DB-A079-DF759E0509F7}"
            Case SYSTEM_FOLDERS.CommonStartup
                FolderID = "{82A5EA35-D9CD-47C5-9629-E15D2F714E6E}"
            Case SYSTEM_FOLDERS.CommonPrograms
                FolderID = "{0139D44E-6AFE-49F2-8690-3DAFCAE6FFB8}"
            Case SYSTEM_FOLDERS.CommonStartMenu
                FolderID = "{A4115719-D62E-491D-AA7C-E74B8BE3B067}"
            Case SYSTEM_FOLDERS.PublicDesktop
                FolderID = "{C4AA340D-F20F-4863-AFEF-F87EF2E6BA25}"
            Case SYSTEM_FOLDERS.ProgramData
                FolderID = "{62AB5D82-FDC1-4DC3-A9DD-070D1D495D97}"
            Case SYSTEM_FOLDERS.CommonTemplates
                FolderID = "{B94237E7-57AC-4347-9151-B08C6C32D1F7}"
            Case SYSTEM_FOLDERS.PublicDocuments
                FolderID = "{ED4824AF-DCE4-45A8-81E2-FC7965083634}"
            Case SYSTEM_FOLDERS.RoamingAppData
                FolderID = "{3EB685DB-65F9-4CF6-A03A-E3EF65729F3D}"
            Case SYSTEM_FOLDERS.LocalAppData
                FolderID = "{F1B32785-6FBA-4FCF-9D55-7B8E7F157091}"
            Case SYSTEM_FOLDERS.LocalAppDataLow
                FolderID = "{A520A1A4-1780-4FF6-BD18-167343C5AF16}"
            Case SYSTEM_FOLDERS.InternetCache
                FolderID = "{352481E8-33BE-4251-BA85-6007CAEDCF9D}"
            Case SYSTEM_FOLDERS.Cookies
                FolderID = "{2B0F765D-C0E9-4171-908E-08A611B84FF6}"
            Case SYSTEM_FOLDERS.History
                FolderID = "{D9DC8A3B-B784-432E-A781-5A1130A75963}"
            Case SYSTEM_FOLDERS.System
                FolderID = "{1AC14E77-02E7-4E5D-B744-2EB1AE5198B7}"
            Case SYSTEM_FOLDERS.SystemX86
                FolderID = "{D65231B0-B2F1-4857-A4CE-A8E7C6EA7D27}"
            Case SYSTEM_FOLDERS.Windows
                FolderID = "{F38BF404-1D43-42F2-9305-67DE0B28FC23}"
            Case SYSTEM_FOLDERS.Profile
                FolderID = "{5E6C858F-0E22-4760-9AFE-EA3317B67173}"
            Case SYSTEM_FOLDERS.Pictures
                FolderID = "{33E28130-4E1E-4676-835A-98395C3BC3BB}"
            Case SYSTEM_FOLDERS.ProgramFilesX86
                FolderID = "{7C5A40EF-A0FB-4BFC-874A-C0F2E0B9FA8E}"
            Case SYSTEM_FOLDERS.ProgramFilesCommonX86
                FolderID = "{DE974D24-D9C6-4D3E-BF91-F4455120B917}"
            Case SYSTEM_FOLDERS.ProgramFilesX64
                FolderID = "{6D809377-6AF0-444b-8957-A3773F02200E}"
            Case SYSTEM_FOLDERS.ProgramFilesCommonX64
                FolderID = "{6365D5A7-0F0D-45e5-87F6-0DA56B6A4F7D}"
            Case SYSTEM_FOLDERS.ProgramFiles
                FolderID = "{905e63b6-c1bf-494e-b29c-65b732d3d21a}"
            Case SYSTEM_FOLDERS.ProgramFilesCommon
                FolderID = "{F7F1ED05-9F6D-47A2-AAAE-29D317C6F066}"
            Case SYSTEM_FOLDERS.AdminTools
                FolderID = "{724EF170-A42D-4FEF-9F26-B60E846FBA4F}"
            Case SYSTEM_FOLDERS.CommonAdminTools
                FolderID = "{D0384E7D-BAC3-4797-8F14-CBA229B392B5}"
            Case SYSTEM_FOLDERS.Music
                FolderID = "{4BD8D571-6D19-48D3-BE97-422220080E43}"
            Case SYSTEM_FOLDERS.Videos
                FolderID = "{18989B1D-99B5-455B-841C-AB7C74E4DDFC}"
            Case SYSTEM_FOLDERS.PublicPictures
                FolderID = "{B6EBFB86-6907-413C-9AF7-4FC2ABF07CC5}"
            Case SYSTEM_FOLDERS.PublicMusic
                FolderID = "{3214FAB5-9757-4298-BB61-92A9DEAA44FF}"
            Case SYSTEM_FOLDERS.PublicVideos
                FolderID = "{2400183A-6185-49FB-A2D8-4A392A602BA3}"
            Case SYSTEM_FOLDERS.ResourceDir
                FolderID = "{8AD10C31-2ADB-4296-A8F7-E4701232C972}"
            Case SYSTEM_FOLDERS.LocalizedResourcesDir
                FolderID = "{2A00375E-224C-49DE-B8D1-440DF7EF3DDC}"
            Case SYSTEM_FOLDERS.CommonOEMLinks
                FolderID = "{C1BAE2D0-10DF-4334-BEDD-7AA20B227A9D}"
            Case SYSTEM_FOLDERS.CDBurning
                FolderID = "{9E52AB10-F80D-49DF-ACB8-4330F5687855}"
            Case SYSTEM_FOLDERS.UserProfiles
                FolderID = "{0762D272-C50A-4BB0-A382-697DCD729B80}"
            Case SYSTEM_FOLDERS.Playlists
                FolderID = "{DE92C1C7-837F-4F69-A3BB-86E631204A23}"
            Case SYSTEM_FOLDERS.SamplePlaylists
                FolderID = "{15CA69B3-30EE-49C1-ACE1-6B5EC372AFB5}"
            Case SYSTEM_FOLDERS.SampleMusic
                FolderID = "{B250C668-F57D-4EE1-A63C-290EE7D1AA1F}"
            Case SYSTEM_FOLDERS.SamplePictures
                FolderID = "{C4900540-2379-4C75-844B-64E6FAF8716B}"
            Case SYSTEM_FOLDERS.SampleVideos
                FolderID = "{859EAD94-2E85-48AD-A71A-0969CB56A6CD}"
            Case SYSTEM_FOLDERS.PhotoAlbums
                FolderID = "{69D2CF90-FC33-4FB7-9A0C-EBB0F0FCB43C}"
            Case SYSTEM_FOLDERS.PublicFolder
                FolderID = "{DFDF76A2-C82A-4D63-906A-5644AC457385}"
            Case SYSTEM_FOLDERS.ChangeRemovePrograms
                FolderID = "{df7266ac-9274-4867-8d55-3bd661de872d}"
            Case SYSTEM_FOLDERS.AppUpdates
                FolderID = "{a305ce99-f527-492b-8b1a-7e76fa98d6e4}"
            Case SYSTEM_FOLDERS.AddNewPrograms
                FolderID = "{de61d971-5ebc-4f02-a3a9-6c82895e5c04}"
            Case SYSTEM_FOLDERS.Downloads
                FolderID = "{374DE290-123F-4565-9164-39C4925E467B}"
            Case SYSTEM_FOLDERS.PublicDownloads
                FolderID = "{3D644C9B-1FB8-4f30-9B45-F670235F79C0}"
            Case SYSTEM_FOLDERS.SavedSearches
                FolderID = "{7d1d3a04-debb-4115-95cf-2f29da2920da}"
            Case SYSTEM_FOLDERS.QuickLaunch
                FolderID = "{52a4f021-7b75-48a9-9f6b-4b87a210bc8f}"
            Case SYSTEM_FOLDERS.Contacts
                FolderID = "{56784854-C6CB-462b-8169-88E350ACB882}"
            Case SYSTEM_FOLDERS.SidebarParts
                FolderID = "{A75D362E-50FC-4fb7-AC2C-A8BEAA314493}"
            Case SYSTEM_FOLDERS.SidebarDefaultParts
                FolderID = "{7B396E54-9EC5-4300-BE0A-2482EBAE1A26}"
            Case SYSTEM_FOLDERS.TreeProperties
                FolderID = "{5b3749ad-b49f-49c1-83eb-15370fbd4882}"
            Case SYSTEM_FOLDERS.PublicGameTasks
                FolderID = "{DEBF2536-E1A8-4c59-B6A2-414586476AEA}"
            Case SYSTEM_FOLDERS.GameTasks
                FolderID = "{054FAE61-4DD8-4787-80B6-090220C4B700}"
            Case SYSTEM_FOLDERS.SavedGames
                FolderID = "{4C5C32FF-BB9D-43b0-B5B4-2D72E54EAAA4}"
            Case SYSTEM_FOLDERS.Games
                FolderID = "{CAC52C1A-B53D-4edc-92D7-6B2E8AC19434}"
            Case SYSTEM_FOLDERS.RecordedTV
                FolderID = "{bd85e001-112e-431e-983b-7b15ac09fff1}"
            Case SYSTEM_FOLDERS.SEARCH_MAPI
                FolderID = "{98ec0e18-2098-4d44-8644-66979315a281}"
            Case SYSTEM_FOLDERS.SEARCH_CSC
                FolderID = "{ee32e446-31ca-4aba-814f-a5ebd2fd6d5e}"
            Case SYSTEM_FOLDERS.Links
                FolderID = "{bfb9d5e0-c6a9-404c-b2b2-ae6db6af4968}"
            Case SYSTEM_FOLDERS.UsersFiles
                FolderID = "{f3ce0f7c-4901-4acc-8648-d5d44b04ef8f}"
            Case SYSTEM_FOLDERS.SearchHome
                FolderID = "{190337d1-b8ca-4121-a639-6d472d16972a}"
            Case SYSTEM_FOLDERS.OriginalImages
                FolderID = "{2C36C0AA-5812-4b87-BFD0-4CD0DFB19B39}"
        End Select
        Dim PathBuffer As String
        ' Flags 0 and a zero token ask for the current user's folder in its default form. The
        ' shell writes the resulting path back into PathBuffer through the ByRef string parameter.
        SHGetKnownFolderPath(New Guid(FolderID), 0, IntPtr.Zero, PathBuffer)
        Return PathBuffer

    End Function

    ''' <summary>
    ''' Win32 import. The Unicode charset marshals the returned path as a UTF-16 string, LPStruct
    ''' passes the Guid as a pointer to the structure the API expects, and the Integer result is the
    ''' call's HRESULT.
    ''' </summary>
    <DllImport("shell32.dll", CharSet:=CharSet.Unicode)>
    Private Function SHGetKnownFolderPath(<MarshalAs(UnmanagedType.LPStruct)> ByVal rfid As Guid, ByVal dwFlags As UInteger, ByVal hToken As IntPtr, ByRef pszPath As String) As Integer
    End Function

    ''' <summary>
    ''' Aggiunge a tutte le versione di Access una dir sicura da dove poter lanciare le macro.
    ''' </summary>
    ''' <param name="sPathToAdd">Path sicuro da aggiungere</param>
    Public Sub AddAllSecurePathAccess(ByVal sPathToAdd As String)

        ' The Office major version being visited and the index appended to the Location subkey
        ' name.
        Dim iAccessVers As Short
        Dim iAccessPos As Short
        Dim sAccessKey As String = ""

        ' Visits Office versions 14.0, 15.0 and 16.0 in turn. Each version has its own Trusted
        ' Locations list and is handled independently of the others.
        For iAccessVers = 14 To 16 Step 1
            ' Every version restarts its scan at Location0.
            iAccessPos = 0
            sAccessKey = "Software\Microsoft\Office\" & iAccessVers & ".0\Access\Security\Trusted Locations\Location" & iAccessPos
            ' Walks Location0, Location1 and so on while the subkey exists, and the first index
            ' with no key becomes the slot for the new entry. Scanning stops at the first gap, so
            ' entries at higher indexes beyond it are never inspected.
            Do While RegistryKeyExist(REGISTRYLOCATION.HKEY_CURRENT_USER, sAccessKey)
                ' This is a case-insensitive match on the stored Path. If this version already
                ' trusts the folder, Continue For leaves both the Do loop and the write below and
                ' moves to the next version. Example: Location0 holds another folder and Location1
                ' holds sPathToAdd, so nothing is written for that version.
                If RegistrySecurePathKeyExist(REGISTRYLOCATION.HKEY_CURRENT_USER, sAccessKey, sPathToAdd) Then
                    Continue For
                Else
                    ' Advances to the next index and rebuilds the key name. Example: Location0
                    ' exists with a different path, so the next test is Location1.
                    iAccessPos += 1
                    sAccessKey = "Software\Microsoft\Office\" & iAccessVers & ".0\Access\Security\Trusted Locations\Location" & iAccessPos
                End If
            Loop
            ' Reached only when no existing entry matched, with sAccessKey naming the first
            ' missing Location index. Example: Location0 and Location1 exist with other folders
            ' and Location2 is absent, so the folder is written as Location2. If the version has
            ' no Trusted Locations key at all, CreateSubKey builds the missing parents and the
            ' entry becomes Location0.
            AddAccessSecurePathKey(REGISTRYLOCATION.HKEY_CURRENT_USER, sAccessKey, sPathToAdd)
        Next

    End Sub

    ''' <summary>
    ''' Aggiunge una dir sicura da dove poter lanciare le macro.
    ''' </summary>
    ''' <param name="regLocation">Root base del registro dove inserire le chiavi</param>
    ''' <param name="sKeyAccessPath">Percoroso della chiave in cui scrivere</param>
    ''' <param name="sSecurePathToAdd">Path sicuro da aggiungere</param>
    ''' <param name="sKeyDescription">Descrizione personalizzata della path sicura</param>
    Private Sub AddAccessSecurePathKey(ByVal regLocation As REGISTRYLOCATION, ByVal sKeyAccessPath As String, ByVal sSecurePathToAdd As String, Optional ByVal sKeyDescription As String = "Secure Path Access")

        Dim regKey As RegistryKey
        ' Creates the key, or opens it if it already exists, under the current user hive. The key
        ' comes back writable, which the SetValue calls below need.
        regKey = CreateRegistryKey(REGISTRYLOCATION.HKEY_CURRENT_USER, sKeyAccessPath)

        ' These four values make up one trusted-location entry. Path is the folder,
        ' AllowSubfolders stored as the integer 1 extends trust to its subfolders, Description is
        ' a label, and Date records when the entry was written.
        regKey.SetValue("Path", sSecurePathToAdd)
        regKey.SetValue("AllowSubfolders", 1)
        regKey.SetValue("Description", sKeyDescription)
        ' Stored as text in day.month.year hours:minutes form, taken from the local clock.
        regKey.SetValue("Date", DateTime.Now.ToString("dd.MM.yyyy HH:mm"))
        ' Releases the registry handle this method owns; the values above were already written by
        ' SetValue.
        regKey.Close()

    End Sub

    ''' <summary>
    ''' Controlla se la chiave esiste nella location specificata
    ''' </summary>
    ''' <param name="regLocation">Locazione root base</param>
    ''' <param name="sKeyPath">Percorso della chiave da controllare sotto la sua root base</param>
    ''' <returns>Boolean</returns>
    Public Function RegistryKeyExist(ByVal regLocation As REGISTRYLOCATION, ByVal sKeyPath As String) As Boolean
        ' OpenRegistryKey returns Nothing for an absent key, so the existence check is just a null
        ' test. The key is opened read-only, and Using disposes it when it was opened and skips
        ' disposal when it is Nothing.
        Using regKey As RegistryKey = OpenRegistryKey(regLocation, sKeyPath)
            Return Not regKey Is Nothing
        End Using
    End Function

    ''' <summary>
    ''' Controlla se la sicurePath esiste già a livello di chiave nella location specificata
    ''' </summary>
    ''' <param name="regLocation">Locazione root base</param>
    ''' <param name="sKeyPath">Percorso della chiave da controllare sotto la sua root base</param>
    ''' <param name="sPathToAdd">Path da controllare</param>
    ''' <returns>Boolean</returns>
    Private Function RegistrySecurePathKeyExist(ByVal regLocation As REGISTRYLOCATION, ByVal sKeyPath As String, ByVal sPathToAdd As String) As Boolean

        ' Opens the key read-only. An absent key, or a key with no Path value, falls through to
        ' the final False.
        Using regKey As RegistryKey = OpenRegistryKey(regLocation, sKeyPath)
            If Not regKey Is Nothing Then
                If Not regKey.GetValue("Path") Is Nothing Then
                    ' Both sides are lowercased before comparing, so C:\Data and c:\data count as
                    ' the same folder. Other spelling differences, such as a trailing backslash,
                    ' do not match.
                    If regKey.GetValue("Path").ToString.ToLower.Equals(sPathToAdd.ToLower) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If
        End Using
        Return False

    End Function

    ''' <summary>
    ''' Crea una nuova chiave nella location richiesta
    ''' </summary>
    ''' <param name="regLocation">Locazione root base</param>
    ''' <param name="sKeyPath">Percorso della chiave sotto la locazione specificata</param>
    ''' <returns>RegistryKey</returns>
    Public Function CreateRegistryKey(ByVal regLocation As REGISTRYLOCATION, ByVal sKeyPath As String) As RegistryKey

        Dim regKey As RegistryKey

        ' CreateSubKey opens the key if it already exists, otherwise it creates it along with any
        ' missing parents. Either way the key is writable and still open when returned.
        Select Case regLocation
            Case REGISTRYLOCATION.HKEY_CLASSES_ROOT
                regKey = Registry.ClassesRoot.CreateSubKey(sKeyPath)
            Case REGISTRYLOCATION.HKEY_CURRENT_USER
                regKey = Registry.CurrentUser.CreateSubKey(sKeyPath)
            Case REGISTRYLOCATION.HKEY_LOCAL_MACHINE
                regKey = Registry.LocalMachine.CreateSubKey(sKeyPath)
            Case REGISTRYLOCATION.HKEY_USERS
                regKey = Registry.Users.CreateSubKey(sKeyPath)
            Case REGISTRYLOCATION.HKEY_CURRENT_CONFIG
                regKey = Registry.CurrentConfig.CreateSubKey(sKeyPath)
            ' Reachable only with a REGISTRYLOCATION value outside the declared members, such as a
            ' cast integer. In that case the user sees a modal error dialog and the method returns
            ' Nothing.
            Case Else
                MessageBox.Show("Errore la root base del registro non esiste!", "Errore apertura chiave di registro!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
        End Select

        ' Ownership of the open key passes to the caller, which must close it.
        Return regKey

    End Function

    ''' <summary>
    ''' Apre una chiave nella location richiesta
    ''' </summary>
    ''' <param name="regLocation">Locazione root base</param>
    ''' <param name="sKeyPath">Percorso della chiave sotto la locazione specificata</param>
    ''' <param name="WriteMode">Richiede l'accesso in modalitšà di scrittura? di default false</param>
    ''' <returns>RegistryKey</returns>
    Public Function OpenRegistryKey(ByVal regLocation As REGISTRYLOCATION, ByVal sKeyPath As String, Optional WriteMode As Boolean = False) As RegistryKey

        Dim regKey As RegistryKey

        ' WriteMode is passed on to OpenSubKey, and with the default False the key is read-only.
        ' OpenSubKey returns Nothing rather than throwing when the path does not exist, which
        ' RegistryKeyExist relies on.
        Select Case regLocation
            Case REGISTRYLOCATION.HKEY_CLASSES_ROOT
                regKey = Registry.ClassesRoot.OpenSubKey(sKeyPath, WriteMode)
            Case REGISTRYLOCATION.HKEY_CURRENT_USER
                regKey = Registry.CurrentUser.OpenSubKey(sKeyPath, WriteMode)
            Case REGISTRYLOCATION.HKEY_LOCAL_MACHINE
                regKey = Registry.LocalMachine.OpenSubKey(sKeyPath, WriteMode)
            Case REGISTRYLOCATION.HKEY_USERS
                regKey = Registry.Users.OpenSubKey(sKeyPath, WriteMode)
            Case REGISTRYLOCATION.HKEY_CURRENT_CONFIG
                regKey = Registry.CurrentConfig.OpenSubKey(sKeyPath, WriteMode)
            ' Same out-of-range handling as CreateRegistryKey, so RegistryKeyExist would report
            ' such a location as having no key.
            Case Else
                MessageBox.Show("Errore la root base del registro non esiste!", "Errore apertura chiave di registro!", MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
        End Select

        ' Returns the open key, or Nothing when it is absent, and the caller is responsible for
        ' closing it.
        Return regKey

    End Function

End Module
