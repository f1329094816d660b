Imports System.Text

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    Public Sub informUser()
        Dim thatPar As String
        Dim rowNb As Integer

        ' Checks the first MT row when there is one, otherwise row 0.
        If firstMTindex > -1 Then
            rowNb = firstMTindex
        Else
            rowNb = 0
        End If
        ' Under 4 characters of TM and MT text with no suggestion list means nothing to offer.
        ' userInformed is set even when the tip is not shown.
        If Len(tmTUs(0)) + Len(mtTUs(rowNb)) < 4 And DataGridView1.Visible = False Then
            If userEducation(14) = 0 Then
                If Len(targetAsSeenInBrowser) > 1 Then
                    thatPar = "Edit the target segment"
                Else
                    thatPar = "Type your translation in the target segment"
                End If
                thatPar += ", then press " + altKey + "+Down."
                showHelp(14, "The target segment is ready", thatPar, MsgBoxStyle.OkOnly, "")
            End If
            userInformed = True
        End If

        If Len(tmTUs(0)) + Len(mtTUs(rowNb)) > 4 And DataGridView1.Visible = True Then
            If (userEducation(29) = 0) And (catPrefill = False) Then
                If DataGridView1.Rows.Count > 1 Then
                    thatPar = "Suggestions are listed under the target segment."
                    thatPar += "~~Use Up/Down to select a suggestion, then press Enter."
                Else
                    thatPar = "There is a suggestion under the target segment."
                    thatPar += "~~Press Enter to transfer it in the target segment."
                End If
                thatPar += "~~At any time, take the cursor back to the beginning of the segment to show the suggestion list again."
                thatPar += "~~MT suggestions begin with two letters: GT for Google Translate, MS for Microsoft Translator, etc."
                thatPar += "~~TM suggestions begin with their match score, from 50 to 100."
                showHelp(29, "TM or MT suggestions are available", thatPar, MsgBoxStyle.OkOnly, "")
            End If
            userInformed = True
        End If
    End Sub
    Public Sub reSegmentXLIFF()
        Dim openTagLocation As Integer
        Dim cellBeginsAt As Integer = 0
        Dim cellEndsAt As Integer
        Dim thisSeg As String = ""
        Dim beforeTag As String = ""
        Dim afterTag As String = ""
        Dim i As Integer
        Dim whereParagraphBegins As Integer = 0
        Dim whereParagraphEnds As Integer = 0
        Dim bTemp As Boolean
        Dim iTemp As Integer
        Dim iTemp2 As Integer
        Dim catBy As Integer

        ' An open source edit is ended before the paragraph is read from dataBlock.
        If WebBrowserSource.Visible Then Call endTranslation(False)
        Timer1.Stop() : timerIsStarted = False
        thisSeg = MainGrid.Rows(fnPtr(fnNb, 0)).Tag.ToString ' <trans-unit> tag of current Cell that's beeing resegmented
        beforeTag = grabTag(thisSeg, "<trans-unit", openTagLocation, 1, CompareMethod.Binary)
        If beforeTag.Length > 0 Then
            openTagLocation = inStrTransUnit(beforeTag)
        End If

        If openTagLocation > 0 Then
            cellBeginsAt = InStr(openTagLocation, dataBlock, "</trans-unit>")
        End If
        If cellBeginsAt > 0 Then
            whereParagraphBegins = instrRevTag(dataBlock, "<w:p", cellBeginsAt)
        End If
        ' Every early exit lifts suspendDisplay so the editor keeps redrawing.
        If whereParagraphBegins = 0 Then suspendDisplay = False : Exit Sub
        whereParagraphEnds = InStr(whereParagraphBegins, dataBlock, "</w:p>")
        If whereParagraphEnds = 0 Then suspendDisplay = False : Exit Sub
        ' A span under 8 characters cannot hold a whole paragraph, so this is treated as a lookup
        ' failure.
        If whereParagraphEnds < whereParagraphBegins + 8 Then
            MsgBox("Problem finding the entire paragraph in dataBlock", vbOKOnly, "debugging")
            suspendDisplay = False : Exit Sub
        End If

        ' The extra 6 covers "</w:p>" itself: a paragraph at 10 with "</w:p>" at 50 gives 46
        ' characters, positions 10 to 55.
        docSourceRawNoTags = Mid(dataBlock, whereParagraphBegins, whereParagraphEnds - whereParagraphBegins + 6)
        trimWhiteSpaces(docSourceRawNoTags, "")
        ' beforeTag keeps the trimmed paragraph as the search key. It must still match dataBlock
        ' verbatim, or re-segmenting is reported as failed and nothing is written.
        beforeTag = docSourceRawNoTags
        If docSourceRawNoTags Like "*[" & vbCr & vbLf & "]*" Then     ' carriage returns won't work within a dataGrid cell, hence the substitution
            ListReplace(docSourceRawNoTags, ",^013^010:,^013:,^010:,:", CompareMethod.Binary)   'these are Word invisible paragraph marks, for line breaks: shift+enter
        End If
        removeTargetsFromXLF(docSourceRawNoTags)
        ' Existing comment markers are swapped for placeholders so the whole paragraph can be
        ' wrapped in one comment below. They are restored only after the HTML round trip, so these
        ' placeholders must not occur in document text.
        docSourceRawNoTags = Replace(docSourceRawNoTags, "<!--", "zzapQyy--") '   only one instance of bookmarks possible
        docSourceRawNoTags = Replace(docSourceRawNoTags, "-->", "--yyQpazz") '       in any text. Bookmarks can wrap insertions,
        ' Wraps the paragraph in one comment and marks each source end with {pAr}, which later
        ' becomes the segment break.
        docSourceRawNoTags = "<!--" & Replace(docSourceRawNoTags, "</source>", "{pAr}</source>") & "-->"
        iTemp = 1
        busFormDialogName = grabTag(docSourceRawNoTags, "<source", iTemp2, iTemp, CompareMethod.Binary)
        ' busFormDialogName is borrowed as scratch here. It is reassigned to "reSegment" before
        ' the dialog opens.
        Do While busFormDialogName.Length > 2
            ' Closes the comment right after each <source ...> opening tag, so only source text
            ' stays outside comments. The search restarts four characters past the tag found.
            docSourceRawNoTags = Mid(docSourceRawNoTags, 1, iTemp2 + busFormDialogName.Length - 1) & "-->" & Mid(docSourceRawNoTags, iTemp2 + busFormDialogName.Length)
            iTemp = iTemp2 + 4
            busFormDialogName = grabTag(docSourceRawNoTags, "<source", iTemp2, iTemp, CompareMethod.Binary)
        Loop

        ' commented tags will show source is segmented - the sentence is complete
        ListReplace(docSourceRawNoTags, ",</source>:<!--</source>,<!--<!--<!--:<!--,<!--<!--:<!--,-->-->-->:-->,-->-->:-->,:", CompareMethod.Binary)
        docSourceRawNoTags = tagXLIFFSegment_To_Display(docSourceRawNoTags, 0, 1, False) ' delete tags
        docSourceRawNoTags = tagXLIFFSegment_To_HTML(docSourceRawNoTags, 0, editorHTMLforecolor, webSourceBackHTMLColor, True)  ' revert to comments and highlight the text

        busFormDialogName = "reSegment"
        blockEvents = False
        Timer1.Stop() : timerIsStarted = False
        showTMcompanion("reSegment")
        ' "canCelled" is left when the dialog is dismissed; nothing is written back.
        If docSourceRawNoTags = "canCelled" Then
            docSourceRawNoTags = ""
            blockEvents = False
        Else
            ListReplace(docSourceRawNoTags, ",^013^010^013^010:,&nbsp;: ,:", CompareMethod.Binary)
            If InStr(docSourceRawNoTags, vbCr) + InStr(docSourceRawNoTags, vbLf) > 0 Then ListReplace(docSourceRawNoTags, ",^013^010:,^013:,^010:,:", CompareMethod.Binary) '****************** this next part takes line breaks out
            trimWhiteSpaces(docSourceRawNoTags, "")
            ' Each pass drops one three-character "<P>" from the front.
            Do While InStr(1, docSourceRawNoTags, "<P>", vbTextCompare) = 1 And docSourceRawNoTags.Length > 4
                docSourceRawNoTags = Mid(docSourceRawNoTags, 4)
            Loop
            cellBeginsAt = InStrRev(docSourceRawNoTags, "</P>", , vbTextCompare)
            Do While cellBeginsAt > 0 And docSourceRawNoTags.Length > 4
                ' Cuts a "</P>" only near the end: with 20 characters and the tag at 17, 16
                ' remain. An earlier "</P>" ends the loop.
                If cellBeginsAt > docSourceRawNoTags.Length - 5 Then
                    docSourceRawNoTags = Mid(docSourceRawNoTags, 1, cellBeginsAt - 1)
                    cellBeginsAt = InStrRev(docSourceRawNoTags, "</P>", , vbTextCompare)
                Else
                    Exit Do
                End If
            Loop
            ListReplace(docSourceRawNoTags, ",<!--:,-->:,<br>:<p>,<br/>:<p>,</p>:<p>,<p><p>:<p>,<p>:{pAr},{pAr}{pAr}:{pAr},{pAr}</source>:</source>,<source>{pAr}:</source>,:", CompareMethod.Text)   ' revert to highlighted text with line breaks <br>
            docSourceRawNoTags = untagXLIFFSegment_To_VisibleText(docSourceRawNoTags)
            docSourceRawNoTags = Replace(docSourceRawNoTags, "zzapQyy--", "<!--")
            docSourceRawNoTags = Replace(docSourceRawNoTags, "--yyQpazz", "-->")
            ' Runs after the placeholders are restored, so the grid loads XML with its original
            ' comment markers.
            Call XLIFF_to_XML(docSourceRawNoTags) ' must come back to XML for further loading the grid
            docSourceRawNoTags = Replace(docSourceRawNoTags, "{pAr}", userSegmentBreak)

            bTemp = segmentAtSoftBreaks
            segmentAtSoftBreaks = True
            ' loopToCollectAllSegments writes into strBuild0, so it is reset first and afterTag is
            ' read from it.
            strBuild0 = New StringBuilder("")
            ' The three option flags are saved in iTemp, cellBeginsAt and openTagLocation, which
            ' are free here. The flags are forced for segment collection and restored right after,
            ' so these variables must not be reused before the restore.
            If catMTOneByOne = True Then iTemp = 1 Else iTemp = 0
            catMTOneByOne = True
            If catMinimalSetup = True Then cellBeginsAt = 1 Else cellBeginsAt = 0
            catMinimalSetup = False
            If mtIsActive = True Then openTagLocation = 1 Else openTagLocation = 0
            mtIsActive = False
            Call loopToCollectAllSegments(docSourceRawNoTags, 1) '        Tags will be addressed individually 1-2014
            afterTag = strBuild0.ToString
            catMTOneByOne = (iTemp = 1)
            catMinimalSetup = (cellBeginsAt = 1)
            mtIsActive = (openTagLocation = 1)
            segmentAtSoftBreaks = bTemp
            i = 1

            If InStr(dataBlock, beforeTag) > 0 Then 'reSegment
                cellBeginsAt = instrTag(1, afterTag, "<w:p", 0)
                If cellBeginsAt > 1 Then afterTag = Mid(afterTag, cellBeginsAt)
                cellBeginsAt = InStrRev(afterTag, "</w:p>")
                ' Keeps everything up to the closing ">" of the last "</w:p>": with that tag at
                ' 95, the first 100 characters remain.
                If cellBeginsAt > 1 Then afterTag = Mid(afterTag, 1, cellBeginsAt + 5)              '  250116
                afterTag = Replace(afterTag, userSegmentBreak, "")
                ' Replace swaps every occurrence of beforeTag, not just this paragraph.
                dataBlock = Replace(dataBlock, beforeTag, afterTag)
                ' Joining the new paragraph to its neighbours can double these markers, so they
                ' are collapsed back to one.
                ReplaceIfFound(dataBlock, "<!--WFX<!--WFX", "<!--WFX", CompareMethod.Binary)
                ReplaceIfFound(dataBlock, "XFW-->XFW-->", "XFW-->", CompareMethod.Binary)
                ' Renumbers every trans-unit id from 1 in document order, e.g. 1, 2, 5, 3 become
                ' 1, 2, 3, 4. An id is rewritten only when it differs. The loop stops at the first
                ' unit with no ' id="' after it.
                cellBeginsAt = InStr(dataBlock, "<trans-unit")
                Do While cellBeginsAt > 0
                    catBy = InStr(cellBeginsAt, dataBlock, " id=" & Chr(34))
                    ' The value starts five characters after the match, past the space, id= and
                    ' the quote.
                    If catBy > 0 Then cellEndsAt = InStr(catBy + 5, dataBlock, Chr(34)) Else cellEndsAt = 0
                    If cellEndsAt > catBy + 4 Then
                        If (Mid(dataBlock, catBy + 5, cellEndsAt - catBy - 5) <> CStr(i)) Then '      keep segment numbers intact
                            dataBlock = Mid(dataBlock, 1, catBy + 4) & i & Mid(dataBlock, cellEndsAt)
                        End If
                        i += 1
                    Else
                        Exit Do
                    End If
                    cellBeginsAt = InStr(cellBeginsAt + 10, dataBlock, "<trans-unit")
                Loop

                singleBlock = dataBlock
                catBlockIsDirty += 1 : Call saveBlockIfneeded(False)
            Else
                MsgBox("Re-segmenting failed", MsgBoxStyle.OkOnly, "Debugging")
            End If

            blockEvents = False
            Call displayEditorPage(True, False)
        End If
    End Sub
    Public Sub updateDataBlock(findWhat As String, replaceWith As String)
        ' function replaces text in dataBlock (where XML is stored)
        ' and increments the dataGridView pointers so the document can be parsed again any time
        ' This function is a good one, despite what you think. 171215
        Dim replaceLength As Integer
        Dim startPos As Integer
        Dim matchAt As Integer
        Dim offset As Integer
        Dim rowNb As Integer

        ' Length change applied to later pointers; replacing "cat" with "mouse" shifts them by 2.
        replaceLength = replaceWith.Length - findWhat.Length
        ' Turns the match position into an absolute pointer, taking dataBlock to start at
        ' fnPtr(fnNb, 2): 1000 with a match at 50 gives 1049.
        matchAt = InStr(dataBlock, findWhat)
        startPos = fnPtr(fnNb, 2) + matchAt - 1
        If matchAt > 0 Then
            dataBlock = Replace(dataBlock, findWhat, replaceWith)
            For rowNb = 0 To MainGrid.Rows.Count - 1
                ' Finds the first row starting at or after the edit, with four characters of
                ' tolerance. That row keeps its pointers; only rows after it shift.
                If linePtr(rowNb, 0) >= startPos - 4 Then
                    Exit For                ' first we have to find the row to update the pointers from
                End If
            Next
            If rowNb <= MainGrid.Rows.Count - 1 Then         ' update the pointers so that the document can be parsed again if needed, without reloading the whole doc
                ' Runs to Rows.Count, one past the last row index, so linePtr needs that extra
                ' entry.
                For offset = rowNb + 1 To MainGrid.Rows.Count
                    linePtr(offset, 0) += replaceLength
                    linePtr(offset, 1) += replaceLength
                Next
            End If
        End If
    End Sub
    Public Sub removeTargetsFromXLF(ByRef thatPar As String)
        ' if more than one target in thatPar, it has to be removed so that the source segment can be reformated without conflicting with the target
        Dim loc1 As Integer
        Dim loc2 As Integer

        loc1 = instrTag(1, thatPar, "<target", 0)
        Do While loc1 > 0
            loc2 = InStr(loc1, thatPar, "</target>")
            If loc2 > loc1 Then
                ' Overwrites the whole target element (9 is the length of "</target>") with the
                ' same number of Chr(6), so later positions in thatPar stay valid while the loop
                ' goes on. The filler is stripped at the end, along with any Chr(6) already in the
                ' text. A "<target" with no closing tag is left in place.
                Mid(thatPar, loc1, loc2 - loc1 + 9) = StrDup(loc2 - loc1 + 9, Chr(6))
            End If
            loc1 = instrTag(loc1 + 2, thatPar, "<target", 0)
        Loop
        If InStr(thatPar, Chr(6)) > 0 Then thatPar = Replace(thatPar, Chr(6), "")
    End Sub

    Public Sub editCellFreehand()
        ' New feature 1.9.1: freehand edit of a cell
        Dim dataGridOk As Boolean

        dataGridOk = goGetOneTU()
        If Not dataGridOk Then Exit Sub
        ' The row pointer and text are kept before the dialog can change thisEntry.
        thisPointerBeforeEdit = linePtr(fnPtr(fnNb, 0), 0)
        trimWhiteSpaces(thisEntry, "")
        thisEntryBeforeEdit = thisEntry : thisRawEntry = thisEntry
        ' The box is sized for the entry at 80% of the grid width and of gridMaxHeight.
        boxXY = getTestSize(thisEntry, gridLabelTestSize, CInt(MainGrid.Width * 0.8), CInt(gridMaxHeight * 0.8))
        suspendDisplay = True
        editFreehand = thisEntry
        Call showBusForm("http")
        ' A return of 2 leaves the entry unchanged and only lifts suspendDisplay.
        If busformReturn = 2 Then suspendDisplay = False : Exit Sub
        thisEntry = editFreehand : Call afterEditEntry(False)
        Call displayEditorPage(True, False)
    End Sub
    Public Function getCellSize(cellText As String, forcedWidth As Integer, forcedHeight As Integer) As Size
        ' This function creates a symbolic dataGrid where the cell is loaded with cellText
        ' If forcedHeight = 0 , the column width is frozen and the row height is adjusted
        ' If forcedHeight <> 0, the row height is frozen and the column width is adjusted ____ 150615
        Dim thisGrid As DataGridView = DataGridView3

        ' DataGridView3 is shared with createArrayOfLines and keeps whatever modes were set last,
        ' so each branch sets wrap and auto-size modes before measuring.
        thisGrid.Visible = True
        ' An empty grid has no Rows(0) to measure.
        If thisGrid.Rows.Count < 1 Then thisGrid.Rows.Add() ' This test is here just to make sure the grid is not empty. an empty grid messes thigs up after. 100815
        If forcedHeight <> 0 Then
            thisGrid.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.False     ' to auto resize width, we need to prevent wrapping
            thisGrid.Rows(0).Height = forcedHeight
            thisGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.AllCells  ' reset default settings for width and height
            thisGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            thisGrid.AutoSize = True
        Else
            thisGrid.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
            thisGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            thisGrid.Columns(0).Width = forcedWidth
            thisGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
            thisGrid.AutoSize = True
        End If
        thisGrid.Rows(0).Cells(0).Value = cellText
        ' Only the dimension that is not frozen is recomputed.
        If forcedHeight <> 0 Then thisGrid.AutoResizeColumns() Else thisGrid.AutoResizeRows()
        thisGrid.Visible = False
        getCellSize = thisGrid.Rows(0).Cells(0).Size
    End Function
    Public Sub gotoSegment(segID As Integer)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim thatPar As String

        i = 1
        Do
            j = instrTag(i, dataBlock, "<trans-unit", 0)
            ' No unit left with the requested id: returns without moving.
            If j = 0 Then Exit Sub
            k = InStr(j, dataBlock, " id=")
            If k > 0 Then
                ' Reads at most five characters of the id value, skipping ' id="'.
                thatPar = Mid(dataBlock, k + 5, 5)
                k = safeIntVal(thatPar)
                If k = segID Then
                    fnPtr(fnNb, 9) = i
                    ' The display start is placed 100 characters before the search position and
                    ' moved back before the page is redrawn and the row selected by id.
                    fnPtr(fnNb, 2) = i - 100
                    Call moveBackInFileNbrOfLines(4)
                    fnPtr(fnNb, 9) = fnPtr(fnNb, 2)
                    Call displayEditorPage(False, True)
                    Call selectCellBySegmentID(segID)
                    Me.BringToFront()
                    Exit Do
                End If
            End If
            ' The start moves by only 4, so the same "<trans-unit" can be found again until the
            ' start passes it.
            i += 4
        Loop
    End Sub
    Public Sub selectCellBySegmentID(segID As Integer)
        Dim i As Integer

        For i = 0 To MainGrid.Rows.Count - 1
            ' Compares column 0 text with the id; the first matching row is selected, and none if
            ' no row matches.
            If MainGrid.Rows(i).Cells(0).Value.ToString = CStr(segID) Then
                fnPtr(fnNb, 0) = i
                Call selectCell()
                Exit For
            End If
        Next
    End Sub
    Public Sub createArrayOfLines(thisCellT As String, isCJK As Boolean)
        ' This function build a simulated dataGrid that will replicate the production dataGrid in all functions
        ' Breaks the text into lines in an arrayOfLines(i,1) that is similar to the grid cells in real grid
        ' For languages that use spaces between words, each line ends with an entire word.
        ' isCJK is a boolean. For CJK/Thai, line ends on a character instead.
        ' 071015
        Dim lNbr As Integer = 0
        Dim nextDelim As Integer
        Dim previousDelim As Integer = 1
        Dim heightBefore As Integer = 0
        Dim i As Integer
        Dim thisGrid As DataGridView = DataGridView3

        thisGrid.Visible = True : thisGrid.SendToBack()
        If thisGrid.Rows.Count < 1 Then thisGrid.Rows.Add(Split(vbTab & vbTab & vbTab, vbTab)) ' This test is here just to make sure the grid is not empty. an empty grid messes thigs up after. 100815
        thisGrid.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
        thisGrid.Columns(0).Width = MainGrid.Columns(fnPtr(fnNb, 1)).Width
        thisGrid.Rows(0).Cells(0).Value = ""
        previousDelim = 1
        nextDelim = 1
        i = 1
        Do
            ' Text is fed in one word at a time (40 characters at a time for CJK), and a line ends
            ' wherever the row height grows.
            If isCJK Then nextDelim = i + 40 Else nextDelim = InStr(i, thisCellT, " ")
            If nextDelim = 0 Then nextDelim = Len(thisCellT)
            heightBefore = thisGrid.Rows(0).Height
            thisGrid.Rows(0).Cells(0).Value = Mid(thisCellT, 1, nextDelim)
            thisGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
            thisGrid.AutoResizeRows()
            If (heightBefore <> thisGrid.Rows(0).Height) And (i > 1) Then
                If (i - previousDelim) > 1 Then
                    ' Takes the text before the word that caused the wrap, minus its space: for
                    ' "ab cd ef" wrapping at "ef", i is 7 and the line is "ab cd".
                    gridCellLines(lNbr, 0) = Mid(thisCellT, previousDelim, i - previousDelim - 1) '   THIS WAS CODED RECENTLY!
                    gridCellLines(lNbr, 1) = gridCellLines(lNbr, 0) '         if bug appears be carefull!
                End If
                previousDelim = i
                lNbr += 1
                ' At most ten wrapped lines are recorded. With the last line and two blank lines
                ' after it, gridCellLines needs at least 13 rows.
                If lNbr > 9 Then Exit Do
            End If
            If nextDelim < Len(thisCellT) Then i = nextDelim + 1 Else Exit Do
        Loop                                                        ' buildArray
        ' Setting thisGrid to Nothing clears only the local reference; DataGridView3 stays on the
        ' form for later measurements.
        thisGrid.Visible = False : thisGrid = Nothing : gridCellLines(lNbr, 0) = Mid(thisCellT, previousDelim, nextDelim)

        If gridCellLines(lNbr, 0) Is Nothing Then gridCellLines(lNbr, 0) = ""                                                                                          ' bullet proofing  200316
        gridCellLines(lNbr, 1) = gridCellLines(lNbr, 0)
        If gridCellLines(lNbr, 1) Is Nothing Then gridCellLines(lNbr, 1) = ""

        gridCellLines(lNbr + 1, 0) = "" : gridCellLines(lNbr + 1, 1) = "" : gridCellLines(lNbr + 2, 0) = "" : gridCellLines(lNbr + 2, 1) = "" ' add empty lines to clear any additional line brought by the last row.
    End Sub
    Public Sub setActiveControl()
        ' Focus goes to the first available of: target browser, busForm, filterTest, gridEditBox,
        ' MainGrid. Focus errors are swallowed and reported only when isDebugger is set.
        Try
            If WebBrowserTarget.Visible Then
                Me.ActiveControl = WebBrowserTarget
                If WebBrowserTarget.Document IsNot Nothing Then
                    WebBrowserTarget.Document.Focus()
                    WebBrowserTarget.Document.ActiveElement.Focus()
                    If WebBrowserTarget.Document.GetElementById("seg") IsNot Nothing Then
                        WebBrowserTarget.Document.GetElementById("seg").Focus()
                        WebBrowserTarget.Document.ActiveElement.Focus()
                    End If
                    Call myInvokeScript("sFocus", WebBrowserTarget, True, "")
                End If
            Else
                If busForm.IsHandleCreated Then
                    busForm.BringToFront() : busForm.Activate()
                ElseIf filterTest.IsHandleCreated Then
                    filterTest.BringToFront() : filterTest.Activate()
                ElseIf gridEditBox.Visible Then
                    gridEditBox.Focus() : ActiveControl = gridEditBox
                Else
                    If MainGrid.Visible Then
                        MainGrid.Focus() : ActiveControl = MainGrid
                    End If
                End If
            End If
        Catch ex As Exception
            If isDebugger Then MsgBox("focus problem")
        End Try
    End Sub
    Private Sub button1_enter(sender As Object, e As EventArgs) Handles Button1.Enter
        Call setActiveControl()
    End Sub

    Private Sub DGV_KeyUp(sender As Object, e As KeyEventArgs) Handles MainGrid.KeyUp
        isGridKeyDown = False
        If Not gridEditBox.Visible Then
            Call updateStatusBar()
            Call setScroll()
            ' Counts down one per key release while not editing and never drops below 0.
            If highlightedMessage > 0 Then highlightedMessage -= 1
        End If
    End Sub

    Private Sub DGV_MouseWheel(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles MainGrid.MouseWheel
        ' function modified 26/02/14  script fails if cursor is on the first row of a wrapped cell and the user scroll up (e.delta < 0)
        ' This was a major bug: big cells at the top half of the screen would not scroll down. 0702/2014
        ' In this contest, the correct code pointer for scrolling up is the 1st row - 1
        If WebBrowserSource.Visible = True Or gridEditBox.Visible = True Then Exit Sub
        blockEvents = True
        ' A negative delta (wheel toward the user) moves to the next row. At the last row, or the
        ' first when moving up, the view scrolls instead.
        If e.Delta < 0 Then
            If fnPtr(fnNb, 0) < MainGrid.Rows.Count - 1 Then
                fnPtr(fnNb, 0) += 1
                ' Events are unblocked only around selectCell so its handlers run, blocked again
                ' while the status bar updates, and unblocked at the end.
                blockEvents = False
                Call selectCell()
                blockEvents = True
                Call updateStatusBar()
            Else
                blockEvents = False
                Call scrollSmallDown()
            End If
        Else
            If fnPtr(fnNb, 0) > 0 Then
                fnPtr(fnNb, 0) -= 1
                If fnPtr(fnNb, 0) < 0 Then fnPtr(fnNb, 0) = 0
                blockEvents = False
                Call selectCell()
                blockEvents = True
                Call updateStatusBar()
            Else
                blockEvents = False
                Call scrollSmallUp()
            End If
        End If
        blockEvents = False
    End Sub
    Private Sub DGV_ColumnWidthChanged(sender As Object, e As DataGridViewColumnEventArgs) Handles MainGrid.ColumnWidthChanged
        ' Resizing cells! message
        If blockEvents = True Or MainGrid.Visible = False Then Exit Sub
        showHelp(2, "Column resizing", "To reset column widths, right-click a column header.", MsgBoxStyle.OkOnly, "")
        Call equalizeColumns(e.Column.Width, e.Column.Index)
    End Sub

    Public Sub checkFilterConcordance()                            ' filter concordance greatly impacted by loading of SQL dictionary - 1.0.ß2
        ' new release - 1.7.4
        ' This sub used to display a text span with a '*' symbol. Now uses stringBuilder with coded words. Sensibly faster. 02/06/14
        'findconc() was created at start up

        findConc(fnNb) = Trim(findConc(fnNb))

        ' The filter is explained only for filter type 1 with a non-empty operand.
        If typeOfFilter(fnNb) = 1 And Len(filterOperande(fnNb)) > 0 Then
            ' display filter query if not in edit mode 17/06/14
            Call explainFilter()
        End If
    End Sub

End Class
