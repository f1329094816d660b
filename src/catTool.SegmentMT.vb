' Handles the machine-translation side of segment editing and the suggestion popup, and writes
' segments into the source and target web browsers. doMachineTranslate saves the global busy,
' event, key and channel flags, then either collects a finished reply (MTstatus 2) into mtTUs or
' sends the prepared source. After a reply in manual mode it calls preQueryNextSegment to request
' the next untranslated trans-unit ahead of time. Suggestions in tmTUs and mtTUs are strings with
' a three-character prefix and tab or Chr(3) separators: getTargetFromMtedTU extracts the target,
' getTUparams builds the description kept in each grid row's Tag, and showTUsinPopup feeds both
' lists through addTU2DataGridView1. The two browser writers write the full page once, marking the
' browser Tag "X", and afterwards replace only the contents of the element with id "seg".
Partial Public Module catTool


    ''' <summary>
    ''' Every exit path restores the four saved values, so callers find the flags and mtChannel as
    ''' they left them. wholeDocument selects sourceChunkToMT rather than sourceAsSeenInBrowser as
    ''' the text to send, and displayInPopup shows a stored reply only when a single segment is
    ''' being translated.
    ''' </summary>
    Public Sub doMachineTranslate(wholeDocument As Boolean, displayInPopup As Boolean)
        Dim translatedSegment As String = ""
        Dim oldVBbusy As Boolean = vbBusy
        Dim oldblockEvents As Boolean = blockEvents
        Dim oldKeyPressed As Boolean = dgvKeyPressed
        Dim oldMTchannel As Integer = mtChannel
        vbBusy = True : blockEvents = True : dgvKeyPressed = True
        ' A Nothing entry becomes empty, so the Length and InStr checks below cannot fail on it.
        If mtTUs(mtChannel) Is Nothing Then mtTUs(mtChannel) = ""
        If MTstatus(mtChannel) = 2 Then
            ' A filled entry that is not the "Waiting for server…" placeholder means the reply is
            ' already stored, so it is not fetched a second time.
            If mtTUs(mtChannel).Length > 0 And InStr(mtTUs(mtChannel), "Waiting for server…") = 0 Then
                mtChannel = oldMTchannel : vbBusy = oldVBbusy : blockEvents = oldblockEvents : dgvKeyPressed = oldKeyPressed : Exit Sub
            End If
            translatedSegment = getMachineTranslate()
            ' autoMode -2 is reset to 0 and the call ends without storing the reply.
            If autoMode = -2 Then autoMode = 0 : mtChannel = oldMTchannel : vbBusy = oldVBbusy : blockEvents = oldblockEvents : dgvKeyPressed = oldKeyPressed : Exit Sub
            ' Replies of one character or less are dropped.
            If translatedSegment.Length > 1 Then
                If autoMode = 5 Then
                    ' autoMode 5 appends each reply as its own line to targetDocAfterMT instead of
                    ' making it a suggestion.
                    targetDocAfterMT = targetDocAfterMT & translatedSegment & " " & vbNewLine
                Else
                    If firstMTindex < 0 Then firstMTindex = mtChannel
                    ' The two-character name keeps the prefix six characters long, which
                    ' getTargetFromMtedTU relies on: name "AB" and text "Hallo" give "MT AB
                    ' Hallo", a tab, then "Hallo", and cutting six characters and stopping at the
                    ' tab returns "Hallo".
                    mtTUs(mtChannel) = "MT " & mtProperties(mtChannel).mtName & " " & translatedSegment & vbTab & translatedSegment
                    MTstatus(mtChannel) = 3
                    If Not wholeDocument And displayInPopup Then showTUsinPopup(True)
                End If
            End If
            mtChannel = oldMTchannel
            ' In any automatic mode the call ends after collecting; only autoMode 0 goes on to the
            ' prefetch or send branch.
            If autoMode <> 0 Then vbBusy = oldVBbusy : blockEvents = oldblockEvents : dgvKeyPressed = oldKeyPressed : Exit Sub
        End If
        ' Can we search for translations already inhouse while waiting for pretranslations by the server?
        If translatedSegment.Length > 0 And Not wholeDocument And Not catSingleMTquery And autoMode = 0 Then
            mtChannel = oldMTchannel
            MTfetches(mtChannel) = 0
            If MTstatus(mtChannel) = 3 Then
                ' Status 5 is neither 1 nor 3, so the send branch below skips this channel in
                ' later calls.
                If Not preQueryNextSegment() Then MTstatus(mtChannel) = 5
            End If
            mtChannel = oldMTchannel
        Else
            ' Only status 1 or 3 may send; with status 1 in manual mode the current segment ID is
            ' recorded in currentMTid first.
            If MTstatus(mtChannel) = 1 Or MTstatus(mtChannel) = 3 Then
                If autoMode = 0 Then
                    If MTstatus(mtChannel) = 1 Then currentMTid = currentSegmentID
                End If
                ' The prepared text is cached in mtSourcePreppedForMT and reused while it is
                ' non-empty.
                If Len(mtSourcePreppedForMT) < 1 Then
                    If Not wholeDocument Then
                        mtSourcePreppedForMT = prepareTagsForMT(sourceAsSeenInBrowser.Trim)
                    Else
                        mtSourcePreppedForMT = prepareTagsForMT(sourceChunkToMT.Trim)
                    End If
                End If
                sendMachineTranslate(mtSourcePreppedForMT)
            End If
        End If
        mtChannel = oldMTchannel : vbBusy = oldVBbusy : blockEvents = oldblockEvents : dgvKeyPressed = oldKeyPressed
    End Sub

    ''' <summary>
    ''' Returns True only when a request was sent, with the prepared text left in preFetchSource. Up
    ''' to three trans-units after the current entry are examined: units marked untranslatable are
    ''' passed over, and the first other unit is sent when its target is empty and its source has
    ''' text; any other case ends the scan with nothing sent.
    ''' </summary>
    Public Function preQueryNextSegment() As Boolean
        Dim cnt As Integer = 0
        Dim mark As Integer = 0
        Dim endMark As Integer = 0
        If autoMode <> 0 Then Return False
        mark = InStr(dataBlock, thisEntryXlfIdx)
        preFetchSource = ""
        ' The loop also stops as soon as preFetchSource holds two or more characters, that is,
        ' once a source has been accepted.
        While cnt < 3 And mark > 0 And preFetchSource.Length < 2
            ' The search starts ten characters past the previous mark, so the opening tag already
            ' found is not matched again.
            mark = instrTag(mark + 10, dataBlock, "<trans-unit", 0)
            If mark > 0 Then
                If mark > 0 Then
                    endMark = InStr(mark, dataBlock, "</trans-unit>")
                Else
                    Exit While
                End If
            Else
                Exit While
            End If
            Dim theTU As String
            If mark > 0 And endMark > mark Then
                ' 13 is the length of "</trans-unit>", so the slice includes the closing tag.
                theTU = Mid(dataBlock, mark, endMark - mark + 13)
            Else
                theTU = ""
            End If
            If InStr(theTU, """untranslatable""") = 0 Then
                ' Collapsing spaces, then removing line breaks and the spaces or tabs between
                ' tags, gives grabPairedTag compact markup to search.
                StripMultipleSpaces(theTU)
                ' Locate the target
                ListReplace(theTU, ",^013^010:,^013:,^010:,> <:><,>^009<:><", CompareMethod.Binary)
                Dim atTag As String = "<target"
                Dim tagPos As Integer = 0
                Dim theTarget As String = grabPairedTag(theTU, atTag, tagPos, 1, False)
                ' A result of ten characters or less counts as no target; otherwise the opening
                ' tag up to its first ">" is cut away and the rest is converted to plain text.
                If theTarget.Length > 10 Then
                    theTarget = Replace(theTarget, "</source>", "")
                    endMark = InStr(theTarget, ">")
                    If endMark > 0 Then
                        theTarget = Mid(theTarget, endMark + 1)
                    End If
                    If theTarget.Length > 0 Then theTarget = convert_XLF_to_Text(theTarget)
                Else
                    theTarget = ""
                End If
                ' Now we read the source
                atTag = "<source"
                tagPos = 0
                preFetchSource = grabPairedTag(theTU, atTag, tagPos, 1, False)
                ' grabbing the (nonempty) source text
                If preFetchSource.Length > 10 Then
                    preFetchSource = Replace(preFetchSource, "</source>", "")
                    endMark = InStr(preFetchSource, ">")
                    If endMark > 0 Then
                        preFetchSource = Mid(preFetchSource, endMark + 1)
                    End If
                End If
                ' A unit that already has a target, or has no source text, stops the scan instead
                ' of being skipped.
                If preFetchSource.Length > 1 And theTarget.Length < 1 Then
                    ' The source goes through the same prepareTagsForMT step that
                    ' doMachineTranslate applies to the live segment.
                    preFetchSource = tagXLIFFSegment_To_Display(preFetchSource, 0, 0, False)
                    preFetchSource = prepareTagsForMT(preFetchSource.Trim)
                Else
                    preFetchSource = ""
                    Exit While
                End If
            End If
            cnt += 1 : mark += 10
        End While
        If preFetchSource.Length > 0 Then
            sendMachineTranslate(preFetchSource) : Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' A leading "MT ", "TM " or "RT " drops the first six characters; the rest is then cut at the
    ''' first tab, Chr(3) and carriage return in turn, so "TM 99 Haus", a tab, then more text gives
    ''' "Haus".
    ''' </summary>
    Public Function getTargetFromMtedTU(theSeg As String) As String
        If InStr(",MT ,TM ,RT ,", Mid(theSeg, 1, 3)) > 0 Then theSeg = Mid(theSeg, 7)
        Dim endMark As Integer = InStr(theSeg, vbTab)
        If endMark > 0 Then theSeg = Mid(theSeg, 1, endMark - 1)
        endMark = InStr(theSeg, Chr(3))
        If endMark > 0 Then theSeg = Mid(theSeg, 1, endMark - 1)
        endMark = InStr(theSeg, vbCr)
        If endMark > 0 Then theSeg = Mid(theSeg, 1, endMark - 1)
        Return theSeg.Trim
    End Function

    ''' <summary>
    ''' Cell 0 gets a label, cell 1 the target, and the row Tag the getTUparams description, Chr(3)
    ''' and the full target. A row whose label and text start match, or which still shows "Waiting
    ''' for server…", is overwritten; otherwise a row is appended while the grid has fewer than ten.
    ''' </summary>
    Public Sub addTU2DataGridView1(theAC As String, iIdx As Integer)
        Dim myCounter As Integer = 0
        Dim str0 As String = ""
        Dim target As String = ""
        If Solnorix.DataGridView1.Columns.Count < 2 Then Return
        zg = New String(1) {}
        zg(1) = getTargetFromMtedTU(theAC)
        target = zg(1)
        ' The default label is characters four to six, such as "AB " from "MT AB Hallo"; str0
        ' keeps it for matching even when a button caption replaces the label.
        zg(0) = Mid(theAC, 4, 3)
        str0 = zg(0)
        If catModels > 0 Then
            ' The character two places after "[id=" is read, so "[id=X3]" gives 3; values 1 to 5
            ' map to tButton9 to tButton13, whose caption becomes the label when visible and whose
            ' width plus 2 can raise catWidestModel.
            myCounter = InStr(mtProperties(iIdx).mtDef, "[id=")
            If myCounter > 0 Then
                Dim theNumber As String = Mid(mtProperties(iIdx).mtDef, myCounter + 5, 1)
                myCounter = safeIntVal(theNumber)
            End If
            If myCounter > 0 And myCounter < 6 Then
                myCounter += 8
                If Solnorix.Controls("tButton" & myCounter).Visible Then
                    zg(0) = Solnorix.Controls("tButton" & myCounter).Text
                    If Solnorix.Controls("tButton" & myCounter).Width + 2 > catWidestModel Then catWidestModel = Solnorix.Controls("tButton" & myCounter).Width + 2
                End If
            End If
        End If
        ' The label work above runs first, but no row is written for an empty target.
        If Len(zg(1)) < 1 Then Exit Sub
        If charsPerLineInPopup > 10 Then
            ' With 40 characters per line, text longer than 80 characters keeps 80 plus an
            ' ellipsis; only cell 1 is shortened, the Tag keeps the full target.
            If charsPerLineInPopup * 2.0F < zg(1).Length Then
                zg(1) = Mid(zg(1), 1, CInt(charsPerLineInPopup * 2.0F)) & "…"
            End If
        End If
        ' For RT entries the label is "R" plus characters five and six, or "R💯" with a hair space
        ' for "RT 100".
        If InStr(theAC, "RT") = 1 Then
            If InStr(theAC, "RT 100") = 1 Then
                zg(0) = "R💯" & ChrW(&H200A)
            Else
                zg(0) = "R" & Mid(theAC, 5, 2)
            End If
            str0 = zg(0)
        End If
        For myCounter = 0 To Solnorix.DataGridView1.Rows.Count - 1
            If InStr(Solnorix.DataGridView1.Rows(myCounter).Cells(0).Value.ToString, zg(0)) = 1 _
                Or InStr(Solnorix.DataGridView1.Rows(myCounter).Cells(0).Value.ToString, str0) = 1 Then
                If InStr(Solnorix.DataGridView1.Rows(myCounter).Cells(1).Value.ToString, zg(1)) = 1 _
                    Or InStr(Solnorix.DataGridView1.Rows(myCounter).Cells(1).Value.ToString, "Waiting for server…") > 0 Then

                    Solnorix.DataGridView1.Rows(myCounter).Cells(1).Value = zg(1)
                    Solnorix.DataGridView1.Rows(myCounter).Tag = getTUparams(theAC, True) & Chr(3) & target
                    Solnorix.DataGridView1.Rows(myCounter).Cells(0).Value = zg(0)
                    ' -1 survives Exit For and tells the check below that a row was updated.
                    myCounter = -1 : Exit For
                End If
            End If
        Next
        If Not myCounter = -1 And Solnorix.DataGridView1.Rows.Count < 10 Then
            Solnorix.DataGridView1.Rows.Add(zg)
            myCounter = Solnorix.DataGridView1.Rows.Count - 1
            Solnorix.DataGridView1.Rows(myCounter).Tag = getTUparams(theAC, True) & Chr(3) & target
        End If
    End Sub


    ''' <summary>
    ''' The top TM entry wins when "100", or failing that "💯", appears within its first seven
    ''' characters; otherwise the first non-empty MT entry among channels 0 to 19 is used, and a
    ''' placeholder still waiting for the server yields "".
    ''' </summary>
    Public Function getHighestMatch() As String
        Dim getReady As String = ""
        Dim myCounter As Integer = InStr(tmTUs(0), "100")
        Dim xCounter As Integer = 0
        If myCounter = 0 Or myCounter > 8 Then myCounter = InStr(tmTUs(0), "💯")
        If myCounter > 0 And myCounter < 8 Then
            getReady = getTargetFromMtedTU(tmTUs(0))
            Return getReady
        End If
        For xCounter = 0 To 19
            If Len(mtTUs(xCounter)) > 0 And getReady.Length < 1 Then
                getReady = getTargetFromMtedTU(mtTUs(xCounter)) : Exit For
            End If
        Next
        If InStr(getReady, "Waiting for server…") > 0 Then Return ""
        Return getReady
    End Function

    ''' <summary>
    ''' Anything from Chr(2) onward is dropped first. An "MT " entry returns the text after "MT "
    ''' without header, or "Machine Translation by " plus the channel id from its fourth character;
    ''' other entries list date, user, count and up to four non-empty attributes.
    ''' </summary>
    Public Function getTUparams(theTU As String, withHeader As Boolean) As String
        If InStr(theTU, Chr(2)) > 0 Then theTU = Mid(theTU, 1, InStr(theTU, Chr(2)) - 1)
        Dim aPos As Integer = 0
        Dim theReply As String
        aPos = InStr(theTU, Chr(3))
        ' Without a Chr(3), aPos is 0 and the whole entry is split on tabs.
        Dim params() As String = Split(Mid(theTU, aPos + 1), vbTab)
        If InStr(theTU, "MT ") = 1 Then
            If Not withHeader Then
                theReply = Mid(theTU, 4)
            Else
                For aPos = 0 To 14
                    ' Only the first 15 channels are searched, matching their name against
                    ' characters four and five of the entry.
                    If mtProperties(aPos).mtName = Mid(theTU, 4, 2) Then
                        theTU = findIniParam(mtProperties(aPos).mtDef, "[id=", "]")
                        ' The padding is needed because the id is shown from its fourth character,
                        ' so this prints "Solnorix".
                        If freeMTname.Length > 0 And InStr(1, mtProperties(aPos).mtDef, freeMTname, vbTextCompare) > 0 Then theTU = "XXXSolnorix"
                        theReply = "Machine Translation by " & Mid(theTU, 4)
                        GoTo skipThis
                    End If
                Next
                ' No channel name matched, so the entry is returned as cut at Chr(2).
                theReply = theTU
            End If
        Else
            ' Fewer than six tab-separated fields is reported rather than indexed.
            If params.Length < 6 Then
                theReply = "Malformed Translation Unit!"
            Else
                theReply = "Date: " & params(0) & " • User: " & params(1) & " • Cnt: " & params(2)
                For aPos = 7 To 10 ' arbitrary end, to avoid large TU to slow down things.
                    If aPos < params.Length Then If Len(params(aPos)) > 0 Then theReply &= " • Att" & aPos - 6 & ": " & params(aPos)
                Next
                If withHeader Then
                    theReply = "Translation Memory Unit.  " & theReply
                Else
                    theReply = theReply
                End If
            End If
        End If
skipThis:
        Return theReply
    End Function


    ''' <summary>
    ''' Rows are cleared only while the grid is hidden, so a visible popup keeps its rows and
    ''' addTU2DataGridView1 updates them in place. TM entries are added until the first one shorter
    ''' than ten characters, skipping case-insensitive duplicates tracked in the tab-delimited
    ''' curlist; then every non-empty MT entry is added.
    ''' </summary>
    Public Sub showTUsinPopup(onlyMT As Boolean)
        Dim curlist As String = vbTab
        Dim myCounter As Integer
        Dim txCounter As Integer = 0
        If Not Solnorix.DataGridView1.Visible Then Solnorix.DataGridView1.Rows.Clear()
        suggestionRowIdx = Solnorix.getSelectedCellRowIndex(Solnorix.DataGridView1)
        If Not onlyMT Then
            For myCounter = 0 To 19
                If tmTUs(myCounter).Length < 10 Then Exit For
                If InStr(1, curlist, tmTUs(myCounter) & vbTab, vbTextCompare) = 0 Then
                    addTU2DataGridView1(tmTUs(myCounter), myCounter)
                    curlist &= tmTUs(myCounter) & vbTab
                    txCounter += 1
                End If
            Next
        End If
        For myCounter = 0 To 19
            If Len(mtTUs(myCounter)) > 0 Then
                addTU2DataGridView1(mtTUs(myCounter), myCounter)
                curlist &= mtTUs(myCounter) & vbTab
                txCounter += 1
            End If
        Next
        ' The popup opens only when at least one entry was added.
        If txCounter > 0 Then acListType = 1 : showPopup(suggestionRowIdx)
    End Sub
    ''' <summary>
    ''' srcRawWords is split after tag removal and space collapsing; srcWords is split after every
    ''' character of listOfNonLetters has also been deleted.
    ''' </summary>
    Public Sub getWordsFromString(theString As String)
        ' remove all PlusTools tags to define Clean Words
        If InStr(theString, lessThan) > 0 Then theString = removePlusToolsTags(theString, False)
        ' let's first remove the action tags, which may damage words compositions
        If InStr(theString, "&t") > 0 Then theString = removeWFCTags(theString)
        If InStr(theString, "&f") > 0 Then theString = removeWFCTags(theString)
        If InStr(theString, "  ") > 0 Then StripMultipleSpaces(theString)
        srcRawWords = Split(theString, " ")

        ' remove all nonLetters
        Dim lungo As Integer = listOfNonLetters.Length
        For ixCounter As Integer = 1 To lungo
            If InStr(theString, Mid(listOfNonLetters, ixCounter, 1)) > 0 Then theString = Replace(theString, Mid(listOfNonLetters, ixCounter, 1), "")
        Next
        srcWords = Split(theString, " ")
    End Sub

    ''' <summary>
    ''' Channels 0 to 22 are reset. Active definitions get an empty entry, zero wait and status 1,
    ''' except that status 2 is kept; inactive ones get status 0, which the send branch of
    ''' doMachineTranslate ignores.
    ''' </summary>
    Public Sub resetMTparams()
        For myCounter As Integer = 0 To 22
            If InStr(mtProperties(myCounter).mtDef, "[active=yes") > 0 Then
                mtTUs(myCounter) = ""
                If Not MTstatus(myCounter) = 2 Then MTstatus(myCounter) = 1
                mtWait(myCounter) = 0
            Else
                MTstatus(myCounter) = 0
            End If
        Next
    End Sub

    ''' <summary>
    ''' autoMode 6 returns at once. Otherwise the edit is committed unless the timed key code is 27
    ''' (Escape), MT state is reset and the grid hidden; a full close also hides both browsers and
    ''' restores the toolbar and UI.
    ''' </summary>
    Public Sub endTranslation(Optional tempClose As Boolean = False)
        ' temporary close, say for showing Settings, or real close after typing &esc;
        If autoMode = 6 Then Exit Sub
        ' These flags are cleared before afterEditEntry runs, and blockEvents is set again
        ' afterwards while the grid and browsers are hidden.
        vbBusy = False : isGridKeyDown = False : isGridBusy = False : blockEvents = False
        If timedKeyCode <> 27 Then afterEditEntry(True)
        resetMTparams()
        suspendDisplay = False
        vbBusy = False : isGridKeyDown = False : isGridBusy = False
        blockEvents = True
        Solnorix.makeGridView1Visible(False)
        If Not tempClose Then
            Solnorix.selectCell() : Solnorix.WebBrowserSource.Visible = False : Solnorix.WebBrowserTarget.Visible = False
            Solnorix.removeWebBrowserHandlers("A") : Solnorix.myScrollCursor.Visible = True
            Solnorix.catShowHideUI() : Solnorix.setToolStrip(False) : translationInProgress = False
            ' The hidden browser had the focus, and Mono does not pass it on: the grid takes the keys again.
            Solnorix.setActiveControl()
        End If
        ' The timer is started with function number -37, and tButton1 to tButton14 are hidden on
        ' every close, temporary or full.
        If thisTMindex(1).Length > 2 Then updateTMIndex()
        timerFunctionNumber = -37 : Solnorix.Timer1.Start() : timerIsStarted = True : repaintProgressBar1 = True
        For myCounter As Integer = 1 To 14
            Solnorix.Controls("tButton" & myCounter).Visible = False
        Next
    End Sub
    ''' <summary>
    ''' Waits at most two rounds of 10 ms for a body, then 1 ms more; an exception such as a
    ''' Document of Nothing is swallowed, so the caller may continue before the page has loaded.
    ''' </summary>
    Public Sub waitUntilWebbrowserLoaded(thisBrowser As WebBrowser)
        Dim myCounter As Integer = 0
        Try
            While thisBrowser.Document.Body Is Nothing And myCounter < 2
                waitMilliSeconds(10, False) : myCounter += 1
            End While
        Catch ex As Exception
        End Try
        waitMilliSeconds(1, False)
    End Sub

    ''' <summary>
    ''' Only the inner HTML of the element with id "seg" changes; a missing document or element, or
    ''' any exception, leaves the page as it was.
    ''' </summary>
    Public Sub updateBrowserSeg(theWebBrowser As WebBrowser, theNewSeg As String)
        Try
            If theWebBrowser.Document IsNot Nothing Then If theWebBrowser.Document.GetElementById("seg") IsNot Nothing Then theWebBrowser.Document.GetElementById("seg").InnerHtml = theNewSeg
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' A browser Tag that is not one character long triggers a full write of theText to a blank
    ''' page, after which Tag is "X"; later calls replace only the contents of the "seg" div,
    ''' emptying it when theText has no such div or no closing tag.
    ''' </summary>
    Public Sub writeIntoWebTarget(theText As String)
        Dim theDiv As String = ""
        Dim startMark As Integer = 0
        Dim endMark As Integer = 0
        If autoMode <> 0 Then Exit Sub
        ' Don't replace the default empty ones, as being used to in case of MT pretranslation process
        If InStr(theText, vbCr) + InStr(theText, vbLf) > 0 Then
            ' Line breaks are removed and "&nbsp;" becomes character 160.
            ListReplace(theText, ",^013^010:,^013:,^010:,&nbsp;:^160,:", CompareMethod.Binary)
        End If
        blockEvents = True
        Dim myBrowser As WebBrowser = Solnorix.WebBrowserTarget
        If isDebugger Then myBrowser.ScriptErrorsSuppressed = False
        If Not myBrowser.Tag Is Nothing Then theDiv = myBrowser.Tag.ToString
        If Not theDiv.Length = 1 Then
            myBrowser.Navigate("about:blank") : waitUntilWebbrowserLoaded(Solnorix.WebBrowserTarget)
            myBrowser.Tag = "X"
            If myBrowser.Document IsNot Nothing Then myBrowser.Document.OpenNew(False) : myBrowser.Document.Write(theText)
        Else
            theDiv = grabTagWithAttribute(theText, "<div", " id=""seg""", False, 1)
            startMark = InStr(theText, theDiv)
            If Len(theDiv) < 1 Then startMark = 0
            ' startMark moves past the ">" of the opening tag: for a div tag with id "seg" at
            ' position 1, followed by Hi and a closing div, the ">" is at 14, startMark is 15,
            ' "</div>" is at 17, and Mid gives "Hi".
            If startMark > 0 Then startMark = InStr(startMark, theText, ">") + 1
            If startMark > 1 Then
                endMark = InStr(startMark, theText, "</div>", CompareMethod.Text)
            End If
            If startMark > 1 And endMark > startMark Then
                updateBrowserSeg(Solnorix.WebBrowserTarget, Mid(theText, startMark, endMark - startMark))
            Else
                startMark = 0
            End If
            If startMark = 0 Then
                updateBrowserSeg(Solnorix.WebBrowserTarget, "")
            End If
        End If
        Solnorix.WebBrowserTarget.Visible = True : Solnorix.WebBrowserTarget.BringToFront()
        blockEvents = False
        ' Target handlers are attached only while isHandleTarget is False, after 50 ms, or 150 ms
        ' in Mac mode.
        If Not isHandleTarget Then
            isPcom = False : waitMilliSeconds(50, False)
            If isMacMode Then waitMilliSeconds(100, False)
            If myBrowser.Name = "WebBrowserTarget" Then Solnorix.createWebBrowserHandlers("T")
        End If
        myBrowser = Nothing
    End Sub

    ''' <summary>
    ''' Same scheme as writeIntoWebTarget, but a Document of Nothing also forces a full write, the
    ''' context menu is disabled, and source handlers are removed before writing and reattached
    ''' after 5 ms.
    ''' </summary>
    Public Sub writeIntoWebSource(theText As String, theBrowser As WebBrowser)
        Dim theDiv As String = ""
        Dim startMark As Integer = 0
        Dim endMark As Integer = 0
        If autoMode <> 0 Then Exit Sub
        ' Don't replace the default empty ones, as being used to in case of MT pretranslation process
        If InStr(theText, vbCr) + InStr(theText, vbLf) > 0 Then
            ' Line breaks are removed here, without the "&nbsp;" step used for the target.
            ListReplace(theText, ",^013^010:,^013:,^010:,:", CompareMethod.Binary)
        End If
        blockEvents = True
        If Not theBrowser.Tag Is Nothing Then theDiv = theBrowser.Tag.ToString
        If Not theDiv.Length = 1 Or theBrowser.Document Is Nothing Then
            theBrowser.IsWebBrowserContextMenuEnabled = False
            theBrowser.Navigate("about:blank") : waitUntilWebbrowserLoaded(theBrowser)
            theBrowser.Tag = "X"
            If isHandleSource Then If theBrowser.Name = "WebBrowserSource" Then Solnorix.removeWebBrowserHandlers("S")
            If theBrowser.Document IsNot Nothing Then theBrowser.Document.OpenNew(False) : theBrowser.Document.Write(theText)
        Else
            theDiv = grabTagWithAttribute(theText, "<div", " id=""seg""", False, 1)
            startMark = InStr(theText, theDiv)
            If Len(theDiv) < 1 Then startMark = 0
            If startMark > 0 Then startMark = InStr(startMark, theText, ">") + 1
            If startMark > 1 Then endMark = InStr(startMark, theText, "</div>", CompareMethod.Text)
            If startMark > 1 And endMark > startMark Then
                updateBrowserSeg(theBrowser, Mid(theText, startMark, endMark - startMark))
            Else
                startMark = 0
            End If
            If startMark = 0 Then
                updateBrowserSeg(theBrowser, "")
            End If
        End If
        theBrowser.Visible = True : theBrowser.BringToFront()
        blockEvents = False
        If Not isHandleSource Then
            waitMilliSeconds(5, False)
            If theBrowser.Name = "WebBrowserSource" Then Solnorix.createWebBrowserHandlers("S")
        End If
    End Sub

    ''' <summary>
    ''' Each run from "&lt;ph " through the second "&gt;" after it becomes Chr(5) characters, so
    ''' convertHTML2Text cannot treat it as markup, and the Chr(5) characters are then deleted:
    ''' "a&lt;ph id=1&gt;x&lt;/ph&gt;b" becomes "ab".
    ''' </summary>
    Public Function convert_XLF_to_Text(ByVal theSeg As String) As String
        ' The &lt;ph x... /&gt; and &lt;ph x...&gt;&lt;b&gt;&lt;/ph&gt; becomes &lt;&lt;b&gt;&lt; and &lt;/ph&gt;&lt;/b&gt;
        ' In HTML, < becomes &lt;, and here these sub-tags become just "<<b><" and "</>" without reopening code. What a mess
        If theSeg Is Nothing Then theSeg = "" : Return ""
        Dim myCounter As Integer = InStr(theSeg, "<ph ")
        Dim endMark As Integer
        While myCounter > 0
            endMark = InStr(myCounter, theSeg, ">")
            ' A "<ph " without a following ">" ends the scan.
            If endMark > 0 Then endMark = InStr(endMark + 1, theSeg, ">") Else Exit While
            If endMark > myCounter Then
                ' The masked run has the same length as the original, so positions found earlier
                ' stay valid.
                Mid(theSeg, myCounter, endMark - myCounter + 1) = StrDup(endMark - myCounter + 1, Chr(5))
                myCounter = endMark
            Else
                Exit While
            End If
            myCounter = InStr(myCounter, theSeg, "<ph ")
        End While
        theSeg = convertHTML2Text(theSeg)
        If InStr(theSeg, Chr(5)) > 0 Then theSeg = theSeg.Replace(Chr(5), "")
        Return theSeg
    End Function

End Module
