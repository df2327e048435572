Imports System.Net
Imports System.Net.Sockets

Namespace CommunicationProtocols.SnmpManager
    ''' <summary>
    ''' SNMP v1 manager over UDP: one GetRequest or SetRequest per call, encoded in BER here.
    ''' </summary>
    Public Class Manager
        ''' <summary>
        ''' The member value is written as the version integer of each message, so Ver1 goes out as
        ''' 0.
        ''' </summary>
        Public Enum SnmpVersion As Integer
            Ver1 = 0
        End Enum

        ''' <summary>
        ''' The values are the BER tags of the types.
        ''' </summary>
        Public Enum SnmpValueType As Byte
            ''' <summary>
            ''' Exchange writes these values as the tag byte of a set value and casts the tag of a
            ''' reply's value back to this enum, so a reply with another tag gets an unnamed
            ''' ValueType and a Value left Nothing.
            ''' </summary>
            [Integer] = &H2
            OctetString = &H4
        End Enum

        ''' <summary>
        ''' The value for Set; every ValueType other than Integer is sent as an octet string, so
        ''' Value must convert with CInt for Integer and with CStr otherwise.
        ''' </summary>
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

        ''' <summary>
        ''' Exchange accepts a reply only when its PDU tag equals GetResponsePdu, for Get and Set
        ''' alike.
        ''' </summary>
        Private Const GetRequestPdu As Byte = &HA0
        Private Const GetResponsePdu As Byte = &HA2
        Private Const SetRequestPdu As Byte = &HA3
        ''' <summary>
        ''' Indexed by the error status of a reply; a status of 6 or more is reported by its number
        ''' instead.
        ''' </summary>
        Private Shared ReadOnly ErrorNames() As String = {"noError", "tooBig", "noSuchName", "badValue", "readOnly", "genErr"}
        Private Shared ReadOnly Latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)
        ''' <summary>
        ''' Advanced on every exchange, retries included, so a resend carries a new id; it is shared
        ''' by all calls on this instance.
        ''' </summary>
        Private _RequestId As Integer

        ''' <summary>
        ''' Passes Nothing as the value, so the request binds the oid to an empty NULL element.
        ''' </summary>
        Public Function [Get](ByVal version As SnmpVersion, ByVal community As String, ByVal oid As String, ByVal host As String, _
                              ByVal port As Integer, ByVal retryIfFault As Boolean, ByVal timeout As Integer) As SnmpVariable
            Return Request(GetRequestPdu, version, community, oid, Nothing, host, port, retryIfFault, timeout)
        End Function

        ''' <summary>
        ''' The variable of the reply is discarded; only a failure reaches the caller, as an
        ''' exception.
        ''' </summary>
        Public Sub [Set](ByVal version As SnmpVersion, ByVal community As String, ByVal oid As String, ByVal value As SnmpValue, _
                         ByVal host As String, ByVal port As Integer, ByVal retryIfFault As Boolean, ByVal timeout As Integer)
            Request(SetRequestPdu, version, community, oid, value, host, port, retryIfFault, timeout)
        End Sub

        ''' <summary>
        ''' Sends the request and answers the variable of the reply. An error status or no reply
        ''' within timeout ms throws; with retryIfFault the request is sent once more first.
        ''' </summary>
        Private Function Request(ByVal pduType As Byte, ByVal version As SnmpVersion, ByVal community As String, ByVal oid As String, _
                                 ByVal value As SnmpValue, ByVal host As String, ByVal port As Integer, ByVal retryIfFault As Boolean, _
                                 ByVal timeout As Integer) As SnmpVariable
            ' Any failure causes a resend, including an error status or a malformed reply, so
            ' there are at most two sends.
            Dim Retry As Boolean = retryIfFault
            Do
                Try
                    Return Exchange(pduType, version, community, oid, value, host, port, timeout)
                Catch ex As Exception
                    If Retry Then
                        Retry = False
                    Else
                        Throw
                    End If
                End Try
            Loop
        End Function

        Private Function Exchange(ByVal pduType As Byte, ByVal version As SnmpVersion, ByVal community As String, ByVal oid As String, _
                                  ByVal value As SnmpValue, ByVal host As String, ByVal port As Integer, ByVal timeout As Integer) As SnmpVariable
            _RequestId += 1
            Dim varValue() As Byte
            ' A NULL (tag 5, no contents) takes the value's place when there is nothing to write.
            If value Is Nothing Then
                varValue = Tlv(&H5, New Byte() {})
            ElseIf value.ValueType = SnmpValueType.Integer Then
                varValue = Tlv(SnmpValueType.Integer, EncodeInteger(CInt(value.Value)))
            Else
                varValue = Tlv(SnmpValueType.OctetString, Latin1.GetBytes(CStr(value.Value)))
            End If
            ' The elements are built inside out: one varbind, then the PDU with error status and
            ' index 0, then the message of version, community and PDU.
            Dim varBind() As Byte = Tlv(&H30, Tlv(&H6, EncodeOid(oid)), varValue)
            Dim pdu() As Byte = Tlv(pduType, Tlv(&H2, EncodeInteger(_RequestId)), Tlv(&H2, EncodeInteger(0)), Tlv(&H2, EncodeInteger(0)), Tlv(&H30, varBind))
            Dim message() As Byte = Tlv(&H30, Tlv(&H2, EncodeInteger(version)), Tlv(&H4, Latin1.GetBytes(community)), pdu)

            Dim reply() As Byte
            ' The client is bound to host and port, and ReceiveTimeout makes Receive raise a
            ' SocketException when nothing arrives in time; a timeout of 0 waits without limit.
            Using udp As New UdpClient(host, port)
                udp.Client.ReceiveTimeout = timeout
                udp.Send(message, message.Length)
                Dim remote As IPEndPoint = Nothing
                Try
                    reply = udp.Receive(remote)
                Catch ex As SocketException
                    Throw New Exception("no SNMP answer from " & host & ":" & port & " within " & timeout & " ms.", ex)
                End Try
            End Using

            ' Message: version, community, GetResponse(request id, error status, error index,
            ' varbind list of one (oid, value)).
            Dim pos As Integer = 0
            Dim tag As Byte
            ' Each ReadTlv answers only the contents of an element, so pos goes back to 0 before
            ' reading inside those contents.
            Dim fields() As Byte = ReadTlv(reply, pos, tag)
            pos = 0
            ReadTlv(fields, pos, tag)
            ReadTlv(fields, pos, tag)
            Dim response() As Byte = ReadTlv(fields, pos, tag)
            ' The version and community have been skipped, so tag now belongs to the third element
            ' of the message.
            If tag <> GetResponsePdu Then Throw New Exception("unexpected SNMP reply.")
            pos = 0
            ' Skips the request id and reads the error status; the error index that follows is
            ' read and dropped.
            ReadTlv(response, pos, tag)
            Dim errorStatus As Integer = DecodeInteger(ReadTlv(response, pos, tag))
            ReadTlv(response, pos, tag)
            If errorStatus <> 0 Then
                Throw New Exception("SNMP error " & If(errorStatus < ErrorNames.Length, ErrorNames(errorStatus), CStr(errorStatus)) & " for " & oid & ".")
            End If
            Dim list() As Byte = ReadTlv(response, pos, tag)
            pos = 0
            ' Only the first varbind of the list is read; after the oid is skipped, tag is left
            ' holding the tag of the value.
            Dim bind() As Byte = ReadTlv(list, pos, tag)
            pos = 0
            ReadTlv(bind, pos, tag)
            Dim content() As Byte = ReadTlv(bind, pos, tag)

            Dim result As New SnmpVariable
            ' For example, the bytes 02 01 05 give ValueType Integer and Value 5.
            result.ValueType = CType(tag, SnmpValueType)
            If tag = SnmpValueType.Integer Then
                result.Value = DecodeInteger(content)
            ElseIf tag = SnmpValueType.OctetString Then
                result.Value = Latin1.GetString(content)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Tag, length (short form below 128, else 0x81 or 0x82 and the length bytes), contents.
        ''' </summary>
        Private Shared Function Tlv(ByVal tag As Byte, ByVal ParamArray contents()() As Byte) As Byte()
            Dim body As New List(Of Byte)
            For Each part As Byte() In contents
                body.AddRange(part)
            Next
            Dim result As New List(Of Byte) From {tag}
            ' The body length picks the form: 100 bytes give 64; 200 give 81 C8; 300 give 82 01
            ' 2C.
            If body.Count < 128 Then
                result.Add(CByte(body.Count))
            ElseIf body.Count < 256 Then
                result.AddRange(New Byte() {&H81, CByte(body.Count)})
            Else
                result.AddRange(New Byte() {&H82, CByte(body.Count >> 8), CByte(body.Count And &HFF)})
            End If
            result.AddRange(body)
            Return result.ToArray()
        End Function

        ''' <summary>
        ''' Reads the element at pos, moves pos past it, and answers its contents.
        ''' </summary>
        Private Shared Function ReadTlv(ByVal data() As Byte, ByRef pos As Integer, ByRef tag As Byte) As Byte()
            tag = data(pos)
            ' The second byte is either the length or, with its top bit set, 0x80 plus the count
            ' of big-endian length bytes that follow, so 82 01 2C reads as length 300.
            Dim length As Integer = data(pos + 1)
            pos += 2
            If length > 127 Then
                Dim count As Integer = length And &H7F
                length = 0
                For a As Integer = 1 To count
                    length = (length << 8) Or data(pos)
                    pos += 1
                Next
            End If
            ' A length of 0 makes an empty array and copies nothing.
            Dim result(length - 1) As Byte
            Array.Copy(data, pos, result, 0, length)
            pos += length
            Return result
        End Function

        ''' <summary>
        ''' Two's complement, big-endian, in the fewest bytes.
        ''' </summary>
        Private Shared Function EncodeInteger(ByVal value As Integer) As Byte()
            ' BitConverter answers the bytes in machine order; the reverse makes them big-endian
            ' on a little-endian machine.
            Dim bytes As New List(Of Byte)(BitConverter.GetBytes(value))
            bytes.Reverse()
            ' A leading byte is dropped only when the next byte keeps the same sign bit: 300 gives
            ' 01 2C, 128 keeps 00 80, and -1 shrinks to FF.
            Do While bytes.Count > 1 AndAlso ((bytes(0) = 0 AndAlso bytes(1) < &H80) OrElse (bytes(0) = &HFF AndAlso bytes(1) >= &H80))
                bytes.RemoveAt(0)
            Loop
            Return bytes.ToArray()
        End Function

        Private Shared Function DecodeInteger(ByVal data() As Byte) As Integer
            ' Starting from -1 for a negative first byte sign-extends the result: FF 38 gives -1,
            ' then -200; data must not be empty.
            Dim result As Integer = If(data(0) >= &H80, -1, 0)
            For Each b As Byte In data
                result = (result << 8) Or b
            Next
            Return result
        End Function

        ''' <summary>
        ''' The first two arcs make one byte (40 x + y); each arc is written in base 128, high
        ''' groups first with the top bit set.
        ''' </summary>
        Private Shared Function EncodeOid(ByVal oid As String) As Byte()
            Dim arcs() As String = oid.Split("."c)
            Dim result As New List(Of Byte) From {CByte(40 * CInt(arcs(0)) + CInt(arcs(1)))}
            For a As Integer = 2 To arcs.Length - 1
                Dim arc As Integer = CInt(arcs(a))
                ' The low seven bits go last, without the top bit; 300 becomes 82 2C.
                Dim groups As New List(Of Byte) From {CByte(arc And &H7F)}
                arc >>= 7
                Do While arc > 0
                    groups.Insert(0, CByte((arc And &H7F) Or &H80))
                    arc >>= 7
                Loop
                result.AddRange(groups)
            Next
            Return result.ToArray()
        End Function
    End Class
End Namespace
