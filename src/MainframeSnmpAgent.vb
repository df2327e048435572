' Reads and changes the unit's SNMP agent through the EMP client. GetSnmpVersion answers 1 without
' asking when the Compatibility route is in use, while SetSnmpVersion and RestartAgent always call
' EMP with a 5000 ms timeout.
Partial Public Class Mainframe
    Public Class MainframeSnmpAgent
        Private parent As Mainframe

        Friend Sub New(ByVal parent As Mainframe)
            Me.parent = parent
        End Sub

        Public Function GetSnmpVersion() As Integer
            If parent.UseEmp Then
                Return parent.EmpClient.Snmp_GetVersion(2000)
            Else
                Return 1
            End If
        End Function

        Public Sub SetSnmpVersion(ByVal version As Integer)
            Me.parent.EmpClient.Snpm_SetVersion(version, 5000)
        End Sub

        Public Sub RestartAgent()
            Me.parent.EmpClient.Snmp_RestartAgent(5000)
        End Sub

    End Class
End Class
