Imports System.Text
Imports System.IO

Partial Public Module FileEditorTools


#Region "Utilities"


    ''' <summary>
    ''' Reads one block of the current file (fnNb) into dataBlock, either locally or from the server
    ''' when the file name holds "//". startingAt is in characters. It can be moved forward to a
    ''' character boundary, or back near the end of a remote file.
    ''' </summary>
    Public Sub readBinaryText(ByRef startingAt As Long, Optional noCache As Boolean = False) '7/2013 ; latest: 2018

        Dim fwdSum As Long, localStart As Long
        Dim tStr As String = "", filePos As Long = 11, locBlockInc As Integer = 0, initialFileBlockSize As Integer, chunkSize As Integer = 26
        Dim chbLineBreak As Integer
        Dim wantedAt As Long = -1

        ' set first time because getFromCache might switch to the specific cache block
        If fnPtr(fnNb, 3) = 5 Then
            fileBlockSize = 20000000 'guess
            ' For type 5, a block that already holds "<trans-unit" from position 10 is reused
            ' without reading.
            If InStr(10, dataBlock, "<trans-unit") > 0 Then Exit Sub
        End If
        initialFileBlockSize = fileBlockSize

        filePos = 0 '2022-07-27
        ' Block sizes under 32000 are replaced by 10001 for remote files and 180000 for local
        ' ones, or 20000000 for type 5.
        If initialFileBlockSize < 32000 Then
            If InStr(fileName(fnNb, 0), "//") > 0 Then
                initialFileBlockSize = 10001
            Else
                initialFileBlockSize = 180000
            End If
            If fnPtr(fnNb, 3) = 5 Then initialFileBlockSize = 20000000
        End If

        If Len(theEOL) < 1 Then theEOL = vbCrLf

        ' Status 0 or below -1 stops the read. Status -1 still passes.
        If flObject(fnNb).bStatus = 0 Or flObject(fnNb).bStatus < -1 Then Exit Sub
        If startingAt < 0 Then startingAt = 0

        isLastBlock = False
        ' With a filter applied, the block comes from singleBlock and nothing is read. isLastBlock
        ' is set only when the block is replaced.
        If FilterIsApplied(fnNb) = 1 Then
            If Not dataBlock.Length = singleBlock.Length Then
                dataBlock = singleBlock
                flObject(fnNb).bFileLenChars = dataBlock.Length
                isLastBlock = True
            End If
            Exit Sub
        End If

        If readBuilder Then 'readBuilder is set to true in troubles.txt  ' turns out that stringBuilder is slower overall, so reserve for larger XLIFF files
            strBuild0 = Nothing
            strBuild0 = New StringBuilder("")
        End If

        If InStr(fileName(fnNb, 0), "//") > 0 Then
            mtChannel = getFileNumberToDisk() 'modified 1.8.12 ; special in case no connection + waiting
            If flObject(mtChannel).bHttpClient Is Nothing Or flObject(mtChannel).bStatus < -1 Then
                dataBlock = ""
                Exit Sub
            End If
            If fnPtr(fnNb, 3) = 7 Then ' parent scFile is from RTF/DocX
                chunkSize = 77
            Else
                chunkSize = 26
            End If

            chbLineBreak = 0

            ' Within the last 1000 characters of a remote file, the read restarts a block less 1000
            ' characters before the end, so the block reaches it. For example, length 100000, block
            ' 10001 and startingAt 99500 give 90999.
            If startingAt > flObject(fnNb).bFileLenChars - 1000 Then wantedAt = startingAt : startingAt = flObject(fnNb).bFileLenChars - fileBlockSize + 1000 : chbLineBreak = 1

            locBlockInc = 0
            Do

                If startingAt < 0 Then startingAt = 0
                If Not noCache Then '.bnoCache doesn't seem to be set for remote data and is permanently off !!
                    If checkCache() Then Exit Sub
                End If

                ' The request text is "fileBlockSize,startingAt", e.g. "10001,5000".
                tStr = (fileBlockSize & "," & startingAt)
                dataBlock = postCommandWFR(chunkSize, tStr)

                If startingAt > flObject(fnNb).bFileLenChars - 15000 Then If countLinesIn(dataBlock, 11) < 1 Then dataBlock = StrDup(22, "c") ' to get WFS to give 11 lines back in the last block ("Read" in s0), causes __dbr-8__ section signalling no need to proceed

                ' A remote block with no line end, past offset 500, is retried 8000 characters
                ' earlier. There are at most five requests, and the cache is checked before each
                ' one. Files under 10000 characters give up at once.
                If InStr(dataBlock, vbLf) + InStr(dataBlock, vbCr) = 0 And startingAt > 500 Then 'no EOL, try smaller block size
                    If dataBlock.Length < 10 And InStr(1, dataBlock, "Not connected", 1) > 0 Then 'choice to disconnect
                        If Not WfMessageBox("WFS replied 'not connected'", MsgBoxStyle.OkCancel, "debugging") = 1 Then
                            mtChannel = getFileNumberToDisk()
                            flObject(mtChannel).bHttpClient = Nothing
                        End If
                        Exit Do
                    End If

                    If dataBlock.Length < 10 Then If InStr(1, dataBlock, "000", 1) > 0 Then Exit Do 'get the error message

                    If flObject(fnNb).bFileLenChars < 10000 Then Exit Do

                    startingAt = startingAt - 8000
                    locBlockInc = locBlockInc + 1
                    If locBlockInc > 4 Then Exit Do
                Else
                    If readBuilder Then strBuild0 = New StringBuilder(dataBlock)
                    Exit Do
                End If
            Loop 'locBlockInc


        Else 'read from disk
            If flObject(fnNb).bRead Is Nothing Then Exit Sub
            fwdSum = 0
            Try
                fwdSum = flObject(fnNb).bStream.Length
            Catch ex As Exception
                If alertException("readBinaryText", ex.ToString) = 2 Then flObject(fnNb).bStatus = 0
                If FilterIsApplied(fnNb) < 1 Then
                    dataBlock = ""
                End If
                Exit Sub
            End Try

            ' Marks the last block when the read would reach within 2 characters of the file end.
            If startingAt + initialFileBlockSize > flObject(fnNb).bFileLenChars - 2 Then
                isLastBlock = True
                If initialFileBlockSize < 1 Then initialFileBlockSize = 1000
            End If

            ' An even bUnicode means two bytes per character, so the block size is doubled into
            ' bytes. startingAt 500 seeks to byte 1002 past a 2-byte BOM, or to byte 1000 without
            ' one.
            If flObject(fnNb).bUnicode Mod 2 = 0 Then 'modulo division by 2
                initialFileBlockSize = initialFileBlockSize * 2
                filePos = startingAt + flObject(fnNb).bBomSize \ 2
                flObject(fnNb).bRead.BaseStream.Seek(filePos * 2, SeekOrigin.Begin)
            Else
                If Not flObject(fnNb).bUnicode = 3 Then 'UTF-8 read by byte in next line
                    flObject(fnNb).bRead.BaseStream.Seek(startingAt, SeekOrigin.Begin) ' single-byte text: the block starts at startingAt
                End If
            End If
            If flObject(fnNb).bUnicode = 3 Then ' could be for the whole bunch below ... when tidied up
                filePos = startingAt + flObject(fnNb).bBomSize
                flObject(fnNb).bRead.BaseStream.Seek(filePos, SeekOrigin.Begin)
                ' This resync applies only when theJob is non-zero and not 6, and fileBlockSize is
                ' under 1,000,000.
                If theJob <> 0 And Not theJob = 6 And fileBlockSize < 1000000 Then
                    dataBlock = Encoding.Default.GetString(flObject(fnNb).bRead.ReadBytes(128)) 'read greek test file, but outside of xliff
                    If dataBlock.Length < 2 Then dataBlock = "" : Exit Sub
                    locBlockInc = 1
                    ' Skips leading bytes above 127 so decoding does not start inside a multibyte
                    ' UTF-8 sequence. Each skipped byte moves both filePos and startingAt on by
                    ' one.
                    Do While Asc(Mid(dataBlock, locBlockInc, 1)) > 127 And locBlockInc < dataBlock.Length - 1
                        locBlockInc = locBlockInc + 1
                        filePos = filePos + 1 : startingAt = startingAt + 1
                    Loop
                    If locBlockInc > 1024 Then '1024 bytes of utf-8 characters accepted as valid
                        flObject(fnNb).bRead.BaseStream.Seek(startingAt, SeekOrigin.Begin) 'start as if it were a sequential file
                        dataBlock = Encoding.Default.GetString(flObject(fnNb).bRead.ReadBytes(32000))
                        locBlockInc = 1
                        Do While Asc(Mid(dataBlock, locBlockInc, 1)) > 127 And locBlockInc < dataBlock.Length - 1
                            locBlockInc = locBlockInc + 1
                            filePos = filePos + 1 : startingAt = startingAt + 1
                        Loop
                    End If
                    If locBlockInc > 1 Then flObject(fnNb).bRead.BaseStream.Seek(filePos, SeekOrigin.Begin)
                End If
            End If

            If Not noCache Then If checkCache() Then Exit Sub

            If readBuilder Then
                If flObject(fnNb).bUnicode Mod 2 = 0 Then
                    strBuild0 = New StringBuilder(utf16Encoding().GetString(flObject(fnNb).bRead.ReadBytes(initialFileBlockSize)))

                Else
                    strBuild0 = New StringBuilder(Encoding.Default.GetString(flObject(fnNb).bRead.ReadBytes(initialFileBlockSize)))
                End If
                If flObject(fnNb).bUnicode = 3 Then ' could be for the whole bunch below ... when tidied up
                    flObject(fnNb).bRead.BaseStream.Seek(filePos, SeekOrigin.Begin)
                    strBuild0 = New StringBuilder(Encoding.UTF8.GetString(flObject(fnNb).bRead.ReadBytes(initialFileBlockSize)))
                End If
                dataBlock = strBuild0.ToString
            Else
                If flObject(fnNb).bUnicode Mod 2 = 0 Then
                    dataBlock = utf16Encoding().GetString(flObject(fnNb).bRead.ReadBytes(initialFileBlockSize))
                Else
                    If Not flObject(fnNb).bUnicode = 3 Then
                        dataBlock = Encoding.Default.GetString(flObject(fnNb).bRead.ReadBytes(initialFileBlockSize))
                    Else
                        flObject(fnNb).bRead.BaseStream.Seek(filePos, SeekOrigin.Begin)
                        dataBlock = Encoding.UTF8.GetString(flObject(fnNb).bRead.ReadBytes(initialFileBlockSize))
                    End If
                End If
            End If

            ' Trims the block to its last endEntryTag, or to its last line end, so the next block
            ' starts on a boundary.
            If dataBlock.Length > 10 And Not fnPtr(fnNb, 3) = 5 Then
                localStart = dataBlock.Length
                chbLineBreak = 0
                If fnPtr(fnNb, 5) <> 0 Then
                    localStart = InStrRev(dataBlock, endEntryTag)
                    If localStart > 0 Then localStart = localStart + endEntryTag.Length Else localStart = dataBlock.Length
                Else
                    localStart = InStrRev(dataBlock, vbLf) ' if it's a block small enough, the last char of the block is an EOL
                    chbLineBreak = InStrRev(dataBlock, vbCr)
                    ' A CR directly before the last LF keeps the cut after the LF. A lone CR
                    ' earlier than the last LF moves the cut back to that CR.
                    If Not chbLineBreak = localStart - 1 Then
                        If chbLineBreak > 0 And chbLineBreak < localStart Then localStart = chbLineBreak
                    End If
                End If
                ' If the cut would drop more than half the block, the whole block is kept. For
                ' example, a 180000-character block whose last LF is at 60000 stays whole.
                If localStart < dataBlock.Length / 2 Then localStart = 0 ' there's a problem and the whole block would be only a line, never the norm in these files
                ' A tail of more than 32000 characters after the cut also keeps the whole block.
                If dataBlock.Length - localStart > 32000 Then localStart = 0 ' there's a problem and the whole block would be only a line
                If localStart > 1 And localStart < dataBlock.Length - 1 Then
                    dataBlock = Mid(dataBlock, 1, localStart)
                    ' Keeps the builder the same length as the trimmed block.
                    If readBuilder Then strBuild0.Length = localStart
                End If
            End If


        End If


        If InStr(fileName(fnNb, 0), "://") > 0 And dataBlock.Length > 8 Then 'remote text
            chbLineBreak = InStrRev(dataBlock, vbCr)
            If dataBlock.Length > 10 And chbLineBreak > dataBlock.Length - 20 And chbLineBreak > 0 Then
                ' The remote reply ends with a CR and then a number in its last 20 characters. The
                ' block is cut at that CR and a CRLF is appended. For example, with the CR at
                ' position 101 and a trailing 5100, bBlockPointer = 5100 - 100 = 5000. In UTF-8,
                ' four two-byte characters lower it to 4996.
                fwdSum = safeVal(Mid(dataBlock, chbLineBreak + 1))
                dataBlock = Mid(dataBlock, 1, chbLineBreak - 1) & vbCrLf
                If flObject(fnNb).bUnicode = 3 Then fwdSum = fwdSum - (Encoding.UTF8.GetBytes(dataBlock).Length - dataBlock.Length)
                flObject(fnNb).bBlockPointer = fwdSum - (chbLineBreak - 1)
                ' A read moved back from near the end still shows the page from the line at the place asked for (a found entry).
                If wantedAt > flObject(fnNb).bBlockPointer Then
                    fwdSum = Math.Min(wantedAt - flObject(fnNb).bBlockPointer, Encoding.UTF8.GetByteCount(dataBlock))
                    If flObject(fnNb).bUnicode = 3 Then fwdSum = Encoding.UTF8.GetCharCount(Encoding.UTF8.GetBytes(dataBlock), 0, CInt(fwdSum))
                    fnPtr(fnNb, 2) = InStr(CInt(Math.Max(fwdSum, 1)), dataBlock, vbLf) + 1
                End If
            End If
        End If
        ' Only file numbers 0 to 7, and blocks over 1000 characters, are cached, a remote block
        ' once it is cut at its position number and placed.
        If Not noCache And dataBlock.Length > 1000 And fnNb < 8 Then recordCache() 'cached and ready for next request

        If fnPtr(fnNb, 3) = 5 Then 'xliff
            If Not singleBlock.Length = dataBlock.Length Then singleBlock = dataBlock
            ' True when the block holds any of these tag marker characters.
            dataBlockHasDifferentTags = InStr(dataBlock, "⮜") + InStr(dataBlock, "〈") + InStr(dataBlock, "〈") > 0
            Exit Sub
        End If

    End Sub

    Public Sub SimpleQuotesDashesApostrophes(ByRef strT As String)
        Dim ii As Integer, jj As Integer, ll As Integer, mm As Integer
        ' Turns non-breaking spaces into spaces, then removes the space after Chr(171) and before
        ' Chr(187).
        If InStr(strT, Chr(160)) > 0 Then 'nbspace
            strT = Replace(strT, Chr(160), " ")
            If InStr(strT, Chr(171) & " ") > 0 Then strT = Replace(strT, Chr(171) & " ", Chr(171))
            If InStr(strT, " " & Chr(187)) > 0 Then strT = Replace(strT, " " & Chr(187), Chr(187))
        End If
        ' Chr(145)...Chr(146) pairs on one line become straight double quotes. Any Chr(146) left
        ' over becomes an apostrophe. Both loops stop after 1000 rounds.
        If InStr(strT, Chr(146)) > 0 Then 'Werden “Status-Icons” und “Skins” verwendet
            ii = InStr(strT, Chr(145))
            mm = 0
            Do While ii > 0
                jj = InStr(ii, strT, Chr(146))
                ll = InStr(ii, strT, vbCr)
                If jj < 1 Then Exit Do
                ' With no CR after the opening quote, the pair counts as being on the same line.
                If ll = 0 Then ll = jj + 1
                If jj > ii And ll > jj Then
                    Mid(strT, ii, 1) = """"
                    Mid(strT, jj, 1) = """"
                    ii = jj + 1
                Else
                    ii = jj + 1
                End If
                ii = InStr(jj, strT, Chr(145))
                mm = mm + 1
                If mm > 999 Then Exit Do
            Loop
            mm = 0
            Do While InStr(strT, Chr(146)) > 0
                Mid(strT, InStr(strT, Chr(146))) = "'"
                mm = mm + 1
                If mm > 999 Then Exit Do
            Loop
        End If
        ' A single hit is enough, because listReplaceChars replaces every character of
        ' listOfQuotes.
        For Each cc As Char In strT
            If listOfQuotes.IndexOf(cc) > -1 Then
                listReplaceChars(strT, listOfQuotes, Chr(34))
                Exit For
            End If
        Next cc

        If InStr(strT, Chr(150)) + InStr(strT, Chr(151)) > 0 Then 'ndash and mdash
            listReplaceChars(strT, Chr(150) & Chr(151), "-")
        End If
        If InStr(strT, Chr(146)) + InStr(strT, "`") > 0 Then
            listReplaceChars(strT, Chr(146) & "`", "'")
        End If
    End Sub


    ''' <summary>
    ''' Replaces each character of allNeedles, one occurrence at a time, with at most 1000
    ''' replacements per needle. Only the first character of repChar is written. Returns True if
    ''' anything was replaced.
    ''' </summary>
    Public Function listReplaceChars(ByRef hayStack As String, allNeedles As String, repChar As String) As Boolean 'used in inlines
        Dim stc As Boolean = False, ii As Integer, jj As Integer, kk As Integer

        kk = Len(allNeedles)
        For jj = 1 To kk
            ii = 0
            Do While InStr(hayStack, Mid(allNeedles, jj, 1)) > 0
                Mid(hayStack, InStr(hayStack, Mid(allNeedles, jj, 1)), 1) = repChar
                ii = ii + 1
                If ii > 999 Then Exit Do
            Loop
            If ii > 0 Then stc = True
        Next jj
        ' A repChar of Chr(0) means delete: the placeholders are then removed.
        If repChar = Chr(0) And stc Then hayStack = Replace(hayStack, Chr(0), "")
        Return stc
    End Function
    ''' <summary>
    ''' Puts spaces around &amp;tA;, &amp;tB; and so on, up to 50 codes. It stops at the first code
    ''' that is absent, so &amp;tC; is left as it is when &amp;tB; is missing.
    ''' </summary>
    Public Sub separateTags(ByRef strT As String)
        Dim ii As Integer = 1
        Do
            If InStr(strT, "&t" & Chr(64 + ii) & ";") > 0 Then
                strT = Replace(strT, "&t" & Chr(64 + ii) & ";", " &t" & Chr(64 + ii) & "; ")
            Else
                Exit Do
            End If
            ii = ii + 1
        Loop While ii <= 50
        If InStr(strT, "  ") > 0 Then StripMultipleSpaces(strT)
        strT = strT.Trim
    End Sub
    Public Sub separatePtxTags(ByRef strT As String)     '  Physical tags disappeared from text display on October 20, 2002
        If InStr(strT, lessThan) > 0 Then
            strT = Replace(strT, lessThan, " " & lessThan)
            strT = Replace(strT, moreThan, moreThan & " ")
        End If
        If InStr(strT, "  ") > 0 Then
            strT = Replace(strT, "  ", " ").Trim
        Else
            strT = strT.Trim
        End If
    End Sub
    ''' <summary>
    ''' Keeps three slots: the file start (pointer 0), the file end (within one fileBlockSize of the
    ''' end), and one middle block. Each data slot is followed by a key made of the pointer and the
    ''' file number. Every middle block overwrites the previous one.
    ''' </summary>
    ''' <summary>
    ''' The encoding of a two-byte file (even bUnicode): big-endian for -2, else little-endian.
    ''' </summary>
    Public Function utf16Encoding() As Encoding
        If flObject(fnNb).bUnicode = -2 Then Return Encoding.BigEndianUnicode
        Return Encoding.Unicode
    End Function

    Public Sub recordCache() '2023-03
        If fnNb > 7 Then Exit Sub
        If flObject(fnNb).bBlockPointer = 0 Then 'file beginning, vital
            dataBlockCache(0) = dataBlock
            dataBlockCache(1) = Str(flObject(fnNb).bBlockPointer) & Str(fnNb)
        ElseIf flObject(fnNb).bBlockPointer > flObject(fnNb).bFileLenChars - fileBlockSize Then  ' file end, vital
            dataBlockCache(2) = dataBlock
            dataBlockCache(3) = Str(flObject(fnNb).bBlockPointer) & Str(fnNb)
        Else
            dataBlockCache(4) = dataBlock
            dataBlockCache(5) = Str(flObject(fnNb).bBlockPointer) & Str(fnNb)
        End If
    End Sub
#End Region


#Region "Write a TU into WFServer"
    Public Sub writeTUsIntoWFS(theString As String) ' tested July 13, 2015 : passed for non-?ML formats, probably works in XML formats, tested with single line TUs only
        If strBuild1 Is Nothing Then strBuild1 = New StringBuilder("")
        ' Sends nothing unless theJob is 11 and the connection is usable. The builder is cleared
        ' either way.
        If flObject(mtChannel).bHttpClient Is Nothing Or flObject(mtChannel).bStatus < -1 Or Not theJob = 11 Then 'bad client connection
            strBuild1.Length = 0  'to not get the next round started with old remains
            Exit Sub
        End If
        Dim fwdSum As Integer, chunkSize As Integer = 10
        ' chunkSize is 52 when fnPtr(9, 3) is 7, otherwise 10.
        If theJob = 11 And If(writeBuilder, strBuild1.Length, Len(theString)) > 10 And fnPtr(9, 3) >= 6 Then ' only one unit with readwrite strings, send string now
            If fnPtr(9, 3) = 7 Then
                chunkSize = 52
            Else
                chunkSize = 10
            End If
        End If
        If writeBuilder Then
            theString = strBuild1.ToString
        End If
        strBuild1.Length = 0
        'roll theString into strBuild1, with cr's as in source
        ReplaceIfFound(theString, vbCrLf, vbBel, CompareMethod.Binary)
        theString = Replace(theString, vbLf, vbBel)
        ReplaceIfFound(theString, vbBel & vbBel, vbCr, CompareMethod.Binary)
        ReplaceIfFound(theString, vbBel, vbCr, CompareMethod.Binary)
        zh = Split(theString, vbCr)
        For fwdSum = 0 To zh.Length - 1
            ' Lines of 3 characters or fewer are dropped.
            If Len(zh(fwdSum)) > 3 Then 'avoid /n etc.
                strBuild1.Append(zh(fwdSum) & vbCr)
                ' Sends in batches of over 28000 characters, pausing 500 ms after each post.
                If strBuild1.Length > 28000 Then
                    postCommandWFR(chunkSize, strBuild1.ToString) ' write TUs on disk
                    waitMilliSeconds(500, False)
                    strBuild1.Length = 0
                End If
            End If
        Next fwdSum
        If strBuild1.Length > 10 Then
            postCommandWFR(chunkSize, strBuild1.ToString) ' write TUs on disk
            waitMilliSeconds(500, False)
            strBuild1.Length = 0
        End If
    End Sub


    Public Sub writeBinaryText(ByRef theOffset As Long, ByRef theString As String, Optional updateOffsetToEnd As Boolean = False) ' with XLF, offset is already at the end of file at this stage, with RESX, not.  This possibly changes the fact that the file length (.bFileLenChars) is already changed.In there. And noProblem It seems...
        Dim fwdSum As Long = 0, updateFileLen As Boolean = False
        If theString Is Nothing Then theString = ""
        ' A negative status sends the text to the server instead of the disk.
        If flObject(fnNb).bStatus < 0 Then ' write TUs into WFS
            writeTUsIntoWFS(theString)
            Exit Sub
        End If

        If theOffset < 0 Or flObject(fnNb).bStatus < 1 Then Exit Sub
        Try
            If flObject(fnNb).bWrite Is Nothing Then
                flObject(fnNb).bStatus = 0
                Exit Sub
            End If

            If writeBuilder Then
                fwdSum = strBuild1.Length
            Else
                fwdSum = theString.Length
            End If

            If theOffset + fwdSum > flObject(fnNb).bFileLenChars Then updateFileLen = True
            If flObject(fnNb).bUnicode Mod 2 = 0 Then
                If theOffset < 0 Then theOffset = 0 'need to be set to 0 because used to calculate position
                ' The byte position is (offset + BOM/2) * 2. For example, offset 100 with a 2-byte
                ' BOM gives byte 202.
                fwdSum = theOffset + CInt(flObject(fnNb).bBomSize / 2)
                fwdSum = fwdSum * 2
                flObject(fnNb).bWrite.BaseStream.Seek(fwdSum, SeekOrigin.Begin)
                If writeBuilder Then
                    If strBuild1 Is Nothing Then strBuild1 = New StringBuilder("")
                    flObject(fnNb).bWrite.Write(utf16Encoding().GetBytes(strBuild1.ToString))
                    If updateOffsetToEnd Then theOffset = theOffset + strBuild1.Length
                Else
                    If theString = Nothing Then theString = ""
                    If theString.Length < 1 Then Exit Sub
                    flObject(fnNb).bWrite.Write(utf16Encoding().GetBytes(theString))
                    If updateOffsetToEnd Then theOffset = theOffset + theString.Length
                End If

            Else
                If writeBuilder Then theString = strBuild1.ToString
                If theString = Nothing Then theString = ""
                If theString.Length < 1 Then Exit Sub
                If theOffset < 0 Then theOffset = 0
                UTF16toUTF8(theString)
                ' UTF16toUTF8 fills byteArray1. Here the offset and the advance are counted in
                ' bytes.
                fwdSum = theOffset + flObject(fnNb).bBomSize
                flObject(fnNb).bWrite.BaseStream.Seek(fwdSum, SeekOrigin.Begin)
                flObject(fnNb).bWrite.Write(byteArray1)
                If updateOffsetToEnd Then theOffset = theOffset + byteArray1.Length
            End If

            flObject(fnNb).bWrite.BaseStream.Flush()
            flObject(fnNb).bWrite.Flush()
        Catch ex As Exception
            alertException("writeBinaryText", ex.ToString)
            flObject(fnNb).bStatus = 0
        End Try
        If updateFileLen Then
            ' The length is refreshed from the stream and halved for two-byte encodings.
            flObject(fnNb).bFileLenChars = flObject(fnNb).bStream.Length
            If flObject(fnNb).bUnicode Mod 2 = 0 Then flObject(fnNb).bFileLenChars = flObject(fnNb).bFileLenChars / 2
        End If
    End Sub
#End Region


#Region "Close binary file"
    Public Sub closeBinaryFile()
        ' Remote files only disconnect, and only when status is -1.
        If InStr(fileName(fnNb, 0), "://") > 0 Then 'remote : never close a file in the cache
            mtChannel = getFileNumberToDisk()

            If Not flObject(mtChannel).bHttpClient Is Nothing Then If flObject(mtChannel).bStatus = -1 Then DisconnectWFR()

        Else 'local file, empty buffers
            ' Each close has its own Try, so one failure does not stop the others. The reader and
            ' writer are closed before the stream.
            Try
                If Not flObject(fnNb).bRead Is Nothing Then
                    flObject(fnNb).bRead.Close()
                    flObject(fnNb).bRead.Dispose()
                    flObject(fnNb).bRead = Nothing
                End If
            Catch ex As Exception
                If isDebugger Then alertException("closeBinaryFile", ex.ToString)
            End Try
            Try
                If Not flObject(fnNb).bWrite Is Nothing Then
                    flObject(fnNb).bWrite.Close()
                    flObject(fnNb).bWrite.Dispose()
                    flObject(fnNb).bWrite = Nothing
                End If
            Catch ex As Exception
                If isDebugger Then alertException("closeBinaryFile", ex.ToString)
            End Try
            Try
                If Not flObject(fnNb).bStream Is Nothing Then
                    flObject(fnNb).bStream.Close()
                    flObject(fnNb).bStream.Dispose()
                    flObject(fnNb).bStream = Nothing
                End If
            Catch ex As Exception
                If isDebugger Then alertException("closeBinaryFile", ex.ToString)
            End Try
            ' Status 0 makes later reads and writes exit at once.
            flObject(fnNb).bStatus = 0
        End If
    End Sub
#End Region

End Module
