Imports System.Net
Imports System.Net.NetworkInformation
Imports WindowsFirewallHelper
Imports System.Linq

Public Class Firewall

    ''' <summary>
    ''' Returns an array of all the firewall rules.
    ''' </summary>
    ''' 
    ''' <returns>An array of all the firewall rules.</returns>
    ''' 
    Public Function GetFirewallRules() As IFirewallRule()
        ' ToArray returns a snapshot, so later rule changes do not show up in an array already
        ' returned.
        Return (FirewallManager.Instance.Rules.ToArray())
    End Function

#Region " Add Port Rule "

    ''' <summary>
    ''' Adds a port rule.
    ''' </summary>
    ''' 
    ''' <param name="ruleName">The rule name.</param>
    ''' <param name="action">The action.</param>
    ''' <param name="direction">The direction.</param>
    ''' <param name="ipAddress">The IP Address(es) to allow or deny traffic from. (CSV)</param>
    ''' <param name="port">The port.</param>
    ''' <param name="protocol">The protocol.</param>
    ''' <param name="application">The application to pass the traffic through.</param>
    ''' <param name="description">The rule description.</param>
    ''' <param name="grouping">The rule grouping.</param>
    ''' 
    Public Sub AddPortRule(ruleName As String, _
                           action As Action, _
                           direction As Direction, _
                           ipAddress As String, _
                           port As UShort, _
                           protocol As Protocol, _
                           Optional application As String = "", _
                           Optional description As String = "", _
                           Optional grouping As String = "")

        ' Action and Direction are converted with Enum.Parse, so each member must keep a matching
        ' FirewallAction or FirewallDirection value.
        Dim _action As FirewallAction = [Enum].Parse(GetType(FirewallAction), action)
        Dim _direction As FirewallDirection = [Enum].Parse(GetType(FirewallDirection), direction)
        ' Protocol members are IP protocol numbers (TCP 6, UDP 17), so the byte goes straight into
        ' FirewallProtocol.
        Dim _protocol As Byte = protocol
        ' An empty or malformed address list makes IPAddress.Parse throw here, before any existing
        ' rule with this name is touched.
        Dim _ipAddresses() = (From ip In ipAddress.Split(",") _
                             Select New Addresses.SingleIP(System.Net.IPAddress.Parse(ip))).ToArray

        Dim _rule As IFirewallRule = FirewallManager.Instance.CreatePortRule(ruleName, _action, port)
        If Not String.IsNullOrEmpty(application) Then _rule.ApplicationName = application
        _rule.Direction = _direction
        _rule.Protocol = New FirewallProtocol(_protocol)
        _rule.RemoteAddresses = _ipAddresses
        _rule.Name = ruleName
        ' Description, grouping and enabling are only set when the library returns a
        ' FirewallWASRule; otherwise those arguments have no effect.
        If TypeOf _rule Is FirewallRules.FirewallWASRule Then
            Dim wasRule = CType(_rule, FirewallRules.FirewallWASRule)
            Dim networkAdapters = NetworkInterface.GetAllNetworkInterfaces()
            wasRule.Description = description
            wasRule.Grouping = grouping
            wasRule.IsEnable = True
        End If

        ' if exists - delete
        For Each fi As IFirewallRule In FirewallManager.Instance.Rules.Where(Function(s) s.Name = ruleName)
            FirewallManager.Instance.Rules.Remove(fi)
        Next

        ' Adding only after the same-named rules are removed means the name is replaced rather
        ' than duplicated.
        FirewallManager.Instance.Rules.Add(_rule)

    End Sub

#End Region

#Region " Add Application Rule "

    ''' <summary>
    ''' Adds an application rule.
    ''' </summary>
    ''' 
    ''' <param name="ruleName">The rule name.</param>
    ''' <param name="action">The action.</param>
    ''' <param name="ipAddress">The IP Address(es) to allow or deny traffic from. (CSV)</param>
    ''' <param name="portType">The port type to target.</param>
    ''' <param name="serviceName">The service to target.</param>
    ''' <param name="application">The application to pass the traffic through.</param>
    ''' <param name="description">The rule description.</param>
    ''' <param name="grouping">The rule grouping.</param>
    ''' 
    Public Sub AddApplicationRule(ruleName As String, _
                                  action As Action, _
                                  ipAddress As String, _
                                  portType As PortType, _
                                  serviceName As String, _
                                  application As String, _
                                   Optional description As String = "", _
                                  Optional grouping As String = "")

        Dim _action As FirewallAction = [Enum].Parse(GetType(FirewallAction), action)
        ' Addresses are parsed before the rule is built, so bad input throws with the firewall
        ' unchanged.
        Dim _ipAddresses() = (From ip In ipAddress.Split(",") _
                             Select New Addresses.SingleIP(System.Net.IPAddress.Parse(ip))).ToArray
        Dim _portType As FirewallPortType = [Enum].Parse(GetType(FirewallPortType), portType)

        Dim _rule As IFirewallRule = FirewallManager.Instance.CreateApplicationRule(ruleName, _action, application)

        If Not String.IsNullOrEmpty(application) Then _rule.ApplicationName = application
        ' Application rules are always inbound TCP, whatever the caller wants, because there is no
        ' direction or protocol parameter.
        _rule.Direction = FirewallDirection.Inbound
        _rule.Protocol = New FirewallProtocol(CByte(6)) 'TCP
        _rule.RemoteAddresses = _ipAddresses
        _rule.Name = ruleName
        _rule.LocalPortType = _portType
        _rule.ServiceName = serviceName
        If TypeOf _rule Is FirewallRules.FirewallWASRule Then
            Dim wasRule = CType(_rule, FirewallRules.FirewallWASRule)
            Dim networkAdapters = NetworkInterface.GetAllNetworkInterfaces()
            wasRule.Description = description
            wasRule.Grouping = grouping
            ' Integer.MaxValue (0x7FFFFFFF) sets every profile flag bit, so the rule applies in
            ' every firewall profile.
            wasRule.Profiles = CType(Integer.MaxValue, FirewallProfiles)
            wasRule.IsEnable = True
        End If

        ' if exists - delete
        For Each fi As IFirewallRule In FirewallManager.Instance.Rules.Where(Function(s) s.Name = ruleName)
            FirewallManager.Instance.Rules.Remove(fi)
        Next

        ' Adding only after the same-named rules are removed means the name is replaced rather
        ' than duplicated.
        FirewallManager.Instance.Rules.Add(_rule)
    End Sub

#End Region

#Region " Enums "

    ''' <summary>
    ''' The various actions for the rules.
    ''' </summary>
    ''' 
    Public Enum Action
        Deny = 0
        Allow = 1
    End Enum

    ''' <summary>
    ''' The directions for the rules.
    ''' </summary>
    ''' 
    Public Enum Direction
        Inbound = 1
        Outbound = 2
    End Enum

    ''' <summary>
    ''' The profiles for the rules.
    ''' </summary>
    ''' 
    Public Enum Profiles
        [Domain] = 0
        Standard = 1
        Current = 2
    End Enum

    ''' <summary>
    ''' The protocols to filter. (TCP, UDP)
    ''' </summary>
    ''' 
    Public Enum Protocol
        ''' <summary>
        ''' These values are the IP protocol numbers and are passed on unchanged as the rule's
        ''' protocol.
        ''' </summary>
        [Tcp] = 6
        [Udp] = 17
    End Enum

    ''' <summary>
    ''' The port typw for the rules.
    ''' </summary>
    ''' 
    Public Enum PortType
        RPCDynamicPorts = 2
        RPCEndpointMapper = 3
    End Enum

#End Region

End Class
