' Gathers translation suggestions for the current segment and checks finished translations.
' leverageUnit resets each usable MT channel found by nextUsableMT, queries local and remote
' translation memories, looks for aligned matches, then sends MT requests and collects the
' replies, either by waiting in waitForMT or by one pickup per channel. Most of this runs through
' shared module state: mtChannel selects the channel that called routines act on, and mtTUs, tmTUs
' and MTstatus hold per-channel results and states, so mtChannel is saved on entry and restored at
' the end. runAllQA runs the verify functions over sourceAsSeenInBrowser and
' targetAsSeenInBrowser, and each finding is either appended to qaTotalWarnings or stored as a
' tab-separated row in QAreturns at qaID. The tag converters move segments between numbered
' bracket tags and "&tA;"-style entities.
Partial Public Module catTool

    ''' <summary>
    ''' Fills the suggestion lists for sourceAsSeenInBrowser. autoMode decides how much work is
    ''' done, and mode 0 ends by showing the popup and the companion windows.
    ''' </summary>
    Public Sub leverageUnit()
        Dim ii2 As Integer, j As Integer, h As Integer
        ' mtChannel is global and every loop below overwrites it, so the value on entry is put
        ' back at the end of both branches.
        Dim savedChannel As Integer = mtChannel
        h = 0

        ' nextUsableMT moves h to the next usable channel and also sets mtChannel, so the h += 1
        ' at the bottom is what moves the scan on; it returns False once past channel 19.
        Do While nextUsableMT(h)
            mtChannel = h
            ' autoMode 3 leaves the reset loop at the first usable channel without changing it.
            If autoMode = 3 Then Exit Do
            MTfetches(mtChannel) = 0
            ' getMTparameters works on mtChannel, which is why mtChannel is assigned just above;
            ' mtName is made non-Nothing first.
            If Len(mtProperties(mtChannel).mtName) < 1 Then
                If mtProperties(mtChannel).mtName Is Nothing Then mtProperties(mtChannel).mtName = ""
                getMTparameters()
            End If
            ' Status 4 becomes 2 when no models are in use. Otherwise a channel in status 2 goes
            ' through exhaustMTsubmission, and the channel is set to 1 unless it is marked -2,
            ' which stays as it is.
            If MTstatus(mtChannel) = 4 And catModels = 0 Then
                MTstatus(mtChannel) = 2 ' suspend connection
            Else
                If MTstatus(mtChannel) = 2 Then exhaustMTsubmission()
                If MTstatus(mtChannel) <> -2 Then
                    MTstatus(mtChannel) = 1 ' ready to go next time
                End If
                flObject(mtChannel).bDataReturn = Nothing
            End If
            If mtTUs(mtChannel).Length > 0 Then mtTUs(mtChannel) = ""
            If tmTUs(mtChannel).Length > 0 Then tmTUs(mtChannel) = ""
            h += 1
        Loop

        ' The per-segment result lists start again; catListOfTargets starts with the Chr(5)
        ' separator rather than empty.
        mtSourcePreppedForMT = ""
        catListOfTMmatches = ""
        catListOfTargets = Chr(5)
        catFoundTUs = 0
        acDoubleHeight = 0
        catTopRatedTU = 0

        If thisTMindex(1) Is Nothing Then
            Call openTMloadIndex()
        End If

        If Not catMinimalSetup And userUsesTM Or catMinimalSetup And catMinimalUsesTM Then
            If sourceAsSeenInBrowser.Length > 0 And Len(mtTUs(22)) = 0 Then
                ' getTMmatches runs with fnNb temporarily set to mtFnnb, and the caller's fnNb is
                ' restored right after, so the swap must stay around the call.
                j = fnNb
                fnNb = mtFnnb
                Call resetStringArray(tmTUs, -1, False)
                tmWasQueried = True
                Call getTMmatches(False)
                fnNb = j
            End If
        End If

        If Not catMinimalSetup And catRemoteTMactive Then
            If sourceAsSeenInBrowser.Length > 0 And Len(mtTUs(22)) = 0 Then
                Dim tmAPIreturn As String = ""
                catRemoteInitialTU = ""
                tmAPIreturn = ""
                ' getRemoteTMmatches fills tmAPIreturn; a reply of 8 characters or fewer is
                ' treated as no result and leaves remoteTMwasQueried unchanged.
                Call getRemoteTMmatches(False, tmAPIreturn)
                If Len(tmAPIreturn) > 8 Then
                    tmAPIreturn = Replace(tmAPIreturn, vbLf, "")
                    ' Dropping LF and splitting on CR gives the same zh lines for both CRLF and
                    ' bare CR line endings.
                    zh = Split(tmAPIreturn, vbCr)
                    h = 0
                    ' h is reused here as a counter returned by reference; when it comes back
                    ' above 0, the {hColor} placeholder in the highlighted source gets a grey
                    ' colour. h is set again before it serves as the MT flag below.
                    Call addRemoteTermsToSourceAndHighlight(sourceInBrowserHighlighted, h)
                    If h > 0 Then
                        ReplaceIfFound(sourceInBrowserHighlighted, "{hColor}", "#dddddd", CompareMethod.Binary)
                    End If
                    remoteTMwasQueried = True
                End If
            End If

        End If

        If Solnorix.DataGridView1 IsNot Nothing Then Solnorix.DataGridView1.Rows.Clear()

        ' From here h is a flag: 1 means look for aligned matches and MT, 0 means skip both. Modes
        ' 1 and 3 never do this work.
        h = 1
        If autoMode = 1 Or autoMode = 3 Then h = 0
        If autoMode = 2 Then
            ' In batch mode 2 the score of the top TM hit decides whether MT is needed. A "💯" in
            ' the first five characters counts as 100; otherwise characters 4 to 6 are read with
            ' safeIntVal. With mtThreshold 90, a top hit scoring 95 sets h to 0, while 85 leaves h
            ' at 1 unless MT is switched off.
            ii2 = InStr(tmTUs(0), "💯")
            If ii2 > 0 And ii2 < 6 Then
                ii2 = 100
            Else
                ii2 =
                    safeIntVal(Mid(tmTUs(0), 4, 3))
            End If

            If ii2 >= mtThreshold Then h = 0
            If mtIsActive = False Then h = 0
            If catPretranslateToolWithMT = False Then h = 0
        End If

        If autoMode = 0 Then
            If catMinimalSetup And Not catMinimalUsesMT Then h = 0
            If Not catMinimalSetup And Not userUsesMT Then h = 0
        End If

        ' When catSingleMTquery is off and docTargetRaw already holds more than one character, no
        ' aligner or MT work is done.
        If catSingleMTquery = False Then
            If docTargetRaw.Length > 1 Then
                h = 0
            End If
        End If

        mtChannel = 0

        ' The aligner pass visits channels 0 to 19 but works only on those whose cacheMT holds
        ' more than 10 characters. ii2 records the last channel whose mtTUs then holds more than 4
        ' characters.
        If h = 1 Then
            Solnorix.catShowHideUI()
            ii2 = -1
            mtChannel = 0
            Do
                If Len(cacheMT(mtChannel)) > 10 Then
                    findMatchesInAlignedTM(sourceAsSeenInBrowser)
                    If Len(mtTUs(mtChannel)) > 4 Then ii2 = mtChannel 'indicates we found an alignment


                    ' In automatic modes, or in single-query mode, one aligned match is enough and
                    ' the scan stops there.
                    If ii2 <> -1 And autoMode <> 0 Then
                        Exit Do 'no time for more work since we have an aligner match
                    End If

                    If ii2 <> -1 And catSingleMTquery Then
                        Exit Do 'no time for more work since we have an aligner match
                    End If

                    tmWasQueried = True

                    ' firstMTindex keeps the first channel that produced a result and is not
                    ' overwritten once it is 0 or more.
                    If Len(mtTUs(mtChannel)) > 4 And firstMTindex < 0 Then firstMTindex = mtChannel

                End If
                mtChannel = mtChannel + 1
            Loop Until mtChannel > 19
            'if an aligner match was found don't waste time with MT if mode=2 for the batch

            Dim skipMT As Boolean = False
            If autoMode = 2 Then
                If ii2 <> -1 Then skipMT = True
                If catPretranslateToolWithMT = False Or mtIsActive = False Then skipMT = True 'no reason to get MT
            End If

            ' Requests for all channels are sent in the first pass before the second pass collects
            ' anything. A channel is sent only when it has status 1 and either has no result yet
            ' or single-query or synchronous mode is on.
            If Not skipMT Then
                h = 0
                Do While nextUsableMT(h)
                    mtChannel = h

                    If Len(mtTUs(mtChannel)) < 1 Or catSingleMTquery = True Or makeMTsynchronous Then

                        mtWait(mtChannel) = 0
                        If MTstatus(mtChannel) = 1 Then
                            doMachineTranslate(False, False)
                            mtWasQueried = True
                        End If
                    End If

                    h += 1

                Loop

                h = 0
                ' ii2 now counts the usable channels visited and is passed to waitForMT, where 0
                ' marks the first channel of this pass.
                ii2 = 0
                Do While nextUsableMT(h)

                    mtChannel = h
                    If Len(mtTUs(mtChannel)) < 1 Or catSingleMTquery = True Or makeMTsynchronous Then
                        mtChannel = h
                        MTfetches(mtChannel) = 0

                        ' Synchronous collection (the synchronous setting, single query, or batch
                        ' mode 2) blocks in waitForMT. When the grid is visible or models are in
                        ' use, a "Waiting for server…" line is shown in the grid first.
                        If makeMTsynchronous = True Or (catSingleMTquery) _
                           Or autoMode = 2 Then

                            If (Solnorix.DataGridView1.Visible Or catModels > 0) And MTfetches(mtChannel) = 0 Then

                                mtTUs(mtChannel) = "MT " & mtProperties(mtChannel).mtName & " Waiting for server…"
                                Call showTUsinPopup(False)
                                Solnorix.DataGridView1.Refresh()
                            End If

                            waitForMT(h, ii2)

                        Else

                            ' Otherwise getMTafterSend is called once, with True outside mode 0.
                            ' If nothing usable came back, mtTUs holds a waiting line with a tab
                            ' and the source appended.
                            If autoMode = 0 Then
                                getMTafterSend(False)
                            Else
                                getMTafterSend(True)
                            End If
                            If mtTUs(mtChannel).Length < 2 _
                Or InStr(mtTUs(mtChannel), "Waiting for server…") > 0 Then
                                mtTUs(mtChannel) = "MT " & mtProperties(mtChannel).mtName & " Waiting for server…" & vbTab & sourceAsSeenInBrowser

                            End If
                        End If
                        mtChannel = h
                        blockEvents = False
                    End If
                    ii2 += 1
                    h += 1
                Loop
            End If
        End If

        ' Single-query mode is switched off after a mode-0 run with models in use.
        If catModels > 0 And autoMode = 0 Then catSingleMTquery = False

        ' Automatic modes only restore state. Mode 0 shows the popup and refreshes the companion
        ' windows with blockEvents True for the duration, then clears it. A companion window is
        ' shown only when its handle does not exist yet; an open one is only refreshed.
        If autoMode <> 0 Then
            blockEvents = False
            mtChannel = savedChannel
        Else
            Call showTUsinPopup(False)
            blockEvents = True
            If catShowTMcompanion And Not catMinimalSetup Then
                busFormDialogName = "TmCompanion"

                If Not tmCompanion.IsHandleCreated Then
                    tmCompanion.Show()
                    tmCompanion.BringToFront()
                End If

                tmCompanion.tmFormRefresh()
            End If

            If catShowGloCompanion And Not catMinimalSetup Then

                If Not gloCompanion.IsHandleCreated Then
                    gloCompanion.Show()
                    gloCompanion.BringToFront()
                End If

                gloCompanion.gloFormRefresh()
            End If

            blockEvents = False
            mtChannel = savedChannel
        End If
    End Sub

    ''' <summary>
    ''' Polls one channel every 250 ms through getMTafterSend. The loop ends when a reply longer
    ''' than 2 characters and without the waiting text arrives, or when MTfetches for the channel
    ''' reaches 20; this loop itself never changes MTfetches. mtChannel is set again after each call
    ''' so every step reads the same channel.
    ''' </summary>
    Public Sub waitForMT(thisChannel As Integer, iLoops As Integer)
        mtChannel = thisChannel
        Do While MTfetches(mtChannel) < 20
            waitMilliSeconds(250, False)
            mtChannel = thisChannel
            ' Channels whose definition names openai.com get an extra 1250 ms, but only on the
            ' first pass for the first channel, when iLoops and MTfetches are both 0.
            If InStr(1, mtProperties(mtChannel).mtDef, "openai.com", vbTextCompare) > 0 Then
                If iLoops = 0 And MTfetches(mtChannel) = 0 Then
                    waitMilliSeconds(1250, False)
                End If
            End If

            mtChannel = thisChannel
            getMTafterSend(False)
            mtChannel = thisChannel
            If mtTUs(mtChannel).Length > 2 Then

                If Not InStr(mtTUs(mtChannel), "Waiting for server…") > 0 Then
                    Exit Do
                End If
            End If
            iLoops += 1
        Loop
        ' The channel is set back to status 1 whether or not a reply came.
        MTstatus(mtChannel) = 1 ' ready to go next time
    End Sub

    ''' <summary>
    ''' Moves iChannel, by reference, to the first usable channel at or after its value, sets
    ''' mtChannel to it and returns True. It returns False when none is found. Past 19 it resets
    ''' iChannel to 0 and returns False, which ends the callers' loops.
    ''' </summary>
    Public Function nextUsableMT(ByRef iChannel As Integer) As Boolean

        Dim i As Integer, jj As Integer
        Dim skip = True

        ' With an XLIFF target in mode 0, MT is used only when synchronous and single-query modes
        ' are both on.
        If autoMode = 0 And docTargetXLIFF.Length > 1 Then
            If Not (makeMTsynchronous And catSingleMTquery) Then Return False
        End If

        If iChannel > 19 Then
            iChannel = 0
            Return False
        End If


        If catMinimalSetup Then
            If Not catMinimalUsesMT Then
                If autoMode = 0 Then
                    Return False
                End If
            End If


            ' In minimal setup the usable channel is the first one whose definition contains
            ' freeMTname (any case) and that is configured, meaning there is no "id=XX:" in its
            ' definition and no "Please provide the URL" in its URL. Its mtName is set to
            ' freeMTid.
            For jj = iChannel To 19

                If InStr(1, mtProperties(jj).mtDef, freeMTname, vbTextCompare) > 0 And Len(freeMTname) > 0 Then

                    If InStr(mtProperties(jj).mtDef, "id=XX:") +
                        InStr(mtProperties(jj).mtUrl, "Please provide the URL") = 0 Then
                        iChannel = jj
                        mtChannel = iChannel
                        mtProperties(mtChannel).mtName = freeMTid
                        Return True
                    End If

                End If

            Next

            Return False
        End If
        'find usable MT service
        If Not userUsesMT Then
            If autoMode = 0 Then
                Return (False)
            End If

        End If
        Do While iChannel < 20

            ' A channel qualifies when its definition contains "[active=yes" (any case) and it is
            ' configured.
            skip =
                InStr(1, mtProperties(iChannel).mtDef, "[active=yes", vbTextCompare) > 0
            If InStr(mtProperties(iChannel).mtDef, "id=XX:") +
                InStr(mtProperties(iChannel).mtUrl, "Please provide the URL") > 0 Then
                skip = False
            End If

            If skip = True Then
                ' The character five places after the start of "[id=" (the second character of the
                ' id) selects the model. When it is 1 to 6: with catModels 1 to 5 it must occur
                ' among the digits of catModels, with catModels 0 it must be "1", and with
                ' catModels 6 or more any digit passes. For example, "[id=M3" qualifies with
                ' catModels 3 but not with 0. Ids without such a digit qualify only when catModels
                ' is 0.
                i = InStr(mtProperties(iChannel).mtDef, "[id=")
                If InStr("123456", Mid(mtProperties(iChannel).mtDef, i + 5, 1)) > 0 Then
                    If catModels > 0 And catModels < 6 Then
                        If InStr(catModels, Mid(mtProperties(iChannel).mtDef, i + 5, 1)) = 0 Then
                            skip = False
                        End If
                    End If

                    If catModels = 0 Then
                        If InStr("1", Mid(mtProperties(iChannel).mtDef, i + 5, 1)) = 0 Then
                            skip = False
                        End If
                    End If
                Else
                    If catModels > 0 Then skip = False
                End If

            End If

            ' skip is True here only for a qualifying channel; otherwise it is reset and the scan
            ' moves on.
            If skip = True Then Exit Do

            iChannel += 1
            skip = False

        Loop

        If iChannel < 20 And skip = True Then
            mtChannel = iChannel

            Return (True)
        Else
            Return (False)
        End If

    End Function

    ''' <summary>
    ''' Builds the alignment file path for the current mtChannel from a document name. After
    ''' ReplaceIfFound handles ".ptxlf", the name is cut at ".docx" or else at the last dot. Then
    ''' "_", the channel's mtName and ".ali" are appended, and any folder part is replaced by
    ''' applicationDir. With mtName "abc" and folderSeparator "\", "C:\work\report.docx" gives
    ''' applicationDir &amp; "report_abc.ali".
    ''' </summary>
    Function makeAliFileName(theFileName As String) As String
        Dim i As Integer
        If theFileName Is Nothing Then Return ""
        If theFileName.Length < 2 Then Return ""
        ReplaceIfFound(theFileName, ".ptxlf", "", CompareMethod.Text)

        i = InStr(1, theFileName, ".docx", vbTextCompare)
        If i = 0 Then i = InStrRev(theFileName, ".")

        If i = 0 Then i = theFileName.Length + 1

        theFileName = Mid(theFileName, 1, i - 1) & "_" & _
            mtProperties(mtChannel).mtName & ".ali"
        i = InStrRev(theFileName, folderSeparator)
        If i > 0 Then
            theFileName = applicationDir & Mid(theFileName, i + 1)
        End If
        Return theFileName
    End Function

    ''' <summary>
    ''' Turns numbered tags into entities, where tag n becomes "&amp;t" plus Chr(64+n); for example,
    ''' "&lt;1&gt;Hi&lt;2&gt;" becomes "&amp;tA;Hi&amp;tB;". Entities are decoded first, so
    ''' "&amp;lt;1&amp;gt;" is handled as "&lt;1&gt;". The bracket style comes from whichever form
    ''' of tag 1 is present, and later checks win, so "&lt;1&gt;" takes precedence over the others.
    ''' </summary>
    Public Function convertXLIFFtagsToWFC(theSeg As String) As String
        Dim i As Integer, jj As Integer
        Dim plc1 As String, plc2 As String

        If InStr(theSeg, "&nbsp;") > 0 Then theSeg = Replace(theSeg, "&nbsp;", " ")
        ' WFC text is plain, as createNewEntryWFC writes it: "&amp;" goes last.
        If InStr(theSeg, "&") > 0 Then theSeg = Replace(Replace(Replace(theSeg, "&gt;", ">"), "&lt;", "<"), "&amp;", "&")

        ' A segment without any "1" cannot hold tag 1 and only gets its &nbsp; replaced.
        If InStr(theSeg, "1") = 0 Then
            Return (theSeg)
        End If

        plc1 = ""
        If InStr(theSeg, "⮜1⮞") > 0 Then
            plc1 = "⮜"
            plc2 = "⮞"
        End If
        If InStr(theSeg, "〈1〉") > 0 Then
            plc1 = "〈"
            plc2 = "〉"
        End If
        If InStr(theSeg, "〈1〉") > 0 Then
            plc1 = "〈"
            plc2 = "〉"
        End If
        If InStr(theSeg, "<1>") > 0 Then
            plc1 = "<"
            plc2 = ">"
        End If

        If plc1.Length = 1 Then
            jj = 0
            ' Numbers are tried from 1 upward. A count of missing numbers, not reset by a hit,
            ' ends the scan at the third miss: with tags 1, 2 and 5, numbers 3 and 4 miss, 5 is
            ' converted and 6 is the third miss.
            For i = 1 To 99
                If InStr(theSeg, plc1 & i & plc2) > 0 Then
                    theSeg = Replace(theSeg, plc1 & i & plc2, "&t" & Chr(64 + i) & ";")

                Else
                    jj += 1
                    If jj > 2 Then
                        Exit For
                    End If

                End If

            Next

        End If

        Return theSeg

    End Function

    ''' <summary>
    ''' Reverses the conversion above, writing lessThan &amp; n &amp; moreThan for each "&amp;t"
    ''' plus Chr(64+n) entity and comparing without case. It stops at the first number that has no
    ''' entity, so with "&amp;tA;" and "&amp;tC;" only the first is converted.
    ''' </summary>
    Public Function convertWFCtagsToXLIFF(theSeg As String) As String
        Dim i As Integer
        ' convert Solnorix tags to original FFF/XLIFF form
        For i = 1 To 99
            If Len(theSeg) < 2 Then
                Exit For
            End If
            If InStr(1, theSeg, "&t" & Chr(64 + i) & ";", vbTextCompare) > 0 Then
                theSeg = Replace(theSeg, "&t" & Chr(64 + i) & ";", lessThan & i & moreThan, 1, -1, vbTextCompare)
            Else
                Exit For
            End If

        Next

        Return theSeg

    End Function

    ''' <summary>
    ''' Puts a red font element around each lessThan and moreThan marker, so tags show in red in
    ''' HTML.
    ''' </summary>
    Function paintTagsInRed(ByVal theSeg As String) As String
        Dim ua As Integer
        ua = 1
        theSeg = Replace(theSeg, lessThan, "<font color=red>" & lessThan)
        theSeg = Replace(theSeg, moreThan, moreThan & "</font>")

        Return theSeg
    End Function

    ''' <summary>
    ''' Fills tagList(n, 1), starting at n = 1, with tags from sourceAsSeenInBrowser, but only where
    ''' moreThan lies within four characters after lessThan, so a tag has at most three characters
    ''' between its markers. At most 47 slots are used, and two empty entries after the last one end
    ''' the list for verifyTags.
    ''' </summary>
    Sub collectTags()
        Dim i As Integer, ii As Integer, j As Integer

        ii = 1
        i = InStr(sourceAsSeenInBrowser, lessThan)

        Do While i > 0 And ii < 48
            j = InStr(i, sourceAsSeenInBrowser, moreThan)
            If j > i And j < i + 5 Then
                tagList(ii, 1) = Mid(sourceAsSeenInBrowser, i, j - i + 1)

            End If
            ii = ii + 1
            ' The search resumes two characters after the current marker.
            i = InStr(i + 2, sourceAsSeenInBrowser, lessThan)
        Loop

        tagList(ii, 1) = ""
        tagList(ii + 1, 1) = ""

    End Sub

    ''' <summary>
    ''' Reports when source and target end in different punctuation, using the positions found by
    ''' lastLetterInSegment. A character outside ".,;:!?" is replaced by Chr(5), so two segments
    ''' without end punctuation match. Example: "Done." against "Fertig" compares "." with Chr(5)
    ''' and is reported. A target more than four times longer than the source is not checked.
    ''' </summary>
    Function verifyPunctuation(ByVal sourceSeg As String, ByVal targetSeg As String, ByVal warnIfBad As Boolean) As Boolean
        If qaVerifyPunctuation = False And Not catMinimalSetup Then
            Return False
        End If

        If Len(sourceSeg) < 2 Or Len(Trim(targetSeg)) < 2 Then
            Return False
        End If

        If Len(sourceSeg) / Len(targetSeg) < 0.25 Then
            Return False
        End If

        Dim sourcePunc As String, targetPunc As String
        Dim i As Integer, j As Integer

        i = lastLetterInSegment(sourceSeg)
        sourcePunc = Mid(sourceSeg, i, 1)
        j = lastLetterInSegment(targetSeg)
        targetPunc = Mid(targetSeg, j, 1)
        If InStr(".,;:!?", sourcePunc) = 0 Then sourcePunc = Chr(5)
        If InStr(".,;:!?", targetPunc) = 0 Then targetPunc = Chr(5)

        If (sourcePunc <> targetPunc) Then
            Dim comment As String = "Diff. ending punctuation"

            ' With warnIfBad the comment goes to qaTotalWarnings. Otherwise a row of segment id,
            ' category, comment, source and target, separated by tabs, is stored at qaID. The row
            ' uses the global browser strings, not the parameters.
            If warnIfBad Then
                qaTotalWarnings &= comment & vbCrLf
            Else
                ' record the error for later display
                QAreturns(qaID) = currentSegmentID & vbTab &
                "End punctuation" & vbTab & comment & vbTab &
                sourceAsSeenInBrowser & vbTab & targetAsSeenInBrowser
                qaID += 1

            End If

            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Returns the position of the first character that is not a digit, a tag marker or one of
    ''' Aligner.ListOfNonLiterals, or 1 when every character is skipped.
    ''' </summary>
    Function firstLetterInSegment(theSeg As String) As Integer
        Dim i As Integer

        i = 1
        Do While InStr("0123456789" & lessThan & moreThan & Aligner.ListOfNonLiterals, Mid(theSeg, i, 1)) > 0

            i = i + 1
            If i > theSeg.Length Then
                Exit Do
            End If
        Loop
        If i > theSeg.Length Then i = 1
        Return i
    End Function

    ''' <summary>
    ''' Works back from the end, skipping digits, tag markers, brackets, spaces, quotes, dashes and
    ''' apostrophes, so "Done.)" gives 5, the position of the period. It returns 1 when every
    ''' character is skipped.
    ''' </summary>
    Function lastLetterInSegment(theSeg As String) As Integer
        Dim i As Integer
        i = theSeg.Length
        Do While InStr("0123456789" & lessThan & moreThan & "()<>{} " & listOfQuotes & listOfDashes & listOfApostrophes, Mid(theSeg, i, 1)) > 0
            i = i - 1
            If i < 1 Then
                Exit Do
            End If
        Loop
        If i < 1 Then i = 1
        Return i

    End Function

    ''' <summary>
    ''' Compares whether source and target start with an upper-case letter. A character counts as
    ''' upper case when UCase leaves it unchanged, so a non-letter also counts as upper case.
    ''' "Hello" against "bonjour" is reported. The result is False in every case, and a finding
    ''' appears only in qaTotalWarnings or QAreturns.
    ''' </summary>
    Function verifyFirstLetter(ByVal sourceSeg As String, ByVal targetSeg As String, ByVal warnIfBad As Boolean) As Boolean
        If qaVerifyFirstLetter = False And Not catMinimalSetup Then
            Return False
        End If

        If Len(sourceSeg) < 2 Or Len(Trim(targetSeg)) < 2 Then
            Return False
        End If

        If Len(sourceSeg) / Len(targetSeg) < 0.25 Then
            Return False
        End If

        Dim firstLetterSourceIsUC As Boolean, firstLetterTargetIsUC As Boolean
        Dim i As Integer, ii As Integer

        i = firstLetterInSegment(sourceSeg)
        ii = firstLetterInSegment(targetSeg)

        firstLetterSourceIsUC = (Mid(sourceSeg, i, 1) = UCase(Mid(sourceSeg, i, 1)))
        firstLetterTargetIsUC = (Mid(targetSeg, ii, 1) = UCase(Mid(targetSeg, ii, 1)))

        If firstLetterSourceIsUC <> firstLetterTargetIsUC Then
            Dim comment As String = "First-letter case diff."

            If warnIfBad Then
                qaTotalWarnings &= comment & vbCrLf
            Else
                ' record the error for later display
                QAreturns(qaID) = currentSegmentID & vbTab &
                "1st-letter case" & vbTab & comment & vbTab &
                sourceAsSeenInBrowser & vbTab & targetAsSeenInBrowser
                qaID += 1

            End If

        End If

        Return False
    End Function

    ''' <summary>
    ''' Runs every check on the current segment, and each check tests its own setting. Nothing runs
    ''' once qaID passes 4980, which keeps rows inside the 5001-slot QAreturns array created on
    ''' first use.
    ''' </summary>
    Public Sub runAllQA(ByVal warnIfBad As Boolean)

        Dim ii As Integer = 0, iQA As Integer
        Dim warningsAsWell As Boolean
        If qaID > 4980 Then
            Exit Sub
        End If
        If QAreturns Is Nothing Then ReDim QAreturns(5000)
        ' Mode 7 clears earlier rows from the start and stops after the third empty slot it meets.
        If autoMode = 7 Then
            For iQA = 0 To QAreturns.Length - 2
                If Len(QAreturns(iQA)) > 0 Then
                    QAreturns(iQA) = ""
                Else
                    ii += 1
                    If ii > 2 Then
                        Exit For
                    End If
                End If
            Next

        End If

        ' In minimal setup findings are always stored as rows, never as warnings.
        warningsAsWell = warnIfBad And Not catMinimalSetup

        ' A target containing "<input" is converted with tagXLIFFSegment_To_Display before any
        ' check reads it.
        If InStr(1, targetAsSeenInBrowser, "<input", vbTextCompare) > 0 Then targetAsSeenInBrowser = tagXLIFFSegment_To_Display(targetAsSeenInBrowser, 100, 0, False)

        If qaVerifyTags Or (catMinimalSetup And catMinimalQAinTape) Then
            qaReportedPlaceables = "&nbsp;"
            ' Mode 6 builds tagList here; other modes use the list already present.
            If autoMode = 6 Then collectTags()
            verifyTags(warningsAsWell)
        End If

        verifyPlaceables(sourceAsSeenInBrowser, targetAsSeenInBrowser, warningsAsWell)
        verifyPunctuation(sourceAsSeenInBrowser, targetAsSeenInBrowser, warningsAsWell)
        verifyFirstLetter(sourceAsSeenInBrowser, targetAsSeenInBrowser, warningsAsWell)
        verifyLengths(sourceAsSeenInBrowser, targetAsSeenInBrowser, warningsAsWell)
        verifyProperNames(sourceAsSeenInBrowser, targetAsSeenInBrowser, warningsAsWell)
        verifyTerminology(sourceAsSeenInBrowser, targetAsSeenInBrowser, warningsAsWell)
        verifyBlockList(sourceAsSeenInBrowser, targetAsSeenInBrowser, warningsAsWell)
    End Sub

    ''' <summary>
    ''' Reports tags from tagList that are missing from targetAsSeenInBrowser. X2 becomes True when
    ''' any listed tag is not found; only that case is reported, and X2 is also the return value.
    ''' The outer loop runs at most twice. Nothing is checked when oldQAtarget is Nothing or the
    ''' trimmed target is shorter than 2 characters.
    ''' </summary>
    Function verifyTags(warnIfBad As Boolean) As Boolean
        If qaVerifyTags = False And Not catMinimalSetup Then
            Return False
        End If

        If targetAsSeenInBrowser Is Nothing Or oldQAtarget Is Nothing Then
            Return False
        End If

        If targetAsSeenInBrowser.Trim.Length < 2 Then
            Return False
        End If

        Dim ii As Integer = 0
        Dim j As Integer
        Dim X1 As String = ""
        Dim X2 As Boolean = False
        Dim holdTargetAsSeen As String = ""

        'X1 is a copy of the target with the found tags blanked out, X2 flags missing tags
        holdTargetAsSeen = targetAsSeenInBrowser
        Do
            X1 = targetAsSeenInBrowser
            j = 1
            Do
                If Len(tagList(j, 1)) > 1 Then
                    If InStr(targetAsSeenInBrowser, tagList(j, 1)) > 0 Then
                        ' Only the first occurrence is blanked, with spaces of the same length, so
                        ' positions in X1 stay the same. The list ends at the first entry of 1
                        ' character or less.
                        X1 = Replace(X1, tagList(j, 1), StrDup(tagList(j, 1).Length, " "), 1, 1)
                    Else
                        X2 = True
                    End If
                Else
                    Exit Do
                End If

                If X1 Is Nothing Then
                    X1 = ""
                    Exit Do
                End If
                j += 1
            Loop Until j > 99

            If InStr(X1, lessThan) = 0 And X2 = False Then Exit Do

            If ii > 0 Then Exit Do
            ii += 1
        Loop

        If X2 = True Then
            'tags are missing
            targetAsSeenInBrowser = holdTargetAsSeen

            j = 0
            ' In mode 0 with catFullQAwarnings, the finding becomes a warning even when warnIfBad
            ' is False.
            If autoMode = 0 And Not catMinimalSetup Then
                If catFullQAwarnings Then
                    ' full QA only applies to current segment
                    j = 1
                End If
            End If

            Dim comment As String = "Tag error in segment"

            If warnIfBad Or j = 1 Then
                qaTotalWarnings &= comment & vbCrLf
            Else
                ' record the error for later display
                QAreturns(qaID) = currentSegmentID & vbTab &
                "Tag error" & vbTab & comment & vbTab &
                sourceAsSeenInBrowser & vbTab & targetAsSeenInBrowser
                qaID += 1
            End If

        End If
        Return X2

    End Function

    ''' <summary>
    ''' Flags source and target lengths that differ too much. For a source over 16 characters that
    ''' contains a space, a target under half or over twice the source length is reported: 40 and 15
    ''' characters give 0.375 and a report, while 40 and 30 give 0.75 and none. Sources without a
    ''' space are never flagged by ratio. In mode 6 a target under 2 characters is flagged as well;
    ''' other modes skip such pairs. The function name serves as the flag until reporting.
    ''' </summary>
    Function verifyLengths(ByVal sourceSeg As String, ByVal targetSeg As String, ByVal warnIfBad As Boolean) As Boolean
        If qaVerifyLengths = False And Not catMinimalSetup Then
            Return False
        End If

        Dim SLen As Integer, TLen As Integer
        SLen = sourceSeg.Length
        TLen = targetSeg.Length

        If SLen < 2 Then
            Return False
        End If

        If TLen < 2 Then
            If autoMode = 6 Then
                verifyLengths = True
            Else
                Return False
            End If

        End If

        If SLen > 16 Then
            If (autoMode <> 6) Then
                If TLen / SLen >= 0.5 And TLen / SLen <= 2 Then
                    Return False
                End If
            End If

            If (InStr(sourceSeg, Chr(32)) > 0 And (TLen / SLen < 0.5 Or TLen / SLen > 2)) Then verifyLengths = True
        End If

        If verifyLengths Then
            Dim comment As String = "Source/target length"

            If warnIfBad Then
                qaTotalWarnings &= comment & vbCrLf
            Else
                ' record the error for later display
                QAreturns(qaID) = currentSegmentID & vbTab &
                "Src/trg length" & vbTab & comment & vbTab &
                sourceAsSeenInBrowser & vbTab & targetAsSeenInBrowser
                qaID += 1
            End If

            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns False for every input once past the setting gate.
    ''' </summary>
    Function verifyBlockList(ByVal sourceSeg As String, ByVal targetSeg As String, ByVal warnIfBad As Boolean) As Boolean
        If qaVerifyBlockList = False And Not catMinimalSetup Then
            Return False
        End If

        Return False
    End Function

End Module
