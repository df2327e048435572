''' <summary>
''' A short caller of MyClasses: reaches a unit, loads its main board's menu and prints it.
''' Usage: Example.exe ADDRESS [EMP_PORT [SNMP_PORT FTP_PORT TELNET_PORT]]
''' </summary>
Module Program
    Sub Main(ByVal args As String())
        Dim mf As New Mainframe(args(0))
        If args.Length > 1 Then mf.EmpPort = CInt(args(1))
        If args.Length > 4 Then
            mf.Mfr2Compatibility.SNMP.Port = CUShort(args(2))
            mf.Mfr2Compatibility.FTP.Port = CUShort(args(3))
            mf.Mfr2Compatibility.Telnet.Port = CUShort(args(4))
        End If
        If Not mf.IsAlive(True) Then
            Console.WriteLine("The unit at " & args(0) & " does not answer.")
            Environment.Exit(1)
        End If
        mf.MainBoard.DownloadTextFile()
        Console.WriteLine(mf.MainBoard.BoardName & ", Sw Rev " & mf.SwRev.ToString() & ", over " & If(mf.UseEmp, "EMP", "FTP and SNMP"))
        For Each v As Mainframe.Board.MenuVariable In mf.MainBoard.Variables
            Console.WriteLine(v.CompletePath & " = " & v.CurrentValue)
        Next
    End Sub
End Module
