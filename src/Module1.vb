' Audits a Windows machine against a fixed list of hardening settings and writes the results to an
' HTML report under %windir%\temp. Main first fills one TWPolicy per registry-based check and
' evaluates each through IsPolicyArmed, which picks a plain read, a scan across subkeys or the
' binary SAM check. It then resolves lists of public host names to see whether they are redirected
' to loopback, and runs cmd, WMI, ADSI and COM queries for accounts, password rules, firewall,
' UAC, terminal services and audit policy. Every result lands in a module-level field, and
' WriteFindings reads those fields into the report, so all checks must finish before it runs.
Imports System.IO
Imports Microsoft.Win32
Imports System.Net
Imports System.Management

Module Module1
    ''' <summary>
    ''' Set from the command line in Main and read throughout. It selects per-user checks under
    ''' HKEY_USERS instead of HKEY_CURRENT_USER, enables the SAM and audit-policy checks, and
    ''' switches the report ending from closeLogFile to the hidden data block.
    ''' </summary>
    Dim RunningAsSystemAccount As Boolean = False
    ''' <summary>
    ''' Cached by IsPolicyArmed on the first per-user check in remote mode, so the HKEY_USERS
    ''' enumeration runs at most once while it stays non-Nothing.
    ''' </summary>
    Dim SampleUserSid As String = Nothing
    ''' <summary>
    ''' Written into the hidden block as the "ACID:" value; it stays "0" unless GetLtId returns a
    ''' non-Nothing ID.
    ''' </summary>
    Dim MyComputerId As String = "0"
    ''' <summary>
    ''' Set only inside isServerOSLookup, which getGuestName calls only when no guest account is
    ''' found under the machine's own domain. When set, the two administrator rows and the dump keys
    ''' 2 and 4 are left out.
    ''' </summary>
    Dim IsDC As Boolean = False

    ''' <summary>
    ''' Result flags filled by Main and read by WriteFindings and ResultsToDataDump. Each starts
    ''' False, so a check that is skipped or fails reports as not met.
    ''' </summary>
    Dim AdminAccountIsRenamed As Boolean = False
    Dim AdminAccountIsDisabled As Boolean = False
    Dim GuestAccountIsDisabled As Boolean = False
    Dim MicrosoftAccountsAreLocked As Boolean = False
    Dim LocalMaxPassAge As Boolean = False
    Dim LocalMinPassLength As Boolean = False
    Dim LocalPasswordComplex As Boolean = False
    Dim ScreenSaverIsEnabled As Boolean = False

    Dim AdminToolRegeditIsBlocked As Boolean = False
    Dim AdminToolRunIsBlocked As Boolean = False
    Dim AdminToolCMDisBlocked As Boolean = False
    Dim AdminToolPwrShlIsBlocked As Boolean = False
    Dim AdminToolMMCisBlocked As Boolean = False
    Dim AdminToolRunAsAdminIsBlocked As Boolean = False
    Dim AdminToolTaskMgrIsBlocked As Boolean = False
    Dim AdminToolCtrlPanelIsBlocked As Boolean = False

    Dim UacSettingsAreAppropriate As Boolean = False
    Dim SetupInstallIsBlocked As Boolean = False
    Dim MsiFilesAreBlocked As Boolean = False
    Dim Win10KeyloggerRemoved As Boolean = False
    Dim LogonMessageEnabled As Boolean = False
    Dim SmartScreenEnforced As Boolean = False
    Dim UPnPisDisabled As Boolean = False
    Dim AutoRunIsDisabled As Boolean = False
    Dim AppDataExeProhibited As Boolean = False

    Dim TerminalServerBlocked As Boolean = False

    Dim OpticalDevicesAreRestricted As Boolean = False
    Dim UsbDevicesAreRestricted As Boolean = False
    ''' <summary>
    ''' Tri-state: True when every host in the group resolves to loopback, False when none does, and
    ''' Nothing when the results are mixed.
    ''' </summary>
    Dim CloudProvidersAreBlocked As Boolean? = Nothing

    Dim WebMailProvidersAreBlocked As Boolean? = Nothing
    Dim SocialMediaProvidersAreBlocked As Boolean? = Nothing
    Dim WindowsStoreIsBlocked As Boolean = False
    Dim AppleAppStoreIsBlocked As Boolean = False
    Dim GooglePlayStoreIsBlocked As Boolean = False
    Dim OfficeMacrosAreRestricted As Boolean = False
    Dim OleOfficeDocsProhibited As Boolean = False

    Dim FirewallIsOn As Boolean = False
    Dim LmHashIsDisabled As Boolean = False
    Dim NTLMv1isDisabled As Boolean = False
    Dim NetBiosIsDisabled As Boolean = False
    Dim IPv6isDisabled As Boolean = False
    Dim IGMPisDisabled As Boolean = False
    Dim SMBv1isDisabled As Boolean = False

    Dim LogonAuditingEnabled As Boolean = False
    Dim SecurityLogsEnhanced As Boolean = False

    ''' <summary>
    ''' One policy object per registry-based check. Main fills them before evaluating them, and
    ''' WriteFindings reuses their Name as the report label.
    ''' </summary>
    Dim MSAccountsCheck As New TWPolicy
    Dim ScreenSaveCheck As New TWPolicy
    Dim RegEditBlockCheck As New TWPolicy
    Dim WinRunBlockCheck As New TWPolicy
    Dim CmdBlockCheck As New TWPolicy
    Dim MMCBlockCheck As New TWPolicy
    Dim PowerShellBlockCheck As New TWPolicy
    Dim RunAsAdminBlockCheck As New TWPolicy
    Dim TaskMgrBlockCheck As New TWPolicy
    Dim ControlPanelBlockCheck As New TWPolicy
    Dim MsiFilesBlockCheck As New TWPolicy
    Dim LogonMessageCheck As New TWPolicy
    Dim SmartScreenCheck As New TWPolicy
    Dim UPnPCheck As New TWPolicy
    Dim AutoRunsCheck As New TWPolicy
    Dim AppDataExeCheck As New TWPolicy
    Dim OpticalRestrictionCheck As New TWPolicy
    Dim UsbRestrictionCheck As New TWPolicy
    Dim WindowsStoreCheck As New TWPolicy
    Dim OfficeMacroCheck As New TWPolicy
    Dim OleOfficeDocCheck As New TWPolicy
    Dim LocalLmHashCheck As New TWPolicy
    Dim NtlmV1Check As New TWPolicy
    Dim NetBiosCheck As New TWPolicy
    Dim IpV6Check As New TWPolicy
    Dim IgmpCheck As New TWPolicy
    Dim SmbV1Check As New TWPolicy
    Dim KeyLoggerCheck As New TWPolicy
    Dim ComplexPasswordsForcedCheck As New TWPolicy

    ''' <summary>
    ''' The only argument test is whether any argument contains "remote", compared in lower case, so
    ''' "/Remote" or "remote=1" both select remote mode. Per-user registry checks have to be mapped
    ''' to a sample user's hive there, because HKEY_CURRENT_USER belongs to the running account.
    ''' </summary>
    Sub Main(ByVal args() As String)
        Try
            ' Arguments are not otherwise parsed, and with no arguments the run stays local,
            ' opening the report when it is done.
            For Each arg As String In args
                If arg.ToLower.Contains("remote") Then
                    RunningAsSystemAccount = True
                End If
            Next

            ' In remote mode this is the system account's own AppData, which is also what a
            ' rule written as "%AppData%\*.exe" reads back as there.
            Dim myAppData As String = Environment.ExpandEnvironmentVariables("%appdata%")

            'Build reg fixes
            MSAccountsCheck.Name = "Block Microsoft Accounts"
            ' Each check names a key path, a value name and the exact text that counts as set.
            ' PolicyUserReg selects the user hive instead of HKEY_LOCAL_MACHINE, and the hive root
            ' is added later by lookupLocalRegistryFromPath or IterateThruRegistryOnPath.
            MSAccountsCheck.PolicyReg = "SOFTWARE\Microsoft\Windows\CurrentVersion\Policies\System"
            MSAccountsCheck.PolicyRegTarget = "NoConnectedUser"
            MSAccountsCheck.EnabledValue = "3"

            ScreenSaveCheck.Name = "Enable Password Protected Screen Saver"
            ScreenSaveCheck.PolicyReg = "SOFTWARE\Policies\Microsoft\Windows\Control Panel\Desktop"
            ScreenSaveCheck.PolicyRegTarget = "ScreenSaveActive"
            ScreenSaveCheck.EnabledValue = "1"
            ' Per-user: locally it is read from HKEY_CURRENT_USER, and in remote mode
            ' IsPolicyArmed prefixes the sample user's SID so the key is read under HKEY_USERS.
            ScreenSaveCheck.PolicyUserReg = True

            RegEditBlockCheck.Name = "Restrict Administrator Tools - Regedit"
            RegEditBlockCheck.PolicyReg = "SOFTWARE\Microsoft\Windows\CurrentVersion\Policies\System"
            RegEditBlockCheck.PolicyRegTarget = "DisableRegistryTools"
            RegEditBlockCheck.EnabledValue = "1"
            RegEditBlockCheck.PolicyUserReg = True

            WinRunBlockCheck.Name = "Restrict Administrator Tools - WinRun"
            WinRunBlockCheck.PolicyReg = "SOFTWARE\Microsoft\Windows\CurrentVersion\Policies\Explorer"
            WinRunBlockCheck.PolicyRegTarget = "NoRun"
            WinRunBlockCheck.EnabledValue = "1"
            WinRunBlockCheck.PolicyUserReg = True

            CmdBlockCheck.Name = "Restrict Administrator Tools - CMD"
            CmdBlockCheck.PolicyReg = "SOFTWARE\Policies\Microsoft\Windows\System"
            CmdBlockCheck.PolicyRegTarget = "DisableCMD"
            CmdBlockCheck.EnabledValue = "1"
            CmdBlockCheck.PolicyUserReg = True

            PowerShellBlockCheck.Name = "Restrict Administrator Tools - PowerShell"
            ' The path ends at the safer Paths container, whose children are individual rules.
            ' SubScan makes IsPolicyArmed read ItemData from each child subkey instead of from
            ' this key itself.
            PowerShellBlockCheck.PolicyReg = "SOFTWARE\Policies\Microsoft\Windows\safer\CodeIdentifiers\0\Paths"
            PowerShellBlockCheck.PolicyRegTarget = "ItemData"
            PowerShellBlockCheck.EnabledValue = "powershell.exe"
            PowerShellBlockCheck.PolicyUserReg = False
            PowerShellBlockCheck.SubScan = True
            ' With OnInOne a single rule whose ItemData equals the value exactly is enough to
            ' pass. For example, rules holding "cmd.exe" and "powershell.exe" pass on the second
            ' one.
            PowerShellBlockCheck.OnInOne = True

            MMCBlockCheck.Name = "Restrict Administrator Tools - MMC"
            MMCBlockCheck.PolicyReg = "SOFTWARE\Policies\Microsoft\MMC"
            MMCBlockCheck.PolicyRegTarget = "RestrictToPermittedSnapins"
            MMCBlockCheck.EnabledValue = "1"
            MMCBlockCheck.PolicyUserReg = True

            RunAsAdminBlockCheck.Name = "Restrict Administrator Tools - Run As Admin"
            RunAsAdminBlockCheck.PolicyReg = "SOFTWARE\Microsoft\Windows\CurrentVersion\policies\Explorer"
            RunAsAdminBlockCheck.PolicyRegTarget = "HideRunAsVerb"
            RunAsAdminBlockCheck.EnabledValue = "1"
            RunAsAdminBlockCheck.PolicyUserReg = True

            TaskMgrBlockCheck.Name = "Restrict Administrator Tools - Task Manager"
            TaskMgrBlockCheck.PolicyReg = "SOFTWARE\Microsoft\Windows\CurrentVersion\Policies\System"
            TaskMgrBlockCheck.PolicyRegTarget = "DisableTaskMgr"
            TaskMgrBlockCheck.EnabledValue = "1"
            TaskMgrBlockCheck.PolicyUserReg = True

            ControlPanelBlockCheck.Name = "Restrict Administrator Tools - Control Panel"
            ControlPanelBlockCheck.PolicyReg = "SOFTWARE\Microsoft\Windows\CurrentVersion\Policies\Explorer"
            ControlPanelBlockCheck.PolicyRegTarget = "NoControlPanel"
            ControlPanelBlockCheck.EnabledValue = "1"
            ControlPanelBlockCheck.PolicyUserReg = True

            MsiFilesBlockCheck.Name = "Disable Windows Installer"
            MsiFilesBlockCheck.PolicyReg = "Software\Policies\Microsoft\Windows\Installer"
            MsiFilesBlockCheck.PolicyRegTarget = "DisableMSI"
            MsiFilesBlockCheck.EnabledValue = "1"

            LogonMessageCheck.Name = "Enable Logon Message"
            LogonMessageCheck.PolicyReg = "SOFTWARE\Microsoft\Windows\CurrentVersion\Policies\System"
            LogonMessageCheck.PolicyRegTarget = "legalnoticecaption"
            ' Nothing: any caption text counts.
            LogonMessageCheck.EnabledValue = Nothing

            SmartScreenCheck.Name = "Enable SmartScreen"
            SmartScreenCheck.PolicyReg = "SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer"
            SmartScreenCheck.PolicyRegTarget = "EnableSmartScreen"
            SmartScreenCheck.EnabledValue = "1"

            UPnPCheck.Name = "Disable UPnP"
            UPnPCheck.PolicyReg = "Software\Microsoft\DirectplayNATHelp\DPNHUPnP"
            UPnPCheck.PolicyRegTarget = "UPnPMode"
            UPnPCheck.EnabledValue = "1"

            AutoRunsCheck.Name = "Disable AutoPlay"
            AutoRunsCheck.PolicyReg = "SOFTWARE\Microsoft\Windows\CurrentVersion\Policies\Explorer"
            AutoRunsCheck.PolicyRegTarget = "NoDriveTypeAutoRun"
            ' Compared as text against the DWORD read back, so only the exact value 255 passes; a
            ' value such as 145 does not.
            AutoRunsCheck.EnabledValue = "255"

            AppDataExeCheck.Name = "Disable Exe from running in %AppData%"
            AppDataExeCheck.PolicyReg = "SOFTWARE\Policies\Microsoft\Windows\safer\CodeIdentifiers\0\Paths"
            AppDataExeCheck.PolicyRegTarget = "ItemData"
            ' This is the expanded roaming AppData path plus "\*.exe", e.g.
            ' "C:\Users\name\AppData\Roaming\*.exe". A safer path rule must hold this exact text
            ' to count.
            AppDataExeCheck.EnabledValue = myAppData & "\*.exe"
            ' Set explicitly to machine scope, so the safer rules are read from HKEY_LOCAL_MACHINE
            ' in both modes and no SID prefix is ever added.
            AppDataExeCheck.PolicyUserReg = False
            AppDataExeCheck.SubScan = True
            AppDataExeCheck.OnInOne = True

            OpticalRestrictionCheck.Name = "Restrict Optical Drives"
            ' The braces hold a device class GUID that selects the storage class the Deny_Write
            ' value applies to. The USB check below differs only in that GUID.
            OpticalRestrictionCheck.PolicyReg = "SOFTWARE\Policies\Microsoft\Windows\RemovableStorageDevices\{53f56308-b6bf-11d0-94f2-00a0c91efb8b}"
            OpticalRestrictionCheck.PolicyRegTarget = "Deny_Write"
            OpticalRestrictionCheck.EnabledValue = "1"

            UsbRestrictionCheck.Name = "Restrict USB Drives"
            UsbRestrictionCheck.PolicyReg = "SOFTWARE\Policies\Microsoft\Windows\RemovableStorageDevices\{6AC27878-A6FA-4155-BA85-F98F491D4F33}"
            UsbRestrictionCheck.PolicyRegTarget = "Deny_Write"
            UsbRestrictionCheck.EnabledValue = "1"

            WindowsStoreCheck.Name = "Disable Windows Store"
            WindowsStoreCheck.PolicyReg = "Software\Policies\Microsoft\WindowsStore"
            WindowsStoreCheck.PolicyRegTarget = "RemoveWindowsStore"
            WindowsStoreCheck.EnabledValue = "1"

            OfficeMacroCheck.Name = "Disable Office Macros from Internet"
            OfficeMacroCheck.PolicyReg = "SOFTWARE\Policies\Microsoft\office\16.0\Word\security"
            OfficeMacroCheck.PolicyRegTarget = "blockcontentexecutionfrominternet"
            OfficeMacroCheck.EnabledValue = "1"
            OfficeMacroCheck.PolicyUserReg = True

            OleOfficeDocCheck.Name = "Disable OLE in Docs"
            OleOfficeDocCheck.PolicyReg = "SOFTWARE\Microsoft\office\16.0\Word\security"
            OleOfficeDocCheck.PolicyRegTarget = "PackagerPrompt"
            OleOfficeDocCheck.EnabledValue = "2"
            OleOfficeDocCheck.PolicyUserReg = True

            LocalLmHashCheck.Name = "Disable Local LM Hash Storage"
            LocalLmHashCheck.PolicyReg = "SYSTEM\CurrentControlSet\Control\Lsa"
            LocalLmHashCheck.PolicyRegTarget = "NoLMHash"
            LocalLmHashCheck.EnabledValue = "1"

            NtlmV1Check.Name = "Disable NTLM V1"
            NtlmV1Check.PolicyReg = "SYSTEM\CurrentControlSet\Control\Lsa"
            NtlmV1Check.PolicyRegTarget = "lmcompatibilitylevel"
            NtlmV1Check.EnabledValue = "5"

            NetBiosCheck.Name = "Disable NetBios"
            NetBiosCheck.PolicyReg = "SYSTEM\CurrentControlSet\Services\NetBT\Parameters\Interfaces"
            NetBiosCheck.PolicyRegTarget = "NetbiosOptions"
            NetBiosCheck.EnabledValue = "2"
            ' SubScan without OnInOne: every interface subkey must hold NetbiosOptions "2". For
            ' example, interfaces reading 2, 2 and 0 fail at the third one.
            NetBiosCheck.SubScan = True

            IpV6Check.Name = "Disable IP v6"
            IpV6Check.PolicyReg = "SYSTEM\CurrentControlSet\Services\tcpip6\Parameters"
            IpV6Check.PolicyRegTarget = "DisabledComponents"
            IpV6Check.EnabledValue = "255"

            IgmpCheck.Name = "Disable IGMP"
            IgmpCheck.PolicyReg = "SYSTEM\CurrentControlSet\Services\Tcpip\Parameters"
            IgmpCheck.PolicyRegTarget = "IGMPLevel"
            IgmpCheck.EnabledValue = "0"

            SmbV1Check.Name = "Disable SMB V1"
            SmbV1Check.PolicyReg = "SYSTEM\CurrentControlSet\Services\LanmanServer\Parameters"
            SmbV1Check.PolicyRegTarget = "SMB1"
            SmbV1Check.EnabledValue = "0"

            KeyLoggerCheck.Name = "Disable Windows 10 Keylogger"
            KeyLoggerCheck.PolicyReg = "SOFTWARE\Microsoft\Windows\CurrentVersion\Policies\DataCollection"
            KeyLoggerCheck.PolicyRegTarget = "AllowTelemetry"
            KeyLoggerCheck.EnabledValue = "0"

            ComplexPasswordsForcedCheck.Name = "Enforce Complex Local Passwords"
            ' No EnabledValue is set because IsPolicyArmed sends this check, matched by Name, to
            ' CheckComplexRegReturn, which inspects the binary value instead of comparing text.
            ComplexPasswordsForcedCheck.PolicyReg = "SAM\SAM\Domains\Account"
            ComplexPasswordsForcedCheck.PolicyRegTarget = "F"

            ' The order of these calls matters only for the per-user checks in remote mode: the
            ' first one fetches and caches SampleUserSid, and each one rewrites its own PolicyReg,
            ' so every policy object must be evaluated exactly once.
            MicrosoftAccountsAreLocked = IsPolicyArmed(MSAccountsCheck)
            ScreenSaverIsEnabled = IsPolicyArmed(ScreenSaveCheck)

            AdminToolRegeditIsBlocked = IsPolicyArmed(RegEditBlockCheck)
            AdminToolRunIsBlocked = IsPolicyArmed(WinRunBlockCheck)
            AdminToolCMDisBlocked = IsPolicyArmed(CmdBlockCheck)
            AdminToolPwrShlIsBlocked = IsPolicyArmed(PowerShellBlockCheck)
            AdminToolMMCisBlocked = IsPolicyArmed(MMCBlockCheck)
            AdminToolRunAsAdminIsBlocked = IsPolicyArmed(RunAsAdminBlockCheck)
            AdminToolTaskMgrIsBlocked = IsPolicyArmed(TaskMgrBlockCheck)
            AdminToolCtrlPanelIsBlocked = IsPolicyArmed(ControlPanelBlockCheck)

            MsiFilesAreBlocked = IsPolicyArmed(MsiFilesBlockCheck)
            LogonMessageEnabled = IsPolicyArmed(LogonMessageCheck)
            SmartScreenEnforced = IsPolicyArmed(SmartScreenCheck)
            UPnPisDisabled = IsPolicyArmed(UPnPCheck)
            AutoRunIsDisabled = IsPolicyArmed(AutoRunsCheck)
            AppDataExeProhibited = IsPolicyArmed(AppDataExeCheck)

            OpticalDevicesAreRestricted = IsPolicyArmed(OpticalRestrictionCheck)
            UsbDevicesAreRestricted = IsPolicyArmed(UsbRestrictionCheck)

            WindowsStoreIsBlocked = IsPolicyArmed(WindowsStoreCheck)
            OfficeMacrosAreRestricted = IsPolicyArmed(OfficeMacroCheck)
            OleOfficeDocsProhibited = IsPolicyArmed(OleOfficeDocCheck)

            ' The SAM key path is read only in remote mode; in a local run LocalPasswordComplex
            ' stays False and WriteFindings omits its row.
            If RunningAsSystemAccount Then LocalPasswordComplex = IsPolicyArmed(ComplexPasswordsForcedCheck)

            LmHashIsDisabled = IsPolicyArmed(LocalLmHashCheck)
            NTLMv1isDisabled = IsPolicyArmed(NtlmV1Check)
            NetBiosIsDisabled = IsPolicyArmed(NetBiosCheck)
            IPv6isDisabled = IsPolicyArmed(IpV6Check)
            IGMPisDisabled = IsPolicyArmed(IgmpCheck)
            SMBv1isDisabled = IsPolicyArmed(SmbV1Check)

            Win10KeyloggerRemoved = IsPolicyArmed(KeyLoggerCheck)

            'Now do sites
            Dim strGoogleDrive As String = "drive.google.com"
            ' The host names in each group are resolved one by one through IsSiteBlocked, which
            ' treats a name as blocked when its first address is 127.0.0.1.
            Dim strMicrosoftOneDrive As String = "onedrive.live.com"
            Dim strICloud As String = "www.icloud.com"
            Dim strIDrive As String = "www.idrive.com"
            Dim strDropbox As String = "www.dropbox.com"
            Dim strBackblaze As String = "www.backblaze.com"
            Dim strSugarsync As String = "www.sugarsync.com"
            Dim strBox As String = "www.box.com"

            ' Eight results feed this list. The two Contains tests below make a tri-state: all
            ' True gives True, all False gives False, and for example three True with five False
            ' matches neither, leaving CloudProvidersAreBlocked Nothing.
            Dim CloudProviderBlocks As New List(Of Boolean)
            CloudProviderBlocks.Add(IsSiteBlocked(strGoogleDrive))
            CloudProviderBlocks.Add(IsSiteBlocked(strMicrosoftOneDrive))
            CloudProviderBlocks.Add(IsSiteBlocked(strICloud))
            CloudProviderBlocks.Add(IsSiteBlocked(strIDrive))
            CloudProviderBlocks.Add(IsSiteBlocked(strDropbox))
            CloudProviderBlocks.Add(IsSiteBlocked(strBackblaze))
            CloudProviderBlocks.Add(IsSiteBlocked(strSugarsync))
            CloudProviderBlocks.Add(IsSiteBlocked(strBox))
            If Not CloudProviderBlocks.Contains(False) Then
                CloudProvidersAreBlocked = True
            End If

            ' Runs independently of the test above; both can never match together because the list
            ' always holds eight entries.
            If Not CloudProviderBlocks.Contains(True) Then
                CloudProvidersAreBlocked = False
            End If

            Dim strGmail As String = "mail.google.com"
            Dim strYahooMail As String = "mail.yahoo.com"
            Dim strOutlookOnline As String = "outlook.office.com"
            Dim strLiveMail As String = "login.live.com"
            Dim strAolMail As String = "mail.aol.com"
            ' Holds the same host as strLiveMail, so that host's result appears twice in the
            ' webmail list; this cannot change an all-or-none outcome.
            Dim strHotmail As String = "login.live.com"
            Dim strGoogleInboxMail As String = "inbox.google.com"
            Dim strSendMail As String = "www.sendinc.com"
            Dim strGMXmail As String = "www.gmx.com"
            Dim strProtonmail As String = "protonmail.com"
            Dim strZohomail As String = "www.zoho.com"
            Dim strLycos As String = "mail.lycos.com"
            Dim strHushmail As String = "www.hushmail.com"
            Dim strYandex As String = "mail.yandex.com"

            Dim WebmailBlocks As New List(Of Boolean)
            WebmailBlocks.Add(IsSiteBlocked(strGmail))
            WebmailBlocks.Add(IsSiteBlocked(strYahooMail))
            WebmailBlocks.Add(IsSiteBlocked(strOutlookOnline))
            WebmailBlocks.Add(IsSiteBlocked(strLiveMail))
            WebmailBlocks.Add(IsSiteBlocked(strAolMail))
            ' The cloud group's strICloud host is reused here, so it counts toward both the cloud
            ' and the webmail groups.
            WebmailBlocks.Add(IsSiteBlocked(strICloud))
            WebmailBlocks.Add(IsSiteBlocked(strHotmail))
            WebmailBlocks.Add(IsSiteBlocked(strGoogleInboxMail))
            WebmailBlocks.Add(IsSiteBlocked(strSendMail))
            WebmailBlocks.Add(IsSiteBlocked(strGMXmail))
            WebmailBlocks.Add(IsSiteBlocked(strProtonmail))
            WebmailBlocks.Add(IsSiteBlocked(strZohomail))
            WebmailBlocks.Add(IsSiteBlocked(strLycos))
            WebmailBlocks.Add(IsSiteBlocked(strHushmail))
            WebmailBlocks.Add(IsSiteBlocked(strYandex))
            ' Same tri-state rule as the cloud group, applied to fifteen results: any mix of True
            ' and False leaves the value Nothing.
            If Not WebmailBlocks.Contains(False) Then
                WebMailProvidersAreBlocked = True
            End If

            If Not WebmailBlocks.Contains(True) Then
                WebMailProvidersAreBlocked = False
            End If

            Dim strFacebook As String = "www.facebook.com"
            Dim strYouTube As String = "www.youtube.com"
            Dim strTwitter As String = "www.twitter.com"
            Dim strLinkedIn As String = "www.linkedin.com"
            Dim strPinterest As String = "www.pinterest.com"
            Dim strGooglePlus As String = "plus.google.com"
            Dim strTumblr As String = "www.tumblr.com"
            Dim strInstagram As String = "www.instagram.com"
            Dim strReddit As String = "www.reddit.com"
            Dim strVKontakte As String = "vk.com"
            Dim strFlickr As String = "www.flickr.com"
            Dim strVine As String = "www.vine.co"
            Dim strMeetup As String = "www.meetup.com"
            Dim strSnapChat As String = "www.snapchat.com"
            Dim strFourSquare As String = "www.foursquare.com"
            Dim strPeriscope As String = "www.periscope.tv"
            Dim strTinder As String = "tinder.com"
            Dim strWhatsApp As String = "www.whatsapp.com"
            Dim strYelp As String = "www.yelp.com"

            Dim SocialMediaBlocks As New List(Of Boolean)
            SocialMediaBlocks.Add(IsSiteBlocked(strFacebook))
            SocialMediaBlocks.Add(IsSiteBlocked(strYouTube))
            SocialMediaBlocks.Add(IsSiteBlocked(strTwitter))
            SocialMediaBlocks.Add(IsSiteBlocked(strLinkedIn))
            SocialMediaBlocks.Add(IsSiteBlocked(strPinterest))
            SocialMediaBlocks.Add(IsSiteBlocked(strGooglePlus))
            SocialMediaBlocks.Add(IsSiteBlocked(strTumblr))
            SocialMediaBlocks.Add(IsSiteBlocked(strInstagram))
            SocialMediaBlocks.Add(IsSiteBlocked(strReddit))
            SocialMediaBlocks.Add(IsSiteBlocked(strVKontakte))
            SocialMediaBlocks.Add(IsSiteBlocked(strFlickr))
            SocialMediaBlocks.Add(IsSiteBlocked(strVine))
            SocialMediaBlocks.Add(IsSiteBlocked(strMeetup))
            SocialMediaBlocks.Add(IsSiteBlocked(strSnapChat))
            SocialMediaBlocks.Add(IsSiteBlocked(strFourSquare))
            SocialMediaBlocks.Add(IsSiteBlocked(strPeriscope))
            SocialMediaBlocks.Add(IsSiteBlocked(strTinder))
            SocialMediaBlocks.Add(IsSiteBlocked(strWhatsApp))
            SocialMediaBlocks.Add(IsSiteBlocked(strYelp))
            ' Nineteen results; a mix leaves SocialMediaProvidersAreBlocked Nothing, as with the
            ' other two groups.
            If Not SocialMediaBlocks.Contains(False) Then
                SocialMediaProvidersAreBlocked = True
            End If

            If Not SocialMediaBlocks.Contains(True) Then
                SocialMediaProvidersAreBlocked = False
            End If

            ' These two stores are single hosts, so they produce a plain Boolean instead of a
            ' group tri-state.
            AppleAppStoreIsBlocked = IsSiteBlocked("itunes.apple.com")
            GooglePlayStoreIsBlocked = IsSiteBlocked("play.google.com")

            'Terminal Server                        -      sc query termservice | find "RUNNING"
            Dim tsCheck = ExecuteDOSCommand("sc query termservice | find ""RUNNING""")
            ' find keeps only lines holding "RUNNING", so the output is empty unless the service
            ' state line says running. A stopped or missing service therefore marks
            ' TerminalServerBlocked True.
            If Not tsCheck.ToLower.Contains("running") Then TerminalServerBlocked = True

            ' getAdminName returns "-9999" when no -500 account is found. That sentinel is not
            ' "administrator", so it counts as renamed, and UserIsEnabled returns True for it, so
            ' it counts as not disabled.
            Dim AdminName As String = getAdminName()
            If AdminName.ToLower <> "administrator" Then AdminAccountIsRenamed = True
            AdminAccountIsDisabled = Not UserIsEnabled(AdminName)

            ' getGuestName may call isServerOSLookup, which is what sets IsDC, so this line has to
            ' run before WriteFindings reads IsDC.
            GuestAccountIsDisabled = Not UserIsEnabled(getGuestName())

            ' The output is searched by its English labels. GetLineFromOutput strips the label and
            ' RemoveWhitespace drops the padding, so "Minimum password length:      8" becomes
            ' "8".
            Dim netAccounts As String = ExecuteDOSCommand("net accounts")
            Dim MinimumPasswordLength As String = RemoveWhitespace(GetLineFromOutput(netAccounts, "Minimum password length:"))
            Dim MaximumPasswordAge As String = RemoveWhitespace(GetLineFromOutput(netAccounts, "Maximum password age (days):"))

            ' The minimum length must be at least 8. For example "8" passes, while "7", or any
            ' non-numeric text, leaves the flag False.
            If MinimumPasswordLength <> Nothing AndAlso IsNumeric(MinimumPasswordLength) Then
                If CInt(MinimumPasswordLength) > 7 Then LocalMinPassLength = True
            End If

            ' The maximum age must be at most 30 days. "30" passes, "42" fails, and "Unlimited" is
            ' not numeric, so it also leaves the flag False.
            If MaximumPasswordAge <> Nothing AndAlso IsNumeric(MaximumPasswordAge) Then
                If CInt(MaximumPasswordAge) < 31 Then LocalMaxPassAge = True
            End If

            ' Passing True asks IsFirewallOn for all three profiles on rather than any one of
            ' them.
            FirewallIsOn = IsFirewallOn(True)

            'UACSettings'
            Dim CheckUacString As String = GetUacSetting()
            ' GetUacSetting concatenates three DWORDs as text, so "511" means values 5, 1 and 1,
            ' and "211" means 2, 1 and 1. A missing value collapses the string, for example to
            ' "11", and fails.
            If CheckUacString = "511" OrElse CheckUacString = "211" Then UacSettingsAreAppropriate = True

            ' Runs only in remote mode; the local report leaves out the monitoring section
            ' entirely.
            If RunningAsSystemAccount Then LogonAuditingEnabled = LogonsAreLogged()

            ' LogMessage opens the file in append mode, so any report left by an earlier run is
            ' deleted first to keep a single report in the file.
            If File.Exists(Environment.ExpandEnvironmentVariables("%windir%\temp\MelnoVia.html")) Then File.Delete(Environment.ExpandEnvironmentVariables("%windir%\temp\MelnoVia.html"))

            'Create html file for local deployment validation'
            WriteFindings()

            ' In a local run the finished file is handed to the shell through a file URL, so it
            ' opens in the default handler for .html. In remote mode only a console line is
            ' written.
            If Not RunningAsSystemAccount Then
                Dim myWinDir As String = Environment.ExpandEnvironmentVariables("%windir%")
                Process.Start("file:///" & myWinDir & "/temp/melnovia.html")
            Else
                Console.WriteLine("MelnoVia complete.")
            End If


        Catch ex As System.Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds the whole report as one string and writes it with a single LogMessage call. Rows
    ''' passed "0" with True are section headings; rows passed "1" carry a result field, so every
    ''' result field must already be set by Main.
    ''' </summary>
    Private Sub WriteFindings()
        Try
            'Start an html page results presentation
            Dim strBody As String = "<HTML>" & vbNewLine & _
            "<TITLE>BriteRen Location Report</TITLE>" & vbNewLine & _
            "<HEAD>" & vbNewLine & _
            "<BODY>" & vbNewLine & _
            "<style type=""text/css"">" & vbNewLine & _
            "<!--" & vbNewLine & _
            ".head {font-family:  Arial, Helvetica, sans-serif; font-size: 12px; font-weight: bold; color:#ffffff}" & vbNewLine & _
            ".category {font-family:  Arial, Helvetica, sans-serif; font-size: 12px; font-weight: bold;}" & vbNewLine & _
            ".rlat {font-family:  Arial, Helvetica, sans-serif; font-size: 12px; font-weight: bold; align=center}" & vbNewLine & _
            ".result {font-family:  Arial, Helvetica, sans-serif; font-size: 12px;}" & vbNewLine & _
            "a {color: '#000066'; text-decoration:none;}" & vbNewLine & _
            "a:hover {text-decoration:underline}" & vbNewLine & _
            "td {WORD-BREAK:BREAK-ALL}" & vbNewLine & _
            "body {border: 10px dashed #FFFFFF}" & vbNewLine & _
            "-->" & vbNewLine & _
            "</style>" & vbNewLine & _
            "</HEAD>" & vbNewLine & _
            "<body>" & vbNewLine & _
            vbTab & "<TABLE width=500 BORDER=0 CELLSPACING=1 CELLPADDING=2>" & vbNewLine
            'Add results
            strBody &= fWriteReportLine("0", "Local Built-In Account Management", True)
            ' Domain controllers skip both administrator rows; IsDC is false unless
            ' isServerOSLookup reported product type 2.
            If Not IsDC Then strBody &= fWriteReportLine("1", "Local Administrator Account Renamed", AdminAccountIsRenamed)
            If Not IsDC Then strBody &= fWriteReportLine("1", "Local Administrator Account Disabled", AdminAccountIsDisabled)
            strBody &= fWriteReportLine("1", "Local Guest Account Disabled", GuestAccountIsDisabled)
            strBody &= fWriteReportLine("1", MSAccountsCheck.Name, MicrosoftAccountsAreLocked)

            strBody &= fWriteReportLine("0", "Local User Account Management", True)
            strBody &= fWriteReportLine("1", "Minimum Local Password Length", LocalMinPassLength)
            strBody &= fWriteReportLine("1", "Maximum Local Password Age", LocalMaxPassAge)
            ' Matches Main, which evaluates the complex-password check only in remote mode.
            If RunningAsSystemAccount Then strBody &= fWriteReportLine("1", "Complex Local Passwords", LocalPasswordComplex)
            strBody &= fWriteReportLine("1", ScreenSaveCheck.Name, ScreenSaverIsEnabled)

            strBody &= fWriteReportLine("1", RegEditBlockCheck.Name, AdminToolRegeditIsBlocked)
            strBody &= fWriteReportLine("1", WinRunBlockCheck.Name, AdminToolRunIsBlocked)
            strBody &= fWriteReportLine("1", CmdBlockCheck.Name, AdminToolCMDisBlocked)
            strBody &= fWriteReportLine("1", PowerShellBlockCheck.Name, AdminToolPwrShlIsBlocked)
            strBody &= fWriteReportLine("1", MMCBlockCheck.Name, AdminToolMMCisBlocked)
            strBody &= fWriteReportLine("1", RunAsAdminBlockCheck.Name, AdminToolRunAsAdminIsBlocked)
            strBody &= fWriteReportLine("1", TaskMgrBlockCheck.Name, AdminToolTaskMgrIsBlocked)
            strBody &= fWriteReportLine("1", ControlPanelBlockCheck.Name, AdminToolCtrlPanelIsBlocked)

            strBody &= fWriteReportLine("1", "UAC Settings", UacSettingsAreAppropriate)
            strBody &= fWriteReportLine("1", MsiFilesBlockCheck.Name, MsiFilesAreBlocked)

            strBody &= fWriteReportLine("0", "OS Security", True)
            strBody &= fWriteReportLine("1", KeyLoggerCheck.Name, Win10KeyloggerRemoved)
            strBody &= fWriteReportLine("1", LogonMessageCheck.Name, LogonMessageEnabled)
            strBody &= fWriteReportLine("1", SmartScreenCheck.Name, SmartScreenEnforced)
            strBody &= fWriteReportLine("1", UPnPCheck.Name, UPnPisDisabled)
            strBody &= fWriteReportLine("1", AutoRunsCheck.Name, AutoRunIsDisabled)
            strBody &= fWriteReportLine("1", AppDataExeCheck.Name, AppDataExeProhibited)
            strBody &= fWriteReportLine("1", "Disable Terminal Server Services", TerminalServerBlocked)

            strBody &= fWriteReportLine("0", "Data I/O Security", True)
            strBody &= fWriteReportLine("1", OpticalRestrictionCheck.Name, OpticalDevicesAreRestricted)
            strBody &= fWriteReportLine("1", UsbRestrictionCheck.Name, UsbDevicesAreRestricted)
            ' This passes a Boolean?, so a mixed group arrives here as Nothing rather than True or
            ' False.
            strBody &= fWriteReportLine("1", "Cloud providers blocked", CloudProvidersAreBlocked)

            strBody &= fWriteReportLine("0", "Application Security", True)
            strBody &= fWriteReportLine("1", "Webmail providers blocked", WebMailProvidersAreBlocked)
            strBody &= fWriteReportLine("1", "Social Media providers blocked", SocialMediaProvidersAreBlocked)
            strBody &= fWriteReportLine("1", WindowsStoreCheck.Name, WindowsStoreIsBlocked)
            strBody &= fWriteReportLine("1", "Apple App store blocked", AppleAppStoreIsBlocked)
            strBody &= fWriteReportLine("1", "Google Play store blocked", GooglePlayStoreIsBlocked)
            strBody &= fWriteReportLine("1", OfficeMacroCheck.Name, OfficeMacrosAreRestricted)
            strBody &= fWriteReportLine("1", OleOfficeDocCheck.Name, OleOfficeDocsProhibited)

            strBody &= fWriteReportLine("0", "Protocol Security", True)
            strBody &= fWriteReportLine("1", "Firewall Enabled", FirewallIsOn)
            strBody &= fWriteReportLine("1", LocalLmHashCheck.Name, LmHashIsDisabled)
            strBody &= fWriteReportLine("1", NtlmV1Check.Name, NTLMv1isDisabled)
            strBody &= fWriteReportLine("1", NetBiosCheck.Name, NetBiosIsDisabled)
            strBody &= fWriteReportLine("1", IpV6Check.Name, IPv6isDisabled)
            strBody &= fWriteReportLine("1", IgmpCheck.Name, IGMPisDisabled)
            strBody &= fWriteReportLine("1", SmbV1Check.Name, SMBv1isDisabled)

            ' The two modes end the page differently: remote appends the monitoring rows plus
            ' ResultsToDataDump, which closes the table, body and html tags itself, while local
            ' relies on closeLogFile.
            If RunningAsSystemAccount Then
                strBody &= fWriteReportLine("0", "Security Monitoring & Logging", True)
                strBody &= fWriteReportLine("1", "Log All Logon and Logoff Events", LogonAuditingEnabled)
                strBody += ResultsToDataDump()
            Else
                strBody &= closeLogFile()
            End If

            ' Exceptions from the write are rethrown here and again by the Catch below, so they
            ' reach Main's handler instead of letting it open or announce the report.
            LogMessage(strBody)
        Catch ex As System.Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Appends a hidden, machine-readable copy of the results after the visible table as
    ''' "key:value" lines, using True/False text from ToString. A Nothing tri-state produces an
    ''' empty value, for example "23:" followed by nothing. If building fails part way, the partial
    ''' string, or Nothing, is returned.
    ''' </summary>
    Private Function ResultsToDataDump() As String
        Dim strDump As String = Nothing
        Try
            ' When GetLtId finds no agent key it returns Nothing and MyComputerId keeps its
            ' default "0".
            Dim myLtId As String = GetLtId()
            If myLtId <> Nothing Then MyComputerId = myLtId
            'dump all findings as text to file'
            strDump = "</table>" & vbNewLine & "</body>" & vbNewLine & "<policydata hidden>" & vbNewLine
            strDump += "ACID:" & MyComputerId & vbNewLine 'use MyComputerId for new Agent ID
            ' The administrator keys are omitted on domain controllers, mirroring the visible
            ' report.
            If Not IsDC Then strDump += "2:" & AdminAccountIsRenamed.ToString & vbNewLine
            If Not IsDC Then strDump += "4:" & AdminAccountIsDisabled.ToString & vbNewLine
            strDump += "5:" & LocalMinPassLength.ToString & vbNewLine
            strDump += "6:" & LocalMaxPassAge.ToString & vbNewLine
            strDump += "7:" & ScreenSaverIsEnabled.ToString & vbNewLine
            strDump += "8.1:" & AdminToolRegeditIsBlocked.ToString & vbNewLine
            strDump += "8.2:" & AdminToolRunIsBlocked.ToString & vbNewLine
            strDump += "8.3:" & AdminToolCMDisBlocked.ToString & vbNewLine
            strDump += "8.4:" & AdminToolPwrShlIsBlocked.ToString & vbNewLine
            strDump += "8.5:" & AdminToolMMCisBlocked.ToString & vbNewLine
            strDump += "8.6:" & AdminToolRunAsAdminIsBlocked.ToString & vbNewLine
            strDump += "8.7:" & AdminToolTaskMgrIsBlocked.ToString & vbNewLine
            strDump += "8.8:" & AdminToolCtrlPanelIsBlocked.ToString & vbNewLine
            strDump += "9:" & UacSettingsAreAppropriate.ToString & vbNewLine
            ' SetupInstallIsBlocked is never assigned in this module, so this key always carries
            ' its initial False.
            strDump += "10:" & SetupInstallIsBlocked.ToString & vbNewLine
            strDump += "11:" & MsiFilesAreBlocked.ToString & vbNewLine
            strDump += "12:" & Win10KeyloggerRemoved.ToString & vbNewLine
            strDump += "13:" & LogonMessageEnabled.ToString & vbNewLine
            strDump += "15:" & SmartScreenEnforced.ToString & vbNewLine
            strDump += "16:" & UPnPisDisabled.ToString & vbNewLine
            strDump += "17:" & AutoRunIsDisabled.ToString & vbNewLine
            strDump += "18:" & AppDataExeProhibited.ToString & vbNewLine
            strDump += "19:" & OpticalDevicesAreRestricted.ToString & vbNewLine
            strDump += "21:" & UsbDevicesAreRestricted.ToString & vbNewLine
            strDump += "23:" & CloudProvidersAreBlocked.ToString & vbNewLine
            strDump += "27:" & LocalPasswordComplex.ToString & vbNewLine
            strDump += "28:" & WebMailProvidersAreBlocked.ToString & vbNewLine
            strDump += "29:" & SocialMediaProvidersAreBlocked.ToString & vbNewLine
            strDump += "30:" & WindowsStoreIsBlocked.ToString & vbNewLine
            strDump += "31:" & GooglePlayStoreIsBlocked.ToString & vbNewLine
            strDump += "32:" & AppleAppStoreIsBlocked.ToString & vbNewLine
            strDump += "33:" & OfficeMacrosAreRestricted.ToString & vbNewLine
            strDump += "34:" & OleOfficeDocsProhibited.ToString & vbNewLine
            strDump += "35:" & FirewallIsOn.ToString & vbNewLine
            strDump += "37:" & LmHashIsDisabled.ToString & vbNewLine
            strDump += "39:" & NTLMv1isDisabled.ToString & vbNewLine
            strDump += "40:" & NetBiosIsDisabled.ToString & vbNewLine
            strDump += "41:" & IPv6isDisabled.ToString & vbNewLine
            strDump += "42:" & IGMPisDisabled.ToString & vbNewLine
            strDump += "43:" & SMBv1isDisabled.ToString & vbNewLine
            ' Calls LogonsAreLogged again rather than reading LogonAuditingEnabled, so auditpol
            ' runs a second time and its result could differ from the visible row.
            strDump += "44:" & LogonsAreLogged.ToString & vbNewLine
            strDump += "51:" & GuestAccountIsDisabled.ToString & vbNewLine
            strDump += "52:" & MicrosoftAccountsAreLocked.ToString & vbNewLine
            strDump += "54:" & TerminalServerBlocked.ToString & vbNewLine
            strDump += "</policydata>" & vbNewLine & "</html>"
        Catch ex As System.Exception
        End Try
        Return strDump
    End Function

    ''' <summary>
    ''' Chooses between three strategies: the binary SAM check, a scan across subkeys, or a single
    ''' value compared as text. Any exception yields False, so an unreadable key reports the check
    ''' as not met.
    ''' </summary>
    Private Function IsPolicyArmed(oPolicy As TWPolicy) As Boolean
        Dim bolIsPolicyArmed As Boolean = False
        Try
            ' Matched by display name, so renaming ComplexPasswordsForcedCheck.Name, or giving
            ' another check the same name, changes which policies take this branch.
            If oPolicy.Name = ComplexPasswordsForcedCheck.Name Then
                Return CheckComplexRegReturn(oPolicy)
            End If

            ' In remote mode HKEY_CURRENT_USER is the running account's hive, so per-user checks
            ' are redirected to a real user's hive. If no sample SID is found, the check falls
            ' back to the running account's HKEY_CURRENT_USER.
            If oPolicy.PolicyUserReg And RunningAsSystemAccount Then
                If SampleUserSid = Nothing Then SampleUserSid = GetSampleUserSid()
                If Not SampleUserSid = Nothing Then
                    ' Mutates the shared policy object, so a second call with the same object
                    ' would prefix the SID twice; Main evaluates each one only once.
                    oPolicy.PolicyReg = SampleUserSid & "\" & oPolicy.PolicyReg
                    oPolicy.LsaRun = True
                End If
            End If

            ' An absent key makes IterateThruRegistryOnPath return Nothing; the For Each over
            ' Nothing then throws, and the Catch returns False.
            If oPolicy.SubScan Then 'Subscan
                Dim subKeyStrings = IterateThruRegistryOnPath(oPolicy.PolicyReg, oPolicy.PolicyRegTarget, oPolicy.PolicyUserReg, oPolicy.LsaRun)

                ' With OnInOne the first matching subkey returns True. Without it the first
                ' non-matching subkey returns False, so the loop completes only when all match. No
                ' subkeys at all leaves the result False.
                For Each subKeyString In subKeyStrings
                    If subKeyString = oPolicy.EnabledValue Then
                        bolIsPolicyArmed = True
                    End If

                    If bolIsPolicyArmed AndAlso oPolicy.OnInOne Then
                        Return True
                    End If

                    If subKeyString <> oPolicy.EnabledValue AndAlso oPolicy.OnInOne = False Then
                        Return False
                    End If
                Next
            Else 'normal scan
                ' Values are compared as text and must equal EnabledValue exactly. For example, a
                ' DWORD of 255 reads back as "255". With no EnabledValue any non-empty value counts.
                Dim strFoundValue As String = lookupLocalRegistryFromPath(oPolicy.PolicyReg, oPolicy.PolicyRegTarget, oPolicy.PolicyUserReg, oPolicy.LsaRun)
                ' EnabledValue Nothing means any non-empty text passes, while a missing value
                ' reads back as Nothing and fails the comparison with "".
                If If(oPolicy.EnabledValue Is Nothing, strFoundValue <> "", strFoundValue = oPolicy.EnabledValue) Then bolIsPolicyArmed = True
            End If

        Catch ex As Exception
            Return False
        End Try

        Return bolIsPolicyArmed
    End Function

    ''' <summary>
    ''' Returns the first HKEY_USERS subkey that looks like a real user's hive. It skips names of
    ''' ten characters or fewer, such as ".DEFAULT" and the short S-1-5-18/19/20 service SIDs, the
    ''' "_Classes" companion hives, and the SIDs whose last part is 500 or 501. Returns Nothing when
    ''' none remains.
    ''' </summary>
    Private Function GetSampleUserSid() As String
        Try
            Dim myAllKeyStrings = Registry.Users.GetSubKeyNames
            For Each myKeyString In myAllKeyStrings
                ' For example "S-1-5-21-1-2-3-1001_Classes" ends in "_classes" once lower-cased
                ' and is skipped, while "S-1-5-21-1-2-3-1001" passes on to the RID tests.
                If myKeyString IsNot Nothing AndAlso (myKeyString.Length > 10 And Not myKeyString.Substring(myKeyString.Length - 8).ToLower = "_classes") Then
                    ' Only the RID 500 test also requires the S-1-5- prefix; the 501 test below
                    ' looks at the suffix alone.
                    If Not (Left(myKeyString, 6) = "S-1-5-" And Right(myKeyString, 4) = "-500") Then
                        If Not Right(myKeyString, 4) = "-501" Then
                            Return myKeyString
                        End If
                    End If
                End If
            Next
        Catch ex As Exception
            Return Nothing
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the SAM account domain's binary value through HKEY_LOCAL_MACHINE, which works only
    ''' when the process may open that key; any failure returns False. The result depends solely on
    ''' the byte at index 76.
    ''' </summary>
    Private Function CheckComplexRegReturn(oPolicy As TWPolicy) As Boolean
        Dim bRegIsComplex As Boolean = False
        Try

            Dim bytes As Byte() = Nothing
            ' The key path comes from the policy object, so this function serves only
            ' ComplexPasswordsForcedCheck.
            Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(oPolicy.PolicyReg)   'ComplexPasswordsForced
            If key IsNot Nothing Then
                bytes = DirectCast(key.GetValue(oPolicy.PolicyRegTarget, Nothing), Byte()) 'ComplexPasswordsForced, F
            End If

            If bytes Is Nothing Then Return False
            If bytes.Count < 76 Then Return False 'old registry reveals bytes.count of 71 on test machine

            ' Either of the two byte values 1 or &H11 at index 76 counts as complex; every other
            ' value leaves the result False.
            Select Case bytes(76)
                Case 1, &H11
                    bRegIsComplex = True
            End Select

        Catch ex As Exception
            Return False
        End Try

        Return bRegIsComplex
    End Function

    ''' <summary>
    ''' Returns the value as a string, or Nothing when the key or value is absent or the value
    ''' cannot convert. A DWORD converts to its decimal text, which is what IsPolicyArmed compares.
    ''' </summary>
    Private Function lookupLocalRegistryFromPath(strRegistryPath As String, strRegistryTarget As String, UserKeys As Boolean, LsaRun As Boolean) As String
        Dim strRegistryTargetValue As String = Nothing
        Dim oRegKey As RegistryKey = Nothing
        Try
            ' The LsaRun path already carries the SID prefix set by IsPolicyArmed, so it opens
            ' under HKEY_USERS. Its early Return still passes through the Finally block, which
            ' closes the key.
            If LsaRun Then
                oRegKey = My.Computer.Registry.Users.OpenSubKey(strRegistryPath)
                If oRegKey Is Nothing Then Return Nothing
                Return CType(oRegKey.GetValue(strRegistryTarget), String)
            End If
            If UserKeys Then
                oRegKey = My.Computer.Registry.CurrentUser.OpenSubKey(strRegistryPath)
                If oRegKey Is Nothing Then Return Nothing
            Else
                oRegKey = My.Computer.Registry.LocalMachine.OpenSubKey(strRegistryPath)
                If oRegKey Is Nothing Then Return Nothing
            End If
            ' CType on a binary value throws, so the Catch returns Nothing and the check fails
            ' rather than comparing raw bytes.
            strRegistryTargetValue = CType(oRegKey.GetValue(strRegistryTarget), String)
        Catch ex As Exception
            Return Nothing
        Finally
            ' Closing in Finally covers every exit, including the Returns inside the Try and the
            ' Catch.
            If oRegKey IsNot Nothing Then oRegKey.Close()
        End Try
        Return strRegistryTargetValue
    End Function

    ''' <summary>
    ''' Collects the target value from each direct child of the path, in the order GetSubKeyNames
    ''' returns them. Children lacking the value add Nothing to the list, and an absent parent key
    ''' returns Nothing instead of an empty array.
    ''' </summary>
    Private Function IterateThruRegistryOnPath(strRegistryPath As String, strRegistryTarget As String, UserKeys As Boolean, LsaRun As Boolean) As String()

        Dim stringlistvalues As New List(Of String)

        Try

            If LsaRun Then
                If My.Computer.Registry.Users.OpenSubKey(strRegistryPath) Is Nothing Then Return Nothing
                For Each oSubKey In My.Computer.Registry.CurrentUser.OpenSubKey(strRegistryPath).GetSubKeyNames
                    Dim RegSubKey As RegistryKey = Registry.Users.OpenSubKey(strRegistryPath & "\" & oSubKey, False)
                    stringlistvalues.Add(CType(RegSubKey.GetValue(strRegistryTarget), String))
                    RegSubKey.Close()
                    RegSubKey.Dispose()
                Next
                Return stringlistvalues.ToArray
            End If

            If UserKeys Then
                If My.Computer.Registry.CurrentUser.OpenSubKey(strRegistryPath) Is Nothing Then Return Nothing
                For Each oSubKey In My.Computer.Registry.CurrentUser.OpenSubKey(strRegistryPath).GetSubKeyNames
                    Dim RegSubKey As RegistryKey = Registry.CurrentUser.OpenSubKey(strRegistryPath & "\" & oSubKey, False)
                    stringlistvalues.Add(CType(RegSubKey.GetValue(strRegistryTarget), String))
                    RegSubKey.Close()
                    RegSubKey.Dispose()
                Next
            Else
                If My.Computer.Registry.LocalMachine.OpenSubKey(strRegistryPath) Is Nothing Then Return Nothing
                For Each osubkey In My.Computer.Registry.LocalMachine.OpenSubKey(strRegistryPath).GetSubKeyNames
                    Dim RegSubKey As RegistryKey = Registry.LocalMachine.OpenSubKey(strRegistryPath & "\" & osubkey, False)
                    stringlistvalues.Add(CType(RegSubKey.GetValue(strRegistryTarget), String))
                    RegSubKey.Close()
                    RegSubKey.Dispose()
                Next
            End If

        Catch ex As Exception
            Return Nothing
        End Try

        Return stringlistvalues.ToArray
    End Function

    ''' <summary>
    ''' A host counts as blocked only when its first resolved address is exactly 127.0.0.1. A failed
    ''' lookup returns Nothing, indexing it throws, and the result is False, so an unresolvable host
    ''' is reported as not blocked.
    ''' </summary>
    Private Function IsSiteBlocked(strSiteURL As String) As Boolean
        Dim SiteResponse As Boolean = False
        Try
            If lookupIpAddressFromName(strSiteURL)(0).ToString = "127.0.0.1" Then SiteResponse = True
        Catch ex As Exception
            Return False
        End Try
        Return SiteResponse
    End Function

    ''' <summary>
    ''' Uses the system resolver, so entries in the local hosts file are honoured; any resolution
    ''' failure returns Nothing.
    ''' </summary>
    Private Function lookupIpAddressFromName(HostName As String) As IPAddress()
        Dim GetIp As IPAddress() = Nothing
        Try
            GetIp = Dns.GetHostEntry(HostName).AddressList
        Catch ex As Exception
            Return Nothing
        End Try
        Return GetIp
    End Function

    ''' <summary>
    ''' Appends rather than overwrites, which is why Main deletes any old report first.
    ''' </summary>
    Sub LogMessage(ByVal Message As String)
        Dim sw As StreamWriter = Nothing
        Try
            ' The append flag True creates the file if it is missing. The writer is closed and
            ' cleared on success so the Finally block does not close it twice.
            sw = New StreamWriter(Environment.ExpandEnvironmentVariables("%windir%\temp\MelnoVia.html"), True)
            sw.WriteLine(Message)
            sw.Close()
            sw = Nothing
        Catch ex As Exception
            ' Passed on, so that Main neither opens nor announces a report that was not written.
            Throw

        Finally
            Try
                If sw IsNot Nothing Then sw.Close()
            Catch ex As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Finds the built-in administrator by SID suffix -500 among accounts whose Domain equals the
    ''' machine name, so the name is found even after a rename. Returns "-9999" when none matches or
    ''' the WMI query fails.
    ''' </summary>
    Private Function getAdminName() As String
        Dim AdminName As String = "-9999"
        Try
            ' The machine name is escaped for the WQL string literal by doubling backslashes and
            ' escaping single quotes.
            Dim query As String = "SELECT * FROM Win32_UserAccount where Domain = '" & Environment.MachineName.Replace("\", "\\").Replace("'", "\'") & "'"
            Dim Collection As New ManagementObjectSearcher(query)
            For Each CollectionItem In Collection.Get
                ' If several accounts matched, the last one enumerated would win, since the loop
                ' never exits early.
                If Left(CollectionItem("SID"), 6) = "S-1-5-" And Right(CollectionItem("SID"), 4) = "-500" Then
                    AdminName = CollectionItem("Name")
                End If
            Next
            Collection.Dispose()
        Catch ex As Exception
        End Try
        Return AdminName
    End Function

    ''' <summary>
    ''' Same lookup as getAdminName for the -501 guest SID. It falls back to all accounts without
    ''' the domain filter only when nothing is found and isServerOSLookup reports a non-workstation.
    ''' </summary>
    Private Function getGuestName() As String
        Dim GuestName As String = "-9999"
        Try
            Dim query As String = "SELECT * FROM Win32_UserAccount where Domain = '" & Environment.MachineName.Replace("\", "\\").Replace("'", "\'") & "'"
            Dim Collection As New ManagementObjectSearcher(query)
            For Each CollectionItem In Collection.Get
                If Left(CollectionItem("SID"), 6) = "S-1-5-" And Right(CollectionItem("SID"), 4) = "-501" Then
                    GuestName = CollectionItem("Name")
                End If
            Next
            Collection.Dispose()

            ' The And operator evaluates both sides, so isServerOSLookup runs, and may set IsDC,
            ' whenever this line is reached, even if the guest was already found.
            If GuestName = "-9999" And isServerOSLookup() Then
                Dim Checkcollection As New ManagementObjectSearcher("SELECT * FROM Win32_UserAccount")
                For Each CollectionItem In Checkcollection.Get
                    If Left(CollectionItem("SID"), 6) = "S-1-5-" And Right(CollectionItem("SID"), 4) = "-501" Then
                        GuestName = CollectionItem("Name")
                    End If
                Next
                Checkcollection.Dispose()
            End If
        Catch ex As Exception
        End Try
        Return GuestName
    End Function

    ''' <summary>
    ''' Looks the name up among local objects through the WinNT ADSI provider and reports False only
    ''' when a matching user's accountdisabled flag is set. An unknown name, the sentinel, or a
    ''' lookup failure all report enabled.
    ''' </summary>
    Private Function UserIsEnabled(strUserName As String) As Boolean

        If strUserName = "-9999" Then Return True
        Dim UserEnabled As Boolean = True
        Dim strMachine = "."
        ' The "." machine name addresses the local computer in the WinNT provider path.
        Dim oEntry As New DirectoryServices.DirectoryEntry("WinNT://" & strMachine)
        Try

            For Each oChild As DirectoryServices.DirectoryEntry In oEntry.Children
                If oChild.SchemaClassName = "User" Then
                    If oChild.Name.ToLower = strUserName.ToLower Then
                        ' Late-bound call on the native ADSI user object; any error leaves
                        ' UserEnabled True through the empty Catch.
                        If oChild.NativeObject.accountdisabled Then UserEnabled = False
                        oChild.Dispose()
                        Exit For
                    End If
                End If
            Next

        Catch ex As Exception
        End Try
        oEntry.Close()
        oEntry.Dispose()
        Return UserEnabled
    End Function

    ''' <summary>
    ''' Reads ProductType from WMI: 1 is a workstation and leaves False, 2 is a domain controller
    ''' and also sets IsDC, and 3 is a server. If the query fails the result stays True.
    ''' </summary>
    Private Function isServerOSLookup() As Boolean
        Dim bIsServerOS As Boolean = True
        Try
            Using Searcher As New ManagementObjectSearcher("SELECT * FROM Win32_OperatingSystem")
                For Each queryObj As Management.ManagementObject In Searcher.Get()
                    ' ProductType arrives as an unsigned integer, so CUInt converts it before the
                    ' Case comparison.
                    Select Case CUInt(queryObj.GetPropertyValue("ProductType"))
                        Case 1
                            bIsServerOS = False
                        Case 2
                            IsDC = True
                    End Select
                Next queryObj
            End Using
        Catch ex As Exception
        End Try
        Return bIsServerOS
    End Function

    ''' <summary>
    ''' Runs the text through cmd /C with no window and returns its standard output, falling back to
    ''' standard error. Pipes such as "| find" therefore work inside the command. Failure to start
    ''' returns Nothing.
    ''' </summary>
    Private Function ExecuteDOSCommand(strCommand As String, Optional ByVal inGerman As Boolean = False) As String
        Dim stderr As String
        Try

            Dim oProcess As Process = Process.Start(New ProcessStartInfo("cmd") With {
                .Arguments = "/C " & strCommand,
                .CreateNoWindow = True,
                .UseShellExecute = False,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True})
            ' Standard output is read to the end before standard error, so a command that writes
            ' heavily to standard error could block waiting for it to be drained.
            Dim stdout As String = oProcess.StandardOutput.ReadToEnd
            stderr = oProcess.StandardError.ReadToEnd
            oProcess.Close()
            If stdout Is Nothing Then
                Return stderr
            Else
                Return stdout
            End If

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the first line of the text that contains the label, with every occurrence of the
    ''' label removed, or Nothing when no line matches. A Nothing input makes StringReader throw,
    ''' which the Catch also turns into Nothing.
    ''' </summary>
    Private Function GetLineFromOutput(strText As String, strIndex As String) As String

        Dim strLine As String = Nothing

        Try

            Dim IndexLength As Integer = strIndex.Length

            Dim strCurrentLine As String = Nothing

            Using myReader As New StringReader(strText)

                strCurrentLine = myReader.ReadLine
                Do Until strCurrentLine Is Nothing
                    ' Lines containing "Non Sensitive Privilege Use" are skipped even when they
                    ' match the label.
                    If strCurrentLine.Contains(strIndex) AndAlso Not strCurrentLine.Contains("Non Sensitive Privilege Use") Then
                        strLine = strCurrentLine
                        Exit Do
                    End If
                    strCurrentLine = myReader.ReadLine
                Loop

            End Using

            ' Only the label is removed; the padding around the value stays, which is why callers
            ' run RemoveWhitespace afterwards.
            If Not strLine Is Nothing Then strLine = strLine.Replace(strIndex, "")

        Catch ex As Exception
            Return Nothing
        End Try

        Return strLine


    End Function

    ''' <summary>
    ''' Strips every Unicode whitespace character, so "  8 " becomes "8", and internal spaces are
    ''' dropped too.
    ''' </summary>
    Private Function RemoveWhitespace(ByVal fullString As String) As String
        Try
            Dim strNoWhiteSpace As String = Nothing
            ' Nothing and empty input both return Nothing, which the password checks treat as "no
            ' value".
            If fullString = Nothing OrElse fullString = String.Empty Then Return strNoWhiteSpace

            strNoWhiteSpace = New String(fullString.Where(Function(x) Not Char.IsWhiteSpace(x)).ToArray())
            Return strNoWhiteSpace
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the three firewall profiles through the HNetCfg.FwPolicy2 COM object using the profile
    ''' bits 1 (domain), 2 (private) and 4 (public). With desiredState True all three must be on;
    ''' with False any one suffices. A COM failure returns False.
    ''' </summary>
    Private Function IsFirewallOn(desiredState) As Boolean

        'True for on, false for off'
        Dim bCurrentState As Boolean = False
        Try
            Dim fwPolicy2 = CreateObject("HNetCfg.FwPolicy2")

            ' FirewallEnabled is a late-bound indexed property, which is why the object is held
            ' untyped.
            Dim ProfileDomain As Boolean = fwPolicy2.FirewallEnabled(1)
            Dim ProfilePrivate As Boolean = fwPolicy2.FirewallEnabled(2)
            Dim ProfilePublic As Boolean = fwPolicy2.FirewallEnabled(4)

            ' desiredState is untyped, so Main's True takes this branch; a value such as 0 would
            ' take the "any profile on" branch below.
            If desiredState Then
                If ProfileDomain And ProfilePrivate And ProfilePublic Then bCurrentState = True
            Else
                If ProfileDomain Or ProfilePrivate Or ProfilePublic Then bCurrentState = True
            End If

            fwPolicy2 = Nothing
        Catch ex As Exception
        End Try

        Return bCurrentState

    End Function

    ''' <summary>
    ''' Returns ConsentPromptBehaviorAdmin, PromptOnSecureDesktop and EnableLUA concatenated as
    ''' text, or Nothing when the key cannot be opened. Main compares the result against fixed
    ''' strings.
    ''' </summary>
    Private Function GetUacSetting() As String
        Dim strBuildCheck As String = Nothing
        Try
            Dim RegPath As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Policies\System"
            Dim ConsentPrompt As String = "ConsentPromptBehaviorAdmin"
            Dim SecNotify As String = "PromptOnSecureDesktop"
            Dim BaseReg As String = "EnableLUA"

            Dim ConsentPromptValue As String = Nothing
            Dim SecNotifyValue As String = Nothing
            Dim BaseRegValue As String = Nothing

            'Look up UAC settings'
            Dim RegSubKey As RegistryKey = Registry.LocalMachine.OpenSubKey(RegPath)
            If RegSubKey Is Nothing Then Return Nothing
            ConsentPromptValue = CStr(RegSubKey.GetValue(ConsentPrompt, Nothing))
            SecNotifyValue = CStr(RegSubKey.GetValue(SecNotify, Nothing))
            BaseRegValue = CStr(RegSubKey.GetValue(BaseReg, Nothing))
            RegSubKey.Close()
            RegSubKey.Dispose()
            ' Because the values are joined with no separator, a missing value shortens the
            ' string; for example "5" & "" & "1" gives "51".
            strBuildCheck = ConsentPromptValue & SecNotifyValue & BaseRegValue
        Catch ex As Exception
            Return Nothing
        End Try
        Return strBuildCheck
    End Function

    ''' <summary>
    ''' Queries three audit subcategories with auditpol and passes only when Logon and Other
    ''' Logon/Logoff Events show "Success and Failure" and Logoff shows at least "Success". The
    ''' labels begin with two spaces so they match the indented subcategory lines.
    ''' </summary>
    Private Function LogonsAreLogged() As Boolean
        Dim bIsLogged As Boolean = True
        Try

            'auditpol /get /subcategory:"logon"
            Dim auditpolCheckSuccessLogon = GetLineFromOutput(ExecuteDOSCommand("auditpol /get /subcategory:""logon"""), "  Logon")

            'auditpol /get /subcategory:"logoff"
            Dim auditpolCheckSuccessLogoff = GetLineFromOutput(ExecuteDOSCommand("auditpol /get /subcategory:""logoff"""), "  Logoff")

            'auditpol /get /subcategory:"Other Logon/Logoff Events"
            Dim auditpolCheckOtherLogons = GetLineFromOutput(ExecuteDOSCommand("auditpol /get /subcategory:""Other Logon/Logoff Events"""), "  Other Logon/Logoff Events")


            ' InStrRev returns 0 both when the text is missing and when the input is Nothing, so a
            ' failed command also gives False. The comparison ignores case.
            If InStrRev(auditpolCheckSuccessLogon, "Success and Failure", -1, CompareMethod.Text) = 0 Then Return False
            ' Logoff needs only "Success", which is also found inside "Success and Failure".
            If InStrRev(auditpolCheckSuccessLogoff, "Success", -1, CompareMethod.Text) = 0 Then Return False
            If InStrRev(auditpolCheckOtherLogons, "Success and Failure", -1, CompareMethod.Text) = 0 Then Return False


        Catch ex As Exception
            Return False
        End Try
        Return bIsLogged
    End Function

    ''' <summary>
    ''' Returns the agent ID from the 64-bit registry view, "0" when the ID value is missing, and
    ''' Nothing when the key is absent, since the call on a Nothing key throws into the Catch.
    ''' </summary>
    Private Function GetLtId() As String
        Dim LtId As String = Nothing

        Try
            ' The 64-bit view is opened explicitly, so the key is found even when the process runs
            ' as 32-bit and would otherwise be redirected.
            Dim baseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64)
            Dim key1 As RegistryKey = baseKey.OpenSubKey("SOFTWARE\LabTech\Service")
            LtId = CStr(key1.GetValue("ID", "0"))
            key1.Close()
            key1.Dispose()
            baseKey.Close()
            baseKey.Dispose()
        Catch ex As Exception
            Return Nothing
        End Try
        Return LtId
    End Function

End Module
