' These routines turn Word Open XML paragraph markup into XLIFF trans-units, queue the
' translatable text for machine translation, and later pair source sentences with the MT output.
' segmentOpenXML drives segmentation. It calls preserveSpacesInRuns, blankOutPairedTags and
' findSegmentInOpenXmlParagraph, writes all non-text markup as "<!--WFX...XFW-->" skeleton
' comments, and appends "{1xxx}" paragraph markers to originalDocToMT. align2docs splits the
' cleaned source and the translated target on those same markers and pairs their lines into
' tab-separated records. translateBlob feeds a text blob through MT in chunks on channel slot 20.
' The routines share module-level state, notably zh (used both as a tag-pattern list and as a
' sentence array), docId, docParId, strBuild3 and mtChannel.
Imports System.Text

Partial Public Module catTool

    ''' <summary>
    ''' Pairs source and MT target line by line inside each "{NNNN}" paragraph block, starting at
    ''' the first marker found in the target. The pairs are appended to the file named by
    ''' makeAliFileName and to cacheMT for the current channel.
    ''' </summary>
    Public Sub align2docs(strSource As String, strTarget As String)
        Dim parStart As Integer = 0
        Dim startLoc As Integer
        Dim k As Integer = 0
        Dim l As Integer
        Dim n As Integer
        Dim counter As Integer = 0
        Dim strT As String = ""
        Dim alignedText As String = ""
        ' A target that starts with "MT " is first reduced to its text by getTargetFromMtedTU.
        If InStr(strTarget, "MT ") = 1 Then strTarget = getTargetFromMtedTU(strTarget)
        ' strBuild3 collects the aligned pairs, so it must start empty for each call and is
        ' emptied again after writing.
        strBuild3 = New System.Text.StringBuilder("") 'cleaning the cache
        removeMTParagraphs(strSource)
        convertJsonHTML(strSource)
        convertXml2Text(strSource, True)
        SimpleQuotesDashesApostrophes(strSource)
        removeMTParagraphs(strTarget)
        ' Scans for the first "{" whose matching "}" follows within 7 characters and whose first
        ' four characters are digits not starting with zero. The marker's value minus 1000 becomes
        ' the first paragraph to align. For example, "{1042}" gives a docParId of 42.
        Do While k < 9999 'this loop finds where docId starts
            parStart = InStr(parStart + 1, strTarget, "{") 'look for "{"
            If parStart = 0 Then
                Exit Do
            Else
                n = InStr(parStart + 1, strTarget, "}") 'look for the subsequent "}"
                If n > parStart And n < parStart + 8 Then 'if they are close enough then
                    If Mid(strTarget, parStart + 1, 4) Like "[1-9][0-9][0-9][0-9]" Then
                        k = k + 1
                        l = safeIntVal(Mid(strTarget, parStart + 1, 4)) 'try to get tag's id 
                        ' A 9999 tag passes the Like test but fails this range check, so k still
                        ' counts it and the scan continues.
                        If l > 999 And l < 9999 Then 'check if it is within the accepted range
                            docParId = l - 1000  'if so then we found where to start aligning
                            Exit Do
                        End If
                    End If
                End If
            End If
        Loop
        ' If no marker-shaped tag was seen at all, alignment starts at paragraph 1.
        If k = 0 Then docParId = 1 ' doc Id most probably not present, i.e. id=1 
        ' Locates the previous paragraph's marker. When it is found, n is placed 8 past it so that
        ' the Mid at n-1 starts one character after the 6-character tag. When it is missing, n is
        ' 2, so the Mid starts at character 1.
        n = InStr(strSource, "{" & (docParId + 1000 - 1) & "}") 'position of last word of previous paragraph source
        If n = 0 Then n = 2 Else n = n + 8 'n is possible beginning of filtered par or doc
        k = InStr(strTarget, "{" & (docParId + 1000 - 1) & "}") 'position of last word of previous paragraph target
        ' In the target, k-2 is later used as the start, so 3 means character 1 and k+8 means the
        ' character right after the tag.
        If k = 0 Then k = 3 Else k = k + 8 'k is possible beginning of filtered par or doc

        ' This loop ends only through the counter check below. Each pass advances docParId by one,
        ' whether or not a block was found.
        Do

            If n > 1 Then startLoc = InStr(n, strSource, "{" & (docParId + 1000) & "}") Else startLoc = 0 'source pAr
            If k > 1 Then l = InStr(k, strTarget, "{" & (docParId + 1000) & "}") Else l = 0  'target pAr
            ' Both markers must be present to pair a block. Source text runs from n-1 up to just
            ' before its marker, and target text runs from k-2 to two characters before its
            ' marker.
            If startLoc > 0 And l > 0 And n > 1 And k > 2 Then 'if pAr tag is found both in source and target

                strT = Mid(strSource, n - 1, startLoc - n + 1)
                trimWhiteSpaces(strT, "")
                zh = Split(strT, vbCr) 'source sentences
                '******* if a sentence uses a "{pAr}" for segment tags then k and l must be corrected
                If k > 4 Then
                    ' If one of the two characters at k-4 is lessThan, the target start moves back
                    ' one character so that a preceding tag boundary is not cut.
                    If InStr(Mid(strTarget, k - 4, 2), lessThan) > 0 Then k = k - 1
                End If
                strT = Mid(strTarget, k - 2, l - k + 1)
                trimWhiteSpaces(strT, "")
                zg = Split(strT, vbCr) 'target sentences
                ' Lines are paired by index only. Extra lines on either side are dropped, and a
                ' pair is kept only when both lines are longer than one character after trimming.
                For m = 0 To zh.Length - 1
                    If m > zg.Length - 1 Then Exit For
                    trimWhiteSpaces(zh(m), "")
                    trimWhiteSpaces(zg(m), "")
                    If Len(zh(m)) > 1 And Len(zg(m)) > 1 Then
                        strBuild3.Append(zh(m) & vbTab & zg(m) & vbCrLf) 'cache is in memory
                    End If
                Next
                ' The searches for the next block resume 10 characters past each marker.
                n = startLoc + 10
                k = l + 10
            Else
                ' counter grows only on passes that reach this branch with n already zero. After
                ' 26 such passes the loop stops.
                If n = 0 Then counter = counter + 1 'counter increments if no pAr id found in source
                If counter > 25 Then Exit Do 'source pAr's not found
                ' When n is zero, InStr starts at 1, so both searches restart from the top for the
                ' current marker. The next pass then reads from that marker toward the following
                ' one.
                n = InStr(n + 1, strSource, "{" & docParId + 1000 & "}")
                k = InStr(k + 1, strTarget, "{" & docParId + 1000 & "}")
            End If
            docParId = docParId + 1 'we go to the next paragraph
        Loop
        strT = makeAliFileName(fileName(fnNb, 0))
        readFileIntoString(strT, alignedText, "")
        ' A missing or near-empty file gets the header line; otherwise the new pairs are appended
        ' to the existing content.
        If alignedText.Length < 2 Then alignedText = "PlusTools post-MT alignment." & vbCrLf & strBuild3.ToString Else alignedText &= vbCrLf & strBuild3.ToString
        ' Above one million characters, everything before character 500000 is discarded and the
        ' header is put back in front.
        If alignedText.Length > 1000000 Then alignedText = "PlusTools post-MT alignment." & vbCrLf & Mid(alignedText, 500000)
        writeStringIntoFile(strT, alignedText)
        strBuild3 = New System.Text.StringBuilder("") 'cleaning the cache
        ' The whole file content, not just the new pairs, is appended to the channel's MT cache.
        cacheMT(mtChannel) &= alignedText
    End Sub

    ''' <summary>
    ''' Overwrites every paired tag whose pattern is listed in zh with ChrW(6) characters of the
    ''' same length. Because the length is unchanged, positions in parCopy still match the original
    ''' text. zh must end with an empty entry, and at most 256 replacements are made across all
    ''' patterns.
    ''' </summary>
    Public Sub blankOutPairedTags(ByRef parCopy As String)
        Dim tagCount As Integer = 0
        Dim parId As Integer = 0
        Dim tS As String = ""
        Do While Len(zh(parId)) > 0
            If InStr(parCopy, zh(parId)) > 0 Then
                tS = grabPairedTag(parCopy, zh(parId), 0, 1, False)
                Do While tS.Length > 0 And tagCount < 256 And parCopy.Length > 0
                    ' Replace changes every copy of the grabbed tag text at once, and the next
                    ' grab then finds the next distinct pair.
                    If InStr(parCopy, tS) > 0 Then parCopy = Replace(parCopy, tS, StrDup(tS.Length, ChrW(6)))
                    tS = grabPairedTag(parCopy, zh(parId), 0, 1, False)
                    tagCount = tagCount + 1
                Loop
            End If
            parId = parId + 1
            If parId > zh.Length Then Exit Sub
        Loop
    End Sub

    ''' <summary>
    ''' Builds the XLIFF for one w:p paragraph. Markup before the first run and after the last run
    ''' closes becomes skeleton comments. Each sentence becomes its own trans-unit with an empty
    ''' target, and untranslatable text becomes one trans-unit typed "untranslatable". The result is
    ''' returned in segmentedPar, which keeps whatever was built if an exception occurs.
    ''' </summary>
    Public Sub segmentOpenXML(thePar As String, ByRef segmentedPar As String)
        Dim endSegPos As Integer = 0
        Dim p As Integer
        Dim k As Integer = 0
        Dim ki As Integer
        Dim newSeg As Boolean
        Dim theSegment As String = ""
        Dim segId As Integer = 1
        Dim translatableSegment As Boolean
        Dim originalPar As String = ""
        Dim headTag As String = ""
        Dim tailTag As String = ""
        Dim strBuild5 As New StringBuilder
        Dim hasMtedSegments As Boolean = False
        Dim parCopy4Reference As String = ""

        thePar = thePar.Trim(unPrint)
        ' CR and LF are rewritten through ListReplace before any tag searching.
        If InStr(thePar, vbCr) + InStr(thePar, vbLf) > 0 Then ListReplace(thePar, ",^013^010:,^013:,^010:,:", CompareMethod.Binary) 'replace invalid or problematic xml characters with tags
        originalPar = thePar
        segmentedPar = "" 'this is the result of current segmentation
        translatableSegment = False
        Try
            removeRedundantAttributes(thePar, translatableSegment)
            p = instrTag(1, thePar, "<w:r", 0)
            ki = 0
            If p > 0 Then ki = instrTag(1, thePar, "<w:t", 0)
            ' With no run or no text element, the whole paragraph is emitted as a single skeleton
            ' comment and no trans-unit is created.
            If ki = 0 Then 'join() cannot segment this txt!
                segmentedPar = "<!--WFX" & thePar & "XFW-->" & vbCrLf
                Exit Sub
            End If
            headTag = Left(thePar, p - 1) 'add to headTag everything before the first <w:r>

            thePar = Mid(thePar, p) 'work from the first <w:r>
            endSegPos = 1 'start from beginning ttb.
            ' The search begins at character 3. The text after the last "</w:r>" before "</w:p>"
            ' is held in strBuild5 and emitted once after all segments.
            p = InStr(3, thePar, "</w:p>")

            'Always remove the closing </w:p> to add it at the end of all segments, which is where Solnorix introduces its black-ball tags.
            If p > 1 Then
                ki = InStrRev(thePar, "</w:r>", p) 'this is the position of the extra </w:r> 
                If ki > 0 Then p = ki + 6 'if so superfluous </w:r> will be eliminated
                strBuild5.Append(Mid(thePar, p)) 'cover subsequent text within the close of </w:p>, with tag protection if added text is not translatable.
                thePar = Left(thePar, p - 1)
            End If

            ReplaceIfFound(thePar, " >", ">", CompareMethod.Binary) 'ajust ending of tag

            'protect with START FAKE TAGS surrounding tags which should not be segmented because of PTEs
            If isTranslatable(thePar) = False Then
                If InStr(thePar, ">") > 0 Then preserveSpacesInRuns(thePar)
                ' Here a True value marks the paragraph as untranslatable: it is later emitted
                ' whole with type="untranslatable".
                translatableSegment = True
            Else
                ' parCopy4Reference mirrors thePar character for character, with positioning
                ' blocks and every tag blanked to ChrW(6). Punctuation inside markup therefore
                ' cannot end a sentence.
                parCopy4Reference = thePar
                ' zh is reused as the pattern list for blankOutPairedTags, and the empty third
                ' entry stops its loop.
                If zh.Length < 3 Then ReDim zh(2)
                zh(0) = "<wp:positionH"
                zh(1) = "<wp:positionV"
                zh(2) = ""
                blankOutPairedTags(parCopy4Reference)
                p = InStr(parCopy4Reference, "<")
                Do While p > 0
                    ki = InStr(p, parCopy4Reference, ">")
                    If ki > p + 1 Then
                        ' A "<" with no ">" at least two characters later stops blanking, which
                        ' leaves the rest of the copy unblanked.
                        Mid(parCopy4Reference, p, ki - p + 1) = StrDup(ki - p + 1, ChrW(6))
                    Else
                        Exit Do
                    End If
                    p = InStr(ki, parCopy4Reference, "<")
                Loop
            End If
            ''''''''''''''''''''''''''''''''''''''' END FAKE TAGS
            '' Find the ends of translatable segments
            hasMtedSegments = False
            ' docId is shared across paragraphs, so past 9999 no more units are produced.
            Do Until docId > 9999
                'full segment starts at endSegPos
                'full segment ends at ESP
                ki = thePar.Length + 1
                theSegment = ""
                newSeg = False
                If translatableSegment = False Then
                    findSegmentInOpenXmlParagraph(thePar, parCopy4Reference, endSegPos, ki) 'finds the end position of the segment (ki)
                    ' A returned end at or before the start means nothing is left to segment.
                    If ki <= endSegPos Or ki < 2 Then Exit Do

                    ' The segment includes the character at ki, so for endSegPos 1 and ki 4 it
                    ' holds characters 1 to 4.
                    theSegment = Mid(thePar, endSegPos, ki - endSegPos + 1)  'this is a raw segment
                    If InStr(theSegment, "{pAr}") > 0 Then theSegment = theSegment.Replace("{pAr}", "")
                    'Soft Breaks
                    If InStr(theSegment, softBreak) > 0 Then theSegment = Replace(theSegment, softBreak, "<br>")

                    If InStr(theSegment, userSegmentBreak) > 0 Then
                        theSegment = Replace(theSegment, userSegmentBreak, "")
                        ' A user break is removed from the text and recorded as a marker tag in
                        ' front of the tail skeleton.
                        tailTag = "<userSegmentBreak>" & tailTag
                    End If

                    If isTranslatable(theSegment) Then
                        preserveSpacesInRuns(theSegment)
                        k = 0
                        ' When no further run starts from character 5 onward, the segment is a
                        ' single run. Its opening up to the w:t ">" moves into headTag, and the
                        ' trailing "</w:t></w:r>" is cut off; newSeg then writes that closing back
                        ' after the unit.
                        If instrTag(5, theSegment, "<w:r", 0) = 0 Then
                            k = instrTag(1, theSegment, "<w:t", 0)
                            If k > 0 Then k = InStr(k, theSegment, ">")
                            If k > 0 Then
                                headTag = headTag & Mid(theSegment, 1, k) & vbCrLf
                                theSegment = Mid(theSegment, k + 1)
                                p = InStrRev(theSegment, "</w:t></w:r>")
                                If p > 0 Then
                                    theSegment = Left(theSegment, p - 1)
                                    newSeg = True
                                End If
                            End If
                        End If
                        ' The remaining run markup is converted to XLIFF inline tags. Any head or
                        ' tail markup held in catSourceHeadTag and catSourceTailTag is added to
                        ' the skeleton around the unit.
                        extractXmlHeadTailtags(theSegment)
                        theSegment = tagOpenXMLSegment_To_XLIFF(theSegment)

                        If catSourceHeadTag.Length > 0 Then
                            headTag = headTag & vbCrLf & catSourceHeadTag
                        End If

                        If catSourceTailTag.Length > 0 Then
                            tailTag = tailTag & vbCrLf & catSourceTailTag
                        End If
                    Else
                        ' A sentence with no translatable content switches the rest of the
                        ' paragraph to untranslatable mode, and the loop ends after this unit.
                        translatableSegment = True
                        preserveSpacesInRuns(theSegment)
                    End If
                Else
                    ' In untranslatable mode the whole remaining paragraph is a single unit.
                    theSegment = thePar
                    endSegPos = 1
                    ki = theSegment.Length
                End If

                If headTag.Length > 0 Then headTag = "<!--WFX" & headTag & "XFW-->"
                If tailTag.Length > 0 Then tailTag = "<!--WFX" & tailTag & "XFW-->"

                If translatableSegment Then
                    ' Untranslatable units reuse the current docId with a running suffix, for
                    ' example "12-1" and "12-2". Translatable ones take docId itself, for example
                    ' "12", and advance it.
                    headTag = headTag & "<trans-unit id=""" & docId & "-" & segId & """>" & vbCrLf
                    segId = segId + 1
                Else
                    headTag = headTag & "<trans-unit id=""" & docId & """>" & vbCrLf : docId = docId + 1
                End If

                If translatableSegment Then
                    headTag = headTag.Replace("<trans-unit id=", "<trans-unit type=""untranslatable"" id=")
                    If InStr(theSegment, ">") > 0 Then preserveSpacesInRuns(theSegment)
                End If

                segmentedPar = segmentedPar & headTag & "<source>" & theSegment & "</source>" & vbCrLf & "<target></target>" & vbCrLf & tailTag 'build otherwise
                ' Only translatable, non-blank segments are queued for MT, and that marks the
                ' paragraph for a marker below.
                If mtIsActive Then
                    If Not translatableSegment And Len(theSegment.Trim) > 1 Then
                        addToDocumentToTranslate(theSegment)
                        hasMtedSegments = True
                    End If
                End If
                If newSeg Then
                    segmentedPar = segmentedPar & "</trans-unit>" & vbCrLf & "<!--WFX</w:t></w:r>XFW-->" & vbCrLf
                Else
                    segmentedPar = segmentedPar & "</trans-unit>" & vbCrLf 'complete new segment
                End If

                ' Whitespace right after the segment end is kept as a skeleton comment, so the
                ' text between units is not lost and positions stay traceable.
                ki = ki + 1 'points to the next char after the end of the segment
                p = ki
                '    'take out whitespaces & tabs that may occur after ESP
                Do While InStr(listOfWhiteSpaces, Mid(thePar, p, 1)) > 0 And p < parCopy4Reference.Length - 1
                    p = p + 1
                Loop
                theSegment = ""

                If p > ki Then
                    'get rid of extra spaces, but keep track of paragraph ids, otherwise the post MT handling of segmented docs is too difficult
                    segmentedPar = segmentedPar & "<!--WFX" & Mid(thePar, ki, p - ki) & "XFW-->" & vbCrLf
                    ki = p
                End If
                ' The loop stops after an untranslatable unit or when fewer than two characters
                ' remain.
                If translatableSegment Or ki > parCopy4Reference.Length - 2 Then Exit Do
                endSegPos = ki
                headTag = ""
                tailTag = ""
            Loop
            '------ End of do loop
            If mtIsActive Then
                If hasMtedSegments Then
                    k = InStrRev(originalDocToMT, vbCr)
                    ' Appends the " {NNNN}. " paragraph marker that align2docs later uses to cut
                    ' source and target into blocks. It is added only once per paragraph and only
                    ' when originalDocToMT already has a line break past position 4. docParId
                    ' advances either way.
                    If k > 4 Then If InStr(originalDocToMT, "{" & docParId + 1000 & "}") = 0 Then originalDocToMT = originalDocToMT & " {" & docParId + 1000 & "}. " & vbCrLf
                    docParId = docParId + 1
                End If
            End If
            If strBuild5.Length > 0 Then segmentedPar &= "<!--WFX" & strBuild5.ToString & "XFW-->" & vbCrLf
        Catch ex As Exception
            ' Errors are swallowed, and a message appears only under the debugger flag.
            If isDebugger Then MsgBox("Recuperable error in Sub segmentOpenXml()", MsgBoxStyle.OkOnly, "Debugging")
        End Try
    End Sub

    ''' <summary>
    ''' Splits a leading and a trailing "&lt;ph" element off strT. The leading tag counts only when
    ''' grabTag finds it at position 1. The trailing one counts only when its "&lt;/ph&gt;" ends the
    ''' text or is followed by a single character. strT is assumed to line up with thePar.
    ''' </summary>
    Public Sub externalizeSideTags(thePar As String, ByRef strT As String, ByRef firstTag As String, ByRef lastTag As String)
        Dim n As Integer
        firstTag = grabTag(thePar, "<ph", n, 1, CompareMethod.Binary)
        If n = 0 Or n > 1 Then firstTag = ""
        Dim startLoc As Integer = instrRevTag(thePar, "<ph", 0)
        If startLoc > 0 Then
            Dim xPos As Integer = InStr(startLoc, thePar, "</ph>")
            If xPos + 5 > thePar.Length - 1 Then lastTag = Mid(thePar, startLoc, xPos - startLoc + 5)
        End If
        If firstTag.Length > 0 Then strT = Mid(strT, firstTag.Length + 1)
        ' strT has already lost the leading tag, so the cut point is shifted back by that tag's
        ' length.
        If lastTag.Length > 0 Then strT = Left(strT, Math.Max(0, startLoc - 1 - firstTag.Length))
    End Sub

    ''' <summary>
    ''' Adds xml:space="preserve" to each w:t tag that lacks an xml:space attribute, so leading and
    ''' trailing spaces in runs survive. At most 256 tags are visited.
    ''' </summary>
    Public Sub preserveSpacesInRuns(ByRef thePar As String)
        Dim startLoc As Integer
        Dim startId As Integer
        Dim xRay As Integer
        Dim tT As String = ""
        startId = 1
        startLoc = 1
        tT = grabTag(thePar, "<w:t", startLoc, startId, CompareMethod.Binary)
        Do While startLoc > 0 And tT.Length > 0 And xRay < 256
            If InStr(tT, "xml:space=") = 0 Then
                ' The outer Replace changes every identical copy of this tag text in the
                ' paragraph, not only the one found.
                If tT = "<w:t>" Then thePar = Replace(thePar, tT, Replace(tT, "<w:t>", "<w:t xml:space=""preserve"">", , 1)) _
                Else thePar = Replace(thePar, tT, Replace(tT, "<w:t ", "<w:t xml:space=""preserve"" ", , 1))
            End If
            ' The next search starts 5 past the tag just handled.
            startId = startLoc + 5
            xRay = xRay + 1
            tT = grabTag(thePar, "<w:t", startLoc, startId, CompareMethod.Binary)
        Loop
    End Sub


    ''' <summary>
    ''' Returns in posOfESP the end of the sentence that starts at segStartPos. If "{pAr}" is
    ''' present, it returns the last character of the next "{pAr}" or the text length. Otherwise it
    ''' tries each punctuation character and keeps the earliest valid sentence end found in the
    ''' tag-blanked copy.
    ''' </summary>
    Public Sub findSegmentInOpenXmlParagraph(thePar As String, parCopy As String, segStartPos As Integer, ByRef posOfESP As Integer)

        Dim k As Integer
        Dim zi As Integer
        Dim isSE As Boolean
        Dim xRay As Integer
        Dim x As Integer
        Dim n2 As Integer = 0
        Dim tS As String = ""
        posOfESP = thePar.Length + 1
        'this test the native Plus mode
        If InStr(thePar, "{pAr}") > 0 Then
            zi = InStr(segStartPos, thePar, "{pAr}")
            If zi > 0 Then posOfESP = zi + 4 Else posOfESP = thePar.Length
        Else
            ' With segmentAtSoftBreaks set, the soft-break character is appended to the global
            ' punctuationList, so it also counts as a sentence end.
            If segmentAtSoftBreaks Then punctuationList &= softBreak
            isSE = False
            For k = 1 To punctuationList.Length
                isSE = False
                zi = thePar.Length
                x = segStartPos ' this is where we start examining the Paragraph (thePar)
                Do
                    xRay = InStr(x, parCopy, Mid(punctuationList, k, 1)) + 1
                    If xRay < 2 Then Exit Do
                    ' Blanked tag characters after the punctuation are skipped, so "." followed by
                    ' a closing tag and a space still counts as an end.
                    Do While Mid(parCopy, xRay, 1) = ChrW(6)
                        If xRay >= parCopy.Length Then Exit Do
                        xRay = xRay + 1
                    Loop
                    If xRay > parCopy.Length - 2 Then
                        isSE = True
                    Else
                        ' A following space and a next character that ToUpper leaves unchanged
                        ' make an end. For example, in "Hi. Yo" the "." at 3 gives xRay 4, which
                        ' is a space followed by "Y".
                        isSE = (Mid(parCopy, xRay, 1) = " " And Mid(parCopy, xRay + 1, 1).ToUpper = Mid(parCopy, xRay + 1, 1))
                        If Mid(parCopy, xRay - 1, 1) = softBreak Then
                            isSE = True
                            xRay = xRay - 1
                        End If
                        If Mid(parCopy, xRay - 1, 1) = userSegmentBreak Then
                            isSE = True
                            xRay = xRay - 1
                        End If
                    End If

                    If xRay > 1 Then
                        n2 = InStrRev(parCopy, " ", xRay - 1)
                        ' A period ending a word listed between commas in
                        ' actingSourceAbbreviations is not a sentence end. The word is taken from
                        ' the last space before it, with blanked tag characters removed.
                        If n2 > 0 And Mid(thePar, xRay - 1, 1) = "." And isSE = True Then
                            If xRay - n2 - 1 > 0 Then tS = Replace(Mid(parCopy, n2 + 1, xRay - n2 - 1), ChrW(6), "") Else tS = "lk!:io"
                            If InStr(actingSourceAbbreviations, "," & tS & ",") > 0 Then isSE = False
                        End If
                    End If

                    ' A candidate is accepted only if the text before it is translatable;
                    ' otherwise the scan moves past it.
                    If isSE And xRay > segStartPos Then
                        If isTranslatable(Mid(thePar, segStartPos, xRay - segStartPos)) Then
                            zi = xRay
                            Exit Do
                        End If
                    End If
                    If xRay <= x Then xRay = x + 1
                    x = xRay + 1
                Loop
                If zi < posOfESP Then posOfESP = zi
            Next

            ' Trailing characters found in listOfWhiteSpaces are stepped back over. In the "Hi.
            ' Yo" example the end moves from 4 to the period at 3 if a space is in that list.
            If posOfESP > 1 Then 'remove extra spaces at the end of segment'otherwise they fly away from the translatable unit in OpenXml, given that they are preceeded by </w:t></w:r>
                Do While InStr(listOfWhiteSpaces, Mid(thePar, posOfESP, 1)) > 0 And posOfESP > 2 And posOfESP > segStartPos
                    posOfESP = posOfESP - 1
                Loop
            End If
            ' If trimming passes the start, the segment extends to the end of the copy.
            If posOfESP < segStartPos Then posOfESP = parCopy.Length

        End If
    End Sub

    ''' <summary>
    ''' Sends theBlob through MT on a temporary channel 20, using the definition of the channel
    ''' chosen by nextUsableMT, and collects the results in targetDocAfterMT. Shared MT state is
    ''' restored or cleared when it finishes.
    ''' </summary>
    Public Sub translateBlob(theBlob As String)
        Dim w As Integer = 0
        Dim waitCycles As Integer
        Dim tU As String = ""
        Dim wasMinimalCat As Boolean = catMinimalSetup
        ' tU is still empty here, so any blob beginning with "start", in any letter case, is
        ' skipped.
        If InStr(theBlob, "start", CompareMethod.Text) = 1 And Len(tU) < 7 Then Exit Sub
        If theBlob.Trim.Length < 2 Then Exit Sub
        ' The timer is stopped and the minimal setup forced so that nothing else drives MT while
        ' this loop runs.
        Solnorix.Timer1.Stop()
        timerIsStarted = False
        catMinimalSetup = True
        Solnorix.setCatMinimalMT()
        autoMode = 1
        ' autoMode is 1 only during the channel choice and is reset right after.
        nextUsableMT(w)
        autoMode = 0
        mtChannel = w
        sourceChunkToMT = theBlob
        originalDocToMT = sourceChunkToMT
        originalDocPtTags = sourceChunkToMT
        ' Slot 20 copies the chosen channel's definition with an empty URL and name. All calls
        ' below then use channel 20.
        mtProperties(20).mtDef = mtProperties(mtChannel).mtDef
        mtProperties(20).mtUrl = ""
        mtProperties(20).mtName = ""
        mtChannel = 20
        getMTparameters()
        MTstatus(mtChannel) = 1             ' ready to translate
        vbBusy = False
        blockEvents = False
        Do
            modelessFormRunning = 0
            autoMode = 5
            mtChannel = 20
            If MTstatus(mtChannel) = 1 Then   '=1 ready to do MT
                ' The value from truncateMTchunk becomes the next sourceChunkToMT after the
                ' current request is sent. A value under 6 characters turns into a single tab,
                ' whose length of 1 ends the loop.
                tU = truncateMTchunk()
                mtTUs(mtChannel) = ""
                flObject(mtChannel).bDataReturn = Nothing
                mtWait(mtChannel) = 0
                mtSourcePreppedForMT = ""
                MTfetches(mtChannel) = 0
                doMachineTranslate(True, False)
                If Len(tU) < 6 Then tU = vbTab
                sourceChunkToMT = tU
                mtChannel = 20
            End If
            waitMilliSeconds(10, False)
            ' Status 2 means a request is pending. A result longer than one character is appended
            ' and sets the status back to 1, which sends the next chunk.
            If MTstatus(mtChannel) = 2 Then
                waitForMT(mtChannel, waitCycles)
                If Len(mtTUs(mtChannel)) > 1 Then
                    targetDocAfterMT = targetDocAfterMT & mtTUs(mtChannel) & vbCrLf
                    MTstatus(mtChannel) = 1
                End If
            End If
            ' Counts every pass, so the loop stops after 100 passes even if text remains.
            waitCycles = waitCycles + 1

        Loop While Len(sourceChunkToMT) > 2 And waitCycles < 100

        ' Channel 20 is released, the previous minimal-setup state is restored, and the slot and
        ' shared MT buffers are cleared.
        httpClientDispose(mtChannel)
        catMinimalSetup = wasMinimalCat
        Solnorix.setCatMinimalMT()
        mtProperties(20).mtDef = ""
        MTstatus(20) = 0
        autoMode = 0
        sourceChunkToMT = ""
        originalDocToMT = ""
        originalDocPtTags = ""
    End Sub


End Module
