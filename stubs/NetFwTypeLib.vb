' Stand-in for Interop.NetFwTypeLib.dll, the interop that Visual Studio makes on Windows from the
' Windows Firewall type library: only the types that Firewall.vb uses, each called member at its
' real vtable slot (the members before it declared too). The classes behind them are in ole32.c.

<ComImport(), Guid("F7898AF5-CAC4-4632-A2EC-DA06E5111AF2")>
Public Interface INetFwMgr
    ReadOnly Property LocalPolicy() As INetFwPolicy
End Interface

<ComImport(), Guid("D46D2478-9AC9-4008-9DC7-5563CE5536CC")>
Public Interface INetFwPolicy
    ReadOnly Property CurrentProfile() As INetFwProfile
End Interface

<ComImport(), Guid("174A0DDA-E9F9-449D-993B-21AB667CA456")>
Public Interface INetFwProfile
    ReadOnly Property Type() As Integer
    Property FirewallEnabled() As Boolean
    Property ExceptionsNotAllowed() As Boolean
    Property NotificationsDisabled() As Boolean
    Property UnicastResponsesToMulticastBroadcastDisabled() As Boolean
    ReadOnly Property RemoteAdminSettings() As Object
    ReadOnly Property IcmpSettings() As Object
    ReadOnly Property GloballyOpenPorts() As INetFwOpenPorts
    ReadOnly Property Services() As Object
    ReadOnly Property AuthorizedApplications() As INetFwAuthorizedApplications
End Interface

<ComImport(), Guid("644EFD52-CCF9-486C-97A2-39F352570B30")>
Public Interface INetFwAuthorizedApplications
    ReadOnly Property Count() As Integer
    Sub Add(ByVal app As INetFwAuthorizedApplication)
End Interface

<ComImport(), Guid("B5E64FFA-C2C5-444E-A301-FB5E00018050")>
Public Interface INetFwAuthorizedApplication
    Property Name() As String
    Property ProcessImageFileName() As String
End Interface

<ComImport(), Guid("C0E9D7FA-E07E-430A-B19A-090CE82D92E2")>
Public Interface INetFwOpenPorts
    ReadOnly Property Count() As Integer
    Sub Add(ByVal port As INetFwOpenPort)
End Interface

<ComImport(), Guid("E0483BA0-47FF-4D9C-A6D6-7741D0B195F7")>
Public Interface INetFwOpenPort
    Property Name() As String
    Property IpVersion() As Integer
    Property Protocol() As NET_FW_IP_PROTOCOL_
    Property Port() As Integer
End Interface

Public Enum NET_FW_IP_PROTOCOL_
    NET_FW_IP_PROTOCOL_TCP = 6
    NET_FW_IP_PROTOCOL_UDP = 17
End Enum
