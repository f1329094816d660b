' Prepares one translation unit for editing. It resets per-unit state, renders source and target
' into the two browser panes, and looks up and highlights glossary terms for the source words. It
' also records placeable tokens and colours the target by the memory score. Glossary lookup runs
' findWordInGlossary once per source word: it scans the raw index text for candidate lines,
' confirms them with fuzzyUpTerm and evaluateExpression, extends each hit over the following words
' with rankCandidate, and appends up to three to gloCandidates, which the highlight routines split
' into the shared zh array. Most state lives in module-level arrays and strings such as zh, zg,
' srcWords, whichGlo and foundEntries, so these routines depend on the order openTranslationUnit
' calls them in.
Partial Public Module catTool

	''' <summary>
	''' Cuts a term to a prefix for loose matching. Terms of 0 to 4 characters come back whole, and
	''' longer ones are cut, strong mode keeping one character fewer than weak mode. A 6-character
	''' word keeps 3 characters when strong and 4 when weak, and an 11-character word keeps 6 or 7.
	''' </summary>
	Public Function fuzzyUpTerm(theTerm As String, strongFuzzy As Boolean) As String
		Dim i As Integer = Len(theTerm)

		If strongFuzzy Then
			Select Case i
				Case Is < 2
					Return theTerm
				Case Is > 8
					i = 6
				Case Is > 7
					i = 5
				Case Is > 6
					i = 4
				Case Is > 5
					i = 3
				Case Is > 4
					i = 2
			End Select
		Else
			Select Case i
				Case Is < 2
					Return theTerm
				Case Is > 8
					i = 7
				Case Is > 7
					i = 6
				Case Is > 6
					i = 5
				Case Is > 5
					i = 4
				Case Is > 4
					i = 3
			End Select
		End If

		If i < 1 Then
			i = 1
		End If
		Return Mid(theTerm, 1, i)
	End Function

	''' <summary>
	''' gloTerm arrives with a trailing space, so splitting it yields one piece more than it has
	''' words, and k counts the words after the first. Each following source word, cut by strong
	''' fuzzyUpTerm, must occur somewhere in gloTerm after a space, ignoring case. For 'red apple '
	''' k is 1, so only srcWords(docTermIdx) is tested. Running past the end of srcWords fails only
	''' on the first test; later it accepts the words matched so far.
	''' </summary>
	Public Function evaluateExpression(docTerm As String, docTermIdx As Integer, gloTerm As String) As Boolean
		Dim jj As Integer
		Dim k As Integer
		Dim e As Boolean = True

		k = Split(gloTerm, " ").Length - 2
		For jj = 1 To k
			If docTermIdx > srcWords.Length - 1 Then
				If jj = 1 Then
					e = False
				End If
				Exit For
			End If
			If InStr(1, gloTerm, " " & fuzzyUpTerm(srcWords(docTermIdx), True), CompareMethod.Text) = 0 Then
				e = False
				Exit For
			End If
			docTermIdx += 1
		Next jj

		Return e
	End Function

	Public Sub findWordInGlossary(totalWordsx As Integer)
		Dim jj As Integer
		Dim k As Integer
		Dim l As Integer
		Dim p As Integer
		Dim j As Integer
		Dim faster As Boolean = False
		Dim oneWord As String
		Dim subTotal As Integer = 0
		Dim foundFirstComma As Integer = 1
		Dim twoWordsInc As Boolean
		Dim intWord As String = ""


		' zh is a shared buffer that the scoring loop below and other routines replace with short
		' Split results, so it is regrown to 1000 slots before hits are collected.
		If zh.Length < 1000 Then ReDim zh(999)
		oneWord = srcWords(totalWordsx).ToLower
		' Words under 5 characters must match an index term as a whole word. Longer words only
		' need to share their first 4 characters with an index line, and the closer check happens
		' per hit below.
		If oneWord.Length < 5 Then
			faster = True
		End If
		' A whole word is followed by a space in a term of several words, by a tab in a one-word term.
		Dim nextWholeWord = Function(from As Integer) As Integer
								Dim sp As Integer = InStr(from, CatGloIndex(whichGlo), vbCr & oneWord & " ")
								Dim tb As Integer = InStr(from, CatGloIndex(whichGlo), vbCr & oneWord & vbTab)
								' The earlier of the two hits wins; when only one kind is found it
								' is returned, and 0 ends the search.
								If sp = 0 Or (tb > 0 And tb < sp) Then Return tb Else Return sp
							End Function
		If faster Then
			p = nextWholeWord(1)
		Else
			p = InStr(CatGloIndex(whichGlo), vbCr & Mid(oneWord, 1, 4))
		End If
		' rankCandidate reads this flag, so every candidate built here is extended with truncated,
		' wildcarded source words.
		catGloAutoFuzzy = True
		Do While p > 0
			foundFirstComma = InStr(p + 1, CatGloIndex(whichGlo), vbTab)
			j = InStr(p + 1, CatGloIndex(whichGlo), vbCr)
			' A line runs from a vbCr to the next vbCr, and its term ends at the first tab, which
			' must leave a term of at least 2 characters. CatGloContent is read at the same
			' offsets, so its lines must line up character for character with the index.
			If foundFirstComma > p + 2 And foundFirstComma < j Then
				intWord = Mid(CatGloIndex(whichGlo), p + 1, (foundFirstComma - p - 1))
				'The following needs some explanation
				'In theory a term could include spaces
				'Now if it includes spaces, then index is only searched
				'for the first portien. even if first word is matched
				'normal program just adds that to the folder candidates
				'but we need to check further that they all match
				'This slow routine is only executed if the first words
				'found  in index match, and there is actually more than
				'one word
				If intWord.IndexOf("*") > 1 Then
					' A star after at least two characters makes the term a prefix pattern: the
					' source word must start with the text before the star.
					foundFirstComma = intWord.IndexOf("*")
					twoWordsInc = (oneWord.IndexOf(intWord.Substring(0, foundFirstComma), StringComparison.OrdinalIgnoreCase) = 0)
				Else
					twoWordsInc = (InStr(intWord, " ") > 0)
					If twoWordsInc Then
						twoWordsInc = (evaluateExpression(oneWord, totalWordsx + 1, intWord & " "))
					Else
						' A one-word term matches when the source word starts with its weak
						' prefix, so 'networks' matches 'network' through 'netwo'.
						twoWordsInc = (oneWord.IndexOf(fuzzyUpTerm(intWord, False), StringComparison.OrdinalIgnoreCase) = 0)
					End If
				End If
				If twoWordsInc Then
					' The key 103 minus the term length makes longer terms sort first: a
					' 10-character term gets '93' and a 5-character one '98'. The content line
					' follows after ChrW(7).
					zh(subTotal) = (103 - intWord.Length) & intWord & ChrW(7) & Mid(CatGloContent(whichGlo), p + 1, (j - p - 1))
					subTotal += 1
				End If
				' Stops at 998 hits, so the two blank terminators written after the loop still fit
				' in the 1000 slots.
				If subTotal > 997 Then Exit Do
			End If
			If faster Then
				p = nextWholeWord(p + 1)
			Else
				p = InStr(p + 1, CatGloIndex(whichGlo), vbCr & Mid(oneWord, 1, 4))
			End If
		Loop

		zh(subTotal) = ""
		zh(subTotal + 1) = ""
		subTotal -= 1
		' subTotal now indexes the last hit; with none, gloCandidates stays untouched.
		If subTotal < 0 Then Exit Sub
		If subTotal > 0 Then Array.Sort(zh, 0, subTotal + 1)
		If zg.Length < 1000 Then ReDim zg(999)
		subTotal = 0

		p = 0
		Do
			If zh(p) Is Nothing Then Exit Do
			If zh(p).Length < 2 Then Exit Do
			j = zh(p).IndexOf(ChrW(7))
			If j = 0 Then j = zh(p).Length - 1
			' Substring(2) drops the sort key. rankCandidate returns nothing when even the current
			' word does not fit, and such hits are dropped.
			intWord = rankCandidate(totalWordsx, zh(p).Substring(2))
			If Len(intWord) > 0 Then
				zg(subTotal) = intWord
				subTotal += 1
			End If
			p += 1
		Loop While p <= 998

		zg(subTotal) = ""
		zg(subTotal + 1) = ""
		p = 0
		subTotal = 0

		For p = 0 To zg.Length - 1
			If zg(p) Is Nothing Then Exit For
			j = 0
			If Len(zg(p)) > 0 Then
				j = InStr(zg(p), ChrW(7))
				If j > 0 Then
					' Gives the matched source run and the glossary term; zh is reused because its
					' hits were consumed above.
					zh = Split(Mid(zg(p), 1, j - 1), ChrW(3))
				Else
					zh = Split("A", vbTab)
				End If
			Else
				Exit For
			End If
			' Takes 3-character chunks of the run and the term, up to 41 each, and counts those
			' found anywhere in the other, ignoring case. The total is taken from 9999 and written
			' as 4 hex digits, so an ascending sort puts the closest pair first. A run and term
			' both 'translation memory' give 6 plus 6 hits, so 9987 and the prefix '2703'.
			If zh.Length = 2 And j > 0 Then
				j = 0
				For jj = 1 To Len(zh(0)) - 2 Step 3
					If InStr(1, zh(1), Mid(zh(0), jj, 3), CompareMethod.Text) > 0 Then j += 1
					If jj > 120 Then Exit For
				Next jj
				k = 0
				For jj = 1 To Len(zh(1)) - 2 Step 3
					If InStr(1, zh(0), Mid(zh(1), jj, 3), CompareMethod.Text) > 0 Then k += 1
					If jj > 120 Then Exit For
				Next jj
				j = 9999 - k - j
				zg(p) = Hex(j).PadLeft(4, "0"c) & zg(p)
				subTotal += 1

			Else
				zg(p) = ""
			End If
		Next p

		subTotal -= 1
		If subTotal > 0 Then Array.Sort(zg, 0, subTotal + 1)

		j = 0
		l = 0

		' Appends at most the three best entries, minus their key, each closed by ChrW(5) and
		' ChrW(4). For glossary 0, the best entry for this word also goes to qagloCandidates.
		For p = 0 To zg.Length - 1
			If Len(zg(p)) > 3 Then
				If l = 0 And whichGlo = 0 Then
					qagloCandidates = qagloCandidates & Mid(zg(p), 5) & ChrW(5)
				End If
				l += 1
				gloCandidates(whichGlo) &= Mid(zg(p), 5) & ChrW(5) & ChrW(4)
				j += 1
				If j > 2 Then Exit For
			Else
				Exit For
			End If
		Next p

	End Sub

	''' <summary>
	''' Keeps the longest run of source words from totalWordsx on that the candidate still matches
	''' with Like. Each word is cut when over 5 characters and followed by '*', so 'translation
	''' memory' tests 'trans*', then 'trans* memo*', and returns 'translation memory', ChrW(3) and
	''' the candidate. The trailing '*' also absorbs the candidate's ChrW(7) and content tail. It
	''' stops at the first failing, empty or missing word, or after 257 words.
	''' </summary>
	Public Function rankCandidate(totalWordsx As Integer, thisCandidate As String) As String
		Dim jj As Integer
		Dim trimCnt As Integer = 1
		Dim fullSeg As String = ""
		Dim trimmedSeg As String = ""
		Dim bestCandidate As String = ""
		Do While True
			If totalWordsx > srcWords.Length - 1 Then Exit Do
			If Len(srcWords(totalWordsx)) > 0 Then
				If catGloAutoFuzzy Then
					jj = srcWords(totalWordsx).Length
					If jj > 8 Then
						jj = 5
					ElseIf jj > 5 Then
						jj = 4
					End If
					fullSeg &= Mid(srcWords(totalWordsx), 1, jj) & "* "
				Else
					fullSeg &= srcWords(totalWordsx) & " "
				End If

				trimmedSeg &= srcWords(totalWordsx) & " "
				If thisCandidate Like Trim(fullSeg.ToLower) Then
					bestCandidate = Trim(trimmedSeg) & ChrW(3) & Trim(thisCandidate)
				Else
					Exit Do
				End If
			Else
				Exit Do
			End If

			If trimCnt > 256 Then Exit Do
			totalWordsx += 1
			trimCnt += 1
		Loop
		Return Trim(bestCandidate)
	End Function

	''' <summary>
	''' Skipped whenever autoMode is non-zero. theSeg is passed by value, so the replacements below
	''' only shape the tokens and leave the caller's string unchanged.
	''' </summary>
	Public Sub getSourcePlaceables(theSeg As String)
		Dim n As Integer
		Dim ll As Integer
		Dim alternates As String = ""

		If autoMode Then Exit Sub
		alternates = Replace(",-: ,': ,/: ,<: >,>:> ,lessthan: lessthan,moreThan:moreThan ,&: &,;:; ,:",
				"lessThan", lessThan)
		alternates = Replace(alternates, "moreThan", moreThan)
		ListReplace(theSeg, alternates, CompareMethod.Binary)
		If InStr(theSeg, Space(2)) > 0 Then
			StripMultipleSpaces(theSeg)
		End If
		' Tokens split on single spaces, which is why runs of spaces are collapsed first. At most
		' 51 placeables are kept.
		zh = Split(theSeg, " ")
		totalPlaceables = 0

		For n = 0 To zh.Length - 1
			If isPlaceable(zh(n)) Then
				sourcePlaceables(totalPlaceables, 0) = zh(n)
				sourcePlaceables(totalPlaceables, 2) = zh(n)
				totalPlaceables += 1
			End If
			If totalPlaceables > 50 Then Exit For
		Next n

		' Two blank rows end the list for the loop below.
		sourcePlaceables(totalPlaceables, 0) = ""
		sourcePlaceables(totalPlaceables + 1, 0) = ""
		currentPlaceable = -1
		n = 0
		Do While sourcePlaceables(n, 0).Length > 0
			ll = 0
			' A token holding the lessThan marker reads a number from the two characters after its
			' first and shows tagList's entry for it counted from 1, so 3 picks tagList(2, 0).
			' Other tokens show as themselves.
			If sourcePlaceables(n, 0).IndexOf(lessThan) > -1 Then
				ll = safeIntVal(Mid(sourcePlaceables(n, 0), 2, 2))
			End If
			If ll > 0 Then
				sourcePlaceables(n, 1) = tagList(ll - 1, 0)
			Else
				sourcePlaceables(n, 1) = sourcePlaceables(n, 0)
			End If
			n += 1
		Loop
	End Sub

	''' <summary>
	''' Each zh item starts with ChrW(4), then the source run, ChrW(3) and the entry stored in
	''' foundEntries at l. The run's first case-insensitive occurrence in sourceInBrowserHighlighted
	''' is wrapped in a SPAN whose colour placeholder names the glossary, for the caller to fill in.
	''' The ByRef l and entryIdx count stored entries and highlights, and the loop stops after 100
	''' items or 99 entries.
	''' </summary>
	Public Sub addTermsToSourceAndHighlight(ByRef l As Integer, ByRef entryIdx As Integer)
		Dim jj As Integer
		Dim m As Integer
		Dim n As Integer
		Dim oneTerm As String = ""
		Dim indiColor As String = ""

		For jj = 0 To zh.Length - 1
			If zh(jj).Length > 3 Then
				m = InStr(zh(jj), ChrW(3))
				n = 0
				If m > 2 Then
					oneTerm = Mid(zh(jj), 2, m - 2)
					foundEntries(l) = Mid(zh(jj), m + 1)
					l += 1
					m = InStr(1, sourceInBrowserHighlighted, oneTerm, CompareMethod.Text)
					' The highlight ends before the first LeftWordBorder character from the run's
					' last character on, so a run stopping inside a word is stretched to the
					' word's end.
					For n = m + oneTerm.Length - 1 To sourceInBrowserHighlighted.Length - 1
						If InStr(LeftWordBorder, Mid(sourceInBrowserHighlighted, n, 1)) > 0 Then
							Exit For
						End If
					Next n
				End If
				If m > 0 And n > m And oneTerm.Length > 2 Then
					indiColor = "<SPAN id=wf STYLE=" & ChrW(34) & "background-color: {hColor" & whichGlo & "};" & ChrW(34) & ">"
					' Mid is 1-based, so a match at position 1 has no leading text to keep.
					If m > 1 Then
						sourceInBrowserHighlighted =
								Mid(sourceInBrowserHighlighted, 1, m - 1) & indiColor & Mid(sourceInBrowserHighlighted, m, n - m) & "</SPAN>" &
								Mid(sourceInBrowserHighlighted, n)
					Else
						sourceInBrowserHighlighted =
								indiColor & Mid(sourceInBrowserHighlighted, m, n - m) & "</SPAN>" &
								Mid(sourceInBrowserHighlighted, n)
					End If
					entryIdx += 1
				End If
			End If

			If jj > 98 Or l > 98 Then Exit For
		Next jj
	End Sub

	''' <summary>
	''' zh holds tab-separated remote lines of term and translation. A term not yet in foundEntries
	''' is stored in its first empty slot, appended to gloCandidates in the layout
	''' findWordInGlossary uses, and highlighted with the generic {hColor} placeholder. max counts
	''' highlights, and a blank entriesToHighlight there ends the list.
	''' </summary>
	Public Sub addRemoteTermsToSourceAndHighlight(ByRef sourceInBrowserHighlighted As String, ByRef l As Integer)
		Dim jj As Integer
		Dim m As Integer
		Dim n As Integer
		Dim max As Integer

		max = 0
		For jj = 0 To zh.Length - 1
			If zh(jj).Length > 3 Then
				zg = Split(zh(jj), vbTab)
				If zg.Length > 1 Then
					'only for Remote Glossary: use previous found content and put in appropriate place
					For n = 0 To foundEntries.Length - 1
						If Len(foundEntries(n)) < 1 Then Exit For
						If InStr(1, foundEntries(n), zg(0), CompareMethod.Text) > 0 Then
							' n = -1 marks a duplicate so it is neither stored nor highlighted;
							' otherwise the loop leaves n at the first empty slot.
							n = -1
							Exit For
						End If
					Next n
					'end routine for remote glossary
				End If
				m = 0
				If n >= 0 And zg.Length > 1 Then
					foundEntries(n) = ChrW(4) & zg(0) & ChrW(3) & zg(0)
					gloCandidates(whichGlo) &= zg(0) & ChrW(3) & zg(1) & ChrW(7) & zh(jj) & ChrW(5) & ChrW(4)
					m = InStr(1, sourceInBrowserHighlighted, zg(0), CompareMethod.Text)
					For n = m + zg(0).Length - 1 To sourceInBrowserHighlighted.Length - 1
						If InStr(LeftWordBorder, Mid(sourceInBrowserHighlighted, n, 1)) > 0 Then
							Exit For
						End If
					Next n
				End If
				If m > 0 And n > m And zg(0).Length > 2 Then
					If m > 1 Then
						sourceInBrowserHighlighted =
								Mid(sourceInBrowserHighlighted, 1, m - 1) &
								"<SPAN id=wf STYLE=" & ChrW(34) & "background-color: {hColor};" & ChrW(34) & ">" &
								Mid(sourceInBrowserHighlighted, m, n - m) &
								"</SPAN>" &
								Mid(sourceInBrowserHighlighted, n)
					Else
						sourceInBrowserHighlighted =
								"<SPAN id=wf STYLE=" & ChrW(34) & "background-color: {hColor};" & ChrW(34) & ">" &
								Mid(sourceInBrowserHighlighted, m, n - m) &
								"</SPAN>" &
								Mid(sourceInBrowserHighlighted, n)
					End If
					max += 1
				End If
			End If

			If jj > 98 Then Exit For
		Next jj

		entriesToHighlight(max) = ""
	End Sub

	Public Sub openTranslationUnit()
		Dim jj As Integer
		Dim n As Integer
		Dim tempVal As String


		n = 0
		catWasPrefilled = False
		firstMTindex = -1
		If Not catFullQAonlyReports Then
			If QAreturns Is Nothing Then ReDim QAreturns(5000)
			QAreturns(0) = ""
			QAreturns(1) = ""
		End If
		oldQAtarget = "*!%:?"
		catModels = 0
		mtTUs(22) = ""
		preFetchSource = ""
		' openBinaryFile works on the global fnNb, so it is swapped to mtFnnb and restored.
		If fileName(mtFnnb, 0).Length > 0 And flObject(mtFnnb).bStatus < 1 Then
			jj = fnNb
			fnNb = mtFnnb
			openBinaryFile(True)
			fnNb = jj
		End If
		mtSourcePreppedForMT = ""
		sourceAsSeenInBrowser = ""
		If autoMode = 0 Then
			sourceChunkToMT = ""
		End If
		mtChannel = 0
		resetTwoDimStringArray(tagList)
		resetTwoDimStringArray(regularTags)
		resetStringArray(tmTUs, -1, False)
		resetStringArray(mtTUs, -1, False)
		' In autoMode 2 the next unit is fetched here, and a unit whose target already has text is
		' left as it is.
		If autoMode = 2 Then
			goGetOneTU()
			If tuFields(tuTargetIdx).Trim(unPrint).Length > 0 Then Exit Sub
		End If
		blockEvents = True

		docSourceXLIFF = tuFields(tuSourceIdx).Trim(unPrint)
		docTargetXLIFF = tuFields(tuTargetIdx).Trim(unPrint)
		catOriginalSeg = "wxcez!a"
		webSourceSegmentHTML = ""
		deletedTarget = ""
		sourceAsSeenInBrowser = tagXLIFFSegment_To_Display(docSourceXLIFF, 0, 1, False)
		' Starting each list with ChrW(4) makes every item split on ChrW(5) begin with it, which
		' addTermsToSourceAndHighlight skips.
		gloCandidates(0) = ChrW(4)
		gloCandidates(1) = ChrW(4)
		qagloCandidates = ""
		resetStringArray(foundEntries, -1, False)
		If autoMode = 0 Then
			getWordsFromString(sourceAsSeenInBrowser)
		End If
		If autoMode = 0 And (Len(CatGloIndex(0)) > 4 Or Len(CatGloIndex(1)) > 4) Then
			sourceInBrowserHighlighted = sourceAsSeenInBrowser
			n = 0
			whichGlo = 0
			Do
				'5 sep 2013
				' and fix so that if no glossary set up, it won't try to run through glossary
				If catMinimalSetup Then
					If Not catMinimalUsesGlo And whichGlo = 0 Then Exit Do
					If whichGlo = 1 Then Exit Do
				Else
					If Not userUsesGlo1 And whichGlo = 0 Then whichGlo = 1
					If Not userUsesGlo2 And whichGlo = 1 Then Exit Do
				End If
				For jj = 0 To srcWords.Length - 1
					If srcWords(jj).Length > 2 Then
						findWordInGlossary(jj)
					End If
				Next jj
				ReplaceIfFound(gloCandidates(whichGlo), ChrW(5) & ChrW(5), ChrW(5), CompareMethod.Binary)
				If Len(gloCandidates(whichGlo)) > 4 Then
					zh = Split(gloCandidates(whichGlo), ChrW(5))
					jj = 0
					' jj restarts at 0 per glossary and returns the entries stored; n carries the
					' highlight count across both glossaries.
					addTermsToSourceAndHighlight(jj, n)
					If jj > 0 Then
						ReplaceIfFound(sourceInBrowserHighlighted, "{hColor0}", webSourceTerminology1, CompareMethod.Binary)
						ReplaceIfFound(sourceInBrowserHighlighted, "{hColor1}", webSourceTerminology2, CompareMethod.Binary)
					End If
				End If
				whichGlo += 1
			Loop While whichGlo < 2
			whichGlo = 0
		Else
			sourceInBrowserHighlighted = sourceAsSeenInBrowser
		End If

		targetAsSeenInBrowser = tagXLIFFSegment_To_Display(docTargetXLIFF, 100, 1, False)
		oldTargetAsSeenInBrowser = targetAsSeenInBrowser
		docTargetWFC = convertXLIFFtagsToWFC(targetAsSeenInBrowser)
		docTargetRaw = stripDownSegmentNoTagsNoNumbers(docTargetWFC, False, 0)
		originalwebTargetSegmentHTML = getBrowserHTML(Solnorix.WebBrowserTarget, False)
		catOriginalSeg = ""
		If Len(originalwebTargetSegmentHTML) > 0 Then
			If Solnorix.WebBrowserTarget.Document.GetElementById("seg") IsNot Nothing Then
				If Solnorix.WebBrowserTarget.Document.GetElementById("seg").OuterHtml IsNot Nothing Then
					catOriginalSeg = Solnorix.WebBrowserTarget.Document.GetElementById("seg").OuterHtml
					' Keeps the 'seg' element from its first '>' on, dropping the opening tag's
					' attributes.
					jj = InStr(catOriginalSeg, ">")
					If jj > 0 Then
						catOriginalSeg = Mid(catOriginalSeg, jj)
					End If
					ListReplace(catOriginalSeg, ",^013:,^010:,^034:,':, =:=,= :=,", CompareMethod.Binary)
				End If
			End If
		End If

		docSourceRaw = removePlusToolsTags(sourceAsSeenInBrowser, False)
		docSourceWFCTags = convertXLIFFtagsToWFC(sourceAsSeenInBrowser)
		'remove tags from WFC text
		docSourceRawWithTags = stripDownSegmentNoTagsNoNumbers(docSourceWFCTags, True, 0)
		If InStr(docSourceRawWithTags, "&t") > 0 Then
			docSourceRawNoTags = removeWFCTags(docSourceRawWithTags)
		Else
			docSourceRawNoTags = docSourceRawWithTags
		End If
		If InStr(docSourceRawNoTags, "&f") > 0 Then
			docSourceRawNoTags = removeWFCTags(docSourceRawNoTags)
		End If
		If webSourceBackHTMLColor.Length < 2 Then
			webSourceBackHTMLColor = htmlColor(editorSourceColorBack)
			Solnorix.WebBrowserSource.BackColor = editorSourceColorBack
			Solnorix.WebBrowserSource.ForeColor = editorTextForeColor
		End If
		webSourceAsInBrowser = tagXLIFFSegment_To_HTML(sourceInBrowserHighlighted, 0, editorHTMLforecolor, webSourceBackHTMLColor, True)
		getSourcePlaceables(webSourceAsInBrowser)
		writeIntoWebSource(webSourceAsInBrowser, Solnorix.WebBrowserSource)
		webSourceSegmentHTML = getBrowserHTML(Solnorix.WebBrowserSource, False)
		mtWasQueried = False
		tmWasQueried = False


		leverageUnit()
		' With memory in use, a score over 99 gives the 100% colour, and a score of 50 or more or
		' an existing target gives the fuzzy colour. Anything else, or no memory, gets the
		' no-match colour.
		If Not catMinimalSetup And userUsesTM Or catMinimalSetup And catMinimalUsesTM Then
			If targetAsSeenInBrowser.Length > 0 Or catScore > 49 Then
				If catScore > 99 Then
					webTargetBackHTMLcolor = htmlColor(editorTarget100ColorBack)
					Solnorix.WebBrowserTarget.BackColor = editorTarget100ColorBack
				Else
					webTargetBackHTMLcolor = htmlColor(editorTargetFuzzyColorBack)
					Solnorix.WebBrowserTarget.BackColor = editorTargetFuzzyColorBack
				End If
			Else
				webTargetBackHTMLcolor = htmlColor(editorTarget0ColorBack)
				Solnorix.WebBrowserTarget.BackColor = editorTarget0ColorBack
			End If
		Else
			webTargetBackHTMLcolor = htmlColor(editorTarget0ColorBack)
			Solnorix.WebBrowserTarget.BackColor = editorTarget0ColorBack
		End If
		tempVal = tagXLIFFSegment_To_HTML(targetAsSeenInBrowser, 100, editorHTMLforecolor, webTargetBackHTMLcolor, False)
		targetAsSeenInBrowser = targetAsSeenInBrowser
		writeIntoWebTarget(tempVal)
		' suspendDisplay is cleared only while the tool strip refreshes.
		suspendDisplay = False
		If autoMode = 0 Then
			Solnorix.setToolStrip(True)
		End If
		suspendDisplay = True

	End Sub
	''' <summary>
	''' Polls a channel whose MTstatus is 2 or 4, swapping autoMode to -2 around each getMTafterSend
	''' call and restoring it. The loop ends once the status is not 2, so a 4 gets one poll unless
	''' it turns into 2. The channel's HTTP client is released in every case.
	''' </summary>
	Public Sub exhaustMTsubmission()
		Dim m As Integer
		Dim tempInt As Integer

		'goes until it gets an answer or three tries (2 after first)
		If MTstatus(mtChannel) = 2 Or MTstatus(mtChannel) = 4 Then
			m = 0
			Do
				tempInt = autoMode
				autoMode = -2
				getMTafterSend(False)
				waitMilliSeconds(10, False)
				autoMode = tempInt
				If MTstatus(mtChannel) <> 2 Then Exit Do
				m += 1
			Loop While m <= 2
		End If

		flObject(mtChannel).bHttpClient = Nothing
	End Sub
End Module
