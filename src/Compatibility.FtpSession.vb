Imports System.Net
Imports MyClasses.CommunicationProtocols

Partial Public Class Mainframe
    Partial Public Class Compatibility
        ''' <summary>
        ''' Index 0 is always the primary session created by the constructor. Further sessions come
        ''' only from OpenNewSession.
        ''' </summary>
        Public Class FtpSessionCollection
            Inherits CollectionBase

            ''' <summary>
            ''' Host address kept so that every session built later by OpenNewSession reaches the
            ''' same unit as the primary session.
            ''' </summary>
            Private _IpAddress As String

            ''' <summary>
            ''' Runs once per collection. The primary session it adds is unconnected and keeps the
            ''' FtpSession constructor's default credentials and passive mode.
            ''' </summary>
            Friend Sub New(ByVal IpAddress As String)
                _IpAddress = IpAddress
                ' PrimarySession and the Port getter read index 0, so they depend on this entry
                ' staying first. CollectionBase's public Clear or RemoveAt(0) would remove it.
                InnerList.Add(New FtpSession(_IpAddress))
            End Sub

            ''' <summary>
            ''' Plain ArrayList indexing: an index below 0, or at or past Count, throws
            ''' ArgumentOutOfRangeException.
            ''' </summary>
            Default Public ReadOnly Property Session(ByVal index As Integer) As FtpSession
                Get
                    Return CType(InnerList(index), FtpSession)
                End Get
            End Property

            Public ReadOnly Property PrimarySession() As FtpSession
                Get
                    Return CType(InnerList(0), FtpSession)
                End Get
            End Property

            ''' <summary>
            ''' Shadows the base Count but returns the same InnerList count, so a caller gets the
            ''' same number through either reference type.
            ''' </summary>
            Public Shadows ReadOnly Property Count() As Integer
                Get
                    Return InnerList.Count
                End Get
            End Property

            ''' <summary>
            ''' Reads the primary session's port but writes every existing session. Sessions opened
            ''' later get it from OpenNewSession.
            ''' </summary>
            Public Property Port As UShort
                Get
                    ' FtpSession defines no Port of its own, so this reads the inherited base
                    ' Port, the same value ControlPort exposes. CUShort throws if that value lies
                    ' outside 0 to 65535.
                    Return CUShort(PrimarySession.Port)
                End Get
                Set(value As UShort)
                    ' Assigns the same value to each session's inherited Port, including sessions
                    ' added earlier by OpenNewSession.
                    For Each item As FtpSession In InnerList
                        item.Port = value
                    Next
                End Set
            End Property

            ''' <summary>
            ''' Connects before adding, so a failed connect leaves the collection unchanged and the
            ''' exception propagates.
            ''' </summary>
            Public Function OpenNewSession(ByVal username As String, ByVal password As String) As FtpSession
                ' The new session starts with the primary's host, passive mode and default
                ' credentials. The next two lines replace the credentials and copy the port.
                Dim tmp As New FtpSession(_IpAddress)
                tmp.Credentials = New NetworkCredential(username, password)
                ' Port here is the collection property, so the value comes from the primary
                ' session at the time of the call. A port set earlier through the collection
                ' setter therefore carries over.
                tmp.Port = Port
                ' Uses the shadowed Connect, which has no retry. A single failed attempt throws
                ' before the Add below.
                tmp.Connect()
                InnerList.Add(tmp)
                Return tmp
            End Function

        End Class

        ''' <summary>
        ''' Wraps FtpClient so each operation is tried once more, immediately, on any exception when
        ''' RetryOnError is True, and the second exception is rethrown. The methods use Shadows, so
        ''' a call through a FtpClient-typed reference skips the retry.
        ''' </summary>
        Public Class FtpSession
            Inherits CommunicationProtocols.FtpClient.FtpClient

            Private _DataPort As UShort = 0

            ''' <summary>
            ''' Same underlying value as the collection's Port. CUShort in the getter throws if the
            ''' base port is outside the UShort range.
            ''' </summary>
            Public Property ControlPort As UShort
                Get
                    Return CUShort(MyBase.Port)
                End Get
                Set(value As UShort)
                    MyBase.Port = value
                End Set
            End Property

            ''' <summary>
            ''' True selects PASVEX and False selects active PORT mode. The constructor starts in
            ''' passive mode.
            ''' </summary>
            Public Property UsePassive As Boolean
                Get
                    ' Any other connection type set directly on the base reads back as False,
                    ' including other passive variants.
                    Return MyBase.DataConnectionType = CommunicationProtocols.FtpClient.FtpDataConnectionType.PASVEX
                End Get
                Set(value As Boolean)
                    If value Then
                        MyBase.DataConnectionType = CommunicationProtocols.FtpClient.FtpDataConnectionType.PASVEX
                    Else
                        MyBase.DataConnectionType = CommunicationProtocols.FtpClient.FtpDataConnectionType.PORT
                    End If
                End Set
            End Property

            ''' <summary>
            ''' No connection is opened here; callers connect on first use.
            ''' </summary>
            Friend Sub New(ByVal IpAddress As String)
                ' Set before anything else, so a freshly created session uses PASVEX unless
                ' UsePassive is changed.
                MyBase.DataConnectionType = CommunicationProtocols.FtpClient.FtpDataConnectionType.PASVEX
                MyBase.Host = IpAddress
                ' These credentials stay in force for the primary session unless changed.
                ' OpenNewSession overwrites them on its own sessions before connecting.
                MyBase.Credentials = New NetworkCredential("root", "FTP_PASSWORD_PLACEHOLDER")
            End Sub

            ''' <summary>
            ''' Unlike the operations below, Connect takes no RetryOnError and makes a single
            ''' attempt, so any exception reaches the caller.
            ''' </summary>
            Public Shadows Sub Connect()
                MyBase.Connect()
            End Sub

            Public Shadows Sub DownloadFile(ByVal remoteFile As String, ByVal localFile As String, Optional ByVal RetryOnError As Boolean = True)
                ' Retry allows exactly one extra pass: the first failure clears it and loops, and
                ' the second failure rethrows. With RetryOnError True the base call runs at most
                ' twice; with False it runs once.
                Dim Retry As Boolean = RetryOnError
                Do
                    Try
                        ' The second attempt repeats the call with the same remote and local
                        ' paths. Nothing from the first attempt is undone here.
                        MyBase.DownloadFile(remoteFile, localFile)
                        Exit Do
                    Catch ex As Exception
                        If Retry Then
                            Retry = False
                        Else
                            ' Throw without an argument rethrows the caught exception with its
                            ' original stack trace. The first attempt's exception is discarded.
                            Throw
                        End If
                    End Try
                Loop
            End Sub

            ''' <summary>
            ''' With RetryOnError False, the first exception goes straight to the caller.
            ''' </summary>
            Public Shadows Function DownloadStream(ByVal remoteFile As String, Optional ByVal RetryOnError As Boolean = True) As Byte()
                ' Assigned only inside the Try. The Return below is reached only through Exit Do,
                ' after a successful base call, so result is always set there.
                Dim result As Byte()
                Dim Retry As Boolean = RetryOnError
                Do
                    Try
                        ' Data from a failed first attempt is not kept. The retry takes the whole
                        ' array from a new base call.
                        result = MyBase.DownloadStream(remoteFile)
                        Exit Do
                    Catch ex As Exception
                        If Retry Then
                            Retry = False
                        Else
                            Throw
                        End If
                    End Try
                Loop
                Return result
            End Function

            ''' <summary>
            ''' Same two-attempt pattern as DownloadFile, uploading localFile to remoteFile.
            ''' </summary>
            Public Shadows Sub UploadFile(ByVal localFile As String, ByVal remoteFile As String, Optional ByVal RetryOnError As Boolean = True)
                Dim Retry As Boolean = RetryOnError
                Do
                    Try
                        MyBase.UploadFile(localFile, remoteFile)
                        Exit Do
                    Catch ex As Exception
                        If Retry Then
                            Retry = False
                        Else
                            Throw
                        End If
                    End Try
                Loop
            End Sub

            ''' <summary>
            ''' The same byte array is passed to both attempts.
            ''' </summary>
            Public Shadows Sub UploadStream(ByVal stream As Byte(), ByVal remoteFile As String, Optional ByVal RetryOnError As Boolean = True)
                Dim Retry As Boolean = RetryOnError
                Do
                    Try
                        MyBase.UploadStream(stream, remoteFile)
                        Exit Do
                    Catch ex As Exception
                        If Retry Then
                            Retry = False
                        Else
                            Throw
                        End If
                    End Try
                Loop
            End Sub

            ''' <summary>
            ''' Returns the array from the successful base call unchanged.
            ''' </summary>
            Public Shadows Function GetNameList(ByVal directoryPath As String, Optional ByVal RetryOnError As Boolean = True) As String()
                Dim result As String()
                Dim Retry As Boolean = RetryOnError
                Do
                    Try
                        result = MyBase.GetNameList(directoryPath)
                        Exit Do
                    Catch ex As Exception
                        If Retry Then
                            Retry = False
                        Else
                            Throw
                        End If
                    End Try
                Loop
                Return result
            End Function

            ''' <summary>
            ''' A single Boolean argument binds to this overload, so GetList(False) lists without a
            ''' retry rather than being treated as a path.
            ''' </summary>
            Public Shadows Function GetList(Optional ByVal RetryOnError As Boolean = True) As CommunicationProtocols.FtpClient.FtpListItem()
                Dim result As CommunicationProtocols.FtpClient.FtpListItem()
                Dim Retry As Boolean = RetryOnError
                Do
                    Try
                        result = MyBase.GetList()
                        Exit Do
                    Catch ex As Exception
                        If Retry Then
                            Retry = False
                        Else
                            Throw
                        End If
                    End Try
                Loop
                Return result
            End Function

            ''' <summary>
            ''' The path is passed straight through, and the same retry rule applies.
            ''' </summary>
            Public Shadows Function GetList(ByVal path As String, Optional ByVal RetryOnError As Boolean = True) As CommunicationProtocols.FtpClient.FtpListItem()
                Dim result As CommunicationProtocols.FtpClient.FtpListItem()
                Dim Retry As Boolean = RetryOnError
                Do
                    Try
                        result = MyBase.GetList(path)
                        Exit Do
                    Catch ex As Exception
                        If Retry Then
                            Retry = False
                        Else
                            Throw
                        End If
                    End Try
                Loop
                Return result
            End Function

            ''' <summary>
            ''' Options are forwarded unchanged to the base; only the retry wrapper is added.
            ''' </summary>
            Public Shadows Function GetList(ByVal path As String, ByVal options As CommunicationProtocols.FtpClient.FtpListOption, Optional ByVal RetryOnError As Boolean = True) As CommunicationProtocols.FtpClient.FtpListItem()
                Dim result As CommunicationProtocols.FtpClient.FtpListItem()
                Dim Retry As Boolean = RetryOnError
                Do
                    Try
                        result = MyBase.GetList(path, options)
                        Exit Do
                    Catch ex As Exception
                        If Retry Then
                            Retry = False
                        Else
                            Throw
                        End If
                    End Try
                Loop
                Return result
            End Function

            ''' <summary>
            ''' Also used by Mainframe.DeleteFile, which forwards its own RetryOnError flag.
            ''' </summary>
            Public Shadows Sub DeleteFile(ByVal filePath As String, Optional ByVal RetryOnError As Boolean = True)
                ' Mainframe.DeleteFile passes its own flag here, so passing False there gives a
                ' single attempt.
                Dim Retry As Boolean = RetryOnError
                Do
                    Try
                        MyBase.DeleteFile(filePath)
                        Exit Do
                    Catch ex As Exception
                        If Retry Then
                            Retry = False
                        Else
                            Throw
                        End If
                    End Try
                Loop
            End Sub

            ''' <summary>
            ''' Follows the same rule of at most two attempts. When both fail, the caller sees the
            ''' second exception.
            ''' </summary>
            Public Shadows Sub MakeDirectory(ByVal directoryPath As String, Optional ByVal RetryOnError As Boolean = True)
                Dim Retry As Boolean = RetryOnError
                Do
                    Try
                        MyBase.MakeDirectory(directoryPath)
                        Exit Do
                    Catch ex As Exception
                        If Retry Then
                            Retry = False
                        Else
                            Throw
                        End If
                    End Try
                Loop
            End Sub

            ''' <summary>
            ''' Same retry rule as MakeDirectory, applied to removing directoryPath.
            ''' </summary>
            Public Shadows Sub RemoveDirectory(ByVal directoryPath As String, Optional ByVal RetryOnError As Boolean = True)
                Dim Retry As Boolean = RetryOnError
                Do
                    Try
                        MyBase.RemoveDirectory(directoryPath)
                        Exit Do
                    Catch ex As Exception
                        If Retry Then
                            Retry = False
                        Else
                            Throw
                        End If
                    End Try
                Loop
            End Sub

            ''' <summary>
            ''' Exceptions are swallowed, so this can be called on a connection that has already
            ''' dropped.
            ''' </summary>
            Public Shadows Sub Disconnect()
                ' The empty Catch discards any exception, so cleanup code can call Disconnect
                ' without a Try of its own.
                Try
                    MyBase.Disconnect()
                Catch ex As Exception

                End Try
            End Sub

        End Class

    End Class
End Class
