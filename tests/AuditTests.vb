''' <summary>
''' Runs MelnoVia.exe against a throwaway AuditHost, starting from the Workstation host-state text,
''' altered by string Replace or registry values set before each Run. Each test then checks which
''' check rows the report paints Green, Yellow or LightGreen and, for remote runs, what the hidden
''' policydata block lists.
''' </summary>
Public Class AuditTests

    Private Const PoliciesSystem = "SOFTWARE\Microsoft\Windows\CurrentVersion\Policies\System"
    Private Const SaferPaths = "SOFTWARE\Policies\Microsoft\Windows\safer\CodeIdentifiers\0\Paths"
    Private Const NetBtInterfaces = "SYSTEM\CurrentControlSet\Services\NetBT\Parameters\Interfaces"
    Private Const SamAccount = "SAM\SAM\Domains\Account"

    ''' <summary>
    ''' A workstation whose host-side checks are all in force.
    ''' </summary>
    Private Const Workstation = "account Admin2: S-1-5-21-1-2-3-500 disabled
account Guest: S-1-5-21-1-2-3-501 disabled
os ProductType: 1
service termservice: STOPPED
password length: 8
password age: 30
firewall 1: on
firewall 2: on
firewall 4: on
audit Logon: Success and Failure
audit Logoff: Success
audit Other Logon/Logoff Events: Success and Failure
"

    ''' <summary>
    ''' Nothing skips ConsentPromptBehaviorAdmin but still writes PromptOnSecureDesktop and
    ''' EnableLUA as 1; with that gap the domain-controller test finds UAC Settings yellow, while
    ''' consent values 5 and 2 both leave it green.
    ''' </summary>
    Private Shared Sub SetUac(host As AuditHost, consent As Integer?)
        If consent IsNot Nothing Then host.SetValue("LocalMachine", PoliciesSystem, "ConsentPromptBehaviorAdmin", consent)
        host.SetValue("LocalMachine", PoliciesSystem, "PromptOnSecureDesktop", 1)
        host.SetValue("LocalMachine", PoliciesSystem, "EnableLUA", 1)
    End Sub

    ''' <summary>
    ''' A SAM F value of the given length whose byte 76, where it has one, is complexity.
    ''' </summary>
    Private Shared Function SamF(length As Integer, complexity As Byte) As Byte()
        ' VB sizes an array by its upper bound, so this holds exactly length zero bytes; SamF(76,
        ' 1) therefore has no byte 76 and drops the complexity value.
        Dim f(length - 1) As Byte
        If length > 76 Then f(76) = complexity
        Return f
    End Function

    <Fact>
    Public Sub LocalAuditColoursEachCheckAndReplacesTheReport()
        Using host As New AuditHost(Workstation)
            host.SetValue("CurrentUser", PoliciesSystem, "DisableRegistryTools", 1)
            host.SetValue("LocalMachine", "SYSTEM\CurrentControlSet\Control\Lsa", "NoLMHash", 1)
            host.SetValue("LocalMachine", PoliciesSystem, "legalnoticecaption", "Authorised use only")
            host.SetValue("LocalMachine", SaferPaths & "\{a}", "ItemData", "notepad.exe")
            host.SetValue("LocalMachine", SaferPaths & "\{b}", "ItemData", "powershell.exe")
            host.SetValue("LocalMachine", SaferPaths & "\{c}", "ItemData", host.AppData & "\*.exe")
            host.SetValue("LocalMachine", NetBtInterfaces & "\Tcpip_{a}", "NetbiosOptions", 2)
            host.SetValue("LocalMachine", NetBtInterfaces & "\Tcpip_{b}", "NetbiosOptions", 2)
            SetUac(host, 5)

            host.Run()

            ' Assert.Equal on the arrays demands this exact set and report order of green rows, so
            ' a new green check or a reordered section breaks the test.
            Assert.Equal({"Local Administrator Account Renamed", "Local Administrator Account Disabled", "Local Guest Account Disabled",
                          "Minimum Local Password Length", "Maximum Local Password Age", "Restrict Administrator Tools - Regedit",
                          "Restrict Administrator Tools - PowerShell", "UAC Settings", "Enable Logon Message",
                          "Disable Exe from running in %AppData%", "Disable Terminal Server Services", "Firewall Enabled",
                          "Disable Local LM Hash Storage", "Disable NetBios"}, host.Rows(AuditHost.Green))
            Assert.Contains("Cloud providers blocked", host.Rows(AuditHost.Yellow))
            Assert.Empty(host.Rows(AuditHost.LightGreen))
            ' The local run writes no policydata block; only the remote runs below end with one.
            Assert.DoesNotContain("policydata", host.Report)
            Assert.EndsWith("</html>", host.Report.TrimEnd)

            ' Password length 7, age 31, termservice RUNNING and firewall profile 4 off, with one
            ' NetBT interface at 1 and an empty caption, drop six rows from the green list below;
            ' one interface off value 2 is enough to lose Disable NetBios.
            host.State = Workstation.Replace("length: 8", "length: 7").Replace("age: 30", "age: 31").Replace("STOPPED", "RUNNING").Replace("4: on", "4: off")
            host.SetValue("LocalMachine", NetBtInterfaces & "\Tcpip_{b}", "NetbiosOptions", 1)
            host.SetValue("LocalMachine", PoliciesSystem, "legalnoticecaption", "")
            SetUac(host, 2)

            host.Run()

            ' Exactly one <HTML> tag after two runs shows the second run replaced the report
            ' rather than appending to it.
            Assert.Single(Regex.Matches(host.Report, "<HTML>"))
            Assert.Equal({"Local Administrator Account Renamed", "Local Administrator Account Disabled", "Local Guest Account Disabled",
                          "Restrict Administrator Tools - Regedit", "Restrict Administrator Tools - PowerShell", "UAC Settings",
                          "Disable Exe from running in %AppData%", "Disable Local LM Hash Storage"}, host.Rows(AuditHost.Green))
        End Using
    End Sub

    <Fact>
    Public Sub RemoteAuditReadsTheSampleUserAndEndsWithPolicyData()
        Using host As New AuditHost(Workstation)
            ' The MMC restriction exists only under the Users hive for SID ...-1001, yet its row
            ' comes out green, while the CurrentUser DisableRegistryTools set next gives no
            ' Regedit row in the remote green list.
            host.SetValue("Users", "S-1-5-21-1-2-3-1001\SOFTWARE\Policies\Microsoft\MMC", "RestrictToPermittedSnapins", 1)
            host.SetValue("CurrentUser", PoliciesSystem, "DisableRegistryTools", 1)
            host.SetValue("LocalMachine", SamAccount, "F", SamF(80, &H11))
            ' Comes back as the ACID:4711 line that opens the policydata block.
            host.SetValue("LocalMachine", "SOFTWARE\LabTech\Service", "ID", "4711")
            host.SetValue("LocalMachine", SaferPaths & "\{a}", "ItemData", host.AppData & "\*.exe")

            Assert.Equal("MelnoVia complete." & vbLf, host.Run("remote"))

            Assert.Equal({"Local Administrator Account Renamed", "Local Administrator Account Disabled", "Local Guest Account Disabled",
                          "Minimum Local Password Length", "Maximum Local Password Age", "Complex Local Passwords",
                          "Restrict Administrator Tools - MMC", "Disable Exe from running in %AppData%",
                          "Disable Terminal Server Services", "Firewall Enabled",
                          "Log All Logon and Logoff Events"}, host.Rows(AuditHost.Green))
            Assert.Contains("Security Monitoring & Logging", host.Report)
            ' The pattern pins the report's tail: table and body close, then policydata lists ACID
            ' and numbered lines ending with 54, and only whitespace may follow </html>.
            Assert.Matches("</table>\r\n</body>\r\n<policydata hidden>\r\nACID:4711\r\n2:True\r\n4:True\r\n5:True\r\n(.+\r\n)+44:True\r\n51:True\r\n52:False\r\n54:True\r\n</policydata>\r\n</html>\s*$", host.Report)
        End Using
    End Sub

    <Fact>
    Public Sub DomainControllerLeavesOutTheAdministratorAndFailsTheRemoteRules()
        ' Prefixing every account with CORP\ moves them out of this machine's domain, which
        ' HostState.Accounts fills in when a key has none; ProductType 2 and failure-only logoff
        ' auditing complete the state.
        Using host As New AuditHost(Workstation.Replace("account ", "account CORP\").Replace("ProductType: 1", "ProductType: 2").Replace("Logoff: Success", "Logoff: Failure"))
            host.SetValue("LocalMachine", SamAccount, "F", SamF(80, 2))
            SetUac(host, Nothing)

            host.Run("remote")

            Assert.DoesNotContain("Local Administrator", host.Report)
            ' No policydata line may start with 2: or 4:, so those rules are left out rather than
            ' written as False.
            Assert.DoesNotMatch("\n[24]:", host.Report)
            Assert.Contains("Local Guest Account Disabled", host.Rows(AuditHost.Green))
            ' Intersect keeps the order of the yellow rows, so this also checks that the three
            ' appear in this order.
            Assert.Equal({"Complex Local Passwords", "UAC Settings", "Log All Logon and Logoff Events"},
                         host.Rows(AuditHost.Yellow).Intersect({"Complex Local Passwords", "UAC Settings", "Log All Logon and Logoff Events"}))
            ' Without a LabTech ID the block opens with ACID:0, and 5:True follows it directly
            ' because 2 and 4 are absent.
            Assert.Contains("ACID:0" & vbCrLf & "5:True", host.Report)
        End Using
    End Sub

    <Fact>
    Public Sub SiteGroupsAreBlockedWhenTheirSitesResolveToLoopback()
        Dim socialMedia = "www.facebook.com www.youtube.com www.twitter.com www.linkedin.com www.pinterest.com plus.google.com www.tumblr.com " &
            "www.instagram.com www.reddit.com vk.com www.flickr.com www.vine.co www.meetup.com www.snapchat.com www.foursquare.com " &
            "www.periscope.tv tinder.com www.whatsapp.com www.yelp.com"
        Using host As New AuditHost(Workstation.Replace("Logon: Success and Failure", "Logon: Success"))
            ' This F value has no byte 76, and with success-only logon auditing the run is
            ' expected to report 44:False.
            host.SetValue("LocalMachine", SamAccount, "F", SamF(76, 1))

            host.Run("remote", $"127.0.0.1 localhost drive.google.com {socialMedia}" & vbLf)

            ' With only one cloud site on loopback, Cloud providers blocked is the sole LightGreen
            ' row, whereas the full social media list makes its row green.
            Assert.Equal({"Cloud providers blocked"}, host.Rows(AuditHost.LightGreen))
            Assert.Contains("Social Media providers blocked", host.Rows(AuditHost.Green))
            Assert.Contains("23:" & vbCrLf & "27:False" & vbCrLf & "28:False" & vbCrLf & "29:True", host.Report)
            Assert.Contains("44:False", host.Report)
        End Using
    End Sub

End Class
