' PENDING: routines not yet written (group MT). Each is moved out of here as it is written for real.
Public Module PendingMT
    Public Sub testMT()
        Throw New NotImplementedException("testMT")
    End Sub
End Module
