Imports System.Net
Imports System.Net.Sockets

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the stand-in of the unit (stubs/Device) on free ports of 127.0.0.1 over a temporary
''' copy of its sample root, and stops it after the test class.
''' </summary>
Public Class UnitFixture
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "unit-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly SnmpPort As Integer = FreePort(New UdpClient(0, AddressFamily.InterNetwork).Client)
    Public ReadOnly FtpPort As Integer = FreePort(New TcpListener(IPAddress.Loopback, 0))
    Public ReadOnly TelnetPort As Integer = FreePort(New TcpListener(IPAddress.Loopback, 0))
    Public ReadOnly EmpPort As Integer = FreePort(New TcpListener(IPAddress.Loopback, 0))
    Private ReadOnly Sample As String
    Private ReadOnly Device As Process

    Public Sub New()
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(dir, "stubs"))
            dir = Path.GetDirectoryName(dir)
        Loop
        Sample = Path.Combine(dir, "stubs", "Device", "root")
        Restore()
        Dim info As New ProcessStartInfo("dotnet", String.Format("""{0}"" --root ""{1}"" --snmp {2} --ftp {3} --telnet {4} --emp {5}", _
            Path.Combine(dir, "stubs", "Device", "bin", "Debug", "net10.0", "Device.dll"), Root, SnmpPort, FtpPort, TelnetPort, EmpPort))
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        Dim ready As New Threading.ManualResetEvent(False)
        Device = New Process With {.StartInfo = info}
        AddHandler Device.OutputDataReceived, Sub(sender, e)
                                                  If e.Data IsNot Nothing AndAlso e.Data.StartsWith("ready") Then ready.Set()
                                              End Sub
        Device.Start()
        Device.BeginOutputReadLine()
        Device.BeginErrorReadLine()
        Assert.True(ready.WaitOne(30000), "the stand-in did not start")
    End Sub

    Private Shared Function FreePort(ByVal listener As Object) As Integer
        If TypeOf listener Is TcpListener Then
            listener.Start()
            FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
            listener.Stop()
        Else
            FreePort = CType(listener.LocalEndPoint, IPEndPoint).Port
            listener.Close()
        End If
    End Function

    ''' <summary>
    ''' Puts the sample root back as it ships.
    ''' </summary>
    Public Sub Restore()
        If Directory.Exists(Root) Then
            For Each item As String In Directory.GetFileSystemEntries(Root)
                If Directory.Exists(item) Then Directory.Delete(item, True) Else File.Delete(item)
            Next
        End If
        For Each file As String In Directory.GetFiles(Sample, "*", SearchOption.AllDirectories)
            Dim target As String = Path.Combine(Root, file.Substring(Sample.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            IO.File.Copy(file, target, True)
        Next
    End Sub

    ''' <summary>
    ''' A file of the unit's root, by its path on the unit.
    ''' </summary>
    Public Function UnitFile(ByVal unitPath As String) As String
        Return Path.Combine(Root, unitPath.TrimStart("/"c))
    End Function

    ''' <summary>
    ''' A board's menu file in the unit's RAM folder, by its name.
    ''' </summary>
    Public Function MenuFile(ByVal name As String) As String
        Return UnitFile("tmp/user_ram/menu/Current/" & name)
    End Function

    ''' <summary>
    ''' A Mainframe pointed at the stand-in; without EMP its EMP port has nothing behind it, so
    ''' IsAlive(True) falls back to SNMP.
    ''' </summary>
    Public Function Connect(ByVal useEmp As Boolean) As Mainframe
        Dim m As New Mainframe("127.0.0.1")
        m.EmpPort = If(useEmp, EmpPort, FreePort(New TcpListener(IPAddress.Loopback, 0)))
        m.Mfr2Compatibility.SNMP.Port = SnmpPort
        m.Mfr2Compatibility.FTP.Port = FtpPort
        m.Mfr2Compatibility.Telnet.Port = TelnetPort
        Assert.True(m.IsAlive(True))
        Assert.Equal(useEmp, m.UseEmp)
        Return m
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Device.Kill()
        Device.WaitForExit()
        Directory.Delete(Root, True)
    End Sub
End Class
