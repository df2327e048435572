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
        Public Property StayConnected As Boolean = True

        Public ReadOnly Property IsConnected As Boolean
            Get
                Throw New NotImplementedException
            End Get
        End Property

        Public ReadOnly Property ProgressPercentage As Integer
            Get
                Throw New NotImplementedException
            End Get
        End Property

        Public ReadOnly Property AsyncException As Exception
            Get
                Throw New NotImplementedException
            End Get
        End Property

        Public ReadOnly Property StreamAsync As Byte()
            Get
                Throw New NotImplementedException
            End Get
        End Property

        Public Sub Connect()
            Throw New NotImplementedException
        End Sub

        Public Sub Disconnect()
            Throw New NotImplementedException
        End Sub

        Public Sub DownloadFile(ByVal remoteFile As String, ByVal localFile As String)
            Throw New NotImplementedException
        End Sub

        Public Function DownloadStream(ByVal remoteFile As String) As Byte()
            Throw New NotImplementedException
        End Function

        Public Sub UploadFile(ByVal localFile As String, ByVal remoteFile As String)
            Throw New NotImplementedException
        End Sub

        Public Sub UploadStream(ByVal stream As Byte(), ByVal remoteFile As String)
            Throw New NotImplementedException
        End Sub

        Public Function GetNameList(ByVal directoryPath As String) As String()
            Throw New NotImplementedException
        End Function

        Public Function GetList() As FtpListItem()
            Throw New NotImplementedException
        End Function

        Public Function GetList(ByVal path As String) As FtpListItem()
            Throw New NotImplementedException
        End Function

        Public Function GetList(ByVal path As String, ByVal options As FtpListOption) As FtpListItem()
            Throw New NotImplementedException
        End Function

        Public Sub DeleteFile(ByVal filePath As String)
            Throw New NotImplementedException
        End Sub

        Public Sub MakeDirectory(ByVal directoryPath As String)
            Throw New NotImplementedException
        End Sub

        Public Sub RemoveDirectory(ByVal directoryPath As String)
            Throw New NotImplementedException
        End Sub

        Public Function FileExists(ByVal filePath As String) As Boolean
            Throw New NotImplementedException
        End Function

        Public Sub DownloadFileAsync(ByVal remoteFile As String, ByVal localFile As String)
            Throw New NotImplementedException
        End Sub

        Public Sub DownloadStreamAsync(ByVal remoteFile As String)
            Throw New NotImplementedException
        End Sub

        Public Sub UploadFileAsync(ByVal localFile As String, ByVal remoteFile As String)
            Throw New NotImplementedException
        End Sub

        Public Sub UploadStreamAsync(ByVal stream As Byte(), ByVal remoteFile As String)
            Throw New NotImplementedException
        End Sub
    End Class
End Namespace
