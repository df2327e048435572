''' <summary>
''' Offers two pauses: Wait spins while pumping window messages so the interface stays responsive,
''' while StopWait blocks the calling thread in the kernel32 Sleep call without handling messages.
''' </summary>
Friend Module mdlWait
    Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
    
    Public Sub Wait(ByVal ms As Integer)
        ' ==========================================================================
        ' Waits ms milliseconds before returning
        ' ==========================================================================
        Dim limit As TimeSpan = New TimeSpan(0, 0, 0, 0, ms)
        Dim start As Date = Now
        ' The test sits at the loop's end, so messages are pumped at least once even when ms is
        ' zero or negative.
        Do
            Application.DoEvents()
        Loop While (Now - start <= limit)
    End Sub   
    
    Public Sub StopWait( ByVal ms As Integer )
      ' No messages are processed here, so a UI thread freezes for ms milliseconds.
      Sleep(ms)
  End Sub  
  
End Module
