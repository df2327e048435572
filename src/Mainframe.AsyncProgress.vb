' Callback receiving a transfer's progress percentage while the download and upload methods wait.
Public Partial Class Mainframe
    Public Delegate Sub AsyncProgress(ByVal percentage As Integer)
End Class
