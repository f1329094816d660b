Imports System.Text
Imports System.Text.RegularExpressions

' Block and page movement, editing in place, and the filter, redundancy, suspicious-TU and
' reorganize rules of the file engine. Offsets in the file are in the units readBinaryText uses:
' characters for UTF-16, bytes otherwise, without the BOM.
Public Module FileEngine

    ' File-wide globals kept by pushFileVariables for each save slot.
    Private Structure SavedGlobals
        Public isSet As Boolean
        Public startTag, endTag, eol As String
        Public srcIdx, trgIdx, headerSize, blockSize As Integer
        Public block, entry As String
        Public fields() As String
        Public lnPtr As Long
        Public delta As Integer
        Public lastBlock As Boolean
    End Structure
    Private saved(22) As SavedGlobals

    ''' <summary>Loads the TU of the selected row into thisEntry and tuFields; False when there is none.</summary>
    Public Function goGetOneTU() As Boolean
        Dim r As Integer = fnPtr(fnNb, 0)
        With Solnorix.MainGrid
            If .Rows.Count < 1 Or r < 0 Or r > .Rows.Count - 1 Then Return False
            If .Rows(r).Tag Is Nothing Then Return False
            thisEntry = .Rows(r).Tag.ToString
        End With
        lineStatusAndSplit(thisEntry, True)
        Return True
    End Function

    Public Sub RefreshLenOfFile()
        If flObject(fnNb).bStream Is Nothing Then Exit Sub
        flObject(fnNb).bFileLenChars = flObject(fnNb).bStream.Length
        If flObject(fnNb).bUnicode Mod 2 = 0 Then flObject(fnNb).bFileLenChars \= 2
    End Sub

    ' Copies the per-file state of one slot to another; stream handles and status stay with their slot.
    Friend Sub copySlot(ByVal fromSlot As Integer, ByVal toSlot As Integer, ByVal withHandles As Boolean)
        Dim i As Integer
        For i = 0 To 11 : fnPtr(toSlot, i) = fnPtr(fromSlot, i) : Next
        For i = 0 To 5 : fileName(toSlot, i) = fileName(fromSlot, i) : Next
        For i = 0 To 21
            xCol(toSlot, i) = xCol(fromSlot, i)
            nCol(toSlot, i) = nCol(fromSlot, i)
        Next
        For i = 0 To 3 : findFilter(toSlot, i) = findFilter(fromSlot, i) : Next
        If withHandles Then
            flObject(toSlot) = flObject(fromSlot)
        Else
            With flObject(toSlot)
                .bBlockPointer = flObject(fromSlot).bBlockPointer
                .bSourceLang = flObject(fromSlot).bSourceLang
                .bTargetLang = flObject(fromSlot).bTargetLang
                .bSrcLng = flObject(fromSlot).bSrcLng
                .bTrgLng = flObject(fromSlot).bTrgLng
            End With
        End If
        nbrColumns(toSlot) = nbrColumns(fromSlot)
        FilterIsApplied(toSlot) = FilterIsApplied(fromSlot)
        typeOfFilter(toSlot) = typeOfFilter(fromSlot)
        findText(toSlot) = findText(fromSlot)
        findConc(toSlot) = findConc(fromSlot)
        findCase(toSlot) = findCase(fromSlot)
        findWW(toSlot) = findWW(fromSlot)
        FR_FindText(toSlot) = FR_FindText(fromSlot)
        FR_ReplaceText(toSlot) = FR_ReplaceText(fromSlot)
        doReplaceIdx(toSlot) = doReplaceIdx(fromSlot)
        replaceRegex(toSlot) = replaceRegex(fromSlot)
        findConcExact(toSlot) = findConcExact(fromSlot)
        concordanceIndex(toSlot) = concordanceIndex(fromSlot)
        filterField(toSlot) = filterField(fromSlot) : filterOperator(toSlot) = filterOperator(fromSlot) : filterOperande(toSlot) = filterOperande(fromSlot)
    End Sub

    ''' <summary>Saves slot fnNb into toSlot, and the file-wide globals with it (withBlock: also the block).</summary>
    Public Sub pushFileVariables(ByVal toSlot As Integer, ByVal withBlock As Boolean)
        If toSlot = fnNb Then Exit Sub
        copySlot(fnNb, toSlot, False)
        ' The save slots 5 and 6 hold no file: a name there would count as a file in use (fileAlreadyUsed).
        If toSlot = 5 Or toSlot = 6 Then fileName(toSlot, 0) = ""
        flObject(toSlot).bFileLenChars = flObject(fnNb).bFileLenChars
        flObject(toSlot).bUnicode = flObject(fnNb).bUnicode
        flObject(toSlot).bBomSize = flObject(fnNb).bBomSize
        With saved(toSlot)
            .isSet = True
            .startTag = startEntryTag : .endTag = endEntryTag : .eol = theEOL
            .srcIdx = tuSourceIdx : .trgIdx = tuTargetIdx
            .headerSize = gridHeaderSize : .blockSize = fileBlockSize
            .block = Nothing
            If withBlock Then
                .block = dataBlock : .entry = thisEntry : .fields = CType(tuFields.Clone(), String())
                .lnPtr = thisLinePtr : .delta = utf8Delta : .lastBlock = isLastBlock
            End If
        End With
    End Sub

    ''' <summary>Undoes pushFileVariables into slot fnNb; fromSlot is left as it is, so it can be popped again.</summary>
    Public Sub popFileVariables(ByVal fromSlot As Integer, ByVal withBlock As Boolean)
        If fromSlot = fnNb Then Exit Sub
        Dim keptName As String = fileName(fnNb, 0)
        copySlot(fromSlot, fnNb, False)
        If fromSlot = 5 Or fromSlot = 6 Then fileName(fnNb, 0) = keptName
        With saved(fromSlot)
            If Not .isSet Then Exit Sub
            startEntryTag = .startTag : endEntryTag = .endTag : theEOL = .eol
            tuSourceIdx = .srcIdx : tuTargetIdx = .trgIdx
            gridHeaderSize = .headerSize : fileBlockSize = .blockSize
            If withBlock And .block IsNot Nothing Then
                dataBlock = .block : thisEntry = .entry : tuFields = CType(.fields.Clone(), String())
                thisLinePtr = .lnPtr : utf8Delta = .delta : isLastBlock = .lastBlock
            End If
        End With
    End Sub

    ''' <summary>Length in the file of a text read from it: bytes in UTF-8, else characters (UTF-16 units, single bytes).</summary>
    Public Function unitLength(ByVal theText As String) As Long
        If flObject(fnNb).bUnicode <> 3 Then Return theText.Length
        Return Encoding.UTF8.GetByteCount(theText)
    End Function

    ''' <summary>Writes an edited entry (thisEntry, was thisEntryBeforeEdit at thisPointerBeforeEdit) back.</summary>
    Public Sub afterEditEntry(ByVal fromCatEditor As Boolean)
        Dim oldText, newText As String, tail As String = ""
        Dim oldLen, newLen, tailLen, p As Long
        Dim tailBytes() As Byte
        Dim i As Integer
        Dim unitSize As Integer = If(flObject(fnNb).bUnicode Mod 2 = 0, 2, 1)

        ' A segment's entry was trimmed when it opened (enterCellEdit); the grid's copy keeps its line end.
        If fnPtr(fnNb, 3) = 5 Then trimWhiteSpaces(thisEntry, "")
        If thisEntry = thisEntryBeforeEdit Then Exit Sub
        If fnPtr(fnNb, 3) = 5 Then
            ' The document is all in dataBlock: it is changed there and saved from there.
            Solnorix.updateDataBlock(thisEntryBeforeEdit, thisEntry)
            singleBlock = dataBlock
            i = fnPtr(fnNb, 0)
            If i >= 0 And i < Solnorix.MainGrid.Rows.Count Then Solnorix.MainGrid.Rows(i).Tag = thisEntry
            catBlockIsDirty += 1
            Solnorix.saveBlockIfneeded(False)
            Exit Sub
        End If
        If InStr(fileName(fnNb, 0), "://") > 0 Or flObject(fnNb).bStatus < 0 Then
            updateInWFS(thisEntryBeforeEdit, thisEntry, True)
            If FilterIsApplied(fnNb) > 0 Then
                ' The filtered view is the server's result held here: the edited entry changes in it too.
                ReplaceIfFound(dataBlock, thisEntryBeforeEdit, thisEntry, CompareMethod.Binary)
                singleBlock = dataBlock
                writeStringIntoFile(makeFltFileName(fileName(fnNb, 0)), dataBlock)
            Else
                ' The server's file changed length: the page's end test reads it from its counters.
                getServerCounters(oldText)
            End If
            thisEntryBeforeEdit = thisEntry
            Exit Sub
        End If
        If flObject(fnNb).bStatus < 1 Then Exit Sub

        oldText = entryInFile(thisEntryBeforeEdit) : newText = entryInFile(thisEntry)
        ' writeBinaryText writes UTF-16 or UTF-8.
        oldLen = unitLength(oldText) : newLen = If(unitSize = 2, newText.Length, Encoding.UTF8.GetByteCount(newText))
        p = thisPointerBeforeEdit
        ' The rest of the file moves, as raw bytes, by the length difference.
        tailLen = (flObject(fnNb).bStream.Length - flObject(fnNb).bBomSize) \ unitSize - p - oldLen
        tailBytes = New Byte() {}
        If newLen <> oldLen And tailLen > 0 Then readBinaryTextRaw(p + oldLen, CInt(tailLen), tail) : tailBytes = byteArray1
        writeBinaryText(p, newText, False)
        If newLen <> oldLen Then
            With flObject(fnNb).bWrite
                .BaseStream.Seek(flObject(fnNb).bBomSize + (p + newLen) * unitSize, IO.SeekOrigin.Begin)
                .Write(tailBytes) : .Flush()
                .BaseStream.SetLength(.BaseStream.Position)
            End With
        End If
        RefreshLenOfFile()
        savedEOF = flObject(fnNb).bFileLenChars
        For i = 0 To 5 : dataBlockCache(i) = "" : Next
        If FilterIsApplied(fnNb) > 0 Then
            ReplaceIfFound(dataBlock, thisEntryBeforeEdit, thisEntry, CompareMethod.Binary)
            ' The entries after this one moved in the file: their pointers move too, and the header keeps the new file length.
            If newLen <> oldLen Then
                dataBlock = shiftFilterPointers(dataBlock, p, newLen - oldLen)
                singleBlockPtr = shiftFilterPointers(singleBlockPtr, p, newLen - oldLen)
                strBuildFilter = New StringBuilder(singleBlockPtr)
                dataBlock = Regex.Replace(dataBlock, "^(\s*FileCharacters=)\d+", "${1}" & savedEOF)
            End If
            singleBlock = dataBlock
            ' The filtered view's length is its block's, not the file's.
            flObject(fnNb).bFileLenChars = dataBlock.Length
            writeStringIntoFile(makeFltFileName(fileName(fnNb, 0)), dataBlock)
        Else
            dataBlock = ""
            ' A filter saved before this edit holds the old entry: F8 must not bring it back (its length check misses a same-size edit).
            fileExists(makeFltFileName(fileName(fnNb, 0)), True)
        End If
        suspendDisplay = False
        thisEntryBeforeEdit = thisEntry
    End Sub

    ''' <summary>A filtered entry as the file has it: without its Chr(3) marker and pointer, nor the rank digit of a local concordance.</summary>
    Public Function entryInFile(ByVal theEntry As String) As String
        Dim i As Integer = InStr(theEntry, ChrW(3))
        If i < 1 Then Return theEntry
        theEntry = Mid(theEntry, 1, i - 1)
        If typeOfFilter(fnNb) = 2 And InStr(fileName(fnNb, 0), "://") = 0 And theEntry.Length > 1 AndAlso Char.IsDigit(theEntry(0)) Then theEntry = Mid(theEntry, 2)
        Return theEntry
    End Function

    ''' <summary>Rebuilds thisEntry with tuFields(fieldIdx) as its new value of that field.</summary>
    Public Function insertFieldIntoTU(ByVal fieldIdx As Integer) As String
        Dim newValue As String = tuFields(fieldIdx)
        Dim oldValue As String
        Dim parts() As String
        Dim p As Integer

        If fnPtr(fnNb, 5) = 0 Then
            parts = Split(thisEntry, vbTab)
            If parts.Length <= fieldIdx Then
                ' Trailing fields cut off by a trim come back empty; a line end stays at the end.
                Dim eol As String = ""
                p = fieldTextEnd(parts(parts.Length - 1))
                If p > 0 Then eol = Mid(parts(parts.Length - 1), p) : parts(parts.Length - 1) = Mid(parts(parts.Length - 1), 1, p - 1)
                ReDim Preserve parts(fieldIdx)
                For p = 0 To fieldIdx
                    If parts(p) Is Nothing Then parts(p) = ""
                Next
                parts(fieldIdx) = newValue & eol
            Else
                ' The last field keeps the line end that follows its text.
                p = fieldTextEnd(parts(fieldIdx))
                If p > 0 And fieldIdx = parts.Length - 1 Then newValue &= Mid(parts(fieldIdx), p)
                parts(fieldIdx) = newValue
            End If
            Return Join(parts, vbTab)
        End If

        ' XML: the old value is at its offset xCol(10, fieldIdx), else found again in the entry.
        lineStatusAndSplit(thisEntry, True)
        oldValue = tuFields(fieldIdx)
        tuFields(fieldIdx) = newValue
        p = xCol(10, fieldIdx) + 1
        If String.IsNullOrEmpty(oldValue) Then
            ' An empty element found in the entry (<seg></seg>) gets the value at its offset; a missing one stays missing.
            If p > 1 And (fieldIdx = 0 OrElse xCol(10, fieldIdx) <> xCol(10, fieldIdx - 1)) And Mid(thisEntry, p, 2) = "</" Then Return Mid(thisEntry, 1, p - 1) & newValue & Mid(thisEntry, p)
            Return thisEntry
        End If
        If Mid(thisEntry, p, oldValue.Length) <> oldValue Then
            If fieldIdx = tuTargetIdx Then p = InStrRev(thisEntry, oldValue) Else p = InStr(thisEntry, oldValue)
        End If
        If p < 1 Then Return thisEntry
        Return Mid(thisEntry, 1, p - 1) & newValue & Mid(thisEntry, p + oldValue.Length)
    End Function

    ' Adds delta to the file offsets above theOffset kept after each selection marker (Chr(4) or Chr(5), then high and low characters).
    Private Function shiftFilterPointers(ByVal theText As String, ByVal theOffset As Long, ByVal delta As Long) As String
        Dim c() As Char = theText.ToCharArray
        Dim v As Long
        For i As Integer = 0 To c.Length - 3
            If (c(i) = ChrW(4) Or c(i) = ChrW(5)) And AscW(c(i + 1)) > 32 And AscW(c(i + 2)) > 32 Then
                v = (AscW(c(i + 1)) - 33) * 65501L + AscW(c(i + 2)) - 33
                If v > theOffset Then
                    v += delta
                    c(i + 1) = ChrW(CInt(v \ 65501) + 33) : c(i + 2) = ChrW(CInt(v Mod 65501) + 33)
                End If
            End If
        Next
        Return New String(c)
    End Function

    ' Where the text of a last field ends: at a filter marker Chr(3) or at the line end (0: none).
    Private Function fieldTextEnd(ByVal theField As String) As Integer
        Dim p As Integer = 0
        For Each c As String In New String() {EndOfText, vbCr, vbLf}
            Dim q As Integer = InStr(theField, c)
            If q > 0 And (p = 0 Or q < p) Then p = q
        Next
        Return p
    End Function

    ''' <summary>Key of 8 characters (no space) for the current tuFields, in strBuild3, as the redundant filter compares TUs.</summary>
    Public Sub segmentSignature()
        Dim s As String = ""
        Dim b() As Byte
        If tuFields.Length > tuSourceIdx Then s = tuFields(tuSourceIdx)
        If redSourceTarget And tuFields.Length > tuTargetIdx Then s &= vbTab & tuFields(tuTargetIdx)
        If s Is Nothing Then s = ""
        If Not redCase Then s = s.ToLowerInvariant
        If Not redNumbers Then s = Regex.Replace(s, "[0-9]", "")
        s = Regex.Replace(s, "\s+", " ").Trim
        ' 48 bits of the MD5 of the compared text, 6 bits a character.
        b = System.Security.Cryptography.MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(s))
        strBuild3.Length = 0
        For i As Integer = 0 To 7
            strBuild3.Append(ChrW(48 + (b(i) And 63)))
        Next
    End Sub

    ''' <summary>
    ''' True when the entry (tuFields split) passes the filter of tab fnNb: the concordance (type 2), a
    ''' redundant key (3), a suspicious TU (7), or the field filter (1); on a whole block, with the
    ''' fields set to 0, filterPointer goes to the first hit. Field conditions c = fnNb and fnNb + 10: the
    ''' text filterOperande(c) (findFilter(fnNb, 0) for the first when empty) in filterField(c) (0 the
    ''' whole entry, n the column n-1), filterOperator(c): 0 contains, 1 does not contain, 2 is, 3 starts
    ''' with, 4 ends with, 5 is greater than, 6 is less than.
    ''' </summary>
    Public Function foundFilter(ByRef theBlock As String, ByRef fromPos As Integer) As Boolean
        Dim c, i, j As Integer
        Dim txt, where As String

        If fromPos < 1 Then fromPos = 1
        Select Case typeOfFilter(fnNb)
            Case 2
                ' Concordance words count as found as prefixes (over 7 characters less 3, 4 to 7 less 1);
                ' concOccurs ranks the entry.
                Dim words() As String = searchWords
                If findConcExact(fnNb) Or InStr(findConc(fnNb), """") = 1 Then words = New String() {Trim(findConc(fnNb)).Trim(""""c)}
                If words Is Nothing Then words = Split(Trim(findConc(fnNb)), " ")
                txt = tuFields(tuSourceIdx) & vbTab & tuFields(tuTargetIdx)
                concOccurs = 0
                For Each w As String In words
                    If InStr(w, " ") = 0 Then If w.Length > 7 Then w = Mid(w, 1, w.Length - 3) Else If w.Length > 3 Then w = Mid(w, 1, w.Length - 1)
                    If w.Length > 0 AndAlso InStr(1, txt, w, CompareMethod.Text) > 0 And concOccurs < 9 Then concOccurs += 1
                Next
                Return concOccurs > 0
            Case 3
                ' A redundant entry's key is one of the 8-character records kept in redundantIndex.
                segmentSignature()
                txt = strBuild3.ToString
                i = InStr(redundantIndex, txt)
                While i > 0
                    If (i - 1) Mod 8 = 0 Then Return True
                    i = InStr(i + 1, redundantIndex, txt)
                End While
                Return False
            Case 7
                where = ""
                Return isSuspiciousTU(theBlock, where, where)
        End Select
        For c = fnNb To fnNb + 10 Step 10
            txt = filterOperande(c)
            If c = fnNb And Len(txt) < 1 Then txt = findFilter(fnNb, 0)
            If Len(txt) < 1 Then Continue For
            where = theBlock
            If filterField(c) > 0 Then
                If filterField(c) > tuFields.Length Then Return False
                where = tuFields(filterField(c) - 1)
                If where Is Nothing Then where = ""
                i = 1
            Else
                i = fromPos
            End If
            j = InStr(i, where, txt, findCase(fnNb))
            Select Case filterOperator(c)
                Case 0
                    If j = 0 Then Return False
                    If c = fnNb And filterField(c) = 0 Then filterPointer = j
                Case 1
                    If j > 0 Then Return False
                Case 2
                    If StrComp(Trim(where), txt, findCase(fnNb)) <> 0 Then Return False
                Case 3
                    If InStr(1, Trim(where), txt, findCase(fnNb)) <> 1 Then Return False
                Case 4
                    where = Trim(where)
                    If where.Length < txt.Length OrElse StrComp(Mid(where, where.Length - txt.Length + 1), txt, findCase(fnNb)) <> 0 Then Return False
                Case 5, 6
                    ' Numbers compare as numbers, other text (dates) as text.
                    If IsNumeric(Trim(where)) And IsNumeric(txt) Then j = Math.Sign(Val(Trim(where)) - Val(txt)) Else j = StrComp(Trim(where), txt, CompareMethod.Text)
                    If (filterOperator(c) = 5 And j <= 0) Or (filterOperator(c) = 6 And j >= 0) Then Return False
            End Select
        Next
        Return True
    End Function

    ''' <summary>Checks the current tuFields against the Suspicious* settings; msg and msgSuffix tell why.</summary>
    Public Function isSuspiciousTU(ByVal theTU As String, ByRef msg As String, ByRef msgSuffix As String) As Boolean
        Dim src As String = "", trg As String = "", why As String = ""
        Dim ls, lt, n, k As Integer

        If tuFields.Length > tuSourceIdx AndAlso tuFields(tuSourceIdx) IsNot Nothing Then src = Trim(tuFields(tuSourceIdx))
        If tuFields.Length > tuTargetIdx AndAlso tuFields(tuTargetIdx) IsNot Nothing Then trg = Trim(tuFields(tuTargetIdx))
        ls = src.Length : lt = trg.Length
        If suspiciousLength Then
            If ls < suspiciousMinimum Or lt < suspiciousMinimum Then why &= "; shorter than " & suspiciousMinimum & " characters"
            If ls > suspiciousMaximum Or lt > suspiciousMaximum Then why &= "; longer than " & suspiciousMaximum & " characters"
        End If
        If suspiciousLengthRatio And ls > 0 And lt > 0 Then
            n = CInt(Math.Abs(lt - ls) * 100 / Math.Min(ls, lt))
            If n > suspiciousLengthRatioValue Then why &= "; lengths differ by " & n & "%"
        End If
        If suspiciousIdentical And ls > 0 And String.Equals(src, trg, StringComparison.Ordinal) Then why &= "; source and target are identical"
        If suspiciousSymbolRatio And (ls + lt) > 0 Then
            n = 0
            For Each ch As Char In src & trg
                If Not Char.IsLetter(ch) And Not Char.IsWhiteSpace(ch) Then n += 1
            Next
            n = CInt(n * 100 / (ls + lt))
            If n > suspiciousSymbolRatioValue Then why &= "; " & n & "% symbols"
        End If
        If suspiciousStopWords And lt > 0 And Len(iniSourceStopWords) > 2 Then
            ' Source-language stop words in the target hint at an untranslated TU.
            n = 0 : k = 0
            For Each w As String In Split(LCase(trg), " ")
                If w.Length < 1 Then Continue For
                k += 1
                If InStr(iniSourceStopWords, "," & w & ",") > 0 And InStr(iniTargetStopWords, "," & w & ",") = 0 Then n += 1
            Next
            If k > 0 AndAlso n * 100 / k > suspiciousStopWordRatio Then why &= "; " & CInt(n * 100 / k) & "% source stop words in the target"
        End If
        If why.Length < 1 Then Return False
        msg = "SUSPICIOUS TU:"
        msgSuffix = Mid(why, 3)
        Return True
    End Function

    ''' <summary>Replaces names (list and file), e-mails and figures of theText as the Anonymous* settings ask.</summary>
    Public Sub anonymize(ByRef theText As String)
        Dim names As String = listOfAnonymous
        If String.IsNullOrEmpty(theText) Then Exit Sub
        If anonymousInList Then
            If Len(fileOfAnonymous) > 2 AndAlso System.IO.File.Exists(fileOfAnonymous) Then names &= vbCrLf & System.IO.File.ReadAllText(fileOfAnonymous)
            For Each nm As String In Split(Replace(names, vbCr, vbLf), vbLf)
                nm = Trim(nm)
                If nm.Length > 1 Then theText = Regex.Replace(theText, "\b" & Regex.Escape(nm) & "\b", "XXX", RegexOptions.IgnoreCase)
            Next
        End If
        If anonymousEmails Then theText = Regex.Replace(theText, "[\w.+-]+@[\w-]+(\.[\w-]+)+", "xxx@xxx.xx")
        ' Digits inside tags and entities are left, so the markup stays valid.
        If anonymousFigures Then theText = Regex.Replace(theText, "<[^>]*>|&[#\w]+;|\d", Function(m As Match) If(m.Value.Length = 1, "0", m.Value))
    End Sub

    Private fixUnescaped As Boolean
    ''' <summary>Asks once per reorganize run (before the first kept line) whether to escape stray &amp;, &lt; and &gt;.</summary>
    Public Function askFixUnescaped() As Boolean
        If fnPtr(fnNb, 7) = 0 Then
            fixUnescaped = WfMessageBox("Escape the unescaped &, < and > found in the XML entries?~~(Answer No if they are inline tags or entities.)", MsgBoxStyle.YesNo, "Reorganize") = MsgBoxResult.Yes
        End If
        Return fixUnescaped
    End Function

End Module

Partial Public Class Solnorix

    ''' <summary>File offset of a 1-based position in dataBlock.</summary>
    Function fileOffsetOf(ByVal blockPos As Integer) As Long
        If blockPos < 1 Then blockPos = 1
        If blockPos > dataBlock.Length + 1 Then blockPos = dataBlock.Length + 1
        Return flObject(fnNb).bBlockPointer + unitLength(dataBlock.Substring(0, blockPos - 1))
    End Function

    ''' <summary>The file's text from theOffset, one character per file unit (a UTF-16 character, else a byte), so that a
    ''' position in it is a file offset.</summary>
    Function readFileUnits(ByVal theOffset As Long, ByVal howMany As Integer) As String
        Dim t As String = ""
        readBinaryTextRaw(theOffset, howMany, t)
        If flObject(fnNb).bUnicode Mod 2 <> 0 And byteArray1 IsNot Nothing Then t = Encoding.GetEncoding(28591).GetString(byteArray1)
        Return t
    End Function

    ''' <summary>File offset of the first entry start at or after theOffset (0 stays 0).</summary>
    Function entryStartAfter(ByVal theOffset As Long) As Long
        Dim t As String
        Dim k As Integer
        If theOffset <= 0 Then Return 0
        t = readFileUnits(theOffset, 20000)
        If fnPtr(fnNb, 5) <> 0 Then
            k = posStartTag(t, 1)
        Else
            k = InStr(t, vbLf) : If k > 0 Then k += 1
        End If
        If k < 1 Then Return theOffset
        Return theOffset + k - 1
    End Function

    ''' <summary>Reads the block that starts at theOffset (an entry start); returns the characters between theOffset and keepOffset.</summary>
    Function loadBlockAt(ByVal theOffset As Long, ByVal keepOffset As Long) As Integer
        Dim t As String = ""
        If theOffset < 0 Then theOffset = 0
        If keepOffset > theOffset Then
            readBinaryTextRaw(theOffset, CInt(keepOffset - theOffset), t)
            If t Is Nothing Then t = ""
        End If
        flObject(fnNb).bBlockPointer = theOffset
        dataBlock = ""
        utf8Delta = 0
        readBinaryText(flObject(fnNb).bBlockPointer, True)
        ' A remote block starts at the first line the server has at or after theOffset.
        If InStr(fileName(fnNb, 0), "://") > 0 And keepOffset > flObject(fnNb).bBlockPointer Then
            Dim b() As Byte = Encoding.UTF8.GetBytes(dataBlock)
            Dim n As Integer = CInt(Math.Min(keepOffset - flObject(fnNb).bBlockPointer, b.Length))
            If flObject(fnNb).bUnicode = 3 Then n = Encoding.UTF8.GetCharCount(b, 0, n)
            Return n
        End If
        Return t.Length
    End Function

    Public Function thisIsTheLastBlock() As Boolean
        If isLastBlock Or FilterIsApplied(fnNb) = 1 Then Return True
        Return flObject(fnNb).bBlockPointer + unitLength(dataBlock) >= flObject(fnNb).bFileLenChars - 9
    End Function

    ''' <summary>Moves fnPtr(fnNb, 9) back over nbrLines entry starts in dataBlock (into fnPtr(fnNb, 2) too).</summary>
    Sub moveBackInFileNbrOfLines(ByVal nbrLines As Integer)
        Dim p, q, k As Integer
        p = fnPtr(fnNb, 9)
        If p > dataBlock.Length Then p = dataBlock.Length
        For k = 1 To nbrLines
            If p <= 1 Then Exit For
            If fnPtr(fnNb, 5) <> 0 Then
                q = posRevStartTag(dataBlock, p - 1)
            Else
                q = 1
                If p > 2 Then q = InStrRev(dataBlock, vbLf, p - 2) + 1
                ' A blank line (a deleted entry's spaces) starts no entry: the line above it does.
                Do While q > 2 AndAlso Mid(dataBlock, q, p - q).Trim(" "c, ChrW(9), ChrW(13), ChrW(10)).Length = 0
                    q = InStrRev(dataBlock, vbLf, q - 2) + 1
                Loop
            End If
            If q < 1 Or q >= p Then Exit For
            p = q
        Next
        If p < 1 Then p = 1
        If p < fnPtr(fnNb, 9) Then fnPtr(fnNb, 9) = p
        fnPtr(fnNb, 2) = fnPtr(fnNb, 9)
    End Sub

    ''' <summary>Shows the entry found at bBlockPointer (or at fnPtr(fnNb, 2) when filtered) below nbrLines entries of context.</summary>
    Sub moveLinesBackInBlock(ByVal nbrLines As Integer, ByVal minPos As Integer)
        Dim target As Long
        If FilterIsApplied(fnNb) > 0 Then
            fnPtr(fnNb, 9) = fnPtr(fnNb, 2)
        Else
            target = flObject(fnNb).bBlockPointer
            fnPtr(fnNb, 9) = loadBlockAt(entryStartAfter(Math.Max(0, target - 4000)), target) + 1
        End If
        moveBackInFileNbrOfLines(nbrLines)
        If fnPtr(fnNb, 2) < minPos + 1 Then fnPtr(fnNb, 2) = minPos + 1
        fnPtr(fnNb, 9) = fnPtr(fnNb, 2)
    End Sub

    ''' <summary>
    ''' Skips the entry at fnPtr(fnNb, 9) (the last row) and moves to the next nbrEntries displayable
    ''' entries, in thisEntry and tuFields. A block that runs out is read again from the first row on.
    ''' </summary>
    Public Function moveInBlockForward(ByVal nbrEntries As Integer) As Boolean
        Dim e, guard, shift As Integer
        Dim reloaded As Boolean = False
        Dim found As Integer = 0
        Dim entry As String = ""

        setStartEndOfEntry(e, entry)
        While found < nbrEntries And guard < 2000
            guard += 1
            If e > 0 Then
                fnPtr(fnNb, 9) = e + 1
                moveCursorOverWhiteSpaces(fnPtr(fnNb, 9), 1)
                setStartEndOfEntry(e, entry)
            End If
            If e < 1 Or fnPtr(fnNb, 9) >= dataBlock.Length Then
                If reloaded Or thisIsTheLastBlock() Or FilterIsApplied(fnNb) > 0 Or MainGrid.Rows.Count < 1 Then Return False
                ' Read a new block from the first row on; every block position moves by the same amount.
                shift = linePtr(0, 1) - 1
                loadBlockAt(fileOffsetOf(linePtr(0, 1)), 0)
                For k As Integer = 0 To MainGrid.Rows.Count
                    linePtr(k, 1) -= shift
                Next
                fnPtr(fnNb, 2) -= shift
                fnPtr(fnNb, 9) = linePtr(MainGrid.Rows.Count - 1, 1)
                reloaded = True
                setStartEndOfEntry(e, entry)
                Continue While
            End If
            If lineStatusAndSplit(entry, True) = 1 Then found += 1
        End While
        If found < nbrEntries Then Return False
        thisEntry = entry
        Return True
    End Function

    ''' <summary>Reads the block again so that it starts a good way before the first row; fnPtr(fnNb, 9) is that row.</summary>
    Sub loadBlockBeforeFirstRow()
        Dim rowOffset As Long
        fnPtr(fnNb, 9) = CInt(linePtr(0, 1))
        If FilterIsApplied(fnNb) > 0 Or flObject(fnNb).bBlockPointer < 1 Or linePtr(0, 1) > fileBlockSize \ 4 Then Exit Sub
        rowOffset = fileOffsetOf(CInt(linePtr(0, 1)))
        fnPtr(fnNb, 9) = loadBlockAt(entryStartAfter(Math.Max(0, rowOffset - fileBlockSize \ 2)), rowOffset) + 1
    End Sub

    Sub scrollSmallUp()
        Dim p, p0, e, guard As Integer
        Dim bp As Long = flObject(fnNb).bBlockPointer
        If MainGrid.Rows.Count < 1 Then Exit Sub
        If fnPtr(fnNb, 0) > 0 Then
            fnPtr(fnNb, 0) -= 1
            selectCell()
            Exit Sub
        End If
        loadBlockBeforeFirstRow()
        p0 = fnPtr(fnNb, 9)
        ' Back entry by entry to the first one that displays.
        Do
            p = fnPtr(fnNb, 9)
            moveBackInFileNbrOfLines(1)
            If fnPtr(fnNb, 9) >= p Then
                ' The file start: nothing above; a block read again shows the same page.
                If flObject(fnNb).bBlockPointer <> bp Then fnPtr(fnNb, 2) = p0 : displayEditorPage(False, True)
                fnPtr(fnNb, 0) = 0 : selectCell()
                Exit Sub
            End If
            p = fnPtr(fnNb, 9)
            setStartEndOfEntry(e, thisEntry)
            fnPtr(fnNb, 9) = p
            guard += 1
        Loop Until lineStatusAndSplit(thisEntry, True) = 1 Or guard > 256
        fnPtr(fnNb, 2) = p
        displayEditorPage(False, True)
        fnPtr(fnNb, 0) = 0
        selectCell()
    End Sub

    Sub scrollSmallDown()
        Dim e As Integer
        Dim ent As String = ""
        If MainGrid.Rows.Count < 1 Then Exit Sub
        If fnPtr(fnNb, 0) < MainGrid.Rows.Count - 1 Then
            fnPtr(fnNb, 0) += 1
        Else
            scrollPageOneLineDown()
            ' The file offsets of the rows are taken again as a page display takes them.
            For r As Integer = 0 To MainGrid.Rows.Count - 1
                fnPtr(fnNb, 9) = CInt(linePtr(r, 1))
                utf8Delta = 0
                If flObject(fnNb).bUnicode = 3 Then utf8Delta = diffUTF16toUTF8(Mid(dataBlock, 1, fnPtr(fnNb, 9) - 1))
                setStartEndOfEntry(e, ent)
                linePtr(r, 0) = thisLinePtr
            Next
        End If
        selectCell()
        updateStatusBar()
    End Sub

    Public Sub scrollLargeUp()
        If autoMode <> 0 Or MainGrid.Rows.Count < 1 Then Exit Sub
        loadBlockBeforeFirstRow()
        If fnPtr(fnNb, 9) <= 1 And flObject(fnNb).bBlockPointer < 1 Then
            fnPtr(fnNb, 0) = 0 : selectCell()
            Exit Sub
        End If
        grabPageBackward(100)
        fnPtr(fnNb, 2) = fnPtr(fnNb, 9)
        displayEditorPage(False, True)
        fnPtr(fnNb, 0) = 0
        selectCell()
    End Sub

    Sub scrollLargeDown()
        Dim n As Integer = MainGrid.Rows.Count
        Dim lastTag As String
        If n < 1 Then Exit Sub
        If lastPageDisplayed Then
            fnPtr(fnNb, 0) = n - 1 : selectCell()
            Exit Sub
        End If
        lastTag = MainGrid.Rows(n - 1).Tag.ToString
        If FilterIsApplied(fnNb) > 0 Or thisIsTheLastBlock() Or linePtr(n - 1, 1) < dataBlock.Length - fileBlockSize \ 4 Then
            fnPtr(fnNb, 2) = CInt(linePtr(n - 1, 1))
            fnPtr(fnNb, 9) = fnPtr(fnNb, 2)
            displayEditorPage(False, True)
        Else
            ' The next page is read as a new block that starts at the last row.
            loadBlockAt(fileOffsetOf(CInt(linePtr(n - 1, 1))), 0)
            fnPtr(fnNb, 2) = 1 : fnPtr(fnNb, 9) = 1
            displayEditorPage(False, True)
        End If
        ' The row after the old last row is selected; at the end the last row stays selected.
        n = MainGrid.Rows.Count - 1
        fnPtr(fnNb, 0) = n
        For r As Integer = 0 To n
            If MainGrid.Rows(r).Tag.ToString = lastTag Then fnPtr(fnNb, 0) = Math.Min(r + 1, n) : Exit For
        Next
        selectCell()
    End Sub

    Sub scrollToStart()
        ' Both re-read the file: edits still in the block (a translated document's) are written first.
        If catBlockIsDirty > 0 Then saveBlockIfneeded(True)
        flObject(fnNb).bBlockPointer = 0
        fnPtr(fnNb, 2) = 1
        fnPtr(fnNb, 9) = 1
        fnPtr(fnNb, 0) = 0
        dataBlock = ""
        displayEditorPage(True, False)
        fnPtr(fnNb, 0) = 0
        selectCell()
    End Sub

    Sub scrollToEnd(ByVal keepSelection As Boolean)
        Dim r As Integer = fnPtr(fnNb, 0)
        If catBlockIsDirty > 0 Then saveBlockIfneeded(True)
        If FilterIsApplied(fnNb) > 0 Then
            flObject(fnNb).bBlockPointer = 0
        Else
            flObject(fnNb).bBlockPointer = entryStartAfter(Math.Max(0, flObject(fnNb).bFileLenChars - fileBlockSize))
            dataBlock = ""
        End If
        fnPtr(fnNb, 2) = 1
        fnPtr(fnNb, 9) = 1
        allowGoToLastLine = True
        displayEditorPage(False, False)
        fnPtr(fnNb, 0) = MainGrid.Rows.Count - 1
        If keepSelection And r < MainGrid.Rows.Count Then fnPtr(fnNb, 0) = r
        selectCell()
    End Sub

    ''' <summary>Space in a filtered view: the row's selection marker flips (Chr(3) then Chr(4) selected, Chr(5) not).</summary>
    Sub selectLine()
        Dim r As Integer = fnPtr(fnNb, 0)
        Dim p, q As Integer
        Dim ent, mark As String
        If r < 0 Or r >= MainGrid.Rows.Count Then Exit Sub
        ent = MainGrid.Rows(r).Tag.ToString
        p = InStr(ent, ChrW(3))
        If p < 1 Or ent.Length < p + 3 Then Exit Sub
        If Mid(ent, p + 1, 1) = ChrW(4) Then mark = ChrW(5) Else mark = ChrW(4)
        ' The same marker flips in the block, in the pointer list and in the row.
        q = InStr(Math.Max(1, CInt(linePtr(r, 1))), dataBlock, Mid(ent, p, 4))
        If q > 0 Then dataBlock = Mid(dataBlock, 1, q) & mark & Mid(dataBlock, q + 2)
        singleBlock = dataBlock
        q = InStr(singleBlockPtr, Mid(ent, p + 1, 3))
        If q > 0 Then singleBlockPtr = Mid(singleBlockPtr, 1, q - 1) & mark & Mid(singleBlockPtr, q + 1)
        strBuildFilter = New StringBuilder(singleBlockPtr)
        MainGrid.Rows(r).Tag = Mid(ent, 1, p) & mark & Mid(ent, p + 2)
        If mark = ChrW(4) Then
            MainGrid.Rows(r).DefaultCellStyle.BackColor = gridSelectedBackground
        Else
            MainGrid.Rows(r).DefaultCellStyle.BackColor = gridBackColor
        End If
        scrollSmallDown()
    End Sub

    ' Source (lower case) of the first entry at or after position p of text t, and its start in kStart.
    Private Function sortKeyAt(ByVal t As String, ByVal p As Integer, ByRef kStart As Integer) As String
        Dim e As Integer
        Dim s As String
        Do
            If fnPtr(fnNb, 5) <> 0 Then kStart = posStartTag(t, p) Else kStart = p
            If kStart < 1 Or kStart > t.Length Then Return Nothing
            e = InStr(kStart + 1, t, endEntryTag)
            If e < 1 Then Return Nothing
            s = Mid(t, kStart, e - kStart)
            If fnPtr(fnNb, 5) <> 0 Then
                s = grabTagContent(s, "<term")
            Else
                If InStr(s, vbTab) > 0 Then s = Mid(s, 1, InStr(s, vbTab) - 1)
                If InStr("!% ", Mid(s, 1, 1)) > 0 Then s = ""
            End If
            s = LCase(Trim(Replace(Replace(s, vbCr, ""), vbLf, "")))
            If s.Length > 0 Then Return s
            p = e + endEntryTag.Length
        Loop
    End Function

    Private Function grabTagContent(ByVal t As String, ByVal tagName As String) As String
        Dim a, b As Integer
        a = InStr(t, tagName & ">") : If a < 1 Then a = InStr(t, tagName & " ")
        If a < 1 Then Return ""
        a = InStr(a, t, ">") + 1
        b = InStr(a, t, "<")
        If b < a Then Return ""
        Return Mid(t, a, b - a)
    End Function

    ''' <summary>In a sorted glossary, the offset (or filtered block position) of the first term at or after lowerKey, 1 for the file's first byte; 0 if none.</summary>
    Public Function findLineInSortedFile(ByVal lowerKey As String) As Long
        Dim lo, hi, half As Long
        Dim t As String = ""
        Dim k, e As Integer
        Dim s As String

        If FilterIsApplied(fnNb) > 0 Then
            k = 1
            Do
                s = sortKeyAt(dataBlock, k, e)
                If s Is Nothing Then Return 0
                If StrComp(s, lowerKey, CompareMethod.Text) >= 0 Then Return e
                k = InStr(e + 1, dataBlock, endEntryTag) + endEntryTag.Length
            Loop While k > endEntryTag.Length
            Return 0
        End If
        ' Halves the file until the window is small, then reads it entry by entry.
        lo = 0 : hi = flObject(fnNb).bFileLenChars
        While hi - lo > 8000
            half = entryStartAfter((lo + hi) \ 2)
            If half >= hi Or half <= lo Then Exit While
            readBinaryTextRaw(half, 4000, t)
            s = sortKeyAt(t, 1, e)
            If s Is Nothing OrElse StrComp(s, lowerKey, CompareMethod.Text) >= 0 Then hi = half Else lo = half
        End While
        lo = entryStartAfter(lo)
        readBinaryTextRaw(lo, CInt(Math.Min(hi - lo + 8000, 2000000)), t)
        If t Is Nothing Then Return 0
        k = 1
        Do
            s = sortKeyAt(t, k, e)
            If s Is Nothing Then Return 0
            If StrComp(s, lowerKey, CompareMethod.Text) >= 0 Then Return Math.Max(1, lo + unitLength(Mid(t, 1, e - 1)))
            k = InStr(e + 1, t, endEntryTag) + endEntryTag.Length
        Loop While k > endEntryTag.Length
        Return 0
    End Function

    ''' <summary>Keeps column colIndex at newWidth (0: none) and sizes the other visible columns to fill the grid.</summary>
    Sub equalizeColumns(ByVal newWidth As Integer, ByVal colIndex As Integer)
        Dim savedEvents As Boolean = blockEvents
        Dim others As Integer = 0, fixedW As Integer = 0, w As Integer
        Dim i As Integer
        If colIndex < 0 Or colIndex >= MainGrid.Columns.Count Then Exit Sub
        blockEvents = True
        If newWidth > 0 Then fixedW = MainGrid.Columns(colIndex).Width
        For i = 0 To MainGrid.Columns.Count - 1
            If MainGrid.Columns(i).Visible And Not (newWidth > 0 And i = colIndex) Then others += MainGrid.Columns(i).Width
        Next
        w = MainGrid.Width - 3 - fixedW
        If others > 0 And w > 20 Then
            For i = 0 To MainGrid.Columns.Count - 1
                If MainGrid.Columns(i).Visible And Not (newWidth > 0 And i = colIndex) Then
                    MainGrid.Columns(i).Width = Math.Max(20, CInt(MainGrid.Columns(i).Width * w / others))
                End If
            Next
        End If
        For i = 0 To Math.Min(MainGrid.Columns.Count - 1, 19)
            If Not MainGrid.Columns(i).Visible Then Continue For
            If fnPtr(fnNb, 4) = 1 And fnPtr(fnNb, 3) <> 5 Then
                If i = gridSourceIdx Then xCol(fnNb, 20) = MainGrid.Columns(i).Width
                If i = gridTargetIdx Then xCol(fnNb, 21) = MainGrid.Columns(i).Width
            Else
                xCol(fnNb, i) = MainGrid.Columns(i).Width
            End If
        Next
        blockEvents = savedEvents
    End Sub

    ''' <summary>An open file with no row to show: an empty editor, the address bar still usable.</summary>
    Sub minimalDisplay()
        MainGrid.Rows.Clear()
        setScrollersVisible(False)
        WebBrowserSource.Visible = False
        WebBrowserTarget.Visible = False
        ProgressBar1.Visible = False
        LabelProgress.Visible = False
        addressBox.Visible = True
    End Sub

    ''' <summary>Writes the edited block (XLIFF: the whole document) when dirty, so that no closing path loses an edit.</summary>
    Sub saveBlockIfneeded(ByVal forceSave As Boolean)
        If catBlockIsDirty < 1 Then Exit Sub
        If fnPtr(fnNb, 3) = 5 Then
            reWriteBinaryFile()
        ElseIf FilterIsApplied(fnNb) = 0 And dataBlock.Length > 0 Then
            writeBinaryText(flObject(fnNb).bBlockPointer, dataBlock, False)
        End If
        catBlockIsDirty = 0
        catLastSave = Now.Minute
    End Sub

    ''' <summary>Packs the tabs (slots 0-4 with a name, "\\\" being a new empty tab) and sets nbrTabs; fnNb stays on its file.</summary>
    Sub countReorganizeTabs()
        Dim n As Integer = 0
        Dim newFn As Integer = -1
        For i As Integer = 0 To 4
            If Len(fileName(i, 0)) > 0 Then
                If i = fnNb Then newFn = n
                If n <> i Then
                    copySlot(i, n, True)
                    With flObject(i) : .bStatus = 0 : .bStream = Nothing : .bRead = Nothing : .bWrite = Nothing : End With
                End If
                n += 1
            ElseIf i = fnNb Then
                newFn = n - 1
            End If
        Next
        ' The emptied slots start afresh for the next file, their tabs hidden.
        For i As Integer = n To 4
            For j As Integer = 0 To 5 : fileName(i, j) = "" : Next
            For j As Integer = 0 To 11 : fnPtr(i, j) = 0 : Next
            With flObject(i) : .bBlockPointer = 0 : .bSourceLang = "" : .bTargetLang = "" : .bSrcLng = "" : .bTrgLng = "" : End With
            Controls("tabLabel" & i).Visible = False
        Next
        nbrTabs = n
        If newFn > n - 1 Then newFn = n - 1
        If newFn < 0 Then newFn = 0
        fnNb = newFn
    End Sub

    ''' <summary>Compiles the find-replace expression into myRegex; a bad pattern is reported and stops the job (vbBusy False).</summary>
    Sub setupRegex()
        Dim opts As RegexOptions = RegexOptions.None
        If findCase(fnNb) = CompareMethod.Text Then opts = RegexOptions.IgnoreCase
        Try
            myRegex = New Regex(FR_FindText(fnNb), opts)
        Catch ex As ArgumentException
            WfMessageBox("This regular expression is not valid:~~" & FR_FindText(fnNb) & "~~" & ex.Message, MsgBoxStyle.OkOnly, "Find-replace")
            myRegex = Nothing
            vbBusy = False
        End Try
    End Sub

    ''' <summary>Describes the field filter of tab fnNb in findFilter(fnNb, 2).</summary>
    Sub explainFilter()
        Dim s As String = ""
        Dim txt, fld As String
        Dim ops() As String = {"contains", "does not contain", "is", "starts with", "ends with", "is greater than", "is less than"}
        For c As Integer = fnNb To fnNb + 10 Step 10
            txt = filterOperande(c)
            If c = fnNb And Len(txt) < 1 Then txt = findFilter(fnNb, 0)
            If Len(txt) < 1 Then Continue For
            fld = "Any field"
            If filterField(c) > 0 And filterField(c) <= MainGrid.Columns.Count Then fld = MainGrid.Columns(filterField(c) - 1).HeaderText
            If s.Length > 0 Then s &= " AND "
            s &= fld & " " & ops(Math.Max(0, Math.Min(filterOperator(c), 6))) & " """ & txt & """"
        Next
        If s.Length > 0 Then findFilter(fnNb, 2) = s
    End Sub

    ''' <summary>
    ''' Sorts the redundant-filter records of singleBlock (key, entry, Chr(3), marker, pointer, split on
    ''' Chr(7)) so that equal keys meet; the first TU of each group (the youngest with redYoungest) is
    ''' kept unselected. The sorted records are left in zh, and singleBlock gets the entries.
    ''' </summary>
    Sub sortRedundants()
        Dim sb As New StringBuilder()
        Dim prevKey As String = ""
        Dim rec As String
        zh = Split(singleBlock, ChrW(7))
        Array.Sort(zh, Function(a As String, b As String)
                           Dim k As Integer = String.CompareOrdinal(Mid(a, 1, 8), Mid(b, 1, 8))
                           If k <> 0 Or a.Length < 9 Or b.Length < 9 Then Return k
                           k = String.CompareOrdinal(Mid(a, 9), Mid(b, 9))
                           If redYoungest Then Return -k Else Return k
                       End Function)
        For i As Integer = 0 To zh.Length - 1
            rec = zh(i)
            If rec.Length < 12 Then Continue For
            If Mid(rec, 1, 8) = prevKey Then Mid(rec, rec.Length - 2, 1) = ChrW(4) Else Mid(rec, rec.Length - 2, 1) = ChrW(5)
            prevKey = Mid(rec, 1, 8)
            zh(i) = rec
            sb.Append(Mid(rec, 9) & theEOL)
        Next
        singleBlock = sb.ToString
    End Sub

End Class
