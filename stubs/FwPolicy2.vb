''' <summary>
''' Stand-in for the Windows Firewall's COM object HNetCfg.FwPolicy2: CreateObject finds this class
''' by its ProgId. FirewallEnabled(profile) reads "firewall PROFILE: on|off" from the host-state
''' file.
''' </summary>
<Runtime.InteropServices.ProgId("HNetCfg.FwPolicy2")>
Public Class FwPolicy2

    Public ReadOnly Property FirewallEnabled(profileType As Integer) As Boolean
        Get
            Return HostState.Entries("firewall ")(profileType.ToString) = "on"
        End Get
    End Property

End Class
