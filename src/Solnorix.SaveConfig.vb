Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

#Region " My Form routines"


    ''' <summary>
    ''' Searches the current page for cellToFind, case-insensitive and not whole-word. It picks the
    ''' first row whose Tag holds the text, then the first column whose cell value holds it, and
    ''' stores them in fnPtr(fnNb, 0) and fnPtr(fnNb, 1). It then puts back the tab's own find
    ''' settings and calls selectCell.
    ''' </summary>
    Public Sub findTextInPage(cellToFind As String)
        Dim row, col As Integer
        Dim saveCase As CompareMethod
        Dim saveBool As Boolean
        Dim saveText As String
        Dim iconState As Boolean


        ' The tab's case, whole-word and search-text settings and the icon's visibility are saved
        ' here because FoundText is driven by them. They are restored at the end, so the user's
        ' find setup is unchanged after the call.
        saveCase = findCase(fnNb)
        saveBool = findWW(fnNb)
        saveText = findText(fnNb)
        iconState = findNextIcon.Visible
        findCase(fnNb) = CompareMethod.Text
        findWW(fnNb) = False
        findText(fnNb) = cellToFind
        blockEvents = False

        For row = 0 To MainGrid.Rows.Count - 1
            ' The Tag holds the whole segment, so only rows containing the text have their cells
            ' checked.
            If FoundText(MainGrid.Rows(row).Tag.ToString, 1, False) > 0 Then
                For col = 0 To MainGrid.ColumnCount - 1
                    If FoundText(MainGrid.Rows(row).Cells(col).Value.ToString, 1, False) > 0 Then
                        fnPtr(fnNb, 1) = col
                        Exit For
                    End If
                Next col
                ' When the column loop finishes without Exit For, col equals ColumnCount. The Tag
                ' matched but no visible cell did, so the column falls back to 0.
                If col > MainGrid.ColumnCount - 1 Then fnPtr(fnNb, 1) = 0
                Exit For
            End If
        Next row

        ' When no row matches, row ends at Rows.Count and fnPtr(fnNb, 0) keeps its old value. The
        ' column pointer is also left untouched in that case.
        If row <= MainGrid.Rows.Count - 1 Then fnPtr(fnNb, 0) = row

        findText(fnNb) = saveText
        findWW(fnNb) = saveBool
        findNextIcon.Visible = iconState
        findCase(fnNb) = saveCase
        selectCell()
    End Sub


    ''' <summary>
    ''' Clamps the saved window bounds unless the window is maximized. A bad value is first replaced
    ''' by a share of the form or screen size, then by a fixed minimum if that share is still out of
    ''' range.
    ''' </summary>
    Public Sub sanityWidthHeight()
        If windowIsMaximized Then Exit Sub
        ' For example, with Width 1000 a formLeft of -5 or 600 becomes 100. If 10% of the width is
        ' still out of range, it becomes 10.
        If formLeft < 0 Or formLeft >= Me.Width * 0.5 Then
            formLeft = Me.Width * 0.1
            If formLeft < 0 Or formLeft >= Me.Width * 0.5 Then formLeft = 10
        End If
        If formTop < 0 Or formTop > Me.Height * 0.5 Then
            formTop = Me.Height * 0.1
            If formTop < 0 Or formTop >= Me.Height * 0.5 Then formTop = 10
        End If
        ' For example, a 1920-pixel screen gives a width of 1344. An 800-pixel screen gives 560,
        ' which is below 690, so the width becomes 690.
        If formWidth < 690 Or formWidth > My.Computer.Screen.Bounds.Width Then
            formWidth = My.Computer.Screen.Bounds.Width * 0.7
            If formWidth < 690 Or formWidth > My.Computer.Screen.Bounds.Width Then formWidth = 690
        End If
        If formHeight < 490 Or formHeight > My.Computer.Screen.Bounds.Height Then
            formHeight = My.Computer.Screen.Bounds.Height * 0.7
            If formHeight < 490 Or formHeight > My.Computer.Screen.Bounds.Height Then formHeight = 490
        End If
        ' A left of 0 can only survive the checks above if it was already 0. When fileName(0, 0)
        ' is also empty, the window is centred; e.g. screen 1920 and width 1344 give (960 - 672) =
        ' 288.
        If formLeft = 0 And fileName(0, 0) = "" Then formLeft = (My.Computer.Screen.Bounds.Width / 2) - (formWidth / 2)
        If formTop = 0 And fileName(0, 0) = "" Then formTop = (My.Computer.Screen.Bounds.Height / 2) - (formHeight / 2)
    End Sub


    ''' <summary>
    ''' Builds the whole setup file as one string, then writes it to iniPathFile. The string holds
    ''' general keys, one File#n block per tab, then global options, window positions and recent
    ''' files. A second, short file, PlusTools.cfg, is then written in applicationDir and points to
    ''' that setup.
    ''' </summary>
    Public Sub saveConfig()
        Dim s As String = ""
        Dim j, i As Integer
        Dim b As Long
        Dim pfx As String = ""
        Dim svUsr As String = ""
        Dim arg As String = ""
        Dim ssToken As String = ""
        ' fnNb is the tab index shared by every per-tab array, and the loop below uses it as its
        ' counter. It is saved here and restored after the loop, together with dataBlock in
        ' svData.
        Dim tabsaver As Integer = fnNb

        Dim svData As String = dataBlock

        s = "[Solnorix PlusTools]"
        ' The live form bounds are copied into the saved fields and clamped by sanityWidthHeight
        ' before they are written near the end.
        formLeft = Me.Left
        formTop = Me.Top
        formWidth = Me.Width
        formHeight = Me.Height
        windowIsMaximized = (WindowState = FormWindowState.Maximized)
        sanityWidthHeight()
        s &= vbCrLf & "CurrentTab=" & fnNb
        s &= vbCrLf & "UserName=" & fileUserNameIni
        s &= vbCrLf & "UI_FontName,Size=" & winUIfontName & "," & winUIfontSize
        s &= vbCrLf & "Content_FontName,Size=" & winGridFontName & "," & winGridFontSize
        s &= vbCrLf & "CurrentTheme=" & currentTheme

        s &= vbCrLf
        For fnNb = 0 To nbrTabs - 1
            ' Called once per tab, with fnNb already set to that tab.
            FileEditorTools.closeBinaryFile()
            pfx = vbCrLf & "File#" & fnNb + 1
            '### write caption bar, translation memory
            ssToken = fileName(fnNb, 0)
            ' For a path holding both "://" and "@", the text between the colon and "@" is written
            ' masked in PathName. It is stored separately under the key named by pwd, after
            ' passing through wfEncrypt in mode 1.
            If InStr(ssToken, "://") > 0 And InStr(ssToken, "@") > 0 Then
                ' Searching from position 8 passes over the colon of "://" in schemes such as http
                ' or https, whose colons sit at 5 or 6.
                j = InStr(8, ssToken, ":")
                svUsr = ""
                If j > 0 Then
                    svUsr = Mid(ssToken, j + 1)
                    FileEditorTools.truncateStr(svUsr, "@", CompareMethod.Binary, 0)
                    If svUsr.Length > 0 Then
                        arg = ":" & StrDup(5, "*") & "@"
                        ' Swaps ":text@" for ":*****@", so only the masked form appears in
                        ' PathName.
                        ssToken = Replace(ssToken, ":" & svUsr & "@", arg)
                        svUsr = wfEncrypt(svUsr, 1)
                    End If
                End If
                s &= pfx & "PathName=" & ssToken
                ' The suffix is appended even when no text was found, so this key is written for
                ' every such path.
                svUsr = svUsr & "z%M"
                s &= pfx & pwd & "=" & svUsr
            Else : s &= pfx & "PathName=" & fileName(fnNb, 0)
            End If
            s &= pfx & "FileType=" & fnPtr(fnNb, 3)
            b = 0
            If b = 0 Then
                b = flObject(fnNb).bFileLenChars
                ' An even bUnicode halves the character count; e.g. 2000 with bUnicode 2 is saved
                ' as 1000.
                If flObject(fnNb).bUnicode Mod 2 = 0 Then b = b / 2
            End If
            ' Str puts a leading space before a non-negative number, so Replace turns every space
            ' into a comma. For example, 1000, 3 and 5 become "1000 3 5", then "1000,3,5".
            svUsr = b & Str(fnPtr(fnNb, 7)) & " " & fnPtr(fnNb, 8)
            s &= pfx & "FileSpecs=" & Replace(svUsr, " ", ",")
            ' The Languages key is written only when both codes are longer than one character.
            If Len(flObject(fnNb).bSourceLang) > 1 And Len(flObject(fnNb).bTargetLang) > 1 Then
                s &= pfx & "Languages=" & flObject(fnNb).bSourceLang & "," & flObject(fnNb).bTargetLang
            End If
            svUsr = "," & fnPtr(fnNb, 2) & "," & fnPtr(fnNb, 9) & "," & fnPtr(fnNb, 4) & "," & fnPtr(fnNb, 10)
            s &= pfx & "CurrentSelection=" & flObject(fnNb).bBlockPointer & "," & fnPtr(fnNb, 0) & "," & fnPtr(fnNb, 1) & svUsr
            '### write column widths
            s &= pfx & "ColumnWidths="
            ' Exactly 22 widths are written, each truncated by Int and followed by a comma, so the
            ' value ends with a comma.
            For j = 0 To 21
                s &= Int(xCol(fnNb, j)) & ","
            Next j
            '### write find strings
            If findCase(fnNb) = CompareMethod.Binary Then
                ' A case-sensitive (Binary) search is saved as 1, a Text compare as 0. The
                ' whole-word, regex, filter type, exact concordance, replace index and concordance
                ' index then follow in that order.
                svUsr = "1,"
            Else : svUsr = "0,"
            End If
            addBooleanToString(svUsr, findWW(fnNb))
            addBooleanToString(svUsr, replaceRegex(fnNb))
            svUsr = svUsr & typeOfFilter(fnNb) & ","
            addBooleanToString(svUsr, findConcExact(fnNb))
            svUsr = svUsr & doReplaceIdx(fnNb) & ","
            svUsr = svUsr & concordanceIndex(fnNb) & ","
            s &= pfx & "FindSetup=" & svUsr
            s &= pfx & "FindFilter=" & findFilter(fnNb, 0)
            s &= pfx & "FindReplaceText=" & FR_FindText(fnNb)
            s &= pfx & "ReplaceText=" & FR_ReplaceText(fnNb)
            s &= pfx & "Concordance=" & findConc(fnNb)
            s &= pfx & "SearchText=" & findText(fnNb)
            s &= pfx & "SelectedProps=" & propSelected(fnNb)
            s &= pfx & "SelectedDescs=" & descSelected(fnNb)
            s &= vbCrLf
        Next fnNb
        s &= vbCrLf & "AdminPassword=" & adminPassword
        '### save translation options
        svUsr = userSourceLang & "," & userTargetLang & ","
        ' The order of the flags is the layout of TranslationTool. The constant True and False
        ' entries keep fixed places in the list.
        addBooleanToString(svUsr, catMinimalSetup)
        svUsr &= catFreeMTidx & ","
        addBooleanToString(svUsr, catMinimalUsesMT)
        addBooleanToString(svUsr, catMinimalUsesTM)
        addBooleanToString(svUsr, catMinimalUsesGlo)
        addBooleanToString(svUsr, userUsesMT)
        addBooleanToString(svUsr, userUsesTM)
        addBooleanToString(svUsr, userUsesGlo1)
        addBooleanToString(svUsr, catMTOneByOne)
        addBooleanToString(svUsr, True)
        addBooleanToString(svUsr, mtIgnore100)
        addBooleanToString(svUsr, segmentAtSoftBreaks)
        addBooleanToString(svUsr, catMinimalMTOneByOne)
        addBooleanToString(svUsr, catPretranslateToolWithMT)
        addBooleanToString(svUsr, catCopySource)
        addBooleanToString(svUsr, isMacMode)
        addBooleanToString(svUsr, True)
        addBooleanToString(svUsr, noIconsOnTabs)
        addBooleanToString(svUsr, True)
        addBooleanToString(svUsr, clipBoardMode)
        addBooleanToString(svUsr, False)
        addBooleanToString(svUsr, userUsesGlo2)
        ' Four empty fields, then font size, auto-fuzzy and MT threshold, then three more empty
        ' fields.
        svUsr &= ",,,,"
        svUsr &= ptFontSize & "," & autoFuzzy & "," & mtThreshold & ",,,"
        s &= vbCrLf & "TranslationTool=" & svUsr
        '### save remote TM
        svUsr = catRemoteTM & ","
        addBooleanToString(svUsr, catRemoteTMactive)
        addBooleanToString(svUsr, userUsesRemoteGlossary)
        addBooleanToString(svUsr, gloAddToRemote)
        addBooleanToString(svUsr, gloAddToCritical)
        addBooleanToString(svUsr, gloAddToAuxiliary)
        s &= vbCrLf & "TranslationToolRemoteTM=" & svUsr
        '### save QA reports
        svUsr = ""
        addBooleanToString(svUsr, catFullQAonlyReports)
        addBooleanToString(svUsr, catSpellcheck)
        addBooleanToString(svUsr, qaVerifyTags)
        addBooleanToString(svUsr, qaVerifyPlaceables)
        addBooleanToString(svUsr, qaVerifyPunctuation)
        addBooleanToString(svUsr, qaVerifyLengths)
        addBooleanToString(svUsr, qaVerifyProperNames)
        addBooleanToString(svUsr, qaVerifyFirstLetter)
        addBooleanToString(svUsr, qaVerifyTerminology)
        addBooleanToString(svUsr, qaVerifyBlockList)
        addBooleanToString(svUsr, catMinimalQAinTape)
        addBooleanToString(svUsr, catFullQAinTape)
        addBooleanToString(svUsr, catFullQAwarnings)
        addBooleanToString(svUsr, catFullQAinPostIt)
        addBooleanToString(svUsr, catMinimalQAinTapeBottom)
        s &= vbCrLf & "QAsetup=" & svUsr
        '### save window options
        svUsr = ""
        addBooleanToString(svUsr, catShowNumbers)
        addBooleanToString(svUsr, catShowTags)
        addBooleanToString(svUsr, catInSegmentToolbar)
        addBooleanToString(svUsr, catProgress)
        addBooleanToString(svUsr, catPrefill)
        s &= vbCrLf & "CatToolView=" & svUsr
        s &= vbCrLf & "CatTranslationMemory=" & catTMfile
        s &= vbCrLf & "CatTranslatorGlossary=" & catGlossaryFile(1)
        s &= vbCrLf & "CatClientGlossary=" & catGlossaryFile(0)
        If catShowTMcompanion Then svUsr = "1" Else svUsr = "0"
        If catShowGloCompanion Then svUsr &= ",1" Else svUsr &= ",0"
        s &= vbCrLf & "ShowCompanions=" & svUsr
        svUsr = ""
        For i = 0 To 7
            svUsr &= companionsPos(i) & ","
        Next
        s &= vbCrLf & "CompanionLTWH=" & svUsr
        '### save MT engines
        For i = 0 To 19
            If Len(mtProperties(i).mtDef) > 0 Then
                ' Outside the debugger, freeMTkey inside each engine definition is replaced by
                ' "{apiKey}" before writing. Only the 20 slots 0 to 19 are scanned, empty
                ' definitions are skipped, and keys are numbered from MT_Web1.
                If Not isDebugger Then FileEditorTools.ReplaceIfFound(mtProperties(i).mtDef, freeMTkey, "{apiKey}", CompareMethod.Binary)
                s &= vbCrLf & "MT_Web" & i + 1 & "=" & mtProperties(i).mtDef
            End If
        Next
        '### save PII information
        s &= vbCrLf & "AnonymousFile=" & fileOfAnonymous
        s &= vbCrLf & "AnonymousFigures,Emails,InList="
        ' The three flags are appended directly to s, right after the key.
        s &= "" : addBooleanToString(s, anonymousFigures) : addBooleanToString(s, anonymousEmails) : addBooleanToString(s, anonymousInList)
        '### save Redundant information
        s &= vbCrLf & "RedundantTarget,Case,Numbers,Youngest,PassFilter="
        svUsr = "" : addBooleanToString(svUsr, redSourceTarget) : addBooleanToString(svUsr, redCase) : addBooleanToString(svUsr, redNumbers) : addBooleanToString(svUsr, redYoungest) : addBooleanToString(svUsr, redPassFilter)
        s &= svUsr
        '### save Suspicious information
        s &= vbCrLf & "SuspiciousLength,Maximum,Minimum="
        ' The value follows the flag's trailing comma, e.g. "1," followed by suspiciousMinimax.
        svUsr = "" : addBooleanToString(svUsr, suspiciousLength) : svUsr &= suspiciousMinimax
        s &= svUsr
        s &= vbCrLf & "SuspiciousLengthRatio,Value="
        svUsr = "" : addBooleanToString(svUsr, suspiciousLengthRatio) : svUsr &= suspiciousLengthRatioValue
        s &= svUsr
        s &= vbCrLf & "SuspiciousStopWords,Ratio="
        svUsr = "" : addBooleanToString(svUsr, suspiciousStopWords) : svUsr &= suspiciousStopWordRatio
        s &= svUsr
        s &= vbCrLf & "SuspiciousSymbolRatio,Value="
        svUsr = "" : addBooleanToString(svUsr, suspiciousSymbolRatio) : svUsr &= suspiciousSymbolRatioValue
        s &= svUsr
        s &= vbCrLf & "SuspiciousRunFilter,Identical="
        svUsr = "" : addBooleanToString(svUsr, suspiciousRunFilter) : addBooleanToString(svUsr, suspiciousIdentical)
        s &= svUsr

        '### save Reorganize information
        s &= vbCrLf & "ReorganizeRemoveTags="
        svUsr = "" : addBooleanToString(svUsr, reorganizeRemoveTags)
        s &= svUsr
        '### save main window dimensions
        svUsr = formLeft & "," & formTop & "," & formWidth & "," & formHeight & ","
        addBooleanToString(svUsr, windowIsMaximized)
        s &= vbCrLf & "ApplicationLeft,Top,Width,Height,Maximized=" & svUsr
        svUsr = busFormX & "," & busFormY
        s &= vbCrLf & "MainDialogLeft,Top=" & svUsr
        '### save Search-Replace filter location
        svUsr = filterTestPos.X & "," & filterTestPos.Y
        s &= vbCrLf & "SearchReplaceLeft,Top=" & svUsr
        '### save QA location
        svUsr = qaWindowLeft & "," & qaWindowTop
        s &= vbCrLf & "QALeft,Top=" & svUsr
        '### save recent files list
        For i = 0 To 20
            ' Up to 21 recent files are written, numbered from 1; empty slots are skipped.
            If Len(recentFiles(i)) > 0 Then s &= vbCrLf & "RecentFile" & i + 1 & "=" & recentFiles(i)
        Next
        s &= vbCrLf & "RegexSampleText=" & regexSample
        ' CRLF pairs become commas and lone LFs are removed, so the name list fits on a single
        ' line.
        FileEditorTools.ReplaceIfFound(listOfAnonymous, vbCrLf, ",", CompareMethod.Binary)
        FileEditorTools.ReplaceIfFound(listOfAnonymous, vbLf, "", CompareMethod.Binary)
        s &= vbCrLf & "AnonymizationNameList=" & listOfAnonymous & vbCrLf
        '### save Test Sentence
        s &= vbCrLf & "TestSentence=" & catTestSentence & vbCrLf
        FileEditorTools.writeStringIntoFile(iniPathFile, s & vbCrLf)

        '### Save a PlusTools.cfg pointing to the current Setup
        s = "CurrentSetup=" & iniPathFile & vbCrLf
        pfx = ""
        ' The 31 userEducation entries are joined without separators.
        For i = 0 To 30
            pfx &= userEducation(i)
        Next
        s &= "CancellableMessages=" & pfx & vbCrLf
        s &= "Languages=" & userSourceLang & "," & userTargetLang & vbCrLf
        FileEditorTools.writeStringIntoFile(applicationDir & "PlusTools.cfg", s & vbCrLf)

        fnNb = tabsaver
        ' An index above 5 falls back to tab 0 before the file of that tab is reopened.
        If fnNb > 5 Then fnNb = 0
        FileEditorTools.openBinaryFile(False)

        ' ###### reset to initial values ######
        dataBlock = svData
        ' For file type 5, singleBlock is also set from the restored dataBlock.
        If fnPtr(fnNb, 3) = 5 Then singleBlock = dataBlock
    End Sub


    ''' <summary>
    ''' With decrypt &gt; 0, each character becomes a pair: ChrW(33 + r) and ChrW(code + r), for a
    ''' random r. The result is then passed again with mode 2, which encodes a second time and
    ''' prepends four random characters. Negative modes reverse this.
    ''' </summary>
    Public Function wfEncrypt(strT As String, decrypt As Integer) As String
        Dim strR As String = ""
        Dim cur, rnd1 As Integer
        Dim i As Integer = 0
        Try
            If decrypt > 0 Then
                Randomize()
                For i = 1 To strT.Length
                    cur = AscW(Mid(strT, i, 1))
                    If i Mod 2 = 0 Then
                        ' Rnd() * 10 rounds into an Integer, so r is 0 to 10 on odd positions and
                        ' 32 to 42 on even ones.
                        rnd1 = 32 + (Rnd() * 10)
                    Else : rnd1 = Rnd() * 10
                    End If
                    ' For example, "A" (65) at position 1 with r = 3 becomes ChrW(36) & ChrW(68).
                    strR &= ChrW(33 + rnd1) & ChrW(cur + rnd1)
                Next
                If decrypt > 1 Then
                    For i = 1 To 4
                        cur = 33 + (Rnd() * 10)
                        If i = 1 Then cur = 33 + (Rnd() * 10)
                        ' The character built when i is 4 is prepended last, so the result starts
                        ' with a character from 97 to 107. The other three prefix characters come
                        ' from 33 to 43.
                        If i = 4 Then cur = 97 + (Rnd() * 10)
                        strR = Chr(cur) & strR
                    Next
                    Return strR
                End If
                ' Mode 1 thus encodes twice; only mode 2 returns after adding the prefix.
                strR = wfEncrypt(strR, 2)
            Else       '(test for not decrypting but cleaning Unicode/ANSI)
                ' Mode -1 strips the four-character prefix. Each pass undoes one encoding, so -1
                ' strips the prefix, decodes once, then calls -2 to decode again, which reverses
                ' mode 1.
                If decrypt = -1 Then strT = Mid(strT, 5)
                For i = 1 To strT.Length - 1 Step 2
                    ' The first character of each pair gives r back: 36 - 33 = 3, so 68 - 3 = 65,
                    ' which is "A".
                    cur = AscW(Mid(strT, i, 1)) - 33
                    rnd1 = AscW(Mid(strT, i + 1, 1)) - cur
                    ' A decoded value outside this range is written as a space.
                    If rnd1 > -32769 And rnd1 < 65536 Then strR &= ChrW(rnd1) Else strR &= " "
                Next
                If decrypt < -1 Then Return strR
                strR = wfEncrypt(strR, -2)
            End If
        Catch ex As Exception
            ' After an exception, whatever was built so far is returned.
            alertException("wfEncrypt", ex.ToString)
        End Try
        Return strR
    End Function


    Public Sub addBooleanToString(ByRef strT As String, theBool As Boolean)
        ' The string is changed in place, ByRef, so callers build comma-separated 1/0 lists in a
        ' fixed order.
        If theBool Then strT &= "1," Else strT &= "0,"
    End Sub


    Public Sub resetCATsettings()
        catInSegmentToolbar = False
        catProgress = True
        catMinimalUsesMT = True
        catMinimalUsesTM = True
        catTMfile = ""
        ' Only the glossary slot selected by whichGlo is cleared.
        catGlossaryFile(whichGlo) = ""
        catMTOneByOne = False                          ' translate everything or just what is pertinent (one by one or not)
        catPrefill = True
        catSpellcheck = True
        catMinimalQAinTape = True
        catFullQAonlyReports = False
        qaVerifyTags = True
        catShowTMcompanion = False
        catShowTags = True
        catShowGloCompanion = False
        catShowNumbers = True
        catRemoteTM = ""
        catRemoteTMactive = False
        userUsesRemoteGlossary = False
        gloAddToRemote = False
    End Sub

#End Region

End Class
