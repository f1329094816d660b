Partial Public Class Solnorix
    Inherits Form

#Region " Windows Code "


    ''' <summary>
    ''' fnPtr(fnNb, 3) ends as 1 for tab text whose rows carry dates or repeated language codes, 2
    ''' for other tab text, 3 for TMX or other declared XML, 4 for TBX, 5 for XLIFF, and 6 or 7 for
    ''' names containing "://".
    ''' </summary>
    Sub guessFileType()
        ' Purpose: Guess the type of file (the type of field structure): a TMX, a TBX, an XLIFF,
        ' a tab delimited text or anything else
        Dim i, j, k, m, n, x, matches As Integer
        Dim tmpStr As String = ""
        Dim tmpStr2 As String = ""


        ' Only a bStatus of -1 or above 0 is processed.
        If flObject(fnNb).bStatus = 0 Or flObject(fnNb).bStatus < -1 Then Exit Sub

        startEntryTag = vbLf
        endEntryTag = vbLf
        regExp(0) = ""
        regExp(2) = ""

        gridHeaderSize = 0

        fileUTF8Header = False

        ' Store the filter state and clear it so that the sniffing
        ' algorithm isn't trapped by it when opening the file
        k = FilterIsApplied(fnNb)
        ' Because the filter state is zeroed first, the test below clears dataBlock unless the
        ' previous type was 5. The saved value is restored after the first read.
        FilterIsApplied(fnNb) = 0

        ' DataBlocks which are a search result aren't deleted
        If FilterIsApplied(fnNb) < 1 And fnPtr(fnNb, 3) <> 5 Then dataBlock = ""

        i = 0
        While i <= 3

            propSel(i) = ""
            descSel(i) = ""

            i = i + 1
        End While

        i = 0

        While i <= 20
            nCol(fnNb, i) = ""

            i = i + 1
        End While

        i = 0

        While i <= 5
            dataBlockCache(i) = ""

            i = i + 1
        End While

        ' ---------------------------- Define the first batch of text in dataBlock(0) ----------------------------------------------' 

        Dim keptPointer As Long = flObject(fnNb).bBlockPointer
        readBinaryText(0, False)
        ' A remote read moves the block pointer to the block it got: the tab keeps its place.
        flObject(fnNb).bBlockPointer = keptPointer

        ' Keep the single block and its pointer across the reset
        tmpStr = singleBlock
        tmpStr2 = singleBlockPtr
        resetsingleBlock()
        singleBlock = tmpStr
        singleBlockPtr = tmpStr2

        FilterIsApplied(fnNb) = k

        ' A name containing "://" skips detection. Its type becomes 6 unless it is already 6 or 7,
        ' and type 7 alone gets the 6-column layout.
        If InStr(fileName(fnNb, 0), "://", CompareMethod.Binary) > 0 Then
            fileBlockSize = 10001
            fnPtr(fnNb, 5) = 0

            If fnPtr(fnNb, 3) < 6 Or fnPtr(fnNb, 3) > 7 Then fnPtr(fnNb, 3) = 6

            If fnPtr(fnNb, 3) = 7 Then
                fnPtr(fnNb, 6) = 1
            Else
                fnPtr(fnNb, 6) = 0
            End If

            If fnPtr(fnNb, 6) = 1 Then
                nbrColumns(fnNb) = 6 : tuSourceIdx = 0 : tuTargetIdx = 1
            Else
                nbrColumns(fnNb) = 11 : tuSourceIdx = 4 : tuTargetIdx = 6
            End If

            theEOL = vbCrLf
            startEntryTag = vbLf
            endEntryTag = vbLf

        Else

            fnPtr(fnNb, 6) = 0
            fnPtr(fnNb, 5) = 0
            fileBlockSize = 180000

            fnPtr(fnNb, 3) = 0

            theEOL = vbCrLf

            ' Check whether the first lines end with a carriage return and a line feed
            n = 1
            j = 0
            x = 1
            While x <= 10
                n = InStr(n, dataBlock, vbLf, CompareMethod.Binary)

                ' InStr returns 0 when no line feed remains. A line feed at position 1 has no
                ' preceding character for Mid to read. Both cases end the scan.
                If n < 2 Then
                    Exit While
                End If

                If Mid(dataBlock, n - 1, 1) = vbCr Then
                    j = j + 1
                End If

                n = n + 1
                x = x + 1
            End While

            ' Mostly bare line feeds
            If j < 5 Then
                ' Only the first ten line feeds are checked, so a file with fewer than five CRLF
                ' lines, e.g. three, is given bare line feeds.
                theEOL = vbLf
            End If

            ' A Unicode flag of 1 without a BOM may be UTF-8. When confirmed, the flag becomes 3
            ' and the block is read again so dataBlock holds text decoded that way.
            If flObject(fnNb).bUnicode = 1 And flObject(fnNb).bBomSize = 0 Then
                isFileUTF8()
                If InStr(1, fileDetails(1), "utf8", CompareMethod.Text) > 0 Then
                    flObject(fnNb).bUnicode = 3
                    readBinaryText(0, False)
                    fileDetails(1) = "UTF-8 (BOM-less)"
                End If
            End If

            ' This line is probably the XML version declaration
            i = 0
            tmpStr = dataBlock
            i = InStr(tmpStr, "ml versio", CompareMethod.Binary)
            If i = 0 Then i = InStr(tmpStr, "<xml ", CompareMethod.Binary)
            ' "?>" must follow the declaration start, otherwise the file is not taken as XML here.
            If i > 0 Then i = InStr(i + 1, tmpStr, "?>", CompareMethod.Binary)

            If i > 0 Then

                ' Let's consider this is a TMX XML type file
                fnPtr(fnNb, 3) = 3

                startEntryTag = "<tu"
                endEntryTag = "</tu>"
                startOfSeg = "<seg"

                nbrColumns(fnNb) = 11

                ' This is a TMX XML file
                If InStr(dataBlock, "</tuv>", CompareMethod.Binary) > 0 Then
                    If InStr(dataBlock, "</tu>", CompareMethod.Binary) > 0 And InStr(dataBlock, "</seg>", CompareMethod.Binary) > 0 Then
                        i = 1
                    End If
                End If

                ' This is a TBX XML file 
                If InStr(dataBlock, "</conceptEntry>", CompareMethod.Binary) + InStr(dataBlock, "</termEntry>", CompareMethod.Binary) > 0 Then
                    If InStr(dataBlock, "</term>", CompareMethod.Binary) > 0 Then
                        i = 1
                        fnPtr(fnNb, 3) = 4

                        startEntryTag = "<conceptEntry"
                        endEntryTag = "</conceptEntry>"
                        If InStr(1, dataBlock, "<termEntry", CompareMethod.Text) > 0 And InStr(1, dataBlock, "<conceptEntry", CompareMethod.Text) = 0 Then
                            startEntryTag = "<termEntry"
                            endEntryTag = "</termEntry>"
                        End If
                        startOfSeg = "<term"
                        ' Show me a modified TBX XML
                        nbrColumns(fnNb) = 6
                    End If
                End If

                ' i is 1 here when TMX or TBX markers were found. Otherwise it still holds the
                ' position of "?>", so "<source" is searched from there.
                If InStr(dataBlock, "</trans-unit", CompareMethod.Binary) > 0 And InStr(i, dataBlock, "<source", CompareMethod.Binary) > 0 Then
                    ' Let's consider that this is an XLIFF 1.2 type file
                    fnPtr(fnNb, 3) = 5
                    fnPtr(fnNb, 5) = 1

                    startEntryTag = "<trans-unit"
                    endEntryTag = "</trans-unit>"
                    startOfSeg = "<source"
                    ' Number of X-columns of the grid matches the <trans-unit> of XLIFF 1.2 files

                    nbrColumns(fnNb) = 3

                    ' XLIFF files tend to be resource consuming in WF as they embed lots of tags (hence, lots and lots of tag attributes)
                    fileBlockSize = 20000000

                    ' A code starting with "xx" is a placeholder, so it is cleared before the
                    ' file's own attributes are read.
                    If InStr(1, flObject(fnNb).bSourceLang, "xx", CompareMethod.Text) = 1 Then flObject(fnNb).bSourceLang = ""
                    If InStr(1, flObject(fnNb).bTargetLang, "xx", CompareMethod.Text) = 1 Then flObject(fnNb).bTargetLang = ""

                    If InStr(dataBlock, "<w:document ", CompareMethod.Binary) + InStr(i, dataBlock, "</w:p>", CompareMethod.Binary) > 0 Then
                        ' The source-language and target-language values replace the user codes
                        ' only when present. Codes still unknown or shorter than two characters go
                        ' to getLanguages.
                        If InStr(1, flObject(fnNb).bSourceLang, "xx", CompareMethod.Text) = 0 Then
                            tmpStr = findIniParam(dataBlock, "source-language=", """")
                            If tmpStr.Length > 0 Then userSourceLang = tmpStr
                            tmpStr = findIniParam(dataBlock, "target-language=", """")
                            If tmpStr.Length > 0 Then userTargetLang = tmpStr

                            flObject(fnNb).bSourceLang = userSourceLang
                            flObject(fnNb).bTargetLang = userTargetLang
                        Else
                            flObject(fnNb).bSourceLang = ""
                            flObject(fnNb).bTargetLang = ""
                        End If

                        If InStr(flObject(fnNb).bSourceLang, "xx", CompareMethod.Binary) > 0 Or flObject(fnNb).bSourceLang.Length < 2 Or InStr(flObject(fnNb).bTargetLang, "xx", CompareMethod.Binary) > 0 Or flObject(fnNb).bTargetLang.Length < 2 Then
                            getLanguages()
                        End If

                        userSourceLang = flObject(fnNb).bSourceLang
                        userTargetLang = flObject(fnNb).bTargetLang

                    End If


                    i = 0

                    While i <= 5
                        dataBlockCache(i) = ""
                        i += 1
                    End While

                    ' FilterIsApplied was restored above, so a filtered dataBlock is kept. The
                    ' cache is emptied so that the reread with the larger block size does not mix
                    ' in old text.
                    If FilterIsApplied(fnNb) < 1 Then dataBlock = ""

                    readBinaryText(0, True)

                    GoTo finishSetup
                End If

            End If

            If i > 0 Then

                j = InStr(dataBlock, "</tuv>", CompareMethod.Binary)
                If j = 0 Then j = InStr(dataBlock, "<martif", CompareMethod.Binary)
                If j = 0 Then j = InStr(dataBlock, "<tbx", CompareMethod.Binary)
                If j = 0 Then j = InStr(dataBlock, "<termEntry", CompareMethod.Binary)
                If j = 0 Then j = InStr(dataBlock, "<conceptEntry", CompareMethod.Binary)
                If j = 0 Then j = InStr(dataBlock, "<body", CompareMethod.Binary)
                If j = 0 Then j = InStr(dataBlock, "</header", CompareMethod.Binary)
                ' Without any known marker, the header is taken as the first 1000 characters.
                If j = 0 Then j = 1000
                k = 0

                tmpStr2 = Mid(dataBlock, 1, j)
                ' Normalise the quotes and the spaces around equal signs in the header
                ListReplace(tmpStr2, ",':^034, =:=,= :=,^034 :^034, ^034:^034,", CompareMethod.Binary)
                fileUTF8Header = False

                k = InStr(1, tmpStr2, "datatype=""utf-8", CompareMethod.Text)

                If k = 0 Then k = InStr(1, tmpStr2, "encoding=""utf-8", CompareMethod.Text)

                ' A declared UTF-8 header turns flag 1 into 3, so the check below fires only for
                ' even flags, which the message reports as UTF-16.
                If k > 0 And flObject(fnNb).bUnicode = 1 Then
                    flObject(fnNb).bUnicode = 3
                    fileUTF8Header = True
                End If

                If k > 0 And (flObject(fnNb).bUnicode Mod 2) = 0 Then

                    tmpStr2 = Mid(tmpStr2, k, 200)

                    truncateStr(tmpStr2, vbCr, CompareMethod.Binary, 0)
                    truncateStr(tmpStr2, """ ", CompareMethod.Binary, 0)

                    tmpStr = fileName(fnNb, 0) & vbCrLf & vbCrLf & "specifies UTF-8 as encoding in its header, however, its encoding is UTF-16. See the header's extract here:"

                    tmpStr = tmpStr & vbCrLf & vbCrLf & Space(8) & "(...) " & tmpStr2 & " (...)"

                    tmpStr = tmpStr & vbCrLf & vbCrLf & "Click 'Yes' to continue treating the file as UTF-16 (recommended), 'No' to abort, quit the application, and fix the problem."

                    ' 7 is the No result: the file is closed and End terminates the application.
                    If WfMessageBox(tmpStr, MsgBoxStyle.YesNo, "Encoding problem detected") = 7 Then

                        closeBinaryFile()

                        startEntryTag = ""

                        End
                    Else
                        ' We'll work in UTF-16 regardless
                        If k > 0 And flObject(fnNb).bUnicode = 1 Then flObject(fnNb).bUnicode = 3
                    End If

                End If

            End If

            ' This check runs whether or not an XML declaration was found, so a TMX without one is
            ' still recognised.
            i = instrTag(1, dataBlock, "<tu", 0)

            If i > 0 Then i = InStr(dataBlock, "</tu>", CompareMethod.Binary)

            ' This is a native XML file
            If i > 0 Then

                ' Without "<body", InStr gives 0, so the header size is 6.
                gridHeaderSize = InStr(1, dataBlock, "<body", CompareMethod.Text) + 6

                fnPtr(fnNb, 3) = 3
                startEntryTag = "<tu"
                endEntryTag = "</tu>"
                startOfSeg = "<seg"
                nbrColumns(fnNb) = 11

                ' Show me a modified TMX XML
                fnPtr(fnNb, 5) = 1

                ' Set the property selector, when applicable
                tmpStr2 = propSelected(fnNb)
                ' "!EMPTY!" stands for no selection.
                If InStr(tmpStr2, "!EMPTY!", CompareMethod.Binary) > 0 Then tmpStr2 = ""

                ' Only a value containing a tab is split. At most four selectors are kept, and the
                ' first empty one ends the list.
                If InStr(tmpStr2, vbTab, CompareMethod.Binary) > 0 Then
                    zh = Split(tmpStr2, vbTab)
                    For i = 0 To zh.Length - 1
                        If zh(i).Length < 1 Or i > 3 Then Exit For
                        propSel(i) = zh(i)
                    Next
                End If

                If flObject(fnNb).bSourceLang Is Nothing Then flObject(fnNb).bSourceLang = ""
                If flObject(fnNb).bTargetLang Is Nothing Then flObject(fnNb).bTargetLang = ""

                If InStr(1, flObject(fnNb).bSourceLang, "xx", CompareMethod.Text) = 1 Or flObject(fnNb).bSourceLang.Length < 2 Or flObject(fnNb).bTargetLang.Length < 2 Then getLanguages()

            Else
                ' Is this a TBX XML file ?

                i = InStr(dataBlock, "<term", CompareMethod.Binary)

                If i > 0 Then i = InStr(dataBlock, "</term", CompareMethod.Binary)

                If i > 0 Then i = InStr(1, dataBlock, "<termEntry", CompareMethod.Text) + InStr(1, dataBlock, "<conceptEntry", CompareMethod.Text)

                If InStr(fileName(fnNb, 0), "://", CompareMethod.Binary) > 0 Then i = 0

                If i > 0 Then

                    nbrColumns(fnNb) = 5

                    i = InStr(1, dataBlock, "<martif", CompareMethod.Text)
                    If i = 0 Then i = InStr(1, dataBlock, "<tbxHeader", CompareMethod.Text)
                    If i = 0 Then i = InStr(1, dataBlock, "<term", CompareMethod.Text)
                    If i > 0 Then gridHeaderSize = i + 6

                    fnPtr(fnNb, 3) = 4
                    fnPtr(fnNb, 6) = 1

                    startEntryTag = "<conceptEntry"
                    endEntryTag = "</conceptEntry>"
                    If InStr(1, dataBlock, "<termEntry", CompareMethod.Text) > 0 And InStr(1, dataBlock, "<conceptEntry", CompareMethod.Text) = 0 Then
                        startEntryTag = "<termEntry"
                        endEntryTag = "</termEntry>"
                    End If

                    startOfSeg = "<term"

                    ' Set the description selector, when applicable
                    tmpStr2 = descSelected(fnNb)
                    If InStr(tmpStr2, "!EMPTY!", CompareMethod.Binary) > 0 Then tmpStr2 = ""

                    If InStr(tmpStr2, vbTab, CompareMethod.Binary) > 0 Then
                        zh = Split(tmpStr2, vbTab)
                        For i = 0 To zh.Length - 1
                            If zh(i).Length < 1 Or i > 3 Then Exit For
                            descSel(i) = zh(i)
                        Next
                    End If


                Else

                    ' Type 0 here means no XML declaration was seen. A declared XML file that
                    ' matched neither TMX, TBX nor XLIFF keeps type 3 and is not sampled as text.
                    If fnPtr(fnNb, 3) = 0 Then

                        startEntryTag = vbLf
                        endEntryTag = vbLf
                        ' Process TXT file type
                        i = 1
                        moveCursorOverWhiteSpaces(i, 1)
                        ' The header line ends at the first line feed at least 8 characters past
                        ' the leading white space.
                        gridHeaderSize = InStr(i + 8, dataBlock, vbLf, CompareMethod.Binary)

                        tmpStr = Replace(dataBlock, vbCr, vbLf)
                        If tmpStr Is Nothing Then tmpStr = ""
                        ' Not more than 50 kb of data, should be more than enough to define the type of fields within a file.
                        If tmpStr.Length > 50000 Then
                            ' Only the first and last 25,000 or so characters are kept, cut at
                            ' line feeds. For a 120,000-character block, the middle from about
                            ' 25,000 to 95,000 is dropped.
                            j = InStr(25000, tmpStr, vbLf, CompareMethod.Binary) + 1
                            i = InStr(tmpStr.Length - 25000, tmpStr, vbLf, CompareMethod.Binary) + 1
                            tmpStr = Mid(tmpStr, 1, j) & theEOL & Mid(tmpStr, i)
                        End If

                        ' Strip extra line feeds, tabs and spaces
                        ListReplace(tmpStr, ",^010^010:^010,^160: , ^010:^010,^010 :^010, ^009:^009,^009 :^009,^009^009^009:^009,^009^009:^009,^010^010:^010,", CompareMethod.Binary)
                        StripMultipleSpaces(tmpStr)
                        trimWhiteSpaces(tmpStr, "")
                        zh = tmpStr.Split(New String() {vbLf}, StringSplitOptions.RemoveEmptyEntries)

                        ' Proceed a few tests to define this file type ( 'Trados type' = tab , tab , '30September2001 09:44:45' or 'OmegaT type' = tab, tab, tab , tab, tab )
                        tmpStr = ""
                        tmpStr2 = ""
                        matches = 0
                        j = 0
                        k = 0        ' Widest row
                        n = 0        ' Rows with two fields
                        x = 0        ' Rows with more than two fields

                        ' Index 0 is skipped, so the first non-empty line is never sampled.
                        For i = 1 To zh.Length - 1

                            If Len(Trim(zh(i))) > 6 Then

                                j = j + 1

                                ' Make sure we always have a corrected, standard size arrays of tunits
                                If InStr(zh(i), vbTab) < 1 Then zh(i) &= vbTab
                                ' Twelve extra tabs guarantee that indexes 3 and 5 exist for the
                                ' checks below, even for a row holding a single field.
                                tuFields = Split(zh(i) & StrDup(12, vbTab), vbTab, -1, CompareMethod.Binary)

                                ' We may have more cases where a carret from Word, for instance, is wrongly mistaken with a translation block delimiter
                                If tuFields.Length > 1 And tuFields.Length < 11 And Len(Trim(tuFields(1))) > 1 Then
                                    If k < tuFields.Length Then k = tuFields.Length
                                    If tuFields.Length > 2 Then
                                        x = x + 1
                                    Else
                                        n = n + 1
                                    End If
                                End If
                            End If

                            If tuFields.Length > 1 And Len(Trim(zh(i))) > 6 Then

                                ' Store the language codes and check them up with the standard
                                If InStr(tuFields(3), "%", CompareMethod.Binary) = 0 And (tmpStr.Length < 2 Or tmpStr2.Length < 2) And i < 25 Then
                                    If tuFields(3).Length > 1 And tuFields(3).Length < 7 And tuFields(5).Length > 1 And tuFields(5).Length < 7 Then
                                        tmpStr = Mid(tuFields(3), 1, 2)
                                        tmpStr2 = Mid(tuFields(5), 1, 2)
                                    End If
                                End If

                                ' Check if the format family is ISO eg 2002/03/22
                                m = 0

                                If tuFields(0).Length > 7 And tuFields(0).Length < 18 Then

                                    If tuFields(0) Like "*[=~]*" Or InStr(tuFields(0), "x0", CompareMethod.Binary) + InStr(tuFields(0), "xx", CompareMethod.Binary) > 0 Then
                                        m = 1
                                    ElseIf InStr(tuFields(0), "19", CompareMethod.Binary) = 1 Or InStr(tuFields(0), "20", CompareMethod.Binary) = 1 Then
                                        m = 1
                                    End If

                                End If

                                If tuFields(3).Length < 7 And tuFields(5).Length < 7 Then
                                    If tmpStr.Length > 0 Then
                                        If InStr(1, tuFields(3), tmpStr, CompareMethod.Text) = 1 Or InStr(1, tuFields(5), tmpStr, CompareMethod.Text) = 1 Then
                                            m = 1
                                        End If
                                        If InStr(1, tuFields(3), tmpStr2, CompareMethod.Text) = 1 Or InStr(1, tuFields(5), tmpStr2, CompareMethod.Text) = 1 Then
                                            m = 1
                                        End If
                                    End If

                                End If

                                matches = matches + m

                            End If

                            ' After 25 counted rows, a file with more than 65 rows jumps to its
                            ' last 40 rows. j is bumped past 25 so the jump happens once.
                            If j = 25 Then
                                If zh.Length > 65 Then
                                    i = zh.Length - 40
                                End If
                                j = j + 1
                            End If

                            ' Sampling stops once j passes 50.
                            If j > 50 Then Exit For

                        Next

                        ' If we found very few legits TU in a large file then assgn a maximum value to matches to avoid being identified as a raw text
                        If j < 10 And matches >= j / 3 Then matches = 10

                        If j < 5 And matches > 0 Then matches = 10

                        fnPtr(fnNb, 6) = 0

                        ' More than 70 percent of counted rows must match, e.g. 29 of 40.
                        If matches > j * 0.7 Then
                            fnPtr(fnNb, 3) = 1

                            nbrColumns(fnNb) = 11

                        Else

                            fnPtr(fnNb, 3) = 2
                            fnPtr(fnNb, 6) = 1
                            nbrColumns(fnNb) = 6

                            ' Another check up to look for a translation memory header in the first lines
                            i = InStr(10, dataBlock, vbLf, CompareMethod.Binary)

                            If i > 0 Then i = InStr(i + 4, dataBlock, vbLf, CompareMethod.Binary)

                            If i > 0 Then
                                tmpStr = Mid(dataBlock, 1, i)

                                tmpStr2 = vbTab & "%"
                                ' The first pass looks for the markers after a tab and "%", the
                                ' second after a tab and "!".
                                For m = 1 To 2 Step 1
                                    i = InStr(tmpStr, tmpStr2 & "L=", CompareMethod.Binary)
                                    If i = 0 Then i = InStr(tmpStr, tmpStr2 & "S=", CompareMethod.Binary)
                                    If i = 0 Then i = InStr(1, tmpStr, tmpStr2 & "Wordf", CompareMethod.Text)
                                    If i = 0 Then i = InStr(1, tmpStr, tmpStr2 & "WFC", CompareMethod.Text)
                                    tmpStr2 = vbTab & "!"
                                    If i > 0 Then Exit For
                                Next

                            End If

                            If i = 0 Then
                                fnPtr(fnNb, 3) = 2
                                nbrColumns(fnNb) = 5
                                fnPtr(fnNb, 6) = 1
                                If n > j * 0.75 And x < j * 0.4 Then nbrColumns(fnNb) = 2
                            End If

                            ' It could be a translation memo with no language pair features in its column header strings. Go manually unless specified with the ini file
                            flObject(fnNb).bSourceLang = "xx"
                            flObject(fnNb).bTargetLang = "xx"

                        End If

                    End If

                End If

            End If

' Reached only for local files, by falling through or by the XLIFF jump. Names with "://" keep the
' columns and fields set above.
finishSetup:
            flObject(fnNb).bSrcLng = Mid(flObject(fnNb).bSourceLang, 1, 2)
            flObject(fnNb).bTrgLng = Mid(flObject(fnNb).bTargetLang, 1, 2)

            ' Types 3, 4 and 5 are XML formats and get fnPtr(fnNb, 5) = 1.
            If fnPtr(fnNb, 3) = 3 Or fnPtr(fnNb, 3) = 4 Or fnPtr(fnNb, 3) = 5 Then
                fnPtr(fnNb, 5) = 1
            Else
                fnPtr(fnNb, 5) = 0
            End If


            ' These settings replace the column counts chosen during detection. Types 2 and 4 end
            ' with 6 columns, source 0 and target 1. Type 5 ends with 3 columns, 1 and 2. Types 1
            ' and 3 end with 12 columns, 4 and 6.
            If fnPtr(fnNb, 3) = 2 Or fnPtr(fnNb, 3) = 7 Or fnPtr(fnNb, 3) = 4 Then
                nbrColumns(fnNb) = 6
                fnPtr(fnNb, 6) = 1
                tuSourceIdx = 0
                tuTargetIdx = 1
            Else
                fnPtr(fnNb, 6) = 0
                If fnPtr(fnNb, 3) = 5 Then
                    nbrColumns(fnNb) = 3
                    tuSourceIdx = 1
                    tuTargetIdx = 2
                End If
                If fnPtr(fnNb, 3) = 1 Or fnPtr(fnNb, 3) = 6 Or fnPtr(fnNb, 3) = 3 Then
                    tuSourceIdx = 4
                    tuTargetIdx = 6
                    nbrColumns(fnNb) = 12
                End If

            End If

        End If

    End Sub


#End Region

End Class
