Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' The translation editor of the main form: its keys and clicks, the batch runs over the document
''' (translate to fuzzy, pretranslate, commit all, QA), the analysis, the CAT concordance, new glossary
''' terms and the free MT engine of the minimal setup.
''' </summary>
Partial Public Class Solnorix

#Region "Editor events"

    ''' <summary>
    ''' The keys of the open segment, as the status bar and the toolbar tooltips announce them. With
    ''' the suggestion list shown, Up/Down choose and Enter takes a suggestion. Plain typing lets
    ''' Timer1 run the autocomplete once the key has landed.
    ''' </summary>
    Public Sub WebBrowserTarget_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs)
        Dim i As Integer
        Dim savedFields() As String
        ' The segment keeps its keys: arrows and Enter do not move the focus on to another control,
        ' also where the browser has no engine to take them (Mono).
        e.IsInputKey = True
        If previewKeyIsBusy Or autoMode <> 0 Then Exit Sub
        previewKeyIsBusy = True
        Try
            timedKeyCode = e.KeyValue
            If DataGridView1.Visible And Not e.Alt And Not e.Control Then
                Select Case e.KeyCode
                    Case Keys.Up, Keys.Down
                        i = getSelectedCellRowIndex(DataGridView1) + If(e.KeyCode = Keys.Down, 1, -1)
                        If i >= 0 And i < DataGridView1.Rows.Count Then
                            DataGridView1.ClearSelection()
                            DataGridView1.Rows(i).Selected = True
                            suggestionRowIdx = i
                        End If
                        Exit Try
                    Case Keys.Enter
                        pickSuggestion(getSelectedCellRowIndex(DataGridView1))
                        Exit Try
                    Case Keys.Escape
                        makeGridView1Visible(False)
                        Exit Try
                End Select
            End If

            If e.Alt And Not e.Control Then
                Select Case e.KeyCode
                    Case Keys.Down
                        keepEditedTarget()
                        endTranslation()
                        scrollSmallDown()
                        enterCellEdit()
                    Case Keys.Up
                        keepEditedTarget()
                        endTranslation()
                        scrollSmallUp()
                        For i = 0 To 19
                            If MTstatus(i) = 4 Then MTstatus(i) = 2
                        Next
                        enterCellEdit()
                    Case Keys.End
                        keepEditedTarget()
                        endTranslation()
                    Case Keys.S
                        ' The source, tags included, becomes the target.
                        targetAsSeenInBrowser = sourceAsSeenInBrowser
                        webTargetSegmentHTML = tagXLIFFSegment_To_HTML(sourceAsSeenInBrowser, 100, editorHTMLforecolor, webTargetBackHTMLcolor, False)
                        writeIntoWebTarget(webTargetSegmentHTML)
                    Case Keys.PageUp
                        reSegmentXLIFF()
                End Select
            ElseIf e.Alt And e.Control Then
                Select Case e.KeyCode
                    Case Keys.X
                        deletedTarget = getBrowserHTML(WebBrowserTarget, False)
                        If deletedTarget.Length = 0 Then deletedTarget = targetAsSeenInBrowser
                        targetAsSeenInBrowser = ""
                        webTargetSegmentHTML = tagXLIFFSegment_To_HTML("", 100, editorHTMLforecolor, webTargetBackHTMLcolor, False)
                        writeIntoWebTarget(webTargetSegmentHTML)
                    Case Keys.C
                        runCatConcordance()
                End Select
            ElseIf e.Control Then
                Select Case e.KeyCode
                    Case Keys.S
                        DGV_KeyDown(MainGrid, New KeyEventArgs(e.KeyData))
                    Case Keys.T
                        ' The open segment keeps its fields while the dialog uses them.
                        savedFields = tuFields
                        tuFields = New String(5) {}
                        showFilterTest("newEntry")
                        If busformReturn <> 2 And Len(tuFields(0)) > 1 And Len(tuFields(1)) > 0 Then addTermsToGlossary()
                        tuFields = savedFields
                End Select
            ElseIf e.KeyCode = Keys.Escape Then
                endTranslation()
            ElseIf e.KeyCode = Keys.F6 Then
                ' The engines are asked again, even for a segment that has a target.
                i = If(catSingleMTquery, 1, 0)
                catSingleMTquery = True
                resetMTparams()
                mtSourcePreppedForMT = ""
                leverageUnit()
                If catModels = 0 Then catSingleMTquery = (i = 1)
            ElseIf Not timerIsStarted Then
                Timer1.Start() : timerIsStarted = True
            End If
        Finally
            previewKeyIsBusy = False
        End Try
    End Sub

    ''' <summary>The source pane is read-only: its shortcuts are those of the target, where the caret goes back.</summary>
    Public Sub WebBrowserSource_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs)
        If e.Alt Or e.Control Or e.KeyCode = Keys.Escape Or e.KeyCode = Keys.F6 Then WebBrowserTarget_PreviewKeyDown(WebBrowserTarget, e)
        If WebBrowserTarget.Visible Then setActiveControl()
    End Sub

    ''' <summary>A click moved the caret: the suggestion list follows it, as after a key.</summary>
    Public Sub WebBrowserTarget_MouseUp(sender As Object, e As HtmlElementEventArgs)
        If blockEvents Or vbBusy Or autoMode <> 0 Then Exit Sub
        processAutoComplete()
    End Sub

    ''' <summary>Detaches what createWebBrowserHandlers attached: "T" the target's, "S" the source's, "A" both.</summary>
    Public Sub removeWebBrowserHandlers(ByVal whichOne As String)
        Try
            If InStr("AT", whichOne) > 0 Then
                RemoveHandler WebBrowserTarget.PreviewKeyDown, AddressOf WebBrowserTarget_PreviewKeyDown
                ConcordanceState.isHandleTarget = False
                If WebBrowserTarget.Document IsNot Nothing Then RemoveHandler WebBrowserTarget.Document.MouseUp, AddressOf WebBrowserTarget_MouseUp
            End If
            If InStr("AS", whichOne) > 0 Then
                RemoveHandler WebBrowserSource.PreviewKeyDown, AddressOf WebBrowserSource_PreviewKeyDown
                ConcordanceState.isHandleSource = False
            End If
        Catch ex As Exception
            If isDebugger Then MsgBox("Error in removeWebBrowserHandlers")
        End Try
    End Sub

    ''' <summary>The row of the grid's selection (its first selected row or cell), or 0.</summary>
    Public Function getSelectedCellRowIndex(ByVal theGrid As DataGridView) As Integer
        If theGrid.SelectedRows.Count > 0 Then Return theGrid.SelectedRows(0).Index
        If theGrid.SelectedCells.Count > 0 Then Return theGrid.SelectedCells(0).RowIndex
        Return 0
    End Function

    ''' <summary>
    ''' The free engine of the minimal setup is MT channel catFreeMTidx: freeMTname is its id tag as it
    ''' stands in its definition, freeMTid its two-letter name and freeMTkey its key. Without such a
    ''' channel there is none ("…", "SX", "").
    ''' </summary>
    Public Sub setCatMinimalMT()
        Dim theId As String = ""
        freeMTname = "…" : freeMTid = "SX" : freeMTkey = ""
        If catFreeMTidx >= 0 And catFreeMTidx < 20 Then theId = findIniParam(mtProperties(catFreeMTidx).mtDef & "", "[id=", "]")
        If theId.Length < 2 Then Exit Sub
        freeMTname = "[id=" & theId & "]"
        freeMTid = Mid(theId, 1, 2)
        freeMTkey = getKeyfromMT(freeMTname)
    End Sub

#End Region

#Region "Batch runs"

    ''' <summary>
    ''' Runs autoMode over the document's rows: 1 fills empty targets with exact TM matches from the
    ''' selected row on and stops at the first other one, which opens for editing; 2 fills empty
    ''' targets with TM matches at or above mtThreshold, or MT below it; 3 commits every translated
    ''' segment into the TM; 6 checks every segment into QAreturns. autoMode is 0 again at the end.
    ''' </summary>
    Sub loopAllSegments()
        Dim mode As Integer = autoMode
        Dim startId, total, done, changed, score, ch As Integer
        Dim rowPtr As Long
        Dim stopHere As Boolean
        Dim target As String
        Dim title As String = Split("Translating to fuzzy,Pretranslating,Committing to the TM,,,QA check", ",")(Math.Max(1, Math.Min(mode, 6)) - 1)
        If fnPtr(fnNb, 3) <> 5 Or MainGrid.Rows.Count < 1 Then autoMode = 0 : Exit Sub
        ' An open segment is closed, and kept, first.
        If WebBrowserTarget.Visible Then
            autoMode = 0 : timedKeyCode = 0 : keepEditedTarget() : endTranslation() : autoMode = mode
        End If
        Timer1.Stop() : timerIsStarted = False
        If Not goGetOneTU() Then autoMode = 0 : Exit Sub
        startId = CInt(Val(findIniParam(thisEntry, " id=""", """")))
        ' From the first unit (gotoSegment keeps the document in memory as it is).
        If mode <> 1 Then gotoSegment(CInt(Val(Regex.Match(dataBlock, "<trans-unit[^>]*\sid=""(\d+)").Groups(1).Value)))
        total = Regex.Matches(dataBlock, "<trans-unit").Count
        isEscape = False
        busformReturn = -2
        showProgressBar(title)
        busFormShown = True
        Do
            If Not goGetOneTU() Then Exit Do
            done += 1
            refreshProgressBar(CInt(done / Math.Max(total, 1) * 100), title & " - ")
            If processFailedOrCancelled Or isEscape Or isQuit Then Exit Do
            currentSegmentID = findIniParam(thisEntry, " id=""", """")
            If InStr(thisEntry, """untranslatable""") = 0 Then
                target = tuFields(tuTargetIdx).Trim(unPrint)
                Select Case mode
                    Case 6
                        resetTwoDimStringArray(tagList)
                        sourceAsSeenInBrowser = tagXLIFFSegment_To_Display(tuFields(tuSourceIdx).Trim(unPrint), 0, 1, False)
                        targetAsSeenInBrowser = tagXLIFFSegment_To_Display(target, 100, 1, False)
                        getWordsFromString(sourceAsSeenInBrowser)
                        qagloCandidates = ""
                        If Len(CatGloIndex(0)) > 4 Then
                            whichGlo = 0 : gloCandidates(0) = ChrW(4)
                            For ch = 0 To srcWords.Length - 1
                                If srcWords(ch).Length > 2 Then findWordInGlossary(ch)
                            Next
                        End If
                        runAllQA(False)
                    Case 1, 2
                        If target.Length = 0 Then
                            catTool.CATLoad()
                            score = CInt(Val(Mid(tmTUs(0) & "", 4, 3)))
                            If InStr(tmTUs(0) & "", "💯") > 0 Then score = 100
                            target = ""
                            If score >= If(mode = 1, 100, mtThreshold) Then target = makeTargetSegment(tmTUs(0))
                            If mode = 2 And target.Length = 0 Then
                                For ch = 0 To 19
                                    If Len(mtTUs(ch)) > 4 And InStr(mtTUs(ch) & "", "Waiting for server…") = 0 Then target = makeTargetSegment(mtTUs(ch))
                                    If target.Length > 0 Then Exit For
                                Next
                            End If
                            If target.Length > 0 Then
                                writeTargetIntoDocument(target, True)
                                changed += 1
                            ElseIf mode = 1 Then
                                stopHere = True
                                Exit Do
                            End If
                        End If
                    Case 3
                        If target.Length > 0 Then
                            catTool.CATLoad()
                            ' A segment the TM already holds as it is does not go in twice.
                            If Not isInTM(targetAsSeenInBrowser) Then
                                addSegmentToTM(sourceAsSeenInBrowser, targetAsSeenInBrowser)
                                changed += 1
                            End If
                        End If
                End Select
            End If
            rowPtr = linePtr(fnPtr(fnNb, 0), 0)
            scrollSmallDown()
            If linePtr(fnPtr(fnNb, 0), 0) = rowPtr Or done > total + 1 Then Exit Do
        Loop
        ' The closed progress window leaves the focus on no control (Mono): it goes back to the form,
        ' so the segment opened below, or the grid, has the keys.
        If busFormShown Then busForm.Close() : busFormShown = False : setActiveControl()
        If thisTMindex(1) IsNot Nothing AndAlso thisTMindex(1).Length > 2 Then updateTMIndex()
        If changed > 0 And mode <> 3 Then saveBlockIfneeded(False)
        autoMode = 0
        processFailedOrCancelled = False
        repaintProgressBar1 = True
        Select Case mode
            Case 1, 2 : statusPrefix = changed & " segment(s) translated."
            Case 3 : statusPrefix = changed & " segment(s) committed to the TM."
            Case Else : statusPrefix = ""
        End Select
        If stopHere Then
            ' The first segment without an exact match opens for editing.
            enterCellEdit()
        Else
            gotoSegment(startId)
        End If
        updateStatusBar()
    End Sub

    ''' <summary>
    ''' Before the open segment closes: its target as the pane holds it (without a browser engine, as
    ''' the program last put it there) goes into thisEntry's trans-unit, which afterEditEntry then
    ''' writes into the document, and into the TM when the TM does not hold it yet.
    ''' </summary>
    Private Sub keepEditedTarget()
        Dim html As String
        If WebBrowserTarget.Document IsNot Nothing Then
            html = getBrowserHTML(WebBrowserTarget, True)
        ElseIf catWasPrefilled Then
            html = Regex.Match(webTargetSegmentHTML, "<div id=""seg""[^>]*>(.*?)</div><div id=""Arg""", RegexOptions.Singleline).Groups(1).Value
        Else
            html = targetAsSeenInBrowser
        End If
        html = tagXLIFFSegment_To_Display(html, 100, 0, False).Trim
        If html = oldTargetAsSeenInBrowser Then Exit Sub
        targetAsSeenInBrowser = html
        writeTargetIntoDocument(html, False)
        If html.Length > 0 And Not isInTM(html) Then addSegmentToTM(sourceAsSeenInBrowser, html)
    End Sub

    ' True when the best TM match is exact and has this target.
    Private Function isInTM(ByVal targetDisplay As String) As Boolean
        Return Val(Mid(tmTUs(0) & "", 4, 3)) >= 100 AndAlso Net.WebUtility.HtmlDecode(getTargetFromMtedTU(tmTUs(0))) = Net.WebUtility.HtmlDecode(targetDisplay)
    End Function

    ''' <summary>
    ''' Puts a target (display text: placeholders for the tags) into the current trans-unit: thisEntry
    ''' and the grid's row, and dataBlock when inDataBlock (else afterEditEntry does it).
    ''' </summary>
    Private Sub writeTargetIntoDocument(ByVal targetDisplay As String, ByVal inDataBlock As Boolean)
        Dim xliffTarget, newEntry As String
        Dim row As Integer = fnPtr(fnNb, 0)
        targetDisplay = Regex.Replace(targetDisplay.Replace("&nbsp;", ChrW(160)), "&(?!(amp|lt|gt|quot|apos|#\d+|#x[0-9a-fA-F]+);)", "&amp;")
        xliffTarget = untagXLIFFSegment_To_VisibleText(targetDisplay.Replace("<", "&lt;").Replace(">", "&gt;"))
        If Regex.IsMatch(thisEntry, "<target[\s/>]") Then
            newEntry = Regex.Replace(thisEntry, "<target(\s[^>]*)?(/>|>.*?</target>)", Function(m As Match) "<target>" & xliffTarget & "</target>", RegexOptions.Singleline)
        Else
            newEntry = Replace(thisEntry, "</trans-unit>", "<target>" & xliffTarget & "</target>" & vbCrLf & "</trans-unit>")
        End If
        If inDataBlock Then
            updateDataBlock(thisEntry, newEntry)
            singleBlock = dataBlock
            catBlockIsDirty += 1
            If row < MainGrid.Rows.Count Then MainGrid.Rows(row).Tag = newEntry
        End If
        thisEntry = newEntry
        If row < MainGrid.Rows.Count Then MainGrid.Rows(row).Cells(gridTargetIdx).Value = Net.WebUtility.HtmlDecode(tagXLIFFSegment_To_Display(xliffTarget, 0, If(catShowTags, 0, -1), False))
    End Sub

    ''' <summary>
    ''' "Analyze document": the analysis job counts the document's units in the bands of their best TM
    ''' match, and the report opens in the Concordance window (titled Analysis).
    ''' </summary>
    Public Sub analyseOneFile(ByVal theFileName As String)
        Dim labels() As String = {"Repetitions", "100%", "95%-99%", "85%-94%", "75%-84%", "50%-74%", "No match"}
        Dim sb As New StringBuilder
        Dim units As Long, words As Long, i As Integer
        If fnPtr(fnNb, 3) <> 5 Then Exit Sub
        If WebBrowserTarget.Visible Then timedKeyCode = 0 : keepEditedTarget() : endTranslation()
        theJob = 2
        processEntireFile("Analyzing")
        For i = 0 To 6
            units += analysisCounters(i, 0)
            words += analysisCounters(i, 1)
        Next
        sb.Append(htmlHeader & bodyHTML & "<div id=""seg""><p><b>" & Net.WebUtility.HtmlEncode(shortPathFile(theFileName, 60)) & "</b><br>" & Format(Now, "yyyy-MM-dd HH:mm") & "</p>")
        sb.Append("<table border=""1"" cellpadding=""4"" style=""border-collapse:collapse;width:100%""><tr><th>Match</th><th>Segments</th><th>Words</th><th>Characters</th><th>% of words</th></tr>")
        For i = 0 To 6
            sb.Append("<tr><td>" & labels(i) & "</td><td>" & analysisCounters(i, 0) & "</td><td>" & analysisCounters(i, 1) & "</td><td>" & analysisCounters(i, 2) & "</td><td>" & If(words > 0, CInt(analysisCounters(i, 1) / words * 100), 0) & "%</td></tr>")
        Next
        sb.Append("<tr><td><b>Total</b></td><td><b>" & units & "</b></td><td><b>" & words & "</b></td><td></td><td></td></tr></table>")
        sb.Append("<p>TM: " & Net.WebUtility.HtmlEncode(If(catMinimalSetup, getMinimalTM(), catTMfile)) & "</p></div></body></html>")
        thisEntry = sb.ToString
        theJob = 0 : autoMode = 0
        analysisCounters(10, 10) = 0
        showConcordanceForm()
    End Sub

    ''' <summary>
    ''' Ctrl+Alt+C in translation mode: the words asked (the open or selected segment's source to
    ''' start with) are looked up in the sources of the TM and of the aligned MT; the matches open in
    ''' the Concordance window. The open segment's entry is left as it was.
    ''' </summary>
    Sub runCatConcordance()
        Dim savedEntry As String = thisEntry
        Dim tmPath As String = If(catMinimalSetup, getMinimalTM(), catTMfile)
        Dim tmText As String = ""
        Dim f() As String
        Dim sb As New StringBuilder
        Dim hits As Integer, ch As Integer
        Dim rowStyle As String = "<tr><td style=""color:" & htmlColor(concordanceGrayColor) & """>"
        If fnPtr(fnNb, 3) <> 5 Then Exit Sub
        If WebBrowserTarget.Visible Then
            findConc(fnNb) = Net.WebUtility.HtmlDecode(docSourceRaw)
        ElseIf MainGrid.Rows.Count > fnPtr(fnNb, 0) Then
            findConc(fnNb) = removePlusToolsTags(MainGrid.Rows(fnPtr(fnNb, 0)).Cells(gridSourceIdx).Value & "", False)
        End If
        findConc(fnNb) = findConc(fnNb).Trim
        showBusForm("concordance")
        findConc(fnNb) = findConc(fnNb).Trim
        If busformReturn = 2 Or Len(findConc(fnNb)) < 1 Then Exit Sub
        Try
            If fileExists(tmPath, False) Then
                Using r As New IO.StreamReader(New IO.FileStream(tmPath, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite), Encoding.Default)
                    tmText = r.ReadToEnd
                End Using
            End If
        Catch ex As Exception
            If isDebugger Then alertException("runCatConcordance", ex.ToString)
        End Try
        sb.Append(htmlHeader & bodyHTML & "<div id=""seg""><p><b>" & Net.WebUtility.HtmlEncode(findConc(fnNb)) & "</b></p><table style=""width:100%"">")
        For Each tmLine As String In Split(tmText, vbLf)
            f = Split(tmLine.TrimEnd(ChrW(13)), vbTab)
            If f.Length > 6 AndAlso concordanceHit(f(4)) Then
                sb.Append(rowStyle & "TM " & Net.WebUtility.HtmlEncode(f(0) & " " & f(1)) & "</td></tr>" & concordancePair(f(4), f(6)))
                hits += 1
                If hits > 99 Then Exit For
            End If
        Next
        For ch = 0 To 19
            For Each aliLine As String In Split(cacheMT(ch) & "", vbLf)
                f = Split(aliLine.TrimEnd(ChrW(13)), vbTab)
                If hits < 100 AndAlso f.Length = 2 AndAlso concordanceHit(f(0)) Then
                    sb.Append(rowStyle & "MT " & Net.WebUtility.HtmlEncode(mtProperties(ch).mtName & "") & "</td></tr>" & concordancePair(f(0), f(1)))
                    hits += 1
                End If
            Next
        Next
        If hits = 0 Then sb.Append(rowStyle & "No TM unit holds these words.</td></tr>")
        thisEntry = sb.ToString & "</table></div></body></html>"
        showConcordanceForm()
        If WebBrowserTarget.Visible Then thisEntry = savedEntry
    End Sub

    ' The exact phrase, or else all its words, in a source (the concordance dialog's choice).
    Private Function concordanceHit(ByVal theSource As String) As Boolean
        If findConcExact(fnNb) Then Return InStr(1, theSource, findConc(fnNb), CompareMethod.Text) > 0
        Return Split(findConc(fnNb), " ").All(Function(w) InStr(1, theSource, w, CompareMethod.Text) > 0)
    End Function

    Private Function concordancePair(ByVal src As String, ByVal trg As String) As String
        src = Net.WebUtility.HtmlEncode(convertWFCtagsToXLIFF(src))
        src = Regex.Replace(src, Regex.Escape(Net.WebUtility.HtmlEncode(findConc(fnNb))), Function(m As Match) "<span style=""background-color:" & htmlColor(highlightedTextBackground) & """>" & m.Value & "</span>", RegexOptions.IgnoreCase)
        Return "<tr><td style=""background-color:" & htmlColor(editorSourceColorBack) & """>" & src & "</td></tr><tr><td style=""background-color:" & htmlColor(editorTarget100ColorBack) & """>" &
            Net.WebUtility.HtmlEncode(convertWFCtagsToXLIFF(trg)) & "</td></tr><tr><td>&nbsp;</td></tr>"
    End Function

    ' The Concordance window shows thisEntry, when it opens and when it is refreshed.
    Private Sub showConcordanceForm()
        If Concordance.Visible Then
            Concordance.formRefresh()
            Concordance.BringToFront()
        Else
            Concordance.Show()
            Concordance.formRefresh()
        End If
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' After filterTest "newEntry": the term (tuFields 0 to 5: source, target, note, F1-F3) goes as one
    ''' line into the chosen glossaries, critical (catGlossaryFile(0), or the minimal setup's glossary),
    ''' auxiliary (catGlossaryFile(1)) and the remote one, and their indexes are read again.
    ''' </summary>
    Sub addTermsToGlossary()
        Dim savedGlo As Integer = whichGlo, savedFn As Integer = fnNb
        Dim entry, path As String
        Dim added As String = ""
        For i As Integer = 0 To 5
            If i > tuFields.GetUpperBound(0) Then ReDim Preserve tuFields(5)
            tuFields(i) = Regex.Replace(tuFields(i) & "", "[\t\r\n]+", " ").Trim
        Next
        entry = String.Join(vbTab, tuFields, 0, 6).TrimEnd(ChrW(9)) & theEOL
        For whichGlo = 0 To 1
            If whichGlo = 0 And gloAddToCritical Or whichGlo = 1 And gloAddToAuxiliary And Not catMinimalSetup Then
                path = getGlossaryFileName()
                If Len(path) > 2 Then
                    If Not fileExists(path, False) Then writeStringIntoFile(path, theEOL)
                    fnNb = 9
                    fileName(9, 0) = makeFileName(path)
                    openBinaryFile(True)
                    If flObject(9).bStatus > 0 Then appendToOpenFile(entry)
                    closeBinaryFile()
                    fileName(9, 0) = ""
                    fnNb = savedFn
                    openCatGlo()
                    added &= "~" & shortPathFile(path, 60)
                End If
            End If
        Next
        whichGlo = savedGlo
        fnNb = savedFn
        If gloAddToRemote And Len(catRemoteTM) > 7 Then
            mtChannel = getFileNumberToDisk()
            If flObject(mtChannel).bHttpClient Is Nothing Then openWFSconnection()
            If flObject(mtChannel).bHttpClient IsNot Nothing And flObject(mtChannel).bStatus > -2 Then
                postCommandWFR(52, entry)
                added &= "~" & "the remote glossary"
            End If
        End If
        If added.Length = 0 Then
            WfMessageBox("The term was not added: no glossary was chosen, or none is set up.", MsgBoxStyle.OkOnly, "PlusTools")
        Else
            statusPrefix = "Term added to:" & Replace(added, "~", " ")
            updateStatusBar()
        End If
    End Sub

#End Region

End Class
