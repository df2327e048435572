' Stand-in for an MFR mainframe (a test double): to be written.
Public Module TelnetService
    Public Sub Start(ByVal port As Integer)
    End Sub
End Module
