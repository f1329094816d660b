' Offers autocomplete suggestions for the text just left of the caret in a browser-hosted editor.
' processAutoComplete takes a one- or two-character root and fills DataGridView1 with numbered
' tags, glossary terms or phrases from the source words. It then places the popup at the caret
' through getCursorCoordinates, which queries the page by script, and shows it with catTool.
' selectBestPlaceable picks the first tag not yet in the target, and makeGridView1Visible keeps
' the page's script in step with the grid. The flags isGridBusy, blockEvents and vbBusy stay set
' while the list is rebuilt, and zh is shared scratch space. createSearchWords builds searchWords
' from findConc(fnNb).
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    Public Sub processAutoComplete()
        getTextLeftOfCaret()
        Dim lcPos As Integer = Len(textLeftOfCaret)
        Dim pLen, placeablesCnt, placeableIdx As Integer
        Dim wordHasUpperCase As Boolean
        Dim mpl As String

        If lcPos > 2 Then
            mpl = Mid(textLeftOfCaret, lcPos - 1, 2).Trim
            If Mid(textLeftOfCaret, lcPos - 2, 1) <> " " And Mid(textLeftOfCaret, lcPos - 1, 1) <> " " Then
                If InStr("<*/", autoCompleteRootWord) = 0 Then Exit Sub
            End If
        ElseIf lcPos > 1 Then
            ' With exactly two characters the root is the last one, and only when a space precedes
            ' it, as in " a".
            mpl = Mid(textLeftOfCaret, lcPos, 1).Trim
            If Mid(textLeftOfCaret, lcPos - 1, 1) <> " " Then
                Exit Sub
            End If
        Else
            ' An empty caret line with the grid hidden switches to list type 1 and calls
            ' catTool.showTUsinPopup(False).
            mpl = textLeftOfCaret.Trim
            If mpl = "" Then
                If DataGridView1.Visible = False Then
                    acListType = 1
                    catTool.showTUsinPopup(False)
                End If
            End If
        End If

        ' Only roots of one or two characters go on; anything else hides the grid, unless list
        ' type 1 is showing.
        If Len(mpl) < 1 Or Len(mpl) > 2 Then
            If Not acListType = 1 And DataGridView1.Visible Then
                makeGridView1Visible(False)
            End If
            Exit Sub
        End If

        autoCompleteRootWord = mpl
        If isDebugger Then debuggingMessage(textLeftOfCaret)

        Timer1.Stop()
        timerIsStarted = False

        isGridBusy = True
        blockEvents = True
        vbBusy = True
        ' ACcache holds each accepted phrase as a space, the phrase and a tab. Duplicates are
        ' found by a case-insensitive search for a space plus the phrase, so a phrase that begins
        ' a cached one also counts as present.
        ACcache = vbTab

        If "<*/".IndexOf(autoCompleteRootWord) > -1 Then
            DataGridView1.Rows.Clear()
            placeablesCnt = 0
            ' Tags are offered as numbered placeholders, up to 50, stopping at the first tag whose
            ' tagList(i, 0) is empty.
            For placeableIdx = 1 To 50
                If tagList(placeableIdx, 0).Length < 1 Then
                    Exit For
                End If
                catTool.addToAC(lessThan & placeableIdx & moreThan)
                placeablesCnt += 1
            Next placeableIdx
            If placeablesCnt > 0 Then
                acListType = 2  'action coming from source
                getCursorCoordinates()
                catTool.showPopup(0)
                selectBestPlaceable()
            Else
                makeGridView1Visible(False)
            End If
        Else
            If DataGridView1.Visible Then
                makeGridView1Visible(False)
            End If
            placeablesCnt = 0
            DataGridView1.Rows.Clear()
            acListType = 2  'action coming from source
            Dim glossaryIdx As Integer = 0
            ' glossaryTerm is reset to the lowercased root before each call. The loop ends at the
            ' first index for which isGlossaryPlaceable returns False.
            While True
                Dim glossaryTerm As String = autoCompleteRootWord.ToLower
                If isGlossaryPlaceable(glossaryTerm, glossaryIdx) Then
                    catTool.addToAC(glossaryTerm)
                    placeablesCnt += 1
                Else
                    Exit While
                End If
                glossaryIdx += 1
            End While

            If isPlaceable(autoCompleteRootWord) And InStr(sourceAsSeenInBrowser, autoCompleteRootWord) > 0 Then
                Dim AClistCnt As Integer = 0
                Dim srcWordsIdx As Integer
                ' zh has nine slots, 0 to 8. Each entry is a two-digit sort key followed by the
                ' phrase. The key is 111 minus (length + 10, capped at 99), so longer phrases sort
                ' first: "Solar" gets "96Solar", and "Solar Panel" gets "90Solar Panel".
                zh = New String(8) {}
                For srcWordsIdx = 0 To srcWords.Length - 1
                    If srcWords(srcWordsIdx).IndexOf(autoCompleteRootWord) = 0 Then
                        mpl = srcWords(srcWordsIdx)
                        pLen = Len(mpl) + 10
                        If pLen > 99 Then
                            pLen = 99
                        End If
                        If ACcache.IndexOf(" " & mpl, 0, StringComparison.OrdinalIgnoreCase) = -1 Then
                            ACcache = ACcache & " " & mpl & vbTab
                            zh(AClistCnt) = (111 - pLen) & mpl
                            AClistCnt += 1  'First word matching the root word has been saved.
                            'Let's look at the following words to see if a longer expression exists.
                            For wordsAfterIdx As Integer = srcWordsIdx + 1 To srcWordsIdx + 6
                                ' This stops at the end of the words or once all nine zh slots are
                                ' filled.
                                If wordsAfterIdx > srcWords.Length - 1 OrElse AClistCnt > zh.Length - 1 Then Exit For
                                wordHasUpperCase = False
                                If Len(srcWords(wordsAfterIdx)) > 0 Then
                                    If srcWords(wordsAfterIdx).Substring(0, 1).ToUpper = srcWords(wordsAfterIdx).Substring(0, 1) Then
                                        If "<>/\;:!?".IndexOf(srcWords(wordsAfterIdx).Substring(0, 1)) = -1 Then
                                            wordHasUpperCase = True
                                        End If
                                    End If
                                End If

                                If wordHasUpperCase Then
                                    mpl = mpl & " " & srcRawWords(wordsAfterIdx)
                                    pLen = Len(mpl) + 10
                                    If pLen > 99 Then
                                        pLen = 99
                                    End If

                                    If ACcache.IndexOf(" " & mpl, 0, StringComparison.OrdinalIgnoreCase) = -1 Then
                                        ACcache = ACcache & " " & mpl & vbTab
                                        zh(AClistCnt) = (111 - pLen) & mpl
                                        AClistCnt += 1
                                    End If
                                Else
                                    Exit For
                                End If
                            Next
                            ' The scan of source words ends once more than six entries are
                            ' collected.
                            If AClistCnt > 6 Then
                                Exit For
                            End If
                        End If
                    End If
                Next
                If AClistCnt > 0 Then
                    ' Only the filled part is sorted. The first six entries are then shown, and
                    ' Mid(…, 3) removes the sort key.
                    Array.Sort(zh, 0, AClistCnt)
                    For i As Integer = 0 To 5
                        If Not zh(i) Is Nothing Then
                            If zh(i).Length > 0 Then
                                ' Splitting on tabs gives three cells: an empty first cell, then
                                ' the phrase twice. The row's Tag keeps the phrase as well.
                                DataGridView1.Rows.Add(Split(vbTab & Mid(zh(i), 3) & vbTab & Mid(zh(i), 3), vbTab))
                                Me.DataGridView1.Rows(DataGridView1.Rows.Count - 1).Tag = Mid(zh(i), 3)
                                placeablesCnt += 1
                            End If
                        End If
                    Next
                End If
            End If
            If placeablesCnt > 0 Then
                acListType = 2  'action coming from source

                getCursorCoordinates()
                catTool.showPopup(0)
            Else
                If DataGridView1.Visible Then makeGridView1Visible(False)

            End If
        End If

        ' The busy flags set before the rebuild are cleared here on every path that got past the
        ' root checks.
        isGridBusy = False
        blockEvents = False
        vbBusy = False
        isPcom = False
        setActiveControl()
    End Sub
    Public Sub makeGridView1Visible(makeVisible As Boolean)

        DataGridView1.Visible = makeVisible

        If makeVisible Then
            ' The page script "ACon" or "ACoff" is run in WebBrowserTarget each time the grid's
            ' visibility is set.
            myInvokeScript("ACon", WebBrowserTarget, False, "")
        Else
            myInvokeScript("ACoff", WebBrowserTarget, False, "")
        End If

    End Sub
    Sub getCursorCoordinates()

        ' These fallback coordinates remain if the script returns nothing usable.
        webCursor.X = gridFontSize * 1.5
        webCursor.Y = 100
        'use Javascript to find the current caret XY in the browser window
        Dim cursorXY As String

        cursorXY = myInvokeScript("setCaretElement", WebBrowserTarget, False, "")
        waitMilliSeconds(2, False)
        ' getCaretXY is expected to return "x y" relative to the browser. The control's Left and
        ' Top are added, plus 4 pixels on Y so the popup sits below the caret line.
        cursorXY = myInvokeScript("getCaretXY", WebBrowserTarget, False, "")
        If cursorXY Is Nothing Then cursorXY = ""
        If Len(cursorXY) > 2 Then
            zh = Split(cursorXY.Trim, " ")
            If zh.Length > 1 Then
                webCursor.X = CInt(Val(zh(0))) + WebBrowserTarget.Left
                webCursor.Y = CInt(Val(zh(1))) + WebBrowserTarget.Top + 4
            End If
        End If
    End Sub
    Sub selectBestPlaceable()
        Dim IDX As Integer
        With Me.DataGridView1
            ' IDX stops at the first row whose second cell is not yet found in
            ' targetAsSeenInBrowser. If every row is found, row 0 is chosen. With rows "<1>" and
            ' "<2>" and a target containing "<1>", row 1 is selected.
            For IDX = 0 To .Rows.Count - 1
                If InStr(targetAsSeenInBrowser, .Rows(IDX).Cells(1).Value.ToString) = 0 Then
                    Exit For
                End If
            Next
            If IDX > .Rows.Count - 1 Then IDX = 0
            If IDX < .Rows.Count Then
                .Rows(IDX).Selected = True
                suggestionRowIdx = IDX
            End If
        End With
    End Sub


    Private Sub WebBrowserSource_KeyDown(sender As Object, e As HtmlElementEventArgs)
        ' Setting ReturnValue to False cancels the key's default action in the source document.
        e.ReturnValue = False
    End Sub

    Public Sub createSearchWords()
        Dim idx As Integer
        Dim joinedWords As String = ""
        Dim searchText As String = ""
        searchText = findConc(fnNb)
        ' Runs of three spaces and then two spaces are each collapsed in a single pass.
        If InStr(searchText, "&") > 0 Then searchText = searchText.Replace("&", "H")
        If InStr(searchText, " ") > 0 Then
            If InStr(searchText, "  ") > 0 Then
                If InStr(searchText, "   ") > 0 Then searchText = searchText.Replace("   ", " ")
                searchText = searchText.Replace("  ", " ")
            End If
            ' The whole phrase is kept as one item by joining its words with ChrW(6) before
            ' splitting. For "solar panel-array" the result is "solar panel", "array", "solar" and
            ' "panel-array": a hyphen splits the joined phrase.
            joinedWords = searchText.Replace(" ", ChrW(6))
            If InStr(searchText, "-") > 0 Then joinedWords = joinedWords.Replace("-", " ")
            searchWords = Split(joinedWords & " " & searchText, " ")
            searchWords(0) = searchWords(0).Replace(ChrW(6), " ")
        ElseIf Len(searchText) > 0 Then
            searchWords = Split(searchText, " ")
        Else
            searchWords = Nothing
        End If
        ' Empty text still yields an array, since Split(" ", " ") gives two empty strings. Any
        ' Nothing entries become "".
        If searchWords Is Nothing Then searchWords = Split(" ", " ")
        If searchWords.Length < 1 Then ReDim Preserve searchWords(1)
        For idx = 0 To searchWords.Length - 1
            If searchWords(idx) = Nothing Then searchWords(idx) = ""
        Next
    End Sub

End Class
