Imports System.Net.Sockets
Imports MyClasses.CommunicationProtocols
Imports MyClasses.CommunicationProtocols.FtpClient
Imports MyClasses.CommunicationProtocols.SnmpManager
Imports System.Net



Partial Public Class Mainframe
    Partial Public Class Compatibility
        ''' <summary>
        ''' Each of these four fields is set only in the constructor, so every property below
        ''' returns the same instance for as long as this object lives.
        ''' </summary>
        Private _Telnet As TelnetSessionCollection
        Private _FTP As FtpSessionCollection
        Private _SNMP As SnmpInterface
        Private _Users As UserCollection

        ''' <summary>
        ''' The property is read-only, so callers share the one collection built in New and cannot
        ''' replace it.
        ''' </summary>
        Public ReadOnly Property Telnet() As TelnetSessionCollection
            Get
                Return _Telnet
            End Get
        End Property

        Public ReadOnly Property FTP() As FtpSessionCollection
            Get
                Return _FTP
            End Get
        End Property

        Public ReadOnly Property SNMP() As SnmpInterface
            Get
                Return _SNMP
            End Get
        End Property

        Public ReadOnly Property Users() As UserCollection
            Get
                Return _Users
            End Get
        End Property

        ''' <summary>
        ''' The Telnet and FTP sessions copy the IP address once here, while SnmpInterface reads it
        ''' on every call. Users here is the passwd-based collection, not Mainframe.Users.
        ''' </summary>
        Protected Friend Sub New(ByVal parent As Mainframe)
            ' Both session collections get the value parent.IpAddress holds at this moment.
            _Telnet = New TelnetSessionCollection(parent.IpAddress)
            _FTP = New FtpSessionCollection(parent.IpAddress)
            _SNMP = New SnmpInterface(parent)
            ' If any of these constructors throws, New fails and no Compatibility object reaches
            ' the caller.
            _Users = New UserCollection(parent)
        End Sub


    End Class
End Class
