' Turns the in-memory text block of a translation file into one page of rows in MainGrid, and
' builds the filtered view that such pages can be drawn from. displayEditorPage drives the work:
' it reads a block with readBinaryText and walks entries from the cursor in fnPtr(fnNb, 9). When
' an entry runs past the block end it calls addOneBlock, and it passes each entry through
' lineStatusAndSplit and getTUfieldsReadyForDisplay into tuFields before adding a row. When a
' filter is pending, runFilterOnFile first runs processEntireFile jobs whose output comes back
' through strBuild1, and the result is saved as a filter file. These methods share dataBlock,
' tuFields, thisEntry, utf8Delta and the per-file fnPtr slots, so calls must keep them in step.
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Treats redundantIndex as a run of 8-character records and blanks, in strBuild1, each record
    ''' whose 8 characters do not appear again later in the string. strBuild1 must hold the same
    ''' text as redundantIndex, as runFilterOnFile sets it just before the call.
    ''' </summary>
    Sub compressRedundantIndex()

        Dim idx, idx2, busCount, i As Integer
        Dim busLine As String = ""

        idx2 = redundantIndex.Length

        ' Fewer than 10 characters is at most one record, so there is nothing to compare.
        If idx2 < 10 Then
            Exit Sub
        End If

        ' The progress bar is only shown for indexes above 50000 characters, about 6250 records.
        If idx2 > 50000 Then
            showProgressBar("Optimizing redundant TUs")
            busFormShown = True
        End If

        idx = 1

        While idx < idx2
            busCount += 1
            ' busCount counts records and is then reused as the percentage before being reset, so
            ' the bar refreshes every 300 records.
            If busCount = 300 Then

                If busFormShown Then
                    ' Integer percentage of the string walked, e.g. idx 25001 of 100000 gives 25.
                    busCount = (idx / idx2) * 100
                    busLine = "Pointer: " + Format(idx, "###,##0") + "      " + Str(busCount) + "%"
                    refreshProgressBar(busCount, busLine)
                    ' A cancel stops the scan early; records blanked so far are still removed
                    ' below.
                    If processFailedOrCancelled Then Exit While
                End If

                busCount = 0
            End If

            ' The search starts at the record's last character, so only later text counts: of two
            ' equal records the first stays and the second is blanked, since nothing follows it to
            ' match.
            If InStr(idx + 7, redundantIndex, Mid(redundantIndex, idx, 8), CompareMethod.Binary) = 0 Then ' Deleting all isolated lines
                ' A trailing fragment shorter than 8 characters is left as it is.
                If idx < idx2 - 6 Then
                    ' strBuild1 is zero-based while idx is one-based, so indexes idx-1 to idx+6
                    ' are the record's 8 characters.
                    For i = idx - 1 To idx + 6
                        strBuild1(i) = " "
                    Next
                End If

            End If
            idx += 8
        End While

        ' Blanked records are dropped by removing every space from the built text.
        redundantIndex = Replace(strBuild1.ToString, " ", "")
        StripMultipleSpaces(redundantIndex)

    End Sub

    ''' <summary>
    ''' Prepares tuFields for the grid row of the entry in thisEntry: tags are hidden or converted
    ''' in TMX mode, entities decoded, unprintables encoded, long fields cut, and a CRLF padding
    ''' added to source or target.
    ''' </summary>
    Sub getTUfieldsReadyForDisplay()

        Dim idx As Integer = 0
        Dim tagsMode As Integer = -1
        Dim useSpecialDisplay As Boolean

        ' The target index must not be the last slot of tuFields; otherwise nothing is changed.
        If tuTargetIdx >= tuFields.Length - 1 Then Exit Sub
        ' A Chr(11) anywhere in the entry makes every field go through encodeUnprintables, not
        ' only fields holding a CR.
        useSpecialDisplay = InStr(thisEntry, Chr(11)) > 0

        ' tagsMode stays -1 when tags are hidden; that value both triggers the tag stripping below
        ' and is passed on to the tag converter.
        If catShowTags Then tagsMode = 0

        ' Only a target containing a double space is trimmed; the source keeps its outer spaces.
        If InStr(tuFields(tuTargetIdx), "  ") > 0 Then
            tuFields(tuTargetIdx) = Trim(tuFields(tuTargetIdx))
        End If

        If fnPtr(fnNb, 3) = 5 Then    ' This is the TMX mode; else Solnorix TXT

            ' With tags hidden, tags are stripped before the remaining "<" markup is converted.
            If tagsMode = -1 Then
                If InStr(tuFields(tuSourceIdx), lessThan) > 0 Then tuFields(tuSourceIdx) = removePlusToolsTags(tuFields(tuSourceIdx), False)
                If InStr(tuFields(tuTargetIdx), lessThan) > 0 Then tuFields(tuTargetIdx) = removePlusToolsTags(tuFields(tuTargetIdx), False)
            End If
            If InStr(tuFields(tuSourceIdx), "<") > 0 Then tuFields(tuSourceIdx) = tagXLIFFSegment_To_Display(tuFields(tuSourceIdx), 0, tagsMode, False)
            If InStr(tuFields(tuTargetIdx), "<") > 0 Then tuFields(tuTargetIdx) = tagXLIFFSegment_To_Display(tuFields(tuTargetIdx), 0, tagsMode, False)
            ' Entities are decoded only when the raw entry holds an ampersand, and only in source
            ' and target.
            If InStr(thisEntry, "&") > 0 Then
                ' Order matters: &amp; is decoded after &lt; and &gt;, so "&amp;lt;" shows as
                ' "&lt;" and does not become "<".
                If InStr(tuFields(tuSourceIdx), "&lt;") > 0 Then tuFields(tuSourceIdx) = Replace(tuFields(tuSourceIdx), "&lt;", "<")
                If InStr(tuFields(tuSourceIdx), "&gt;") > 0 Then tuFields(tuSourceIdx) = Replace(tuFields(tuSourceIdx), "&gt;", ">")
                If InStr(tuFields(tuSourceIdx), "&amp;") > 0 Then tuFields(tuSourceIdx) = Replace(tuFields(tuSourceIdx), "&amp;", "&")
                If InStr(tuFields(tuTargetIdx), "&lt;") > 0 Then tuFields(tuTargetIdx) = Replace(tuFields(tuTargetIdx), "&lt;", "<")
                If InStr(tuFields(tuTargetIdx), "&gt;") > 0 Then tuFields(tuTargetIdx) = Replace(tuFields(tuTargetIdx), "&gt;", ">")
                If InStr(tuFields(tuTargetIdx), "&amp;") > 0 Then tuFields(tuTargetIdx) = Replace(tuFields(tuTargetIdx), "&amp;", "&")
            End If

        End If

        ' Every slot is visited, and Nothing becomes an empty string, so the row added later gets
        ' a string in each cell.
        While idx <= tuFields.Length - 1
            If tuFields(idx) IsNot Nothing Then
                If InStr(tuFields(idx), Chr(13)) > 0 Or useSpecialDisplay Then encodeUnprintables(tuFields(idx))
                ' Fields longer than 512 characters keep their first 512 plus an ellipsis, so a
                ' cell holds at most 513 characters.
                If tuFields(idx).Length > 512 Then tuFields(idx) = Mid(tuFields(idx), 1, 512) + "…"
            Else
                tuFields(idx) = ""
            End If
            idx += 1
        End While

        ' The CRLF goes to the longer of source and target, and to the target when both have the
        ' same length.
        If InStr(tuFields(tuSourceIdx), vbCrLf) = 0 Then  'This is a padding because there is no vbCrLf
            If tuFields(tuSourceIdx).Length > tuFields(tuTargetIdx).Length Then
                tuFields(tuSourceIdx) = tuFields(tuSourceIdx) + vbCrLf
            Else
                tuFields(tuTargetIdx) = tuFields(tuTargetIdx) + vbCrLf
            End If
        End If

    End Sub

    ''' <summary>
    ''' Joins the next block of the file onto dataBlock so an entry cut at the block end can be read
    ''' whole. bBlockPointer is put back so positions in the joined text still count from the first
    ''' block's start.
    ''' </summary>
    Sub addOneBlock()

        Dim nextPtr As Long
        Dim startPtr As Long
        Dim bidx As Integer
        Dim saved As String = ""

        ' Once dataBlock exceeds 2,000,000 characters nothing more is joined; displayEditorPage
        ' checks the same limit after each call.
        If dataBlock.Length > 2000000 Then Exit Sub ' Segment too long

        ' The cursor is set to the block length before the cut below.
        fnPtr(fnNb, 9) = dataBlock.Length
        ' The block is cut just after its last end-of-entry tag, keeping one more character; e.g.
        ' a 2-character tag found at 1001 in a 1500-character block keeps characters 1 to 1003.
        bidx = InStrRev(dataBlock, endEntryTag)  'Because of the MainGrid
        If bidx > 0 And bidx + endEntryTag.Length < dataBlock.Length - 1 Then
            dataBlock = Mid(dataBlock, 1, bidx + endEntryTag.Length)
        End If

        ' utf8Delta holds the UTF-8 surplus of the block up to its cut, so it gives the next
        ' block's byte offset here and stays for the offsets of the rows after the join.
        nextPtr = flObject(fnNb).bBlockPointer + dataBlock.Length + utf8Delta

        ' The current text is kept because the read below refills dataBlock, and it is put back in
        ' front of the new text afterwards.
        saved = dataBlock
        ' For files opened from an address with "://", the grid is repainted before the read.
        If InStr(fileName(fnNb, 0), "://") > 0 Then MainGrid.Refresh()
        startPtr = flObject(fnNb).bBlockPointer
        readBinaryText(nextPtr, True)

        ' The read moves bBlockPointer to the new block; it is reset so the joined text keeps one
        ' origin.
        flObject(fnNb).bBlockPointer = startPtr
        dataBlock = saved + dataBlock
    End Sub

    ''' <summary>
    ''' Builds the filtered text for the current file. It runs processEntireFile job 6 from the top,
    ''' takes the result from strBuild1 into singleBlock, and puts the pointer text of
    ''' strBuildFilter into singleBlockPtr; type 3 first indexes the file with job 14.
    ''' </summary>
    Sub runFilterOnFile()

        singleBlock = ""
        singleBlockPtr = ""
        FilterIsApplied(fnNb) = 2
        linesInsingleBlock = 0
        ' A new run starts at the top of the block, not where the last filter stopped.
        filterPointerBlock = 0
        fnPtr(fnNb, 2) = 1
        savedGridCntLines = fnPtr(fnNb, 7)
        fnPtr(fnNb, 7) = 0

        If typeOfFilter(fnNb) = 3 Then
            'This is a special case: Redundants
            typeOfFilter(fnNb) = 0
            ' Type and filter flag are 0 only while job 14 runs, then restored to 3 and 2.
            FilterIsApplied(fnNb) = 0
            theJob = 14
            processEntireFile("Indexing the TM")
            typeOfFilter(fnNb) = 3
            FilterIsApplied(fnNb) = 2

            ' strBuild1 gets a value even if job 14 left it Nothing, so ToString below has an
            ' object to work on.
            If strBuild1 Is Nothing Then
                strBuild1 = New System.Text.StringBuilder("")
            End If
            redundantIndex = strBuild1.ToString
            compressRedundantIndex()

        End If
        ' Job 6 starts from the file's first block with both cursors at 1.
        flObject(fnNb).bBlockPointer = 0
        fnPtr(fnNb, 2) = 1
        fnPtr(fnNb, 9) = 1            ' Set to top of page

        FilterIsApplied(fnNb) = 2     ' so the display will show < = vbcrlf and no Special characters
        theJob = 6
        processEntireFile("Fetching data")
        fnPtr(fnNb, 7) = savedGridCntLines  ' job 6 counted the filtered lines there: the file keeps its own count
        theJob = 0

        flObject(fnNb).bBlockPointer = 0
        fnPtr(fnNb, 2) = 1            ' Back to top of page
        fnPtr(fnNb, 9) = 1            ' Back to top of page
        FilterIsApplied(fnNb) = 0    ' for the filter to use ONLY the original values

        If strBuild1 Is Nothing Then
            strBuild1 = New System.Text.StringBuilder("")
        End If

        If strBuildFilter Is Nothing Then
            strBuildFilter = New System.Text.StringBuilder(StrDup(4, Chr(2)))
        End If

        ' The filtered text is read from strBuild1 after job 6.
        singleBlock = strBuild1.ToString
        Dim idx, i, j As Integer

        If typeOfFilter(fnNb) = 3 Then
            ' For Redundants the pointer text is rebuilt from scratch, starting with the same four
            ' Chr(2) characters as the default.
            strBuildFilter = New System.Text.StringBuilder(StrDup(4, Chr(2)))
            sortRedundants()
            ' zh(0) is skipped, and each entry longer than 4 characters gives its last 3
            ' characters.
            For idx = 1 To zh.Length - 1
                i = Len(zh(idx))
                If i > 4 Then strBuildFilter.Append(Mid(zh(idx), i - 2, 3))
                ' j grows by 3 for each zh entry, skipped ones included, so a CRLF follows the
                ' 338th entry and then every 337th, keeping lines near 1,000 characters.
                If j > 1010 Then strBuildFilter.Append(vbCrLf) : j = 0
                j += 3
            Next
            strBuildFilter.Append(vbCrLf)
        End If

        singleBlockPtr = strBuildFilter.ToString
        ' dataBlock now holds the filtered text without the header record and end marker that
        ' displayEditorPage adds.
        dataBlock = singleBlock
    End Sub

    ''' <summary>
    ''' Fills MainGrid with one page of rows read from dataBlock, starting at the cursor fnPtr(fnNb,
    ''' 2). keepDataBlock reuses the current block and skips selection, status bar and form closing;
    ''' selectThatCell selects a cell through selectCell at the end.
    ''' </summary>
    Sub displayEditorPage(selectThatCell As Boolean, Optional keepDataBlock As Boolean = False)

        ' Returns without drawing while events are blocked during a busy run with isPcom set, or
        ' while display is suspended, the grid is busy or the program is quitting.
        If vbBusy And blockEvents And isPcom Then Exit Sub
        If suspendDisplay Or isGridBusy Or isQuit Then Exit Sub
        Dim xidx, rowIdx, tuIdx, zidx, guardCpt, yidx, ntagError As Integer
        Dim saved, placeCursor, prevLine As String

        xidx = 0
        placeCursor = ""
        selectedCellHighlightFailed = False
        sizeOfTextToHL = 0
        LineAfterEndText = ""

        ' Language check, only when fnPtr(fnNb, 5) is above 0: a code shorter than 2 or longer
        ' than 5 characters after getLanguages brings a warning, but the page is still drawn.
        If fnPtr(fnNb, 5) > 0 Then
            If Len(tagList(0, 0)) > 0 Then
                resetTwoDimStringArray(tagList)
            End If
            If flObject(fnNb).bSourceLang.Length < 2 Or flObject(fnNb).bTargetLang.Length < 2 Then 'Get languages
                getLanguages()
                xidx = 1
                If Len(flObject(fnNb).bSourceLang) < 2 Or Len(flObject(fnNb).bSourceLang) > 5 Then xidx = 0
                If Len(flObject(fnNb).bTargetLang) < 2 Or Len(flObject(fnNb).bTargetLang) > 5 Then xidx = 0
                If xidx = 0 Then MsgBox("Two languages are needed to open this file! Results may be random.")
            End If
        End If

        lastPageDisplayed = False
        ntagError = 0

        ' A row height below 20 is taken as unset and replaced by 24 until the real height is
        ' measured.
        If gridRowHeight < 20 Then gridRowHeight = 24
        If flObject(fnNb).bStatus = 0 Then
            MainGrid.Rows.Clear()
            Exit Sub
        End If
        If InStr(fileName(fnNb, 0), "://") > 0 Or typeOfFilter(fnNb) <> 0 Then
            ToolStripStatusLabel1.Text = "Fetching data"
        End If

        ' The filter file is built only when four things hold: no filtered text exists yet, a
        ' filter is pending (2), the file is local, and no job other than 0 or 6 is running.
        If Len(singleBlock) < 10 And Not keepDataBlock And FilterIsApplied(fnNb) = 2 And InStr(fileName(fnNb, 0), "://") = 0 Then
            If theJob = 0 Or theJob = 6 Then      ' Create/update the modified file
                resetsingleBlock()
                runFilterOnFile()
                getFilterNote()
                ' The header record keeps the original file's character count, read before
                ' bFileLenChars is set to the filtered length below.
                saved = "  FileCharacters=" & CStr(flObject(fnNb).bFileLenChars) & "; Filter=" & findFilter(fnNb, 2)
                saved = saved & "    (" + Format(linesInsingleBlock, "#,##0") + " lines);" + Chr(9) + "%S=00" + theEOL   ' Filter record in the file
                If singleBlock.Length > 10 Then
                    singleBlock = saved + singleBlock
                End If

                strBuild1 = New System.Text.StringBuilder("")

                If singleBlock.Length > 10 Then
                    ' From here on the file length is that of the filtered text, without the
                    ' header record.
                    flObject(fnNb).bFileLenChars = dataBlock.Length
                    ' The filtered text ends with an end-marker line and then the pointer text
                    ' from strBuildFilter; this whole string is written and shown.
                    singleBlock = singleBlock + vbCrLf + "§END!OF!FLT§" + vbCrLf + singleBlockPtr + vbCrLf
                    dataBlock = singleBlock
                    writeStringIntoFile(makeFltFileName(fileName(fnNb, 0)), dataBlock)
                    Button1.Visible = True
                    FilterIsApplied(fnNb) = 1
                Else
                    Button1.Visible = False
                    FilterIsApplied(fnNb) = 0
                    dataBlock = ""
                End If
            End If
        End If

        rowIdx = 0
        tuIdx = 0

        ' A negative block pointer, as findShowWFSunit can set, is raised to 0.
        If flObject(fnNb).bBlockPointer < 0 Then flObject(fnNb).bBlockPointer = 0

        ' Within 100 characters of the file end the block is always read again and the last page
        ' may be pulled back.
        If (fnPtr(fnNb, 2) + flObject(fnNb).bBlockPointer) > (flObject(fnNb).bFileLenChars - 100) Then
            allowGoToLastLine = True
            keepDataBlock = False
        End If

        If keepDataBlock = False Or dataBlock.Length < 10 Then
            readBinaryText(flObject(fnNb).bBlockPointer, True)
            ' At the end of the last block the cursor is put at the block end and moved back one
            ' line, and grabPageBackward(60) fills the page before it.
            If allowGoToLastLine And thisIsTheLastBlock() Then
                fnPtr(fnNb, 9) = dataBlock.Length
                moveBackInFileNbrOfLines(1)
                grabPageBackward(60)
            End If

            If fnPtr(fnNb, 2) < 1 Then fnPtr(fnNb, 2) = 1 ' safety first
        End If
        ' A cursor within 100 characters of the block end starts over at 1.
        If fnPtr(fnNb, 2) > dataBlock.Length - 100 Then fnPtr(fnNb, 2) = 1

        xidx = 0
        If fnPtr(fnNb, 2) > 2 Then
            ' Moves the cursor back to the first of a run of line breaks: with "abc" + CRLF and
            ' the cursor on the LF at 5, it stops on "c" at 3, and the +1 sets it to the CR at 4.
            While (InStr(vbCrLf, Mid(dataBlock, fnPtr(fnNb, 2), 1)) > 0) And fnPtr(fnNb, 2) > 2
                fnPtr(fnNb, 2) = fnPtr(fnNb, 2) - 1
                xidx = 1
            End While
            If xidx = 1 Then fnPtr(fnNb, 2) += 1
        End If

        ' fnPtr(fnNb, 9) is the cursor the loop below moves entry by entry, starting at the page
        ' start.
        fnPtr(fnNb, 9) = fnPtr(fnNb, 2)
        If fnPtr(fnNb, 9) < 1 Then
            fnPtr(fnNb, 9) = 1
            fnPtr(fnNb, 2) = 1
        End If
        blockEvents = True

        MainGrid.Rows.Clear()

        If dataBlock.Length < 10 Then
            allowGoToLastLine = False
            updateStatusBar()
            Exit Sub
        End If

        gridHeight = gridColumnHeaderHeight
        yidx = posStartTag(dataBlock, fnPtr(fnNb, 9))

        guardCpt = 0

        ' If no start tag is found past a cursor deep in the block, the start moves back 4 lines.
        If yidx = 0 And fnPtr(fnNb, 9) > 100 Then moveBackInFileNbrOfLines(4)

        ' For UTF-8 files (bUnicode 3), utf8Delta holds the extra bytes of the text before the
        ' cursor, so character positions can give byte offsets in addOneBlock and in the
        ' end-of-file test.
        utf8Delta = 0
        If flObject(fnNb).bUnicode = 3 Then
            If fnPtr(fnNb, 9) > 2 Then
                utf8Delta = diffUTF16toUTF8(Mid(dataBlock, 1, fnPtr(fnNb, 9) - 1))
            End If
        End If

        While True
            ' tuIdx receives the end of the entry at the cursor and thisEntry its text; a cursor
            ' outside the block means no entry.
            setStartEndOfEntry(tuIdx, thisEntry)

            If fnPtr(fnNb, 9) < 1 Or fnPtr(fnNb, 9) > (dataBlock.Length - 4) Then
                tuIdx = 0
                thisEntry = ""
            End If

            ' An entry with no end, or ending before the cursor, runs past the block, so blocks
            ' are joined until it is whole: at most 17 joins, 3 for "://" files, and none once the
            ' last block or the file end is reached.
            While fnPtr(fnNb, 9) < 1 Or tuIdx < 1 Or tuIdx < fnPtr(fnNb, 9)

                If InStr(fileName(fnNb, 0), "://") > 0 And guardCpt > 2 Then Exit While
                If isLastBlock Or
               lastPageDisplayed Or
               ((flObject(fnNb).bBlockPointer + dataBlock.Length + utf8Delta) > (flObject(fnNb).bFileLenChars - 9)) Then
                    Exit While

                End If
                If dataBlock.Length < 10 Or guardCpt > 16 Then Exit While

                addOneBlock()

                ' A block grown past 2,000,000 characters sets the cursor to 0, which ends the
                ' page at the check after this loop.
                If dataBlock.Length > 2000000 Then
                    fnPtr(fnNb, 9) = 0
                    Exit While
                End If

                recordCache()
                guardCpt += 1
                setStartEndOfEntry(tuIdx, thisEntry)

                If tuIdx > fnPtr(fnNb, 9) Or dataBlock.Length < 10 Or rowIdx > 99 Then Exit While   'can happen when Find

            End While

            blockEvents = True

            ' The page ends when no whole entry was found or 100 rows are in the grid.
            If fnPtr(fnNb, 9) < 1 Or tuIdx < 1 Or tuIdx < fnPtr(fnNb, 9) Or rowIdx > 99 Then Exit While

            yidx = gridHeight

            ' Only entries for which lineStatusAndSplit returns 1 become rows; the cursor advance
            ' below skips the others.
            If lineStatusAndSplit(thisEntry, True) = 1   'No tags, because these are Solnorix seg's
                ' Row heights are counted one row late: the height of the last added row is added
                ' now. When that passes gridMaxHeight, that row is removed, its entry is kept in
                ' LineAfterEndText, and yidx is set to -16 to mark the cut.
                If rowIdx > 0 Then
                    If fnPtr(fnNb, 4) = 1 Then     ' With multiline mode on 
                        gridHeight = gridHeight + MainGrid.Rows(rowIdx - 1).Height
                    Else
                        gridHeight = gridHeight + gridRowHeight
                    End If
                    If gridHeight > gridMaxHeight Then
                        gridHeight = yidx
                        yidx = -16
                        LineAfterEndText = MainGrid.Rows(rowIdx - 1).Tag.ToString
                        MainGrid.Rows.Remove(MainGrid.Rows(rowIdx - 1))
                        Exit While
                    End If
                End If
                ' Column 0 keeps thisLinePtr, and column 1 the row's cursor position within
                ' dataBlock.
                linePtr(rowIdx, 0) = thisLinePtr
                linePtr(rowIdx, 1) = fnPtr(fnNb, 9)

                ' tuFields is grown to the file's column count so every column gets a cell.
                If tuFields.Length < (nbrColumns(fnNb) - 1) Then
                    If tuFields.Length < (nbrColumns(fnNb) - 1) Then
                        ReDim Preserve tuFields(nbrColumns(fnNb) - 1)
                    End If
                End If

                getTUfieldsReadyForDisplay()

                MainGrid.Rows.Add(tuFields)           '  The GOOD way :-)

                If fnPtr(fnNb, 3) = 5 And catShowNumbers And autoMode = 0 Then colorNumberInDgv(rowIdx)
                If thisLineIsSelected Then MainGrid.Rows(rowIdx).DefaultCellStyle.BackColor = gridSelectedBackground '
                ' The row Tag keeps the raw entry, read back for LineAfterEndText and for the
                ' pointer after the last row.
                MainGrid.Rows(rowIdx).Tag = thisEntry
                rowIdx += 1

                ' Layout is set once, after the second row. In single-line mode the real height of
                ' row 0 sets how many rows fit; e.g. 576 pixels below the header with 24-pixel
                ' rows gives 24 lines and a gridMaxHeight of 576.
                If rowIdx = 2 Then  '  So let's do a HUGE right set once here
                    If fnPtr(fnNb, 3) <> 5 Then
                        gridColumnHeaderHeight = MainGrid.ColumnHeadersHeight
                    End If
                    If fnPtr(fnNb, 4) = 1 Then
                        MainGrid.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True ' MultiLine
                        MainGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
                    Else
                        MainGrid.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.False  ' No MultiLine
                        MainGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
                        If gridRowHeight <> MainGrid.Rows(0).Height Then
                            gridRowHeight = MainGrid.Rows(0).Height
                            zidx = MainGrid.Height - MainGrid.ColumnHeadersHeight
                            If gridRowHeight > 0 Then
                                gridMaxVisibleLines = zidx / gridRowHeight
                            End If
                            gridMaxHeight = gridRowHeight * gridMaxVisibleLines
                        End If
                    End If
                End If
            End If

            If tuIdx > 0 Then
                ' The cursor moves one past the entry end, or by one when the end is not ahead of
                ' it, so the loop always moves forward.
                If tuIdx >= fnPtr(fnNb, 9) Then fnPtr(fnNb, 9) = tuIdx + 1 Else fnPtr(fnNb, 9) += 1
            Else
                fnPtr(fnNb, 9) += 1
            End If

            ' Up to 8 whitespace characters are then skipped; yidx is reset here, so -16 survives
            ' only when the height check ended the loop.
            yidx = 0
            Do Until fnPtr(fnNb, 9) >= (dataBlock.Length - 1) Or InStr(listOfWhiteSpaces, Mid(dataBlock, fnPtr(fnNb, 9), 1)) = 0 Or yidx >= 8
                fnPtr(fnNb, 9) += 1
                yidx += 1
            Loop

        End While             'Adds a page

        ' Without a cut, the last row's height has not been counted yet.
        If yidx <> -16 Then
            If rowIdx > 0 Then gridHeight = gridHeight + MainGrid.Rows(rowIdx - 1).Height  'Last row!
        End If

        rowIdx = MainGrid.Rows.Count

        ' linePtr gets one more row past the page: the last row's pointers plus its entry length
        ' and what diffUTF16toUTF8 adds for it, giving the position just after that row.
        If rowIdx > 0 Then
            prevLine = MainGrid.Rows(rowIdx - 1).Tag.ToString
            yidx = Len(prevLine) + diffUTF16toUTF8(prevLine)
            linePtr(rowIdx, 0) = linePtr(rowIdx - 1, 0) + yidx
            linePtr(rowIdx, 1) = linePtr(rowIdx - 1, 1) + yidx
            If fnPtr(fnNb, 4) = 1 Then
                MainGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells ' multiline
            Else
                MainGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            End If
        End If

        ' On the last block, weHitTheLastLine tells whether no displayable entry follows.
        If isLastBlock And Not lastPageDisplayed Then
            lastPageDisplayed = weHitTheLastLine()
        End If
        blockEvents = False
        vbBusy = False

        zidx = 0
        If rowIdx > 0 Then
            MainGrid.FirstDisplayedScrollingRowIndex = 0 'MUST be something at index 0!
            If Not isGridKeyDown And Not keepDataBlock Then
                ' zidx = 1 marks that selectCell ran, so the status bar update below is skipped.
                If selectThatCell Then
                    selectCell()
                    zidx = 1
                Else
                    dgvVerifySelectedLineColumn(False)
                    setScroll()
                End If

            End If

        End If

        If Not isGridKeyDown And Not keepDataBlock Then
            If zidx = 0 Then
                Call updateStatusBar()
                If zidx = 0 Then setActiveControl()
            End If

        End If

        If securityWarning.Length > 2 Then
            MsgBox(securityWarning)
        End If

        ' The progress form opened as modeless form 3 is closed once a page is drawn without
        ' keepDataBlock.
        If modelessFormRunning = 3 And Not keepDataBlock Then
            busForm.Close()
            busForm.Dispose()
            modelessFormRunning = 0
        End If

        If InStr(fileName(fnNb, 0), "://") > 0 Then
            ToolStripStatusLabel1.Text = ""
        End If
        allowGoToLastLine = False
        wasDisplayed = True

        If MainGrid.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True Then
            MainGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
        End If

    End Sub

    ''' <summary>
    ''' Colors the first cell of a TMX row by target state: one color when the target is shorter
    ''' than 2 characters, another when the raw entry has approved="yes", otherwise the fuzzy color.
    ''' It reads tuFields and thisEntry of the row just added.
    ''' </summary>
    Sub colorNumberInDgv(gridRow As Integer)

        If gridRow > MainGrid.Rows.Count - 1 Then Exit Sub

        If tuFields(tuTargetIdx).Length < 2 Then
            MainGrid(0, gridRow).Style.BackColor = editorTarget0ColorBack
        Else
            If InStr(thisEntry, "approved=""yes") > 0 Then
                MainGrid(0, gridRow).Style.BackColor = editorTarget100ColorBack
            Else
                MainGrid(0, gridRow).Style.BackColor = editorTargetFuzzyColorBack
            End If
        End If

    End Sub

    ''' <summary>
    ''' Tells whether no displayable entry follows the cursor. It walks up to 256 entries from 10
    ''' characters past fnPtr(fnNb, 9), returns False at the first one lineStatusAndSplit scores
    ''' above 0, and always puts the cursor back.
    ''' </summary>
    Function weHitTheLastLine() As Boolean

        Dim saveLastPtr = fnPtr(fnNb, 9)
        Dim xidx, yidx, zidx As Integer
        Dim yline As String

        fnPtr(fnNb, 9) += 10
        While fnPtr(fnNb, 9) > 0 And xidx < 256
            yline = ""
            setStartEndOfEntry(zidx, yline)
            ' Running out of entries means the end only if no start tag lies 10 characters past
            ' the saved cursor and this is the last block.
            If zidx = 0 Or fnPtr(fnNb, 9) = 0 Then                'This happens when grabBlockForward only has 1 text line
                If posStartTag(dataBlock, saveLastPtr + 10) = 0 Then
                    If thisIsTheLastBlock() Then
                        fnPtr(fnNb, 9) = saveLastPtr
                        Return True
                    End If
                End If
                fnPtr(fnNb, 9) = saveLastPtr
                Return False
            End If
            yidx = lineStatusAndSplit(yline, True)
            If yidx > 0 Then
                fnPtr(fnNb, 9) = saveLastPtr
                Return False
            End If
            xidx += 1
            ' Steps 4 past the entry end, or 4 past the cursor if the end is behind it; zidx then
            ' starts as the cursor for the next lookup.
            If zidx > fnPtr(fnNb, 9) Then
                fnPtr(fnNb, 9) = zidx + 4
            Else
                fnPtr(fnNb, 9) += 4
            End If
            zidx = fnPtr(fnNb, 9)
        End While

        ' After 256 entries without a displayable one, or once the cursor reaches 0 or below, the
        ' end is taken as reached.
        fnPtr(fnNb, 9) = saveLastPtr
        Return True

    End Function

    ''' <summary>
    ''' Shows the grid page holding a tab-separated unit and finds its text there; thePtr is a
    ''' character position in the file, and a negative value asks postCommandWFR for it.
    ''' </summary>
    Sub findShowWFSunit(theTU As String, thePtr As Integer)

        Dim idx As Integer
        Dim saved As String = ""
        Dim theSearchText As String = ""

        If FilterIsApplied(fnNb) > 0 Then
            MsgBox("This is not available in filtered mode.")
            Exit Sub
        End If

        ' Ten extra tabs give zh at least 11 slots, so source and target indexes up to 10 exist
        ' even for short units.
        zh = Split(theTU + StrDup(10, vbTab), vbTab)
        theSearchText = zh(tuSourceIdx)
        ' A source shorter than 2 characters falls back to the target text.
        If Len(theSearchText) < 2 Then theSearchText = zh(tuTargetIdx)
        If thePtr < 0 Then
            If fnPtr(fnNb, 6) <> 0 Then
                saved = postCommandWFR(8, theTU)
            Else
                saved = postCommandWFR(8, theTU)
            End If
            ' The reply must hold a CR at position 5 or later; the number after it becomes the
            ' pointer.
            idx = InStr(saved, vbCr)
            If idx > 4 Then thePtr = (safeIntVal(Mid(saved, idx + 1)))
        End If

        ' If no position is found, the view jumps to the end instead.
        If thePtr < 0 Then           'Not retrieved by AutoT!
            scrollToEnd(False)
            Exit Sub
        End If

        ' The page starts 100 characters before the unit and 4 lines further back;
        ' displayEditorPage raises a negative result to 0.
        flObject(fnNb).bBlockPointer = thePtr - 100
        fnPtr(fnNb, 2) = 1
        moveBackInFileNbrOfLines(4)

        displayEditorPage(False, False)
        ' The unit's text is then looked up in the page just drawn.
        findTextInPage(theSearchText)

    End Sub

End Class
