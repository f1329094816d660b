#Region "Imports"

Imports System.IO
Imports System.Environment
Imports VB = Microsoft.VisualBasic

#End Region

Partial Public Module catTool
    ''' <summary>
    ''' Returns the 1-based start of oneTerm in theSegment, or 0 when it is not found or is rejected
    ''' up front. "*", "#", "?" and "|" act as wildcards; terms without them must sit between
    ''' theWordBorder characters.
    ''' </summary>
    Public Function InstrWholeTerm(ByVal theSegment As String, ByVal oneTerm As String, ByVal endOfTerm As Integer, ByVal theCase As CompareMethod) As Integer
        Dim NextQuote As Integer
        Dim k As Integer
        Dim asterisk As Integer
        Dim nextQ As Integer
        Dim nextS As Integer
        Dim restOfWord As String
        Dim trailerWords As String
        Dim autoTransExpansion As String
        Dim nextRec As Integer
        Dim likeFound As Boolean

        'first check for wild card issues (not a complete test, but certainly saves much time
        'if not found:
        If Len(oneTerm) < 1 Then Exit Function
        ' Terms under four characters are skipped unless listOfNumbers contains them; for
        ' typeOfSourceLanguage 3, only one-character terms are skipped.
        If Len(oneTerm) < 4 Then
            If InStr(listOfNumbers, oneTerm) = 0 Then
                If Not typeOfSourceLanguage = 3 Then
                    'any line with less than 4 chars should not find a match unless it's only numbers
                    Exit Function
                ElseIf Len(oneTerm) < 2 Then
                    'chinese one char is a problem, anything else is acceptable
                    Exit Function
                End If
            End If
        End If

        'First, replace any auto-subs that might be present
        While InStr(oneTerm, "|") > 0
            ' Each "|" becomes "*", and everything after it up to and including the next space is
            ' blanked. Example: "abc|xyz def" becomes "abc*" followed by blanks and "def" before
            ' StripMultipleSpaces runs. With no space after the "|", the rest of the term is kept.
            ' Every pass removes one "|", so the loop ends.
            NextQuote = InStr(oneTerm, "|")
            Mid$(oneTerm, NextQuote, 1) = "*"
            k = InStr(NextQuote, oneTerm, " ")
            If k > 0 And k > NextQuote Then Mid$(oneTerm, NextQuote + 1, k - NextQuote) = Space(255)
            oneTerm = Trim(oneTerm)
            StripMultipleSpaces(oneTerm)
        End While
        'next, set up to be sure wild cards are accounted for
        'find the first wildcard: not checking for apostrophes yet!!
        asterisk = InStr(oneTerm, "*")
        ' nextS ends up as the position of the earliest "*", "#" or "?" in the term, or 0 when
        ' there is none; every later branch keys off it.
        If asterisk > 0 Then
            nextS = asterisk
        End If
        If InStr(oneTerm, "#") > 0 Then
            asterisk = InStr(oneTerm, "#")
            If asterisk > 1 Then
                If asterisk < nextS Or nextS = 0 Then nextS = asterisk
            Else
                If asterisk > 0 Then nextS = asterisk
            End If
        End If
        If InStr(oneTerm, "?") > 0 Then
            asterisk = InStr(oneTerm, "?")
            If asterisk > 1 Then
                If asterisk < nextS Or nextS = 0 Then nextS = asterisk
            Else
                If asterisk > 0 Then nextS = asterisk
            End If
        End If

        If nextS > 0 Then
            ' In a Like pattern "[" opens a character list, so it is turned into "?", which
            ' matches any single character.
            If InStr(oneTerm, "[") > 0 Then  'need to change [ bracket characters
                oneTerm = Replace(oneTerm, "[", "?")
            End If
            ' Line breaks become spaces only for wildcard terms, so a term spread over two lines
            ' can still match.
            If InStr(theSegment, vbCrLf) > 0 Then theSegment = Replace(theSegment, vbCrLf, " ")
            If InStr(theSegment, vbLf) > 0 Then theSegment = Replace(theSegment, vbLf, " ")
            If InStr(theSegment, vbCr) > 0 Then theSegment = Replace(theSegment, vbCr, " ")
        End If

        'determine what restOfWord and trailerWords we should be thinking about here.
        'restOfWord is just the remainder of this word.
        'traileWords are not applicable unless this is the 1st term in the expansion.
        If nextS > 0 Then
            ' restOfWord is the literal text after the first wildcard, cut at the next one.
            ' Example: "run* fast*" gives nextS = 4 and restOfWord " fast".
            restOfWord = Mid(oneTerm, nextS + 1)
            TruncateAtWildcard(restOfWord, 0)
        End If

        If nextS = 1 Then
            ' With a leading wildcard, the search text is what follows it up to the next wildcard,
            ' and trailerWords is everything after the first space.
            autoTransExpansion = Mid(oneTerm, 2)
            asterisk = InStr(oneTerm, " ")
            If asterisk > 1 Then
                trailerWords = Mid(oneTerm, asterisk + 1)
            End If
            TruncateAtWildcard(autoTransExpansion, 0)
        ElseIf nextS = 0 Then
            autoTransExpansion = oneTerm
        Else
            ' With a wildcard inside the term, the literal part before it is searched for.
            ' trailerWords start after the first space at or after the wildcard, else after the
            ' last space before it, else there are none. Example: "big dog*" gives "big dog" and
            ' trailerWords "dog*".
            autoTransExpansion = Left(oneTerm, nextS - 1)
            If InStr(nextS, oneTerm, Space(1)) > 0 Then
                k = InStr(nextS, oneTerm, Space(1))
            Else
                k = nextS
                nextRec = InStrRev(oneTerm, Space(1), nextS)
                If nextRec > 0 And nextRec < k Then k = nextRec
                If InStr(oneTerm, Space(1)) = 0 Then k = 0
            End If
            If k > 0 Then trailerWords = Mid(oneTerm, k + 1)
        End If

        ' Removes "?" so the literal part can be searched with plain InStr.
        If InStr(autoTransExpansion, "?") > 0 Then autoTransExpansion = Replace(autoTransExpansion, "?", "")
        'now start parsing through First, the TM, then the trailers and rest of words
        If typeOfSourceLanguage = 3 Then
            ' This language type uses a plain case-insensitive substring search, with no
            ' word-border or wildcard checks.
            InstrWholeTerm = InStr(1, theSegment, autoTransExpansion, CompareMethod.Text)
            If InstrWholeTerm > 0 Then endOfTerm = InstrWholeTerm + Len(oneTerm)
        Else
            If nextS > 0 Then
                If theCase = CompareMethod.Text Then
                    ' Quick rejection: if the literal part occurs nowhere, return 0 before the
                    ' slower scan. Lowercasing both sides makes this case-insensitive whatever
                    ' Option Compare is set to.
                    If Not LCase(theSegment) Like "*" & LCase(autoTransExpansion) & "*" Then
                        InstrWholeTerm = 0
                        endOfTerm = 0
                        Exit Function
                    End If
                ElseIf Not theSegment Like "*" & autoTransExpansion & "*" Then
                    InstrWholeTerm = 0
                    endOfTerm = 0
                    Exit Function
                End If
            End If
            nextQ = 1
            Do
                ' Each outer pass finds the next occurrence of the literal part from nextQ; the
                ' loop ends when none is left.
                InstrWholeTerm = InStr(nextQ, theSegment, autoTransExpansion, theCase)

                Do While Len(restOfWord) > 0 And InstrWholeTerm > 0
                    nextQ = InStr(InstrWholeTerm, theSegment, restOfWord, theCase)

                    If theCase = CompareMethod.Text Then
                        ' A hit is kept only if the full wildcard pattern matches within twice the
                        ' term length from the hit, e.g. a 6-character term is tested against the
                        ' next 12 characters.
                        likeFound = Mid(LCase(theSegment), InstrWholeTerm, Len(oneTerm) * 2) Like ("*" & LCase(oneTerm) & "*")
                    Else
                        likeFound = Mid(theSegment, InstrWholeTerm, Len(oneTerm) * 2) Like ("*" & oneTerm & "*")
                    End If
                    ' If restOfWord does not occur at or after the hit, or the pattern fails, the
                    ' search restarts two characters further on.
                    If nextQ < InstrWholeTerm Or Not likeFound Then
                        InstrWholeTerm = InStr(InstrWholeTerm + 2, theSegment, autoTransExpansion, theCase)
                    Else
                        Exit Do
                    End If
                    If InstrWholeTerm < 1 Then Exit Do
                Loop
                If InstrWholeTerm < 1 Then Exit Do
                ' The next outer pass starts two characters after this hit, so a rejected hit is
                ' not tested again.
                nextQ = InstrWholeTerm + 2 'We are done with that part of string
                If nextS < 1 Then
                    'test if previous and following characters are a word terminator
                    If InstrWholeTerm > 1 Then
                        ' Setting the result to 0 rejects this hit without leaving the loop; nextQ
                        ' has already moved on, so the next occurrence is tried.
                        If InStr(theWordBorder, Mid(theSegment, InstrWholeTerm - 1, 1)) = 0 Then InstrWholeTerm = 0
                    End If
                    endOfTerm = InstrWholeTerm + Len(oneTerm)
                    ' endOfTerm is the position just after the term; the character there must be a
                    ' word border.
                    If InStr(theWordBorder, Mid(theSegment, endOfTerm, 1)) = 0 Then InstrWholeTerm = 0
                    If endOfTerm > 1 Then
                        If endOfTerm < Len(theSegment) Then
                            If InStr(theWordBorder, Mid(theSegment, endOfTerm, 1)) = 0 Then InstrWholeTerm = 0
                        End If
                    End If
                Else
                    endOfTerm = InstrWholeTerm + Len(autoTransExpansion)
                    k = endOfTerm
                    ' A wildcard hit is extended over the rest of the word up to a border
                    ' character or "/", "\" or "-". endOfTerm then moves one past that character
                    ' if it moved at all.
                    Do While endOfTerm <= Len(theSegment) And InStr(LeftWordBorder & RightWordBorder & "/\-", Mid(theSegment, endOfTerm, 1)) = 0
                        endOfTerm = endOfTerm + 1
                    Loop
                    If endOfTerm <> k Then endOfTerm = endOfTerm + 1 'to make the following proper
                    ' movePastWords moves endOfTerm past the trailer words, or sets it to 0 when
                    ' they cannot be placed.
                    If Len(trailerWords) > 0 Then movePastWords(theSegment, endOfTerm, trailerWords)
                End If
                If endOfTerm > 1 Then
                    ' Backs off a trailing space, so endOfTerm points at the space rather than
                    ' past it.
                    If InStr(" ", Mid(theSegment, endOfTerm - 1, 1)) > 0 Then endOfTerm = endOfTerm - 1
                End If
                If InstrWholeTerm > 1 Then
                    If nextS > 1 Then
                        ' A wildcard term that does not start with a wildcard must still begin on
                        ' a word border.
                        If InStr(theWordBorder, Mid(theSegment, InstrWholeTerm - 1, 1)) = 0 Then InstrWholeTerm = 0
                    End If
                End If
                'Need to test if InstrWholeTerm < 0 to allow for # in an expansion with numbers--we don't want to fall immediately into an infinite loop here.
                If InstrWholeTerm > 0 And endOfTerm > InstrWholeTerm Then Exit Do
            Loop
            If nextS = 1 And InstrWholeTerm > 0 Then
                k = InstrWholeTerm
                ' For a leading wildcard the start moves left to the nearest border, then one step
                ' right, so the result covers the whole word the wildcard stands for.
                Do While InstrWholeTerm > 1 And InStr(theWordBorder, Mid(theSegment, InstrWholeTerm, 1)) = 0
                    InstrWholeTerm = InstrWholeTerm - 1
                Loop
                If k <> InstrWholeTerm And InStr(theWordBorder, Mid(theSegment, InstrWholeTerm, 1)) > 0 Then InstrWholeTerm = InstrWholeTerm + 1
            End If
        End If

        'we do have the beginning, but now we need to find the end--and set the
        'appropriate terminators.
        'end of segment finder needs to try to find the ENDING of the selection: The TM
        'followed by the rest of the word, followed by the all of the trailer words, followed by
        'any terminator characters.
    End Function

    ''' <summary>
    ''' Moves endOfTerm past the words of restOfWord when they can be placed in theSegment from
    ''' endOfTerm on. Sets it to 0 when too few words remain or the words occur nowhere. Leaves it
    ''' unchanged when they also occur earlier in the segment.
    ''' </summary>
    Public Sub movePastWords(ByVal theSegment As String, ByRef endOfTerm As Integer, ByVal restOfWord As String)
        Dim nextSp As Integer
        Dim k As Integer
        Dim testSp As Integer
        Dim ch As Integer
        Dim limitPosition As Integer
        Dim containedWildCard As Boolean

        'what we have here is words, seperated by spaces.  So we need to count how many words we are looking at
        'based on being terminated by spaces.  Then we need to make sure that the source segment contains the same number
        'of words--and if so, set the end of the term after the last of those words.

        'this one needs to end at the return of the following, if the following can be found.
        nextSp = 1
        testSp = 1
        limitPosition = endOfTerm - 1
        ' The search below starts one before endOfTerm, but never before position 2.
        If limitPosition < 2 Then limitPosition = 2
        If restOfWord Like "*[\*\?\|]*" Then
            TruncateAtWildcard(restOfWord, 0)
            containedWildCard = True
        End If
        ' Counts the space-separated words in restOfWord, e.g. "a b c" gives testSp = 3.
        Do While InStr(nextSp, restOfWord, " ") > 0
            nextSp = InStr(nextSp + 1, restOfWord, " ")
            If nextSp = 0 Then
                nextSp = Len(restOfWord) + 1
                Exit Do
            Else
                testSp = testSp + 1
            End If
        Loop
        nextSp = endOfTerm
        k = 1
        If InStr(nextSp, theSegment, " ") = 0 Then nextSp = Len(theSegment) + 1
        Do While InStr(nextSp, theSegment, " ") > 0 And k <= testSp
            nextSp = InStr(nextSp + 1, theSegment, " ")
            If nextSp = 0 Then
                nextSp = Len(theSegment) + 1
                Exit Do
            End If
            'this is being used to increment the "word" value.
            k = k + 1
        Loop
        If nextSp - endOfTerm < 2 And k < testSp Then
            endOfTerm = 0
        Else
            nextSp = InStr(limitPosition, theSegment, Space(1) & restOfWord, CompareMethod.Text)
            'is there another instance of that segment?
            testSp = InStr(1, theSegment, Space(1) & restOfWord, CompareMethod.Text)
            ' testSp is the first occurrence in the whole segment. It is cleared only when it is
            ' the same one found from limitPosition, so an earlier occurrence leaves endOfTerm
            ' unchanged.
            If testSp = nextSp Then testSp = 0
            ' neither of these two tested with ? so no need to test for that 3.17
            If nextSp > 0 And testSp = 0 Then
                'test also if followed by a Regular Expression 02/28
                endOfTerm = nextSp + 1 + Len(restOfWord)
                ' When restOfWord was cut at a wildcard, the match runs on to the next space or
                ' the end of the segment.
                If containedWildCard And endOfTerm > 0 Then
                    'replaces both endOfTerm And testSp 8.0.0G
                    ch = InStr(endOfTerm, theSegment, Space(1))    '8.0.0G
                    If ch > 0 Then         '8.0.0G
                        endOfTerm = ch     '8.0.0G
                    Else
                        endOfTerm = Len(theSegment)    '8.0.0G
                    End If                 '8.0.0G
                End If

            Else
                If testSp = 0 Then
                    endOfTerm = 0
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' With theOffset 0, cuts strT just before its earliest "*", "|", "?", "#" or "[" after
    ''' position 1; a larger theOffset keeps that many more characters. Example: "ab*cd" gives "ab",
    ''' or "ab*" with theOffset 1. A theOffset of -1 skips the quick check and cuts with offset 0.
    ''' </summary>
    Public Sub TruncateAtWildcard(ByRef strT As String, ByVal theOffset As Integer)
        If theOffset > -1 Then
            If Not strT Like "*[\*\|\?\#\[]*" Then Exit Sub
        Else
            theOffset = 0
        End If
        If InStr(strT, "?") = 1 Then trimWhiteSpaces(strT, "?")
        If InStr(2, strT, "*") > 1 Then strT = Mid(strT, 1, InStr(2, strT, "*") - 1 + theOffset)
        If InStr(2, strT, "|") > 1 Then strT = Mid(strT, 1, InStr(2, strT, "|") - 1 + theOffset)
        If InStr(2, strT, "?") > 1 Then strT = Mid(strT, 1, InStr(2, strT, "?") - 1 + theOffset)
        If InStr(2, strT, "#") > 1 Then strT = Mid(strT, 1, InStr(2, strT, "#") - 1 + theOffset)
        If InStr(2, strT, "[") > 1 Then strT = Mid(strT, 1, InStr(2, strT, "[") - 1 + theOffset)
    End Sub

    Public Function verifyTerminology(ByVal sourceSeg As String, ByVal targetSeg As String, ByVal warnIfBad As Boolean) As Boolean
        Dim k As Integer
        Dim segL As Integer
        Dim targetSegL As Integer
        Dim tmExpr As String
        Dim ui As Boolean
        Dim sp As Integer
        Dim ep As Integer
        Dim gloWholeterm As String
        Dim gloInTrans As String

        ' Runs only when this check is on or catMinimalSetup is set; any early exit returns False.
        If Not qaVerifyTerminology And Not catMinimalSetup Then Exit Function
        If Len(sourceSeg) < 2 Or Len(Trim(targetSeg)) < 2 Then Exit Function
        'The Source might be twice as long as the Target so let's be careful 03/11
        targetSegL = Len(targetSeg)
        segL = Len(sourceSeg)
        ' The target is at least two characters here, so the ratio cannot divide by zero. A source
        ' under a quarter of the target length, e.g. 10 against 50, is skipped.
        If segL / targetSegL < 0.25 Then Exit Function
        'glo lines are forced to be more than two characters 10/20/2012
        If Len(qagloCandidates) < 2 Then Exit Function
        'move autotranslate sub to the main routine 04/01
        'remember that the value for the autotranslate is what's important here
        'the key can be anything.
        gloWholeterm = ""
        gloInTrans = ""
        'we need to be sure that everything looks right, that the TM all matches.
        zh = Split(qagloCandidates, Chr(5), , CompareMethod.Binary)
        ' In each Chr(5)-separated entry, the text before Chr(3) is what gets reported, and the
        ' expected wording lies between the first and second Chr(9). ui is True when there are
        ' more than two entries.
        ui = (zh.Length > 2)
        For k = 0 To zh.Length - 1
            sp = InStr(zh(k), Chr(9), CompareMethod.Binary)
            If sp > 0 Then
                ep = InStr(sp + 1, zh(k), Chr(9), CompareMethod.Binary)
                If ep = 0 Then ep = Len(zh(k)) + 1
            End If
            If ep > sp And sp > 0 Then tmExpr = Mid(zh(k), sp + 1, ep - sp - 1)
            zg = Split(tmExpr, " ", , CompareMethod.Binary)
            tmExpr = ""
            gloInTrans = gloArrow
            For ep = 0 To zg.Length - 1
                gloInTrans = gloInTrans & zg(ep) & " "
                ' Each word becomes fuzzyUpTerm(word, ui) followed by "*", so any word ending
                ' still matches.
                tmExpr = tmExpr & fuzzyUpTerm(zg(ep), ui) & "* "
            Next
            ' A term counts as missing only when no wildcard form of it is found in the target,
            ' compared without case.
            If InstrWholeTerm(targetSeg, tmExpr.Trim, ep, CompareMethod.Text) = 0 Then
                'highlight the glo term in the glo file doesn't work here, because of plural, case, accent, etc, possibilities.
                'however we might add this as a separate line after each terminology reporting in the browser.
                'we can simply say: TM error: Should be: gloword, gloword, gloword.  8/25
                'and THEN put the action at the end.
                ep = InStr(zh(k), Chr(3), CompareMethod.Binary)
                If ep > 0 Then
                    ' Entries with no Chr(3) are never reported. Each missing term adds its text,
                    ' gloInTrans and "~§, ".
                    gloWholeterm = gloWholeterm & Mid(zh(k), 1, ep - 1) & gloInTrans & "~§, "
                End If
            End If
        Next k
        If Len(gloWholeterm) > 3 Then
            ' Drops the final ", " left by the last entry.
            gloWholeterm = Mid(gloWholeterm, 1, gloWholeterm.Length - 2)
            gloInTrans = "Terminology: " & gloWholeterm
            ' warnIfBad collects the message into qaTotalWarnings; otherwise a report row is
            ' added. True is returned only when something was reported.
            If warnIfBad Then
                qaTotalWarnings = qaTotalWarnings & gloInTrans & vbCrLf
            Else
                ' A report row has five tab-separated fields: segment ID, tag, message, and source
                ' and target as shown in the browser. qaID moves on after each row.
                QAreturns(qaID) = currentSegmentID & Chr(9) & "Glo: " & gloWholeterm & Chr(9) & gloInTrans & Chr(9) & sourceAsSeenInBrowser & Chr(9) & targetAsSeenInBrowser
                qaID = qaID + 1
            End If
            Return True
        End If
    End Function
    Public Function verifyPlaceables(ByVal sourceSeg As String, ByVal targetSeg As String, ByVal warnIfBad As Boolean) As Boolean
        'this function needs to look at the source, and find out if every placeable in it
        'is also found in the target.  This can be done word by word, and any word containing a number
        'that is not translated is considered to be a placable.  A second pass can verify that
        'the numbers found in the target line are also found in the source line.
        Dim k As Integer
        Dim m As Integer
        Dim j As Integer
        Dim s2 As String
        If Not qaVerifyPlaceables And Not catMinimalSetup Then Exit Function
        If Len(sourceSeg) < 2 Or Len(Trim(targetSeg)) < 2 Then Exit Function
        'The Source might be twice as long as the Target so let's be careful 03/11
        If Len(sourceSeg) / Len(targetSeg) < 0.25 Then Exit Function
        qaReportedPlaceables = " "
        k = 1
        If InStr(sourceSeg, lessThan) > 0 Then sourceSeg = removePlusToolsTags(sourceSeg, False)
        If InStr(targetSeg, lessThan) > 0 Then targetSeg = removePlusToolsTags(targetSeg, False)
        ' reduceNumberTokensToDigits refills the shared zh array, so both calls must run before the
        ' Split below that this loop reads.
        reduceNumberTokensToDigits(sourceSeg)
        reduceNumberTokensToDigits(targetSeg)
        j = 1
        m = 1
        Do
            ' Each pass swaps, so the first pass takes tokens from the target and looks them up as
            ' whole words in the space-padded source, and the second does the reverse.
            If m < 3 Then 'swapping the target and source on each pass 04/03
                s2 = targetSeg
                targetSeg = sourceSeg
                sourceSeg = s2
                ' The padding lets the first and last source words match the " token " search.
                targetSeg = Space(1) & targetSeg & Space(1) 'this is inserted to assure that we can correctly match
            End If
            zh = Split(sourceSeg, Space(1), , CompareMethod.Binary)
            For k = 0 To zh.Length - 1
                'placeables are characters that contain numbers, entirely.
                'mixed character numbers are not considered to be placeables.
                'this is because they may be character designations instead of numeric values.
                'let's see...look at the word, find out if it has numbers, then find out if it's
                'entirely made up of placable characters.
                j = 0
                If Len(zh(k)) > 0 Then
                    If zh(k) Like "*[0123456789]*" Then j = 1
                    If j = 1 Then
                        'this is a potential placable, but it might be a key of some type, so we need to look at each character
                        'in more detail.
                        If InStr(targetSeg, Space(1) & zh(k) & Space(1)) = 0 Then
                            ' Dedup ignores case and matches whole tokens only, because the list
                            ' keeps a space on each side of every entry.
                            If InStr(1, qaReportedPlaceables, Space(1) & zh(k) & Space(1), CompareMethod.Text) = 0 Then
                                'this string is not already in the reported list, so add it.
                                qaReportedPlaceables = qaReportedPlaceables & zh(k) & Space(1)
                            End If
                        End If
                    End If
                End If
            Next
            m = m + 1
        Loop While m < 3
        ' The list starts as one space and each token adds a trailing space; a lone one-character
        ' token trims to length 1 and is not reported.
        If Len(qaReportedPlaceables.Trim) > 1 Then
            sourceSeg = "Untranslatable " & qaReportedPlaceables
            If warnIfBad Then
                qaTotalWarnings = qaTotalWarnings & sourceSeg & vbCrLf
            Else
                QAreturns(qaID) = currentSegmentID & Chr(9) & qaReportedPlaceables & Chr(9) & sourceSeg & Chr(9) & sourceAsSeenInBrowser & Chr(9) & targetAsSeenInBrowser
                qaID = qaID + 1
            End If
            Return True
        End If
    End Function
    Public Function verifyProperNames(ByVal sourceSeg As String, ByVal targetSeg As String, ByVal warnIfBad As Boolean) As Boolean
        'Proper names typo checker
        'First, compare each proper name in the source to the target segment.  If the proper name
        'is not found in the target segment, then look for a similar word in the target segment.
        'If found, then see if the proper word is a match (8 out of 10 letters match in sequence).
        'If in just one stage then we can forget the remainder of the target; if it's two stages,
        'then see if the target is the only proper name, and if so, then we can forget.

        'for now, let's look at analogy--how would this function do a comparison of English with Japanese?
        Dim j As Integer
        Dim k As Integer
        Dim ub As Integer
        Dim gloInTrans As String
        Dim gloWholeterm As String
        Dim st1 As String
        If Not qaVerifyProperNames And Not catMinimalSetup Then Exit Function
        ' Both segments need at least eight characters.
        If (Len(sourceSeg) < 8 Or Len(Trim(targetSeg)) < 8) Then
            Exit Function
        End If
        'however, we don't catch extra periods, that rule out is done here.
        ub = Len(sourceSeg)
        ' A source more than three times the target length is skipped.
        If ub > Len(targetSeg) Then
            If ub / Len(targetSeg) > 3 Then
                Exit Function
            ElseIf Len(targetSeg) / ub > 3 Then
                Exit Function
            End If
        End If
        k = 1
        gloWholeterm = ""
        'we remove lessThan segments: our purpose here is to compare native language to native language.
        If InStr(targetSeg, lessThan) > 0 Then targetSeg = removePlusToolsTags(targetSeg, False)
        ' Tags and non-literal characters are removed from the target, and the trailing space lets
        ' its last word match " word ".
        removeNonLiterals(targetSeg)
        targetSeg = targetSeg & Space(1)
        'in the future, be sure not to go over 10 words here.
        For k = 0 To 499
            ' srcWords, not sourceSeg, supplies the source words, and at most 500 are checked. The
            ' uppercase test below also passes for digits and characters without case.
            If k > srcWords.Length - 1 Then Exit For
            'first, what's the state of the word?  If it's lowercase  then it's not a proper name at all.
            'proper names must start with uppercase.
            If UCase(Mid(srcWords(k), 1, 1)) = Mid(srcWords(k), 1, 1) Then
                'let's see if it's in the target at all.
                If InStr(targetSeg, Space(1) & srcWords(k) & Space(1), CompareMethod.Binary) = 0 Then
                    'okay, it's uppercase, but we don't insist the entire thing be uppercase.  So find out where it is.
                    'convert it to just the first three letters.
                    j = InStr(targetSeg, Space(1) & Mid(srcWords(k), 1, 3), CompareMethod.Binary)  'changed from 4 to 3 06/12
                    ' The candidate is the target word that starts, after a space, with the same
                    ' three letters, compared case-sensitively.
                    If j > 0 Then
                        'pick out the rest of the word in the target segment, up to the next space.
                        st1 = Mid(targetSeg, j + 1)
                        truncateStr(st1, Space(1), CompareMethod.Binary, 0)
                        'if st1 and the srcWords(k) are within an acceptable distance, then we have a typo
                        'in other words, we have three potential words at this point, all possible correspondends.
                        If properNamesContainTypo(srcWords(k), st1) Then
                            'we can put this text only in once--will return True if it's the second time.
                            If InStr(gloWholeterm, ", ") > 0 Then
                                j = 1
                            Else
                                j = 0
                            End If
                            gloWholeterm = gloWholeterm & srcWords(k) & ", "
                            ' Stops after the second name is recorded, so at most two names are
                            ' reported.
                            If j = 1 Then
                                Exit For
                            End If
                        End If
                    End If
                End If
            End If
        Next
        If Len(gloWholeterm) > 3 Then
            gloWholeterm = Mid(gloWholeterm, 1, gloWholeterm.Length - 2)
            st1 = "Possible proper name typo: " & gloWholeterm
            If warnIfBad Then
                qaTotalWarnings = qaTotalWarnings & st1 & vbCrLf
            Else
                QAreturns(qaID) = currentSegmentID & Chr(9) & gloInTrans & " # " & gloWholeterm & Chr(9) & st1 & Chr(9) & sourceAsSeenInBrowser & Chr(9) & targetAsSeenInBrowser
                qaID = qaID + 1
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Scores how close two names are from shared two-letter pieces. Example: "Smith" against
    ''' "Smyth" starts at 2 and adds 1 only for "th" (of "mi", "it", "th"), giving 3. Then |5 - 3| =
    ''' 2, and "th" from position 4 of "Smyth" is found in "Smith", so the final 1-or-2 test returns
    ''' True. Identical names score 0 and return False.
    ''' </summary>
    Public Function properNamesContainTypo(ByVal sourceProper As String, ByVal targetProper As String) As Boolean
        Dim k As Integer
        Dim j As Integer = 0
        k = sourceProper.Length
        'first, must be a certain length to be worth compareing.  Since (eventually) we have to deal with double
        'byte characters, it's six characters.  Based on our old numbers, we will store eight bytes, so we
        'will make this four characters.
        If k < 4 Then Exit Function
        j = targetProper.Length
        If k < 4 Then Exit Function
        If k - j > 2 Then Exit Function
        If j - k > 2 Then Exit Function
        ' k is an Integer, so the quotient is rounded before the range test: 7 / 5 = 1.4 becomes 1
        ' and passes, while 6 / 4 = 1.5 becomes 2 and exits. The length checks above keep j at
        ' least 2, so this never divides by zero.
        k = k / j
        If k < 0.65 Or k > 1.4 Then
            'if the lengths are too far apart, it's not an acceptable word.
            Exit Function
        End If
        'if not, then we have to test it.  This is done on pairs.
        If sourceProper.Length >= targetProper.Length Then
            'this branch is if the source is not shorter than the target.
            'set j = 2 as if we had matched at 1, since we observe that the first two characters often
            'have missspellings.
            j = 2
            'Find matching pairs in the two strings, based on the string length of the source.
            For k = 2 To sourceProper.Length - 1
                'we're just trying to find out if a two letter pair is in the targetProper.
                If InStr(targetProper, Mid(sourceProper, k, 2)) > 0 Then
                    j = j + 1
                End If
            Next
            'okay, now J has the score for the correllation.  Length divided by matches = j
            'here, we will use absolute difference--it removes the problem of negative sort of.
            j = Math.Abs(sourceProper.Length - j)
            'the lower the number, the more accurate the comparison (could be zero).
            'if J < 3, and if the remainders (everything after the second letter) match,
            'then we consider this a typo, otherwise it's probably significantly different.
            If j < 3 Then 'changed to three from two 3.02 catTool
                'disregarding second letter, retest.
                If InStr(sourceProper, Mid(targetProper, 4)) = 0 Then
                    'truly not found.
                    Return True
                End If
            End If
        Else
            'this time use the target word to compare to the source.
            'this branch is if the source is shorter than the target.
            'set j = 2 as if we had matched at 1, since we observe that the first two characters often
            'have missspellings.
            j = 2
            'Find matching pairs in the two strings, based on the string length of the target.
            For k = 2 To targetProper.Length - 1
                'we're just trying to find out if a two letter pair is in the sourceProper.
                If InStr(sourceProper, Mid(targetProper, k, 2)) > 0 Then
                    j = j + 1
                End If
            Next
            'okay, now J has the score for the correllation.  Length divided by matches = j
            'here, we will use absolute difference--it removes the problem of negative sort of.
            j = Math.Abs(targetProper.Length - j)
            'the lower the number, the more accurate the comparison (could be zero).
            'if J < 3, and if the remainders (everything after the second letter) match,
            'then we consider this a typo, otherwise it's probably significantly different.
            If j < 3 Then 'changed to three from two 3.02 catTool
                'disregarding second letter, retest.
                If InStr(targetProper, Mid(sourceProper, 4)) = 0 Then
                    'truly not found.
                    Return True
                End If
            End If
        End If
        'if they are not found, then it's very possible that they are similar.
        'THAT's what we are looking for here, are typos in the proper names font.
        If j = 1 Or j = 2 Then Return True

    End Function
    ''' <summary>
    ''' Reduces every space-separated token that holds a digit to its digits alone, then replaces
    ''' that token text throughout theSeg. Example: "$1,250.00" becomes "125000" and "v2" becomes
    ''' "2". Tokens with no digit are left as they are.
    ''' </summary>
    Public Sub reduceNumberTokensToDigits(ByRef theSeg As String)
        Dim j As Integer
        Dim k As Integer
        Dim m As Integer
        Dim n As String = ""
        zh = Split(theSeg, Space(1), , CompareMethod.Binary)
        For j = 0 To zh.Length - 1
            k = 0
            If Len(zh(j)) > 0 Then 'so we don't get an error here 06/12
                If zh(j) Like "*[0123456789]*" Then k = 1
            End If
            If k = 1 Then
                'this is a potential placable, but it might be a key of some type, so we need to look at each character
                'in more detail.
                n = zh(j)
                For m = 1 To Len(n)
                    If InStr("0123456789", Mid(n, m, 1)) = 0 Then
                        ' The Mid statement cannot change the length, so non-digits are first
                        ' marked with Chr(5) and then removed in one Replace.
                        Mid(n, m, 1) = Chr(5)
                    End If
                Next
                If InStr(n, Chr(5)) > 0 Then
                    n = Replace(n, Chr(5), "")
                End If
                theSeg = Replace(theSeg, zh(j), n)
            End If
        Next
    End Sub


End Module
