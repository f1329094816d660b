' Prepares the editing view when a translation unit is loaded, and provides helpers that build,
' send and clean up whole-document machine translation. CATLoad warns about a language mismatch
' only while wasLngWarned is False. It pads and resizes the current MainGrid row, then lays two
' browser controls over that row, either side by side or stacked. It styles DataGridView1 once and
' hands over to openTranslationUnit. addToDocumentToTranslate gathers cleaned paragraphs into
' originalDocToMT, and addParagraphsMarksToMT appends markers that removeMTParagraphs later turns
' back into line breaks. preMachineTranslate sends chunks and polls for results on channel 20
' through getMTafterSend, coordinating through shared module state such as sourceChunkToMT,
' mtChannel, MTstatus and MTfetches.
Option Strict Off
Option Explicit On

Imports System
Imports Microsoft.Win32
Imports System.Runtime.InteropServices
Imports System.Net.Sockets

Partial Public Module catTool
	
	
'------------------------------------------------------CAT Commands and Load

	Public Sub CATLoad()
		
		' diffL and W_Nb are reused below for unrelated things: a language mismatch flag, a
		' QA-in-tape flag, pixel heights and widths, and a loop counter.
		Dim diffL As Integer
		
		Dim W_Nb As Integer
        Dim yPos As Integer
		
		Dim cbSrcText As String
        Dim cbTgtText As String
        ' Starts at the source column and switches to the target column when the target text is
        ' longer, so the padding goes into the longer cell.
        Dim padIdx As Integer = gridSourceIdx
		
		translationInProgress = True
        ' Makes thisTMindex(1) a non-null string of at least two characters before anything else
        ' runs.
        If thisTMindex(1) Is Nothing Then thisTMindex(1) = ChrW(1) & ChrW(1)
        If thisTMindex(1).Length < 2 Then thisTMindex(1) = ChrW(1) & ChrW(1)
		
		diffL = 0
        ' InStr <> 1 means the user's two-letter prefix is not at the start of the file's code.
        ' For example, user "en-US" against file "fr-FR" gives 0, which sets diffL to 1.
        If userSourceLang.Length > 1 And InStr(1, flObject(mtFnnb).bSourceLang, Mid(userSourceLang, 1, 2), vbTextCompare) <> 1 Then diffL = 1
        If userTargetLang.Length > 1 And InStr(1, flObject(mtFnnb).bTargetLang, Mid(userTargetLang, 1, 2), vbTextCompare) <> 1 Then diffL = 1
        If diffL = 1 And wasLngWarned = False Then
            wasLngWarned = True '4.7.9.9
            cbSrcText = flObject(mtFnnb).bSourceLang & " > " & flObject(mtFnnb).bTargetLang
            cbSrcText = cbSrcText.Trim
            cbTgtText = userSourceLang & " > " & userTargetLang
            cbTgtText = cbTgtText.Trim
            ' Each side must exceed 6 characters, so "en > fr" (7) is enough. An empty code gives
            ' " > fr", trimmed to "> fr" (4), which suppresses the box. wasLngWarned is already
            ' set either way.
            If Len(cbTgtText) > 6 And Len(cbSrcText) > 6 Then WfMessageBox("The current Translation Memory's language codes: " & cbSrcText & _
            "~~are different from the XLIFF document's language codes: " & cbTgtText & ".~~." & _
            "This is not a big problem with PlusTools. However, you may want to correct that later.", MsgBoxStyle.OkOnly, "PlusTools")
        End If

        ' In automatic mode the row padding and browser layout are skipped and the unit opens
        ' directly.
        If autoMode <> 0 Then
            openTranslationUnit()
            Exit Sub
        End If

        With Solnorix.MainGrid

                ' fnPtr(fnNb, 0) serves as the MainGrid row index of the current unit throughout
                ' this method.
                cbSrcText = .Rows(fnPtr(fnNb, 0)).Cells(gridSourceIdx).Value.ToString
                cbTgtText = .Rows(fnPtr(fnNb, 0)).Cells(gridTargetIdx).Value.ToString
                ' The longer of the two texts sizes the row, so whichever pane needs more room
                ' fits; it is padded in its own cell, so the source cell keeps the source once the unit closes.
                If Len(cbTgtText) > Len(cbSrcText) Then cbSrcText = cbTgtText : padIdx = gridTargetIdx
			
                ' diffL now records whether QA output is shown in the tape, chosen by the minimal
                ' or full setup flags.
                If catMinimalSetup Then
                    If catMinimalQAinTape Then
                        diffL = 1
                    Else
                        diffL = 0
                    End If
                Else
                    If catFullQAinTape Then
                        diffL = 1
                    Else
                        diffL = 0
                    End If
                End If

                ' W_Nb now flags the in-segment toolbar, which counts only in full setup.
                If Not catMinimalSetup And catInSegmentToolbar Then
                    W_Nb = 1
                Else
                    W_Nb = 0
                End If
			
                If (W_Nb = 1 Or diffL = 1) And fnPtr(fnNb, 10) = 0 Then
                    cbSrcText = cbSrcText & " " & vbCrLf & " " & vbCrLf
                End If

                ' The padding makes AutoResizeRows grow the row. The resulting row height is what
                ' sizes the browsers below.
                .Rows(fnPtr(fnNb, 0)).Cells(padIdx).Value = cbSrcText & " " & vbCrLf & " " & vbCrLf & " " & vbCrLf
			
                .AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
            .AutoResizeRows()
			
                ' Side-by-side layout: each browser covers its own column and the full row height.
                If fnPtr(fnNb, 10) = 1 Then

                    ' The top is found by adding the heights of all rows above the current one,
                    ' starting below the header. For example, Top 10, header 20 and three rows of
                    ' 22 give 10+20+1+66 = 97.
                    yPos = .Top + gridColumnHeaderHeight + 1
                    For W_Nb = 0 To fnPtr(fnNb, 0) - 1
                        yPos = yPos + .Rows(W_Nb).Height
                    Next
                    ' After the loop W_Nb equals fnPtr(fnNb, 0), so this reads the current row's
                    ' height.
                    diffL = .Rows(W_Nb).Height - 1
                    If catShowNumbers Then
                        ' W_Nb is reused as the left offset for the row-number column, which is
                        ' zero when numbers are hidden.
                        W_Nb = .Columns(0).Width
                    Else
                        W_Nb = 0
                    End If

                    Solnorix.WebBrowserSource.Top = yPos
                    Solnorix.WebBrowserSource.Height = diffL
                    Solnorix.WebBrowserSource.Width = .Columns(gridSourceIdx).Width - 2
                    Solnorix.WebBrowserSource.Left = .Left + W_Nb + 1
                    Solnorix.WebBrowserTarget.Top = yPos
                    Solnorix.WebBrowserTarget.Height = diffL
                    Solnorix.WebBrowserTarget.Width = .Columns(gridTargetIdx).Width - 3
                    Solnorix.WebBrowserTarget.Left = .Left + W_Nb + .Columns(gridSourceIdx).Width + 2
                    GoTo follLabel
                End If

                ' Stacked layout: both browsers span columns 1 and 2, with the source on the top
                ' half of the row and the target on the bottom half.
                W_Nb = .Columns(1).Width + .Columns(2).Width
                If catShowNumbers Then
                    diffL = .Columns(0).Width
                Else
                    diffL = 0
                End If

                Solnorix.WebBrowserSource.Width = W_Nb - 1
                Solnorix.WebBrowserTarget.Width = Solnorix.WebBrowserSource.Width
                Solnorix.WebBrowserSource.Left = .Left + diffL + 1
                Solnorix.WebBrowserTarget.Left = Solnorix.WebBrowserSource.Left

                ' Assigning the division to an Integer rounds to even. A row of 81 gives 40.5,
                ' then 40, so each browser is 39 high and the target starts 39 below the source.
                diffL = .Rows(fnPtr(fnNb, 0)).Height / 2
                W_Nb = diffL
                Solnorix.WebBrowserSource.Height = diffL - 1
                Solnorix.WebBrowserTarget.Height = Solnorix.WebBrowserSource.Height

                yPos = .Top + gridColumnHeaderHeight + 1
                For W_Nb = 0 To fnPtr(fnNb, 0) - 1
                    yPos = yPos + .Rows(W_Nb).Height
                Next
                Solnorix.WebBrowserSource.Top = yPos
                Solnorix.WebBrowserTarget.Top = yPos + Solnorix.WebBrowserSource.Height

' Both layouts meet here to show the browsers and raise them above the grid.
follLabel:
                Solnorix.WebBrowserSource.Visible = True
                Solnorix.WebBrowserTarget.Visible = True
                Solnorix.WebBrowserSource.BringToFront()
                Solnorix.WebBrowserTarget.BringToFront()

        End With

            ' A LightYellow back color marks DataGridView1 as already styled, so the font and
            ' colors are applied only on the first pass.
            If Solnorix.DataGridView1.DefaultCellStyle.BackColor <> System.Drawing.Color.LightYellow Then
                With Solnorix.DataGridView1
                    ' The font shrinks by size: below 10 it is unchanged, 10 becomes 9, 11 to 12
                    ' lose 2, and 13 or more lose 3. For example, 12 gives 10 and 14 gives 11.
                    If gridFontSize < 11 Then
                        If gridFontSize < 10 Then
                            acFontSize = gridFontSize
                        Else
                            acFontSize = gridFontSize - 1
                        End If
                    Else
                        If gridFontSize < 13 Then
                            acFontSize = gridFontSize - 2
                        Else
                            acFontSize = gridFontSize - 3
                        End If
                    End If

                    uiFont = New System.Drawing.Font(gridFontName, acFontSize, System.Drawing.FontStyle.Regular)
                    .DefaultCellStyle.Font = uiFont
                    .RowsDefaultCellStyle.Padding = New System.Windows.Forms.Padding(0, 0, 0, 0)
                    .SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
                    .DefaultCellStyle.BackColor = System.Drawing.Color.LightYellow
                    .DefaultCellStyle.ForeColor = System.Drawing.Color.Black
                    .DefaultCellStyle.SelectionBackColor = System.Drawing.Color.DarkBlue
                    .DefaultCellStyle.SelectionForeColor = System.Drawing.Color.White
                    .DefaultCellStyle.Alignment = System.Windows.Forms.DataGridViewContentAlignment.TopLeft
                End With
            End If

            blockEvents = False
            openTranslationUnit()
			
	End Sub
	
	
	'----------------------------------------------MT Functions

    Public Sub simpleDeletetags(ByRef theSeg As String)
        ' Overwrites each <...> span, brackets included, with the same number of ChrW(6)
        ' characters so positions do not shift. For example, "a<b>c" becomes "a", three ChrW(6),
        ' then "c". It stops at a "<" with no later ">" or after 999 tags.
        Dim ltPos As Integer = InStr(theSeg, "<")
        Dim gtPos As Integer
        Dim loopNb As Integer = 0

        Do While ltPos > 0 And loopNb < 999
            gtPos = InStr(ltPos, theSeg, ">")
            If gtPos > ltPos Then
                Mid(theSeg, ltPos, gtPos - ltPos + 1) = StrDup(gtPos - ltPos + 1, ChrW(6))
            Else
                Exit Sub
            End If
            ' The search restarts at gtPos; the masked tag no longer contains "<", so the next hit
            ' lies beyond it.
            ltPos = InStr(gtPos, theSeg, "<")
            loopNb = loopNb + 1
        Loop
    End Sub

    ''' <summary>
    ''' Converts only single-digit tags: gtPos must be ltPos+2 with a digit between. "&lt;1&gt;"
    ''' becomes lessThan 1 moreThan, while "&lt;12&gt;" and "&lt;&gt;" are left as they are.
    ''' </summary>
    Public Sub changeHTMLtoLessMore(ByRef theSeg As String)
        Dim ltPos As Integer = InStr(theSeg, "<")
        Dim gtPos As Integer

        While ltPos > 0
            If ltPos > 0 Then
                gtPos = InStr(ltPos, theSeg, ">")
            Else
                gtPos = 0
            End If
            If gtPos > ltPos And gtPos < (ltPos + 3) Then
                If InStr("0123456789", Mid(theSeg, ltPos + 1, 1)) > 0 Then
                    Mid(theSeg, ltPos, 1) = lessThan
                    Mid(theSeg, gtPos, 1) = moreThan
                End If
            End If
            ltPos = InStr(ltPos + 1, theSeg, "<")
            gtPos = 0
        End While
    End Sub
	
	''' <summary>
	''' Copies leading and trailing tag markers from the document segment onto the MT segment when
	''' the MT output lacks them, then trims mtSeg.
	''' </summary>
	Public Sub restoreTagsFromDoc(ByVal docSeg As String, ByRef mtSeg As String)
		
		' the function has to take place after formatting tags were converted into  [4/4]
		
		Dim top_qalm As Integer
		Dim qaLM_Nb As Integer
		Dim moreNb As Integer
		
		top_qalm = 0

        ' Puts any "<n>" returned by the engine into lessThan/moreThan form so the searches below
        ' compare like with like.
        changeHTMLtoLessMore(mtSeg)
		
        qaLM_Nb = InStr(docSeg, lessThan)

        ' qaLM_Nb = 1 means docSeg still begins with a marker. A moreThan within the first four
        ' characters keeps the tag short, and a marker already at the start of mtSeg ends the
        ' leading phase.
        While qaLM_Nb = 1
            moreNb = InStr(docSeg, moreThan)
            If moreNb > 0 And moreNb < 5 Then
                If InStr(mtSeg, lessThan) <> 1 Then
                    ' Takes the space after the tag along with it, so the prepended text keeps its
                    ' spacing.
                    If Mid(docSeg, moreNb + 1, 1) = " " Then moreNb = moreNb + 1
                    If InStr(mtSeg, Mid(docSeg, 1, 3)) = 0 Then mtSeg = Mid(docSeg, 1, moreNb) & mtSeg
                    docSeg = Mid(docSeg, moreNb + 1)
                    docSeg = Trim(docSeg)
                    qaLM_Nb = InStr(docSeg, lessThan)
                Else
                    GoTo testCheck
                End If
            Else
                GoTo testCheck
            End If
        End While
' Trailing phase: it runs while moreThan is one of the last two characters of docSeg.
testCheck: top_qalm = InStrRev(docSeg, moreThan)
        While top_qalm > (docSeg.Length - 2)
            qaLM_Nb = InStrRev(docSeg, lessThan)
            ' The last lessThan must lie past the third character and within the last seven, which
            ' limits the tag to a short marker at the end.
            If qaLM_Nb > 3 And qaLM_Nb > (docSeg.Length - 7) Then
                If Mid(docSeg, qaLM_Nb - 1, 1) = " " Then qaLM_Nb = qaLM_Nb - 1
                ' The first three characters of the tag serve as a presence test, so a tag already
                ' in mtSeg is not appended twice.
                If InStr(mtSeg, Mid(docSeg, qaLM_Nb, 3)) = 0 Then mtSeg = mtSeg & Mid(docSeg, qaLM_Nb)
                docSeg = Mid(docSeg, 1, qaLM_Nb - 1)
            Else
                Exit While
            End If
            docSeg = Trim(docSeg)
            top_qalm = InStrRev(docSeg, moreThan)
        End While
        mtSeg = Trim(mtSeg)
    End Sub

    ''' <summary>
    ''' Splits adjacent tags at the start and end of a segment into catSourceHeadTag and
    ''' catSourceTailTag. For "&lt;g1&gt;&lt;b&gt;text&lt;/b&gt;&lt;/g1&gt;", head is
    ''' "&lt;g1&gt;&lt;b&gt;", tail is "&lt;/b&gt;&lt;/g1&gt;" and theSeg becomes "text".
    ''' </summary>
    Public Sub extractXmlHeadTailtags(ByRef theSeg As String)
        Dim headFound As Integer
        Dim tailFound As Integer
        Dim aLowThanNb As Integer
        theSeg = Trim(theSeg)
        catSourceHeadTag = "" : catSourceTailTag = "" ' remove <fgg:l>hhiiiijjjh</fgg:l>
        headFound = InStr(theSeg, "<")
        ' A segment that does not begin with "<" keeps both tag fields empty and is only trimmed.
        If headFound > 1 Then Exit Sub
        While headFound > 0
            tailFound = InStr(headFound, theSeg, ">")
            If tailFound = 0 Then GoTo nextCheck
            aLowThanNb = InStr(tailFound, theSeg, "<")
            ' The head run ends when the next "<" is not directly after ">". In the example, "<b>"
            ' follows "<g1>" at position 5 and is absorbed, then "text" ends the run at 7.
            If aLowThanNb = 0 Or aLowThanNb > (tailFound + 1) Then
                headFound = tailFound '<fgg:l>hhiiiijjjh</fgg:l>
                Exit While
            End If
            headFound = aLowThanNb
        End While
nextCheck:
        tailFound = InStrRev(theSeg, ">")
        ' Tail extraction requires the segment to end with ">".
        If tailFound = 0 Or tailFound < theSeg.Length Then Exit Sub
        tailFound = theSeg.Length
        While tailFound > headFound
            aLowThanNb = InStrRev(theSeg, "<", tailFound)
            If aLowThanNb = 0 Or aLowThanNb <= headFound Then Exit While
            tailFound = InStrRev(theSeg, ">", aLowThanNb)
            'note: a container anyway!
            If (aLowThanNb - tailFound) > 1 Or tailFound <= headFound Then
                tailFound = aLowThanNb '<fgg:l>hhiiiijjjh</fgg:l>
                Exit While
            End If
        End While
        aLowThanNb = InStr(headFound + 1, theSeg, "<")
        ' An inline tag between head and tail, or empty inner text, leaves the segment whole and
        ' both tag fields empty.
        If (aLowThanNb > 0 And aLowThanNb < tailFound) Or (tailFound - headFound) < 2 Then Exit Sub '<fgg:l>hhiiiijjjh</fgg:l>
        If headFound > 0 Then catSourceHeadTag = Mid(theSeg, 1, headFound)
        If tailFound > 0 Then catSourceTailTag = Mid(theSeg, tailFound)
        theSeg = Mid(theSeg, headFound + 1, tailFound - headFound - 1) '<fgg:l>hhiiiijjjh</fgg:l> 
    End Sub
	
	Public Sub addParagraphsMarksToMT()
		
		Dim dotNB As Integer
		Dim qoNB As Integer
		Dim eoNB As Integer
		
		dotNB = originalDocToMT.Length
		
		If dotNB < 2 Then Exit Sub
' Drops trailing CR, LF, space, non-breaking space and tab, but never below two characters.
checkLastSpaces: If InStr(vbCrLf & " " & Chr(160) & vbTab, Mid(originalDocToMT, dotNB, 1)) > 0 And dotNB > 2 Then
            dotNB = dotNB - 1
            GoTo checkLastSpaces
        End If
        If dotNB > 1 And dotNB < originalDocToMT.Length Then originalDocToMT = Mid(originalDocToMT, 1, dotNB)
        '4.5.0.2
        trimWhiteSpaces(originalDocToMT, "")

        dotNB = InStrRev(originalDocToMT, ".")
        qoNB = InStrRev(originalDocToMT, "?")
        ' Picks the last sentence end among ".", "?", "!" and the ideographic full stop.
        If qoNB > dotNB Or dotNB = 0 Then dotNB = qoNB
        eoNB = InStrRev(originalDocToMT, "!")
        If eoNB > dotNB Or dotNB = 0 Then dotNB = eoNB
        eoNB = InStrRev(originalDocToMT, "。")
        If eoNB > dotNB Or dotNB = 0 Then dotNB = eoNB
        ' "Hi. Ok?" (7 characters, "?" at 7) counts as already ended and gets " <hr>. ". "Hi. Ok"
        ' (last dot at 3, not above 3) gets ". <wbr>. ". removeMTParagraphs maps both markers
        ' back.
        If dotNB > (originalDocToMT.Length - 3) Then
            originalDocToMT = originalDocToMT & " <hr>. " & vbCrLf  ' 5.4.9.5  
        Else
            originalDocToMT = originalDocToMT & ". <wbr>. " & vbCrLf
        End If
		
		ReplaceIfFound(originalDocToMT, vbVerticalTab, "<br>", CompareMethod.Binary)
		
	End Sub

    Public Sub addToDocumentToTranslate(theParagraph As String)
        ' Does nothing unless pretranslation on open is enabled.
        If Not catPretranslateOnOpen Then Exit Sub
        Dim tnb As Integer

        ' Removes everything up to and including the end of the opening <w:p...> tag.
        If instrTag(1, theParagraph, "<w:p", 0) > 0 Then
            tnb = instrTag(1, theParagraph, "<w:p", 0)
            tnb = InStr(tnb + 1, theParagraph, ">")
            If tnb > 0 Then theParagraph = Mid(theParagraph, tnb + 1)
        End If

            theParagraph = tagXLIFFSegment_To_Display(theParagraph, 0, 0, True)

            theParagraph = theParagraph.Trim
        For tnb = 0 To 50
            ' Numbered markers become spaces starting from 0. The loop stops at the first missing
            ' number, so with tags 0, 1 and 3, tag 3 remains.
            If InStr(theParagraph, lessThan & tnb & moreThan) > 0 Then theParagraph = theParagraph.Replace(lessThan & tnb & moreThan, " ") Else Exit For
        Next
        StripMultipleSpaces(theParagraph)
        trimWhiteSpaces(theParagraph, "")
        ' Paragraphs shorter than two characters are not added.
        If theParagraph.Length < 2 Then Exit Sub
        ' A paragraph already present followed by a space is not appended again, though the end
        ' markers are still added.
        If InStr(originalDocToMT, theParagraph & " ") = 0 Then originalDocToMT = originalDocToMT & theParagraph & " "
        addParagraphsMarksToMT()
    End Sub
	
	Public Sub preMachineTranslate(ByVal isSynchronous As Boolean)
		
		'Used to get each xliff and send to MT
		
        Dim toMTnb As Integer
		
		Dim nowSourceDoc As String
		
		toMTnb = 0
        ' The tagged copy is captured from originalDocToMT only while it is empty.
        If originalDocPtTags.Length < 1 Then originalDocPtTags = originalDocToMT
        If sourceChunkToMT.Length < 1 Then
            If originalDocToMT.Length < 1 Then Exit Sub
            sourceChunkToMT = originalDocToMT
        End If
		
		
		' Unless channel 20 has status 2, this sends a chunk. The value truncateMTchunk returns
		' becomes the next sourceChunkToMT, and anything under six characters becomes a tab.
		If MTstatus(20) <> 2 Then
			
            nowSourceDoc = truncateMTchunk()
            mtTUs(20) = ""
            MTstatus(20) = 1 ' If not instantly translated
            mtWait(20) = 0
            mtSourcePreppedForMT = "" '3.1.5
            mtChannel = 20
            doMachineTranslate(True, False)
            If Len(nowSourceDoc) < 6 Then nowSourceDoc = vbTab
            sourceChunkToMT = nowSourceDoc
        Else
			
            MTfetches(20) = 0
            'number of retries
            While MTfetches(20) < 20
                If isSynchronous Then
                    waitMilliSeconds(250, False)
					
                    mtChannel = 20
                    ' Definitions pointing to openai.com wait an extra 1250 ms, making 1.5 s
                    ' between polls in synchronous mode.
                    If InStr(1, mtProperties(mtChannel).mtDef, "openai.com", CompareMethod.Text) > 0 Then waitMilliSeconds(1250, False)
                End If
				
				
                mtTUs(20) = ""
                mtChannel = 20
                getMTafterSend(True)
				
				
                mtChannel = 20
                If MTfetches(20) > 90 Then Exit While
				
                mtChannel = 20
                If mtTUs(20).Length > 0 Then '6.8.4.0
                    mtChannel = 20
                    nowSourceDoc = getTargetFromMtedTU(mtTUs(20))
                    mtChannel = 20
                    If InStr(targetDocAfterMT, nowSourceDoc & " ") = 0 Then targetDocAfterMT = targetDocAfterMT & nowSourceDoc & " "

                    ' Only when filterTest has no window handle are the status set to 100% and the
                    ' documents aligned. targetDocAfterMT is emptied after aligning.
                    If filterTest.IsHandleCreated = False Then 'when sync mode
                        nowSourceDoc = Solnorix.ToolStripStatusLabel1.Text
                        truncateStr(nowSourceDoc, ChrW(&H2008), CompareMethod.Binary, 0)
                        ' The text after ChrW(&H2008) is the progress suffix and is rebuilt here.
                        Solnorix.ToolStripStatusLabel1.Text = nowSourceDoc & ChrW(&H2008) & Chr(160) & "  100%"
                        Solnorix.ToolStripStatusLabel1.Refresh()

                        align2docs(originalDocPtTags, targetDocAfterMT)
                        targetDocAfterMT = ""
                    End If
                    MTstatus(20) = 1 '3.5.4
                    Exit While
                Else
                    ' In asynchronous mode each call polls only once.
                    If Not isSynchronous Then
                        Exit While
                    End If
                End If
            End While
        End If
	End Sub

    Public Sub getMTafterSend(ByVal wholeDocu As Boolean)

        Dim rpct As Integer = 0
        Dim translateButtonText As String
        Dim answer As Integer
        Dim savedChannel As Integer

        ' The fetch count rises even when the channel is not pending; status 2 is required to go
        ' further.
        MTfetches(mtChannel) += 1
        If MTstatus(mtChannel) <> 2 Then Exit Sub
        savedChannel = mtChannel

        ' After 18 fetches, except in autoMode 2 and -2, the user is asked whether to continue.
        ' Yes resets the count to 5, and No sets it to 99 and stops.
        If MTfetches(mtChannel) > 18 And autoMode <> 2 And autoMode <> -2 Then
            translateButtonText = mtProperties(mtChannel).mtName & " takes a long time to respond.~~Keep trying?"
            translateButtonText = translateButtonText & "~~URL: " & Mid(mtProperties(mtChannel).mtUrl, 1, 70) & "...~"
            If mtProperties(mtChannel).mtHeader.Length > 0 Then translateButtonText = translateButtonText & "~~REQUEST HEADERS: " & mtProperties(mtChannel).mtHeader
            If mtProperties(mtChannel).mtSession.Length > 0 Then translateButtonText = translateButtonText & "~~SESSION HEADERS: " & mtProperties(mtChannel).mtSession
            If mtProperties(mtChannel).mtPost.Length > 0 Then translateButtonText = translateButtonText & "~~POST: " & Mid(mtProperties(mtChannel).mtPost, 1, 200) & "..."
            answer = WfMessageBox(translateButtonText, vbYesNo, "PlusTools")
            If answer = vbYes Then
                MTfetches(mtChannel) = 5
                mtWait(mtChannel) = 1
            End If
            If answer = vbNo Then
                MTfetches(mtChannel) = 99
                Exit Sub
            End If
        End If
		
        ' mtChannel is restored from savedChannel around each step, so the work stays on the
        ' channel this call started with.
        mtChannel = savedChannel
        If busFormShown And autoMode <> 2 Then busForm.Label1.Text = "Pretranslating with " & mtProperties(mtChannel).mtName
		
		
        If originalDocToMT.Length > 2 And autoMode <> 2 And autoMode <> 5 Then
            blockEvents = True
            ' The percentage is the remaining chunk length over the whole document. For example,
            ' 300 of 1000 characters left gives 30, then 70, shown as " 65%" because Str adds a
            ' leading space and 5 is subtracted.
            rpct = sourceChunkToMT.Length / originalDocToMT.Length * 100
            translateButtonText = Solnorix.ToolStripStatusLabel1.Text
            If translateButtonText Is Nothing Then translateButtonText = ""
            ' Keeps the status text before the ChrW(&H2008) separator, or the whole text when
            ' there is none.
            answer = InStr(translateButtonText, ChrW(&H2008))
            If answer = 0 Then answer = Len(translateButtonText) + 1
            If answer < 2 Then answer = 2
            If Len(translateButtonText) > 0 Then translateButtonText = Mid(translateButtonText, 1, answer - 1)
            rpct = 100 - rpct
            translateButtonText = translateButtonText & ChrW(&H2008) & "  " & mtProperties(mtChannel).mtName & Str(rpct - 5) & "%"
            Solnorix.ToolStripStatusLabel1.Text = translateButtonText
            blockEvents = False
        End If
        mtChannel = savedChannel
        doMachineTranslate(wholeDocu, True)
        mtChannel = savedChannel

    End Sub

    '0y VM tools
    Public Sub findMatchesInAlignedTM(ByVal srcSeg As String)

        ' Looks up a normalized source in cacheMT(mtChannel), stored as LF, source, TAB, target,
        ' CR. On a hit it restores tags and sets mtTUs to "MT", a two-letter name and the target.
        Dim startPos As Integer
        Dim mtStartPos As Integer
        Dim tmParStart As Integer
        Dim mtTrad As String = ""
        Dim mtSeg As String = ""

        mtTUs(mtChannel) = ""

        If InStr(srcSeg, "&f") > 0 Then ReplaceIfFound(srcSeg, " ;", ";", CompareMethod.Binary)
        SimpleQuotesDashesApostrophes(srcSeg)
        noWhiteSpaceInAround(srcSeg)

        If InStr(srcSeg, "  ") > 0 Then StripMultipleSpaces(srcSeg)
        ' mtTrad keeps the text before the &f marking below, so tags are restored from the
        ' unmarked source.
        mtTrad = srcSeg

        ' Every second "&f" gets its next character set to "A". For example, "&f1 x &f1" becomes
        ' "&f1 x &fA".
        startPos = InStr(srcSeg, "&f")
        While startPos > 0
            startPos = InStr(startPos + 2, srcSeg, "&f")
            If startPos = 0 Then Exit While
            Mid(srcSeg, startPos + 2, 1) = "A"
            startPos = InStr(startPos + 2, srcSeg, "&f")
        End While

        ' The text compare ignores case. The LF before and TAB after anchor the key to a whole
        ' source field, and the first match wins.
        startPos = InStr(1, cacheMT(mtChannel), vbLf & srcSeg & vbTab, CompareMethod.Text) ' TAB 3.7.0.4
        mtStartPos = 0 : tmParStart = 0
        If startPos > 0 Then mtStartPos = InStr(startPos, cacheMT(mtChannel), vbTab, CompareMethod.Binary)
        If mtStartPos > 0 Then tmParStart = InStr(mtStartPos, cacheMT(mtChannel), vbCr, CompareMethod.Binary) ' TAB
        ' At least two characters must sit between the TAB and the CR for a target to be taken.
        If startPos > 0 And mtStartPos > (startPos + 1) And tmParStart > (mtStartPos + 2) Then
            mtSeg = Mid(cacheMT(mtChannel), mtStartPos + 1, tmParStart - mtStartPos - 1)
            trimWhiteSpaces(mtSeg, "")
            restoreTagsFromDoc(mtTrad, mtSeg)
            If Len(srcSeg) > 0 And Len(mtSeg) > 0 Then
                If mtProperties(mtChannel).mtName Is Nothing Then getMTparameters()
                ' Any name that is not exactly two characters is overwritten with "xx" in
                ' mtProperties itself.
                If mtProperties(mtChannel).mtName.Length <> 2 Then mtProperties(mtChannel).mtName = "xx"
                mtTUs(mtChannel) = "MT " & mtProperties(mtChannel).mtName & " " & mtSeg
            End If
        End If

    End Sub

    Public Sub normalizeParagraphs(ByRef strT As String)
        ListReplace(strT, ",^001: ,^002: ,^005: ,^160: ,^009: ,^007:^013,^013^010:^013,^010:^013,^012:^013,:", CompareMethod.Binary)
        ' Spaces are collapsed between the two ListReplace passes, so the second pass sees single
        ' spaces.
        StripMultipleSpaces(strT)
        ListReplace(strT, ", ^013:^013,^013 :^013,^013^013^013^013^013:^013,^013^013^013^013:^013,^013^013^013:^013,^013^013:^013,:", CompareMethod.Binary)
        noWhiteSpaceInAround(strT)
    End Sub

    Public Sub removeMTParagraphs(ByRef strT As String)
        Dim strTar As String = ""
        ListReplace(strT, ",^001: ,^002: ,^005: ,^160: ,^009: ,^007:^013,^013^010:^013,^010:^013,^012:^013,^013^013:^013,^013^013:^013,:", CompareMethod.Binary)
        StripMultipleSpaces(strT)
		' The {§] and ]§{ placeholders are swapped for "<hr>" and "<wbr>", so the list matches the
		' markers addParagraphsMarksToMT appends. It is applied with a text (case-insensitive)
		' compare.
		strTar = Replace(",{§] :{§],{§].:^013,{§]:^013, ]§{:]§{,]§{ :]§{,.]§{.:^013,.]§{:.^013,]§{.:^013,]§{:^013,^013  ^013:^013,^013,^013 ^013:^013,:", "{§]", "<hr>")
		strTar = Replace(strTar, "]§{", "<wbr>")
        ListReplace(strT, strTar, CompareMethod.Text)
    End Sub

End Module
