Imports System.Net

Namespace CommunicationProtocols.FtpClient
    Public Enum FtpDataConnectionType
        PASVEX
        PORT
    End Enum

    ''' <summary>
    ''' Same values as FluentFTP's FtpListOption.
    ''' </summary>
    <Flags()> _
    Public Enum FtpListOption
        Auto = 0
    End Enum

    ''' <summary>
    ''' One entry of a directory listing.
    ''' </summary>
    Public Class FtpListItem
        Public Name As String
        Public Type As FluentFTP.FtpObjectType
    End Class

    ''' <summary>
    ''' FTP client; the wire work is done by FluentFTP. A call made while not connected connects
    ''' first, and with StayConnected False every operation disconnects when it ends. The *Async
    ''' members return at once: ProgressPercentage reaches 100 only after the transfer is complete,
    ''' and a failure is stored in AsyncException.
    ''' </summary>
    Public Class FtpClient
        Public Property Host As String
        Public Property Port As Integer = 21
        Public Property Credentials As NetworkCredential
        Public Property DataConnectionType As FtpDataConnectionType
        Private _StayConnected As Boolean = True

        Private ReadOnly _Client As New FluentFTP.FtpClient
        Private _ProgressPercentage As Integer
        Private _AsyncException As Exception
        Private _StreamAsync As Byte()

        ''' <summary>
        ''' Set to False on a connected client, it closes the session at once.
        ''' </summary>
        Public Property StayConnected As Boolean
            Get
                Return _StayConnected
            End Get
            Set(value As Boolean)
                _StayConnected = value
                If Not value AndAlso IsConnected Then Disconnect()
            End Set
        End Property

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return _Client.IsConnected
            End Get
        End Property

        ''' <summary>
        ''' Progress of the last *Async call: below 100 while it runs, 100 once it is complete.
        ''' </summary>
        Public ReadOnly Property ProgressPercentage As Integer
            Get
                Return _ProgressPercentage
            End Get
        End Property

        ''' <summary>
        ''' The failure of the last *Async call, or Nothing.
        ''' </summary>
        Public ReadOnly Property AsyncException As Exception
            Get
                Return _AsyncException
            End Get
        End Property

        ''' <summary>
        ''' The content read by the last DownloadStreamAsync.
        ''' </summary>
        Public ReadOnly Property StreamAsync As Byte()
            Get
                Return _StreamAsync
            End Get
        End Property

        ''' <summary>
        ''' Opens the control connection with the current Host, Port and Credentials. A failed
        ''' connect leaves the client not connected, so the next call connects anew.
        ''' </summary>
        Public Sub Connect()
            _Client.Host = Host
            _Client.Port = Port
            _Client.Credentials = Credentials
            Try
                _Client.Connect()
            Catch
                ' Closed without QUIT, which a unit that refused the session may leave unanswered.
                _Client.Config.DisconnectWithQuit = False
                If _Client.IsConnected Then _Client.Disconnect()
                _Client.Config.DisconnectWithQuit = True
                Throw
            End Try
        End Sub

        Public Sub Disconnect()
            _Client.Disconnect()
        End Sub

        Public Sub DownloadFile(ByVal remoteFile As String, ByVal localFile As String)
            DownloadToFile(remoteFile, localFile, Nothing)
        End Sub

        Public Function DownloadStream(ByVal remoteFile As String) As Byte()
            Return DownloadToBytes(remoteFile, Nothing)
        End Function

        Public Sub UploadFile(ByVal localFile As String, ByVal remoteFile As String)
            UploadFromFile(localFile, remoteFile, Nothing)
        End Sub

        Public Sub UploadStream(ByVal stream As Byte(), ByVal remoteFile As String)
            UploadFromBytes(stream, remoteFile, Nothing)
        End Sub

        ''' <summary>
        ''' The names in the folder, without "." and "..".
        ''' </summary>
        Public Function GetNameList(ByVal directoryPath As String) As String()
            Return Run(Function(c) c.GetNameListing(directoryPath).Where(Function(n) n <> "." AndAlso n <> "..").ToArray())
        End Function

        Public Function GetList() As FtpListItem()
            Return Run(Function(c) ToItems(c.GetListing()))
        End Function

        Public Function GetList(ByVal path As String) As FtpListItem()
            Return Run(Function(c) ToItems(c.GetListing(path)))
        End Function

        Public Function GetList(ByVal path As String, ByVal options As FtpListOption) As FtpListItem()
            Return Run(Function(c) ToItems(c.GetListing(path, CType(options, FluentFTP.FtpListOption))))
        End Function

        Public Sub DeleteFile(ByVal filePath As String)
            Run(Sub(c) c.DeleteFile(filePath))
        End Sub

        Public Sub MakeDirectory(ByVal directoryPath As String)
            Run(Sub(c) c.CreateDirectory(directoryPath))
        End Sub

        Public Sub RemoveDirectory(ByVal directoryPath As String)
            Run(Sub(c) c.DeleteDirectory(directoryPath))
        End Sub

        Public Function FileExists(ByVal filePath As String) As Boolean
            Return Run(Function(c) c.FileExists(filePath))
        End Function

        Public Sub DownloadFileAsync(ByVal remoteFile As String, ByVal localFile As String)
            RunAsync(Sub() DownloadToFile(remoteFile, localFile, AddressOf OnProgress))
        End Sub

        Public Sub DownloadStreamAsync(ByVal remoteFile As String)
            RunAsync(Sub() _StreamAsync = DownloadToBytes(remoteFile, AddressOf OnProgress))
        End Sub

        Public Sub UploadFileAsync(ByVal localFile As String, ByVal remoteFile As String)
            RunAsync(Sub() UploadFromFile(localFile, remoteFile, AddressOf OnProgress))
        End Sub

        Public Sub UploadStreamAsync(ByVal stream As Byte(), ByVal remoteFile As String)
            RunAsync(Sub() UploadFromBytes(stream, remoteFile, AddressOf OnProgress))
        End Sub

        Private Sub DownloadToFile(ByVal remoteFile As String, ByVal localFile As String, ByVal progress As Action(Of FluentFTP.FtpProgress))
            Run(Sub(c)
                    If c.DownloadFile(localFile, remoteFile, FluentFTP.FtpLocalExists.Overwrite, FluentFTP.FtpVerify.None, progress) <> FluentFTP.FtpStatus.Success Then
                        Throw New IO.IOException("download of " & remoteFile & " failed.")
                    End If
                End Sub)
        End Sub

        Private Function DownloadToBytes(ByVal remoteFile As String, ByVal progress As Action(Of FluentFTP.FtpProgress)) As Byte()
            Return Run(Function(c)
                           Dim result As Byte() = Nothing
                           If Not c.DownloadBytes(result, remoteFile, 0, progress) Then
                               Throw New IO.IOException("download of " & remoteFile & " failed.")
                           End If
                           Return result
                       End Function)
        End Function

        Private Sub UploadFromFile(ByVal localFile As String, ByVal remoteFile As String, ByVal progress As Action(Of FluentFTP.FtpProgress))
            Run(Sub(c)
                    If c.UploadFile(localFile, remoteFile, FluentFTP.FtpRemoteExists.Overwrite, False, FluentFTP.FtpVerify.None, progress) <> FluentFTP.FtpStatus.Success Then
                        Throw New IO.IOException("upload of " & remoteFile & " failed.")
                    End If
                End Sub)
        End Sub

        Private Sub UploadFromBytes(ByVal stream As Byte(), ByVal remoteFile As String, ByVal progress As Action(Of FluentFTP.FtpProgress))
            Run(Sub(c)
                    If c.UploadBytes(stream, remoteFile, FluentFTP.FtpRemoteExists.Overwrite, False, progress) <> FluentFTP.FtpStatus.Success Then
                        Throw New IO.IOException("upload of " & remoteFile & " failed.")
                    End If
                End Sub)
        End Sub

        ''' <summary>
        ''' Runs one operation in the data connection mode of DataConnectionType: connects first
        ''' when not connected, and disconnects after it when StayConnected is False.
        ''' </summary>
        Private Function Run(Of T)(ByVal operation As Func(Of FluentFTP.FtpClient, T)) As T
            If Not IsConnected Then Connect()
            If DataConnectionType = FtpDataConnectionType.PORT Then
                _Client.Config.DataConnectionType = FluentFTP.FtpDataConnectionType.PORT
            Else
                _Client.Config.DataConnectionType = FluentFTP.FtpDataConnectionType.PASVEX
            End If
            Try
                Return operation(_Client)
            Finally
                If Not StayConnected Then Disconnect()
            End Try
        End Function

        Private Sub Run(ByVal operation As Action(Of FluentFTP.FtpClient))
            Run(Function(c)
                    operation(c)
                    Return True
                End Function)
        End Sub

        ''' <summary>
        ''' Resets the state and returns at once; another thread does the work, then sets 100, or
        ''' stores the exception.
        ''' </summary>
        Private Sub RunAsync(ByVal work As Action)
            _ProgressPercentage = 0
            _AsyncException = Nothing
            _StreamAsync = Nothing
            Dim worker As New Threading.Thread(Sub()
                                                   Try
                                                       work()
                                                       _ProgressPercentage = 100
                                                   Catch ex As Exception
                                                       _AsyncException = ex
                                                   End Try
                                               End Sub)
            worker.IsBackground = True
            worker.Start()
        End Sub

        ''' <summary>
        ''' Progress reported during a transfer stays between 0 and 99.
        ''' </summary>
        Private Sub OnProgress(ByVal progress As FluentFTP.FtpProgress)
            _ProgressPercentage = Math.Max(0, Math.Min(99, CInt(Math.Floor(progress.Progress))))
        End Sub

        Private Shared Function ToItems(ByVal items As FluentFTP.FtpListItem()) As FtpListItem()
            Return items.Select(Function(i) New FtpListItem With {.Name = i.Name, .Type = i.Type}).ToArray()
        End Function
    End Class
End Namespace
