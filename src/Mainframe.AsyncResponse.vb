' Callback through which SendSystemCommand passes the text received so far while a command runs.
Partial Public Class Mainframe
    Public Delegate Sub AsyncResponse(ByVal response As String)
End Class
