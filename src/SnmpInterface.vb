' SNMP access for the Compatibility route. Every request uses SNMP version 1, a fixed community,
' the mainframe's IP address, this port and a 1000 ms timeout, and names the variable by the OID
' built from a board node and a variable node. Get hands back the manager's SnmpVariable; Set
' sends an OCTET STRING or an INTEGER and, when Verify is set, reads the value back every 100 ms
' for up to 10 seconds, throwing if it never matches. Overloads taking a manager use that one
' instead of the manager held here.
Imports MyClasses.CommunicationProtocols


Partial Public Class Mainframe
    Partial Public Class Compatibility
        Public Class SnmpInterface
            Private snmpMgr As New SnmpManager.Manager
            Private parentMainframe As Mainframe
            ''' <summary>
            ''' Standard SNMP agent port; read on every request, so a change applies to the next
            ''' one.
            ''' </summary>
            Private _Port As UShort = 161

            Public Property Port() As UShort
                Get
                    Return _Port
                End Get
                Set(ByVal value As UShort)
                    _Port = value
                End Set
            End Property

            Public ReadOnly Property Manager() As SnmpManager.Manager
                Get
                    Return snmpMgr
                End Get
            End Property

            Friend Sub New(ByVal parentMainframe As Mainframe)
                Me.parentMainframe = parentMainframe
            End Sub

            Public Function [Get](ByVal SlotOidNode As Integer, ByVal VarOidNode As Integer, _
                                  Optional ByVal retryIfFault As Boolean = True) As SnmpManager.Manager.SnmpVariable
                ' retryIfFault goes to the manager unchanged; Set always passes True for its write
                ' and False for its read-backs.
                Return snmpMgr.[Get](SnmpManager.Manager.SnmpVersion.Ver1, "public", GetOid(SlotOidNode, VarOidNode), parentMainframe.IpAddress, _Port, retryIfFault, 1000)
            End Function

            Public Function [Get](ByVal mgr As SnmpManager.Manager, ByVal SlotOidNode As Integer, ByVal VarOidNode As Integer, _
                                  Optional ByVal retryIfFault As Boolean = True) As SnmpManager.Manager.SnmpVariable
                Return mgr.[Get](SnmpManager.Manager.SnmpVersion.Ver1, "public", GetOid(SlotOidNode, VarOidNode), parentMainframe.IpAddress, _Port, retryIfFault, 1000)
            End Function

            Public Sub [Set](ByVal SlotOidNode As Integer, ByVal VarOidNode As Integer, _
                             ByVal value As String, Optional ByVal Verify As Boolean = True)

                [Set](snmpMgr, SlotOidNode, VarOidNode, value, Verify)
            End Sub

            Public Sub [Set](ByVal mgr As SnmpManager.Manager, ByVal SlotOidNode As Integer, ByVal VarOidNode As Integer, _
                             ByVal value As String, Optional ByVal Verify As Boolean = True)

                Dim oid As String = GetOid(SlotOidNode, VarOidNode)
                mgr.[Set](SnmpManager.Manager.SnmpVersion.Ver1, "public", oid, New SnmpManager.Manager.SnmpValue(SnmpManager.Manager.SnmpValueType.OctetString, value), parentMainframe.IpAddress, _Port, True, 1000)

                ' Values are compared trimmed, so padding differences count as a match: sending "
                ' 12.50" accepts "12.50" back.
                If Verify Then
                    Dim returnedValue As SnmpManager.Manager.SnmpVariable

                    Dim verifyMaxTime As TimeSpan = TimeSpan.FromSeconds(10)
                    Dim verifyStart As DateTime = Now
                    Do
                        mdlWait.Wait(100)
                        returnedValue = mgr.[Get](SnmpManager.Manager.SnmpVersion.Ver1, "public", oid, parentMainframe.IpAddress, _Port, False, 1000)
                    Loop Until returnedValue.Value.Trim = value.Trim OrElse Now > verifyStart + verifyMaxTime
                    ' Checked once more after the loop, because the loop also ends at the
                    ' deadline.
                    If returnedValue.Value.Trim <> value.Trim Then
                        Throw New Exception("impossible to set field to new value.")
                    End If
                End If
            End Sub

            Public Sub [Set](ByVal SlotOidNode As Integer, ByVal VarOidNode As Integer, _
                             ByVal value As Integer, Optional ByVal Verify As Boolean = True)

                [Set](snmpMgr, SlotOidNode, VarOidNode, value, Verify)
            End Sub

            Public Sub [Set](ByVal mgr As SnmpManager.Manager, ByVal SlotOidNode As Integer, ByVal VarOidNode As Integer, _
                             ByVal value As Integer, Optional ByVal Verify As Boolean = True)

                Dim oid As String = GetOid(SlotOidNode, VarOidNode)
                mgr.[Set](SnmpManager.Manager.SnmpVersion.Ver1, "public", oid, New SnmpManager.Manager.SnmpValue(SnmpManager.Manager.SnmpValueType.Integer, value), parentMainframe.IpAddress, _Port, True, 1000)

                ' Same read-back as the text overload, comparing the returned value with the
                ' integer sent.
                If Verify Then
                    Dim returnedValue As SnmpManager.Manager.SnmpVariable
                    Dim verifyMaxTime As TimeSpan = TimeSpan.FromSeconds(10)
                    Dim verifyStart As DateTime = Now
                    Do
                        mdlWait.Wait(100)
                        returnedValue = mgr.[Get](SnmpManager.Manager.SnmpVersion.Ver1, "public", oid, parentMainframe.IpAddress, _Port, False, 1000)
                    Loop Until returnedValue.Value = value OrElse Now > verifyStart + verifyMaxTime
                    If returnedValue.Value <> value Then
                        Throw New Exception("impossible to set field to new value.")
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Node 2 and variable 7 give "1.3.6.1.4.1.19222.1.2.7", the same form as
            ''' MenuVariable.OID.
            ''' </summary>
            Private Function GetOid(ByVal SlotOidNode As Integer, ByVal VarOidNode As Integer) As String
                Return "1.3.6.1.4.1.19222.1." & SlotOidNode & "." & VarOidNode
            End Function

        End Class
    End Class
End Class
