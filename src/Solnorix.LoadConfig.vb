' Restores the Solnorix form's shared settings from one initialization file, held as a single
' string. The settings are read with findIniParam. loadConfig first clears the shared per-file
' arrays and fills fixed tables, then reads keys in two groups. Keys prefixed "File#1" to "File#5"
' fill rows 0 to 4 of fileName, xCol, fnPtr, flObject and the find arrays. The other keys set
' flags, window positions, fonts and MT definitions. Comma lists are split into the shared zg and
' zh arrays, padded with extra commas so that fixed indexes exist. When few MT definitions are
' found, a second configuration file under the roaming profile is tried. In the end, unless a Mac
' mode is set, the address box gets an autocomplete list from recent files and folder contents.
Partial Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs top to bottom with no early exit, and later sections depend on earlier ones. For
    ''' example, nbrTabs is counted from the PathName keys before CurrentTab is clamped. isMacMode
    ''' is set by the OS probe or by TranslationTool before the font and address box sections test
    ''' it.
    ''' </summary>
    Public Sub loadConfig()
        ' ===========================================================================
        '  Reads initialization file
        ' ===========================================================================
        Dim inParams As String = ""
        Dim rtfParam As String = ""
        Dim configItem As String = ""
        Dim targItem As String = ""
        Dim jj As Integer = 0
        Dim xx As Integer = 0


        isFirstSegment = 1
        '@@ See BelowPt2 if iniPathFile set, dont call getappdirs
        If iniPathFile.Length < 1 Then
            fontSizes(0) = searchBox.Font.Size
            fontSizes(1) = addressBox.Font.Size
            fontSizes(2) = webTestBox.Font.Size
            fontSizes(3) = gridEditBox.Font.Size
            ptFontSize = 1
            getAppDirs()
        End If
        ' Every shared list is emptied before reading, so settings missing from the file start
        ' empty rather than keeping earlier contents.
        resetCATsettings()
        resetTwoDimStringArray(fileName)
        resetTwoDimStringArray(tagList)
        resetTwoDimStringArray(nCol)
        resetTwoDimStringArray(tagHiddenList)
        resetTwoDimStringArray(tagWysi)
        resetTwoDimStringArray(gridCellLines)
        resetTwoDimStringArray(xmlChunks)
        resetTwoDimStringArray(regularTags)
        resetTwoDimStringArray(findFilter)
        resetStringArray(wxmlTags, -1, False)
        resetStringArray(filterList, -1, False)
        resetStringArray(tmTUs, -1, False)
        resetStringArray(mtTUs, -1, False)
        resetStringArray(foundEntries, -1, False)
        resetStringArray(propList, -1, False)
        resetStringArray(propSelected, -1, False)
        resetStringArray(propSel, -1, False)
        resetStringArray(descList, -1, False)
        resetStringArray(descSelected, -1, False)
        resetStringArray(descSel, -1, False)
        resetStringArray(findText, -1, False)
        resetStringArray(FR_FindText, -1, False)
        resetStringArray(findConc, -1, False)
        resetStringArray(FR_ReplaceText, -1, False)
        resetStringArray(filterOperande, -1, False)
        resetStringArray(regExp, -1, False)
        resetStringArray(filterTestText, -1, False)

        '@@ See below flObject@@
        For jj = 0 To 22
            mtProperties(jj).mtDef = ""
            mtProperties(jj).mtName = ""
            mtProperties(jj).mtJson = ""
            mtProperties(jj).mtPost = ""
            mtProperties(jj).mtUrl = ""
            mtProperties(jj).mtSession = ""
            flObject(jj).bSourceLang = ""
            flObject(jj).bTargetLang = ""
            flObject(jj).bSrcLng = ""
            flObject(jj).bTrgLng = ""
        Next jj
        Dim limit As Integer = 0
        Dim xList As String = ""

        Dim iniFileName As String = ""
        Dim ballonDef As String = ""
        Dim ballonName As String = ""
        Dim ballonIndex As Integer
        iniFileName = Command()

        ' X2 formats each colour byte as two uppercase hex digits, so a back colour of RGB(255,
        ' 250, 240) gives "#FFFAF0".
        webTargetBackHTMLcolor = String.Format("#{0:X2}{1:X2}{2:X2}", editorTarget0ColorBack.R, editorTarget0ColorBack.G, editorTarget0ColorBack.B)
        ' unPrint holds tab, line feed, carriage return and NUL. whiteSpc holds space and no-break
        ' space (160). allWhite holds all six.
        unPrint(0) = Chr(9)
        unPrint(1) = Chr(10)
        unPrint(2) = Chr(13)
        unPrint(3) = Chr(0)
        whiteSpc(0) = Chr(32)
        whiteSpc(1) = Chr(160)
        allWhite(0) = Chr(9)
        allWhite(1) = Chr(10)
        allWhite(2) = Chr(13)
        allWhite(3) = Chr(0)
        allWhite(4) = Chr(32)
        allWhite(5) = Chr(160)
        ' This default is overwritten without condition at the RedundantTarget key below, where a
        ' missing field yields False.
        redYoungest = True
        ' Splitting three commas gives four empty strings, so zg and zh hold indexable elements
        ' before their first real use.
        zg = Split(",,,", ",")
        zh = Split(",,,", ",")

        ' Maps the root tag of each WordprocessingML part to its part name. The three headers
        ' share "<w:hdr" and the three footers share "<w:ftr", so column 1 alone tells them apart.
        xmlChunks(0, 0) = "<w:document"
        xmlChunks(0, 1) = "document"
        xmlChunks(1, 0) = "<w:endnotes"
        xmlChunks(1, 1) = "endnotes"
        xmlChunks(2, 0) = "<w:footnotes"
        xmlChunks(2, 1) = "footnotes"
        xmlChunks(3, 0) = "<w:comments"
        xmlChunks(3, 1) = "comments"
        xmlChunks(4, 0) = "<w:hdr"
        xmlChunks(4, 1) = "header1"
        xmlChunks(5, 0) = "<w:hdr"
        xmlChunks(5, 1) = "header2"
        xmlChunks(6, 0) = "<w:hdr"
        xmlChunks(6, 1) = "header3"
        xmlChunks(7, 0) = "<w:ftr"
        xmlChunks(7, 1) = "footer1"
        xmlChunks(8, 0) = "<w:ftr"
        xmlChunks(8, 1) = "footer2"
        xmlChunks(9, 0) = "<w:ftr"
        xmlChunks(9, 1) = "footer3"
        analysisCounters(10, 10) = 0
        nbSpace = Chr(160)
        strBuild0 = New Text.StringBuilder("")
        strBuild3 = New Text.StringBuilder("")
        strBuildFilter = New Text.StringBuilder(StrDup(4, Chr(2)))
        startEntryTag = ""
        endEntryTag = ""
        fileAllLanguages = ""
        fileUserNameIni = ""
        resetStringArray(tuFields, 30, False)
        singleBlockPtr = ""
        fnNb = 0
        ' Clears rows 0 to 22 of the file name, find and filter tables. fileName and findFilter
        ' need at least 23 rows and four columns.
        Do Until fnNb > 22
            FilterIsApplied(fnNb) = 0
            findConc(fnNb) = ""
            fileName(fnNb, 0) = ""
            fileName(fnNb, 1) = ""
            fileName(fnNb, 2) = ""
            fileName(fnNb, 3) = ""
            findText(fnNb) = ""
            FR_FindText(fnNb) = ""
            findFilter(fnNb, 0) = ""
            findFilter(fnNb, 1) = ""
            findFilter(fnNb, 2) = ""
            findFilter(fnNb, 3) = ""
            FR_ReplaceText(fnNb) = ""
            filterOperande(fnNb) = ""
            fnNb = fnNb + 1
        Loop
        ' Every key below is looked up in this one string. The length tests further down treat
        ' fewer than 10 characters as no usable settings.
        readFileIntoString(iniPathFile, inParams, "")
        nbrTabs = 0
        '@@ Initialize from INIfile Start @@
        fnNb = 0
        ' Counts tabs from File#1PathName to File#5PathName. Each non-empty value goes to
        ' truncateStr with the marker " (" and then to makeFileName. A slot with a path counts
        ' even when an earlier slot is empty.
        Do Until fnNb > 4
            configItem = "File#" & fnNb + 1
            rtfParam = findIniParam(inParams, configItem & "PathName=", "")
            If rtfParam.Length > 0 Then
                truncateStr(rtfParam, " (", CompareMethod.Binary, 0)
                fileName(fnNb, 0) = makeFileName(rtfParam)
                nbrTabs = nbrTabs + 1
            End If
            fnNb += 1
        Loop

        ' The OS mode is probed only when there are fewer than 10 characters of settings and
        ' busformReturn is not -16. A Z:\System\Applications folder sets both Mac flags;
        ' otherwise, a C:\Windows\Fonts folder without arialuni.ttf clears them. A failing probe
        ' leaves limit at 0. When neither probe decides, default fonts are set and
        ' showBusForm("OS") asks the user, where a return of 2 turns isMacMode on.
        If Len(inParams) < 10 And busformReturn <> -16 Then
            limit = 0
            Try
                If System.IO.Directory.Exists("Z:\System\Applications") = True Then
                    isReallyMac = True
                    isMacMode = True
                    limit = 1
                End If
            Catch ex As Exception
                limit = 0
            End Try
            If limit = 0 Then
                Try
                    If System.IO.Directory.Exists("C:\Windows\Fonts") = True Then
                        If System.IO.File.Exists("C:\Windows\Fonts\arialuni.ttf") = False Then
                            isReallyMac = False
                            isMacMode = False
                            limit = 1
                        End If
                    End If
                Catch ex As Exception
                    limit = 0
                End Try
            End If
            If limit = 0 Then
                uiFontName = webTestBox.Font.Name
                uiFontSize = 12.0
                gridFontSize = 14.0
                gridFontName = uiFontName
                showBusForm("OS")
                If busformReturn = 2 Then
                    isMacMode = True
                End If
            End If
        End If
        fnNb = 0
        ' Reads the per-file keys for slots 0 to 4 with the prefixes File#1 to File#5.
        If Len(inParams) > 10 And busformReturn <> -16 Then
            xx = 0
            Do Until xx > 4
                configItem = "File#" & xx + 1
                rtfParam = findIniParam(inParams, configItem & "ColumnWidths=", "")
                If rtfParam.Length > 0 Then
                    ' Twelve commas are appended so that short lists still split into enough
                    ' parts. At most 22 widths (indexes 0 to 21) go into row xx of xCol.
                    zh = Split(rtfParam & ",,,,,,,,,,,,", ",")
                    For jj = 0 To UBound(zh)
                        If jj > 21 Or jj > UBound(zh) Then Exit For
                        xCol(xx, jj) = safeIntVal(zh(jj))
                    Next jj
                End If

                ' Chr(47) is "/", so this needs both "://" and "@" in the name. For such names,
                ' the value of the key formed from configItem and pwd is cut at "z%M" by
                ' truncateStr and passed to wfEncrypt with -1. The result replaces the five
                ' asterisks that follow a colon in the stored name.
                If InStr(1, fileName(xx, 0), ":" & StrDup(2, Chr(47)), CompareMethod.Text) > 0 And InStr(1, fileName(xx, 0), "@", CompareMethod.Text) > 0 Then
                    rtfParam = findIniParam(inParams, configItem & pwd & "=", "")
                    truncateStr(rtfParam, "z%M", CompareMethod.Binary, 0)
                    targItem = wfEncrypt(rtfParam, -1)
                    fileName(xx, 0) = Replace(fileName(xx, 0), ":" & StrDup(5, "*"), ":" & targItem)
                End If

                fnPtr(xx, 3) = safeIntVal(findIniParam(inParams, configItem & "FileType=", ""))
                rtfParam = findIniParam(inParams, configItem & "FileSpecs=", "")
                zh = Split(rtfParam, ",")
                ' FileSpecs needs at least three fields. Field 0 is ignored, and fields 1 and 2 go
                ' to fnPtr columns 7 and 8, so "a,12,40" stores 12 and 40.
                If UBound(zh) > 1 Then
                    fnPtr(xx, 7) = safeIntVal(zh(1))
                    fnPtr(xx, 8) = safeIntVal(zh(2))
                End If
                '@@   Language 
                rtfParam = findIniParam(inParams, configItem & "Languages=", "")
                ' Splits at the first comma, so "en-US,fr-FR" gives "en-US" and "fr-FR". No comma,
                ' or a comma in first position, leaves both languages empty for the toolbar
                ' fallback below.
                jj = InStr(rtfParam, ",")
                If jj > 1 Then
                    flObject(xx).bSourceLang = Mid(rtfParam, 1, jj - 1)
                    flObject(xx).bTargetLang = Mid(rtfParam, jj + 1)
                End If
                '@@   Current Selection 
                rtfParam = findIniParam(inParams, configItem & "CurrentSelection=", "")
                ' Seven padding commas make indexes 0 to 6 exist. Negative values of the block
                ' pointer and of fnPtr columns 2 and 9 become 0. Column 4 becomes 0 unless it is 0
                ' or 1.
                zh = Split(rtfParam & ",,,,,,,", ",")
                flObject(xx).bBlockPointer = safeVal(zh(0)) : If flObject(xx).bBlockPointer < 0 Then flObject(xx).bBlockPointer = 0
                fnPtr(xx, 0) = safeIntVal(zh(1))
                fnPtr(xx, 1) = safeIntVal(zh(2))
                fnPtr(xx, 2) = safeIntVal(zh(3))
                If fnPtr(xx, 2) < 0 Then fnPtr(xx, 2) = 0
                fnPtr(xx, 9) = safeIntVal(zh(4)) : If fnPtr(xx, 9) < 0 Then fnPtr(xx, 9) = 0
                fnPtr(xx, 4) = safeIntVal(zh(5))
                fnPtr(xx, 10) = safeIntVal(zh(6))
                If fnPtr(xx, 4) < 0 Or fnPtr(xx, 4) > 1 Then fnPtr(xx, 4) = 0
                '@@   Find/Replace Setup 
                rtfParam = findIniParam(inParams, configItem & "FindSetup=", "")
                ' Field 0 exactly "1" selects Binary comparison, and anything else selects Text.
                ' Fields 1, 2 and 4 are true if they contain "1" anywhere. Fields 3, 5 and 6 use
                ' their first three characters as numbers. For example, "1,0,1,2,0,3,4" gives
                ' Binary, findWW off, replaceRegex on, filter type 2, findConcExact off, replace
                ' index 3 and concordance index 4.
                zh = Split(rtfParam & StrDup(9, ","), ",")
                If zh(0) = "1" Then findCase(xx) = CompareMethod.Binary Else findCase(xx) = CompareMethod.Text
                findWW(xx) = InStr(zh(1), "1") > 0
                replaceRegex(xx) = InStr(zh(2), "1") > 0
                typeOfFilter(xx) = safeIntVal(Mid(zh(3), 1, 3))
                findConcExact(xx) = InStr(zh(4), "1") > 0
                doReplaceIdx(xx) = safeIntVal(Mid(zh(5), 1, 3))
                concordanceIndex(xx) = safeIntVal(Mid(zh(6), 1, 3))

                ' The filter and concordance texts are trimmed. The search and replace texts are
                ' stored exactly as read.
                findFilter(xx, 0) = findIniParam(inParams, configItem & "FindFilter=", "")
                findFilter(xx, 0) = findFilter(xx, 0).Trim()
                FR_FindText(xx) = findIniParam(inParams, configItem & "FindReplaceText=", "")
                FR_ReplaceText(xx) = findIniParam(inParams, configItem & "ReplaceText=", "")

                findConc(xx) = findIniParam(inParams, configItem & "Concordance=", "")
                findConc(xx) = Trim(findConc(xx))
                findText(xx) = findIniParam(inParams, configItem & "SearchText=", "")
                propSelected(xx) = findIniParam(inParams, configItem & "SelectedProps=", "")
                descSelected(xx) = findIniParam(inParams, configItem & "SelectedDescs=", "")
                xx += 1
            Loop
        End If
        '@@ Answer Preferences 
        rtfParam = findIniParam(inParams, "ShowCompanions=", "")
        ' The TM companion is on only when the value starts with "1". The glossary companion is on
        ' only when ",1" first appears at position 2, as in "1,1" or "0,1" but not "10,1".
        catShowTMcompanion = InStr(rtfParam, "1") = 1
        catShowGloCompanion = InStr(rtfParam, ",1") = 2

        rtfParam = findIniParam(inParams, "QAsetup=", "")
        ' Each QA flag is true only for exactly "1". The padding commas make missing trailing
        ' fields false.
        zh = Split(rtfParam & ",,,,,,,,,,,,,,,,,", ",")
        catFullQAonlyReports = zh(0) = "1"
        catSpellcheck = zh(1) = "1"
        qaVerifyTags = zh(2) = "1"
        qaVerifyPlaceables = zh(3) = "1"
        qaVerifyPunctuation = zh(4) = "1"
        qaVerifyLengths = zh(5) = "1"
        qaVerifyProperNames = zh(6) = "1"
        qaVerifyFirstLetter = zh(7) = "1"
        qaVerifyTerminology = zh(8) = "1"
        qaVerifyBlockList = zh(9) = "1"
        catMinimalQAinTape = zh(10) = "1"
        catFullQAinTape = zh(11) = "1"
        catFullQAwarnings = zh(12) = "1"
        catFullQAinPostIt = zh(13) = "1"
        catMinimalQAinTapeBottom = zh(14) = "1"

        '@@ Companions Window 
        rtfParam = findIniParam(inParams, "CompanionLTWH=", "")
        ' Eight integers fill companionsPos(0) to companionsPos(7). Missing fields go through
        ' safeIntVal as empty strings.
        zg = Split(rtfParam & ",,,,,,,,", ",")
        For xx = 0 To 7
            companionsPos(xx) = safeIntVal(zg(xx))
        Next xx
        adminPassword = findIniParam(inParams, "AdminPassword=", "")
        fileOfAnonymous = findIniParam(inParams, "AnonymousFile=", "")
        ' Like several keys here, this key lists its field names with commas, and the value's
        ' fields follow the same order.
        rtfParam = findIniParam(inParams, "AnonymousFigures,Emails,InList=", "")
        zh = Split(rtfParam & ",,,,,", ",")
        anonymousFigures = zh(0) = "1"
        anonymousEmails = zh(1) = "1"
        anonymousInList = zh(2) = "1"
        fileUserNameIni = findIniParam(inParams, "UserName=", "")
        rtfParam = findIniParam(inParams, "CatToolView=", "")
        ' Applied only when the value is longer than 3 characters. A shorter value leaves these
        ' view flags as they were.
        If rtfParam.Length > 3 Then
            zh = Split(rtfParam & ",,,,,,", ",")
            catShowNumbers = zh(0) = "1"
            catShowTags = zh(1) = "1"
            catInSegmentToolbar = zh(2) = "1"
            catProgress = zh(3) = "1"
            catPrefill = zh(4) = "1"
        End If
        rtfParam = findIniParam(inParams, "RedundantTarget,Case,Numbers,Youngest,PassFilter=", "")
        zh = Split(rtfParam & ",,,,,", ",")
        redSourceTarget = zh(0) = "1"
        redCase = zh(1) = "1"
        redNumbers = zh(2) = "1"
        redYoungest = zh(3) = "1"
        redPassFilter = zh(4) = "1"


        ' Each suspicious check pairs an on flag (exactly "1") with a number. suspiciousMinimax
        ' keeps the raw "min,max" text, which is parsed again further down.
        rtfParam = findIniParam(inParams, "SuspiciousLengthRatio,Value=", "")
        zh = Split(rtfParam & ",,,", ",")
        suspiciousLengthRatio = zh(0) = "1"
        suspiciousLengthRatioValue = safeIntVal(zh(1))
        rtfParam = findIniParam(inParams, "SuspiciousStopWords,Ratio=", "")
        zh = Split(rtfParam & ",,,", ",")
        suspiciousStopWords = zh(0) = "1"
        suspiciousStopWordRatio = safeIntVal(zh(1))
        rtfParam = findIniParam(inParams, "SuspiciousLength,Maximum,Minimum=", "")
        zh = Split(rtfParam & ",,,", ",")
        suspiciousLength = zh(0) = "1"
        suspiciousMinimum = safeIntVal(zh(1))
        suspiciousMaximum = safeIntVal(zh(2))
        suspiciousMinimax = zh(1) & "," & zh(2)
        rtfParam = findIniParam(inParams, "SuspiciousSymbolRatio,Value=", "")
        zh = Split(rtfParam & ",,,", ",")
        suspiciousSymbolRatio = zh(0) = "1"
        suspiciousSymbolRatioValue = safeIntVal(zh(1))
        rtfParam = findIniParam(inParams, "SuspiciousRunFilter,Identical=", "")
        zh = Split(rtfParam & ",,,", ",")
        suspiciousRunFilter = zh(0) = "1"
        suspiciousIdentical = zh(1) = "1"
        rtfParam = findIniParam(inParams, "ReorganizeRemoveTags=", "")
        zh = Split(rtfParam & ",,,", ",")
        reorganizeRemoveTags = zh(0) = "1"

        '@@ Windows Position
        rtfParam = findIniParam(inParams, "ApplicationLeft,Top,Width,Height,Maximized=", "")
        zh = Split(rtfParam & ",,,,,", ",")
        formLeft = safeIntVal(zh(0))
        formTop = safeIntVal(zh(1))
        formWidth = safeIntVal(zh(2))
        formHeight = safeIntVal(zh(3))
        windowIsMaximized = zh(4) = "1"
        rtfParam = findIniParam(inParams, "MainDialogLeft,Top=", "")
        zh = Split(rtfParam & ",,,,,", ",")
        busFormX = safeIntVal(zh(0))
        busFormY = safeIntVal(zh(1))
        rtfParam = findIniParam(inParams, "SearchReplaceLeft,Top=", "")
        zh = Split(rtfParam & ",,,", ",")
        filterTestPos.X = safeIntVal(zh(0))
        filterTestPos.Y = safeIntVal(zh(1))
        rtfParam = findIniParam(inParams, "QALeft,Top=", "")
        zh = Split(rtfParam & ",,,", ",")
        qaWindowLeft = safeIntVal(zh(0))
        qaWindowTop = safeIntVal(zh(1))

        listOfAnonymous = findIniParam(inParams, "AnonymizationNameList=", "")
        rtfParam = findIniParam(inParams, "RegexSampleText=", "")
        ' An empty or one-character value keeps the previous regexSample.
        If rtfParam.Length > 1 Then regexSample = rtfParam

        ' Turns the comma-separated list into one entry per line, so "x,y" becomes "x" CRLF "y".
        ReplaceIfFound(listOfAnonymous, ",", ControlChars.CrLf, CompareMethod.Binary)
        catTestSentence = findIniParam(inParams, "TestSentence=", "")
        '>> Check Suspicious 
        If suspiciousMaximum <= suspiciousMinimum Or suspiciousMaximum < 10 Then
            suspiciousMinimum = 2
            suspiciousMaximum = 2000
            suspiciousMinimax = suspiciousMinimum & "," & suspiciousMaximum
        End If
        xx = 0
        jj = 0
        ' RecentFile1 to RecentFile21 are read in order until the first missing or empty key, so a
        ' gap hides later entries. recentFiles needs room for 21 items.
        Do Until jj > 20
            configItem = findIniParam(inParams, "RecentFile" & jj + 1 & "=", "")
            If Len(configItem) > 0 Then
                recentFiles(xx) = configItem
                xx += 1
            Else
                Exit Do
            End If
            jj += 1
        Loop
        singleBlock = ""
        ' Without a UserName key, a four-character name is taken from the current directory plus
        ' "XX". Any character that is not a letter or digit at position jj becomes Chr(65 + jj).
        ' So "C:\D" becomes "CCDD": the ":" at position 2 turns into "C" and the "\" at position 3
        ' into "D".
        If Len(fileUserNameIni) < 1 Then
            fileUserNameIni = Mid(CurDir() & "XX", 1, 4)
            limit = Len(fileUserNameIni)
            jj = 1
            Do Until jj > limit
                If InStr(1, "abcdefghijklmnopqrstuvwxyz0123456789", Mid(fileUserNameIni, jj, 1), CompareMethod.Text) = 0 Then
                    Mid(fileUserNameIni, jj, 1) = Chr(65 + jj)
                End If
                jj += 1
            Loop
        End If
        fnNb = 0
        ' Calls isFilteredFile(True) with fnNb set to each slot from 0 to 5 whose name contains
        ' "://". fnNb ends at 6 and is reassigned from CurrentTab below.
        Do Until fnNb > 5
            If InStr(fileName(fnNb, 0), "://", CompareMethod.Binary) > 0 Then
                isFilteredFile(True)
            End If
            fnNb += 1
        Loop

        rtfParam = findIniParam(inParams, "TranslationTool=", "")
        ' Used only when a comma appears at or after position 4. The 32 padding commas cover
        ' indexes up to 30. The languages are taken only if still empty. Fields 11, 18, 20, 22 and
        ' 24 to 27 are not read. isMacMode here overrides the OS probe, and ptFontSize replaces
        ' the 1 set at the start.
        If InStr(4, rtfParam, ",", CompareMethod.Binary) > 0 Then
            zh = Split(rtfParam & ",,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,,", ",")
            If Len(userSourceLang) < 1 Then userSourceLang = zh(0)
            If Len(userTargetLang) < 1 Then userTargetLang = zh(1)
            catMinimalSetup = zh(2) = "1"
            catFreeMTidx = safeIntVal(zh(3))
            catMinimalUsesMT = zh(4) = "1"
            catMinimalUsesTM = zh(5) = "1"
            catMinimalUsesGlo = zh(6) = "1"
            userUsesMT = zh(7) = "1"
            userUsesTM = zh(8) = "1"
            userUsesGlo1 = zh(9) = "1"
            catMTOneByOne = zh(10) = "1"
            mtIgnore100 = zh(12) = "1"
            segmentAtSoftBreaks = zh(13) = "1"
            catMinimalMTOneByOne = zh(14) = "1"
            catPretranslateToolWithMT = zh(15) = "1"
            catCopySource = zh(16) = "1"
            isMacMode = zh(17) = "1"
            noIconsOnTabs = zh(19) = "1"
            clipBoardMode = zh(21) = "1"
            userUsesGlo2 = zh(23) = "1"
            ptFontSize = safeIntVal(zh(28))
            autoFuzzy = safeIntVal(zh(29))
            mtThreshold = safeIntVal(zh(30))
        End If

        '@@ CAT File Section
        rtfParam = findIniParam(inParams, "CatTranslationMemory=", "")
        ' Each CAT file path is kept only when fileExists confirms it; otherwise the earlier value
        ' stays. The client glossary goes to index 0 and the translator glossary to index 1.
        If fileExists(rtfParam, False) Then
            catTMfile = rtfParam
        End If

        rtfParam = findIniParam(inParams, "CatTranslatorGlossary=", "")
        If fileExists(rtfParam, False) Then
            catGlossaryFile(1) = rtfParam
        End If

        rtfParam = findIniParam(inParams, "CatClientGlossary=", "")
        If fileExists(rtfParam, False) Then
            catGlossaryFile(0) = rtfParam
        End If

        rtfParam = findIniParam(inParams, "TranslationToolRemoteTM=", "")
        ' Uses the same rule as TranslationTool: the value needs a comma at or after position 4.
        If InStr(4, rtfParam, ",", CompareMethod.Binary) > 0 Then
            zh = Split(rtfParam & ",,,,,,,,,", ",")
            catRemoteTM = zh(0)
            catRemoteTMactive = zh(1) = "1"
            userUsesRemoteGlossary = zh(2) = "1"
            gloAddToRemote = zh(3) = "1"
            gloAddToCritical = zh(4) = "1"
            gloAddToAuxiliary = zh(5) = "1"
        End If

        '@@ MT Engines Section
        xx = 0
        ' MT_Web1 to MT_Web20 fill mtProperties(0) to mtProperties(19). The "=" in the search
        ' keeps "MT_Web1=" from matching "MT_Web11=".
        Do Until xx > 19
            If InStr(inParams, "MT_Web" & xx + 1 & "=") > 0 Then
                mtProperties(xx).mtDef = findIniParam(inParams, "MT_Web" & xx + 1 & "=", "")
            End If
            xx += 1
        Loop
        '  Initialize from INIfile Pt2  @@
        fnNb = safeIntVal(findIniParam(inParams, "CurrentTab=", ""))
        If fnNb < 0 Then fnNb = 0
        If fnNb > nbrTabs - 1 Then fnNb = nbrTabs - 1
        If fnNb < 0 Then fnNb = 0
        If fnNb < 0 Or fnNb > 4 Then fnNb = 0
        sanityWidthHeight()


        Me.Width = formWidth
        Me.Height = formHeight
        Me.Left = formLeft
        Me.Top = formTop

        initLinguisticVariables()

        '>> Check Suspicious
        xx = InStr(suspiciousMinimax, ",")
        If xx > 0 Then
            suspiciousMaximum = safeIntVal(Mid(suspiciousMinimax, xx + 1))
            suspiciousMinimum = safeIntVal(Mid(suspiciousMinimax, 1, xx - 1))
        End If
        If suspiciousMinimum = 0 And suspiciousMaximum = 0 And suspiciousStopWordRatio = 0 Then
            suspiciousMaximum = 2000
            suspiciousMinimum = 10
            suspiciousSymbolRatioValue = 50
            suspiciousStopWordRatio = 15
            suspiciousLengthRatioValue = 50
            suspiciousMinimax = "5,2000"
        End If
        ' Fewer than 10 characters across the first three MT definitions switch to the minimal
        ' setup and call resetMT with an empty string.
        If (mtProperties(0).mtDef.Length + mtProperties(1).mtDef.Length + mtProperties(2).mtDef.Length) < 10 Then
            catMinimalSetup = True
            resetMT("")
        End If

        ' Falls back to another configuration when the first two MT definitions together have
        ' fewer than 10 characters.
        If Len(mtProperties(0).mtDef) + Len(mtProperties(1).mtDef) < 10 Then
            Try
                rtfParam = Application.UserAppDataPath
            Catch ex As Exception
                rtfParam = ""
            End Try
            jj = InStr(1, rtfParam, "\Roaming", CompareMethod.Text)
            configItem = ""
            If jj > 0 Then
                ' Keeps the path through "\Roaming\" (jj + 8 characters from the backslash) and
                ' appends the fixed relative path.
                rtfParam = Mid(rtfParam, 1, jj + 8) & "Microsoft\Word\STARTUP\cfg"
                targItem = ""
                readFileIntoString(rtfParam, targItem, "")
                ' If that file holds an IniFile= value of at least 10 characters, that value names
                ' the file read into configItem.
                If targItem.Length > 10 Then
                    targItem = findIniParam(targItem, "IniFile=", "")
                End If
                If targItem.Length < 10 Then
                    rtfParam = Replace(rtfParam, ".cfg", ".ini")
                Else
                    rtfParam = targItem
                End If
                readFileIntoString(rtfParam, configItem, "")
            End If
            ' Loads an older TM only when its file exists. fnNb is saved in limit, switched to
            ' mtFnnb for the open, read, header and close calls in that order, and then restored.
            ' The toolbar section below therefore still works on the current tab.
            If InStr(configItem, "TranslationMemoryFile=") > 0 Then
                '>> set load old TM
                rtfParam = findIniParam(configItem, "TranslationMemoryFile=", "")
                If fileExists(rtfParam, False) Then
                    catTMfile = rtfParam
                    limit = fnNb
                    fnNb = mtFnnb
                    fileName(mtFnnb, 0) = catTMfile
                    fnPtr(8, 3) = 1
                    openBinaryFile(False)
                    Dim cs As Long
                    cs = 0
                    readBinaryText(cs, True)
                    getTXTheaderDetails()
                    closeBinaryFile()
                    fnNb = limit
                End If
                rtfParam = findIniParam(configItem, "Glossary1_File=", "")
                If fileExists(rtfParam, False) Then
                    catGlossaryFile(whichGlo) = rtfParam
                End If
                ' The slice runs from "MT_Web1=" to the end of the line of the highest-numbered
                ' MT_Web entry found, searching 9 down to 1. That last entry is inside the slice.
                limit = InStr(configItem, "MT_Web1=")
                xx = 0
                If limit > 0 Then
                    For jj = 9 To 1 Step -1
                        xx = InStr(configItem, "MT_Web" & jj & "=")
                        If xx > 0 Then Exit For
                    Next jj
                End If
                If limit > 0 And xx >= limit Then
                    ' jj is the line feed that ends the last MT_Web entry. Without one, the slice
                    ' runs to the end of the string.
                    jj = InStr(xx, configItem, ControlChars.Lf)
                    If jj = 0 Then jj = Len(configItem) + 1
                    configItem = Mid(configItem, limit, jj - limit)
                Else
                    configItem = ""
                End If
                zh = Split(configItem, ControlChars.Lf)
                xx = 0
                For limit = 0 To zh.Length - 1
                    If InStr(zh(limit), "[id=") > 0 Then
                        If InStr(zh(limit), "[active=") = 0 Then
                            jj = 1
                            If InStr(1, zh(limit), "{apiKey}", CompareMethod.Text) > 0 And InStr(1, zh(limit), "[key=]", CompareMethod.Text) > 0 Then jj = 0
                            If InStr(1, zh(limit), "worldlingo", CompareMethod.Text) > 0 Then jj = 1
                            If jj = 0 Then ballonDef = "[active=no][url=" Else ballonDef = "[active=yes][url="
                            zh(limit) = Replace(zh(limit), "[url=", ballonDef)
                        End If
                        mtProperties(xx).mtDef = Replace(zh(limit), vbCr, "")
                        xx += 1
                    End If
                    If xx > 8 Or limit > 12 Then Exit For
                Next
            End If
        End If

        '@@ Tool Bar user initialization  @@
        If flObject(fnNb).bSourceLang.Length < 1 Then flObject(fnNb).bSourceLang = userSourceLang
        If flObject(fnNb).bTargetLang.Length < 1 Then flObject(fnNb).bTargetLang = userTargetLang
        flObject(fnNb).bSrcLng = Mid(flObject(fnNb).bSourceLang, 1, 2).ToLower
        flObject(fnNb).bTrgLng = Mid(flObject(fnNb).bTargetLang, 1, 2).ToLower
        setCatMinimalMT()
        rtfParam = findIniParam(inParams, "CurrentTheme=", "")
        currentTheme = safeIntVal(rtfParam)
        ' Val parses the size. Sizes outside 9 to 19 become 10 for the UI font and 11 for the
        ' content font. The win* copies are reset only when not in Mac mode, so in Mac mode they
        ' keep the value read from the file.
        rtfParam = findIniParam(inParams, "UI_FontName,Size=", "")
        zh = Split(rtfParam & ",,", ",")
        uiFontName = zh(0)
        uiFontSize = Val(zh(1))
        winUIfontName = uiFontName
        winUIfontSize = uiFontSize

        rtfParam = findIniParam(inParams, "Content_FontName,Size=", "")
        zh = Split(rtfParam & ",,", ",")
        gridFontName = zh(0)
        gridFontSize = Val(zh(1))
        winGridFontName = gridFontName
        winGridFontSize = gridFontSize
        If uiFontSize < 9.0 Or uiFontSize > 19.0 Then
            uiFontSize = 10.0 : If isMacMode = False Then winUIfontSize = 10.0
        End If
        If gridFontSize < 9.0 Or gridFontSize > 19.0 Then
            gridFontSize = 11.0 : If isMacMode = False Then winGridFontSize = 11.0
        End If

        '@@ =================== ADDRESS BOX INIT ==================
        blockEvents = False
        ' The address box list is built only when neither Mac flag is set.
        If isMacMode = False And isReallyMac = False Then
            Dim addressCompletions As System.Windows.Forms.AutoCompleteStringCollection
            addressCompletions = New System.Windows.Forms.AutoCompleteStringCollection
            addressBox.AutoCompleteSource = AutoCompleteSource.None
            addressBox.AutoCompleteSource = AutoCompleteSource.CustomSource
            addressBox.AutoCompleteCustomSource.Clear()
            jj = 0
            configItem = vbTab
            Try
                xx = 0
                ' The first ten recentFiles entries are added. configItem collects them, each
                ' followed by a tab, for the duplicate test below.
                Do
                    If xx < recentFiles.Length Then
                        If Len(recentFiles(xx)) > 0 Then
                            addressCompletions.Add(recentFiles(xx))
                            jj += 1
                            configItem &= recentFiles(xx) & vbTab
                        End If
                    End If
                    xx += 1
                Loop Until xx > 9
            Catch ex As Exception
                xx = 0
            End Try
            ' The folder comes from the current tab's file; failing that, from the first of slots
            ' 0 to 5 with a folder longer than one character; then applicationDir; then CurDir. If
            ' listing that folder throws, applicationDir is listed instead.
            rtfParam = getFolderFromFile(fileName(fnNb, 0))
            If Len(rtfParam) < 1 Then
                For xx = 0 To 5
                    rtfParam = getFolderFromFile(fileName(xx, 0))
                    If Len(rtfParam) > 1 Then Exit For
                Next xx
            End If
            If Len(rtfParam) < 1 Then rtfParam = applicationDir
            If Len(rtfParam) < 1 Then rtfParam = CurDir()
            addressCompletions.Add("xx")
            Try
                zh = System.IO.Directory.GetFiles(rtfParam)
            Catch ex As Exception
                zh = System.IO.Directory.GetFiles(applicationDir)
            End Try
            jj = 0


            ' Takes up to 31 files whose path contains .txt, .tmx, .tbx or .docx, in any case. A
            ' name with "_" exactly three characters before its last dot is skipped, as in
            ' "report_01.txt", once that position is past 5. Files already in the recent list are
            ' also skipped.
            For Each xList In zh
                If jj > 30 Then Exit For
                If InStr(1, xList, ".txt", CompareMethod.Text) + InStr(1, xList, ".tmx", CompareMethod.Text) + InStr(1, xList, ".tbx", CompareMethod.Text) + InStr(1, xList, ".docx", CompareMethod.Text) > 0 Then
                    xx = InStrRev(xList, ".", , CompareMethod.Binary) - 3
                    If xx > 5 Then
                        If InStr(xx, xList, "_") = xx Then xList = ""
                    End If
                    If Len(xList) > 0 And InStr(1, configItem, xList & vbTab, CompareMethod.Text) = 0 Then
                        addressCompletions.Add(xList)
                        jj += 1
                    End If
                End If
            Next xList

            If addressCompletions.Count > 0 Then addressCompletions(0).Remove(0, 1)
            If addressCompletions.Count > 0 Then
                Try
                    addressBox.AutoCompleteCustomSource = addressCompletions
                Catch ex As Exception
                    If isDebugger = True Then MsgBox("Error in AddresBox AutoComplete")
                End Try
            End If
            addressCompletions = Nothing
        End If

        ' These tests are case-sensitive and run after the address box section, so "MaC!" in the
        ' user name does not affect the list built above. "debuggeR" sets isDebugger and, while
        ' tabLabel0 is hidden, calls fileExists on debug.txt in applicationDir with True.
        If InStr(fileUserNameIni, "MaC!") > 0 Then
            isReallyMac = True
            isMacMode = True
        End If
        If InStr(fileUserNameIni, "debuggeR") > 0 Then
            isDebugger = True
            If tabLabel0.Visible = False Then fileExists(applicationDir & "debug.txt", True)
        End If
    End Sub

End Class
