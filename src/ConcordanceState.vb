' Program-wide state: the globals, types and constants the forms and modules share.
Public Module ConcordanceState

    ''' <summary>
    ''' Selects the per-file row in the arrays sized 22, such as fileName and fnPtr; runAligner
    ''' writes into fileName(fnNb, 0) and fnPtr(fnNb, 6), so it must stay between 0 and 22.
    ''' </summary>
    Public fnNb As Integer = 0
    Public dataBlock As String = ""
    ''' <summary>
    ''' requestHttpAsync stores mtChannel + 1 in isPending, so a request on channel 0 still records
    ''' the nonzero value 1.
    ''' </summary>
    Public mtChannel As Integer = 0
    ''' <summary>
    ''' 23 rows (0 to 22) by 6 columns. runAligner uses column 0 of the current row as the output
    ''' path for the aligned TM and empties it after writing.
    ''' </summary>
    Public fileName(22, 5) As String
    Public blockEvents As Boolean = False
    ''' <summary>
    ''' Shared scratch array. runAligner splits the target paragraphs into it, but every call to
    ''' symbolicMTsignature replaces it with word stems. That is why runAligner splits both texts
    ''' again after prepForAlign before pairing paragraphs.
    ''' </summary>
    Public zg As String() = New String(99) {}
    Public autoMode As Integer = 0
    Public docSourceRawNoTags As String = ""
    Public FilterIsApplied(22) As Integer
    Public theJob As Integer = 0
    ''' <summary>
    ''' Arrays declared with a bound, like this one, start with every element set to Nothing rather
    ''' than "", so Len and &amp; work on an element that was never assigned, but .Length on it
    ''' throws; dataBlockCache, by contrast, starts filled with "".
    ''' </summary>
    Public findText(22) As String
    Public thisEntry As String = ""
    Public singleBlock As String = ""
    Public nbrTabs As Integer = 0
    Public catMinimalSetup As Boolean = False
    Public vbBusy As Boolean = False
    ''' <summary>
    ''' U+3008, the CJK left angle bracket. It looks like "&lt;" but is a different character, so
    ''' searches for "&lt;" do not find it.
    ''' </summary>
    Public lessThan As String = ChrW(&H3008)
    Public busformReturn As Integer = 0
    Public uiFontSize As Single = 10
    Public whichGlo As Integer = 0
    Public mtTUs(22) As String
    ''' <summary>
    ''' One builder shared by every caller, like strBuild0, strBuild3 and strBuildFilter; its
    ''' contents persist from one use to the next unless cleared.
    ''' </summary>
    Public strBuild1 As New System.Text.StringBuilder()
    Public tuTargetIdx As Integer = 0
    Public uiFontName As String = "Tahoma"
    Public nbrColumns(22) As Integer
    Public thisTMindex(1) As String
    ''' <summary>
    ''' runAligner passes this through normalizeParagraphs and splits it on vbCr, so each piece
    ''' between carriage returns becomes one target paragraph to pair with the source paragraphs.
    ''' </summary>
    Public targetAsSeenInBrowser As String = ""
    Public xCol(22, 21) As Integer
    Public tuSourceIdx As Integer = 0
    Public MTstatus(22) As Integer
    ''' <summary>
    ''' When True, failures inside requestHttpAsync stop in the debugger or show the failing header
    ''' line in a message box; when False the same failures are caught silently and only the result
    ''' is emptied.
    ''' </summary>
    Public isDebugger As Boolean = False
    Public singleBlockPtr As String = ""
    Public selectedTabBackColor As System.Drawing.Color
    Public modelessFormRunning As Integer = 0
    ''' <summary>
    ''' Source counterpart of targetAsSeenInBrowser. runAligner splits it on vbCr into zh, one entry
    ''' per paragraph, and keeps zh and this text aligned by index.
    ''' </summary>
    Public sourceAsSeenInBrowser As String = ""
    Public originalDocToMT As String = ""
    Public gridFontSize As Single = 11
    Public sourceChunkToMT As String = ""
    Public applicationDir As String = ""
    Public companionsPos(7) As Integer
    Public UItextColor As System.Drawing.Color
    Public xmlChunks(9, 1) As String
    ''' <summary>
    ''' Each element starts as 0, which is CompareMethod.Binary, so every find slot compares
    ''' case-sensitively until a caller stores CompareMethod.Text.
    ''' </summary>
    Public findCase(22) As CompareMethod
    ''' <summary>
    ''' Six slots, indices 0 to 5, each starting as an empty string rather than Nothing.
    ''' </summary>
    Public dataBlockCache() As String = {"", "", "", "", "", ""}
    Public theEOL As String = vbCrLf
    Public tmTUs(22) As String
    Public Const mtFnnb As Integer = 8
    Public isGridKeyDown As Boolean = False
    Public gridCellLines(12, 1) As String
    ''' <summary>
    ''' U+3009, the closing partner of lessThan.
    ''' </summary>
    Public moreThan As String = ChrW(&H3009)
    Public srcWords As String() = {}
    Public isPcom As Boolean = False
    Public findPosInFile As Long = 0
    Public fileBlockSize As Integer = 180000
    Public processFailedOrCancelled As Boolean = False
    Public nCol(22, 21) As String
    Public QAreturns(5000) As String
    Public searchWords() As String
    Public filterDialog As String = ""
    Public strBuild0 As New System.Text.StringBuilder()
    Public suspendDisplay As Boolean = False
    Public endEntryTag As String = ""
    Public isEscape As Boolean = False
    Public startEntryTag As String = ""
    Public busFormShown As Boolean = False
    Public isMacMode As Boolean = False
    Public gridSourceIdx As Integer = 0
    Public fileURL As String = ""
    Public qaID As Integer = 0
    Public idleTabBackColor As System.Drawing.Color
    Public strBuild3 As New System.Text.StringBuilder()
    Public busFormDialogName As String = ""
    Public catScore As Integer = 0
    Public timerIsStarted As Boolean = False
    Public isGridBusy As Boolean = False
    Public gridRowHeight As Integer = 0
    Public findFilter(22, 3) As String
    Public findWW(22) As Boolean
    Public autoCompleteRootWord As String = ""
    Public preFetchSource As String = ""
    Public ListOfAllPunctuationAndSpecials As String = ""
    Public theLogText As String = ""
    Public isQuit As Boolean = False
    Public docParId As Integer = 0
    Public gridHeight As Integer = 0
    Public userSourceLang As String = ""
    Public userTargetLang As String = ""
    Public iniPathFile As String = ""
    Public gridFontName As String = "Segoe UI"
    Public myScrollHeight As Integer = 0
    Public sourceInBrowserHighlighted As String = ""
    Public folderSeparator As String = "\"
    Public strBuildFilter As New System.Text.StringBuilder()
    Public FR_FindText(22) As String
    Public gridTargetIdx As Integer = 0
    Public altKey As String = "Alt"
    Public acDoubleHeight As Integer = 0
    Public myScrollTop As Integer = 0
    Public myScrollPercent As Integer = 0
    ''' <summary>
    ''' symbolicMTsignature keeps any word whose first character appears in this list whole instead
    ''' of truncating it. For example "123456" keeps all six characters, while "source", also six
    ''' characters, becomes "sour".
    ''' </summary>
    Public listOfNumbers As String = ""
    ''' <summary>
    ''' runAligner passes this as the first argument to createNewEntryWFC, so every unit it writes
    ''' to the aligned TM carries this value.
    ''' </summary>
    Public fileUserNameIni As String = ""
    Public ACcache As String = ""
    Public targetDocAfterMT As String = ""
    Public utf8Delta As Integer = 0
    Public gridMaxHeight As Integer = 0
    Public tagList(100, 1) As String
    Public acListType As Integer = 0
    Public catSignatureLength As Integer = 0
    Public savedEOF As Long = 0
    Public gridColumnHeaderHeight As Integer = 0
    Public allowGoToLastLine As Boolean = False
    Public editorTarget100ColorBack As System.Drawing.Color
    Public findConc(22) As String
    Public catGlossaryFile(1) As String
    Public statusPrefix As String = ""
    Public catProposedTarget As String = ""
    Public CatGloIndex(1) As String
    Public writeBuilder As Boolean = False
    Public mtIsActive As Boolean = False
    Public catShowNumbers As Boolean = False
    Public linesInsingleBlock As Integer = 0
    Public sizeOfTextToHL As Integer = 0
    Public doReplaceIdx(22) As Integer
    Public catInSegmentToolbar As Boolean = False
    Public fileAllLanguages As String = ""
    Public thisCol As Integer = 0
    Public byteArray1() As Byte
    Public editorTarget0ColorBack As System.Drawing.Color
    Public gridMaxVisibleLines As Integer = 0
    Public regularTags(40, 3) As String
    Public catCntLines As Integer = 0
    Public firstMTindex As Integer = -1
    Public uiRatio As Single = 1
    Public iBars As Integer = 0
    Public catModels As Integer = 0
    Public qaTotalWarnings As String = ""
    Public sourcePlaceables(60, 2) As String
    Public pixelsPerCharInPopup As Single = 0
    Public listOfLetters As String = ""
    Public catRemoteTMactive As Boolean = False
    Public nowTime As String = ""
    Public catMTOneByOne As Boolean = False
    Public gridFont As System.Drawing.Font
    Public thisLineIsSelected As Boolean = False
    Public lastPageDisplayed As Boolean = False
    Public catMinimalUsesTM As Boolean = False
    Public ptFontSize As Integer = 1
    Public catTMfile As String = ""
    Public windowIsMaximized As Boolean = False
    Public userEducation(30) As Integer
    Public webTargetBackHTMLcolor As String = ""
    Public gridTextColor As System.Drawing.Color
    Public editorTextForeColor As System.Drawing.Color
    Public readBuilder As Boolean = False
    Public isLastBlock As Boolean = False
    Public listOfWhiteSpaces As String = ""
    Public fileSessionId As String = ""
    Public thisLinePtr As Long
    Public userUsesTM As Boolean
    Public catProgress As Boolean
    Public currentTheme As Integer
    Public unPrint(3) As Char
    Public catCntDone As Integer
    Public dgvKeyPressed As Boolean
    Public editorHTMLforecolor As String = ""
    Public gridHeaderSize As Integer
    Public textCharWidth As Integer
    Public editorSourceColorBack As Color
    Public catSingleMTquery As Boolean
    Public mtSourcePreppedForMT As String = ""
    Public catFoundTUs As Integer
    Public currentSegmentID As String = ""
    Public qaReportedPlaceables As String = ""
    ''' <summary>
    ''' Chr(1), the ASCII start-of-heading control character, one of several non-printing markers
    ''' here along with STX, EndOfText and EOT.
    ''' </summary>
    Public Const SOH As String = Chr(1)
    Public docSourceRawWithTags As String = ""
    Public scanTMidx As Integer
    Public LeftWordBorder As String = ""
    Public descSel(3) As String
    Public propSel(3) As String
    Public filterPointerBlock As Integer
    Public segmentAtSoftBreaks As Boolean
    Public recentFiles(20) As String
    Public suspiciousMaximum As Integer
    Public foundEntries(99) As String
    Public editFreehand As String = ""
    Public dgvLineHeight As Integer
    Public gloArrow As String = " ⮞ "
    Public entriesToAdd As String = ""
    Public concordanceGrayColor As Color
    Public catListOfTMmatches As String = ""
    Public charsPerLineInPopup As Single
    Public scanTMcache As String = ""
    Public totalPlaceables As Integer
    Public catOriginalSeg As String = ""
    Public webSourceSegmentHTML As String = ""
    Public typeOfSourceLanguage As Integer
    Public securityWarning As String = ""
    Public theWordBorder As String = ""
    Public cmdStatus As String = ""
    Public catRemoteTM As String = ""
    Public originalDocPtTags As String = ""
    Public docId As Integer
    Public qaWindowTop As Integer
    Public qaWindowLeft As Integer
    Public actingSourceAbbreviations As String = ""
    Public gridBackColor As Color
    Public redundantIndex As String = ""
    Public catMinimalUsesMT As Boolean
    Public userUsesMT As Boolean
    Public userUsesGlo1 As Boolean
    Public mtThreshold As Integer
    Public catMinimalQAinTape As Boolean
    Public suspiciousMinimax As String = ""
    Public filterOperande(32) As String
    Public fontSizes(3) As Single
    Public suspiciousMinimum As Integer
    Public allWhite(5) As Char
    Public thisCellText As String = ""
    ''' <summary>
    ''' U+2029, the Unicode paragraph separator.
    ''' </summary>
    Public Const userSegmentBreak As String = ChrW(&H2029)
    Public thisLine As Integer
    Public backFromFilter As Long
    Public paintLeftOver As String = ""
    Public needToWrite9 As Boolean
    Public punctuationList As String = ""
    Public qaLastRedCell As Integer = -1
    Public listOfQuotes As String = ""
    Public Const vbBel As String = Chr(7)
    Public listOfApostrophes As String = ""
    Public RightWordBorder As String = ""
    Public ListOfSegmentBreaks As String = ""
    Public catPretranslateOnOpen As Boolean
    Public catFullQAonlyReports As Boolean
    Public actingTargetAbbreviations As String = ""
    Public replaceRegex(22) As Boolean
    Public propSelected(22) As String
    Public descSelected(22) As String
    Public catMinimalUsesGlo As Boolean
    Public noIconsOnTabs As Boolean
    Public userUsesGlo2 As Boolean
    Public qaVerifyTags As Boolean
    Public qaVerifyProperNames As Boolean
    Public catPrefill As Boolean
    Public catShowTMcompanion As Boolean
    Public listOfAnonymous As String = ""
    Public winUIfontSize As Single
    Public winGridFontSize As Single
    Public applicationIsClosing As Boolean
    Public thisEntryXlfIdx As String = ""
    Public webSourceBackHTMLColor As String = ""
    Public uiFont As Font
    Public catFont As Font
    Public findReplaceAll As Boolean
    Public lastFilterFound As Boolean
    Public processThisLine As Boolean
    Public processedLineCnt As Integer
    Public startOfSeg As String = ""
    Public catInSegmentToolbarWidth As Integer
    Public msgBoxButtons As MsgBoxStyle = MsgBoxStyle.OkOnly
    Public mtWait(22) As Integer
    Public catTopRatedTU As Integer
    Public qagloCandidates As String = ""
    Public acFontSize As Single
    ''' <summary>
    ''' Chr(11), the ASCII vertical tab.
    ''' </summary>
    Public Const softBreak As String = Chr(11)
    Public fileUTF8Header As Boolean
    Public segHasNumbers As Boolean
    Public listOfNonLetters As String = ""
    Public listOfVarious As String = ""
    Public regexUTF8 As String = ""
    Public httpTimer As String = ""
    Public justPreview As Boolean
    Public savedGridCntLines As Integer
    Public SourceLanguageFamily As Integer
    Public editorTargetFuzzyColorBack As Color
    Public catShowTags As Boolean
    Public catPretranslateToolWithMT As Boolean
    Public clipBoardMode As Boolean
    Public catFullQAinTape As Boolean
    Public catShowGloCompanion As Boolean
    Public suspiciousStopWordRatio As Integer
    Public reorganizeRemoveTags As Boolean
    Public winUIfontName As String = ""
    Public winGridFontName As String = ""
    Public isFirstSegment As Integer
    Public isReallyMac As Boolean
    Public catBlockIsDirty As Integer
    Public muteDebug As Boolean
    Public webTargetSegmentHTML As String = ""
    Public thisRawCellText As String = ""
    Public lastSearchDirection As Integer
    Public translationInProgress As Boolean
    Public replacementsMade As Integer
    Public sourceTerminologyColor1 As Color
    Public sourceTerminologyColor2 As Color
    Public bodyHTML As String = ""
    Public msgBoxTitle As String = ""
    Public edIdx As Integer
    Public makeMTsynchronous As Boolean
    Public catSourceTailTag As String = ""
    Public catSourceHeadTag As String = ""
    Public maxCharInAC As Integer
    Public Const kTilde As String = "~"
    Public lastFilterInspectedBlock As Long
    Public dataBlockHasDifferentTags As Boolean
    Public listOfESP As String = ""
    Public listOfDashes As String = ""
    Public isDoingEvents As Boolean
    Public catMinimalMTOneByOne As Boolean
    Public targetLanguageFamily As Integer
    Public isAgglutinative As Boolean
    Public gridSelectedBackground As Color
    Public findConcExact(22) As Boolean
    Public concordanceIndex(22) As Integer
    Public userUsesRemoteGlossary As Boolean = False
    Public gloAddToRemote As Boolean = False
    Public catSpellcheck As Boolean = True
    Public qaVerifyPlaceables As Boolean
    Public qaVerifyPunctuation As Boolean
    Public qaVerifyLengths As Boolean
    Public qaVerifyFirstLetter As Boolean
    Public qaVerifyTerminology As Boolean
    Public qaVerifyBlockList As Boolean
    Public catFullQAwarnings As Boolean
    Public catFullQAinPostIt As Boolean
    Public catMinimalQAinTapeBottom As Boolean
    Public redYoungest As Boolean = True
    Public suspiciousLengthRatio As Boolean
    Public suspiciousLengthRatioValue As Integer
    Public suspiciousSymbolRatioValue As Integer
    Public analysisCounters(10, 10) As Long
    Public regExp(22) As String
    Public catWasPrefilled As Boolean
    Public docSourceXLIFF As String = ""
    Public repaintProgressBar1 As Boolean
    Public userInformed As Boolean
    Public editHadUnicodeArrows As Boolean
    Public highlightedTextBackground As Color
    Public suggestionRowIdx As Integer
    Public filterField(32) As Integer
    Public filterOperator(32) As Integer
    Public wasMeasuredText As String = ""
    Public isHandleSource As Boolean  ' in Module ConcordanceState
    Public endOfTabs As Integer
    Public tuLngError As Integer
    Public inputBoxDefault As String = ""
    Public tmWasQueried As Boolean
    Public docTargetXLIFF As String = ""
    Public catRemoteInitialTU As String = ""
    Public oldQAtarget As String = ""
    Public tmTargetRaw As String = ""
    Public docSourceWFCTags As String = ""
    Public catListOfRemoteTargets As String = ""
    Public catSegLength As Integer
    Public webSourceAsInBrowser As String = ""
    Public scrollButtonColor As Color
    Public freeMTid As String = "SX"
    Public listOfHanEOS As String
    Public lastStop As Long
    Public oneChar As Char
    Public byteArray2() As Byte
    Public RightParenthesis As String
    Public LeftParenthesis As String
    Public progressBarCaption As String
    Public LineAfterEndText As String = ""
    Public Const pwd As String = "Password"
    Public adminPassword As String = ""
    Public catFreeMTidx As Integer
    Public mtIgnore100 As Boolean
    Public catCopySource As Boolean
    Public autoFuzzy As Integer
    Public gloAddToCritical As Boolean
    Public gloAddToAuxiliary As Boolean
    Public fileOfAnonymous As String = ""
    Public anonymousInList As Boolean
    Public anonymousFigures As Boolean
    Public anonymousEmails As Boolean
    Public redNumbers As Boolean
    Public redPassFilter As Boolean
    Public redSourceTarget As Boolean
    Public redCase As Boolean
    Public suspiciousLength As Boolean
    Public suspiciousStopWords As Boolean
    Public suspiciousSymbolRatio As Boolean
    Public suspiciousRunFilter As Boolean
    Public suspiciousIdentical As Boolean
    Public busFormX As Integer
    Public busFormY As Integer
    Public regexSample As String = ""
    Public catTestSentence As String = ""
    Public whiteSpc(1) As Char
    Public ptCopyright As String = ""
    Public thisEntryBeforeEdit As String = ""
    Public thisPointerBeforeEdit As Long
    Public thisRawEntry As String = ""
    Public srcRawWords() As String = {}
    Public backFromFilterText As String = ""
    Public wasMeasuredlength As Integer
    Public isHandleTarget As Boolean  ' in Module ConcordanceState
    Public lessThanNote As String
    Public moreThanNote As String
    Public foundFindText As String = ""
    Public foundReplacedText As String = ""
    Public reverseFile As Boolean
    Public filterPointer As Integer
    Public redStart(22) As Long
    Public tuMalFormed As Integer
    Public textForeColorRed As Color
    Public webSourceTerminology1 As String
    Public webSourceTerminology2 As String
    Public docTargetRaw As String = ""
    Public mtWasQueried As Boolean
    Public catWidestModel As Integer
    Public Const EndOfText As String = ChrW(3)
    Public docSourceRaw As String = ""
    Public wasLngWarned As Boolean
    Public catGloAutoFuzzy As Boolean
    Public docTargetWFC As String = ""
    Public originalwebTargetSegmentHTML As String = ""
    Public newTargetRaw As String = ""
    Public listOfAlphaNumerics As String
    Public nonBreakingSpace As String
    Public listOfCurrencies As String
    ''' <summary>
    ''' requestHttpAsync sets this to mtChannel + 1 on entry. It is not reset anywhere in the
    ''' request code shown.
    ''' </summary>
    Public isPending As Integer
    Public selectedCellHighlightFailed As Boolean
    Public wasDisplayed As Boolean
    Public freeMTkey As String = ""
    Public nbSpace As String
    Public tagHiddenList(99, 1) As String
    Public tagWysi(99, 1) As String
    Public wxmlTags(99) As String
    Public filterList(99) As String
    Public propList(99) As String
    Public descList(99) As String
    Public filterTestText(22) As String
    Public buttonDefaultBackColor As Color
    Public buttonDefaultForeColor As Color
    Public busFormDialogTab As Integer
    Public skipNextTick As Boolean
    Public needsFocusToTarget As Boolean
    Public boxXY As Size
    Public findSelected(22) As Boolean
    Public filterOffset As Integer
    Public preTranslationRunning As Integer
    Public utf8Search As String = ""
    Public boxLineHeight As Integer
    Public timeStpProgress As String = ""
    Public exportRemoveTags As Boolean
    Public anonymizeFile As Boolean
    Public editorBackgroundColor As Color
    Public catListOfTargets As String = ""
    Public remoteTMwasQueried As Boolean
    Public timedKeyCode As Integer
    Public timerFunctionNumber As Integer
    Public currentMTid As String = ""
    Public Const STX As String = ChrW(2)
    Public Const EOT As String = ChrW(4)
    Public currentPlaceable As Integer = -1
    Public entriesToHighlight(100) As String
    Public deletedTarget As String = ""
    Public oldTargetAsSeenInBrowser As String = ""
    Public statusBarIsTM As Boolean
    Public catLastSave As Integer
    Public gridSelectionBackColor As Color
    ''' <summary>
    ''' Every page built from this header declares UTF-8 and asks the embedded browser for its
    ''' newest document mode.
    ''' </summary>
    Public htmlHeader As String = "<html><head><meta http-equiv=""X-UA-Compatible"" content=""IE=edge""><meta charset=""utf-8""></head>"  ' in Module ConcordanceState
    Public fnPtr(22, 11) As Integer
    ''' <summary>
    ''' A second shared scratch array. runAligner splits source paragraphs into it, requestHttpAsync
    ''' replaces it with header lines while applying headers, and runAligner finally leaves it
    ''' holding just the written file path. Any caller must read it before the next call that reuses
    ''' it.
    ''' </summary>
    Public zh() As String = New String(10) {}
    Public tuFields() As String = New String(50) {}
    Public linePtr(321, 1) As Long
    Public typeOfFilter(22) As Integer
    Public fileDetails(22) As String
    Public FR_ReplaceText(22) As String
    Public MTfetches(22) As Integer
    Public cacheMT(22) As String
    Public gloCandidates(1) As String
    Public webCursor As System.Drawing.Point
    Public textLeftOfCaret As String = ""
    Public freeMTname As String = "…"
    Public CatGloContent(1) As String
    Public filterTestPos As System.Drawing.Point
    ''' <summary>
    ''' symbolicMTsignature joins this list with iniTargetStopWords and searches the result for
    ''' ",stem,". Words are therefore tested after truncation: "translation" is checked as
    ''' ",translat,". A word in either list also removes that stem from texts in the other language.
    ''' </summary>
    Public iniSourceStopWords As String = ""
    Public iniTargetStopWords As String = ""
    ''' <summary>
    ''' StartNew runs when the module's fields are initialized, so elapsed time counts from then,
    ''' not from any later event.
    ''' </summary>
    Public timeNow As System.Diagnostics.Stopwatch = System.Diagnostics.Stopwatch.StartNew()
    Public iniSourceAbbreviations As String = ""
    Public iniTargetAbbreviations As String = ""
    Public hl As System.Drawing.Size
    Public isInputBox As Boolean = False
    Public conc() As String
    Public myRegex As System.Text.RegularExpressions.Regex
    Public dialogFormBackColor As Color = SystemColors.Control
    Public dialogInputForeColor As Color = Color.Black
    Public dialogInputBackColor As Color = Color.White
    Public dialogControlBackColor As Color = SystemColors.Control
    Public buttonBackColor As Color = Color.FromArgb(245, 245, 245)
    Public gridSelectionForeColor As Color = Color.Black
    Public gridSelectedTextColor As Color = Color.Black
    Public exportSource As Boolean = True
    Public exportTarget As Boolean = True
    Public exportCSV As Boolean = False
    Public openAIkey As String = ""
    Public claudeKey As String = ""
    Public tbxEntryNbr As Integer = 0
    Public lastClip As String = ""
    Public concOccurs As Integer = 0

    ''' <summary>
    ''' One machine-translation service. mtDef holds the whole definition as bracketed fields such
    ''' as [id=..][url=..][key=..]. resetMT empties mtName, mtUrl, mtHeader, mtPost and mtSession
    ''' and then calls getMTparameters to parse them again from mtDef.
    ''' </summary>
    Public Structure MTProperty
        Public mtDef As String
        Public mtName As String
        Public mtUrl As String
        Public mtPost As String
        Public mtJson As String
        Public mtHeader As String
        Public mtSession As String
        Public mtApiKey As String
        Public mtMaxLength As Integer
    End Structure
    ''' <summary>
    ''' resetMT writes built-in definitions into slots 0 to 10 and clears 11 to 19. getKeyfromMT
    ''' searches only 0 to 19, so slots 20 to 22 are untouched by both.
    ''' </summary>
    Public mtProperties(22) As MTProperty

    ''' <summary>
    ''' A Structure, so it is a value type. The code changes flObject(i).field in place in the
    ''' array; copying an element to a local variable and changing that copy would leave the array
    ''' unchanged.
    ''' </summary>
    Public Structure FileObject
        Public bStream As System.IO.FileStream
        Public bRead As System.IO.BinaryReader
        Public bWrite As System.IO.BinaryWriter
        ''' <summary>
        ''' Created on first use of the slot by requestHttpAsync, with a 15-second timeout and that
        ''' call's headers as default headers. It is set back to Nothing after any failure, so the
        ''' next call builds a fresh client.
        ''' </summary>
        Public bHttpClient As System.Net.Http.HttpClient
        ''' <summary>
        ''' Holds the latest asynchronous result for the slot. It is emptied on a non-success status
        ''' and left unchanged while bStatus is negative.
        ''' </summary>
        Public bDataReturn As String
        ''' <summary>
        ''' Taken from a Content-Type line in the headers and applied to the body of POST requests.
        ''' It persists across calls for the slot and becomes text/html when nothing was captured.
        ''' </summary>
        Public bContentType As String
        Public bPreviousHeader As String
        Public bLastCall As Long
        Public bBlockPointer As Long
        Public bFileLenChars As Long
        ''' <summary>
        ''' requestHttpAsync sets this to -2 when a request or the saving of its result fails. It
        ''' stores asynchronous results only while the value is above -1.
        ''' </summary>
        Public bStatus As Integer
        Public bUnicode As Integer
        Public bBomSize As Integer
        Public bSourceLang As String
        Public bTargetLang As String
        Public bSrcLng As String
        Public bTrgLng As String
    End Structure
    ''' <summary>
    ''' Indexed by the mtOper argument of requestHttpAsync, so each slot keeps its own HTTP client,
    ''' content type and last result.
    ''' </summary>
    Public flObject(22) As FileObject

    ''' <summary>File types, as fnPtr(n, 3) holds them and the hamburger menu offers their conversions.</summary>
    Public Enum EdTypes
        wfTmxFile = 1
        wfTbxFile = 2
        wfTxtFile = 3
        wfCsvFile = 4
        wfXmlFile = 5
        wfSDLXLIFF = 8
    End Enum

    ''' <summary>
    ''' A read-only alias of docSourceRawNoTags. Writes go to that field, and every read reflects
    ''' its current value.
    ''' </summary>
    Public ReadOnly Property docSourceNoTags As String
        Get
            Return docSourceRawNoTags
        End Get
    End Property

    ''' <summary>
    ''' Converts each of the three color channels to two uppercase hex digits. For example
    ''' buttonBackColor, FromArgb(245, 245, 245), gives "#F5F5F5". Alpha is dropped, so a
    ''' transparent color yields the same string as its opaque form.
    ''' </summary>
    Public Function htmlColor(ByVal c As System.Drawing.Color) As String
        Return "#" & c.R.ToString("X2") & c.G.ToString("X2") & c.B.ToString("X2")
    End Function
End Module

Public Module Aligner
    ''' <summary>
    ''' Built again on every read from ListOfAllPunctuationAndSpecials plus a space and U+00A0
    ''' (no-break space), so a change to that list shows up immediately.
    ''' </summary>
    Public ReadOnly Property ListOfNonLiterals As String
        Get
            Return ListOfAllPunctuationAndSpecials & " " & ChrW(160)
        End Get
    End Property
End Module
