' Runs every whole-file job on the open file. The number in theJob selects the job, and
' jobDescription is the text shown while it runs. The first part checks whether the job may run,
' resets the shared builders and counters, and prepares a job-specific output in slot 9. Often
' this is a ".tmp" or ".clip" file. The main loop then reads the source block by block at
' flObject(fnNb).bBlockPointer and walks each block line by line with the cursor fnPtr(fnNb, 9).
' Each accepted line is handed to the job's case, which usually appends to strBuild1. The end
' writes strBuild1 plus a footer to slot 9, swaps the temp file in for the original where one was
' made, reports the result, and may open the output in a new tab.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Text.RegularExpressions
Partial Public Class Solnorix
    Inherits Form
#Region "File Processing"
#Region "Select File and values of variables"
    ''' <summary>
    ''' Reads theJob rather than taking it as an argument. Every path out of the setup jumps to the
    ''' label bye, which clears theJob and the busy flags. jobDescription may be extended here, such
    ''' as "(filtered lines)" or "Converting to TMX", and ends up in the status bar.
    ''' </summary>
    Sub processEntireFile(jobDescription As String)

        '----------------- This is the central controler for all file functions ------------------------- 

        Dim arraySymbolsIdx As Integer, i As Integer, j As Integer, k As Integer, l As Integer, m As Integer, countLines As Integer, diff As Long
        Dim pos As Integer, thisTUStatus As Integer
        Dim s As String = ""
        Dim editlineLong As Long, totalLinesRead As Integer = 0, totalLinesProcessed As Long = 0, quickLinesRead As Boolean = False

        ' Returns at once, without reaching bye, only when vbBusy, blockEvents and isPcom are all
        ' set. In that case the busy flags are left as they are.
        If vbBusy And blockEvents And isPcom Then Exit Sub

        If TrackBar1.Visible Then TrackBar1.Visible = False : Refresh()
        ' Stores the file variables into slot 5 for tab indexes below 6. The matching
        ' popFileVariables(5, False) near the end puts them back after jobs that redisplay the
        ' page, and after conversions.
        If fnNb < 6 Then pushFileVariables(5, False)
        processFailedOrCancelled = False
        isEscape = False
        ' Space-padded InStr tests whether theJob is in a list. With " 1 11 ", theJob = 1 matches
        ' " 1 " and theJob = 11 matches " 11 ". Without the padding, 1 would also match inside 11.
        ' Here a filtered file with job 0 does nothing.
        If InStr(" 0 ", " " & theJob & " ") > 0 AndAlso FilterIsApplied(fnNb) > 0 Then GoTo Bye
        If InStr(1, fileName(fnNb, 0), "clipboard.tmp", vbTextCompare) > 0 Then
            If InStr(" 1 11 ", " " & theJob & " ") = 0 Then WfMessageBox("Not available on the clipboard", MsgBoxStyle.OkOnly, "PlusTools") : GoTo Bye
        End If
        ' i acts as a go/no-go flag. A clipboard buffer (type 5) runs only jobs 7 and 2. Types 6
        ' and 7 and an empty file never run.
        i = 1
        If fnPtr(fnNb, 3) = 5 And theJob <> 7 And theJob <> 2 Then i = 0
        If flObject(fnNb).bFileLenChars < 1 Then i = 0
        If fnPtr(fnNb, 3) = 6 Or fnPtr(fnNb, 3) = 7 Then i = 0
        If i = 0 Then GoTo Bye

        ' Names containing "://" are not local files. Only appending (job 11), or removing lines
        ' (job 4) once a filter has left more than 10 characters in singleBlock, goes ahead for
        ' them. Any other job shows notPossibleYet.
        If InStr(fileName(fnNb, 0), "://") > 0 Then
            i = 0
            If theJob = 4 And typeOfFilter(fnNb) <> 0 And singleBlock.Length > 10 Then i = 1
            If theJob <> 11 And i = 0 Then notPossibleYet() : GoTo Bye
        End If

        ' A status of 0 stops here. Negative statuses pass, and later force the full progress bar
        ' and make job 4 call deleteWFSEntry.
        If flObject(fnNb).bStatus = 0 Then GoTo Bye
        If vbBusy Then MsgBox("Easy. Another task has not been completed yet. Retry in a few seconds.") : GoTo Bye

        ' The block cache is emptied before the setup, again after it and at the end. Blocks read
        ' earlier for the display are not reused by the job loop.
        For arraySymbolsIdx = 0 To 5
            dataBlockCache(arraySymbolsIdx) = ""
        Next

        If InStr(" 1 2 12 ", " " & theJob & " ") > 0 Then
            If FilterIsApplied(fnNb) = 1 Then jobDescription &= " (filtered lines)" Else jobDescription &= " (all lines)"
        End If
        If fnNb < 6 Then pushFileVariables(5, False)
        ' Only a nonnegative status leads to a close and reopen. Files with a negative status keep
        ' their current handle.
        If flObject(fnNb).bStatus >= 0 Then closeBinaryFile() : openBinaryFile(False)
        ' The clipboard buffer and the remove-lines job keep the text already in dataBlock. Every
        ' other job starts with it empty.
        If fnPtr(fnNb, 3) <> 5 And theJob <> 4 Then dataBlock = ""
        flObject(fnNb).bBlockPointer = 0
        isLastBlock = False
        needToWrite9 = False
        findReplaceAll = False
        replacementsMade = 0
        ' Per-job state is reset so that counts and builders from the previous job do not leak
        ' into this one. strBuild0 holds the block being read and strBuild1 the text to be written
        ' to slot 9.
        strBuild0 = New Text.StringBuilder("")
        strBuild1 = New Text.StringBuilder("")
        readBuilder = False
        writeBuilder = False
        totalLinesProcessed = 0
        fnPtr(fnNb, 9) = 1
        tuLngError = 0
        tuMalFormed = 0
        linesInsingleBlock = 0
        busformReturn = 0
        processedLineCnt = 0

        Select Case theJob

            ' Without a filter, display only counts lines (quickLinesRead) and does not parse each
            ' one.
            Case 1 ' display
                fnPtr(fnNb, 7) = 0
                If FilterIsApplied(fnNb) = 0 Then quickLinesRead = True

            Case 2 '   statistical analysis

                For arraySymbolsIdx = 0 To 10
                    For j = 0 To 10
                        analysisCounters(arraySymbolsIdx, j) = 0
                    Next
                Next

            ' Reorganize (3) and remove (4) rewrite the whole file into a temp copy that replaces
            ' the original at the end.
            Case 3, 4 ' check file integrity or remove lines
                fnPtr(fnNb, 7) = 0
                fnPtr(fnNb, 8) = 0
                ' The old pointer list seeds strBuildFilter only when both a filtered block and
                ' its pointer list exist. Job 4 keeps singleBlockPtr because isSelectedPtr uses it
                ' to decide which lines are deleted; job 3 clears it.
                If Len(singleBlock) > 2 And Len(singleBlockPtr) > 2 Then
                    strBuildFilter = New Text.StringBuilder(singleBlockPtr)
                Else
                    strBuildFilter = New Text.StringBuilder("")
                End If
                resetsingleBlock()
                singleBlock = ""
                If theJob = 3 Then singleBlockPtr = ""

                If flObject(fnNb).bStatus = 0 Then openBinaryFile(True)

                ' The first block is read so that addHeaderToStringBuilder can copy the file
                ' header into the output before any line.
                readBinaryText(0, True)
                If Not addHeaderToStringBuilder() Then GoTo Bye
                ' The output slot takes the source type, and the footer written at the end depends
                ' on that type.
                fnPtr(9, 3) = fnPtr(fnNb, 3)
                readBuilder = True
                writeBuilder = True
                ' fnPtr(fnNb, 5) marks an XML source and fnPtr(fnNb, 6) picks ".tbx" over ".tmx".
                ' Plain text keeps ".txt".
                If fnPtr(fnNb, 5) Then
                    If fnPtr(fnNb, 6) Then s = ".tbx" Else s = ".tmx"
                Else
                    s = ".txt"
                End If

                If Not createTMPfile(s, ".tmp") Then GoTo Bye
                ' The filter flag is cleared. The loop stops after its first block while
                ' FilterIsApplied(fnNb) is 1, so without this step only one block would be
                ' rewritten.
                FilterIsApplied(fnNb) = 0

            Case 5 ' copy filtered lines to clipboard
                If InStr(1, fileName(fnNb, 0), "clipboard.tmp", vbTextCompare) > 0 Then GoTo Bye
                ' Copying needs an applied filter whose result in singleBlock has at least 10
                ' characters.
                If singleBlock.Length < 10 Or FilterIsApplied(fnNb) = 0 Then WfMessageBox("Apply a filter (menu/filter, or Ctrl+L) before copying lines.", MsgBoxStyle.OkOnly, "PlusTools") : GoTo Bye
                dataBlock = singleBlock
                If flObject(fnNb).bFileLenChars < 10 Or fnPtr(fnNb, 3) = 5 Or fnPtr(fnNb, 3) = 6 Or fnPtr(fnNb, 3) = 7 Then GoTo Bye
                pushFileVariables(9, False)
                typeOfFilter(9) = 0
                FilterIsApplied(9) = 0
                ' fnNb is switched to 9 so that createTMPfile works on the output slot. It is
                ' restored before the header is copied from the source, and also on failure.
                k = fnNb : fnNb = 9
                If Not createTMPfile(fileName(fnNb, 4), ".clip") Then fnNb = k : GoTo Bye
                flObject(9).bSourceLang = flObject(fnNb).bSourceLang
                flObject(9).bTargetLang = flObject(fnNb).bTargetLang
                totalLinesProcessed = 0
                fnNb = k
                If Not addHeaderToStringBuilder() Then GoTo Bye
                writeBuilder = True
                fnPtr(fnNb, 7) = 0

            ' Four ChrW(2) characters start strBuildFilter. Each line this job accepts then adds
            ' its three-character pointer code.
            Case 6 ' add whitespaces inside target tus
                strBuildFilter = New Text.StringBuilder(StrDup(4, ChrW(2)))
                singleBlockPtr = ""

            Case 7 ' segment signature
                strBuild1 = New Text.StringBuilder("")
                flObject(fnNb).bBlockPointer = 0
                nbrColumns(fnNb) = 10

            Case 9 ' convert to ...
                tbxEntryNbr = 0
                ' The languages are asked before the output file is made: a Cancel converts nothing and leaves a file of that name as it was.
                s = makeFileHeader()
                If s.Length = 0 Then GoTo Bye
                strBuild1 = New Text.StringBuilder(s + theEOL)
                If fnPtr(fnNb, 6) Then s = ".tbx" Else s = ".tmx"
                ' Types 1 and 2 are written from a text temp file into TMX or TBX, and output slot
                ' 9 is marked as XML. An XML source is written out as ".txt" with slot 9 marked as
                ' plain.
                If fnPtr(fnNb, 3) = 1 Or fnPtr(fnNb, 3) = 2 Then
                    If Not createTMPfile(".txt", s) Then GoTo Bye
                    If fnPtr(fnNb, 6) Then s = ".TBX" Else s = ".TMX"
                    fnPtr(9, 5) = 1
                Else
                    If fnPtr(fnNb, 5) Then
                        If Not createTMPfile(s, ".txt") Then GoTo Bye
                        s = ".TXT"
                        fnPtr(9, 5) = 0
                    End If
                End If
                ' Mid from position 2 drops the dot. For example ".TMX" gives "Converting to TMX".
                jobDescription = "Converting to " & Mid(s, 2).ToUpper
                s = ""

                writeBuilder = True
                fnPtr(fnNb, 7) = 0

            Case 11 ' add lines to the end of file

                ' Slot 9 is the file being appended to, so it is opened in place and not created
                ' as a temp file.
                k = fnNb : fnNb = 9
                openBinaryFile(False)
                ' totalLinesProcessed is the write offset in slot 9. It starts at the current
                ' length less the BOM, so appended lines follow the existing content.
                totalLinesProcessed = flObject(9).bFileLenChars - flObject(9).bBomSize \ If(flObject(9).bUnicode Mod 2 = 0, 2, 1)
                ' In a TMX or TBX the lines take the place of the closing tags, which the footer
                ' puts back after them.
                If fnPtr(9, 5) Then
                    ' Only the last 256 characters are searched for "</body>". InStrRev is
                    ' 1-based, so a match at i = 200 with tailStart = 743 gives a write offset of
                    ' 942, right at the tag.
                    Dim tailStart As Long = Math.Max(0, totalLinesProcessed - 256)
                    i = InStrRev(readFileUnits(tailStart, CInt(totalLinesProcessed - tailStart)), "</body>")
                    If i > 0 Then totalLinesProcessed = tailStart + i - 1
                End If
                fnNb = k
                writeBuilder = True
                singleBlock = ""

            Case 12 ' export tm as tmx and segdata
                If Not createTMPfile(s, ".clip") Then GoTo Bye
                ' The export is plain lines: no TMX/TBX footer from an earlier job's output type.
                fnPtr(9, 3) = 0
                writeBuilder = True

            Case 13 ' replace text

                dataBlock = ""
                readBinaryText(0, True)
                If Not addHeaderToStringBuilder() Then GoTo Bye
                fnPtr(fnNb, 7) = 0
                fnPtr(fnNb, 8) = 0
                readBuilder = True
                writeBuilder = True
                fnPtr(9, 3) = fnPtr(fnNb, 3)
                If fnPtr(fnNb, 5) Then
                    If fnPtr(fnNb, 6) Then s = ".tbx" Else s = ".tmx"
                Else
                    s = ".txt"
                End If
                If Not createTMPfile(s, ".tmp") Then GoTo Bye
                ' vbBusy is set before setupRegex so that setupRegex can clear it to report a
                ' failed or cancelled pattern, which ends the job.
                If replaceRegex(fnNb) Then
                    vbBusy = True
                    setupRegex()
                    If Not vbBusy Then GoTo Bye
                End If

            Case 14 ' extract emphasized text

                strBuild1 = New Text.StringBuilder("")
                ' Extraction resumes at redStart. When the output grows too large, the loop stores
                ' the stopping point there so that the next run continues from it.
                flObject(fnNb).bBlockPointer = redStart(fnNb)
        End Select
        For arraySymbolsIdx = 0 To 5
            dataBlockCache(arraySymbolsIdx) = ""
        Next

        vbBusy = True
        ' Only jobs 6 and 7 on files over 200,000,000 characters ask first. The estimate is length
        ' \ 90,000,000 minutes, at least 1. For example, 450,000,000 characters gives 5 minutes. A
        ' busformReturn of 2 or 7 from the dialog cancels the job.
        If flObject(fnNb).bFileLenChars > 200000000 And InStr(" 6 7 ", " " & theJob & " ") > 0 And flObject(fnNb).bStatus = 0 Then
            s = "This process requires inspecting every line." & vbCrLf & vbCrLf
            diff = flObject(fnNb).bFileLenChars \ 90000000
            If diff < 1 Then diff = 1

            s = s & "Estimated time: " & diff & " minute"
            If diff > 1 Then s = s & "s"
            s = s & " on a slow computer: 1-Ghz processor/mechanical hard disk.~~Proceed?"
            busformReturn = -2
            showHelp(5, "Large file > 20 Megabytes.", s, MsgBoxStyle.OkOnly, "")
            If busformReturn = 2 Or busformReturn = 7 Then GoTo Bye
        End If

        ' In VB, And binds tighter than Or. The full progress bar therefore shows either for any
        ' job but 13 on a file over 5,000,000 characters, or for any negative file status.
        If InStr(" 13 ", " " & theJob & " ") = 0 And flObject(fnNb).bFileLenChars > 5000000 Or flObject(fnNb).bStatus < 0 Then showProgressBar(jobDescription) : busFormShown = True

        utf8Delta = 0
        If flObject(fnNb).bUnicode = 3 AndAlso utf8Delta = -16 Then
            If flObject(fnNb).bBlockPointer < 10 Then k = 12 Else k = 1
            fnPtr(fnNb, 9) = posStartTag(dataBlock, k)
            If fnPtr(fnNb, 9) > 1 Then
                Dim spacesString As String = Mid(dataBlock, 1, fnPtr(fnNb, 9) - 1) 'spaces All leading ones
                utf8Delta = diffUTF16toUTF8(spacesString)
            End If
        End If

        ' The cursor fnPtr(fnNb, 9) is a 1-based position inside dataBlock, and 0 or less means
        ' the block is exhausted. m is the end of the current line, and m = 0 asks for the next
        ' block.
        fnPtr(fnNb, 9) = 1 ' start at the beginning of the block
        s = ""
        m = 0
        isLastBlock = False     ' indicates last block
        iBars = 1

        ' editlineLong holds the file offset where the next block will be read.
        editlineLong = flObject(fnNb).bBlockPointer

        Do Until fnPtr(fnNb, 9) <= 0 Or isQuit ' the cursor has reached the end of the block. Get the next block.

            totalLinesRead = totalLinesRead + 1

            ' The progress display is refreshed only when the current minute-second stamp is not
            ' in timeStpProgress. The percentage is pointer plus cursor over file length:
            ' 3,000,000 of 6,000,000 gives 50.
            If InStr(timeStpProgress, Date.Now.ToString("mmss")) = 0 Then

                diff = flObject(fnNb).bBlockPointer + fnPtr(fnNb, 9)
                If flObject(fnNb).bFileLenChars > 0 Then
                    i = CInt(diff / flObject(fnNb).bFileLenChars * 100)
                Else
                    i = -1
                End If

                If busFormShown Then
                    If theJob = 1 Or theJob = 6 Then s = "Pointer: " & Format(flObject(fnNb).bBlockPointer + fnPtr(fnNb, 9), "###,##0") & "      " & Str(i) & "%" Else s = "Line: " & Format(totalLinesRead, "###,##0") & "      " & Str(i) & "%"
                    refreshProgressBar(i, s)
                    If processFailedOrCancelled Then Exit Do
                Else
                    ' Without the full progress bar, the status-bar percentage and the Escape
                    ' check run on one of every eleven refreshes, as countLines cycles from 0 to
                    ' 10.
                    If countLines = 0 And Not busFormShown Then
                        showMiniProgressBar(i, jobDescription) ' Updates percentage on status bar
                        If isEscape Then
                            If theJob = 13 Then processFailedOrCancelled = True
                            Exit Do
                        End If
                    End If
                    countLines = countLines + 1
                    If countLines > 10 Then countLines = 0
                End If
            End If

            ' l counts blocks loaded so far. While it is 0, nothing has been processed yet, so the
            ' offset is not advanced and the builders are not cleared.
            If m < 1 Then ' m=0 at the beginning of a new block, or at the end of a block being processed (including when a block has no lines to be processed)
                ' A block that produced output is written at the running offset
                ' totalLinesProcessed. Otherwise the offset is moved past the builder text, or
                ' past the raw block when no builder is used.
                If needToWrite9 Then
                    k = fnNb : fnNb = 9
                    writeBinaryText(totalLinesProcessed, dataBlock, True)
                    fnNb = k
                    needToWrite9 = False
                Else ' Do not incorporate untreated text in 9
                    If writeBuilder Then
                        If l > 0 Then totalLinesProcessed = totalLinesProcessed + strBuild1.Length
                    Else
                        If l > 0 Then totalLinesProcessed = totalLinesProcessed + dataBlock.Length
                    End If
                End If
                If l > 0 Then
                    If FilterIsApplied(fnNb) = 1 Then
                        ' The block is written: the footer alone follows it.
                        If writeBuilder Then strBuild1.Length = 0
                        Exit Do 'file is filtered: processing is finished
                    End If
                    ' A clipboard buffer is a single in-memory block, so the job ends after it.
                    If fnPtr(fnNb, 3) = 5 Then Exit Do ' processing clipboard is finished
                    strBuild0.Length = 0 ' blank the bulderReadingASingleBlock
                    If writeBuilder Then strBuild1.Length = 0 ' blank the bulder writing all text blocks
                End If
                ' When one selected region is being reorganized (filter type 3), the job stops
                ' once the block pointer reaches redStart.
                If typeOfFilter(fnNb) = 3 AndAlso redStart(fnNb) > 10 And flObject(fnNb).bBlockPointer >= redStart(fnNb) Then Exit Do 'reorganize one single block: block finished

                ' The job ends when the next block would start within the last 10 characters of
                ' the file.
                If m < 1 AndAlso editlineLong > flObject(fnNb).bFileLenChars - 10 Then Exit Do 'end of file reached. Finished
                fnPtr(fnNb, 9) = 1 ' set cursor at the beginning of a block
                needToWrite9 = False
                flObject(fnNb).bBlockPointer = editlineLong ' move pointer to the beginning of the new datablock
                ' The clipboard buffer is never reread from disk. Any other type loads the block
                ' starting at the new pointer.
                If fnPtr(fnNb, 3) <> 5 Then dataBlock = "" : readBinaryText(flObject(fnNb).bBlockPointer, True)
                ' editlineLong becomes the file offset where the next block starts: block start +
                ' characters read (bytes in UTF-8, where offsets count bytes).
                editlineLong = flObject(fnNb).bBlockPointer + dataBlock.Length + If(flObject(fnNb).bUnicode = 3, diffUTF16toUTF8(dataBlock), 0)
                filterPointer = 1

                utf8Delta = 0
                fnPtr(fnNb, 9) = 1 ' start at the beginning of the datablock
                ' m = 1 marks a loaded block that still has lines to walk.
                m = 1
                l = l + 1
            End If

            If fnPtr(fnNb, 9) < 1 Then Exit Do 'end of block

            ' The quick count handles a whole block per pass. Lines are estimated at 64 characters
            ' each for glossaries and TBX and at 256 otherwise, so 65,536 characters count as 256
            ' lines. m = 0 then fetches the next block, and thisTUStatus stays 0, so no job case
            ' runs.
            If quickLinesRead Then
                Select Case theJob
                    Case 1
                        quickCountLines()
                End Select

                If fnPtr(fnNb, 6) Then totalLinesRead = totalLinesRead + CInt(dataBlock.Length / 64) Else totalLinesRead = totalLinesRead + CInt(dataBlock.Length / 256)
                fnPtr(fnNb, 9) = 1
                m = 0
            End If

            thisTUStatus = 0
            processThisLine = True

            ' setStartEndOfEntry returns the line in thisEntry and moves m to its end. A line is
            ' handled only when that end lies past the cursor.
            If Not quickLinesRead And m > -1 Then
                setStartEndOfEntry(m, thisEntry)

                If InStr(thisEntry, " ") = 1 Then thisEntry = LTrim(thisEntry)

                If fnPtr(fnNb, 9) > 0 And m > fnPtr(fnNb, 9) Then '   If End of line < beginning of the block: next line
                    If (theJob = 12 AndAlso exportRemoveTags) OrElse (theJob = 3 AndAlso reorganizeRemoveTags) Then
                        If fnPtr(fnNb, 5) = 0 AndAlso InStr(thisEntry, "&") > 0 Then DeleteTagsFromString(thisEntry, "tf")
                    End If
                    thisTUStatus = lineStatusAndSplit(thisEntry, True) ' init 0: blank or header; 1: well formed line; 2: malformed , -1: comment, -2 line too short or ptr> filelength, -3: xml
                    ' Reorganize and remove keep malformed lines (status 2) by treating them as
                    ' well formed.
                    If theJob = 3 OrElse theJob = 4 Then If thisTUStatus = 2 Then thisTUStatus = 1
                    ' Removes the suffix that starts at ChrW(3), which is the pointer code that
                    ' job 6 appends to each line.
                    i = InStr(thisEntry, ChrW(3)) ' Is there an embedded Chr(3)
                    If i > 0 Then thisEntry = Mid(thisEntry, 1, i - 1)
                    ' Interactive find/replace: each matching line is shown for confirmation until
                    ' Replace all is chosen. busformReturn 7 skips the line and 2 stops the job.
                    If theJob = 13 AndAlso thisTUStatus > 0 AndAlso Not findReplaceAll Then ' line is OK replacement conditions are met 
                        If doReplacement(True, foundFindText, foundReplacedText) Then '    Messagebox: Replace sel occurrence/Replace all
                            ' set up variable for next loop
                            If busformReturn = 2 Then processThisLine = False : processFailedOrCancelled = True
                            'processFailedOrCancelled true if action cancelled
                            If processFailedOrCancelled = False Then
                                pos = fnPtr(fnNb, 9) - 1

                                ' Steps back from the cursor to the preceding line feed, so that
                                ' showFoundCell gets the start of the line. A cursor of 4 or less
                                ' uses 0.
                                If pos > 3 Then pos = InStrRev(dataBlock, vbLf, pos - 3) Else pos = 0
                                k = 1
                                ' With a selection of more than 2 pointer characters, only
                                ' selected lines are shown for confirmation.
                                If Len(singleBlockPtr) > 2 Then If isSelectedPtr(thisLinePtr) = 0 Then k = 0
                                If k = 1 Then
                                    pushFileVariables(10, True)
                                    If Len(singleBlockPtr) < 10 Then showFoundCell(pos)

                                    showFilterTest("confirm")

                                    popFileVariables(10, True)
                                    vbBusy = True
                                    popFileVariables(10, True)

                                    'busformReturn=7 skip  buformReturn=2 stop
                                    If busformReturn = 7 Then processThisLine = False
                                    If busformReturn = 2 Then vbBusy = False : processFailedOrCancelled = True
                                End If
                            Else
                                processThisLine = False
                            End If
                        End If
                        ' A cleared vbBusy, from Stop or a failed regex setup, leaves the loop at
                        ' once.
                        If Not vbBusy Then Exit Do 'Bail out
                    End If
                End If
            End If

            ' Status 1 is a well-formed line and status 3 a line the existing comment calls a
            ' valid tu. Only these go to the job cases. Job 13 still copies other lines through
            ' the Else branch below.
            If (thisTUStatus = 1 OrElse thisTUStatus = 3) AndAlso processThisLine Then ' tu well formed;Tags OK;valid tu
                Select Case theJob
                    Case 2
                        addToAnalysis(tuFields(tuSourceIdx))
                    Case 3  ' Entire file operation
                        ' fnPtr(fnNb, 5) = 0 means a plain-text source, where runs of spaces are
                        ' collapsed. XML sources work on fields 4 and 6 instead.
                        If fnPtr(fnNb, 5) = 0 Then ' NON xml file
                            FileEditorTools.StripMultipleSpaces(thisEntry) ' substitutes mulltiple space by single space
                        Else ' XML found
                            If askFixUnescaped Then ' only asked first time xmls are found
                                checkUnescaped(tuFields(4))
                                checkUnescaped(tuFields(6))
                            End If
                            If reorganizeRemoveTags Then
                                convertXml2Text(tuFields(4), True)
                                convertXml2Text(tuFields(6), True)
                            End If
                        End If
                        trimTU(thisEntry) ' cannot use as the rest of this loop depends on delimitors
                        If reverseFile AndAlso fnPtr(fnNb, 5) = 0 Then
                            ' Reversing swaps fields up to index 6. A shorter line is padded first
                            ' so that those indexes exist.
                            If tuFields.Length < 7 Then ReDim Preserve tuFields(6)
                            ' TBX (type 2) swaps fields 0 and 1. Other text files swap 4 with 6
                            ' and 3 with 5, then rejoin the fields with tabs.
                            If fnPtr(fnNb, 3) = 2 Then ' is tbx
                                s = tuFields(0)
                                tuFields(0) = tuFields(1)
                                tuFields(1) = s
                            Else
                                s = tuFields(4)
                                tuFields(4) = tuFields(6)
                                tuFields(6) = s
                                s = tuFields(3)
                                tuFields(3) = tuFields(5)
                                tuFields(5) = s
                            End If

                            thisEntry = Join(tuFields, vbTab)
                            trimTU(thisEntry)
                        End If

                        If anonymizeFile Then
                            s = tuFields(4)
                            anonymize(s)
                            ' StrComp returns nonzero when the strings differ. Only then is the
                            ' original field text replaced inside thisEntry.
                            If StrComp(tuFields(4), s) Then thisEntry = Replace(thisEntry, tuFields(4), s)
                            s = tuFields(6)
                            anonymize(s)
                            If StrComp(tuFields(6), s) Then thisEntry = Replace(thisEntry, tuFields(6), s)
                        End If

                        ' XML output lines end with two line ends, and plain-text lines with three
                        ' tabs and one line end.
                        If fnPtr(fnNb, 5) Then thisEntry = thisEntry & theEOL & theEOL Else thisEntry = thisEntry & vbTab & vbTab & vbTab & theEOL
                        strBuild1.Append(thisEntry)

                        fnPtr(fnNb, 7) += 1 ' lines kept
                        needToWrite9 = True

                    Case 4 ' selectively remove lines, i.e.apply a filter and delete
                        ' isSelectedPtr > 0 means the line is selected, so it is deleted by
                        ' leaving it out of strBuild1, and processedLineCnt counts deletions.
                        If isSelectedPtr(thisLinePtr) > 0 Then ' skip this line: found one to delete
                            processedLineCnt += 1
                            If flObject(fnNb).bStatus < 0 Then deleteWFSEntry(thisEntry)
                        Else
                            ' A line read from the file keeps its own line end.
                            strBuild1.Append(thisEntry & If(thisEntry.EndsWith(vbLf) Or thisEntry.EndsWith(vbCr), "", theEOL))
                            needToWrite9 = True ' should write the modif block before the next read
                            fnPtr(fnNb, 7) += 1 'increment line counter
                        End If

                    Case 5 ' Copy filtered lines to 9
                        ' Line was already screened (isSelected=1), so just copy it.
                        strBuild1.Append(thisEntry & theEOL)
                        needToWrite9 = True
                        processedLineCnt += 1

                    Case 6 ' add whitespaces inside target tus

                        ' Only status 3 lines are collected. Each is tagged with its file offset
                        ' split into two characters: ptr \ 65501 + 33 and ptr Mod 65501 + 33. For
                        ' example, 131,010 becomes ChrW(35) and ChrW(41), since 2 × 65,501 =
                        ' 131,002 and the remainder is 8.
                        If thisTUStatus = 3 Then

                            trimWhiteSpaces(thisEntry, "")
                            ' Filter type 2 puts the digit 9 − concOccurs in front of the line.
                            If typeOfFilter(fnNb) = 2 Then thisEntry = CStr(9 - concOccurs) & thisEntry
                            arraySymbolsIdx = (thisLinePtr \ 65501) + 33
                            k = (thisLinePtr Mod 65501) + 33

                            ' Filter type 3 puts strBuild3 in front of the line and ends it with
                            ' ChrW(7) instead of a line end.
                            If typeOfFilter(fnNb) = 3 Then
                                strBuild1.Append(strBuild3.ToString & thisEntry & ChrW(3) & ChrW(4) & ChrW(arraySymbolsIdx) & ChrW(k) & ChrW(7))
                            Else
                                strBuild1.Append(thisEntry & ChrW(3) & ChrW(4) & ChrW(arraySymbolsIdx) & ChrW(k) & theEOL)
                            End If

                            strBuildFilter.Append(ChrW(4) & ChrW(arraySymbolsIdx) & ChrW(k))

                            fnPtr(fnNb, 7) += 1 'increment line counter
                            linesInsingleBlock += 1 ' to check when size of window/output has been reached
                            needToWrite9 = False
                            ' Collection stops after 100,000 lines, and nothing is written to slot
                            ' 9 in this job.
                            If linesInsingleBlock > 100000 Then Exit Do 'bail out 
                        End If

                    Case 7 ' segment signature

                        docSourceRawNoTags = catTool.stripDownSegmentNoTagsNoNumbers(tuFields(4), False, 0)
                        ' thisLinePtr is the 0-based file offset of the line: utf8Delta already
                        ' holds this line's own UTF-8 surplus.
                        SegmentSignatureTM(docSourceRawNoTags.ToLower, thisLinePtr)
                        ' ChrW(2) separates the signature text of one segment from the next in
                        ' strBuild1.
                        strBuild1.Append(ChrW(2) & strBuild3.ToString)

                    Case 9 ' Convert to tmx, tbx
                        ' The conversion helpers set k above 0 for a line they converted, and only
                        ' such lines are counted.
                        k = 0
                        Select Case fnPtr(fnNb, 3)

                            Case 1 ' tbx has been converted into temp txt file
                                strBuild1.Append(makeTMXtuFromWFC(thisEntry, True, k))

                            Case 2 '  tmx has been converted into temp txt file
                                strBuild1.Append(makeTBXentry(thisEntry, True, k))

                            Case 3 ' converted from txt to tmx

                                strBuild1.Append(splitTMXGetColsAndWfcTxt(thisEntry, k))

                            Case 4 ' converted from txt to tbx
                                strBuild1.Append(splitTBXGetColsAndWfcTxt(thisEntry, k))
                        End Select
                        If k > 0 Then processedLineCnt += 1
                        needToWrite9 = True

                    Case 11 ' Append 9 to itself
                        trimWhiteSpaces(thisEntry, "")
                        ' k starts at 1, so a line whose type pair does not match is appended
                        ' unchanged.
                        k = 1
                        ' A line is converted only when the source type and the type of output
                        ' slot 9 form the pair shown in each case, such as text type 1 into a TMX
                        ' file of type 3.
                        Select Case fnPtr(fnNb, 3)
                            Case 1 '      ' mark as TMX 
                                If fnPtr(9, 3) = 3 Then thisEntry = makeTMXtuFromWFC(thisEntry, True, k)

                            Case 2 '    ' mark as TBX 
                                If fnPtr(9, 3) = 4 Then thisEntry = makeTBXentry(thisEntry, True, k)

                            Case 3   ' mark as TMX 
                                If fnPtr(9, 3) = 1 Then thisEntry = splitTMXGetColsAndWfcTxt(thisEntry, k)

                            Case 4 '    ' mark as TBX 
                                If fnPtr(9, 3) = 2 Then thisEntry = splitTBXGetColsAndWfcTxt(thisEntry, k)

                        End Select
                        If k > 0 Then
                            ' The first appended line gets a line end in front of it, so that it
                            ' does not run into the last existing line.
                            If processedLineCnt = 0 Then thisEntry = theEOL & thisEntry ' insert a line feed  before the first line appended
                            strBuild1.Append(thisEntry & theEOL)
                            needToWrite9 = True
                            processedLineCnt += 1
                        End If

                    Case 12 ' Export tmx files with or without tags
                        ' Glossaries and TBX keep their terms in fields 0 and 1.
                        If fnPtr(fnNb, 6) Then tuFields(4) = tuFields(0) : tuFields(6) = tuFields(1)
                        If exportRemoveTags And fnPtr(fnNb, 5) > 0 Then
                            convertXml2Text(tuFields(4), True)
                            convertXml2Text(tuFields(6), True)
                        End If
                        ' With neither source nor target chosen, the whole line is exported as
                        ' read.
                        If exportSource And Not exportTarget Then thisEntry = tuFields(4)
                        If Not exportSource And exportTarget Then thisEntry = tuFields(6)
                        If exportSource And exportTarget Then
                            If exportCSV Then
                                csvConvert(tuFields(4))
                                csvConvert(tuFields(6))
                                thisEntry = tuFields(4) & "," & tuFields(6)
                            Else
                                thisEntry = tuFields(4) & vbTab & tuFields(6)
                            End If
                        End If
                        strBuild1.Append(thisEntry & theEOL)
                        needToWrite9 = True
                        processedLineCnt += 1

                    Case 13  'Find/Replace text
                        ' Without a selection (singleBlockPtr under 4 characters), replacement
                        ' runs on status 1 lines. With a selection, it runs on status 3 lines.
                        If Len(singleBlockPtr) < 4 And thisTUStatus = 1 Then k = 1 Else k = 0
                        If Len(singleBlockPtr) > 3 And thisTUStatus = 3 Then k = 1
                        If k = 1 Then
                            Dim s1 As Boolean = False
                            Dim s2, s3 As String
                            s2 = ""
                            s3 = ""
                            doReplacement(s1, s2, s3)

                            If Not vbBusy Then processFailedOrCancelled = True : Exit Do
                        End If
                        ' A line end is added when no CR sits in the last three characters. "abc
                        ' def" (length 7, no CR) gets one, because 0 < 4. "abc" followed by CRLF
                        ' (length 5, CR at 4) does not, because 4 < 2 is false.
                        If InStrRev(thisEntry, vbCr) < thisEntry.Length - 3 Then thisEntry = thisEntry & vbCrLf
                        strBuild1.Append(thisEntry)
                        fnPtr(fnNb, 7) += 1 ' lines kept
                        needToWrite9 = True

                    Case 14
                        segmentSignature()
                        strBuild1.Append(strBuild3.ToString)
                        ' Past 1,700,000 characters the job stops and records the current block in
                        ' redStart, where the next run starts.
                        If strBuild1.Length > 1700000 Then
                            redStart(fnNb) = flObject(fnNb).bBlockPointer
                            Exit Do
                        End If

                End Select
            Else
                ' Find/replace must rewrite the whole file, so lines that were skipped or not
                ' eligible are still copied with a line end.
                Select Case theJob
                    Case 13
                        If thisTUStatus > 0 Then ' line is OK replacement conditions are met 
                            If InStrRev(thisEntry, vbCr) < thisEntry.Length - 3 Then thisEntry = thisEntry & vbCrLf
                            strBuild1.Append(thisEntry)
                            needToWrite9 = True
                        End If
                End Select
            End If

            ' A line end within the last 4 characters of the block ends the block.
            If m > dataBlock.Length - 4 Then m = 0

            ' For long lines, the cursor is moved past whitespace after the line end and set two
            ' characters before it. For short gaps it is set just after the end.
            If m > fnPtr(fnNb, 9) + 1 And fnPtr(fnNb, 9) > 0 Then
                If m - fnPtr(fnNb, 9) > 8 Then
                    moveCursorOverWhiteSpaces(m, 1)
                    fnPtr(fnNb, 9) = m - 2
                Else
                    fnPtr(fnNb, 9) = m + 1
                End If
            Else
                'goto a new line in the datablock
                If m > 0 And fnPtr(fnNb, 9) < dataBlock.Length - 10 Then  'Line OK or comment not yet finished)
                    ' The cursor moves past a two-character line end, provided more than 10
                    ' characters of the block remain. Otherwise m = 0 loads the next block.
                    If fnPtr(fnNb, 9) > 0 Then fnPtr(fnNb, 9) = fnPtr(fnNb, 9) + 2
                Else
                    m = 0
                End If 'Line is wrong

                ' Stops once block pointer plus cursor reaches the last 10 characters of the file.
                If l > 0 And (flObject(fnNb).bBlockPointer + fnPtr(fnNb, 9)) > (flObject(fnNb).bFileLenChars - 10) Then Exit Do 'End of quickCheck for large files
            End If
            If processFailedOrCancelled Then Exit Do
        Loop

        ' The kept and examined counts are copied into slots 5 and 10, so the saved variables
        ' restored later carry this run's totals.
        fnPtr(5, 7) = fnPtr(fnNb, 7)
        fnPtr(5, 8) = fnPtr(fnNb, 8)
        fnPtr(10, 7) = fnPtr(fnNb, 7)
        fnPtr(10, 8) = fnPtr(fnNb, 8)
        If busFormShown Then busForm.Close() : busFormShown = False
        modelessFormRunning = 0

        ' Signature, whitespace and extraction jobs leave their results in the builders and write
        ' no file. On cancel those builders are emptied.
        If theJob = 7 OrElse theJob = 6 OrElse theJob = 14 Then

            suspendDisplay = False
            isGridKeyDown = False
            isGridBusy = False
            vbBusy = False
            blockEvents = False
            theJob = 0
            ToolStripStatusLabel1.Text = ""
            ToolStripStatusLabel1.Refresh()

            If processFailedOrCancelled Then
                linesInsingleBlock = 0
                strBuild0.Length = 0
                strBuild1.Length = 0
            End If

        Else

            ToolStripStatusLabel1.Text = "Done 100%"
            If writeBuilder Then
                ' The source is closed before the temp file replaces it: either when the whole
                ' file was processed or for find/replace.
                If singleBlock.Length < 10 OrElse theJob = 13 Then closeBinaryFile()
                k = fnNb : fnNb = 9
                makeFooterAndAddToStrBuild1()
                If needToWrite9 Then writeBinaryText(totalLinesProcessed, dataBlock, True)
                closeBinaryFile()
                fnNb = k
            End If
            ' After a cancelled find/replace, nothing is renamed and the line and replacement
            ' counts are zeroed.
            If writeBuilder AndAlso (singleBlock.Length < 10 OrElse theJob = 13) Then
                If processFailedOrCancelled And theJob = 13 Then ' Delete temp file if not needed

                    fileExists(fileName(9, 0), True)
                    processedLineCnt = 0
                    replacementsMade = 0
                    s = fileName(fnNb, 0)
                    fileName(fnNb, 0) = makeFileName(s)
                End If
                If processFailedOrCancelled = False And InStr(1, fileName(9, 4), ".tmp", vbTextCompare) > 0 Then ' Rename files after processing is completed

                    ' The original is renamed to a ".bak" name taken from the temp name, compared
                    ' case-insensitively. "data.tmp" gives "data.bak", and a name without ".tmp"
                    ' gets ".bak" added. Only after that does the temp file take the original
                    ' name, so the old content survives under the backup name.
                    s = Replace(fileName(9, 0), ".tmp", ".bak", , , vbTextCompare) '  remove negation ".tmp" from the bak file in any case as it will be processed soon
                    If InStr(1, s, ".bak", vbTextCompare) = 0 Then s = s & ".bak"
                    fileExists(s, True)
                    Rename(fileName(fnNb, 0), s)
                    fileExists(fileName(fnNb, 0), True)
                    Rename(fileName(9, 0), fileName(fnNb, 0))
                    s = fileName(fnNb, 0)
                    fileName(fnNb, 0) = makeFileName(s)
                End If
                openBinaryFile(False)
            End If
            diff = 0
            k = -1
            ' k = -2 marks an output path that is already open in some tab. A conversion then
            ' offers no new tab.
            For i = 0 To nbrTabs
                If (InStr(1, fileName(i, 0), fileName(9, 0), vbTextCompare) = 1) Then k = -2
            Next

            s = Format(processedLineCnt, "###,##0")
            If theJob = 13 Then
                If processFailedOrCancelled Then s = "The operation was cancelled.~~No replacements were made." Else s = s & " lines were examined.~~Replacements occurred in " & Format(replacementsMade, "###,##0") & " lines."

                WfMessageBox(s, MsgBoxStyle.OkOnly, jobDescription & ": done")
                k = -1
            End If

            ' Appending reports the destination as a URL or as name plus folder. For XML it also
            ' reports language-code and content failures.
            If theJob = 11 Then
                If InStr(fileName(9, 0), "://") > 0 Then
                    fileName(10, 0) = fileName(9, 0)
                Else
                    fileName(10, 0) = fileName(9, 3) & fileName(9, 4) & ".~~Folder:~" & fileName(9, 2)
                End If
                s = s & " lines were added from~~" & fileName(fnNb, 3) & fileName(fnNb, 4) & "~~to~~" & fileName(10, 0)
                fileName(10, 0) = ""
                If fnPtr(fnNb, 5) Then s = s & "~~" & tuLngError & " lines failed to import, probably for language code mismatch;~" & tuMalFormed & " lines failed to import for faulty content."
                WfMessageBox(s, MsgBoxStyle.OkOnly, jobDescription & ": done")
                k = -1
            End If
            If theJob = 12 Then

                s = s & " lines were exported to~~" & fileName(9, 3) & fileName(9, 4) & ".~~Folder:~" & fileName(9, 2)
                WfMessageBox(s, MsgBoxStyle.OkOnly, jobDescription & ": done")
                k = -1
            End If
            ' For copy and conversion, k takes the dialog result. MsgBoxResult Yes is 6 and OK is
            ' 1; either one opens the output below.
            If theJob = 5 OrElse theJob = 9 Then
                jobDescription &= ": done"

                If theJob = 5 Then
                    s = s & " lines were copied to the clipboard."

                    If nbrTabs < 5 Then
                        s = s & "~~Do you want to open it in a new tab?"
                        k = WfMessageBox(s, MsgBoxStyle.YesNo, jobDescription)
                    Else
                        k = WfMessageBox(s, MsgBoxStyle.OkOnly, jobDescription)
                    End If
                Else
                    s = s & " lines were converted from~~" & fileName(fnNb, 3) & fileName(fnNb, 4)
                    s = s & "~~to:~~" & fileName(9, 3) & fileName(9, 4) & ".~~Folder:~" & fileName(fnNb, 2)

                    If nbrTabs < 5 AndAlso k = -1 Then
                        s = s & "~~Do you want to open it in a new tab?"
                        k = WfMessageBox(s, MsgBoxStyle.YesNo, jobDescription)
                    Else
                        ' Already open in a tab, or no tab free: OK opens nothing.
                        WfMessageBox(s, MsgBoxStyle.OkOnly, jobDescription)
                        k = -1
                    End If
                End If

                ' With more than four tabs, no new tab is opened whatever was answered.
                If nbrTabs > 4 Then k = -1
            End If
            ' When doReplaceIdx is 3, the same find/replace, regex or plain as set by
            ' replaceRegex, is applied to the stored source language string. When it is 5, it is
            ' applied to the target language string.
            If theJob = 13 Then
                If doReplaceIdx(fnNb) = 3 Then
                    If replaceRegex(fnNb) Then
                        flObject(fnNb).bSourceLang = Regex.Replace(flObject(fnNb).bSourceLang, FR_FindText(fnNb), FR_ReplaceText(fnNb))
                    Else
                        flObject(fnNb).bSourceLang = Replace(flObject(fnNb).bSourceLang, FR_FindText(fnNb), FR_ReplaceText(fnNb))
                    End If
                End If
                If doReplaceIdx(fnNb) = 5 Then
                    If replaceRegex(fnNb) Then
                        flObject(fnNb).bTargetLang = Regex.Replace(flObject(fnNb).bTargetLang, FR_FindText(fnNb), FR_ReplaceText(fnNb))
                    Else
                        flObject(fnNb).bTargetLang = Replace(flObject(fnNb).bTargetLang, FR_FindText(fnNb), FR_ReplaceText(fnNb))
                    End If
                End If
            End If

            ' The new tab takes index nbrTabs. Its 22 column values are cleared and the six name
            ' fields are copied from slot 9 before OpenAnyFile loads it.
            If (k = 6 OrElse k = 1) AndAlso Not processFailedOrCancelled Then
                closeBinaryFile()
                fnNb = nbrTabs
                nbrTabs += 1
                For j = 0 To 21
                    xCol(fnNb, j) = 0
                Next

                For arraySymbolsIdx = 0 To 5
                    fileName(fnNb, arraySymbolsIdx) = fileName(9, arraySymbolsIdx)
                Next
                closeBinaryFile()
                countReorganizeTabs()
                OpenAnyFile()
            ElseIf theJob = 9 AndAlso fnNb < 6 Then
                ' The converted file stays in its tab, shown where the user left it.
                popFileVariables(5, False)
            End If
            readBuilder = False
            writeBuilder = False
            anonymizeFile = False
            reverseFile = False
            reorganizeRemoveTags = False
            ' For plain-text display, reorganize and remove that were not cancelled, the header
            ' line counts are refreshed from the totals.
            If fnPtr(fnNb, 5) = 0 AndAlso InStr(" 1 3 4 ", " " & theJob & " ") > 0 AndAlso processFailedOrCancelled = False Then
                fnPtr(5, 7) = fnPtr(fnNb, 7) ' Update header information about # of lines
                fnPtr(5, 8) = fnPtr(fnNb, 8)
                updateTxtHeader()
            End If

            For arraySymbolsIdx = 0 To 5
                dataBlockCache(arraySymbolsIdx) = ""
            Next
            If fnPtr(fnNb, 3) <> 5 Then dataBlock = ""
            If theJob = 4 Then
                s = processedLineCnt & " lines were deleted.~~" & fnPtr(fnNb, 7) & " lines remaining."
                WfMessageBox(s, MsgBoxStyle.OkOnly, "PlusTools")
            End If

            ' Jobs not listed restore the saved variables and redraw the editor page.
            If InStr(" 4 5 9 11 13 14 15 ", " " & theJob & " ") = 0 Then
                If fnNb < 6 Then popFileVariables(5, False)
                allowGoToLastLine = False
                displayEditorPage(True, False)
            End If
        End If
' Common exit for completed, cancelled and rejected jobs alike. It clears the busy and event flags
' and sets theJob to 0, so the next call starts clean.
bye:
        suspendDisplay = False
        isGridKeyDown = False
        vbBusy = False
        blockEvents = False
        isGridBusy = False
        ToolStripStatusLabel1.Text = jobDescription & ": done"
        theJob = 0
        vbBusy = False

    End Sub
#End Region

#End Region

End Class
