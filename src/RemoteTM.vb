' Remote TM/glossary server (WFS): the client routines the files call beside postCommandWFR.
' Command numbers: 13 counters; 11/53 delete and 12/56 update an entry (TM/glossary); 10/52 add.
Public Module RemoteTM

    ''' <summary>
    ''' Asks the server for the open file's counters (command 13): the length in bytes of its UTF-8
    ''' text, the line count, the languages and the type, 7 for a glossary (loFileFormat=) else 6.
    ''' serverInfo gets the server's "name=value;" text for the properties panel, or "" without an answer.
    ''' </summary>
    Public Sub getServerCounters(ByRef serverInfo As String)
        serverInfo = postCommandWFR(13, "")
        If InStr(serverInfo, "FileLength=") = 0 Then serverInfo = "" : Exit Sub
        mtChannel = getFileNumberToDisk()
        flObject(mtChannel).bFileLenChars = Val(findIniParam(serverInfo, "FileLength=", ";"))
        fnPtr(mtChannel, 7) = Val(findIniParam(serverInfo, "Lines=", ";"))
        flObject(mtChannel).bSourceLang = findIniParam(serverInfo, "Source lang.=", ";")
        flObject(mtChannel).bTargetLang = findIniParam(serverInfo, "Target lang.=", ";")
        fnPtr(mtChannel, 3) = If(InStr(serverInfo, "loFileFormat=") > 0, 7, 6)
        fileDetails(3) = serverInfo
    End Sub

    ''' <summary>Deletes the entry (the line as read, without its EOL) on the server.</summary>
    Public Sub deleteWFSEntry(ByVal theEntry As String)
        postCommandWFR(If(fnPtr(fnNb, 6) <> 0, 53, 11), unmarked(theEntry))
    End Sub

    ' An entry of a filtered view carries its Chr(3) marker and pointer, which the server's file has not.
    Private Function unmarked(ByVal theEntry As String) As String
        Dim i As Integer = InStr(theEntry, ChrW(3))
        If i > 0 Then Return Mid(theEntry, 1, i - 1)
        Return theEntry
    End Function

    ''' <summary>
    ''' Replaces oldEntry by newEntry on the server. sendNow=False deletes the old entry and queues
    ''' the new one in entriesToAdd, which the caller posts with command 10/52; a queue that would
    ''' pass the 1800 characters postCommandWFR sends is posted here first.
    ''' </summary>
    Public Sub updateInWFS(ByVal oldEntry As String, ByVal newEntry As String, ByVal sendNow As Boolean)
        If sendNow Then
            postCommandWFR(If(fnPtr(fnNb, 6) <> 0, 56, 12), unmarked(oldEntry) & vbCr & unmarked(newEntry))
            Exit Sub
        End If
        deleteWFSEntry(oldEntry)
        newEntry = unmarked(newEntry)
        If entriesToAdd.Length > 0 And Net.WebUtility.UrlEncode(entriesToAdd & newEntry & theEOL).Length > 1800 Then
            postCommandWFR(If(fnPtr(fnNb, 6) <> 0, 52, 10), entriesToAdd)
            entriesToAdd = ""
        End If
        entriesToAdd = entriesToAdd & newEntry & theEOL
    End Sub

End Module
