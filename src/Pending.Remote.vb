' PENDING: routines not yet written (group Remote). Each is moved out of here as it is written for real.
Public Module PendingRemote
    Public Sub getServerCounters(ByRef serverInfo As String)
        Throw New NotImplementedException("getServerCounters")
    End Sub
    Public Sub deleteWFSEntry(ByVal theEntry As String)
        Throw New NotImplementedException("deleteWFSEntry")
    End Sub
    Public Sub updateInWFS(ByVal oldEntry As String, ByVal newEntry As String, ByVal sendNow As Boolean)
        Throw New NotImplementedException("updateInWFS")
    End Sub
End Module
