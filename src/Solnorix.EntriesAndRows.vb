Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

#Region "CODE PAGE"

    Sub setStartEndOfEntry(ByRef endPosInBlock As Integer, ByRef theEntry As String)
        '******************************************************************
        ' INPUT: dataBlock, and start of entry = fnPtr(fnNb, 9).
        '   After selecting the entry, fnPtr(fnNb, 9) will be the start of it,
        '   and returned variable "endPosInBlock" will be the end.
        'NOTES:
        ' 1. Set fnPtr(fnNb, 9) to last pos if exceeds dataBlock length.
        ' 2. Set fnPtr(fnNb, 9) = 1 if < 1.
        ' 3. If fnPtr(fnNb, 5) <> 0 look for "<" if not use cr/lf.
        ' 4. If there is no end tag use the cr as end of entry.
        '******************************************************************
        Dim posCR As Integer
        Dim posOther As Integer
        Dim filterEndOfEntryInBlock As Integer
        Dim filterStartOfEntryInBlock As Integer
        Dim typeOfSelection As Integer

        '======================================================
        ' Defauls
        '======================================================
        If fnPtr(fnNb, 9) < 1 Then fnPtr(fnNb, 9) = 1
        filterStartOfEntryInBlock = fnPtr(fnNb, 9)

        '======================================================
        ' Keep clicking on entries, moving down, until one
        ' "passes" the filter
        '======================================================
        If FilterIsApplied(fnNb) = 2 And _
           typeOfFilter(fnNb) > 0 And typeOfFilter(fnNb) < 3 Then
            filterEndOfEntryInBlock = 0
            ' -1 in both outputs, unlike the 0 used elsewhere, tells the caller this block has no
            ' entry passing the filter.
            If dataBlockPassesFilter() = False Then
                endPosInBlock = -1
                filterPointerBlock = -1
                Exit Sub
            End If

            ' Running output filter: search backwards for the
            ' start tag of the entry.
            If filterPointerBlock < 1 Then
                ' Move to next entry
                filterPointerBlock = posStartTag(dataBlock, 10)
                moveCursorOverWhiteSpaces(filterPointerBlock, 1)
            End If
            ' Step back over white space, then search backwards for the start tag of the entry
            ' that ends before the saved filter pointer.
            posCR = filterPointerBlock - 1
            moveCursorOverWhiteSpaces(posCR, -1)
            filterEndOfEntryInBlock = posRevStartTag(dataBlock, posCR)

            ' Filter next entry
            posCR = filterPointerBlock
            moveCursorOverWhiteSpaces(posCR, 1)
            ' The filter pointer moves on to the next start tag so the following call resumes
            ' there.
            filterPointerBlock = posStartTag(dataBlock, posCR + 1)

            If filterEndOfEntryInBlock > fnPtr(fnNb, 9) Then
                fnPtr(fnNb, 9) = filterEndOfEntryInBlock
                If flObject(fnNb).bUnicode = 3 Then
                    If filterEndOfEntryInBlock > filterStartOfEntryInBlock Then _
                       utf8Delta += diffUTF16toUTF8(Mid(dataBlock, filterStartOfEntryInBlock, _
                                    filterEndOfEntryInBlock - filterStartOfEntryInBlock))
                    filterStartOfEntryInBlock = fnPtr(fnNb, 9)
                End If
            End If
        End If

        '======================================================
        ' Skip white space at the start of the entry
        '======================================================
        moveCursorOverWhiteSpaces(fnPtr(fnNb, 9), 1)
        If fnPtr(fnNb, 9) < 1 Or fnPtr(fnNb, 9) > dataBlock.Length Then
            endPosInBlock = 0 : Exit Sub
        End If
        theEntry = ""

        '======================================================
        ' Tagged file: Find start of entry start tag.
        '======================================================
        If fnPtr(fnNb, 5) <> 0 Then
            ' Start the tag search two characters earlier. Pointers of 1 or 2 are left alone so
            ' the position never drops below 1.
            If fnPtr(fnNb, 9) > 2 Then fnPtr(fnNb, 9) -= 2
            posCR = posStartTag(dataBlock, fnPtr(fnNb, 9))
            If posCR < 1 Then
                endPosInBlock = 0 : Exit Sub
            Else
                fnPtr(fnNb, 9) = posCR
            End If

            ' Tagged file: Find last tag by looking for unique value
            '   The text field may contain many "</tuv>" but 
            '   only one "</tu>".
            endPosInBlock = InStr(fnPtr(fnNb, 9), dataBlock, endEntryTag)
            ' Any result below 10 counts as no end tag, including 0 for not found.
            If endPosInBlock < 10 Then
                endPosInBlock = 0 : Exit Sub
            Else
                ' Move to the last character of the end tag. Example: a 5-character tag found at
                ' 200 gives 204.
                endPosInBlock += endEntryTag.Length - 1
            End If
            If fnPtr(fnNb, 9) > dataBlock.Length Then fnPtr(fnNb, 9) = dataBlock.Length

            ' Tagged file: Find end "\n" of entry - if exists
            '   This may be no "\n" if the next entry exceeds
            '   the end of the read buffer.
            posCR = InStr(endPosInBlock, dataBlock, vbLf) - 1
            ' No LF after the end tag, as when the next entry runs past the buffer, makes the
            ' block end the limit.
            If posCR < 1 Then posCR = dataBlock.Length - 1

            ' Tagged file: Find end "\r" of entry - if exists
            posOther = InStr(endPosInBlock, dataBlock, vbCr) - 1
            typeOfSelection = 3
            If (posOther > 0 And posOther < posCR) Or posCR = 0 Then
                posCR = posOther
                typeOfSelection = 4
            End If

            ' Tagged file: If a "<" is found before the end "\r" or
            '   “\n”, the end of the entry is before the “<”.
            posOther = InStr(endPosInBlock, dataBlock, "<")
            If (posOther > 0 And posOther < posCR) Or posCR = 0 Then
                ' endPosInBlock is the character before the "<". With typeOfSelection 1 the length
                ' is end - start + 1, so the "<" is left for the next entry.
                endPosInBlock = posOther - 1
                typeOfSelection = 1
            Else
                ' posCR is already one before the line end, so the end here is two before it.
                ' Example: LF at 210 gives posCR 209, end 208, and with type 3 the entry runs to
                ' 210.
                endPosInBlock = posCR - 1
                If endPosInBlock > 0 _
                Then
                    If InStr(vbLf, Mid(dataBlock, endPosInBlock + 1, 1)) > 0 _
                       Then typeOfSelection = 4
                End If
            End If

            If endPosInBlock < 1 Then
                endPosInBlock = 0 : Exit Sub
            End If

        Else

            '==================================================
            ' Plain text file: Find start of next entry part and
            '   find start of another sentence
            '==================================================
            If fnPtr(fnNb, 9) > 4 Then
                ' Find previous CR or LF
                posCR = InStr(fnPtr(fnNb, 9) - 2, dataBlock, vbLf)
                posOther = InStr(fnPtr(fnNb, 9) - 2, dataBlock, vbCr)

                ' And binds tighter than Or. The CR is used when it lies before the LF, or when no
                ' LF was found at all. If neither is found the start falls back to position 1.
                If posOther > 0 And posOther < posCR - 1 Or posCR < 1 Then
                    posCR = posOther
                End If

                fnPtr(fnNb, 9) = posCR + 1
                ' A blank line after that line end starts no entry: the start moves on over its line ends.
                Do While InStr(vbCrLf, Mid(dataBlock, fnPtr(fnNb, 9), 1)) > 0 And fnPtr(fnNb, 9) < dataBlock.Length
                    fnPtr(fnNb, 9) += 1
                Loop
            End If
            If fnPtr(fnNb, 9) > dataBlock.Length Then fnPtr(fnNb, 9) = dataBlock.Length
            ' The end is one before the LF. Example: start 100 and LF at 150 give end 149, and
            ' with type 2 the length is 51, ending on the LF.
            endPosInBlock = InStr(fnPtr(fnNb, 9), dataBlock, vbLf) - 1
            posOther = InStr(fnPtr(fnNb, 9), dataBlock, vbCr) - 1
            typeOfSelection = 2
            ' A CR that comes earlier than the LF wins, as does any CR when no LF follows. Type 3
            ' then also takes the character after the CR.
            If (posOther > 0 And posOther < endPosInBlock) Or endPosInBlock < 1 Then
                endPosInBlock = posOther
                typeOfSelection = 3
            End If
        End If

        '======================================================
        ' Check again
        '======================================================
        If endPosInBlock < 1 Then endPosInBlock = 0
        ' An end more than two characters before the start, or past the block, is treated as not
        ' found.
        If endPosInBlock < fnPtr(fnNb, 9) - 2 _
           Or endPosInBlock > dataBlock.Length Then
            endPosInBlock = 0
        End If

        '======================================================
        ' If the beginning and end of entry are OK use them,
        ' But what if they are garbage, This could be because
        ' user does "paste from the clipboard" by mistake,
        ' so watch out for that.
        '======================================================
        If endPosInBlock > fnPtr(fnNb, 9) + 2 Then
            ' typeOfSelection is added to the length so the line end is included. A "<" end (1)
            ' stops just before the "<". Plain LF (2) and tagged LF (3) reach the LF. The CR cases
            ' take one more character, the LF of a CR/LF pair.
            theEntry = Mid(dataBlock, fnPtr(fnNb, 9), _
                                      endPosInBlock - fnPtr(fnNb, 9) + typeOfSelection)

        '======================================================
        ' If we are here, assume that the end of the entry
        ' was NOT found, and forcefully change the value of
        ' fnPtr(fnNb, 9) to match endPosInBlock
        '======================================================
        Else
            theEntry = ""
            ' No usable entry: push the start on by two and keep any end after it, so the caller's
            ' loop still moves.
            fnPtr(fnNb, 9) += 2
            If endPosInBlock > 0 Then
                endPosInBlock += 2
                If endPosInBlock < fnPtr(fnNb, 9) Then _
                   endPosInBlock = fnPtr(fnNb, 9) + 1
            End If
        End If

        '======================================================
        ' Update the pointer to the current line
        '======================================================
        posCR = InStr(theEntry, Chr(3))
        If posCR > 1 And theEntry.Length > posCR + 2 Then
            ' Chr(3) followed by Chr(4) marks a selected line; addOneRowToDGV uses the same pair
            ' to colour the row.
            thisLineIsSelected = InStr(theEntry, Chr(3) & Chr(4)) > 0
            thisLinePtr = AscW(Mid(theEntry, posCR + 2, 1)) - 33
            If thisLinePtr < 32700 Then thisLinePtr *= 65501
            thisLinePtr += AscW(Mid(theEntry, posCR + 3, 1)) - 33
        Else
            ' Without a marker, the pointer is the block's file offset plus the UTF-8 surplus so
            ' far plus the 1-based block position minus one.
            thisLinePtr = flObject(fnNb).bBlockPointer + _
                          utf8Delta + fnPtr(fnNb, 9) - 1
            thisLineIsSelected = False
        End If

        '======================================================
        ' Make sure the end lies after the start
        '======================================================
        If endPosInBlock > 0 Then
            If endPosInBlock <= fnPtr(fnNb, 9) Then endPosInBlock = fnPtr(fnNb, 9) + 2
        End If

        '======================================================
        ' Tagged file ending in ">": add a tab and a line end.
        '======================================================
        If fnPtr(fnNb, 5) <> 0 And theEntry.Length > 12 Then
            ' Only when the last character is ">"; the length check keeps Mid from reading an
            ' empty string.
            If InStr(">", Mid(theEntry, theEntry.Length)) > 0 Then
                theEntry += vbTab & theEOL
                endPosInBlock += 2
            End If
        End If
        If flObject(fnNb).bUnicode = 3 And endPosInBlock - filterStartOfEntryInBlock > 0 Then
            utf8Delta += diffUTF16toUTF8(Mid(dataBlock, filterStartOfEntryInBlock, endPosInBlock - filterStartOfEntryInBlock))
        End If
        If dataBlockHasDifferentTags = True Then _
           catTool.updateTextToCurrentTags(theEntry)
    End Sub

    Sub insertLineAtPointer(ByVal newEntry As String, ByRef thePtr As Long)
        '******************************************************************
        ' We read the rest of the file and write the record in at
        ' the line pointer position, followed by the rest.
        '******************************************************************
        Dim dPtr As Long
        Dim dLenOfRemaining As Integer
        Dim theRemainingText As String = ""

        ' Files over 20,000,000 characters, or a pointer below 10, get the entry appended at the
        ' end instead of having the tail rewritten.
        If flObject(fnNb).bFileLenChars > 20000000 Or _
           thePtr < 10 Then
            thePtr = flObject(fnNb).bFileLenChars - flObject(fnNb).bBomSize \ If(flObject(fnNb).bUnicode Mod 2 = 0, 2, 1)
            dPtr = thePtr
            writeBinaryText(dPtr, newEntry, False)
        Else
            dLenOfRemaining = flObject(fnNb).bFileLenChars - thePtr
            ' The whole tail is read into memory first. It is then written shifted by the entry's
            ' length, and the entry goes into the gap.
            readBinaryTextRaw(thePtr, dLenOfRemaining, theRemainingText)
            dPtr = thePtr + unitLength(newEntry)
            writeBinaryText(dPtr, theRemainingText, False)

            ' The insert position is kept in dPtr and put back into thePtr afterwards, so the
            ' caller gets the insert position.
            dPtr = thePtr
            writeBinaryText(thePtr, newEntry, False)
            thePtr = dPtr

            ' We need to flush the variables
            If FilterIsApplied(fnNb) < 1 Then dataBlock = ""
        End If

    End Sub

#End Region

#Region "CODE TU"

    Sub insertNewLine(ByVal srcTxt As String)
        '******************************************************************
        ' This is the program for inserting a new record in text format
        ' in the middle of the file.
        '******************************************************************
        Dim rowNbr As Integer
        Dim thePtr As Long
        Dim addThis As String = ""
        Dim userNameForWFC As String = ""

        If fnPtr(fnNb, 3) = 5 Or vbBusy Or MainGrid.CurrentCell Is Nothing Or _
           flObject(fnNb).bStatus = 0 Then Exit Sub

        ' Insert at the pointer of the current line.
        thePtr = linePtr(fnPtr(fnNb, 0), 0)
        ' In a filtered view the entry goes into the file itself, which is then shown without the filter.
        If FilterIsApplied(fnNb) > 0 And InStr(fileName(fnNb, 0), "://") = 0 Then isFilteredFile(True) : dataBlock = ""
        ' A pointer of 0 or within 5 characters of the end means appending at the end of the file.
        If thePtr = 0 Or thePtr > flObject(fnNb).bFileLenChars - 5 Then _
                               thePtr = flObject(fnNb).bFileLenChars

        ' Make the WFC record
        If MainGrid.Rows.Count < 1 Then MainGrid.Rows.Add(Split("----------", "-"))
        userNameForWFC = Trim(fileUserNameIni)
        If userNameForWFC.Length < 1 Then _
               userNameForWFC = MainGrid.Rows(rowNbr).Cells(1).Value.ToString
        If Len(Trim(userNameForWFC)) < 1 Then userNameForWFC = "XX"
        addThis = createNewEntryWFC(userNameForWFC, srcTxt, "Target text here * * * * *")

        ' EDITOR TU: Insert entry where the cursor left off,
        '            and set the pointer back.
        If fnPtr(fnNb, 6) = 0 Then
            rowNbr = MainGrid.Rows.Count
            If rowNbr > 1 Then rowNbr = 1
            If rowNbr = 1 Then rowNbr = 0
            addThis = theEOL & addThis
            ' A file name containing "://" is a remote glossary. The file is reopened and
            ' re-sniffed after the command so the new entry can be found in it.
            If InStr(fileName(fnNb, 0), "://") > 0 Then
                ' For external project glossary.
                postCommandWFR(10, addThis)
                waitMilliSeconds(500, False)   ' WFC needs some time to wrtie it.
                closeBinaryFile()
                openBinaryFile(False)
                startEntryTag = ""
                guessFileType()
                grabFileDetails()
                ' Find new entry and show it.
                findShowWFSunit(addThis, -1)
            Else
                ' For regular glossaries
                addThis += Space(addThis.Length) & StrDup(6, vbTab) & theEOL
                insertLineAtPointer(addThis, thePtr)
                ' Reload from 100 characters before the insert so the new entry is on the page.
                flObject(fnNb).bBlockPointer = thePtr - 100
                fnPtr(fnNb, 2) = 0
                isLastBlock = False
                dataBlock = ""
                displayEditorPage(True, False)
                findSelectTextInScreen(srcTxt)
            End If
        End If

        ' GLOSSARY: Find where to add record from dictionary
        '           Insert entry and set the line pointer back.
        If fnPtr(fnNb, 6) <> 0 Then
            If InStr(fileName(fnNb, 0), "://") > 0 Then
                ' Glossary is external
                postCommandWFR(52, addThis) ' Update TB in WFC
                waitMilliSeconds(500, False) ' WFC needs some time to wrtie it.
                openBinaryFile(False)        ' Open file again
                startEntryTag = ""
                guessFileType()
                grabFileDetails()
                findShowWFSunit(addThis, -1) ' Show new entry
            Else
                ' In a local glossary the entry goes to its place in sorted order, keyed by the
                ' lower-cased source.
                thePtr = findLineInSortedFile(LCase(srcTxt))
                insertLineAtPointer(addThis, thePtr)
                waitMilliSeconds(100, False)
                dataBlock = ""
                flObject(fnNb).bBlockPointer = entryStartAfter(thePtr - 100)
                fnPtr(fnNb, 2) = 0
                displayEditorPage(True, False)
                findSelectTextInScreen(srcTxt)
            End If
        End If
        ' Incremented on the local paths (a remote file was reopened with the server's count); 0 means not counted yet.
        If fnPtr(fnNb, 7) > 0 And InStr(fileName(fnNb, 0), "://") = 0 Then fnPtr(fnNb, 7) += 1

    End Sub

    Function createNewEntryWFC(ByVal userID As String, ByVal srcTxt As String, _
                       ByVal trgTxt As String) As String

        ' PURPOSE: Build a new entry from the source and target text.
        ' NOTES:
        ' 1. fnPtr(fnNb, 6) tells a memory entry from a glossary entry.

        Dim loadedFileTypeCode As Integer
        Dim newEntry As String = ""

        loadedFileTypeCode = fnPtr(fnNb, 5)
        fnPtr(fnNb, 5) = 0
        If Len(userID) < 1 Then userID = "XX"
        If fnPtr(fnNb, 6) = 0 Then
            ' Memory entry layout: timestamp, user, "0", source language, source, target language,
            ' target, then five empty fields.
            newEntry = Format(Now(), "yyyyMMdd~HHmmss") & vbTab & _
                       userID & vbTab & "0" & vbTab
            newEntry = newEntry & flObject(fnNb).bSourceLang & _
                vbTab & srcTxt & vbTab
            newEntry = newEntry & flObject(fnNb).bTargetLang & _
                vbTab & trgTxt & vbTab & vbTab & vbTab & vbTab & vbTab & theEOL
            ' The record type is only set when still 0; an existing type is kept.
            If fnPtr(fnNb, 3) = 0 Then fnPtr(fnNb, 3) = 1
        Else
            ' A glossary entry is source, target and five empty fields.
            newEntry = srcTxt & vbTab & trgTxt & vbTab & vbTab & vbTab & _
                       vbTab & vbTab & theEOL
            If fnPtr(fnNb, 3) = 0 Then fnPtr(fnNb, 3) = 2
        End If
        simpleSplitAnyLineToFields(newEntry)
        fnPtr(fnNb, 5) = loadedFileTypeCode

        ' Tagged files: turn the WFC entry into a TMX tu
        '   or a TBX entry.
        If fnPtr(fnNb, 5) = 1 And Not fnPtr(fnNb, 3) = 5 Then
            If fnPtr(fnNb, 6) = 0 Then
                fnPtr(fnNb, 3) = 3
                newEntry = makeTMXtuFromWFC(newEntry, False, 0)
            Else
                fnPtr(fnNb, 3) = 4
                newEntry = makeTBXentry(newEntry, False, 0)
            End If
        Else
            ' Plain entries get entity references turned back into characters. "&amp;" goes last
            ' so "&amp;lt;" ends as "&lt;", not "<".
            If InStr(newEntry, "&gt;") > 0 Then _
               newEntry = Replace(newEntry, "&gt;", ">")
            If InStr(newEntry, "&lt;") > 0 Then _
               newEntry = Replace(newEntry, "&lt;", "<")
            If InStr(newEntry, "&amp;") > 0 Then _
               newEntry = Replace(newEntry, "&amp;", "&")
        End If
        Return newEntry
    End Function

    Function dgvVerifySelectedLineColumn(Optional ByVal setThem As Boolean = False) As Boolean
        '****************************************************************
        ' dgvVerifySelectedLineColumn. This makes sure that the
        ' Selected line/column always equals current cell and vice versa.
        '
        ' RETURNS:
        '   True if it all checks out.
        '   False if line/column values are invalid.
        '
        ' NOTES:
        ' 1. To be called as soon as the grid is loaded with values
        '    and before any display or manipulation of the data.
        '****************************************************************

        '======================================================
        ' If here we have records we want to display, but
        ' do not pay attention to anything beyond this.
        '======================================================
        If MainGrid.Rows.Count < 1 Then
            Return False
        Else
            ' A current cell with a negative row or column index
            ' is left as it is.
            If MainGrid.CurrentCell IsNot Nothing Then
                ' A current cell with a negative index returns True without any check.
                If MainGrid.CurrentCell.RowIndex < 0 Or _
                   MainGrid.CurrentCell.ColumnIndex < 0 Then Return True
            End If

            '======================================================
            ' When reformatting we don't need this check!
            '======================================================
            If autoMode <> 0 Then
                ' Auto modes 2 and 3 still go through the check; every other nonzero mode skips
                ' it.
                If autoMode <> 2 And autoMode <> 3 Then Return True
            End If

            '======================================================
            ' Force current cell to equal the line/column
            ' info in fnPtr(fnNb, 0) and fnPtr(fnNb, 1)
            '======================================================
            Try
                ' Make sure that the current cell is visible, 
                ' if not this will crash MainGrid.CurrentCell.Row/Col
                If MainGrid.CurrentCell Is Nothing Then
                    If fnPtr(fnNb, 0) > -1 And _
                       fnPtr(fnNb, 0) < MainGrid.Rows.Count Then
                        If fnPtr(fnNb, 1) > -1 And _
                           fnPtr(fnNb, 1) < MainGrid.Columns.Count Then
                            If MainGrid.Rows(fnPtr(fnNb, 0)).Cells(fnPtr(fnNb, 1)).Visible _
                                Then
                                ' blockEvents is restored to its previous value rather than False,
                                ' so a caller that already set it keeps it.
                                Dim xVal As Boolean = blockEvents
                                blockEvents = True
                                MainGrid.CurrentCell = MainGrid.Rows(fnPtr(fnNb, 0)).Cells(fnPtr(fnNb, 1))
                                blockEvents = xVal
                            End If
                        End If
                    End If
                End If

                '======================================================
                ' When setThem is set to True set the
                ' fnPtr(fnNb, 0) and fnPtr(fnNb, 1) values.
                '======================================================
                If setThem = True Then
                    ' If no cell could be selected, CurrentCell is Nothing. The exception lands in
                    ' the catch and the clamping below is skipped.
                    fnPtr(fnNb, 0) = MainGrid.CurrentCell.RowIndex
                    fnPtr(fnNb, 1) = MainGrid.CurrentCell.ColumnIndex
                End If

                If fnPtr(fnNb, 0) < 0 Then fnPtr(fnNb, 0) = 0
                If fnPtr(fnNb, 0) > MainGrid.Rows.Count - 1 _
                  Then fnPtr(fnNb, 0) = MainGrid.Rows.Count - 1
                If fnPtr(fnNb, 1) < 0 Then fnPtr(fnNb, 1) = 0
                If fnPtr(fnNb, 1) > MainGrid.Columns.Count - 1 _
                   Then fnPtr(fnNb, 1) = MainGrid.Columns.Count - 1
            Catch ex As Exception
                ' Errors while a very large file is still loading
                ' are ignored; things straighten themselves out.
            End Try

            If MainGrid.CurrentCell Is Nothing Then
                Return False
            Else
                Return True
            End If
        End If

    End Function

    Sub scrollPageOneLineDown()
        '******************************************************************
        ' This will scroll the page down one line.
        ' We remove a line from the top and add one at the bottom.
        '******************************************************************
        Dim j As Integer
        Dim i As Integer = 0

        ' Scroll page down one new line and adjust the
        ' fnPtr(fnNb, 9) pointer. DO NOT RELOAD THE ENTIRE FILE!
        If autoMode <> 0 Then
            scrollLargeDown()
            Exit Sub
        End If

        '=============================================================
        ' Here we talk about the complete grid height: that includes
        ' the height of the grid header plus all the visible rows.
        ' We can look at the height of the very last line:
        '     linePtr(MainGrid.rows.count - 1, 1)
        ' because it is guaranteed to be fully visible. The previous
        ' lines may not be completely visible if they start above the
        ' top of the grid and sink mostly below it.
        '=============================================================
        gridHeight = gridColumnHeaderHeight
        For i = 0 To MainGrid.Rows.Count - 1
            gridHeight += MainGrid.Rows(i).Height
        Next
        ' The next entry is read from where the last row starts in the block.
        fnPtr(fnNb, 9) = linePtr(MainGrid.Rows.Count - 1, 1)
        utf8Delta = 0

        ' See if there is a next line
        If moveInBlockForward(1) = False Then Exit Sub

        '=============================================================
        ' The height of the next line to be added to the grid.
        '=============================================================
        If fnPtr(fnNb, 4) = 1 Then
            getTUfieldsReadyForDisplay()
            If tuFields(tuSourceIdx).Length > tuFields(tuTargetIdx).Length Then
                i = gridHeight + getCellSize(tuFields(tuSourceIdx), _
                                        MainGrid.Columns(gridSourceIdx).Width, 0).Height
            Else
                i = gridHeight + getCellSize(tuFields(tuTargetIdx), _
                                        MainGrid.Columns(gridTargetIdx).Width, 0).Height
            End If
        Else
            i = gridHeight + gridRowHeight
        End If

        ' Remove as many lines from the top as we need to get
        ' below the max height, and at least one.
        j = 0
        ' Drop rows from the top until the new row fits under gridMaxHeight - 2, always keeping
        ' one row.
        Do While i >= gridMaxHeight - 2 And MainGrid.Rows.Count > 1
            i -= MainGrid.Rows(0).Height
            removeOneRowFromDGV(0)
            j += 1
        Loop
        ' At least one row is removed so the row count does not grow by one on each scroll.
        If j = 0 Then removeOneRowFromDGV(0)

        ' Add the new line that is about to be displayed.
        addOneRowToDGV()

        ' If we keep the last line, or if by removing a line from
        ' the bottom of the stack we always keep the size of the
        ' grid constant. Only center line when screen is initially
        ' drawn or resized.
        If MainGrid.Rows.Count < 4 And gridHeight < CInt(gridMaxHeight / 2) Then
            ' V 1.3.5
            allowGoToLastLine = False
            ' If the grid is relatively small we can resize it a little
            ' This may result in the original structure of the grid
            ' being smaller than gridMaxHeight but it will allow the
            ' user to see how long the entry is.
            fnPtr(fnNb, 2) = linePtr(0, 1) - 10
            fnPtr(fnNb, 9) = linePtr(0, 1)
            ' Remember the selected row. After the redisplay it is found again by file pointer, or
            ' row 0 is selected.
            j = fnPtr(fnNb, 0)
            displayEditorPage(True, False)
            If Not j = fnPtr(fnNb, 0) Then
                If Not FindInPageByPointer(linePtr(j, 0)) Then
                    fnPtr(fnNb, 0) = 0
                    selectCell()
                End If
            End If
        Else
            ' Otherwise the new bottom row becomes the selected line.
            fnPtr(fnNb, 0) = MainGrid.Rows.Count - 1
        End If
    End Sub

    Sub removeOneRowFromDGV(ByVal iIdx As Integer)

        MainGrid.Rows.Remove(MainGrid.Rows(iIdx))
        ' linePtr has one slot more than the grid has rows, holding where the entry after the last
        ' row starts; that slot moves up too.
        For i As Integer = iIdx To MainGrid.Rows.Count
            linePtr(i, 0) = linePtr(i + 1, 0)
            linePtr(i, 1) = linePtr(i + 1, 1)
        Next
        ' fnPtr(fnNb, 2) is a global variable that holds the buffer's start pos.
        fnPtr(fnNb, 2) = linePtr(0, 1)
    End Sub

    Sub addOneRowToDGV()
        Dim i As Integer
        Dim nowEntry As String = ""

        MainGrid.Rows.Add(tuFields)

        ' fnPtr(fnNb, 0) is the global selected line pointer variable
        If MainGrid.Rows.Count < 2 Then Exit Sub
        i = MainGrid.Rows.Count - 1
        ' The new row takes the start stored in the spare slot after the previous last row.
        linePtr(i, 0) = linePtr(i + 1, 0)
        linePtr(i, 1) = fnPtr(fnNb, 9)
        fnPtr(fnNb, 0) = i
        ' The file offset advances by the length plus diffUTF16toUTF8, the block position by the
        ' length only.
        linePtr(i + 1, 0) = linePtr(i, 0) + Len(thisEntry) + _
                            diffUTF16toUTF8(thisEntry)
        linePtr(i + 1, 1) = linePtr(i, 1) + Len(thisEntry)
        MainGrid.Rows(i).Tag = thisEntry

        ' Color code.
        If fnPtr(fnNb, 3) = 5 And catShowNumbers = True Then   ' Only for tables
            If tuFields(tuTargetIdx).Length < 2 Then
                MainGrid.Item(0, i).Style.BackColor = editorTarget0ColorBack
            Else
                MainGrid.Item(0, i).Style.BackColor = editorTarget100ColorBack
            End If
        Else
            If InStr(thisEntry, Chr(3) & Chr(4)) > 0 Then
                MainGrid.Rows(i).DefaultCellStyle.BackColor = gridSelectedBackground
            Else
                MainGrid.Rows(i).DefaultCellStyle.BackColor = gridBackColor
            End If
        End If

    End Sub

#End Region

#Region "CODE INPUT FILE"
#End Region

#Region "CODE TAG"

    Sub grabPageBackward(ByVal thisPercent As Integer)
        '******************************************************************
        ' This will read the current page backwards, entry by entry,
        ' from the bottom up until the grid is full.
        ' NOTES:
        ' 1. fnPtr(fnNb, 2) is updated here too. (It is the start of the
        '    first entry.)
        '******************************************************************
        Dim i As Integer = 0
        Dim startInTextPtr As Integer
        Dim j As Integer = 0
        Dim enter As Integer = 0
        Dim endInTextPtrOld As Integer
        Dim r1Width As Integer
        Dim r2Width As Integer
        Dim gridHeight As Integer

        ' Adjust for TUs
        DataGridView3.Rows.Clear()
        gridHeight = gridColumnHeaderHeight
        fnPtr(fnNb, 2) = fnPtr(fnNb, 9)
        r1Width = MainGrid.Columns(gridSourceIdx).Width
        r2Width = MainGrid.Columns(gridTargetIdx).Width


        '=============================================================
        ' Move pointer back at most 256 lines in file! The loop "breaks"
        ' when (1) the grid is full, or (2) we reach the beginning
        ' of file.
        '=============================================================
        While j < gridMaxVisibleLines And i < 256
            If i > 0 Then
                endInTextPtrOld = fnPtr(fnNb, 9)
                moveBackInFileNbrOfLines(1)
                ' If stepping back a line did not move the pointer, jump to the start tag found 10
                ' characters back, minus 10.
                If fnPtr(fnNb, 9) >= endInTextPtrOld Then _
                   fnPtr(fnNb, 9) = posRevStartTag(dataBlock, fnPtr(fnNb, 9) - 10) - 10
                If fnPtr(fnNb, 9) < 1 Then Exit While
            End If
            setStartEndOfEntry(startInTextPtr, thisEntry)

            ' First line may be  (1) beginning of entry, (2) inside a paragraph
            If startInTextPtr < fnPtr(fnNb, 9) And fnPtr(fnNb, 9) > 10 And i < 2 Then

                ' find start of current entry
                fnPtr(fnNb, 9) = posRevStartTag(dataBlock, fnPtr(fnNb, 9))

                ' Since the function returns the position of the first "<" in the tag
                ' decrement fnPtr(fnNb, 9) 4 characters
                If fnPtr(fnNb, 9) > 0 Then fnPtr(fnNb, 9) = posRevStartTag(dataBlock, CInt(fnPtr(fnNb, 9) - 4))

                ' get start and end position of entry
                setStartEndOfEntry(startInTextPtr, thisEntry)
                fnPtr(fnNb, 2) = fnPtr(fnNb, 9)
            End If

            ' linePtr row 321 keeps where the first entry read starts, with file offset 0.
            If i = 0 Then linePtr(321, 1) = fnPtr(fnNb, 9) : linePtr(321, 0) = 0

            '====================================================
            ' Remember where the last entry that fits starts.
            '====================================================
            If enter = 0 Then enter = fnPtr(fnNb, 9)
            ' Stop at the block start or when no entry end was found. Near the file start (block
            ' pointer below 10) the page starts at 1.
            If fnPtr(fnNb, 9) < 3 Or startInTextPtr < fnPtr(fnNb, 9) Then
                If flObject(fnNb).bBlockPointer < 10 Then fnPtr(fnNb, 2) = 1
                Exit While
            ElseIf lineStatusAndSplit(thisEntry, True) = 1 Then
                ' find if we exceed maximum height of the grid
                If fnPtr(fnNb, 4) = 1 Then
                    getTUfieldsReadyForDisplay()
                    If tuFields(tuSourceIdx).Length > tuFields(tuTargetIdx).Length Then
                        gridHeight += getCellSize(tuFields(tuSourceIdx), r1Width, 0).Height
                    Else
                        gridHeight += getCellSize(tuFields(tuTargetIdx), r2Width, 0).Height
                    End If
                Else
                    gridHeight += gridRowHeight
                End If
                ' The entry that overflows the allowed share of the grid is dropped. Example:
                ' height 600 at 50 percent stops past 300.
                If gridHeight > gridMaxHeight * (thisPercent / 100) Then
                    fnPtr(fnNb, 9) = enter
                    Exit While
                Else
                    enter = fnPtr(fnNb, 9)
                    j += 1
                End If
            End If

            startInTextPtr = fnPtr(fnNb, 9)
            i += 1
        End While


        '=============================================================
        ' Keep the start pointer from passing the current pointer.
        '=============================================================
        If fnPtr(fnNb, 2) > fnPtr(fnNb, 9) Then _
           fnPtr(fnNb, 2) = fnPtr(fnNb, 9)

    End Sub

    Sub centerLine()
        '******************************************************************
        ' This sub will position the currently selected line at the middle
        ' of the screen. If the file is small, less than one page, then
        ' it shows all the lines and positions the selected line at the
        ' center. If the file is larger than one screen, it reads the
        ' rest of the screen and positions the selected line at the center
        ' of the screen.
        '******************************************************************
        Dim i As Integer
        Dim j As Integer
        Dim gridHeight As Integer
        Dim thePtr As Long
        Dim oldPtr As Long
        Dim xVal As String = ""
        Dim oldStartInTextPtr As Integer
        Dim oldEndInTextPtr As Integer
        Dim oldSelectedLine As Integer
        Dim oldBlockPointer As Long
        Dim linePointer As Integer

        If autoMode <> 0 Then Exit Sub

        '==================================================
        ' Remember where we are
        '==================================================
        oldStartInTextPtr = fnPtr(fnNb, 2)
        oldEndInTextPtr = fnPtr(fnNb, 9)
        oldBlockPointer = flObject(fnNb).bBlockPointer
        oldSelectedLine = fnPtr(fnNb, 0)

        linePointer = linePtr(fnPtr(fnNb, 0), 1)
        thePtr = CInt(linePtr(fnPtr(fnNb, 0), 0))
        ' The row's Tag holds the entry text, used to find the same line after redrawing.
        xVal = MainGrid.Rows(fnPtr(fnNb, 0)).Tag.ToString

        ' If the selected line is near the top, scroll up a few lines.
        If fnPtr(fnNb, 0) < 3 And fnPtr(fnNb, 2) > 500 Then
            For j = 0 To 3
                suspendDisplay = False
                oldPtr = linePtr(0, 0)
                scrollSmallUp()
                ' Stop once the original line reaches the top or a scroll no longer moves the
                ' first row.
                If linePtr(0, 1) = linePointer Or linePtr(0, 0) = oldPtr Then Exit For

                gridHeight = gridColumnHeaderHeight
                For i = 0 To 3
                    gridHeight += MainGrid.Rows(i).Height
                    If gridHeight > gridMaxHeight * 0.3 Then
                        fnPtr(fnNb, 0) = i
                        Exit For
                    End If
                Next
                suspendDisplay = True
            Next
        End If

        '==================================================
        ' Find the selected line again and select it
        '==================================================
        suspendDisplay = True
        For i = 0 To MainGrid.Rows.Count - 1
            ' Matched by text or by file pointer, since a redraw can renumber the rows.
            If MainGrid.Rows(i).Tag.ToString = xVal Or linePtr(i, 0) = thePtr Then
                fnPtr(fnNb, 0) = i
                selectCell()
                Exit For
            End If
        Next

        '==================================================
        ' Add up the height of the current line and all
        ' lines above it. As soon as the total is > 40%
        ' of gridMaxHeight, make it the starting line.
        '==================================================
        linePointer = linePtr(fnPtr(fnNb, 0), 1)
        xVal = MainGrid.Rows(fnPtr(fnNb, 0)).Tag.ToString

        gridHeight = gridColumnHeaderHeight
        ' Counting upwards from the selected line, the first row that takes the height past 40
        ' percent becomes the page start.
        For i = fnPtr(fnNb, 0) To 0 Step -1
            gridHeight += MainGrid.Rows(i).Height
            If gridHeight > gridMaxHeight * 0.4 Then
                fnPtr(fnNb, 2) = linePtr(i, 1)
                fnPtr(fnNb, 9) = 1
                suspendDisplay = False
                ' V 1.3.5
                allowGoToLastLine = False
                displayEditorPage(False, False)
                If MainGrid.Rows.Count < 2 Then Stop
                suspendDisplay = True
                Exit For
            End If
        Next

        '==================================================
        ' Select the currently selected line afterwards
        ' or set up the enviroment before selecting.
        '==================================================
        j = 0
        For i = 0 To MainGrid.Rows.Count - 1
            ' Only the text is matched here; if nothing matches, the saved state is restored.
            If MainGrid.Rows(i).Tag.ToString = xVal Then
                fnPtr(fnNb, 0) = i : selectCell() : j = 1 : Exit For
            End If
        Next

        '==================================================
        ' When all else fails, go back to where we were.
        '==================================================
        If j = 0 Then
            flObject(fnNb).bBlockPointer = oldBlockPointer
            fnPtr(fnNb, 2) = oldStartInTextPtr
            fnPtr(fnNb, 9) = oldEndInTextPtr
            fnPtr(fnNb, 0) = oldSelectedLine
            displayEditorPage(False, False)
            If MainGrid.Rows.Count < 2 Then Stop
            ' Set again because displayEditorPage can change the selected line.
            fnPtr(fnNb, 0) = oldSelectedLine
            selectCell()
        End If

        goGetOneTU()

    End Sub

    Sub reSelectCell()
    End Sub

#End Region

End Class
