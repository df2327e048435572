Namespace CommunicationProtocols.SnmpManager
    ''' <summary>
    ''' SNMP v1 manager over UDP: one GetRequest or SetRequest per call, encoded in BER here.
    ''' </summary>
    Public Class Manager
        Public Enum SnmpVersion As Integer
            Ver1 = 0
        End Enum

        ''' <summary>
        ''' The values are the BER tags of the types.
        ''' </summary>
        Public Enum SnmpValueType As Byte
            [Integer] = &H2
            OctetString = &H4
        End Enum

        Public Class SnmpValue
            Public ValueType As SnmpValueType
            Public Value As Object

            Public Sub New(ByVal type As SnmpValueType, ByVal value As Object)
                ValueType = type
                Me.Value = value
            End Sub
        End Class

        ''' <summary>
        ''' Value is an Integer or a String, as ValueType says.
        ''' </summary>
        Public Class SnmpVariable
            Public Value As Object
            Public ValueType As SnmpValueType
        End Class

        Public Function [Get](ByVal version As SnmpVersion, ByVal community As String, ByVal oid As String, ByVal host As String, _
                              ByVal port As Integer, ByVal retryIfFault As Boolean, ByVal timeout As Integer) As SnmpVariable
            Throw New NotImplementedException
        End Function

        Public Sub [Set](ByVal version As SnmpVersion, ByVal community As String, ByVal oid As String, ByVal value As SnmpValue, _
                         ByVal host As String, ByVal port As Integer, ByVal retryIfFault As Boolean, ByVal timeout As Integer)
            Throw New NotImplementedException
        End Sub
    End Class
End Namespace
