' Selects and scrolls to the current grid cell, appends a TM or glossary file (or clipboard text)
' to the open document, runs search-replace and reorganize on remote WFS files, and provides
' helpers for line ends, file-name checks, progress display and output headers. All routines work
' on shared per-document state indexed by fnNb: the fnPtr row (grid row and column in columns 0
' and 1, code type in column 5, document type in column 6), fileName, flObject and the current
' dataBlock. Several routines change that state for a while and must put it back before returning.
' appendTM reuses slot fnNb for the appended file and keeps the receiving document under 9.
' refreshPageKeepVariables pushes and pops with 5, and wfsSearchReplace saves and restores the
' find settings. Names containing :// are treated as server files.
Imports System.Text

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Selects the grid cell at row fnPtr(fnNb,0), column fnPtr(fnNb,1) with events blocked, then
    ''' refreshes the status bar, scroll cursor and tool strip, but only when the caller had events
    ''' unblocked and no grid key is down.
    ''' </summary>
    Public Sub selectCell()
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        ' Select fnPtr[fnNb,0], [fnPtr,1]
        ' Note: fnPtr or linePtr[] may contain bad values.
        ' If cells in column 2 or higher are visible, highlight them.
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim savedBlockEvents As Boolean

        If isGridBusy Then Exit Sub
        ' The caller's blockEvents value is saved so that each exit path can put it back; events
        ' stay blocked while the selection changes.
        savedBlockEvents = blockEvents
        blockEvents = True
        If Not dgvVerifySelectedLineColumn(False) Then blockEvents = savedBlockEvents : Exit Sub

        Try
            ' Only upper bounds are checked; a negative row or column index makes the grid indexer
            ' throw, and the Catch restores blockEvents and leaves without the follow-up.
            If fnPtr(fnNb, 0) < MainGrid.Rows.Count And fnPtr(fnNb, 1) < MainGrid.ColumnCount Then
                If MainGrid.Columns(fnPtr(fnNb, 1)).Visible Then
                    MainGrid.Rows(fnPtr(fnNb, 0)).Cells(fnPtr(fnNb, 1)).Selected = True
                    ' The grid's own current cell follows (Mono's keys move from it); it stays at (0,0) after a page display.
                    If MainGrid.CurrentCell IsNot MainGrid.Rows(fnPtr(fnNb, 0)).Cells(fnPtr(fnNb, 1)) Then MainGrid.CurrentCell = MainGrid.Rows(fnPtr(fnNb, 0)).Cells(fnPtr(fnNb, 1))
                End If
            End If
            ' The saved value is put back right after the Try, so the follow-up below depends on
            ' the caller's blocking state, not on this assignment.
            blockEvents = False
        Catch ex As Exception
            blockEvents = savedBlockEvents
            Exit Sub
        End Try

        blockEvents = savedBlockEvents

        ' setScroll would also return at once while isGridKeyDown is set.
        If Not isGridKeyDown And Not blockEvents Then
            updateStatusBar()
            setScroll()
            If fnPtr(fnNb, 3) = 5 And Not WebBrowserTarget.Visible Then
                setToolStrip(False)
            End If
        End If

        blockEvents = savedBlockEvents
        Exit Sub

    End Sub

    ''' <summary>
    ''' Shows the restricted-mode message in a help box and copies it to the status bar with line
    ''' breaks turned into spaces.
    ''' </summary>
    Sub notPossibleYet()
        Dim theMessage As String

        theMessage = ""
        theMessage = "This is not possible in restricted mode!"
        showHelp(0, "Not possible", theMessage, MsgBoxStyle.OkOnly, "")
        ToolStripStatusLabel1.Text = Replace(theMessage, vbCrLf, " ")

    End Sub

    ''' <summary>
    ''' Appends a chosen file, or the clipboard text saved as a temporary file, to the end of the
    ''' current document by running processEntireFile as job 11. Both must have the same document
    ''' type (fnPtr column 6); a different code type (column 5) is allowed and only adds a
    ''' conversion notice. After the checks, every outcome restores the original name and reopens
    ''' the receiving document.
    ''' </summary>
    Sub appendTM(ByVal frmClipBoard As Boolean)

        Dim result As Integer = 0

        Dim i As Integer
        Dim savedDocFName As String = ""
        Dim message As String = ""
        Dim title As String
        Dim savedDocType, savedCodeType As Integer
        Dim theFile As String = ""
        Dim docPtr As Integer
        ' Taken while the receiving document is still the open one, before the appended file is
        ' opened and examined.
        Dim docEOL As String = theEOL

        title = "Append a file"
        HideModeless()

        ' fnPtr column 3 values 5, 6 and 7 refuse the command with the restricted-mode message.
        If fnPtr(fnNb, 3) = 5 Or fnPtr(fnNb, 3) = 6 _
           Or fnPtr(fnNb, 3) = 7 Then
            notPossibleYet()
            Exit Sub
        End If


        docPtr = fnNb
        savedDocFName = fileName(fnNb, 0)

        If Not frmClipBoard Then
            theFile = browseOpenFile("WFC TM files|*.txt|TMX files|*.tmx|TBX files|*.tbx", "txt", "")
            ' A returned name under two characters is treated as a cancelled dialog.
            If Len(theFile) < 2 Then Exit Sub
        Else
            ' The clipboard text is written in UTF-8 over any earlier Clipboard.tmp, so clipboard
            ' data goes through the same file-based checks and processing as a chosen file.
            theFile = applicationDir & "Clipboard.tmp"
            My.Computer.FileSystem.WriteAllText(theFile, My.Computer.Clipboard.GetText, False, System.Text.Encoding.UTF8)
            title = "Copying data from clipboard"
        End If
        ' Only a match with the current tab is refused; the same file open in another tab may
        ' still be appended. These early exits come before any document state changes, so they
        ' need no cleanup.
        For i = 0 To nbrTabs
            If String.Equals(fileName(i, 0), theFile, StringComparison.InvariantCultureIgnoreCase) Then
                If i = fnNb Then
                    WfMessageBox("Sorry, a file cannot be appended to itself.", MsgBoxStyle.OkOnly, "Appending a file")
                    Exit Sub
                End If
            End If
        Next i

        If result = 0 Then
            'close i/o
            Call closeBinaryFile()
            'copy the fnNb's doc details array
            savedDocType = fnPtr(fnNb, 6)
            savedCodeType = fnPtr(fnNb, 5)
            For i = 0 To 5
                dataBlockCache(i) = ""
            Next
            ' From here on, index fnNb describes the file being appended while the receiving
            ' document's variables are kept under 9.
            Call pushFileVariables(9, False)

            fileName(fnNb, 0) = makeFileName(theFile)
            flObject(fnNb).bStatus = 0      'turn off CloseDoc() arrow drawing
            ' The appended file is opened in the current slot so that its type values in fnPtr
            ' columns 5 and 6 can be compared with the saved ones.
            Call openBinaryFile(False)
            dataBlock = ""
            Call guessFileType()
            Call grabFileDetails()
            If fnPtr(fnNb, 6) <> savedDocType Then
                WfMessageBox("TM content can only be added to a TM,~~And glossary content to a glossary!", MsgBoxStyle.OkOnly, title)
                result = -1
            End If
            If fnPtr(fnNb, 5) <> savedCodeType Then
                message = "A conversion between TXT And XML will be made. Conversions keep:~"
                message = message & "~  • Source and target text (segments or terminology)."
                message = message & "~  • Date, User ID, language codes, if applicable."
                message = message & "~~But they lose:~"
                message = message & "~  • Tags, as well as metatags (aka ""attributes"")."
                If fnPtr(fnNb, 5) <> savedCodeType Then
                    message = message & "~~Pay attention to language codes: the giving and the receiving parties must have matching language codes."
                Else
                    If InStr(savedDocFName, "://") > 0 Then
                        message = message & "~~Note that WFS ignores received units where the first two letters of the language codes (case-unsensitive) do not match."
                    End If
                End If
                message = message & "~~"
            End If
            ' Under 30 characters is refused as too small, but that message is not shown when a
            ' type mismatch has already set result to -1.
            If flObject(fnNb).bFileLenChars < 30 Or result < 0 Then
                If result >= 0 Then
                    WfMessageBox("File too small.", MsgBoxStyle.OkOnly, title)
                    result = -1
                End If
            End If
        End If

        If result = 0 Then
            If frmClipBoard Then
                message = message & "Please confirm that the clipboard will be added to the end of this file."
            Else
                message = message & "Please confirm that" & vbCrLf & vbCrLf & fileName(fnNb, 3) & fileName(fnNb, 4) _
                                              & vbCrLf & vbCrLf & "will be added to the end of the current file."
            End If
            If WfMessageBox(message, MsgBoxStyle.OkCancel, title) <> vbOK Then result = -1
        End If
        If result = 0 Then
            ' fnNb points at 9 only while makeFileName stores the receiving file's name there,
            ' then is set back.
            i = fnNb
            fnNb = 9
            fileName(fnNb, 0) = makeFileName(savedDocFName)
            fnNb = i

            ' Language codes are shared both ways: a side whose source or target code is empty
            ' takes the other side's code.
            If flObject(9).bSourceLang.Length > 0 And flObject(fnNb).bSourceLang.Length < 1 Then _
                flObject(fnNb).bSourceLang = flObject(9).bSourceLang
            If flObject(fnNb).bSourceLang.Length > 0 And flObject(9).bSourceLang.Length < 1 Then _
                flObject(9).bSourceLang = flObject(fnNb).bSourceLang
            If flObject(9).bTargetLang.Length > 0 And flObject(fnNb).bTargetLang.Length < 1 Then _
                flObject(fnNb).bTargetLang = flObject(9).bTargetLang
            If flObject(fnNb).bTargetLang.Length > 0 And flObject(9).bTargetLang.Length < 1 Then _
                flObject(9).bTargetLang = flObject(fnNb).bTargetLang
            ' The receiving side also keeps the first two letters of each code; a source of en-GB
            ' gives en.
            flObject(9).bSrcLng = Mid(flObject(9).bSourceLang, 1, 2)
            flObject(9).bTrgLng = Mid(flObject(9).bTargetLang, 1, 2)

            ' The added lines end as the lines of the receiving file do.
            theEOL = docEOL
            ' processEntireFile reads the job code from the shared theJob field.
            theJob = 11
            processEntireFile(title)
        End If

        ' Every path past the early exits ends here: slot, name and file state are restored, the
        ' tabs recounted and the receiving document opened again.
        fnNb = docPtr
        fileName(fnNb, 0) = makeFileName(savedDocFName)
        Call closeBinaryFile()
        flObject(fnNb).bStatus = 0      'turn off CloseDoc() arrow drawing
        countReorganizeTabs()
        OpenAnyFile()

        Exit Sub

    End Sub

    ''' <summary>
    ''' Rewrites line ends in theStr in place, scanning CR or LF characters from theOffset on.
    ''' Chr(6) and Chr(7) serve as temporary markers, so the input must not already contain them.
    ''' With isAfter nothing happens unless searchWhat directly precedes a CR or an LF; otherwise
    ''' unless it directly precedes an LF.
    ''' </summary>
    Sub replaceEOL(ByRef theStr As String, ByVal searchWhat As String, ByVal replaceWith As String _
                   , Optional theCase As CompareMethod = CompareMethod.Binary _
                   , Optional theOffset As Integer = 1 _
                   , Optional isAfter As Boolean = False)
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        ' Replace EOL for only searchWhat + EOL.
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        Dim locEOL As Integer

        ' InStr raises an error for a start position below 1, so the offset is clamped.
        If theOffset < 1 Then theOffset = 1
        If isAfter Then
            If InStr(1, theStr, searchWhat + vbCr, theCase) = 0 Then
                If InStr(1, theStr, searchWhat + vbLf, theCase) = 0 Then Exit Sub
            End If
            locEOL = InStr(theOffset, theStr, vbCr, CompareMethod.Binary)
            ' Stopping before the last character guarantees a character after each CR for Mid to
            ' read and write.
            Do While locEOL > 0 And locEOL < Len(theStr)
                ' InStr(vbLf, c) is 0 when the character after the CR is not an LF; that character
                ' is overwritten with Chr(6), while an LF after the CR becomes Chr(7).
                If InStr(vbLf, Mid(theStr, locEOL + 1, 1), CompareMethod.Binary) = 0 Then
                    Mid(theStr, locEOL + 1, 1) = Chr(6)
                Else
                    Mid(theStr, locEOL + 1, 1) = Chr(7)
                End If
                locEOL = InStr(locEOL + 1, theStr, vbCr, CompareMethod.Binary)
            Loop
            If InStr(1, theStr, Chr(6) + replaceWith, theCase) > 0 Then theStr = Replace(theStr, Chr(6), vbLf + replaceWith, , , theCase)
            If InStr(1, theStr, Chr(7) + vbLf + replaceWith, theCase) > 0 Then theStr = Replace(theStr, Chr(7), vbCrLf + replaceWith, , , theCase)
            ' Markers not turned into line ends by the two replacements above become CR.
            If InStr(theStr, Chr(6)) > 0 Then theStr = Replace(theStr, Chr(6), vbCr)
            If InStr(theStr, Chr(7)) > 0 Then theStr = Replace(theStr, Chr(7), vbCr)
        Else
            If InStr(1, theStr, searchWhat + vbLf, theCase) = 0 Then Exit Sub
            locEOL = InStr(theOffset, theStr, vbLf, CompareMethod.Binary)
            Do While locEOL > 0
                ' An LF is marked only when it is not part of a CRLF; the OrElse keeps Mid from
                ' being asked for position 0 when the LF is the first character.
                If locEOL = 1 OrElse InStr(vbCr, Mid(theStr, locEOL - 1, 1), CompareMethod.Binary) = 0 Then
                    Mid(theStr, locEOL, 1) = Chr(6)
                End If
                locEOL = InStr(locEOL + 1, theStr, vbLf, CompareMethod.Binary)
            Loop
            ' replaceWith goes before every CR in the whole string, whatever theOffset was, so
            ' CRLF and lone-CR ends both get it.
            If InStr(theStr, vbCr) > 0 Then theStr = Replace(theStr, vbCr, replaceWith + vbCr, , , theCase)
            If InStr(1, theStr, Chr(6) + searchWhat, theCase) > 0 Then theStr = Replace(theStr, Chr(6) + searchWhat, replaceWith + vbLf, , , theCase)
            ' Marked LFs not followed by searchWhat are restored to plain LFs.
            If InStr(theStr, Chr(6)) > 0 Then theStr = Replace(theStr, Chr(6), vbLf)
        End If

    End Sub

    Sub setScrollersVisible(ByVal makeVisible As Boolean)
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        ' Make everything all right: all the cursors must be visible together.
        '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
        myScrollDown.Visible = makeVisible
        myScrollUp.Visible = makeVisible
        myScrollCursor.Visible = makeVisible

    End Sub

    ''' <summary>
    ''' Places the custom scroll cursor beside the grid in proportion to where the current row's
    ''' line pointer sits in the file, and shows or hides the three scroll controls together.
    ''' </summary>
    Sub setScroll()

        Dim locScrollDistFromTop As Integer
        Dim theEstimator As Single
        Dim realLinePointer As Long


        If translationInProgress Then Exit Sub
        If isGridKeyDown Then Exit Sub

        If MainGrid.Rows.Count < 1 Or gridHeight < 10 Then
            setScrollersVisible(False)
            Exit Sub
        End If

        ' A hidden cursor stays hidden and unmoved while the web browser pane is shown.
        If Not myScrollCursor.Visible Then
            If Not WebBrowserTarget.Visible Then
                setScrollersVisible(True)
            Else
                Exit Sub    ' don't set the cursor when not visible.
            End If
        End If

        If fnPtr(fnNb, 6) <> 0 Then
            theEstimator = CInt(flObject(fnNb).bFileLenChars / 40)
        Else
            theEstimator = CInt(flObject(fnNb).bFileLenChars / 500)
        End If

        If theEstimator < 1 Then theEstimator = 1
        theEstimator = Int(MainGrid.Rows.Count / theEstimator * 100)
        theEstimator = theEstimator / 5

        If theEstimator < 1 Then theEstimator = 1

        ' The track is the grid height minus the two arrow buttons, offset on screen by
        ' myScrollTop.
        myScrollHeight = MainGrid.Height - myScrollDown.Height - myScrollUp.Height

        ' Unfiltered, the position is the column-0 line pointer minus the header size; otherwise
        ' it comes from column 1. A FilterIsApplied value other than 0 or 1 takes column 1 and the
        ' unfiltered positioning below.
        If FilterIsApplied(fnNb) = 0 Then
            realLinePointer = linePtr(fnPtr(fnNb, 0), 0) - gridHeaderSize
        Else
            realLinePointer = linePtr(fnPtr(fnNb, 0), 1)
        End If

        If realLinePointer < 0 Then realLinePointer = 0
        If FilterIsApplied(fnNb) = 1 Then
            'calculate scroll according to line pointer
            If flObject(fnNb).bFileLenChars > 0 Then
                ' With a file length of 0, myScrollPercent keeps its earlier value.
                myScrollPercent = realLinePointer / flObject(fnNb).bFileLenChars * 100
            End If
            locScrollDistFromTop = myScrollHeight * myScrollPercent / 100
            ' Past the middle the cursor is raised by its own height to stay inside the track;
            ' pointers within 100 of the header size pin it to the top.
            If myScrollPercent > 50 Then locScrollDistFromTop = locScrollDistFromTop - myScrollCursor.Height
            If linePtr(fnPtr(fnNb, 0), 0) < gridHeaderSize + 100 Then locScrollDistFromTop = 0
        Else
            If flObject(fnNb).bFileLenChars > 0 Then
                ' Example: pointer 4,000 in 10,000 characters gives 40; with a 400 track and a 20
                ' cursor the distance is (400-20)*40/100 = 152. Above 98 becomes 100 so the end of
                ' the file reaches the bottom.
                theEstimator = CInt(realLinePointer / flObject(fnNb).bFileLenChars * 100)
            Else
                theEstimator = 1
            End If
            If theEstimator > 98 Then theEstimator = 100
            'calculate scroll according to line pointer
            locScrollDistFromTop = (myScrollHeight - myScrollCursor.Height) * theEstimator / 100
        End If
        ' Clamped to at least 2 and, at the bottom, to the track less the cursor height plus 2.
        If locScrollDistFromTop < 2 Then locScrollDistFromTop = 2
        If locScrollDistFromTop >= myScrollHeight - myScrollCursor.Height Then _
                locScrollDistFromTop = myScrollHeight - myScrollCursor.Height + 2

        ' The cursor moves only when the new position falls outside its current span, so shifts
        ' within its height leave it in place.
        If myScrollTop + locScrollDistFromTop < myScrollCursor.Top Or
                 myScrollTop + locScrollDistFromTop > myScrollCursor.Top + myScrollCursor.Height Then _
            myScrollCursor.Top = myScrollTop + locScrollDistFromTop
        myScrollDown.Top = myScrollTop + myScrollHeight

    End Sub

    ''' <summary>
    ''' Returns True for the first of slots 0 to 7, other than exceptThisOne, whose local file name
    ''' equals thisFile ignoring case; names containing :// never match. An exceptThisOne outside 0
    ''' to 7 excludes no slot.
    ''' </summary>
    Function fileAlreadyUsed(ByVal thisFile As String, ByVal showMessage As Boolean _
                             , ByVal exceptThisOne As Integer) As Boolean
        Dim theCtr As Integer = 0
        Dim theMsg As String
        For theCtr = 0 To 7
            If InStr(fileName(theCtr, 0), "://") = 0 And String.Compare(fileName(theCtr, 0), thisFile, True) = 0 Then
                If theCtr <> exceptThisOne Then
                    If showMessage Then
                        theMsg = fileName(theCtr, 0) & vbCrLf & vbCrLf & "is already used or opened!"
                        MsgBox(theMsg, MsgBoxStyle.Critical)
                    End If
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Runs search-replace over a remote WFS file block by block: each line holding a match may be
    ''' confirmed, changed lines go to the server through updateInWFS, and entries collected in
    ''' entriesToAdd are posted with postCommandWFR. Find settings are forced to case-insensitive,
    ''' no whole word, and replace index 99 when it was 0, then restored after the loop.
    ''' </summary>
    Sub wfsSearchReplace()


        Dim msgWF As String = ""
        Dim currentEntryPosition As Integer
        Dim savedPointer As Long
        Dim documentLineCtr As Integer
        Dim iChars, lineSplit As Integer
        Dim extraPointer As Integer
        Dim locEntry As String = ""
        Dim segmLines() As String
        Dim savedFindText As String = ""

        entriesToAdd = ""
        flObject(fnNb).bBlockPointer = 0
        ' Need bFileLenChars.
        findReplaceAll = False
        processFailedOrCancelled = False
        ' A file length below 1 ends the command at once; the progress percent divides by this
        ' length.
        If flObject(fnNb).bFileLenChars < 1 Then Exit Sub

        lastPageDisplayed = False
        showProgressBar("Search-replace in a remote WFS file")
        busFormShown = True

        If replaceRegex(fnNb) Then Call setupRegex()
        savedFindText = findText(fnNb)
        findText(fnNb) = FR_FindText(fnNb)

        Dim savedCase = findCase(fnNb)
        findCase(fnNb) = CompareMethod.Text
        Dim savedFindWW = findWW(fnNb)
        findWW(fnNb) = False

        Dim savedReplace = doReplaceIdx(fnNb)
        doReplaceIdx(fnNb) = doReplaceIdx(fnNb)
        If doReplaceIdx(fnNb) = 0 Then doReplaceIdx(fnNb) = 99

        Do
            readBinaryText(flObject(fnNb).bBlockPointer, True)
            locEntry = dataBlock
            savedPointer = flObject(fnNb).bBlockPointer
            ' The next read starts 4 characters before this block's end, so consecutive blocks
            ' overlap by 4; a block under 8 characters ends the loop.
            flObject(fnNb).bBlockPointer += dataBlock.Length - 4
            If Len(dataBlock) < 8 Then Exit Do

            If FoundText(dataBlock, 1, False) > 0 Then
                segmLines = Split(dataBlock, vbCr)
                extraPointer = 0
                For documentLineCtr = 0 To segmLines.Length - 1
                    ' extraPointer sums line lengths without the CR separators and only feeds the
                    ' progress display.
                    extraPointer += Len(segmLines(documentLineCtr))
                    If FoundText(segmLines(documentLineCtr), 1, False) > 0 Then

                        If InStr(segmLines(documentLineCtr), vbLf) > 0 Then _
                            segmLines(documentLineCtr) = Replace(segmLines(documentLineCtr), vbLf, "")

                        thisEntry = segmLines(documentLineCtr)
                        lineSplit = lineStatusAndSplit(thisEntry, True)

                        ' The entry's first characters (at most five, since the Mid statement
                        ' replaces no more than the new text's length) are blanked in dataBlock,
                        ' so a later identical line is found at its own position.
                        currentEntryPosition = InStr(dataBlock, thisEntry)
                        If currentEntryPosition > 0 Then Mid(dataBlock, currentEntryPosition, thisEntry.Length) = "     "
                        ' locEntry is used because it still holds the block without those blanks.
                        If flObject(fnNb).bUnicode = 3 Then
                            currentEntryPosition += diffUTF16toUTF8(Mid(locEntry, 1, currentEntryPosition))
                        End If
                        ' Example: a block read at 2,000 with the entry at character 31 gives a
                        ' file position of 2,030.
                        thisLinePtr = savedPointer + currentEntryPosition - 1
                        If lineSplit <> 1 Then thisLineIsSelected = False
                        ' Without replace-all each line is confirmed: busformReturn 7 skips the
                        ' line, 2 cancels the run, and a cleared vbBusy leaves both loops through
                        ' the !quit? marker.
                        If lineSplit = 1 And Not findReplaceAll And thisLineIsSelected Then
                            If doReplacement(True, foundFindText, foundReplacedText) Then
                                showFilterTest("confirm") 'asks and modifies thisEntry
                                If busformReturn = 7 Then thisLineIsSelected = False
                                If busformReturn = 2 Then
                                    thisLineIsSelected = False
                                    processFailedOrCancelled = True
                                End If
                            Else
                                thisLineIsSelected = False
                            End If
                            If Not vbBusy Then msgWF = "!quit?" : Exit For
                        End If
                        If thisLineIsSelected Then
                            doReplacement(False, "", "")
                            If Not vbBusy Then msgWF = "!quit?" : Exit For
                            'Calculate the new actual length of the entry in WFS.
                            msgWF = thisEntry
                            trimWhiteSpaces(msgWF, "")

                            currentEntryPosition = InStr(segmLines(documentLineCtr), msgWF)
                            If currentEntryPosition = 1 Then
                                'The content is identical to what is in the line (including status).
                                msgWF = segmLines(documentLineCtr)
                                trimWhiteSpaces(msgWF, "")
                                currentEntryPosition = InStr(msgWF, thisEntry)
                            End If

                            If currentEntryPosition <> 1 Then
                                updateInWFS(segmLines(documentLineCtr), thisEntry, False)
                                ' During replace-all, each server update is followed by a 100 ms
                                ' pause.
                                If findReplaceAll Then waitMilliSeconds(100, False)
                            End If
                        End If
                    End If
                    If processFailedOrCancelled Then Exit For
                Next
            End If  'searchText > 0

            If msgWF = "!quit?" Then Exit Do

            ' This must run regardless if the text was found or not!
            If busFormShown Then
                ' Example: block start 3,000 plus 500 of line lengths in a 7,000-character file
                ' shows 50%.
                If flObject(fnNb).bFileLenChars > 0 Then iChars = (savedPointer + extraPointer) / flObject(fnNb).bFileLenChars * 100 Else iChars = 0
                msgWF = "Pointer: " & Format(savedPointer + extraPointer, "###,##0") & "      " & Str(iChars) & "%"
                refreshProgressBar(iChars, msgWF)
            End If
            If processFailedOrCancelled Or lastPageDisplayed Then Exit Do
            ' Once set, the next block is still read and processed, and the check above then ends
            ' the loop.
            If flObject(fnNb).bBlockPointer + fileBlockSize > flObject(fnNb).bFileLenChars Then lastPageDisplayed = True

            ' Pending entries are posted once over 24,000 characters, with command 52 when fnPtr
            ' column 6 is nonzero and 10 otherwise, followed by a one-second pause.
            If entriesToAdd.Length > 24000 Then
                If fnPtr(fnNb, 6) <> 0 Then
                    iChars = 52
                Else
                    iChars = 10
                End If
                msgWF = postCommandWFR(iChars, entriesToAdd)
                entriesToAdd = ""
                waitMilliSeconds(1000, False)
            End If

            If dataBlock.Length < 20 Then
                ' A short reply containing not connected, in any letter case, ends the loop.
                If InStr(1, dataBlock, "not connected", CompareMethod.Text) > 0 Then Exit Do
            End If

        Loop

        findText(fnNb) = savedFindText
        findWW(fnNb) = savedFindWW
        findCase(fnNb) = savedCase
        doReplaceIdx(fnNb) = savedReplace

        ' Whatever is still pending is posted with the same command choice.
        If entriesToAdd.Length > 0 Then
            If fnPtr(fnNb, 6) <> 0 Then
                iChars = 52
            Else
                iChars = 10
            End If
            msgWF = postCommandWFR(iChars, entriesToAdd)
            entriesToAdd = ""
        End If

        If busFormShown Then busForm.Close()
        modelessFormRunning = 0
        lastPageDisplayed = False

        msgWF = replacementsMade & " replacements were made."

        If processFailedOrCancelled Then msgWF = msgWF & "~~The process was interrupted."
        WfMessageBox(msgWF, MsgBoxStyle.OkOnly, "PlusTools")
        vbBusy = False
    End Sub

    ''' <summary>
    ''' Redisplays the current page, or finds textToFind in it, while file variables are pushed and
    ''' popped with 5; dataBlock and fnPtr(fnNb,9) are saved and restored separately after the pop.
    ''' </summary>
    Sub refreshPageKeepVariables(ByVal textToFind As String)
        Dim locStr As String = ""
        Dim locPtr As Integer

        pushFileVariables(5, False)
        locStr = dataBlock
        locPtr = fnPtr(fnNb, 9)     'the filter engine modifies this variable.
        allowGoToLastLine = False
        If textToFind.Length > 0 Then
            findTextInPage(textToFind)
        Else
            displayEditorPage(False, True)
        End If
        MainGrid.Refresh()
        Call popFileVariables(5, False)
        dataBlock = locStr
        fnPtr(fnNb, 9) = locPtr

    End Sub

    ''' <summary>
    ''' Asks the server to reorganize the current file, after a Yes/No confirmation for names
    ''' containing ://; No clears vbBusy. The name from its sixth character on, cut by truncateStr
    ''' at : and then at @, is sent with command 58 when fnPtr column 6 is nonzero, else 4.
    ''' </summary>
    Public Sub WFSreorganize()
        Dim msg As String = ""

        If InStr(fileName(fnNb, 0), "://") > 0 Then
            msg = "This command reorganizes the file on the server. This may take some time, depending on that file's size. "
            msg = msg & "During that time, the file may not be available."
            msg = msg & vbCrLf & vbCrLf & "Proceed?"
            If MsgBox(msg, MsgBoxStyle.YesNo) <> vbYes Then
                vbBusy = False
                Exit Sub
            End If
        End If
        msg = Mid(fileName(fnNb, 0), 6)
        truncateStr(msg, ":", CompareMethod.Binary, 0)
        truncateStr(msg, "@", CompareMethod.Binary, 0)
        If fnPtr(fnNb, 6) <> 0 Then
            postCommandWFR(58, msg)
        Else
            postCommandWFR(4, msg)
        End If
        ' The server's file is sorted and shorter: it is read again, its counters too, as after a local reorganize.
        OpenAnyFile()

    End Sub

    ''' <summary>
    ''' Returns True when the file does not exist or the user clicks OK to overwrite, False on
    ''' Cancel. The parameter fileName hides the form's fileName array inside this function.
    ''' </summary>
    Function warnIfFileExistsProceed(ByRef fileName As String) As Boolean
        Dim msg As String = ""
        Dim userRep As Integer

        If fileExists(fileName, False) Then
            msg = fileName & "~~already exists.~~Click ""OK"" to overwrite it and proceed, ""Cancel"" to cancel this operation."
            userRep = WfMessageBox(msg, MsgBoxStyle.OkCancel, "PlusTools")
            If userRep = vbOK Then
                warnIfFileExistsProceed = True
            Else
                warnIfFileExistsProceed = False
            End If
        Else
            warnIfFileExistsProceed = True
        End If
        Exit Function
    End Function

    ''' <summary>
    ''' Writes iBars filled bars and 5 - iBars empty ones to the status label; a negative i omits
    ''' the percentage and Escape hint. Example: iBars 3 and i 40 show ▰▰▰▱▱ (40%).
    ''' </summary>
    Sub showMiniProgressBar(ByVal i As Integer, ByVal jobDescription As String)
        iBars = iBars + 1
        ' An out-of-range iBars restarts at 1, and each wrap pauses 1 ms.
        If iBars > 5 Or iBars < 1 Then
            iBars = 1
            waitMilliSeconds(1, False)
        End If
        If i > -1 Then
            ToolStripStatusLabel1.Text = jobDescription & "   " & StrDup(iBars, "▰") & StrDup(5 - iBars, "▱") & "   (" & i & "%)  Press Escape to cancel"
        Else
            ToolStripStatusLabel1.Text = jobDescription & "   " & StrDup(iBars, "▰") & StrDup(5 - iBars, "▱")
        End If
        ' Refresh repaints the label at once, so it updates even while a long job keeps the form
        ' busy.
        ToolStripStatusLabel1.Refresh()

    End Sub

    ''' <summary>
    ''' Starts strBuild1 with the output header: the text of dataBlock before the position
    ''' posStartTag returns, or a rebuilt header when that text is missing or invalid. Returns False
    ''' only when the user cancels the rebuild prompt.
    ''' </summary>
    Function addHeaderToStringBuilder() As Boolean
        Dim headerStr As String = ""
        Dim initiateHeader As Boolean = False

        fnPtr(fnNb, 9) = posStartTag(dataBlock, 1)
        ' A position under 2 means no text precedes it, so there is no header to keep.
        If fnPtr(fnNb, 9) < 2 Then
            initiateHeader = True
        Else
            headerStr = Mid(dataBlock, 1, fnPtr(fnNb, 9) - 1)
            trimWhiteSpaces(headerStr, "")
        End If

        ' A nonzero code type rebuilds when a language code is missing, <body is absent, or, with
        ' column 6 at 0, <tmx or <header is absent. Jobs 5 and 13 rebuild without asking; other
        ' jobs ask, then call getLanguages.
        If fnPtr(fnNb, 5) > 0 Then
            If flObject(fnNb).bSourceLang.Length < 1 Or flObject(fnNb).bTargetLang.Length < 1 Then initiateHeader = True
            If initiateHeader Or InStr(1, headerStr, "<body", CompareMethod.Text) = 0 Or (fnPtr(fnNb, 6) = 0 And (InStr(1, headerStr, "<tmx", CompareMethod.Text) = 0 _
                       Or InStr(1, headerStr, "<header", CompareMethod.Text) = 0)) Then
                initiateHeader = True
                If theJob <> 5 And theJob <> 13 Then
                    headerStr = "Invalid header!.~~The header can be rebuilt if you provide language codes.~~""OK"" to proceed, ""Cancel"" to cancel."
                    If WfMessageBox(headerStr, MsgBoxStyle.OkCancel, "PlusTools") <> vbOK Then Return False
                    getLanguages()
                End If
            End If
        Else
            ' A TXT header is kept only if it holds a tab followed by % or !; job 3 with
            ' reverseFile always rebuilds.
            If InStr(1, headerStr, vbTab & "%") + InStr(1, headerStr, vbTab & "!") = 0 Then initiateHeader = True
            If theJob = 3 And reverseFile Then initiateHeader = True
        End If

        If initiateHeader Then
            If fnPtr(fnNb, 5) <> 0 Then
                If fnPtr(fnNb, 6) <> 0 Then
                    headerStr = makeTBXheader()
                Else
                    headerStr = makeTMXheader()
                End If
            Else
                headerStr = makeTXTheader()
            End If
            ' A rebuilt header replaces the position found above with 1.
            fnPtr(fnNb, 9) = 1
        End If
        trimWhiteSpaces(headerStr, "")
        ' A header of 10 characters or fewer after trimming leaves strBuild1 untouched; TXT
        ' headers get eight tabs before the line end.
        If headerStr.Length > 10 Then
            If fnPtr(fnNb, 5) = 0 Then headerStr = headerStr & StrDup(8, vbTab)
            strBuild1 = New StringBuilder(headerStr & theEOL)
        End If
        Return True
    End Function

End Class
