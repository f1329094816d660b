' Keeps the glossaries and the translation memory open and scores memory units against the current
' document segment. openTMloadIndex opens the memory file in slot mtFnnb and reuses the in-memory
' index, the .ltx index file, or a full rebuild, whichever first matches the file length;
' updateTMIndex merges pending entries and writes the header-stamped index to disk. wrapWeHaveAHit
' runs WeHaveAHit once with tags and, if needed, once without, then records matches of 75 or more
' in catListOfTMmatches and tmTargetRaw. The routines share the global file slot fnNb, so each
' saves it, switches slots and restores it before returning.
Partial Public Module catTool

    ''' <summary>
    ''' oneGlo 0 or 1 opens one glossary and -1 opens both; a missing glossary file gets a default
    ''' created only when oneGlo is not -1 and its configured name is longer than two characters.
    ''' </summary>
    Public Sub openGlossaryLoadIndex(oneGlo As Integer)
        Dim mem As Integer, fnwas As Integer, cur As String = ""

        ' The glossary routines work on slot 9, so the caller's slot is kept here and restored on
        ' every exit.
        fnwas = fnNb
        fnNb = 9
        If Not catMinimalSetup Then
            mem = whichGlo
            If userUsesGlo1 And Not fileExists(catGlossaryFile(0), False) Then
                If Not oneGlo = -1 And Len(catGlossaryFile(0)) > 2 Then
                    whichGlo = 0 : createDefaultGlo()
                End If
            End If

            If userUsesGlo2 And Not fileExists(catGlossaryFile(1), False) Then
                If Not oneGlo = -1 And Len(catGlossaryFile(1)) > 2 Then
                    whichGlo = 1 : createDefaultGlo()
                End If
            End If
            ' createDefaultGlo reads whichGlo, so it is set per glossary above and the caller's
            ' value is put back afterwards.
            whichGlo = mem
        End If

        ' Both statements after the inner Then belong to it, so the sub only ends early when the
        ' minimal setup has no glossary.
        If catMinimalSetup Then If Not catMinimalUsesGlo Then fnNb = fnwas : Exit Sub
        If oneGlo = 0 Or oneGlo = -1 Then
            If userUsesGlo1 Or catMinimalUsesGlo Then whichGlo = 0 : openCatGlo()
        End If
        If oneGlo = 1 Or oneGlo = -1 Then
            ' The second glossary is never opened in the minimal setup, even when oneGlo asks for
            ' it.
            If userUsesGlo2 And Not catMinimalSetup Then whichGlo = 1 : openCatGlo()
        End If
        fnNb = fnwas : Exit Sub

    End Sub


    Public Sub openTMloadIndex()
        ' open the TM and stays opened. reads/create in ltx
        '1 test the TM index and/or rebuild the TM index (thisTMindex())
        '2 save the TMindex(optional)
        Dim tempDBD As String = "", fn1 As Integer, flLen As Long, TMpath As String = "", entry As String = ""

        Try
            ' dataBlock is saved first and written back on every path that gets past the TM
            ' checks, including the rebuild and the exception path.
            tempDBD = dataBlock '### paranoia
            If catMinimalSetup Then
                If Not catMinimalUsesTM Then Exit Sub
            Else
                If Not userUsesTM Then Exit Sub
            End If

            ' The minimal setup takes its memory path from getMinimalTM; all other setups use
            ' catTMfile.
            If catMinimalSetup And catMinimalUsesTM Then TMpath = getMinimalTM() Else TMpath = catTMfile

            ' An empty path turns off the matching TM flag, so later calls exit at the checks
            ' above.
            If Len(TMpath) < 1 Then
                If catMinimalSetup Then catMinimalUsesTM = False Else userUsesTM = False
                Exit Sub
            End If

            fn1 = fnNb
            ' The memory slot takes its language fields from the caller's slot so that a newly
            ' created file gets the right header and the check below can tell if they are missing.
            flObject(mtFnnb).bSourceLang = flObject(fnNb).bSourceLang
            flObject(mtFnnb).bTargetLang = flObject(fnNb).bTargetLang
            flObject(mtFnnb).bSrcLng = flObject(fnNb).bSrcLng
            flObject(mtFnnb).bTrgLng = flObject(fnNb).bTrgLng

            fnNb = mtFnnb
            ' Only the minimal setup creates a missing memory, writing a file that holds just the
            ' TXT header; the normal setup only clears userUsesTM.
            If Not fileExists(TMpath, False) Then
                If catMinimalSetup Then
                    fnPtr(fnNb, 6) = 0
                    fileName(fnNb, 0) = makeFileName(TMpath) 'bFileNameKey
                    openBinaryFile(True)
                    entry = makeTXTheader()
                    writeBinaryText(0, entry, False)
                    closeBinaryFile()
                Else
                    userUsesTM = False
                End If
            End If
            fnNb = fn1

            ' Index part 1 holds entries added since the last save; it is reset to a value of
            ' length 2, which updateTMIndex treats as empty.
            If thisTMindex(1) Is Nothing Then thisTMindex(1) = SOH & SOH
            If thisTMindex(1).Length < 2 Then thisTMindex(1) = SOH & SOH
            fnNb = mtFnnb
            fileName(mtFnnb, 0) = makeFileName(TMpath) 'remakes bFileNameKey in case we have multiple TMs
            openBinaryFile(True)

            ' When the slot has no languages, they are read from the file header; if still
            ' missing, a picker list is built from the user languages, a separator, and each entry
            ' of getLanguageList.
            If flObject(fnNb).bSourceLang.Length < 1 Or flObject(fnNb).bTargetLang.Length < 1 Then
                readBinaryText(0, True) : getTXTheaderDetails()
                If flObject(fnNb).bSourceLang.Length < 1 Or flObject(fnNb).bTargetLang.Length < 1 Then
                    fileAllLanguages = ""
                    If userSourceLang.Length > 1 Then fileAllLanguages = fileAllLanguages & userSourceLang & "|"
                    If userTargetLang.Length > 1 Then fileAllLanguages = fileAllLanguages & userTargetLang & "|"
                    If fileAllLanguages.Length > 0 Then fileAllLanguages = fileAllLanguages & "= = = = = = = = = = = |"
                    entry = getLanguageList()
                    zh = Split(entry, ",")
                    For a = 0 To zh.Length - 1
                        ' Entries of five or more characters are reordered: characters 3 up to the
                        ' second-to-last come first, then the two-letter code, so "abXYZq" becomes
                        ' "XYZ ab".
                        If Len(zh(a)) > 4 Then fileAllLanguages = fileAllLanguages & Mid(zh(a), 3, zh(a).Length - 3) & " " & Mid(zh(a), 1, 2) & "|"
                    Next
                    getLanguages()
                End If
            End If

            'avoid rebuilding it if the size matches
            flLen = safeVal(Mid(thisTMindex(0), 1, 11))
            ' Characters 1 to 11 of the index hold the memory length stored by updateTMIndex;
            ' within five characters of the current length counts as current, so for a
            ' 1000-character file any value from 995 to 1005 is accepted.
            If flLen > flObject(mtFnnb).bFileLenChars - 6 And flLen < flObject(mtFnnb).bFileLenChars + 6 And flLen > 10 Then
                dataBlock = tempDBD
                fnNb = fn1 : popFileVariables(fnNb, False) : Exit Sub
            End If

            fnNb = 7
            ' The index file sits next to the memory with .txt replaced by .ltx in any letter
            ' case.
            If InStr(1, TMpath, ".txt", CompareMethod.Text) > 0 Then fileName(7, 0) = Replace(TMpath, ".txt", ".ltx", 1, -1, CompareMethod.Text) Else fileName(7, 0) = TMpath
            If fileExists(fileName(7, 0), False) Then
                readFileIntoString(fileName(7, 0), thisTMindex(0), "")
                flLen = safeVal(Mid(thisTMindex(0), 1, 11))
                If flLen > flObject(mtFnnb).bFileLenChars - 6 And flLen < flObject(mtFnnb).bFileLenChars + 6 And flLen > 10 Then
                    fileName(7, 0) = "" : dataBlock = tempDBD
                    fnNb = fn1 : popFileVariables(fnNb, False) : Exit Sub
                End If
            End If

            fnNb = mtFnnb
            fileName(mtFnnb, 0) = makeFileName(TMpath) 'remakes bFileNameKey in case we have multiple TMs
            ' Past this point neither index matched, so the memory is reopened with no filter and
            ' stays open for later lookups.
            openBinaryFile(True) : FilterIsApplied(fnNb) = 0 : FilterIsApplied(fnNb) = 0  'keeps opened for later

            'BUILD THE IDX FILE from the raw TMindex
            theJob = 7 : Solnorix.processEntireFile("Indexing the TM") : If strBuild1 Is Nothing Then thisTMindex(0) = "" Else thisTMindex(0) = strBuild1.ToString
            thisTMindex(1) = SOH & SOH : updateTMIndex() : RefreshLenOfFile()

        Catch ex As Exception
        End Try
        ' Reached after a rebuild or any swallowed exception; puts back the block and the caller's
        ' file slot.
        dataBlock = tempDBD
        fnNb = fn1 : popFileVariables(fnNb, False)

    End Sub

    ''' <summary>
    ''' Moves pending entries from part 1 into part 0, stamps a 40-character header, and writes the
    ''' whole index to the .ltx file through slot 7.
    ''' </summary>
    Sub updateTMIndex()

        Dim pos As Integer, entry As String = "", fnwas As Integer, TMpath As String = ""

        If thisTMindex(1) Is Nothing Then thisTMindex(1) = SOH & SOH

        If catMinimalSetup And catMinimalUsesTM Then TMpath = getMinimalTM() Else TMpath = catTMfile
        If TMpath.Length < 1 Then Exit Sub

        fnwas = fnNb : fnNb = mtFnnb : RefreshLenOfFile()
        ' Only the part-0 merge and the reset both depend on this condition, since they share one
        ' single-line If.
        If thisTMindex(1).Length > 2 Then thisTMindex(0) = thisTMindex(0) & thisTMindex(1) : thisTMindex(1) = SOH & SOH

        'BUILD THE IDX FILE from the raw TMindex
        fnNb = 7 : If InStr(1, TMpath, ".txt", CompareMethod.Text) > 0 Then fileName(7, 0) = Replace(TMpath, ".txt", ".ltx", 1, -1, CompareMethod.Text) Else fileName(7, 0) = TMpath
        ' Header layout: current length left-aligned in characters 1 to 10, "v.702 " in characters
        ' 34 to 39, spaces elsewhere.
        entry = StrDup(40, " ")
        Mid(entry, 1, 10) = CStr(flObject(mtFnnb).bFileLenChars).PadRight(10, " "c)
        Mid(entry, 34, 10) = "v.702 " 'to distinguish it from 702a
        pos = InStr(thisTMindex(0), "v.")
        ' A "v." found at positions 33 to 36 is read as an existing header and overwritten in
        ' place; otherwise a new header is put in front, so saving twice does not stack headers.
        If pos > 32 And pos < 37 Then Mid(thisTMindex(0), 1, 40) = entry Else thisTMindex(0) = entry & thisTMindex(0)
        writeStringIntoFile(fileName(7, 0), thisTMindex(0)) : fileName(7, 0) = "" : fnNb = fnwas

    End Sub

    ''' <summary>
    ''' Replaces one memory tag-bracket pair with the pair the current document uses.
    ''' </summary>
    Sub updateTagsToCurrent(ByRef theSeg As String, thatTagLess As String, thatTagMore As String)
        theSeg = Replace(theSeg, thatTagLess, lessThan)
        theSeg = Replace(theSeg, thatTagMore, moreThan)
    End Sub

    ''' <summary>
    ''' A pair is converted only when it appears in the unit and lessThan does not already contain
    ''' its opening character.
    ''' </summary>
    Sub updateTextToCurrentTags(ByRef tmUnit As String)
        If tmUnit.IndexOf("⮜") > -1 Then If InStr(lessThan, "⮜") = 0 Then updateTagsToCurrent(tmUnit, "⮜", "⮞")
        If tmUnit.IndexOf("〈") > -1 Then If InStr(lessThan, "〈") = 0 Then updateTagsToCurrent(tmUnit, "〈", "〉")
        If tmUnit.IndexOf("〈") > -1 Then If InStr(lessThan, "〈") = 0 Then updateTagsToCurrent(tmUnit, "〈", "〉")
    End Sub

    Sub wrapWeHaveAHit(ByRef tmUnit As String, tmPtr As Long) 'through WeHaveAhit() verifies that the score is higher than it could be in the currently proposed match
        Dim lScore As Integer, tText As String 'local record of the score because our record can jump with the catProposedTarget
        If dataBlockHasDifferentTags Then updateTextToCurrentTags(tmUnit)
        WeHaveAHit(tmUnit, tmPtr, False)
        If catScore < 100 Then
            ' The tag-free retry runs only when the document segment carries tags or the unit
            ' holds "&tA" or "&fA" codes.
            If docSourceRawWithTags.Length <> docSourceRawNoTags.Length Or InStr(tmUnit, "&tA") + InStr(tmUnit, "&fA") > 0 Then
                tText = catProposedTarget : removeWFCTags(tmUnit) : lScore = catScore : catScore = 0 : WeHaveAHit(tmUnit, tmPtr, True)
                ' The lower of the two passes is discarded, so the retry can only raise the score.
                If catScore < lScore Then catScore = lScore : catProposedTarget = tText 'adding the W.F tags didn't improve the score
            End If
        End If
        If catScore < 75 Then Exit Sub
        catFoundTUs += 1
        If analysisCounters(10, 10) = 0 Then 'MAKES SENSE TO CREATE THIS LIST ONLY FOR INTERACTIVE SESSIONS
            ' 111 minus the score turns 75 to 100 into 36 down to 11, always two digits, so a
            ' lower key means a better match.
            catListOfTMmatches = catListOfTMmatches & CStr(111 - catScore) & vbTab & catProposedTarget & EndOfText & tmUnit & STX & CStr(tmPtr) & EOT
        End If
        If catScore > catTopRatedTU Then tmTargetRaw = catProposedTarget : catTopRatedTU = catScore 'used when we have perfect match

    End Sub

    ''' <summary>
    ''' Fields are tab-separated with the source in field 4 and the target in field 6; units with
    ''' fewer than seven fields score 0.
    ''' </summary>
    Sub WeHaveAHit(ByRef tmUnit As String, tmPtr As Long, ByVal ignoreTags As Boolean) 'sets catScore and catProposedTarget to the current record
        Dim pos As Integer = 0, StartFrom As Integer = 0, CurSource As String = ""
        Dim count As Integer, lenPass As Integer
        Dim wftarget As String = ""
        Dim curScore As Integer = 0, wfscore As Integer = 0
        Dim tmTarget As String = ""

        'convert the match to a two string subarray
        catProposedTarget = "" : tmTargetRaw = "" : catScore = 0
        pos = InStr(tmUnit, vbTab)
        ' A tab within the first three characters marks a leading line, which is dropped when its
        ' line break falls within the first seven characters.
        If pos > 0 And pos < 4 Then
            StartFrom = InStr(tmUnit, vbLf)
            If StartFrom = 0 Then StartFrom = InStr(tmUnit, vbCr)
            If StartFrom > 0 And StartFrom < 8 Then tmUnit = Mid(tmUnit, StartFrom + 1)
        End If
        If ignoreTags Then
            If InStr(tmUnit, "&tA") > 0 Then tmUnit = removeWFCTags(tmUnit)
            If InStr(tmUnit, "&fA") > 0 Then tmUnit = removeWFCTags(tmUnit)
        End If

        zh = Split(tmUnit, vbTab) : If zh.Length < 7 Then Exit Sub
        If zh(4) Is Nothing Then Exit Sub
        CurSource = Trim(zh(4))
        If zh(6) Is Nothing Then Exit Sub
        tmTarget = Trim(zh(6)) : tmTargetRaw = tmTarget
        If InStr(CurSource, "&nbsp;") > 0 Then CurSource = Replace(CurSource, "&nbsp;", Chr(160))
        If InStr(tmTarget, "&nbsp;") > 0 Then tmTarget = Replace(tmTarget, "&nbsp;", Chr(160))
        If CurSource.Length < 1 Or tmTarget.Length < 1 Then Exit Sub
        If Not ignoreTags Then
            CurSource = stripDownSegmentNoTagsNoNumbers(CurSource, True, 2)
            wftarget = stripDownSegmentNoTagsNoNumbers(tmTarget, True, 2)
        End If

        If ignoreTags Then
            ' Any memory source that begins with the document segment, ignoring case, scores 100
            ' at once.
            If InStr(1, CurSource, docSourceRaw, CompareMethod.Text) = 1 Then curScore = 100 : catScore = 100 : catProposedTarget = tmTarget : GoTo catRetain
        Else
            If InStr(1, CurSource, docSourceRawWithTags, CompareMethod.Text) = 1 Then curScore = 100 : catScore = 100 : catProposedTarget = tmTarget : GoTo catRetain
        End If

        ' Sources or segments under three characters cannot be split into chunks, so only an exact
        ' match, ignoring case, counts.
        If CurSource.Length < 3 Or docSourceRawNoTags.Length < 3 Then If StrComp(CurSource, docSourceRawNoTags, CompareMethod.Text) = 0 Then curScore = 100 : catScore = 100 : GoTo catRetain

        'process by strings of same lengths in each text
        pos = StartFrom : pos = InStr(pos + 1, tmUnit, vbTab) : If pos > 0 Then StartFrom = InStr(pos + 1, tmUnit, vbTab)
        If StartFrom = 0 Then StartFrom = tmUnit.Length + 1
        ' Chunk size is one seventh of the target length, rounded, with a minimum of 2; a
        ' 35-character target gives 5.
        lenPass = CInt(tmTarget.Length / 7) : If lenPass < 2 Then lenPass = 2
        pos = 1 : count = 0

        ' Each chunk of the memory source found in the document segment earns 3 of a possible 3; a
        ' 20-character source with chunks of 5 is tested at 1, 6, 11 and 16, so three hits give 9
        ' of 12, which is 75.
        Do
            count += 3
            If ignoreTags Then
                If InStr(1, docSourceRawNoTags, Mid(CurSource, pos, lenPass), CompareMethod.Text) > 0 Then curScore += 3
            Else
                If InStr(1, docSourceRawWithTags, Mid(CurSource, pos, lenPass), CompareMethod.Text) > 0 Then curScore += 3
            End If
            pos += lenPass
            If pos > CurSource.Length - 2 Then Exit Do
        Loop
        If count > 0 Then curScore = CInt(curScore / count * 100) Else curScore = 0
        pos = 1 : count = 0

        ' The same chunk test is run the other way, taking chunks from the document segment and
        ' looking for them in the memory source.
        Do
            count += 3
            If ignoreTags Then
                If InStr(1, CurSource, Mid(docSourceNoTags, pos, lenPass), CompareMethod.Text) > 0 Then wfscore += 3
            Else
                If InStr(1, CurSource, Mid(docSourceRawWithTags, pos, lenPass), CompareMethod.Text) > 0 Then wfscore += 3
            End If
            pos += lenPass
            If pos > docSourceRawNoTags.Length - 2 Then Exit Do
        Loop
        If count > 0 Then wfscore = CInt(wfscore / count * 100) Else wfscore = 0

        ' The two directions are averaged and capped at 99, so only the early exact cases reach
        ' 100.
        curScore = CInt((wfscore + curScore) / 2)
        If curScore > 99 Then curScore = 99

catRetain:
        ' Scores must be above 75, and the memory stops proposing after 50 found units.
        If curScore > 75 And catFoundTUs < 50 And tmTarget.Length > 0 Then
            If curScore > 100 Then curScore = 100
            catScore = curScore : catProposedTarget = tmTarget
            If analysisCounters(10, 10) = 0 Then substituteNumbers("&p")
            If InStr(catProposedTarget, "&tA") > 0 Then catProposedTarget = convertWFCtagsToXLIFF(catProposedTarget)
            ' Targets already listed skip the bonus below, which keeps repeated extractions from
            ' being ranked up again.
            If InStr(1, catListOfTMmatches, vbTab & catProposedTarget & EndOfText, CompareMethod.Text) = 0 Then 'need to remove duplications in XLIFF extractions
                If catScore < 92 Then 'we verify how many words from source appear in the doc source
                    ' For scores under 92, each third of the source found in the document adds 1;
                    ' a 30-character source tests the slices at 1, 10 and 20, 10 characters each,
                    ' so 91 can become 94.
                    pos = CInt(CurSource.Length / 3)
                    If InStr(1, docSourceRawNoTags, Mid(CurSource, 1, pos), CompareMethod.Text) > 0 Then curScore += 1
                    If InStr(1, docSourceRawNoTags, Mid(CurSource, pos, pos), CompareMethod.Text) > 0 Then curScore += 1
                    If InStr(1, docSourceRawNoTags, Mid(CurSource, pos * 2, pos), CompareMethod.Text) > 0 Then curScore += 1
                    catScore = curScore
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the position of the number in the target, or 0, and on a match swaps MemSourceNumber
    ''' for the target's own spelling, for example "1.000" against "costs 1,000" gives 7 and
    ''' "1,000".
    ''' </summary>
    Function NumericFoundIn(MemTarget As String, ByRef MemSourceNumber As String) As Integer
        ' verifies if the number/reference in the source memory string exists in the target memory string to collaborate the match.
        ' if it does, changes the memory number match into the target memory number match so that substitution is made on userTarget.
        ' otherwise substitution will be made on userSource
        Dim pos As Integer, ndx As Integer, intCnt As Integer, memNum As String = "", origTarget As String = "", memDelim As String = ""
        Dim changed As Boolean
        memDelim = ", .:  -/" & Chr(160)
        ' Numbers holding none of the separators , . : / no-break space or hyphen return 0 right
        ' away.
        If Not MemSourceNumber Like "*[,.:/" & Chr(160) & "]*" Then If InStr(MemSourceNumber, "-") = 0 Then pos = 0 : Exit Function
        memNum = MemSourceNumber
        changed = False
        For ndx = 1 To Len(memNum)
            ' Separators become spaces one for one, so lengths match and a position in the
            ' normalized text is valid in the original.
            If InStr(memDelim, Mid(memNum, ndx, 1)) > 0 Then Mid(memNum, ndx, 1) = " " : changed = True
        Next
        If Not changed Then pos = 0 : Exit Function
        origTarget = MemTarget
        changed = False
        For ndx = 1 To Len(memDelim)
            intCnt = 0
            ' MemTarget is a local copy; at most 16 of each separator are replaced, and for the
            ' space separator the loop rewrites the same space until it hits that limit.
            While InStr(MemTarget, Mid(memDelim, ndx, 1)) > 0 And intCnt < 16
                intCnt += 1
                changed = True
                Mid(MemTarget, InStr(MemTarget, Mid(memDelim, ndx, 1)), 1) = " "
            End While
        Next
        If Not changed Then pos = 0 : Exit Function
        pos = InStr(MemTarget, memNum)
        If pos > 0 Then MemSourceNumber = Mid(origTarget, pos, Len(MemSourceNumber))
        NumericFoundIn = pos
    End Function

End Module
