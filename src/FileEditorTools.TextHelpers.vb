Imports System.IO

Partial Public Module FileEditorTools
	''' <summary>
	''' Finds the first occurrence of theParam anywhere in theText and takes what follows it up to
	''' the first closing char found, else the first CR or LF, else the end of the text. For
	''' example, text "a=5;" with param "a" and closingChars ";" gives end 4, raw value "=5", and
	''' then "5". With no closingChars, a leading "=" is kept. Any exception gives "".
	''' </summary>
	Public Function findIniParam(theText As String, theParam As String, Optional ByVal closingChars As String = "") As String
		' returns the value of a parameter in the via theParam delivered string theText
		' closingChars are characters to omit, eg. "]" would omit closing bracket of array
		If theText Is Nothing Then theText = ""
		Dim cut, endLine As Integer, subCut As Integer = 1
		Dim val As String = ""
		Try
			cut = InStr(theText, theParam)
			If cut < 1 Then
				Return ""
			End If
			' if closing char is also character in paramter name:
			If InStr("]})>", closingChars) > 0 Then subCut = 0
			If Len(closingChars) > 0 Then
				' Only the first closing char's search skips subCut characters past the name. The
				' second and third start right after theParam.
				endLine = InStr(cut + Len(theParam) + subCut, theText, Mid(closingChars, 1, 1))
				If endLine = 0 And Len(closingChars) > 1 Then endLine = InStr(cut + Len(theParam), theText, Mid(closingChars, 2, 1))
				If endLine = 0 And Len(closingChars) > 2 Then endLine = InStr(cut + Len(theParam), theText, Mid(closingChars, 3, 1))
			End If
			If endLine = 0 Then endLine = InStr(cut, theText, vbCr)
			If endLine = 0 Then endLine = InStr(cut, theText, vbLf)
			' Covers both "not found" (0) and a match that lies before the parameter, so the value
			' then runs to the end of the text.
			If endLine < cut Then endLine = Len(theText) + 1
			If endLine > Len(theParam) Then
				val = Mid$(theText, cut + Len(theParam), endLine - cut - Len(theParam))
				If Len(closingChars) > 0 Then   ' remove closing chars when length>0
					' Up to two leading characters are stripped when each is "=" or one of
					' closingChars, so "==x" or "=]x" both become "x".
					If InStr("=" + closingChars, Mid(val, 1, 1)) > 0 Then val = Mid(val, 2)
					If InStr("=" + closingChars, Mid(val, 1, 1)) > 0 Then val = Mid(val, 2)
				End If
				Return val
			Else
				Return ""
			End If
		Catch ex As Exception
			Return ""
		End Try
	End Function
	''' <summary>
	''' Strips characters listed in listOfWhiteSpaces plus addWhiteSpaces from both ends, one at a
	''' time, but never shortens the text below one character; so a lone tab stays. The list is
	''' filled by initLinguisticVariables, so before that call only addWhiteSpaces is used. The
	''' closing Trim removes only spaces.
	''' </summary>
	Public Sub trimWhiteSpaces(ByRef theText As String, Optional ByVal addWhiteSpaces As String = "")
		' trim whitespaces at the beginning and end of string
		' also removes line breaks
		If theText Is Nothing Then theText = ""
		If theText.Length > 1 Then
			Do While InStr(listOfWhiteSpaces & addWhiteSpaces, theText.Substring(0, 1)) > 0 And theText.Length > 1
				theText = Mid(theText, 2)
			Loop
		End If
		If theText.Length > 1 Then
			Do While InStr(listOfWhiteSpaces & addWhiteSpaces, theText.Substring(theText.Length - 1)) > 0 And theText.Length > 1
				theText = Mid(theText, 1, Len(theText) - 1)
			Loop
		End If
		theText = Trim(theText)
	End Sub
	''' <summary>
	''' Fills the shared character-class strings (punctuation, word borders, digits, letters,
	''' whitespace) that other routines test membership against with InStr. Several lists depend on
	''' typeOfSourceLanguage and on the current file object's language, so it must run again when
	''' these change.
	''' </summary>
	Public Sub initLinguisticVariables()
		' special characters encoding prone to errors
		' keep all encodings here
		' none of the strings below contain actual encoded characters, but character code words in ascii code only
		' so, encoding of file is irrelevant as far as these codewords are concerned
		Dim u1 As Integer
		Dim u2 As Integer
		Dim tempString As String = ""
		nonBreakingSpace = Chr(160)
		listOfESP = vbCrLf & vbVerticalTab & vbFormFeed & vbTab
		listOfQuotes = ""
		listOfApostrophes = ChrW(145) & ChrW(146) & "`´"
		listOfDashes = ""
		listOfVarious = ChrW(133) & ChrW(188) & ChrW(189) & ChrW(190) & ChrW(169) & ChrW(174) & ChrW(153)
		ListOfAllPunctuationAndSpecials = "-'/[]{}().,;!?:\_=&+|<>@#*｡°%~^`" & ChrW(160) & vbTab & """" & listOfQuotes & listOfDashes & listOfApostrophes & listOfVarious
		RightParenthesis = ">}])'""" & Chr(187) & Chr(146) & Chr(148)
		LeftParenthesis = "<{[('""" & Chr(171) & Chr(145) & Chr(147)
		LeftWordBorder = Space(3) & LeftParenthesis & vbCr & vbTab & vbVerticalTab & Chr(7) & vbFormFeed & vbLf & Chr(21) & ChrW(160) & lessThan & "°.?,;&:!>}]=+* （｟［｛"
		RightWordBorder = Space(3) & RightParenthesis & vbCr & vbTab & vbVerticalTab & Chr(7) & vbFormFeed & vbLf & Chr(19) & ChrW(160) & moreThan & "°.?,;&:!<{[=+* ）｠］｝"
		theWordBorder = LeftWordBorder & RightWordBorder & "/\-"
		' Writing starts at position u1, the original length, so the string padded by 111 spaces
		' holds exactly the 112 codes from &H2000 through 8303.
		u1 = Len(ListOfAllPunctuationAndSpecials)
		ListOfAllPunctuationAndSpecials = ListOfAllPunctuationAndSpecials & Space(111)
		u2 = &H2000 ' typographical chars
		Do
			Mid(ListOfAllPunctuationAndSpecials, u1, 1) = ChrW(u2)
			u1 += 1
			u2 += 1
		Loop Until u2 > 8303

		If Len(ListOfSegmentBreaks) < 2 Then ListOfSegmentBreaks = ".:!?" & vbTab
		If typeOfSourceLanguage > 2 Then
			If InStr(",ja,zh,ko,th,", "," & flObject(fnNb).bSrcLng & ",") > 0 Then
				ListOfSegmentBreaks = Mid(ListOfSegmentBreaks, 1, Len(ListOfSegmentBreaks)) & "｡。…？．：！"
			End If
			listOfApostrophes = Mid(listOfApostrophes, 1, 3)
			listOfVarious = Mid(listOfVarious, 1, 1)
			Mid(ListOfAllPunctuationAndSpecials, 1 + 26, 1) = "'" : Mid(ListOfAllPunctuationAndSpecials, 1 + 36, 1) = "'" : Mid(ListOfAllPunctuationAndSpecials, 1 + 39, 2) = "''"
		End If
		listOfCurrencies = "$" & ChrW(128) & "£¥"
		listOfNumbers = "0123456789" & Space(50)
		' ChrW adds 65536 to a negative argument, so counting u2 down from -231 to -239 writes 9
		' characters into positions 11 to 19.
		u1 = 11 : u2 = -231 ' full width digits 9 down to 1
		Do
			Mid(listOfNumbers, u1, 1) = ChrW(u2)
			u1 = u1 + 1 : u2 = u2 - 1
		Loop Until u2 < -239
		u2 = &H660 ' Arabic-Indic digits
		Do
			' Each pass writes two characters but advances u1 by only one, so each second
			' character is overwritten by the next pass. Only the last pass leaves both &H668 and
			' &H6F8.
			Mid(listOfNumbers, u1, 2) = ChrW(u2) & ChrW(u2 + &H90)
			u1 = u1 + 1 : u2 = u2 + 1
		Loop Until u2 > &H660 + 8
		' Removes the unused padding, leaving the ASCII digits followed by the extra digit
		' characters with no gaps.
		listOfNumbers = Replace(Trim(listOfNumbers), " ", "")
		' Full Width Punctuation
		If typeOfSourceLanguage > 2 Then
			tempString = Space(1024)
			u1 = 1  ' position in tempString
			u2 = &H3000  ' Japanese Punctuations at &H3000 and around
			Do
				Mid(tempString, u1, 1) = ChrW(u2)
				u1 += 1
				u2 += 1
			Loop Until u2 > &H303F ' Ends at around &H303F

			Mid(tempString, u1, 1) = ChrW(&H30FB) ' ・ &H30FB
			' 30FB ・ KATAKANA MIDDLE DOT missing from above range. Special Case.
			u1 += 1

			u2 = -1  '  at Range &HFF01 thru &HFFFF
			Do
				sVar = ChrW(u2)
				' Keeps only characters whose lower and upper case are equal, dropping anything
				' with a case pair, from the 255 codes &HFFFF down to &HFF01.
				If LCase(sVar) = UCase(sVar) Then  ' Symbols can pass by. Need Letters Here.
					Mid(tempString, u1, 1) = sVar
					u1 += 1
				End If
				u2 -= 1
			Loop Until u2 < -255
			' Taking the Mid up to u1 also appends one trailing padding space after the last
			' written character.
			ListOfAllPunctuationAndSpecials = ListOfAllPunctuationAndSpecials & Mid(tempString, 1, u1)
		End If
		If Len(listOfLetters) < 2 Then
			listOfLetters = Space(255)
			u1 = 1
			u2 = 96
			Do
				sVar = ChrW(u2)
				' The Text compare also rejects a character whose other case is already stored,
				' and each kept letter is stored lower case.
				If UCase(sVar) <> LCase(sVar) And InStr(1, listOfLetters, sVar, CompareMethod.Text) = 0 Then
					Mid(listOfLetters, u1, 1) = LCase(sVar)
					u1 += 1
				End If
				u2 = u2 + 1
			Loop Until u2 > 255
			' Appends 26 characters with codes from -198 down to -223, which ChrW maps to 65536
			' plus the value.
			u2 = -198
			Do
				Mid(listOfLetters, u1, 1) = ChrW(u2)
				u1 = u1 + 1 : u2 = u2 - 1
			Loop Until u2 < -223
			listOfLetters = RTrim(listOfLetters) & "-－"
		End If
		listOfAlphaNumerics = listOfLetters & listOfNumbers
		listOfHanEOS = "｡。…？．：！"
		ListOfAllPunctuationAndSpecials = ListOfAllPunctuationAndSpecials & "　" & listOfHanEOS & listOfESP
		listOfNonLetters = ListOfAllPunctuationAndSpecials & listOfESP
		listOfWhiteSpaces = " " & vbTab & Chr(160) & vbCr & vbLf & vbNullChar & vbVerticalTab & vbFormFeed & Chr(14)
	End Sub
	''' <summary>
	''' Removes every span from Ustart to the next Uend, inclusive. For example, "a&lt;b&gt;c" with
	''' "&lt;" and "&gt;" gives "ac". A replaceChar above 0 instead overwrites the span with that
	''' character code and keeps the length. The search for Uend starts one past Ustart, so equal
	''' markers pair up. The inner scan stops at 999 spans or at a Ustart with no Uend, and the
	''' outer loop repeats at most 9 times.
	''' </summary>
	Public Sub DeleteBetween(ByRef strT As String, Ustart As String, Uend As String, Optional ByVal IsCase As CompareMethod = CompareMethod.Binary, Optional replaceChar As Integer = 0)
		'  replaceChar is character for replacement: 0,1,2 - all characters removed
		Dim curLoc, firLoc, cnt As Integer
		Dim i, j As Integer
		Do While InStr(1, strT, Ustart, IsCase) > 0 And j < 9
			i = 1 : cnt = 0
			Do While InStr(i, strT, Ustart, IsCase) > 0 And cnt < 999
				firLoc = InStr(i, strT, Ustart, IsCase) : curLoc = InStr(firLoc + 1, strT, Uend, IsCase)
				If firLoc > 0 And curLoc > firLoc Then
					If replaceChar > 0 Then Mid(strT, firLoc, (curLoc - firLoc + Len(Uend))) = StrDup(curLoc - firLoc + Len(Uend), ChrW(replaceChar))
					If replaceChar <= 0 Then strT = Mid(strT, 1, firLoc - 1) & Mid(strT, curLoc + Len(Uend))
					i = firLoc + 1
				Else : Exit Do
				End If
				cnt += 1
			Loop
			j += 1
		Loop
	End Sub
	Public Sub ListReplace(ByRef hayStack As String, paramList As String, Optional ByVal iCase As CompareMethod = CompareMethod.Binary)
		' make replacements in a string from a defining list, each replacement
		' is separated from other with a "," and each replacement consists of Needle to replace
		' and replacement, both separated with a ":" character
		' eg. ",one:two,three:four," replaces "one" with "two", and "three" with "four"
		Dim st1, st2, st3, i As Integer
		Dim k As Boolean = False
		' Decodes ^nnn codes before the list is split. A code for "," or ":" therefore turns into
		' a separator and changes the parse.
		If paramList.IndexOf("^01") > -1 Then
			paramList = paramList.Replace("^013", vbCr)
			paramList = paramList.Replace("^010", vbLf)
		End If
		If paramList.IndexOf("^00") > -1 Then
			paramList = paramList.Replace("^009", vbTab)
		End If
		If paramList.IndexOf("^03") > -1 Then paramList = paramList.Replace("^034", """")
		st1 = paramList.IndexOf("^")
		Do While st1 > -1
			st2 = safeIntVal(paramList.Substring(st1 + 1, 3))
			If st2 > 0 And st2 < 256 Then
				k = True : Mid(paramList, st1 + 1, 4) = Chr(st2) & StrDup(4, Chr(6)) ' multiples of ^xxx will be deleted
			End If
			st1 = paramList.IndexOf("^", st1 + 1)
		Loop
		If k Then paramList = paramList.Replace(Chr(6), "") ' do once for speed
		' The list must start with ",". Each needle runs from a comma to the next colon, and its
		' replacement runs up to the next comma, so a needle cannot hold ":" and a replacement
		' cannot hold ",". At most 257 pairs are processed.
		i = 0 : st1 = paramList.IndexOf(",") : st2 = paramList.IndexOf(":")
		Do While st2 > st1
			If InStr(1, hayStack, paramList.Substring(st1 + 1, st2 - st1 - 1), iCase) > 0 Then
				st3 = paramList.IndexOf(",", st2)
				If st3 > st2 Then _
				hayStack = Replace(hayStack, paramList.Substring(st1 + 1, st2 - st1 - 1), paramList.Substring(st2 + 1, st3 - st2 - 1), 1, -1, iCase)
			End If
			st1 = paramList.IndexOf(",", st1 + 1) : If st1 < 0 Or i > 256 Then Exit Sub
			st2 = paramList.IndexOf(":", st1 + 1) : i = i + 1
		Loop
	End Sub
	''' <summary>
	''' Returns True only when sFind occurred and was replaced. A Nothing sText becomes "" and
	''' returns False, and an exception also yields False.
	''' </summary>
	Public Function ReplaceIfFound(ByRef sText As String, sFind As String, sReplace As String, Optional ByVal isCase As CompareMethod = CompareMethod.Binary) As Boolean
		If sText Is Nothing Then
			sText = ""
			Return False
		End If
		If sFind Is Nothing Then Return False
		Try
			If InStr(1, sText, sFind, isCase) > 0 Then
				sText = Replace(sText, sFind, sReplace, 1, -1, isCase)
				Return True
			End If
			Return False
		Catch ex As Exception
			Return False
		End Try
	End Function
	''' <summary>
	''' Marks each character to escape with Chr(5) in place, then swaps all marks at once, so
	''' inserted entities are not scanned again. "&lt;" followed by "!" and "&gt;" preceded by "-"
	''' are left alone, which keeps comments intact. "&amp;" counts as an existing entity when a ";"
	''' follows within 6 positions. For example, "&lt;b&gt; &amp; c" becomes "&amp;lt;b&amp;gt;
	''' &amp;amp; c".
	''' </summary>
	Public Function escapeXML_HTML(theSeg As String) As String
		' double escape already escaped characters & escape single < > & '
		Dim cut, jumpBack As Integer
		Dim concErr As Boolean = False
		cut = 0
		jumpBack = 1

		Do
			cut = InStr(jumpBack, theSeg, "<")
			jumpBack = InStr(cut + 1, theSeg, ">")
			If cut = 0 Then Exit Do
			If Mid(theSeg, cut + 1, 1) <> "!" Then : Mid(theSeg, cut, 1) = Chr(5) : concErr = True
			End If
			jumpBack = cut + 1
		Loop
		If concErr Then theSeg = theSeg.Replace(Chr(5), "&lt;")
		jumpBack = 1 : concErr = False

		Do
			cut = InStr(jumpBack, theSeg, ">")
			' A ">" in the first position ends this pass, so any later ">" stays unescaped.
			If cut < 2 Then Exit Do
			If Mid(theSeg, cut - 1, 1) <> "-" Then : Mid(theSeg, cut, 1) = Chr(5) : concErr = True
			End If
			jumpBack = cut + 1
		Loop
		If concErr Then theSeg = theSeg.Replace(Chr(5), "&gt;")
		jumpBack = 1 : concErr = False

		Do
			cut = InStr(jumpBack, theSeg, "&")
			If cut < 1 Then Exit Do
			Dim cut1 As Integer = InStr(cut, theSeg, ";")
			If cut1 = 0 Or cut1 > cut + 6 Then : Mid(theSeg, cut, 1) = Chr(5) : concErr = True
			End If
			jumpBack = cut + 1
		Loop
		If concErr Then theSeg = theSeg.Replace(Chr(5), "&amp;")
		' Collapses double escaping that an already escaped "&amp;" would otherwise produce.
		If theSeg.IndexOf("&amp;amp;") > -1 Then theSeg = Replace(theSeg, "&amp;amp;", "&amp;")
		Return theSeg
	End Function
	Public Sub unEscapeXML_HTML(ByRef theSeg As String)
		' turn XML water into wine
		If theSeg.IndexOf("&amp;amp;") > -1 Then theSeg = Replace(theSeg, "&amp;amp;", "&amp;") ' replace  &amp;amp; "by wrong programs" with &amp;
		If InStr(theSeg, "&lt;") > 0 Then theSeg = theSeg.Replace("&lt;", "<")
		If InStr(theSeg, "&gt;") > 0 Then theSeg = theSeg.Replace("&gt;", ">")
		' "&amp;" is decoded last, so "&amp;lt;" becomes the text "&lt;" and not "<".
		If InStr(theSeg, "&amp;") > 0 Then theSeg = theSeg.Replace("&amp;", "&")
	End Sub
	''' <summary>
	''' Appends a timed line to theLogText and rewrites the whole log to debug.txt in the
	''' application folder. It does nothing unless isDebugger is set, or once "sFocus" appears at
	''' position 300 or later of the log. Control characters are first turned into visible symbols
	''' through ListReplace.
	''' </summary>
	Public Sub debugReport(strT As String, Optional theURL As String = "")
		If Not isDebugger Then Exit Sub
		Dim cyc As Integer = 0
		If InStr(300, theLogText, "sFocus", CompareMethod.Text) > 0 Then Exit Sub     ' -------- redirect to prevent debugging of selected function, stop debugging all functions
		ListReplace(strT, ",^000: ,^008: ,^009:⭾,^013:¶,^010:⤶,:")

		If Len(theLogText) < 2 Then timeNow.Start() ' restart
		Dim theTime As String = timeNow.ElapsedMilliseconds
		cyc = theTime.Length
		If cyc < 5 Then cyc = 5
		' Uses only the last five digits of the elapsed milliseconds, minus lastStop.
		cyc = safeIntVal(Mid(theTime, cyc - 4)) - CInt(lastStop) ' milliseconds
		If theURL = "" And mtChannel = 0 Then theURL = fileURL
		strT = getFileNumberToDisk.ToString().PadLeft(2, "0"c) & " " & strT
		' Long entries keep the first 120 and the last 121 characters around a " (...) " marker.
		If strT.Length > 256 Then strT = Mid(strT, 1, 120) & " (...) " & Mid(strT, strT.Length - 120)
		If InStr(strT, "!empty!") = 0 Then
			theLogText = theLogText & cyc.ToString.PadRight(4, "0"c) & " - " & strT & vbCrLf
		Else
			theLogText = theLogText & " " & vbCrLf
		End If
		If Len(theLogText) > 10000 Then
			' Past 10000 characters, keeps the last 6001 and then drops up to the first line
			' break, so the log starts on a whole line.
			theLogText = Mid(theLogText, Len(theLogText) - 6000, 6001)
			cyc = InStr(theLogText, vbCr) : If cyc > 0 Then theLogText = Mid(theLogText, cyc + 2)
		End If
		writeStringIntoFile(applicationDir & "debug.txt", theLogText)
	End Sub
	''' <summary>
	''' Collapses runs of spaces by replacing 16, 8, 4, 3 and 2 spaces in turn, as i halves 16, 8,
	''' 4, 2, 1. A final loop of at most 20 passes mops up any remaining double spaces.
	''' </summary>
	Public Sub StripMultipleSpaces(ByRef strT As String)
		Dim i As Integer
		If InStr(strT, "  ") = 0 Then Exit Sub
		i = 16
		Do While i > 1
			If InStr(strT, Space(i)) > 0 Then strT = Replace(strT, Space(i), " ")
			If i = 4 Then If InStr(strT, Space(3)) > 0 Then strT = Replace(strT, Space(3), " ")
			i = CInt(i / 2)
		Loop
		i = 0
		Do While InStr(strT, Space(2)) > 0 And i < 20
			strT = Replace(strT, Space(2), " ") : i = i + 1
		Loop
	End Sub
	''' <summary>
	''' cursorInBuilder is 1-based, but strBuild0 is indexed from 0, hence the minus one. If
	''' stepping leaves the range, the sub returns at once with the cursor at 0 or at Length or
	''' beyond, skipping the clamps below.
	''' </summary>
	Public Sub moveCursorOverWhiteSpacesBuilder(ByRef cursorInBuilder As Integer, Optional ByVal theDir As Integer = 1)
		' move cursor outside of whitespaces and punctuation characters in strBuild0
		If cursorInBuilder < 1 Or cursorInBuilder >= strBuild0.Length Then Exit Sub
		Do While InStr(listOfWhiteSpaces, strBuild0(cursorInBuilder - 1)) > 0
			cursorInBuilder += theDir
			If cursorInBuilder < 1 Or cursorInBuilder >= strBuild0.Length Then Exit Sub
		Loop
		If cursorInBuilder < 1 Then cursorInBuilder = 1
		If cursorInBuilder > strBuild0.Length Then cursorInBuilder = strBuild0.Length()
	End Sub
	Public Sub moveCursorOverWhiteSpaces(ByRef cursorInBlock As Integer, Optional ByVal theDir As Integer = 1)
		' move cursor outside of whitespaces in dataBlock
		If cursorInBlock < 1 Or cursorInBlock >= dataBlock.Length Then Exit Sub
		' Uses 1-based Mid positions. Leaving the range ends the loop, so the clamps below pull
		' the cursor back to 1 or Length.
		Do While InStr(listOfWhiteSpaces, Mid(dataBlock, cursorInBlock, 1)) > 0
			cursorInBlock = cursorInBlock + theDir
			If cursorInBlock < 1 Or cursorInBlock > dataBlock.Length Then Exit Do
		Loop
		If cursorInBlock < 1 Then cursorInBlock = 1
		If cursorInBlock > dataBlock.Length Then cursorInBlock = dataBlock.Length()
	End Sub
	''' <summary>
	''' Returns the folder with its trailing separator. A separator at position 3 or earlier yields
	''' "", so "C:\a.txt" gives "".
	''' </summary>
	Public Function getFolderFromFile(pathAndFile As String) As String
		Dim cut As Integer = InStrRev(pathAndFile, Path.DirectorySeparatorChar)
		If cut = 0 Then Return ""
		If cut > 3 Then Return Mid(pathAndFile, 1, cut)
		Return ""
	End Function
	''' <summary>
	''' Scans backwards: the first "." met before any separator gives the extension including its
	''' dot, and the first separator splits path (with separator) from name. For example,
	''' "C:\d\a.b.txt" gives "C:\d\", "a", ".txt"? No: it gives "C:\d\", "a.b" and ".txt". Without a
	''' separator tPath and tFile keep their incoming values, and position 1 is never examined.
	''' </summary>
	Public Sub ProcessFileName(thePathFile As String, ByRef tPath As String, ByRef tFile As String, ByRef fileExt As String)
		Dim ln, j As Integer
		Dim ex1 As String
		' A ">" in the text makes everything from the first double space onward be dropped.
		If InStr(thePathFile, ">") > 0 Then truncateStr(thePathFile, "  ")
		fileExt = ""
		ln = Len(thePathFile)
		For j = ln To 2 Step -1
			ex1 = Mid(thePathFile, j, 1)
			If ex1 = "." And Len(fileExt) < 1 Then ' no "." in directories, only in the real file name
				fileExt = Mid(thePathFile, j)
			End If
			If InStr(Path.DirectorySeparatorChar, Mid(thePathFile, j, 1)) > 0 Then
				tPath = Mid(thePathFile, 1, j)
				tFile = Mid(thePathFile, j + 1)
				' Reuses the loop variable. The name is cut at the first occurrence of the
				' extension, and Exit For follows, so the loop does not resume.
				j = InStr(tFile, fileExt)
				If j > 1 Then
					tFile = Mid(tFile, 1, j - 1)
				End If
				Exit For
			End If
		Next j
	End Sub
	''' <summary>
	''' By default keeps the text before the first theNeedle. A negative revCount keeps the text
	''' after the last theNeedle and always compares case-insensitively. Text without theNeedle is
	''' left unchanged.
	''' </summary>
	Public Sub truncateStr(ByRef theHay As String, theNeedle As String, Optional ByVal isCase As CompareMethod = CompareMethod.Binary, Optional revCount As Integer = 0)
		' truncate string from start to end of theNeedle , if revCount=-1 this is done from end
		Dim tc As Integer
		If revCount < 0 Then
			isCase = CompareMethod.Text : tc = InStrRev(theHay, theNeedle, -1, isCase)
			If tc > 0 Then theHay = Mid(theHay, tc + Len(theNeedle))
		Else
			tc = InStr(1, theHay, theNeedle, isCase)
			If tc > 0 Then theHay = theHay.Substring(0, tc - 1)
		End If
	End Sub
	''' <summary>
	''' Runs only when isStringUTF8 accepts the text. Each character is turned back into one byte
	''' with Asc, in the system ANSI code page, and those bytes are decoded as UTF-8 through an
	''' explicit conversion to UTF-16 bytes.
	''' </summary>
	Public Sub UTF8toUTF16(ByRef theString As String)
		'  replace UTF-8 encoded byte sequences by UTF-16 characters
		'  VB.Net  encodings:   default  ... UTF-16
		'                       ANSI + 128 ... UTF-8
		Dim i As Integer = 0
		Dim ch As Char
		If Not isStringUTF8(theString) Then Exit Sub
		ReDim byteArray1(theString.Length - 1)
		For Each ch In theString
			oneChar = ch
			byteArray1(i) = Asc(oneChar)
			i += 1
		Next
		byteArray2 = System.Text.Encoding.Convert(System.Text.Encoding.UTF8, System.Text.Encoding.Unicode, byteArray1)
		theString = System.Text.Encoding.Unicode.GetString(byteArray2)
	End Sub
End Module
