Namespace CommunicationProtocols
    ''' <summary>
    ''' Telnet client over TCP. It refuses every option the server offers, logs in at "login: " and
    ''' "Password: ", and a response ends at the prompt "# ". The *Async members return at once and
    ''' work on another thread; AsyncComplete turns True last.
    ''' </summary>
    Public Class Telnet
        Public Property ReadBufferLength As Integer
        Public Property ReturnPromptOnResponse As Boolean

        Public ReadOnly Property Opened As Boolean
            Get
                Throw New NotImplementedException
            End Get
        End Property

        Public ReadOnly Property AsyncComplete As Boolean
            Get
                Throw New NotImplementedException
            End Get
        End Property

        Public ReadOnly Property AsyncResponse As String
            Get
                Throw New NotImplementedException
            End Get
        End Property

        Public ReadOnly Property AsyncHotResponse As String
            Get
                Throw New NotImplementedException
            End Get
        End Property

        Public ReadOnly Property AsyncError As String
            Get
                Throw New NotImplementedException
            End Get
        End Property

        Public ReadOnly Property AvailableBytes As Integer
            Get
                Throw New NotImplementedException
            End Get
        End Property

        Public Sub OpenAsync(ByVal user As String, ByVal password As String, ByVal host As String, ByVal port As Integer)
            Throw New NotImplementedException
        End Sub

        Public Sub WriteAsync(ByVal data As String, ByVal timeout As Integer)
            Throw New NotImplementedException
        End Sub

        Public Function Read() As String
            Throw New NotImplementedException
        End Function

        Public Sub ClearAsyncData()
            Throw New NotImplementedException
        End Sub

        Public Sub Close()
            Throw New NotImplementedException
        End Sub
    End Class
End Namespace
