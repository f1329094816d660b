' Provides the helpers for a remote HTTP server and for the in-memory text in dataBlock: UTF-8
' checks, rewriting the open file, counting entries and lines, and finding a trans-unit. A remote
' command goes from makeURL, which fills the shared fileURL and the account, to postCommandWFR,
' which adds a session id and a "now=" query and then reads replies and status through
' requestHttpAsync on the channel from getFileNumberToDisk. connectWFR calls DisconnectWFR, then
' logs in with command 22. httpHelp marks a failed channel with status -3. The flags isPcom,
' isQuit and isEscape, plus fnNb and mtChannel, are shared by all these routines, and
' waitMilliSeconds saves and restores them while it pumps events.
Imports System.Text

Partial Public Module FileEditorTools

    Public Function isStringUTF8(theString As String) As Boolean
        Dim j As Integer
        Dim i As Integer
        ' The pattern is "*[", 62 characters, then "]*", 66 in all, so it is built only on the
        ' first call. Codes 192 to 253 land at positions 3 to 64, since j - 189 gives 3 for 192.
        If Len(regexUTF8) <> 66 Then
            regexUTF8 = "*[" & Space(62) & "]*"
            For j = 192 To 253
                Mid(regexUTF8, j - 189, 1) = Chr(j)
            Next
        End If
        If theString Like regexUTF8 Then
            Dim testPattern As Integer
            ' The last three characters are never read as a lead character, so reading j + 2 stays
            ' inside the string. For "xÃ©yz" (length 5) only j = 1 and 2 are checked, and "Ã"
            ' (195) followed by "©" (169, with bit 128 set) returns True.
            For j = 1 To Len(theString) - 3
                If AscW(Mid(theString, j, 1)) > 192 Then
                    testPattern = AscW(Mid(theString, j, 1))
                    If testPattern > 193 And testPattern < 220 Then
                        If (AscW(Mid(theString, j + 1, 1)) And 128) Then Return True
                    End If
                    If testPattern > 223 Then
                        If (AscW(Mid(theString, j + 1, 1)) And 128) And (AscW(Mid(theString, j + 2, 1)) And 128) Then Return True
                    End If
                    ' At most about 100 candidate lead characters are examined before the function
                    ' gives up and returns False.
                    i += 1
                    If i > 100 Then Exit For
                End If
            Next
        End If
        Return False
    End Function
    Public Sub UTF16toUTF8(ByRef theString As String)
        ' Only the shared byteArray1 receives the bytes. theString itself is left as it is.
        byteArray1 = Encoding.UTF8.GetBytes(theString)
    End Sub
    Public Sub reWriteBinaryFile()
        Dim dL As Int32

        If flObject(fnNb).bUnicode = 3 Or flObject(fnNb).bStatus < 1 Then
            ' Empty and restart
            closeBinaryFile()
            waitMilliSeconds(10)
            fileExists(fileName(fnNb, 0), True)
            waitMilliSeconds(10)
            openBinaryFile(True)
            writeBinaryText(0, dataBlock, False)
        Else
            ' Keep existing encoding
            RefreshLenOfFile()
            Try
                ' The block is padded to the file's length in characters, so older text past the
                ' new end is overwritten with spaces. Example: a 120-character file and a
                ' 100-character block get 20 spaces. If the subtraction throws, a single space is
                ' added.
                dL = flObject(fnNb).bFileLenChars - dataBlock.Length
            Catch ex As Exception
                dL = 1
            End Try
            If dL > 0 Then dataBlock = dataBlock & StrDup(dL, " ")
            writeBinaryText(0, dataBlock, False)

        End If
    End Sub
    Public Function diffUTF16toUTF8(ByRef theString As String) As Int32
        ' Gives the extra bytes UTF-8 needs beyond the character count. For example, "café" is 5
        ' bytes and 4 characters, so the result is 1.
        Dim sizeBytes As Int32 = Encoding.UTF8.GetBytes(theString).Length
        Return sizeBytes - Len(theString)
    End Function
    Public Function makeURL(ByRef accountStr As String) As String
        Dim apix As Integer
        Dim localText As String
        ' In mode 5 the address comes from catRemoteTM. Otherwise it comes from the current file
        ' name.
        If fnPtr(fnNb, 3) = 5 Then
            localText = catRemoteTM
        Else
            localText = fileName(fnNb, 0)
        End If
        trimWhiteSpaces(localText, "")
        ReplaceIfFound(localText, "wfs://", "https://", CompareMethod.Text)
        ReplaceIfFound(localText, "wf://", "http://", CompareMethod.Text)
        apix = InStr(localText, "@")
        If apix > 7 And InStr(1, localText, "https://", vbTextCompare) > 0 Then
            fileURL = "https://" & Mid(localText, apix + 1)
            accountStr = Mid(localText, 9, apix - 9)
        End If
        If apix > 6 And InStr(1, localText, "http://", vbTextCompare) > 0 Then
            fileURL = "http://" & Mid(localText, apix + 1)
            accountStr = Mid(localText, 8, apix - 8)
        End If
        If InStr(1, fileURL, "http", vbTextCompare) <> 1 Then
            MsgBox("Error in URL" & fileURL)
            Return ""
        End If
        ' The returned text still holds the account. Only fileURL has it removed.
        Return localText
    End Function
    Public Function connectWFR() As Boolean
        Dim apix As Integer
        Dim localText As String = ""
        Dim accountStr As String = ""
        Dim uriResult As Uri
        connectWFR = False
        ' Returning early here skips exit1, so the channel's client object is kept.
        If fnPtr(fnNb, 3) = 5 And Not catRemoteTMactive Then Exit Function
        mtChannel = getFileNumberToDisk()
        If InStr(mtProperties(mtChannel).mtDef, "URL:PORT") > 0 Then
            Exit Function
        End If
        makeURL(accountStr)
        Try
            uriResult = New Uri(fileURL)
        Catch ex As Exception
            MsgBox("The URL may be malformed: " & fileURL)
            GoTo exit1
        End Try

        Dim PasswdStr As String
        busformReturn = 0
        ' Any earlier session on the channel is closed before the login command is sent.
        DisconnectWFR()
        If isQuit Or busformReturn = 2 Then
            busformReturn = 0
            filterTest.Close()
        Else
            ' Command 22 makes postCommandWFR send a command 25 request first, then the login with
            ' the account.
            localText = postCommandWFR(22, accountStr)
            apix = InStr(localText, "[")
            If apix > 0 Then localText = Mid(localText, apix)
            If flObject(mtChannel).bHttpClient Is Nothing Or flObject(mtChannel).bStatus < -1 Or isQuit Then
                connectWFR = False
            Else
                If Len(localText) < 2 Then GoTo exit1
                If isQuit Then GoTo exit1
                ' The reply is cut at the first "." and the three characters after "[" become the
                ' code. Example: "[026.x" gives "[026", then Val("026") = 26, the invalid-password
                ' message.
                apix = InStr(localText, ".")
                If apix > 0 Then localText = localText.Substring(0, apix - 1)
                apix = Val(Mid(localText, 2, 3))
                localText = ""
                ' Codes with no case here, like the first list, leave localText empty and so count
                ' as a successful connection.
                Select Case apix
                    Case 32, 46, 47, 48, 49, 50
                    Case 4, 5, 6, 11, 35
                        localText = "This account's TM needs indexing, or is not available. Contact the administrator, or retry later."
                    Case 19
                        localText = "WFS is busy reorganizing. Retry in 1 or 2 minutes."
                    Case 26
                        localText = "The password is not valid."
                    Case 27
                        ' fileURL has lost the account: it is the part of accountStr before the password.
                        PasswdStr = accountStr
                        truncateStr(PasswdStr, ":", CompareMethod.Binary, 0)
                        localText = "Account " & PasswdStr & " does not exist."
                    Case 23
                        localText = "Too many users connected."
                    Case 7
                        localText = "Solnorix Server not found."
                End Select
                If Len(localText) > 1 Then
                    MsgBox(localText & vbCrLf & vbCrLf & fileURL)
                Else
                    ' Status -1 marks a live session. DisconnectWFR skips command 25 on a channel
                    ' holding this value.
                    flObject(mtChannel).bStatus = -1
                    If fnPtr(mtChannel, 3) <> 7 Then fnPtr(mtChannel, 3) = 6
                    connectWFR = True
                End If
            End If
        End If
exit1:
        ' On every failed path that reaches this label, the HTTP client is dropped so the next
        ' call starts fresh.
        If Not connectWFR Then flObject(mtChannel).bHttpClient = Nothing
        connectWFR = connectWFR

    End Function
    Public Sub DisconnectWFR()
        Dim wasQuit As Boolean = isQuit
        Dim wasEscape As Boolean = isEscape

        If Not catRemoteTMactive Then Exit Sub
        ' postCommandWFR returns at once while either flag is set, so both are cleared to let the
        ' logout go out. They are restored afterwards.
        isQuit = False
        isEscape = False

        mtChannel = getFileNumberToDisk()
        If flObject(mtChannel).bHttpClient IsNot Nothing Then
            If Not flObject(mtChannel).bStatus = -1 Then postCommandWFR(25, "")
            flObject(mtChannel).bHttpClient = Nothing
            flObject(mtChannel).bStatus = 0
        End If
        isQuit = wasQuit
        isEscape = wasEscape

    End Sub
    Public Sub quickCountLines()
        Dim apix As Int32
        ' In tagged mode only startEntryTag occurrences are counted. fnPtr(fnNb, 7) is added to,
        ' never reset here, so the caller must zero it.
        If fnPtr(fnNb, 5) Then
            apix = instrTag(1, dataBlock, startEntryTag, 0)
            While apix > 0
                fnPtr(fnNb, 7) += 1
                apix = instrTag(apix + 3, dataBlock, startEntryTag, 0)
            End While
            Exit Sub
        End If
        ' These replacements change dataBlock itself: lines starting "199" become "200", and a
        ' space or carriage return before "20" is normalised so every counted line starts with a
        ' line feed and "20".
        If InStr(dataBlock, vbLf & "199") > 0 Then dataBlock = Replace(dataBlock, vbLf & "199", vbLf & "200")
        If InStr(dataBlock, vbLf & " 20") > 0 Then dataBlock = Replace(dataBlock, vbLf & " 20", vbLf & "20")
        If InStr(dataBlock, vbCr & "20") > 0 Then dataBlock = Replace(dataBlock, vbCr & "20", vbLf & "20")
        ' A block starts on a line of its own, with no line feed before its first line.
        If Left(dataBlock, 2) = "20" Then fnPtr(fnNb, 7) += 1
        apix = InStr(dataBlock, vbLf & "20")
        While apix > 0
            fnPtr(fnNb, 7) += 1
            ' The search resumes three characters past each match, which is past the line feed and
            ' "20" just found.
            apix = InStr(apix + 3, dataBlock, vbLf & "20")
        End While
    End Sub

    Public Function countLinesIn(theBlock As String, maxCount As Integer) As Integer
        Dim j As Integer = 0

        Dim Cdata As Integer = 0
        ' The block is rewritten with ListReplace's replacement list and its repeated spaces are
        ' collapsed before the split on line feeds. The caller's string is passed ByVal and so
        ' stays unchanged.
        ListReplace(theBlock, ",^009 :,^009,^009^009^009:^009,^013^010:^010,^013:^010,^010^010:,^010,:", CompareMethod.Binary)
        StripMultipleSpaces(theBlock)
        ' zh is shared and is overwritten on every call.
        zh = Split(theBlock, vbLf)

        For i As Integer = 0 To UBound(zh)
            ' Counting stops once maxCount lines that lineStatusAndSplit rates above zero have
            ' been found.
            If Cdata >= maxCount Then Exit For
            trimWhiteSpaces(zh(i), "")
            j = lineStatusAndSplit(zh(i), False)
            If j > 0 Then Cdata += 1
        Next i
        countLinesIn = Cdata
    End Function

    Public Function postCommandWFR(thatCommand As Integer, theParameter As String) As String
        Dim newBusLine As String = ""
        Dim paraLine As String = ""
        Dim j As Integer, k As Integer
        Dim fileLine1 As String = ""
        Dim checkString As String = ""
        Dim newURL As String
        Dim maxLength As Integer = 100
        Dim toSend As String = ""
        Dim hashString As String = ""
        Dim hashNumber As Long
        Dim replyJSON As String = ""

        If theParameter Is Nothing Then theParameter = ""
        ' isPcom guards against re-entry. A nested call made while a request is in flight returns
        ' "" without sending.
        If isEscape Or isQuit Or isPcom Then Return ""
        isPcom = True
        cmdStatus = ""

        If Len(fileURL) < 7 Then makeURL("")
        ' The session id is computed once. It is a product of (character code − 31, at least 1)
        ' over the first four characters of the name, the first three of CurDir, and the last
        ' three of a name-based string. Products above 9999999 are reduced modulo 12351 or 12341.
        ' Example: "ab" gives 66 × 67 = 4422 after two steps.
        If Len(fileSessionId) < 1 Then
            hashNumber = 1
            If Len(fileName(fnNb, 0)) < 3 Then
                checkString = Mid(fileName(fnNb, 0), 8) & fileName(fnNb, 0) & "XXX"
            Else
                checkString = fileName(fnNb, 0) & "XXX"
            End If
            For j = 1 To checkString.Length
                k = Asc(Mid(checkString, j, 1)) - 31
                If k < 1 Then k = 1
                hashNumber *= k
                If hashNumber > 9999999 Then hashNumber = hashNumber Mod 12351
                If j > 3 Then Exit For
            Next
            checkString = CurDir()
            If checkString.Length < 10 Then checkString = checkString & Space(10)
            For j = 1 To 3
                k = Asc(Mid(checkString, j, 1)) - 31
                If k < 1 Then k = 1
                hashNumber *= k
                If hashNumber > 9999999 Then hashNumber = hashNumber Mod 12341
            Next
            checkString = Mid(fileName(fnNb, 0), 12) & fileName(fnNb, 5) & "XXX"
            For j = checkString.Length - 2 To checkString.Length
                k = Asc(Mid(checkString, j, 1)) - 31
                If k < 1 Then k = 1
                hashNumber *= k
                If hashNumber > 9999999 Then hashNumber = hashNumber Mod 12341
            Next
            fileSessionId = hashNumber
        End If

        mtChannel = getFileNumberToDisk()
        Dim stringTime As String
        stringTime = Right(DateTime.UtcNow.Ticks, 2)
        ' Two calls within the same tick are spaced by a 10 ms wait.
        If flObject(mtChannel).bLastCall = DateTime.UtcNow.Ticks Then waitMilliSeconds(10)
        flObject(mtChannel).bLastCall = DateTime.UtcNow.Ticks

        Randomize(10)
        nowTime = "/?now=" & Replace(Rnd(), ".", "") & CStr(Now.DayOfYear)
        ' Separators from Rnd's decimal point are stripped, so only digits follow "now=". The day
        ' of year is then appended.
        If InStr(nowTime, ",") > 0 Then nowTime = Replace(nowTime, ",", "")

        If Len(theParameter) > 0 Then paraLine = paraLine & "&para=" & theParameter

        toSend = fileURL & nowTime
        checkString = ""
        hashString = Net.WebUtility.UrlEncode(theParameter)

        toSend = toSend & "&cmd=" & thatCommand
        ' The URL-encoded parameter is capped at 1800 characters.
        If hashString.Length > 0 Then toSend = toSend & "&para=" & Mid(hashString, 1, 1800)
        hashString = ""
        ' hashNumber is reused as a flag. It is zero unless the command is 25, 22, 43, 49 or 50,
        ' or the URL asks for status. Example: command 2 finds no " 2 " in the list.
        hashNumber = InStr(" 25 22 43 49 50 ", " " & thatCommand & " ") + InStr(1, fileURL, "getstatus", vbTextCompare)

        If hashNumber = 0 Then
            If ACcache <> "X" And httpTimer.Length > 2 Then
                ' The first four characters of "HH:mm" form a ten-minute slot, such as "14:3" for
                ' 14:37. So the cmd=43 probe runs at most once per slot, and only when ACcache is
                ' not "X".
                If InStr(httpTimer, Now.ToString("HH:mm").Substring(0, 4)) = 0 Then
                    httpTimer = Now.ToString("HH:mm").Substring(0, 4)
                    checkString = requestHttpAsync(fileURL & nowTime & "&cmd=43", "From:" & fileSessionId, False, "", mtChannel, False).Result
                    If Val(Mid(checkString, 1, 3)) <> 1 And
                    InStr(checkString, "000") = 0 And
                    InStr(checkString, "[") = 0 Then
                        ' An error occured, reset flags
                        If isDebugger Then MsgBox(fileURL & " was reset.")
                        isEscape = False : isQuit = False : ACcache = "X" : isPcom = False
                        connectWFR()
                    End If
                    ' connectWFR clears isPcom through its own nested post, so the flag is set
                    ' again for the rest of this request.
                    isPcom = True
                    ACcache = vbTab
                End If
            End If
        End If
        httpTimer = Now.ToString("HH:mm").Substring(0, 4)
        ' &cmd=22 = mem loader:
        If thatCommand = 22 Then
            fileLine1 = toSend
            ' Before a command 22 login, the same URL is sent as command 25 with its parameter cut
            ' at "&para".
            toSend = Replace(toSend, "&cmd=22", "&cmd=25")
            truncateStr(toSend, "&para", CompareMethod.Text, 0)
            checkString = requestHttpAsync(toSend, "From:" & fileSessionId, False, "", mtChannel, False).Result
            waitMilliSeconds(2)
            toSend = fileLine1
        End If
        checkString = requestHttpAsync(toSend, "From:" & fileSessionId, False, "", mtChannel, False).Result
        If flObject(mtChannel).bHttpClient Is Nothing Or flObject(mtChannel).bStatus < -1 Or isEscape Or isQuit Then httpHelp(toSend, mtChannel)
        ' A status of -3 from httpHelp skips all reply handling.
        If flObject(mtChannel).bStatus < -2 Then
        Else
            tmTUs(21) = checkString
            If InStr(" 15 ", " " & thatCommand & " ") > 0 Then
                ' OK, we got enough to start, load more
                hashString = ""
                j = 2
                ' Command 15 then pulls up to j + 1 chunks of 60000. That is 3 chunks normally, 5
                ' above 50 million characters and 9 above 200 million. It stops on a chunk shorter
                ' than 20 characters or on a chunk already received.
                If flObject(fnNb).bFileLenChars > 50000000 Then j = 4
                If flObject(fnNb).bFileLenChars > 200000000 Then j = 8
                If thatCommand = 80 Then
                    j = j * 2
                End If
                fileLine1 = "" : checkString = ""
                For k = 0 To j
                    fileLine1 = requestHttpAsync(fileURL & nowTime & "&getdata=60000", "From:" & fileSessionId, False, "", mtChannel, False).Result
                    If fileLine1.Length < 20 Then Exit For
                    If InStr(checkString, fileLine1) = 0 Then checkString = checkString & fileLine1 & " " Else Exit For
                Next
                If flObject(mtChannel).bHttpClient Is Nothing Or
                    flObject(mtChannel).bStatus < -1 Or isEscape Or isQuit Then checkString = ""
            End If
            ' A short reply containing "[" is a status result and is kept as cmdStatus.
            If checkString.Length < 16 Then
                k = InStr(checkString, "." & thatCommand & ".")
                If thatCommand = 22 Then k = 1
                j = InStr(checkString, "[") ' If status = result
                If j > 0 Then cmdStatus = checkString
            End If
            If busFormDialogName = "wfserver" And cmdStatus.Length < 2 _
                Then cmdStatus = requestHttpAsync(fileURL & nowTime & "&getstatus", "From:" & fileSessionId, False, "", mtChannel, False).Result
            ' For the listed commands a separate status request is made when no usable cmdStatus
            ' was collected.
            If InStr(" 1 2 3 4 7 9 10 11 12 16 17 22 25 27 29 32 33 34 36 40 41 42 43 44 45 46 47 48 52 53 56 58 59 60 63 64 65 70 71 76 78 ", " " & thatCommand & " ") > 0 And cmdStatus.Length < 3 _
            Then cmdStatus = requestHttpAsync(fileURL & nowTime & "&getstatus", "From:" & fileSessionId, False, "", mtChannel, False).Result


        End If

        isPcom = False
        ' newBusLine is never filled here, so the status label is cleared.
        Solnorix.ToolStripStatusLabel1.Text = newBusLine
        ' findText(10) = "PCOM" limits this to one disconnect, reconnect and resend of the same
        ' command. The recursive call sees the marker and does not retry again.
        If flObject(mtChannel).bStatus > -2 And findText(10) <> "PCOM" And checkString.Length < 20 _
            And InStr(1, checkString, "not connected", vbTextCompare) > 0 Then
            If isDebugger Then MsgBox("Not connected, attempting to reconnect")
            findText(10) = "PCOM" : isEscape = False : isQuit = False : flObject(mtChannel).bStatus = 0 : isPcom = False
            DisconnectWFR()
            waitMilliSeconds(10)
            findText(10) = "PCOM" : isEscape = False : isQuit = False : flObject(mtChannel).bStatus = 0 : isPcom = False
            connectWFR()
            checkString = postCommandWFR(thatCommand, theParameter)
            findText(10) = ""
        End If
        If checkString Is Nothing Then checkString = ""
        Return checkString
    End Function

    Public Function getReplyFromHTTP() As String
        waitMilliSeconds(1)
        ' Passing 1 makes waitMilliSeconds run a single event pass before the channel's last
        ' returned data is read. Nothing there gives "".
        If flObject(getFileNumberToDisk()).bDataReturn Is Nothing Then Return "" Else Return flObject(getFileNumberToDisk()).bDataReturn

    End Function

    Public Function inStrTransUnit(ByVal strT As String) As Integer
        Dim k As Integer
        Dim gtPos As Integer
        ' The id string kept includes the leading space and both quotes, for example ' id="42"'.
        ' The search for the closing quote starts at 6, just after ' id="'.
        Dim ATU As Integer = InStr(strT, " id=""")
        If ATU = 0 Then Return 0
        Dim idStr As String = Mid(strT, ATU)
        k = InStr(6, idStr, """")
        idStr = Mid(idStr, 1, k)
        ATU = InStr(dataBlock, "<trans-unit")
        Do While ATU > 0
            gtPos = InStr(ATU, dataBlock, ">")
            ' A match counts only if it lies before the first ">" after the start of that
            ' trans-unit, so ids inside the unit's content are ignored. The result is the position
            ' of "<trans-unit", or 0.
            k = InStr(ATU, dataBlock, idStr)
            If k > 0 And k < gtPos Then Return ATU
            ATU = InStr(ATU + 3, dataBlock, "<trans-unit")
        Loop
        Return 0
    End Function
    Public Sub httpHelp(theURL As String, theChannel As Integer)
        ' Disconnects only failed Async HTTP request, so connection to WFR does not break
        Dim ix As Integer = InStr(theURL, "now=")
        Dim ux As Integer = InStr(ix + 1, theURL, "&")

        ' The "now=" value and the "/?" before it are removed, so "…/tm/?now=123&cmd=5" becomes
        ' "…/tm/?cmd=5".
        If ix > 2 And ux > ix Then theURL = Mid(theURL, 1, ix - 2) & "?" & Mid(theURL, ux + 1)
        ' The probe (cmd 43) and command 25 are exempt and never close the channel.
        Dim isExempt As Boolean = (InStr(theURL, "cmd=43") + InStr(theURL, "cmd=25")) > 0
        theURL = Mid(theURL, 1, 60) & "~~returned an error."

        If Not isExempt Then

            ' The help dialog is shown only while the status is above -3. After this the status is
            ' -3, so repeated failures stay silent until the status is reset.
            If flObject(theChannel).bStatus > -3 Then
                ix = showHelp(-1, "HTTP error on URL", theURL, MsgBoxStyle.OkOnly, "https://docs.example/PlusTools/PlusTools_Documentation.html#WFStm")
            End If
            flObject(theChannel).bHttpClient = Nothing
            flObject(theChannel).bStatus = -3
        End If
    End Sub
    Public Sub waitMilliSeconds(mSecs As Integer, Optional ByVal noBlock As Boolean = False)
        ' A nested call while events are being pumped returns at once without waiting.
        If isDoingEvents Then Exit Sub
        isDoingEvents = True
        Dim wasTimerStarted As Boolean = timerIsStarted
        Dim nX As Double
        Dim fileNb As Integer = mtChannel, fnPtrIX As Integer = fnNb
        Dim tmp As Integer = 0
        Dim wasPcom As Boolean = isPcom
        Dim wasBlock As Boolean = blockEvents
        Dim wasGridBusy As Boolean = isGridBusy
        Dim wasKeyDown As Boolean = isGridKeyDown
        Dim wasBusy As Boolean = vbBusy


        ' The deadline is in milliseconds since midnight: ticks modulo one day (864000000000)
        ' divided by 10000. A deadline past midnight is never reached by the wrapped clock, so the
        ' 100000-pass cap ends the wait instead.
        nX = ((Now().Ticks Mod 864000000000) / 10000) + mSecs
        Do
            If noBlock Then
                isPcom = False : blockEvents = False : isGridKeyDown = False
                isGridBusy = False : vbBusy = False
            Else
                ' The busy flags are set again before each pass, and fnNb and mtChannel are
                ' restored, because event handlers run by DoEvents may change them.
                isPcom = True : blockEvents = True : isGridKeyDown = True
                isGridBusy = True : vbBusy = True
            End If

            fnNb = fnPtrIX
            mtChannel = fileNb
            Application.DoEvents()
            tmp += 1
            ' After 12 passes, every tenth pass sleeps 1 ms to yield the processor.
            If tmp > 12 Then If tmp Mod 10 = 1 Then Threading.Thread.Sleep(1)
            If ((Now().Ticks Mod 864000000000) / 10000) > nX Then Exit Do
            ' A 1 ms wait always makes exactly one DoEvents pass.
            If tmp > 100000 Or mSecs = 1 Then Exit Do
        Loop
        isPcom = wasPcom
        blockEvents = wasBlock
        isGridKeyDown = wasKeyDown
        vbBusy = wasBusy
        isGridBusy = wasGridBusy
        fnNb = fnPtrIX
        mtChannel = fileNb
        isDoingEvents = False
        ' The main form's Timer1 is started again if it had been running when the wait began.
        If wasTimerStarted Then
            Solnorix.Timer1.Start() : timerIsStarted = True
        End If
    End Sub


End Module
