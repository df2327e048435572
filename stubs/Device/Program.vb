' Stand-in for an MFR mainframe (a test double, not the unit's software): it serves SNMP v1,
' FTP, Telnet and EMP on 127.0.0.1 over a root folder that plays the unit's file system.
' Usage: Device --root DIR [--snmp PORT] [--ftp PORT] [--telnet PORT] [--emp PORT]
Module Program
    Sub Main(ByVal args As String())
        Dim ports As New Dictionary(Of String, Integer) From {{"--snmp", 1161}, {"--ftp", 2121}, {"--telnet", 2323}, {"--emp", 5001}}
        Unit.Root = IO.Directory.GetCurrentDirectory()
        For a As Integer = 0 To args.Length - 2 Step 2
            If args(a) = "--root" Then
                Unit.Root = IO.Path.GetFullPath(args(a + 1))
            Else
                ports(args(a)) = CInt(args(a + 1))
            End If
        Next
        SnmpAgent.Start(ports("--snmp"))
        FtpService.Start(ports("--ftp"))
        TelnetService.Start(ports("--telnet"))
        EmpService.Start(ports("--emp"))
        Console.WriteLine("ready: root " & Unit.Root & ", snmp " & ports("--snmp") & ", ftp " & ports("--ftp") & _
                          ", telnet " & ports("--telnet") & ", emp " & ports("--emp"))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
