' Gives the Compatibility route blocking Telnet calls. Connect and Write start an operation on the
' Telnet client and then pump the message loop with Application.DoEvents until AsyncComplete,
' since the client posts its results to the calling thread's message loop. A session remembers the
' credentials of its last Connect so that Write can log in again when AutoLogin is on and the
' connection has dropped. TelnetSessionCollection always holds a primary session at position 0,
' the one Mainframe uses, and can open more sessions to the same address.
Imports System.Windows.Forms
Imports MyClasses.CommunicationProtocols


Partial Public Class Mainframe
    Partial Public Class Compatibility
        Public Class TelnetSession
            Dim _IpAddress As String
            Dim WithEvents Telnet As Telnet
            ''' <summary>
            ''' Standard Telnet port; change it before Connect, where it is read.
            ''' </summary>
            Dim _Port As UShort = 23
            Dim _AutoLogin As Boolean = True
            Dim _Username As String
            Dim _Password As String

            Public Property Port() As UShort
                Get
                    Return _Port
                End Get
                Set(value As UShort)
                    _Port = value
                End Set
            End Property

            Public Property ReadBufferLength() As Integer
                Get
                    Return Telnet.ReadBufferLength()
                End Get
                Set(value As Integer)
                    Telnet.ReadBufferLength = value
                End Set
            End Property

            Public ReadOnly Property Connected() As Boolean
                Get
                    Return Telnet.Opened
                End Get
            End Property

            Public Property ReturnPromptOnResponse As Boolean
                Get
                    Return Telnet.ReturnPromptOnResponse
                End Get
                Set(value As Boolean)
                    Telnet.ReturnPromptOnResponse = value
                End Set
            End Property

            Public ReadOnly Property AsyncComplete As Boolean
                Get
                    Return Telnet.AsyncComplete
                End Get
            End Property

            Public ReadOnly Property AsyncResponse As String
                Get
                    Return Telnet.AsyncResponse
                End Get
            End Property

            Public ReadOnly Property AsyncHotResponse As String
                Get
                    Return Telnet.AsyncHotResponse
                End Get
            End Property

            Public ReadOnly Property AsyncErrorMessage As String
                Get
                    Return Telnet.AsyncError
                End Get
            End Property

            Public ReadOnly Property AvailableBytes As Integer
                Get
                    Return Telnet.AvailableBytes
                End Get
            End Property

            Public Property AutoLogin() As Boolean
                Get
                    Return _AutoLogin
                End Get
                Set(value As Boolean)
                    _AutoLogin = value
                End Set
            End Property

            Friend Sub New(ByVal ipAddress As String)
                Telnet = New Telnet
                _IpAddress = ipAddress
                ' Responses keep the final "# " prompt by default; SendSystemCommand removes it
                ' only from the text it passes to its callback.
                Telnet.ReturnPromptOnResponse = True
                Me.ReadBufferLength = 8192
            End Sub

            ''' <summary>
            ''' Credentials are stored before the attempt, so AutoLogin retries with them even after
            ''' a failed login. The async data is cleared after the error is read, and a non-empty
            ''' error becomes the exception's message.
            ''' </summary>
            Public Sub Connect(ByVal userName As String, ByVal passWord As String)
                _Username = userName
                _Password = passWord
                Telnet.OpenAsync(userName, passWord, _IpAddress, _Port)
                Do
                    Application.DoEvents()
                Loop Until Telnet.AsyncComplete
                Dim Err As String = Telnet.AsyncError
                Telnet.ClearAsyncData()
                If Err.Length <> 0 Then
                    Throw New Exception(Err)
                End If
            End Sub

            Public Sub Disconnect()
                Telnet.Close()
            End Sub

            Public Function Write(ByVal data As String, Optional timeout As Integer = 5000) As String
                ' With AutoLogin, a closed session logs in again with the last Connect's
                ' credentials before sending; character code 3 is sent without that. Before any
                ' Connect those credentials are Nothing.
                If _AutoLogin AndAlso Not Connected AndAlso data <> Chr(&H3) Then
                    Try
                        Connect(_Username, _Password)
                    Catch ex As Exception
                        Throw
                    End Try
                End If
                Telnet.WriteAsync(data, timeout)
                Do
                    Application.DoEvents()
                Loop Until Telnet.AsyncComplete
                ' The async state is not cleared here, so AsyncResponse stays readable until the
                ' next call starts.
                If Telnet.AsyncError.Length > 0 Then
                    Throw New Exception(Telnet.AsyncError)
                End If
                Return Telnet.AsyncResponse
            End Function

            ''' <summary>
            ''' Returns at once with no login check; the caller pumps messages and polls
            ''' AsyncComplete and AsyncResponse, as Mainframe.SendSystemCommand does.
            ''' </summary>
            Public Sub WriteAsync(ByVal data As String, Optional timeout As Integer = 5000)
                Telnet.WriteAsync(data, timeout)
            End Sub

            ''' <summary>
            ''' Returns text that arrived after a call ended, such as the tail of a response that
            ''' came after its timeout.
            ''' </summary>
            Public Function Read() As String
                Return Telnet.Read()
            End Function

        End Class

        Public Class TelnetSessionCollection
            Inherits CollectionBase

            Private _IpAddress As String

            Friend Sub New(ByVal IpAddress As String)
                _IpAddress = IpAddress
                ' The primary session is created unconnected; Mainframe connects it on first use.
                InnerList.Add(New TelnetSession(_IpAddress))
            End Sub

            Default Public ReadOnly Property Session(ByVal index As Integer) As TelnetSession
                Get
                    Return CType(InnerList(index), TelnetSession)
                End Get
            End Property

            Public ReadOnly Property PrimarySession() As TelnetSession
                Get
                    Return CType(InnerList(0), TelnetSession)
                End Get
            End Property

            Public Shadows ReadOnly Property Count() As Integer
                Get
                    Return InnerList.Count
                End Get
            End Property

            ''' <summary>
            ''' Reads the primary session's port and sets it on all existing sessions;
            ''' OpenNewSession copies it to new ones.
            ''' </summary>
            Public Property Port As UShort
                Get
                    Return PrimarySession.Port
                End Get
                Set(value As UShort)
                    For Each item As TelnetSession In InnerList
                        item.Port = value
                    Next
                End Set
            End Property

            ''' <summary>
            ''' The session is added only after Connect succeeds, so a failed login throws and
            ''' leaves the collection unchanged.
            ''' </summary>
            Public Function OpenNewSession(ByVal username As String, ByVal password As String) As TelnetSession
                Dim tmp As New TelnetSession(_IpAddress)
                tmp.Port = Port
                tmp.Connect(username, password)
                InnerList.Add(tmp)
                Return tmp
            End Function

        End Class

    End Class
End Class
