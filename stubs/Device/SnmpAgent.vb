' Stand-in for an MFR mainframe (a test double): to be written.
Public Module SnmpAgent
    Public Sub Start(ByVal port As Integer)
    End Sub

    ''' <summary>
    ''' Closes the agent's socket and opens it again on the same port (EMP Snmp_RestartAgent).
    ''' </summary>
    Public Sub Restart()
    End Sub
End Module
