' Finds translation-memory matches for the current source segment and stores them as tagged
' strings in tmTUs. Local matches come from two in-memory index strings, and remote ones come over
' an HTTP channel. getTMmatches builds a character signature of the segment and resets the shared
' scanTMcache/scanTMidx de-duplication buffer. It then calls ScanTmIndex with the whole signature
' and afterwards with overlapping windows of it. ScanTmIndex filters and scores index hits, reads
' each stored segment from the file and passes accepted lines to wrapWeHaveAHit, and getTMmatches
' then copies the sorted Chr(4)-separated catListOfTMmatches into free tmTUs slots.
Imports System.Text.RegularExpressions
Imports System.Text
Imports System.Net.Http

Imports Microsoft.Win32

Partial Public Module catTool

    ''' <summary>
    ''' Searches thisTMindex(0) and then thisTMindex(1) for segSignature. After each hit it reads
    ''' the first Chr(1) that follows, then the two characters after that Chr(1) as a file position.
    ''' It also reads a third character whose high byte is compared with the signature length and
    ''' whose low byte with the segment length.
    ''' </summary>
    Public Sub ScanTmIndex(ByVal segSignature As String)
        ' Any runtime error is ignored and execution continues with the next statement.
        On Error Resume Next

        Dim i, j, k As Integer
        Dim dz As Integer = 0
        Dim dw As Integer
        Dim segNumbersInSegA As Long
        Dim locationNumbersInSegA As Integer
        Dim m1, tuScore As Double
        Dim maxLookUps As Integer
        Dim catMatchesLimit As Integer

        Dim catAddMatch As String = ""
        Dim catThisCandidate As String = ""
        Dim lookUpCount As Integer
        Dim catSaveMatchNumbers As Integer

        ' At most 1800 index hits are examined, and the scan stops once more than 600 lines have
        ' gone to wrapWeHaveAHit.
        maxLookUps = 1800
        catMatchesLimit = 600

        If Len(segSignature) < 2 Then Exit Sub
        lookUpCount = 0
        ' Each signature is written at scanTMidx with a blank after it, so " sig " marks one
        ' already searched and a repeat call returns at once; entries stop near the
        ' 10000-character buffer size.
        If InStr(scanTMcache, " " & segSignature & " ") = 0 And scanTMidx < 9990 Then
            Mid$(scanTMcache, scanTMidx) = segSignature
            scanTMidx = scanTMidx + segSignature.Length + 2
        Else
            Exit Sub
        End If
        i = 1
        Do
            ' dz selects the index: when index 0 has no further hit the search restarts at
            ' position 1 of index 1, and when that is exhausted the loop ends.
            dw = InStr(i, thisTMindex(dz), segSignature)
            If dw = 0 Then
                If dz = 1 Then Exit Do
                i = 1 : dz = 1
                dw = InStr(i, thisTMindex(1), segSignature)
            End If
            If dw < 1 Then Exit Do
            locationNumbersInSegA = InStr(dw, thisTMindex(dz), Chr(1))
            segNumbersInSegA = 0
            ' The next search starts past this hit, so each occurrence is visited once whatever
            ' the filters below decide.
            i = dw + segSignature.Length
            ' Str puts a blank before positive numbers, so " 123 " marks an entry already scored
            ' during this lookup, and such entries are dropped.
            If InStr(scanTMcache, Str(locationNumbersInSegA) & " ") > 0 Then locationNumbersInSegA = 0
            If locationNumbersInSegA > 1 And locationNumbersInSegA < Len(thisTMindex(dz)) - 2 Then
                ' AscW reads only the first of the two characters, and its high byte k is the
                ' stored signature length; signatures under 8 allow a difference of 2, longer ones
                ' 8.
                j = AscW(Mid(thisTMindex(dz), locationNumbersInSegA + 3, 2))
                k = j \ 256
                If catSignatureLength < 8 Then
                    If Math.Abs(catSignatureLength - k) > 2 Then dw = 0 : locationNumbersInSegA = 0
                Else
                    If Math.Abs(catSignatureLength - k) > 8 Then dw = 0 : locationNumbersInSegA = 0
                End If
                ' Only when that byte is under 4 is the low byte checked against catSegLength: the
                ' ratio must lie in 0.65–1.35, or in 0.5–2 when both are under 3. For example,
                ' 10/8 passes but 10/6 fails.
                If locationNumbersInSegA > 0 And k < 4 Then
                    k = j Mod 256
                    If k > 0 Then
                        m1 = catSegLength / k
                        If m1 < 0.65 Or m1 > 1.35 Then
                            If catSegLength < 3 And k < 3 Then
                                If m1 < 0.5 Or m1 > 2 Then dw = 0 : locationNumbersInSegA = 0
                            Else
                                dw = 0 : locationNumbersInSegA = 0
                            End If
                        End If
                    End If
                End If
            Else
                dw = 0 : locationNumbersInSegA = 0
            End If
            ' The position is decoded only when Chr(1) lies within 33 characters of the hit, as
            ' two characters offset by 33 in base 65501 (high*65501 + low).
            If locationNumbersInSegA > 1 Then
                If locationNumbersInSegA < dw + 33 Then
                    segNumbersInSegA = (AscW(Mid(thisTMindex(dz), locationNumbersInSegA + 1, 1)) - 33) * 65501
                    segNumbersInSegA = segNumbersInSegA + (AscW(Mid(thisTMindex(dz), locationNumbersInSegA + 2, 1)) - 33)
                End If
            End If
            tuScore = 0
            ' The position must fall between 10 and the file length plus 1000, otherwise tuScore
            ' stays 0 and the hit is only counted.
            If segNumbersInSegA > 10 And segNumbersInSegA < flObject(mtFnnb).bFileLenChars + 1000 Then
                j = dw
                ' k is the stored signature from the hit up to its Chr(1), without a leading
                ' Chr(2) or trailing Chr(1). The first score is the shorter length over the
                ' longer, so 7 against 10 gives 0.7.
                If AscW(segSignature) = 2 Then j = InStrRev(thisTMindex(dz), Chr(2), dw)
                k = locationNumbersInSegA - j
                If dw > 0 And k > 0 And k < 40 Then
                    If AscW(Mid(thisTMindex(dz), dw, 1)) = 2 Then dw += 1
                    If AscW(Mid(thisTMindex(dz), dw + k - 1, 1)) = 1 Then k -= 1
                    If k > 0 Then
                        If k <= catSignatureLength Then
                            tuScore = k / catSignatureLength
                        Else
                            tuScore = catSignatureLength / k
                        End If
                    End If
                End If
                ' The second score counts characters of each signature found anywhere in the
                ' other, divided by both lengths summed (after the second loop k is candidate
                ' length plus one). For example, abcdef against abcdeg gives 10/12 ≈ 0.83, with no
                ' length penalty.
                If tuScore > 0.6 Then
                    catThisCandidate = Mid(thisTMindex(dz), dw, k)
                    tuScore = 0 : j = 0
                    For k = 1 To catSignatureLength
                        If InStr(catThisCandidate, Mid(segSignature, k, 1)) > 0 Then j += 1 'score for the match of the candidate
                    Next k
                    For k = 1 To Len(catThisCandidate)
                        If InStr(segSignature, Mid(catThisCandidate, k, 1)) > 0 Then j += 1 'score for a match of the Source
                    Next k
                    k += (catSignatureLength - 1)
                    tuScore = j / k
                    j = Math.Abs(catSignatureLength - Len(catThisCandidate))
                    If j > 0 Then tuScore = tuScore - (j / k) 'give a penalty
                    If catSignatureLength < 6 Then
                        If tuScore < 0.4 Then tuScore = 0
                    Else
                        If tuScore < 0.5 Then tuScore = 0
                    End If
                End If
            End If
            If tuScore > 0 Then
                ' Recording the entry position stops later signatures of this lookup from scoring
                ' the same entry again.
                Mid(scanTMcache, scanTMidx) = Str(locationNumbersInSegA) & " "
                scanTMidx = scanTMidx + Len(Str(locationNumbersInSegA)) + 1
                ' The position is moved back 4 characters; if no line feed appears after character
                ' 48 of 1000, a 32000-character block is read instead.
                segNumbersInSegA = segNumbersInSegA - 4
                readBinaryTextRaw(segNumbersInSegA, 1000, catAddMatch)
                If InStr(48, catAddMatch, vbLf) = 0 Then
                    readBinaryTextRaw(segNumbersInSegA, 32000, catAddMatch)
                End If
                ' The text is realigned to a line feed followed by "2" within 64 characters, or
                ' else past a line feed within 8. segNumbersInSegA moves by the same amount so the
                ' position stays in step with the text.
                j = InStr(catAddMatch, vbLf & "2")
                If j > 0 And j < 64 Then
                    catAddMatch = Mid(catAddMatch, j + 1)
                    segNumbersInSegA = segNumbersInSegA + j
                End If
                If j = 0 Then
                    j = InStr(catAddMatch, vbLf) 'could be a hard return at the start
                    If j > 0 And j < 8 Then
                        catAddMatch = Mid(catAddMatch, j + 1)
                        segNumbersInSegA = segNumbersInSegA + j
                    End If
                End If
                j = 1 'this is to remove funny characters at the start of the segment
                Do Until InStr(Chr(10) & Chr(13) & Chr(9) & " " & Chr(160), Mid(catAddMatch, j, 1)) = 0 Or j = 32
                    If InStr("0123456789xX", Mid(catAddMatch, j, 1)) > 0 Then Exit Do
                    j += 1 : segNumbersInSegA = segNumbersInSegA + 1
                Loop
                If j > 1 Then catAddMatch = Mid(catAddMatch, j)
                ' Line ends are searched from character 24 on. k becomes the carriage return when
                ' it precedes the line feed, or 0 when no carriage return exists, so a line passes
                ' only when both follow.
                k = InStr(24, catAddMatch, vbLf)
                j = InStr(24, catAddMatch, Chr(13))
                If j > 0 And j < k Or j = 0 Then k = j
                If k > 1 Then
                    ' Only lines starting with "2" or "1" are reported, together with the adjusted
                    ' file position.
                    If InStr(catAddMatch, "2") = 1 Or InStr(catAddMatch, "1") = 1 Then
                        wrapWeHaveAHit(Mid(catAddMatch, 1, k - 1), segNumbersInSegA)
                        catSaveMatchNumbers = catSaveMatchNumbers + 1
                        If catSaveMatchNumbers > catMatchesLimit Then Exit Do
                    End If
                End If
            End If
            ' Every hit counts toward the limit, accepted or not.
            lookUpCount += 1
            If lookUpCount > maxLookUps Then Exit Do
        Loop
    End Sub

    ''' <summary>
    ''' Produces the comparison form of a segment: quotes normalised, tags and placeholders removed,
    ''' no-break spaces made plain and number runs replaced, then trimmed. It also sets the shared
    ''' segHasNumbers flag.
    ''' </summary>
    Public Function stripDownSegmentNoTagsNoNumbers(ByVal theSeg As String, Optional ByVal keepTags As Boolean = False, Optional ByVal theRank As Integer = 0) As String

        If theSeg Is Nothing Then
            Return ""
        End If
        If theSeg.Length < 2 Then Return theSeg
        ' Segments over 1024 characters are cut to their first 512.
        If theSeg.Length > 1024 Then theSeg = Mid(theSeg, 1, 512) ' best we can do!
        SimpleQuotesDashesApostrophes(theSeg)
        If InStr(theSeg, lessThan) > 0 Then theSeg = removePlusToolsTags(theSeg, False)
        ' &t#; and &t9; become spaces, and with keepTags the other &t placeholders remain.
        If InStr(theSeg, "&t") > 0 Then 'interpret special characters and then delete placeholders
            If InStr(theSeg, "&t#;") > 0 Then theSeg = Replace(theSeg, "&t#;", " ")
            If InStr(theSeg, "&t9;") > 0 Then theSeg = Replace(theSeg, "&t9;", " ")
            If Not keepTags Then theSeg = removeWFCTags(theSeg)
        End If
        If InStr(theSeg, "&f") > 0 Then DeleteTagsFromString(theSeg, "f=")
        If InStr(theSeg, Chr(160)) > 0 Then theSeg = Replace(theSeg, Chr(160), " ")
        ' A single Replace pass halves runs of blanks, so three spaces become two.
        If InStr(theSeg, Space(2)) > 0 Then theSeg = Replace(theSeg, Space(2), " ")
        ' The first digit found sends the whole segment to makeSegRawNoNumbers with the same
        ' keepTags and theRank.
        segHasNumbers = False
        For Each findNumber As Char In "0123456789"
            If theSeg.IndexOf(findNumber) > -1 Then
                segHasNumbers = True
                theSeg = makeSegRawNoNumbers(theSeg, keepTags, theRank)
                Exit For
            End If
        Next
        Return theSeg.Trim
    End Function

    ''' <summary>
    ''' Replaces each run of listOfNumbers characters, in order, with &amp;pA;, &amp;pB; and so on;
    ''' with recordTags, row n of regularTags gets the number text in column rank and the
    ''' placeholder in rank+1. "page 12 of 3" becomes "page &amp;pA; of &amp;pB;" if digits are
    ''' listed.
    ''' </summary>
    Public Function makeSegRawNoNumbers(ByVal theSeg As String, ByVal recordTags As Boolean, ByVal rank As Integer) As String
        Dim startScan As Integer = 1
        Dim numberTagCount, j As Integer
        Dim numberTxt As String = ""

        numberTagCount = 0

        If zg.Length < 90 Then ReDim zg(99)
        ' strBuild0 keeps the unaltered text for reading runs while theSeg is rewritten.
        strBuild0 = New System.Text.StringBuilder(theSeg)

        For Each numberC As Char In theSeg
            ' j ends each run at the 0-based index of its first non-number character, which equals
            ' the 1-based position of the run's last character, so characters already read are
            ' skipped.
            If startScan > j Then
                If InStr(listOfNumbers, numberC) > 0 Then ' make a number string
                    numberTxt = strBuild0(startScan - 1)
                    For j = startScan To strBuild0.Length - 1
                        If InStr(listOfNumbers, strBuild0(j)) = 0 Then Exit For
                        numberTxt = numberTxt & strBuild0(j)
                    Next j
                    ' Only the first case-insensitive occurrence is replaced, and the counter
                    ' advances even when nothing was found; scanning stops after 31 runs.
                    If InStr(1, theSeg, numberTxt, CompareMethod.Text) > 0 Then
                        theSeg = Replace(theSeg, numberTxt, "&p" & Chr(65 + numberTagCount) & ";", , 1, CompareMethod.Text)
                        If recordTags Then
                            regularTags(numberTagCount, rank + 1) = "&p" & Chr(65 + numberTagCount) & ";"
                            regularTags(numberTagCount, rank) = numberTxt
                        End If
                    End If
                    numberTagCount += 1
                    If numberTagCount > 30 Then Exit For
                End If
            End If
            startScan += 1
        Next
        ' Values left in the row after the last placeholder, and in the next row, are cleared in
        ' both columns.
        If recordTags And numberTagCount < 30 Then
            If regularTags(numberTagCount, rank).Length > 0 Then
                regularTags(numberTagCount, rank) = "" : regularTags(numberTagCount + 1, rank) = ""
            End If
            If regularTags(numberTagCount, rank + 1).Length > 0 Then
                regularTags(numberTagCount, rank + 1) = "" : regularTags(numberTagCount + 1, rank + 1) = ""
            End If
        End If
        Return theSeg ' altered or not
    End Function

    ''' <summary>
    ''' Sends command 5 with docSourceWFCTags over the remote channel and stores each returned unit,
    ''' prefixed "RT" and its three-character score, from the first empty tmTUs slot on.
    ''' </summary>
    Public Sub getRemoteTMmatches(ByVal onlyExact As Boolean, ByRef remoteGlossaryTerms As String)
        Dim j, k, m As Integer
        Dim t As String = ""

        ' A status below -1 means the channel is unusable; past this check, fileBlockSize is set
        ' to 20000000 on every path.
        If flObject(mtChannel).bStatus < -1 Then Exit Sub

        If flObject(mtChannel).bHttpClient Is Nothing Then openWFSconnection()
        If flObject(mtChannel).bHttpClient Is Nothing Or flObject(mtChannel).bStatus < -1 Then
            fileBlockSize = 20000000
            Exit Sub
        End If
        t = postCommandWFR(5, docSourceWFCTags)

        'Note: glossary terms could be part of what is returned
        k = InStr(t, Chr(16))
        ' Anything after Chr(16) goes back through remoteGlossaryTerms and is cut from the TM
        ' part.
        If k > 0 Then
            remoteGlossaryTerms = Mid(t, k + 1)
            t = Mid(t, 1, k - 1)
        End If
        ' k becomes the first empty slot among tmTUs(0) to (22), or stays 0 when all are filled.
        k = 0
        For j = 0 To 22
            If Len(tmTUs(j)) < 1 Then
                k = j
                Exit For
            End If
        Next j

        ' The list starts and ends with a tab, so a target can be found as tab+text+tab.
        catListOfRemoteTargets = vbTab
        ' A reply starting "000" or shorter than 17 characters is treated as no result.
        If InStr(t, "000") = 1 Then GoTo endOfGettingRemoteMT
        If Len(t) < 17 Then GoTo endOfGettingRemoteMT
        t = Replace(t, vbLf, "")
        ' Each line holds a three-character score and tab-separated fields; field 6 is the target,
        ' converted to XLIFF tags and placed before Chr(3) and the raw remainder.
        zh = Split(t, vbCr)
        For j = 0 To zh.Length - 1
            m = safeIntVal(Mid(zh(j), 1, 3))
            zg = Split(Mid(zh(j), 4), vbTab)
            If catRemoteInitialTU.Length < 1 Then catRemoteInitialTU = Mid(zh(j), 4)

            If zg.Length > 6 Then
                tmTUs(k) = "RT " & Mid(zh(j), 1, 3) & convertWFCtagsToXLIFF(zg(6)) & Chr(3) & Mid(zh(j), 4)
                k += 1
                catListOfRemoteTargets = catListOfRemoteTargets & zg(6) & vbTab
            End If
        Next j
endOfGettingRemoteMT:

        fileBlockSize = 20000000

    End Sub


    ''' <summary>
    ''' Runs the local lookup on the lowercased docSourceRawNoTags and finally moves sorted matches
    ''' from catListOfTMmatches into tmTUs; with onlyExact it stops after the whole-signature
    ''' search.
    ''' </summary>
    Public Sub getTMmatches(ByVal onlyExact As Boolean)
        Dim i, m, j, k, n As Integer
        Dim catTMs As String = ""
        Dim thisCandidate As String = ""
        Dim segCandidates As String = ""
        Dim trySingles As Boolean = True

        If docSourceRawNoTags.Length < 1 Then Exit Sub ' nothing to match

        catSegLength = docSourceRawNoTags.Length
        SegmentSignatureTM(docSourceRawNoTags.ToLower, -1)
        catTMs = strBuild3.ToString
        catSignatureLength = catTMs.Length

        ' The buffer must be blanked before any ScanTmIndex call; scanTMidx starts at 2 so
        ' position 1 stays a blank before the first entry.
        If Len(scanTMcache) = 10000 Then
            Mid(scanTMcache, 1, 10000) = Space(10000)
        Else
            scanTMcache = Space(10000)
        End If
        scanTMidx = 2
        If catSignatureLength < 2 Then Exit Sub

        ' A two-character signature is searched once with end marker Chr(1) and once with start
        ' marker Chr(2), and no windows are tried.
        If catSignatureLength = 2 Then
            ScanTmIndex(catTMs & Chr(1))
            ScanTmIndex(Chr(2) & catTMs)
            trySingles = False
        Else
            ScanTmIndex(catTMs)
        End If

        If onlyExact And tmTUs(0).Length > 0 Then Exit Sub

        If catTopRatedTU > 90 Then
            If catFoundTUs > 10 Then trySingles = False
        End If
        If onlyExact Then Exit Sub

        ' From 9 characters on, k = 2 + Int(length/5) is kept within 4–12 and m = k - k\2. For
        ' example, length 20 gives k = 6, m = 3, and length 9 gives 3, which is raised to 4, with
        ' m = 2.
        Select Case catTMs.Length
            Case 1, 2
                k = 1 : m = 1
            Case 3
                k = 2 : m = 1
            Case 4, 5
                k = 2 : m = 2
            Case 6, 7
                k = 3 : m = 2
            Case 8
                k = 4 : m = 2
            Case Else
                k = 2 + Int(catTMs.Length / 5)
                If k > 12 Then k = 12
                If k < 4 Then k = 4
                m = k - (k \ 2)
        End Select

        'Now explore the idea of looking for something extra
        i = 1
        ' The first window gets Chr(2) in front and one reaching the end gets Chr(1), so they
        ' match only where the index holds those characters.
        Do While i + k <= catTMs.Length + 1 And trySingles = True
            segCandidates = Mid(catTMs, i, k)
            If i + k > catTMs.Length Then segCandidates = segCandidates & Chr(1)
            If i = 1 Then segCandidates = Chr(2) & segCandidates
            ScanTmIndex(segCandidates)

            If onlyExact And tmTUs(0).Length > 0 Then Exit Sub
            i += m
            ' The window search ends after more than 100 units, after 50 with a top rating above
            ' 94, or past three quarters of the signature once catScore exceeds 95.
            If catFoundTUs > 12 Then
                If catTopRatedTU > 94 And catFoundTUs > 49 Then Exit Do
                If catFoundTUs > 100 Then Exit Do
            End If
            If i > catTMs.Length * 0.75 And catScore > 95 Then Exit Do
        Loop
        ' With little found, the last k - Int(k*0.49) characters plus Chr(1) are tried once; for k
        ' = 6 that is 4 characters.
        If catScore < 80 And catFoundTUs < 2 Then
            i = k - Int(k * 0.49)
            If i > 1 Then
                segCandidates = Right(catTMs, i) & Chr(1)
                ScanTmIndex(segCandidates)
            End If
        End If
        ' An ascending sort orders entries by their three-digit prefix, and only the first ten
        ' sorted elements, empty ones included, are examined.
        If InStr(catListOfTMmatches, Chr(4)) > 0 Then
            j = 0
            For i = 0 To 22
                If Len(tmTUs(i)) < 1 Then
                    j = i
                    Exit For
                End If
            Next i
            zh = Split(catListOfTMmatches, Chr(4))
            Array.Sort(zh)
            For n = 0 To zh.Length - 1
                If n > 9 Then Exit For
                If Len(zh(n)) > 5 Then
                    i = InStr(zh(n), Chr(3))
                    If i > 1 Then
                        ' The shown score is the prefix minus 111 without sign, so 016 gives 95.
                        ' Text between the first tab and Chr(3) is converted to XLIFF, and text
                        ' after Chr(3) is kept raw.
                        k = Val(Mid(zh(n), 1, 3)) - 111
                        zg = Split(Mid(zh(n), i + 1) & StrDup(6, vbTab), vbTab)
                        ' The target shown is the one proposed (catProposedTarget), with the segment's numbers.
                        tmTUs(j) = "TM " & Math.Abs(k).ToString.PadLeft(3, " "c) & convertWFCtagsToXLIFF(Mid(zh(n), InStr(zh(n), vbTab) + 1, i - InStr(zh(n), vbTab) - 1)) & Chr(3) & Mid(zh(n), i + 1)
                        j += 1
                    End If
                End If
            Next n
        End If
    End Sub

End Module
