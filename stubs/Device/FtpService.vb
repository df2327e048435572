' Stand-in for an MFR mainframe (a test double, not the unit's software): the unit's FTP server,
' served by FubarDev.FtpServer over the root folder, with the one account root.
Imports System.Net
Imports System.Security.Claims
Imports System.Threading
Imports FubarDev.FtpServer
Imports FubarDev.FtpServer.AccountManagement
Imports FubarDev.FtpServer.FileSystem.DotNet
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Logging

Public Module FtpService
    ''' <summary>
    ''' The password that FtpSession uses by default.
    ''' </summary>
    Public Const Password As String = "FTP_PASSWORD_PLACEHOLDER"

    ''' <summary>
    ''' Starts the server on 127.0.0.1:port; passive data connections take any free port.
    ''' </summary>
    Public Sub Start(ByVal port As Integer)
        Dim services As New ServiceCollection()
        services.AddLogging(Sub(builder) builder.AddConsole().SetMinimumLevel(LogLevel.Warning))
        services.Configure(Of DotNetFileSystemOptions)(Sub(o) o.RootPath = Unit.Root)
        services.Configure(Of FtpServerOptions)(Sub(o)
                                                    o.ServerAddress = "127.0.0.1"
                                                    o.Port = port
                                                End Sub)
        services.Configure(Of SimplePasvOptions)(Sub(o) o.PublicAddress = IPAddress.Loopback)
        services.AddFtpServer(Sub(builder) builder.UseDotNetFileSystem().UseSingleRoot())
        services.AddSingleton(Of IMembershipProvider, RootMembership)()
        Dim host As IFtpServerHost = services.BuildServiceProvider().GetRequiredService(Of IFtpServerHost)()
        host.StartAsync(CancellationToken.None).Wait()
    End Sub

    ''' <summary>
    ''' Accepts root with Password and nothing else.
    ''' </summary>
    Private Class RootMembership
        Implements IMembershipProviderAsync

        Public Function ValidateUserAsync(ByVal username As String, ByVal pwd As String, Optional ByVal cancellationToken As CancellationToken = Nothing) As Task(Of MemberValidationResult) Implements IMembershipProviderAsync.ValidateUserAsync
            If username <> "root" OrElse pwd <> Password Then
                Return Task.FromResult(New MemberValidationResult(MemberValidationStatus.InvalidLogin))
            End If
            Dim identity As New ClaimsIdentity({New Claim(ClaimTypes.Name, username)}, "stand-in")
            Return Task.FromResult(New MemberValidationResult(MemberValidationStatus.AuthenticatedUser, New ClaimsPrincipal(identity)))
        End Function

        <Obsolete("The server calls the overload with a token.")>
        Public Function ValidateUserAsync(ByVal username As String, ByVal pwd As String) As Task(Of MemberValidationResult) Implements IMembershipProvider.ValidateUserAsync
            Return ValidateUserAsync(username, pwd, CancellationToken.None)
        End Function

        Public Function LogOutAsync(ByVal principal As ClaimsPrincipal, Optional ByVal cancellationToken As CancellationToken = Nothing) As Task Implements IMembershipProviderAsync.LogOutAsync
            Return Task.CompletedTask
        End Function
    End Class
End Module
