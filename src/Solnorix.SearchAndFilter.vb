' Runs filters and text searches over the grid-backed editor for the current file (fnNb), in two
' modes: when the file name contains "://" the work is posted through postCommandWFR, otherwise
' the loaded dataBlock is scanned in memory block by block. applyFilterOnFile builds or requests
' the filtered view and uses getFilterNote for its label. searchInFile and searchBack first look
' on the displayed page with FoundInPage or revFoundInPage, then walk neighbouring blocks with
' FoundText or revFoundText, reloading with readBinaryText and redisplaying. Both save the file
' state with pushFileVariables(5, False), which searchFailed restores with popFileVariables. The
' shared fields findPosInFile, lastSearchDirection, thisLine and thisCol carry the current hit
' between these calls, and warnIfSearchHitNotDisplayed reads thisCol after a search.
Imports System.Security.Cryptography
Imports System.Text
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Text.RegularExpressions
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Clears the grid and rebuilds the view for the filter in typeOfFilter(fnNb). For a server
    ''' file the filtered lines are fetched, marked and written as a .flt file; otherwise
    ''' FilterIsApplied is set to 2 and createSearchWords prepares the in-memory filter.
    ''' FilterIsApplied ends at 1 when rows are shown. When nothing qualifies it ends at 0, the
    ''' filter state is reset and a message is shown.
    ''' </summary>
    Public Sub applyFilterOnFile()
        Dim strTempFindX As String = ""
        Dim j As Integer
        Dim i As Integer
        Dim strReplVal As String = ""

        ' The label is taken before anything is reset, so the no-result message can name the
        ' filter.
        strReplVal = getFilterNote()
        MainGrid.Rows.Clear()

        flObject(fnNb).bBlockPointer = 0
        fnPtr(fnNb, 2) = 1
        showSearchBar(False)
        resetsingleBlock()
        ' Each run splits the concordance's words afresh (dataBlockPassesFilter keeps them for the run's blocks).
        conc = Nothing

        ' A name containing "://" marks a server file: filtering runs there and the reply is the
        ' filtered text; other files are filtered in memory.
        If InStr(fileName(fnNb, 0), "://") > 0 Then

            ' The server filters: no job runs on the file.
            theJob = 0
            checkFilterConcordance()
            dataBlock = postCommandWFR(15, findConc(fnNb)) ' apply filter

            ' Replies of 10 characters or fewer count as no result.
            If dataBlock.Length > 10 Then
                ' in case of a classic Solnorix TXT file:

                ReplaceIfFound(dataBlock, vbLf, vbCr, vbBinaryCompare)
                ' After LF has become CR and doubled CRs are folded, each CR is replaced by
                ' Chr(3), Chr(4), a marker of six Chr(2) and CRLF.
                ReplaceIfFound(dataBlock, vbCr & vbCr, vbCr, vbBinaryCompare)
                strTempFindX = StrDup(6, Chr(2)) & vbCrLf
                ReplaceIfFound(dataBlock, vbCr, Chr(3) & Chr(4) & strTempFindX, vbBinaryCompare)

                j = InStr(dataBlock, strTempFindX)
                i = -1
                linesInsingleBlock = 0

                Do While j > 0

                    Mid$(dataBlock, j, 6) = CStr(i)
                    i = i - 1
                    ' Resuming at j+5 passes the overwritten marker, which no longer matches, so
                    ' each marker is numbered once.
                    j = InStr(j + 5, dataBlock, strTempFindX)
                    linesInsingleBlock = linesInsingleBlock + 1

                Loop

                dataBlock = dataBlock.Replace(Chr(2), "")
                ' Called again for its side effect: for filter types 2, 3 and 7 it writes the
                ' label into findFilter(fnNb, 2), which the header line reads.
                getFilterNote()

                ' A header line is prepended, e.g. with savedEOF 5000 and 1234 lines: "
                ' FileCharacters=5000; Filter=..." and the count with thousands grouping in
                ' parentheses, then a tab, "%S=00" and CRLF.
                strTempFindX = "  FileCharacters=" & savedEOF & "; Filter=" & findFilter(fnNb, 2)

                strTempFindX = strTempFindX & "    (" & Format(linesInsingleBlock, "#,##0") & " lines);" & vbTab & "%S=00" & vbCrLf
                dataBlock = strTempFindX & dataBlock

                ' singleBlock keeps the marked-up result as the filtered content, and the same
                ' text is written to the path makeFltFileName derives from the file name.
                singleBlock = dataBlock ' for .flt file
                writeStringIntoFile(makeFltFileName(fileName(fnNb, 0)), dataBlock)

                FilterIsApplied(fnNb) = 1
            Else
                FilterIsApplied(fnNb) = 0 'no result
            End If
        Else
            ' In-memory files skip the server round trip; the value 2 is replaced by 1 or 0 below,
            ' once the grid shows whether rows qualified.
            FilterIsApplied(fnNb) = 2 ' in memory
            createSearchWords()
        End If

        flObject(fnNb).bBlockPointer = 1
        fnPtr(fnNb, 2) = 1
        allowGoToLastLine = False
        setGridColor()
        redrawEditor()

        ' Failure is any of: no grid rows, a server filter that returned nothing, or
        ' typeOfFilter(fnNb) at 0.
        If MainGrid.Rows.Count < 1 Or FilterIsApplied(fnNb) = 0 Or typeOfFilter(fnNb) = 0 Then
            If Not processFailedOrCancelled Then WfMessageBox("¯\_(ツ)_/¯    Sorry,~~" & strReplVal & "~~did not find any qualifying data. It has been cancelled.~~Try again!", vbOKOnly, "Filtering")
            blockEvents = False

            typeOfFilter(fnNb) = 0
            singleBlockPtr = ""
            ' strBuildFilter restarts as four Chr(2) characters and singleBlockPtr is emptied
            ' along with the filter type.
            strBuildFilter = New System.Text.StringBuilder(StrDup(4, Chr(2)))
            FilterIsApplied(fnNb) = 0
            setGridColor()
            redrawEditor()
        Else
            FilterIsApplied(fnNb) = 1
            ' Matches the "REDUNDANCY FILTER" label case-insensitively, but also any filter or
            ' concordance text containing "redundan".
            If InStr(1, strReplVal, "redundan", vbTextCompare) > 0 Then
                Refresh()
                ' The redundancy help appears only when Chr(3)Chr(4) line markers occur at or
                ' after position 100 of singleBlock and userEducation(6) is still 0.
                If InStr(100, singleBlock, Chr(3) & Chr(4)) > 0 And userEducation(6) = 0 Then

                    strTempFindX = "Redundant TUs are now grouped, and ""selected"" (they have a blue background).~~"
                    strTempFindX = strTempFindX & "In every group, the first TU, which passes the conditions you set, is not selected, to preserve it.~~"
                    strTempFindX = strTempFindX & "You can select or unselect TUs with the spacebar (caution: Ctrl+A selects all, Ctrl+B unselects all).~~"
                    strTempFindX = strTempFindX & "When done, Ctrl+Delete deletes all the selected (redundant) TUs.~~"
                    showHelp(6, "Redundant TU filter", strTempFindX, vbOKOnly, "")

                End If
            Else

                If userEducation(2) = 0 Then

                    strTempFindX = "The blue background on selected lines means that a filter is currently applied.~~" _
               & "Press F8 to disengage the filter."

                    showHelp(2, "A filter is now applied", strTempFindX, vbOKOnly, "")
                End If
            End If
            flObject(fnNb).bBlockPointer = 1
            fnPtr(fnNb, 2) = 1
            ' The filtered view opens on its first line.
            fnPtr(fnNb, 0) = 0
            allowGoToLastLine = False
            displayEditorPage(True, False)
        End If

        setScroll()

    End Sub


    ''' <summary>
    ''' Maps typeOfFilter(fnNb) to a display label. Type 1 gives "FILTER:  " plus findFilter(fnNb,
    ''' 2) without changing it; types 2, 3 and 7 also store their label in findFilter(fnNb, 2). Any
    ''' other value returns an empty string and leaves findFilter untouched.
    ''' </summary>
    Public Function getFilterNote() As String
        Select Case typeOfFilter(fnNb)

            Case 1

                getFilterNote = "FILTER:  " & findFilter(fnNb, 2)

            Case 2

                ' Concordance labels add "  (exact)" when findConcExact is set, e.g. term "cat"
                ' gives "CONCORDANCE:   cat  (exact)".
                If findConcExact(fnNb) Then
                    findFilter(fnNb, 2) = "CONCORDANCE:   " & findConc(fnNb) & "  (exact)"
                    getFilterNote = "CONCORDANCE:   " & findConc(fnNb) & "  (exact)"
                Else
                    findFilter(fnNb, 2) = "CONCORDANCE:   " & findConc(fnNb)
                    getFilterNote = "CONCORDANCE:   " & findConc(fnNb)
                End If

            Case 3

                findFilter(fnNb, 2) = "REDUNDANCY FILTER"
                getFilterNote = "REDUNDANCY FILTER"

            Case 7

                findFilter(fnNb, 2) = "SUSPICIOUS TU FILTER"
                getFilterNote = "SUSPICIOUS TU FILTER"

            Case Else

                getFilterNote = ""

        End Select

    End Function


    ''' <summary>
    ''' Finds the previous occurrence of findText(fnNb) before findPosInFile, selects its cell and
    ''' leaves findPosInFile 4 characters before that column's start. A non-empty againText marks a
    ''' repeated search: the current cell is passed over, and the text goes into the not-found
    ''' message.
    ''' </summary>
    Public Sub searchBack(ByVal againText As String)
        Dim j As Integer
        Dim intRet As Integer
        Dim intNew As Integer
        Dim lngNewPtr As Long
        Dim strResult As String = ""

        gridLabelTestSize.Visible = False
        ' Fewer than 2 rows or a bStatus of 0 means nothing searchable is loaded; the state is not
        ' saved in that case.
        If MainGrid.Rows.Count < 2 Or flObject(fnNb).bStatus = 0 Then
            Exit Sub
        End If

        ' The saved state is restored by searchFailed through popFileVariables(5, False) when no
        ' hit is found.
        pushFileVariables(5, False)

        If InStr(fileName(fnNb, 0), "://") > 0 Then

            '   Locate cell, row & TU part where the string is currently found:

            If revFoundInPage() Then
                Exit Sub
            End If

            '   Not found in one page, so call WF to search upwards:

            If fnPtr(fnNb, 6) <> 0 Then
                ' Command 81 is used when fnPtr(fnNb, 6) is non-zero, else 80. The argument is
                ' options, start and text: a case-insensitive backward search from a row at 1000
                ' for "cat" sends "-idr;980;cat".
                intNew = 81
            Else
                intNew = 80
            End If
            If findCase(fnNb) = vbTextCompare Then
                strResult = "-idr;"
            Else
                strResult = "-r;"
            End If
            ' The start is 20 characters before the current row, clamped to 1.
            lngNewPtr = linePtr(fnPtr(fnNb, 0), 0) - 20
            If lngNewPtr < 1 Then
                lngNewPtr = 1
            End If
            strResult = strResult & lngNewPtr & ";" & findText(fnNb)
            strResult = postCommandWFR(intNew, strResult)

            intNew = InStr(strResult, vbCr)

            If intNew > 0 Then

                ' The reply holds the hit position after its first CR, and the page is loaded from
                ' 20 characters before it. Column offsets are zeroed and findPosInFile is set past
                ' the file's length, so revFoundInPage accepts any row on the new page.
                flObject(fnNb).bBlockPointer = CInt(Val(Mid$(strResult, intNew + 1)) - 20)
                fnPtr(fnNb, 2) = 1

                displayEditorPage(True, False)
                For j = 0 To nbrColumns(fnNb) - 1
                    xCol(10, j) = 0
                Next j
                findPosInFile = flObject(fnNb).bFileLenChars + 10
                If Not revFoundInPage() Then
                    intNew = 0
                End If

            End If

            If intNew = 0 Then

                searchFailed(againText)

            End If
            Exit Sub

        End If

        '~~~~~~~~~~~IN MEMORY

        If lastSearchDirection = 1 Then
            findPosInFile = findPosInFile - 2
        End If

        lastSearchDirection = -1


        ' In column view (fnPtr(fnNb, 5) = 0) the start is the current cell's offset in the file,
        ' less 2 for the CRLF; in row view it is the start of the current row.
        If fnPtr(fnNb, 5) = 0 Then
            'columns View
            findPosInFile = linePtr(fnPtr(fnNb, 0), 0) + xCol(10, fnPtr(fnNb, 1)) - 2 ' Length of CRLF
        Else
            findPosInFile = linePtr(fnPtr(fnNb, 0), 0)   'row View
        End If

        '   Locate cell, row & TU part where the string is currently found:

        If againText.Length > 0 Then

            ' A repeated search begins one column left of the current cell, so the same hit is not
            ' found again.
            If revFoundInPage(fnPtr(fnNb, 0), fnPtr(fnNb, 1) - 1) Then
                Exit Sub
            End If
        Else
            If revFoundInPage() Then
                Exit Sub
            End If
        End If


        ' Near the start of the file (block pointer below 3 and in-block offset below 10) there is
        ' nothing above to search.
        If flObject(fnNb).bBlockPointer < 3 And fnPtr(fnNb, 2) < 10 Then

            searchFailed(againText)
            Exit Sub
        End If

        ' Else look further above:


        fnPtr(fnNb, 0) = fnPtr(fnNb, 0) - 1
        If fnPtr(fnNb, 0) < 0 Then
            intRet = 0
            fnPtr(fnNb, 1) = 0 ' for UpdateSTatusBar
        End If

        intRet = CInt(linePtr(intRet, 1)) + xCol(10, fnPtr(fnNb, 1)) - 2

        ' Each pass scans dataBlock backwards. On a hit the page is rebuilt around it and checked
        ' with revFoundInPage. Otherwise the previous block is loaded with an overlap and the scan
        ' restarts from its end (intRet = -2).
        Do

            intRet = revFoundText(dataBlock, intRet)

            If intRet > 0 Then

                ' The hit is moved 4 characters earlier; moveBackInFileNbrOfLines(4) and
                ' posStartTag then set the page start above it on an entry start, so the hit row
                ' is displayed with context.
                If intRet > 5 Then
                    intRet = intRet - 4
                End If

                fnPtr(fnNb, 2) = intRet
                fnPtr(fnNb, 9) = intRet ' for arrow up compatibility
                moveBackInFileNbrOfLines(4)
                fnPtr(fnNb, 9) = posStartTag(dataBlock, fnPtr(fnNb, 2)) ' delete possible first CRLF

                allowGoToLastLine = False

                lngNewPtr = flObject(fnNb).bBlockPointer + intRet
                displayEditorPage(True, False) ' go all the way in the memory block

                ' A very large findPosInFile lets revFoundInPage accept every row of the rebuilt
                ' page.
                findPosInFile = 9999999999L

                If MainGrid.Rows.Count < 2 Then
                    Exit Sub 'nothing found; 2 <== two segments always
                End If


                If revFoundInPage() Then
                    Exit Do
                End If

                ' The block hit was not confirmed by revFoundInPage, so the block pointer moves
                ' back half a block and the offsets reset before the next pass.
                flObject(fnNb).bBlockPointer -= CInt(fileBlockSize / 2)
                fnPtr(fnNb, 9) = 1 ' reset tuStartPtr to NUL
                fnPtr(fnNb, 2) = 1

            End If

            If flObject(fnNb).bBlockPointer < 100 Then
                Exit Do   ' go no more in file; bof
            End If


            'look further:

            '       check the borders of the current block vs SINGLE-page border files:

            lngNewPtr = flObject(fnNb).bBlockPointer
            ' Stepping back fileBlockSize - 4096 makes consecutive blocks overlap: with a block
            ' size of 65536, a pointer of 200000 becomes 138560, and the two blocks share 4096
            ' characters.
            flObject(fnNb).bBlockPointer = flObject(fnNb).bBlockPointer - (fileBlockSize - 4096)

            ' The first 2048 characters of the current block serve as an anchor. Cutting the newly
            ' read block where the anchor last appears leaves only text lying before the block
            ' already searched.
            strResult = Mid$(dataBlock, 1, 2048) ' forward block's last entry

            readBinaryText(flObject(fnNb).bBlockPointer, False)
            intRet = InStrRev(dataBlock, strResult)

            If intRet > 2 Then
                dataBlock = Mid$(dataBlock, 1, intRet - 1) ' get fwd block's values only
            End If

            ' At the start of the file, with no occurrence left in the block, findPosInFile is set
            ' to 0, which the check after the loop treats as not found.
            If flObject(fnNb).bBlockPointer < 1 Then
                ' bof
                If revFoundText(dataBlock, -2) = 0 Then
                    findPosInFile = 0
                    Exit Do
                End If
            End If

            ' A pointer that did not move back ends the loop, so the same block is not scanned
            ' again.
            If flObject(fnNb).bBlockPointer >= lngNewPtr Then
                Exit Do
            End If

            ' Row 99 and the very large sentinels make the next pass's page checks accept any
            ' position in the new block.
            fnPtr(fnNb, 0) = 99
            findPosInFile = 9999999999L
            linePtr(fnPtr(fnNb, 0), 1) = 9999999999L

            intRet = -2
            j = j + 1
            ' On the tenth block, and then every ninth as j restarts at 1, the status bar shows
            ' progress and waitMilliSeconds(1, False) runs before isEscape is checked.
            If (j Mod 10) = 0 Then
                ToolStripStatusLabel1.Text = "Searching for " & findText(fnNb) & " at block " & flObject(fnNb).bBlockPointer & ". Press Escape to cancel"
                ToolStripStatusLabel1.Refresh()
                waitMilliSeconds(1, False)
                j = 1
            End If
            If flObject(fnNb).bStatus = 0 Or flObject(fnNb).bStatus < -1 Or isEscape Then
                Exit Do ' look above
            End If

        Loop


        '~~~~~~~~~

        If findPosInFile - flObject(fnNb).bBlockPointer < 1 Or isEscape Then


            ' A findPosInFile not past the block pointer, or Escape, counts as not found;
            ' otherwise the hit is checked for a hidden column.
            searchFailed(againText)

        Else

            warnIfSearchHitNotDisplayed()

        End If

        isEscape = False

    End Sub

    ''' <summary>
    ''' Restores the state saved by pushFileVariables(5, False) and redisplays the page. Unless
    ''' Escape ended the search, it shows e.g. "[cat] was not found." with againText inserted before
    ''' the period. It then clears isEscape and sets highlightedMessage to 3.
    ''' </summary>
    Public Sub searchFailed(ByVal againText As String)
        popFileVariables(5, False)
        displayEditorPage(True, False)

        If Not isEscape Then
            With ToolStripStatusLabel1
                .Text = "[" & findText(fnNb) & "] was not found" & againText & "."
                .BackColor = highlightedTextBackground
                .ForeColor = UItextColor
                .Refresh()
            End With
        End If


        isEscape = False
        highlightedMessage = 3

    End Sub


    ''' <summary>
    ''' Forward counterpart of searchBack: looks for findText(fnNb) after findPosInFile on the page.
    ''' It then reads following blocks until showFoundCell displays a hit, the last block is reached
    ''' or Escape is pressed. A page hit leaves findPosInFile 4 characters after the hit column's
    ''' start.
    ''' </summary>
    Public Sub searchInFile(ByVal againText As String)
        'searchInFile active always in segment order, from left to right, going up, down starting line 0

        Dim j As Integer
        Dim intRet As Integer
        Dim intNew As Integer
        Dim lngNewPtr As Long
        Dim strResult As String = ""


        If MainGrid.Rows.Count < 2 Or flObject(fnNb).bStatus = 0 Then
            Exit Sub
        End If

        pushFileVariables(5, False)

        gridLabelTestSize.Visible = False

        If InStr(fileName(fnNb, 0), "://") > 0 Then

            '   Locate cell, row & TU part where the string is currently found:

            If FoundInPage(0, 0) Then
                Exit Sub
            End If

            '   Not found in one page, so call WF to search further:

            If fnPtr(fnNb, 6) <> 0 Then
                intNew = 81
            Else
                intNew = 80
            End If

            If findCase(fnNb) = vbTextCompare Then
                strResult = "-id;"
            Else
                strResult = ""
            End If

            ' The server search starts at the next row's pointer, e.g. "-id;1500;cat", so the
            ' current row is not matched again.
            strResult = strResult & linePtr(fnPtr(fnNb, 0) + 1, 0) & ";" & findText(fnNb)

            strResult = postCommandWFR(intNew, strResult)

            ' intNew is 1 when the reply has no CR, which is treated as not found.
            intNew = InStr(strResult, vbCr) + 1

            If intNew > 1 Then
                ' The page is loaded from 20 characters before the hit, and findPosInFile just
                ' after the block start lets FoundInPage take the first match on it.
                flObject(fnNb).bBlockPointer = safeIntVal(Mid$(strResult, intNew)) - 20
                fnPtr(fnNb, 2) = 1
                displayEditorPage(True, False)
                findPosInFile = flObject(fnNb).bBlockPointer + 1
                FoundInPage()

            Else

                searchFailed(againText)

            End If

            Exit Sub

        End If


        Dim strSegm As String = MainGrid.Rows(fnPtr(fnNb, 0)).Tag.ToString
        Dim i = 0, lngRet As Long

        splitTMXGetColsAndWfcTxt(strSegm, i)

        '   For WFA files, in memory only:

        findPosInFile = linePtr(fnPtr(fnNb, 0), 0) + xCol(10, fnPtr(fnNb, 1) + 1)

        Dim foundOnPage As Boolean

        ' A repeated search starts one column right of the current cell; a first search scans the
        ' page from its top-left.
        If againText.Length > 0 Then

            foundOnPage = FoundInPage(fnPtr(fnNb, 0), fnPtr(fnNb, 1) + 1)

        Else
            foundOnPage = FoundInPage()
        End If


        If Not foundOnPage Then

            If lastSearchDirection = -1 Then
                findPosInFile = findPosInFile + 2
            End If
            lastSearchDirection = 1

            ' lngRet is the file position of the current block's last character, where the next
            ' block will be read from.
            lngRet = flObject(fnNb).bBlockPointer + dataBlock.Length - 1


            ' The first block is searched from the next row's in-block offset; later blocks are
            ' searched from 1 (j = 1 below).
            j = CInt(linePtr(fnPtr(fnNb, 0) + 1, 1))

            Do

                If showFoundCell(j) Then
                    Exit Do
                End If

                ' A filtered view is treated as the last block. findPosInFile equal to the block
                ' pointer makes the final check report not found.
                If thisIsTheLastBlock() Or FilterIsApplied(fnNb) > 0 Then ' (it's also the last block)
                    findPosInFile = flObject(fnNb).bBlockPointer
                    Exit Do ' nothing more found, cancel
                End If

                flObject(fnNb).bBlockPointer = lngRet

                readBinaryText(flObject(fnNb).bBlockPointer, True) ' gets the next block

                findPosInFile = flObject(fnNb).bBlockPointer
                fnPtr(fnNb, 0) = 0
                fnPtr(fnNb, 9) = 1
                linePtr(fnPtr(fnNb, 0) + 1, 1) = 1 ' don't look at line 0


                lngNewPtr = lngRet

                ' The new block is cut just after its last end tag, so a partial entry at its end
                ' is left for the next read.
                intNew = posRevEndTag(dataBlock, 0) ' -- so as to become segment last entry, without its trtag

                If intNew > 0 Then
                    If intNew < dataBlock.Length - endEntryTag.Length Then
                        dataBlock = Mid(dataBlock, 1, intNew + endEntryTag.Length)
                    End If
                End If


                lngRet = flObject(fnNb).bBlockPointer + dataBlock.Length - 1
                ' If the block end advanced by 10 characters or fewer, the read made no progress
                ' and the loop stops.
                If lngRet <= lngNewPtr + 10 Then
                    Exit Do
                End If

                findPosInFile = flObject(fnNb).bBlockPointer + 1

                intRet = intRet + 1
                If (intRet Mod 10) = 0 Then
                    ToolStripStatusLabel1.Text = "Searching for " & findText(fnNb) & " at block " & flObject(fnNb).bBlockPointer & ". Press Escape to cancel"
                    ToolStripStatusLabel1.Refresh()
                    waitMilliSeconds(1, False)
                    intRet = 1
                End If
                If flObject(fnNb).bStatus = 0 Or flObject(fnNb).bStatus < -1 Or isEscape Then
                    Exit Do ' look above
                End If

                j = 1

            Loop

        End If

        '~~~~~~~~~


        If findPosInFile - flObject(fnNb).bBlockPointer = 0 Or isEscape Then

            searchFailed(againText)

        Else

            warnIfSearchHitNotDisplayed()

        End If

        isEscape = False

    End Sub

    ''' <summary>
    ''' Searches dataBlock forward from in-block offset i. On a hit it rebuilds the page above it
    ''' and returns whether FoundInPage locates the text in a cell. When that check fails, the block
    ''' pointer is restored, fnPtr(fnNb, 2) and (9) hold the hit offset, the row is 0, and the
    ''' result is False.
    ''' </summary>
    Public Function showFoundCell(i As Integer) As Boolean ' must be called ONLY if found in block.
        Dim lngOldPtr As Long
        Dim ret As Boolean = False

        i = FoundText(dataBlock, i, False)
        findPosInFile = flObject(fnNb).bBlockPointer + i
        If i <= 0 Then
            Return False
        End If
        lngOldPtr = flObject(fnNb).bBlockPointer

        ' This difference equals the hit's in-block offset: a hit at offset 350 gives fnPtr(fnNb,
        ' 2) = 350 before moveBackInFileNbrOfLines(4) moves the page start.
        fnPtr(fnNb, 2) = findPosInFile - flObject(fnNb).bBlockPointer
        i = fnPtr(fnNb, 2)
        fnPtr(fnNb, 9) = i
        moveBackInFileNbrOfLines(4)

        fnPtr(fnNb, 2) = posStartTag(dataBlock, fnPtr(fnNb, 2)) ' delete possible first CRLF

        displayEditorPage(False, False)

        If MainGrid.Rows.Count > 0 Then
            ret = FoundInPage()
        Else
            ret = False
        End If

        If Not ret Then
            flObject(fnNb).bBlockPointer = lngOldPtr
            fnPtr(fnNb, 9) = i
            fnPtr(fnNb, 2) = i
            fnPtr(fnNb, 0) = 0
        End If
        showFoundCell = ret

    End Function


    ''' <summary>
    ''' When fnPtr(fnNb, 4) is 1 and the column in thisCol, left by the last page search, is hidden,
    ''' a label over the grid header names the column. A search text over 16 characters shows only
    ''' its first 16 followed by "...". In every other case the label is hidden.
    ''' </summary>
    Public Sub warnIfSearchHitNotDisplayed()
        If MainGrid.Rows.Count < 1 Then
            Exit Sub
        End If

        Dim j As Integer = 0
        Dim strToVDis As String = ""

        Dim strMsg As String = ""
        Dim b As Integer

        If fnPtr(fnNb, 4) = 1 Then
            If thisCol < MainGrid.Columns.Count And thisCol >= 0 Then
                If Not MainGrid.Columns(thisCol).Visible Then


                    If findText(fnNb).Length > 16 Then
                        strMsg = "[" & Mid$(findText(fnNb), 1, 16) & "..."
                    Else
                        strMsg = "[" & findText(fnNb)
                    End If

                    strMsg = strMsg & "] found in hidden column " & MainGrid.Columns(thisCol).HeaderText
                    isGridKeyDown = True
                    With gridLabelTestSize
                        .BorderStyle = BorderStyle.None
                        .Height = gridColumnHeaderHeight - 2
                        .Text = strMsg
                        .Refresh()
                        .BackColor = highlightedTextBackground
                        .ForeColor = UItextColor
                        .Top = MainGrid.Top + 1
                        ' The label's width is read after its text is set and refreshed, so its
                        ' right edge sits 2 pixels short of MainGrid.Left plus the source column's
                        ' width.
                        .Left = MainGrid.Left + MainGrid.Columns(gridSourceIdx).Width - gridLabelTestSize.Width - 2
                        .Visible = True
                        .BringToFront()
                    End With
                    isGridKeyDown = False
                    Exit Sub
                End If
                gridLabelTestSize.Visible = False
            End If
            gridLabelTestSize.Visible = False
        Else
            gridLabelTestSize.Visible = False
        End If

    End Sub


    ''' <summary>
    ''' Selects the first row whose start pointer exceeds thePointer - 4: thePointer 1000 matches a
    ''' row starting at 997 or later. It returns False when no row qualifies. thisLine is the shared
    ''' field, so it keeps the row afterwards.
    ''' </summary>
    Public Function FindInPageByPointer(ByVal thePointer As Long) As Boolean
        'find row by pointer value:

        For thisLine = 0 To MainGrid.Rows.Count - 1
            If linePtr(thisLine, 0) > thePointer - 4 Then
                ' found!
                fnPtr(fnNb, 0) = thisLine    ' reset to proper segment

                selectCell()
                Return True
            End If
        Next

        Return False

    End Function


    ''' <summary>
    ''' Scans rows from fromLine, and columns from fromColumn in the first row only. It skips rows
    ''' ending before findPosInFile and, when bStatus is negative, columns whose file position is
    ''' not past it. On a hit it sets findPosInFile 4 past the column's start and selects the cell,
    ''' leaving thisLine and thisCol on the hit. A hidden column selects tuSourceIdx instead, while
    ''' thisCol keeps the hidden one.
    ''' </summary>
    Public Function FoundInPage(Optional ByVal fromLine As Integer = 0, Optional fromColumn As Integer = 0) As Boolean
        ' With no arguments, it starts at the top left of the page.
        ' It blocks the Select_Event to reduce flickering and increase speed.

        Dim isFound As Boolean = False
        Dim thisText As String

        Dim previousValue As Boolean = blockEvents


        For thisLine = fromLine To MainGrid.Rows.Count - 1
            thisText = MainGrid.Rows(thisLine).Tag.ToString ' row = segment, only if results in the segment!
            ' A quick check on the whole row's text avoids splitting rows that cannot match.
            If FoundText(thisText, 1, False) > 0 Then
                ' linePtr(thisLine + 1, 0) is where the next row starts, so a row qualifies when
                ' it ends at or after findPosInFile.
                If linePtr(thisLine + 1, 0) >= findPosInFile Then
                    ' found one segment, not backwards; sure FoundInPage's after that:

                    Dim i = 0, thisTu = MainGrid.Rows(thisLine).Tag.ToString

                    splitTMXGetColsAndWfcTxt(thisTu, i)

                    For thisCol = fromColumn To nbrColumns(fnNb) - 1

                        ' Only columns 0 to 10 are searched.
                        If thisCol > 10 Then
                            Exit For
                        End If

                        If flObject(fnNb).bStatus < 0 Then
                            If flObject(fnNb).bBlockPointer + linePtr(thisLine, 1) + xCol(10, thisCol + 1) > findPosInFile Then
                                If revFoundText(tuFields(thisCol)) > 0 Then
                                    ' found!
                                    isFound = True
                                    Exit For
                                End If
                            End If
                        Else
                            If revFoundText(tuFields(thisCol)) > 0 Then
                                ' found!
                                isFound = True
                                Exit For
                            End If
                        End If

                    Next

                End If
            End If

            fromColumn = 0
            If isFound Then
                Exit For
            End If
        Next

        'so they are outside of the table:
        If thisLine > MainGrid.Rows.Count Then
            thisLine = 0
        End If
        ' After the loop thisCol can be past the last field; it is reset to 0 before it is used
        ' below.
        If Not thisCol < tuFields.Length Then
            thisCol = 0
        End If

        If isFound Then

            findPosInFile = linePtr(thisLine, 0) + xCol(10, thisCol + 1) + 4  ' +4 because linePtr() points to <tu part
            fnPtr(fnNb, 0) = thisLine ' reset to proper segment
            fnPtr(fnNb, 1) = thisCol

            If Not MainGrid.Columns(thisCol).Visible Then
                fnPtr(fnNb, 1) = tuSourceIdx
            End If

            ' Events are blocked during selectCell and then restored to their earlier value, not
            ' simply to False.
            blockEvents = True
            selectCell()

            blockEvents = previousValue

            Return True
        Else

            Return False
        End If


    End Function


    ''' <summary>
    ''' Backward counterpart of FoundInPage: rows from fromLine up to 0, columns from fromCol down
    ''' to 0. By default it starts at the last row and last column, and fromCol is clamped to the
    ''' last column. Rows starting after findPosInFile are skipped, and when bStatus is negative so
    ''' are columns starting after it. A hit sets findPosInFile 4 before the column's start, selects
    ''' the cell and updates the status bar.
    ''' </summary>
    Public Function revFoundInPage(Optional ByVal fromLine As Integer = -1, Optional fromCol As Integer = -1) As Boolean
        If fromLine < 0 Then
            fromLine = MainGrid.Rows.Count - 1
        End If
        If fromCol < 0 Then
            fromCol = nbrColumns(fnNb) - 1
        End If
        If fromCol > nbrColumns(fnNb) - 1 Then
            fromCol = nbrColumns(fnNb) - 1
        End If

        '       Locate cell, row & TU part where the string is currently found,
        '       starting at the bottom of the page

        Dim isFound As Boolean = False
        Dim thisText As String


        For thisLine = fromLine To 0 Step -1
            thisText = MainGrid.Rows(thisLine).Tag.ToString ' stored segment, from the start of this file's row == tu, if here, then it needs to look into:

            ' A quick check on the whole row's text avoids splitting rows that cannot match.
            If FoundText(thisText, 1, False) > 0 Then
                ' found one segment, not backwards; sure FoundInPage's after that:
                If linePtr(thisLine, 0) <= findPosInFile Then
                    Dim i = 0, thisTu = MainGrid.Rows(thisLine).Tag.ToString

                    splitTMXGetColsAndWfcTxt(thisTu, i)

                    For thisCol = fromCol To 0 Step -1
                        If flObject(fnNb).bStatus < 0 Then
                            If linePtr(thisLine, 0) + xCol(10, thisCol) <= findPosInFile Then
                                ' only in this line yet!
                                If revFoundText(tuFields(thisCol)) > 0 Then
                                    ' found!:
                                    isFound = True
                                    Exit For
                                End If
                            End If
                        Else
                            ' With a non-negative bStatus any column containing the text
                            ' qualifies, so the rightmost such column from fromCol is chosen.
                            If FoundText(tuFields(thisCol), 1, False) > 0 Then
                                ' found!:
                                isFound = True
                                Exit For
                            End If
                        End If
                    Next

                End If

            End If

            If isFound Then
                Exit For ' it has been found!
            End If

            ' Only the first scanned row starts at fromCol; rows above it are scanned from their
            ' last column.
            fromCol = nbrColumns(fnNb) - 1
        Next


        If isFound Then

            findPosInFile = linePtr(thisLine, 0) + xCol(10, thisCol) - 4

            fnPtr(fnNb, 0) = thisLine ' reset to proper segment
            fnPtr(fnNb, 1) = thisCol
            selectCell()
            updateStatusBar()

            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns the 1-based position of an occurrence of findText(fnNb) found by searching theText
    ''' backwards from iOffset, honouring findCase, findWW and, in row view, lineAtPointerIsValid;
    ''' it returns 0 when none qualifies.
    ''' </summary>
    Public Function revFoundText(ByRef theText As String, Optional ByVal iOffset As Integer = -2, Optional ByVal adjustUTF8 As Boolean = False) As Integer
        ' different from revInStr, in that it accepts a start position different from the end of a string
        ' return values:
        '   0 = not found
        '   negative number = value invalidated by word delimitors
        'value > 0 = position found. Return that position, conditionned by word delimitors

        If theText.Length < 1 Then
            Return 0
        End If

        ' -2 means the whole text. Any other offset outside 1 to theText.Length minus the search
        ' text's length returns 0.
        If iOffset = -2 Then
            iOffset = theText.Length ' default = -2, is meant as "not specified"
        ElseIf iOffset < 1 Or iOffset > theText.Length - findText(fnNb).Length Then
            Return 0
        End If


        ' Search text containing a tab is looked up forward from the start, ignoring iOffset and
        ' the whole-word and line checks, and that first position is returned.
        If InStr(findText(fnNb), vbTab) > 0 Then
            iOffset = InStr(1, theText, findText(fnNb), findCase(fnNb))
            If iOffset > 1 Then
                If InStr(iOffset - 1, theText, findText(fnNb), findCase(fnNb)) < iOffset - 1 Then
                    iOffset = 0 ' be sure that our iOffset is the most to the left of the strings' occurrences
                End If
                If InStr(iOffset - 1, theText, findText(fnNb), findCase(fnNb)) = 0 Then
                    iOffset = 0 'second check
                End If
            End If
            Return iOffset
        End If

        Do

            iOffset = InStrRev(theText, findText(fnNb), iOffset, findCase(fnNb))
            If iOffset < 1 Then
                Exit Do
            End If

            ' Whole-word mode negates the position when the character before it is not in
            ' LeftWordBorder, or the character after it is not in RightWordBorder. A match at
            ' position 1 always passes the left check.
            If findWW(fnNb) Then
                If iOffset > 1 Then ' start of string is always start of word
                    If InStr(LeftWordBorder, Mid$(theText, iOffset - 1, 1)) = 0 Then
                        iOffset = iOffset * -1
                    End If
                End If
                If iOffset > 0 And iOffset < theText.Length Then
                    If InStr(RightWordBorder, Mid$(theText, iOffset + findText(fnNb).Length, 1)) = 0 Then
                        iOffset = iOffset * -1
                    End If
                End If
            End If

            ' In row view (fnPtr(fnNb, 5) > 0), a hit whose line fails lineAtPointerIsValid is
            ' replaced by the negated position of the occurrence found backwards from iOffset - 4,
            ' or by 0 if the hit lies within the first 4 characters.
            If iOffset > 0 And fnPtr(fnNb, 5) > 0 Then
                If Not lineAtPointerIsValid(theText, iOffset) Then

                    If iOffset > 4 Then
                        iOffset = InStrRev(theText, findText(fnNb), iOffset - 4, findCase(fnNb)) * -1
                    Else
                        iOffset = 0
                    End If
                End If
            End If

            If iOffset > 0 Then
                ' For files with bUnicode 3 and adjustUTF8 set, the position is shifted by
                ' FileEditorTools.diffUTF16toUTF8 of the text up to the hit.
                If flObject(fnNb).bUnicode = 3 And adjustUTF8 Then
                    iOffset = iOffset + FileEditorTools.diffUTF16toUTF8(Mid(theText, 1, iOffset))
                End If
                Exit Do
            ElseIf iOffset > -1 Then
                Exit Do
            Else
                ' A negative value p resumes the backward search from |p| - 1, so -12 continues
                ' from 11. Every negative value is turned back into a start position here, so the
                ' function returns 0 or a positive position.
                iOffset = Math.Abs(iOffset) - 1 ' negative value found; look again.
            End If

            If iOffset < 1 Then
                Exit Do

            End If

        Loop Until iOffset < 1


        Return iOffset

    End Function


End Class
