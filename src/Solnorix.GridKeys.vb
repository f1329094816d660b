' Handles keys pressed on the main grid and opens a cell for editing. DGV_KeyDown first handles
' keys pressed without Ctrl or Alt: function keys, scrolling, Space, Insert/Delete, Esc, Enter and
' letter jumps. It then handles Ctrl/Alt shortcuts; when fnPtr(fnNb, 3) is 5 (the XLIFF mode),
' that block ends the handler before any later shortcut is reached. Most branches clear
' blockEvents, and many set e.SuppressKeyPress so the grid does not act on the key as well. Enter
' and the XLIFF shortcuts call enterCellEdit. In XLIFF mode it loads the segment editor and may
' fill the target through preFillTarget and makeTargetSegment. In other modes it places
' gridEditBox over the current cell.
Imports System.Text

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Dispatches each key to one action. Branches that do not end with Exit Sub fall through to
    ''' later tests, so one key can trigger more than one of them.
    ''' </summary>
    Sub DGV_KeyDown(sender As Object, e As KeyEventArgs) Handles MainGrid.KeyDown
        ' The handler is skipped only when all three flags are set together. Any one of them alone
        ' does not stop it.
        If vbBusy And blockEvents And isPcom Then Exit Sub
        ' Copied and merged from Form_KeyDown

        Dim aKeyCode As Integer = e.KeyCode
        Dim sString As String = ""
        Dim userData As String
        Dim theLine As Long
        Dim filterTab As Integer
        ' While the target browser is shown, every key except S only moves focus. S goes on, so
        ' Ctrl+S can reach the save branch further down.
        If WebBrowserTarget.Visible And Not e.KeyCode = Keys.S Then
            setActiveControl()
            Exit Sub
        End If

        If gridLabelTestSize.Visible Then _
            gridLabelTestSize.Visible = False

        ' Keys with Shift alone still take this branch; only Ctrl or Alt sends a key to the Else
        ' part.
        If Not e.Control And Not e.Alt Then

            ' Key codes are matched as plain numbers. F3, F4 and F1 do not exit here, so they go
            ' on to the tests below.
            Select Case aKeyCode

                ' In mode 5, F2 does nothing here and falls through to the checks below.
                Case 113 ' F2
                    If fnPtr(fnNb, 3) <> 5 Then
                        changeColumns()
                        e.SuppressKeyPress = True ' avoids duplicate entry on the KeyPress event
                        blockEvents = False
                        Exit Sub
                    End If

                ' theJob = 1 tells processEntireFile to count lines; the total is then read from
                ' fnPtr(fnNb, 7). For example, 12345 is shown as "12,345" through the "#,##0"
                ' format.
                Case 116 ' F5
                    theJob = 1
                    processEntireFile("Counting units")
                    sString = " lines found."
                    sString += "~~Note: line validity has not been checked."
                    sString += "~~Some lines may be invalid, or not displayed, for example because of malformed dates, language codes not matching the current language pair, etc."
                    sString += "~~A more thorough line count is performed on reorganization."
                    WfMessageBox("Approximately " & Format(fnPtr(fnNb, 7), "#,##0") & sString, MsgBoxStyle.OkOnly, "PlusTools")
                    e.SuppressKeyPress = True
                    blockEvents = False
                    Exit Sub

                Case 114 ' F3
                    If isDebugger Then
                        editFreehand = theLogText
                        showBusForm("http")
                    End If

                Case 115 ' F4: settings
                    openSettingsDialog()

                ' Runs Button1's click handler directly, with the grid as sender.
                Case 119 ' f8
                    e.SuppressKeyPress = True
                    blockEvents = False
                    Button1_click(MainGrid, New System.EventArgs())

                ' F9 is ignored while the source browser or the cell edit box is on screen.
                Case 120 ' F9
                    If Not WebBrowserSource.Visible And Not gridEditBox.Visible Then
                        e.SuppressKeyPress = True
                        blockEvents = False
                        showFilterTest("clipTranslate")
                    End If

                Case 112 ' F1
                    showFilterTest("about")
                    e.SuppressKeyPress = True

            End Select

            ' The codes are wrapped in spaces so only whole codes match: key 3 gives " 3 ", which
            ' is not found inside " 33 ". Setting SuppressKeyPress also marks the key handled, so
            ' the grid does not move its own selection in addition to these scroll helpers.
            If InStr(" 33 34 38 40 ", " " & CStr(aKeyCode) & " ") > 0 Then
                ' PageUp, PageDown, Up, Down

                Select Case aKeyCode
                    Case Keys.PageUp
                        scrollLargeUp()
                    Case Keys.PageDown
                        scrollLargeDown()
                    Case Keys.Up
                        scrollSmallUp()
                    Case Keys.Down
                        scrollSmallDown()
                End Select
                ' The flag is raised for every one of these four keys once they have scrolled.
                isGridKeyDown = True
                blockEvents = False
                e.SuppressKeyPress = True

            Else

                ' Select text with space
                If FilterIsApplied(fnNb) = 1 Then
                    ' Space selects the line only while filter state 1 is applied; otherwise it
                    ' goes on to the later checks.
                    If aKeyCode = Keys.Space Then
                        selectLine()
                        e.SuppressKeyPress = True
                        blockEvents = False
                        Exit Sub
                    End If
                End If

                ' Ins/Del
                If fnPtr(fnNb, 5) = 0 Then
                    ' InputBox returns an empty string on Cancel, so the length check skips
                    ' insertNewLine both on Cancel and on empty input.
                    If aKeyCode = Keys.Insert Then
                        sString = InputBox("Source content" & vbNewLine & "Other fields will be editable after entry creation", "New entry")
                        If Len(sString) > 0 Then _
                        insertNewLine(sString)
                        e.SuppressKeyPress = True
                        Exit Sub
                    End If
                    ' When fnPtr(fnNb, 5) is non-zero, Delete is not caught here and reaches the
                    ' deleteLine call further down, if bStatus is not 0.
                    If aKeyCode = Keys.Delete Then
                        deleteLine()
                        e.SuppressKeyPress = True
                        Exit Sub
                    End If
                End If

                If aKeyCode = Keys.Escape Then ' Esc
                    e.SuppressKeyPress = True
                    blockEvents = False
                    showSearchBar(False)
                Else

                    ' unallowed keys in file info mode
                    If flObject(fnNb).bStatus = 0 Then
                        ' With bStatus 0, every key after Esc stops here, including Enter and the
                        ' letter jumps.
                        blockEvents = False
                        Exit Sub
                    End If

                    If aKeyCode = Keys.Delete Then deleteLine()

                    ' blockEvents is cleared while the edit opens. It is then held True, with
                    ' dgvKeyPressed set, for the 10 ms wait and released afterwards. Any handler
                    ' that tests it, such as the check at the top of this one, sees it set during
                    ' that wait.
                    If aKeyCode = Keys.Enter Then
                        e.SuppressKeyPress = True
                        blockEvents = False
                        enterCellEdit()
                        blockEvents = True
                        dgvKeyPressed = True
                        waitMilliSeconds(10, False)

                        blockEvents = False

                    Else

                        ' no retained lines in filtered mode unless specified
                        If MainGrid.Rows.Count < 1 Then
                            ' Letter jumps need at least one row; with an empty grid the key is
                            ' dropped.
                            blockEvents = False
                            Exit Sub
                        End If

                        ' Jump direct
                        If fnPtr(fnNb, 6) = 1 And (aKeyCode >= Keys.A And aKeyCode <= Keys.Z) Then
                            If fnPtr(fnNb, 3) = 2 Or fnPtr(fnNb, 3) = 4 Then
                                sString = LCase(Chr(aKeyCode))
                                ' The row pointer goes back to the top first, so the search for
                                ' the letter starts from row 0.
                                fnPtr(fnNb, 0) = 0

                                theLine = findLineInSortedFile(sString)
                                ' Without a filter the found line becomes the block pointer; with
                                ' a filter it goes into fnPtr(fnNb, 2) and the block pointer is
                                ' zeroed. The page is then moved and redrawn before the row is
                                ' searched.
                                If theLine > 0 Then
                                    flObject(fnNb).bBlockPointer = theLine
                                    fnPtr(fnNb, 2) = 0
                                    If FilterIsApplied(fnNb) > 0 Then
                                        flObject(fnNb).bBlockPointer = 0
                                        fnPtr(fnNb, 2) = theLine
                                    End If

                                    moveLinesBackInBlock(2, 0)
                                    displayEditorPage(True, False)

                                    ' find which cell has sString
                                    findSelectTextInScreen(sString)

                                End If

                                ' A letter is consumed even when findLineInSortedFile finds
                                ' nothing (theLine 0), so no other handler sees it.
                                e.SuppressKeyPress = True
                                Exit Sub
                            End If
                        End If

                    End If
                End If
            End If

        Else

            'END OF IF E.CONTROL/E.ALT

            If aKeyCode = Keys.Down And e.Control And e.Alt Then
                ' Ctrl-alt shift+↓ pre-translate without confirmation
                e.SuppressKeyPress = True
                ' This runs for Ctrl+Alt+Down whatever the mode, so the XLIFF Down branch below
                ' never receives that combination.
                autoMode = 1
                blockEvents = False
                loopAllSegments()
                Exit Sub

            End If

            ' Control scrolls
            If InStr(" 35 36 ", " " & CStr(aKeyCode) & " ") > 0 And e.Control Then
                ' End/Home
                Select Case aKeyCode
                    ' Codes 35 and 36 are End and Home; they are only acted on with Ctrl held.
                    Case Keys.End
                        scrollToEnd(False)
                    Case Keys.Home
                        scrollToStart()
                End Select
                e.SuppressKeyPress = True
                blockEvents = False
                Exit Sub
            End If

            If isDebugger Then
                ' This check does not exit, so Ctrl+D goes on to the delete shortcut below when
                ' fnPtr(fnNb, 5) is 0.
                If aKeyCode = Keys.D And (e.Control Or e.Alt) Then
                    muteDebug = Not muteDebug
                    MsgBox("Muting debug " & muteDebug.ToString)
                End If
            End If

            If aKeyCode = Keys.C And e.Control And e.Alt Then
                ' Concordance
                e.SuppressKeyPress = True
                blockEvents = False

                ' In mode 5 the concordance runs directly; in other modes it goes through the
                ' dialog and is applied as filter type 2.
                If fnPtr(fnNb, 3) = 5 Then
                    runCatConcordance()
                    Exit Sub
                End If

                showBusForm("concordance")
                ' A dialog result of 2, or an empty concordance string, ends the shortcut without
                ' filtering.
                If busformReturn = 2 Or Len(findConc(fnNb)) < 1 Then
                    Exit Sub
                End If

                typeOfFilter(fnNb) = 2
                applyFilterOnFile()
                Exit Sub

            End If

            ' Browse XML
            If aKeyCode = Keys.F3 Then

                ' Reached for F3 with Ctrl or Alt. Mode 5 or the debugger shows the log text;
                ' otherwise the current entry is opened for editing.
                If fnPtr(fnNb, 3) = 5 Or isDebugger Then
                    editFreehand = theLogText
                    showBusForm("http")
                Else
                    editFreehand = thisEntry

                    ' The current row's Tag must be set here; its text becomes theLogText before
                    ' the dialog opens.
                    theLogText = MainGrid.Rows(fnPtr(fnNb, 0)).Tag.ToString
                    HexaEditor(600, editFreehand)
                    showBusForm("http")
                    ' The edited text replaces thisEntry unless the dialog returned 2.
                    If busformReturn <> 2 Then thisEntry = editFreehand
                End If

            End If

            ' Open web address
            If aKeyCode = Keys.O And e.Control Then
                If Not WebBrowserSource.Visible Then
                    ' Ctrl+O does nothing while the source browser is visible.
                    iconBrowse_Click(MainGrid, New System.EventArgs())
                    e.SuppressKeyPress = True
                    blockEvents = False
                End If
            End If

            ' Search
            If aKeyCode = Keys.F And e.Control Then
                showSearchBar(True)
                Me.ActiveControl = searchBox
                e.SuppressKeyPress = True
                blockEvents = False
            End If
            ' Ctrl+N / Ctrl+P (also sent by the find icons) find the next / previous hit.
            If (aKeyCode = Keys.N Or aKeyCode = Keys.P) And e.Control And Not e.Alt Then
                ' The same KeyEventArgs is handed on, so searchBox_KeyUp sees the N or P key with
                ' Ctrl.
                searchBox_KeyUp(MainGrid, e)
                Exit Sub
            End If

            If aKeyCode = Keys.H And e.Control Then
                iconSearch_Click(MainGrid, New System.EventArgs())
            End If

            ' XLIFF
            If fnPtr(fnNb, 3) = 5 Then
                ' Codes 38, 40, 80 and 82 are Up, Down, P and R. Plain Ctrl+P was already taken
                ' above, so this catches Ctrl+Up, Ctrl+Down, Ctrl+R and Ctrl+Alt+P.
                If InStr(" 38 40 80 82 ", " " & CStr(aKeyCode) & " ") > 0 And e.Control Then
                    e.SuppressKeyPress = True
                    searchBox_KeyUp(MainGrid, e)
                    blockEvents = False
                    Exit Sub
                End If


                ' Ctrl+Down and Ctrl+Alt+Down are caught earlier, so only Alt+Down reaches this
                ' branch.
                If aKeyCode = Keys.Down And (e.Control Or e.Alt) Then
                    If fnPtr(fnNb, 3) = 5 Then

                        ' The timer is stopped before the edit loads; enterCellEdit starts it
                        ' again when autoMode is 0.
                        Timer1.Stop() : timerIsStarted = False

                        e.SuppressKeyPress = True
                        blockEvents = False
                        enterCellEdit()
                        blockEvents = False
                        Exit Sub
                    End If
                End If

                ' Ctrl+Up is caught at the search step above, so only Alt+Up arrives here. It
                ' moves up one line before opening the edit.
                If aKeyCode = Keys.Up And (e.Control Or e.Alt) Then
                    If fnPtr(fnNb, 3) = 5 Then

                        e.SuppressKeyPress = True
                        blockEvents = False

                        Timer1.Stop() : timerIsStarted = False

                        ' reset indicators
                        scrollSmallUp()
                        ' Each of the 20 MTstatus slots holding 4 is set back to 2; other values
                        ' are left as they are.
                        For iNb As Integer = 0 To 19
                            If MTstatus(iNb) = 4 Then MTstatus(iNb) = 2
                        Next iNb

                        enterCellEdit()
                        blockEvents = False
                        Exit Sub

                    End If
                End If

                If aKeyCode = Keys.T And e.Control And Not e.Alt Then
                    If fnPtr(fnNb, 3) = 5 Then
                        ' New String(5) {} makes six empty fields, indices 0 to 5, for the dialog
                        ' to fill.
                        tuFields = New String(5) {}
                        showFilterTest("newEntry")
                        If busformReturn <> 2 Then
                            ' A term is added only if field 0 has at least two characters and
                            ' field 1 is not empty.
                            If Len(tuFields(0)) > 1 And Len(tuFields(1)) > 0 Then _
                            addTermsToGlossary()
                        End If
                    End If
                End If

                If aKeyCode = Keys.Q And e.Control And e.Alt Then

                    ' Any earlier QA window is closed and disposed before a new run fills
                    ' QAreturns.
                    If QAform.IsHandleCreated Then
                        QAform.Close()
                        QAform.Dispose()
                    End If

                    qaID = 0
                    ' The results array has 5001 slots, indices 0 to 5000, and qaID counts from 0.
                    QAreturns = New String(5000) {}
                    autoMode = 6
                    loopAllSegments() ' returns also "uknown tag", etc
                    ' A qaID above 0 after the loop means problems were recorded, so the QA form
                    ' is refreshed; otherwise a no-errors message is shown.
                    If qaID > 0 Then
                        autoMode = 6
                        catTool.QAformRefresh()
                        autoMode = 0
                    Else
                        WfMessageBox("There were no QA errors.", MsgBoxStyle.OkOnly, "PlusTools")
                    End If

                    Exit Sub
                End If

                If aKeyCode = Keys.S And e.Control Then
                    ' Save as translated file
                    If catBlockIsDirty > 0 Then saveBlockIfneeded(True)
                    justPreview = (busformReturn <> -3)
                    HideModeless()
                    updateZipped(dataBlock)
                    statusPrefix = "The document has been saved as translated file. Click here to open it in Ms-Word."
                    updateStatusBar()
                    ' Four 100 ms steps: yellow at 0 and 2, normal at 1 and 3. The label flashes
                    ' twice and ends on the tab color.
                    For i As Integer = 0 To 3
                        ' Flash status background
                        If i = 0 Or i = 2 Then
                            ToolStripStatusLabel1.BackColor = Color.Yellow
                        Else
                            ToolStripStatusLabel1.BackColor = selectedTabBackColor
                        End If
                        waitMilliSeconds(100, False)
                    Next
                    ' justPreview is only set for the duration of the save.
                    justPreview = False
                End If

                If aKeyCode = Keys.F5 And e.Control Then
                    ' pre-translate
                    HideModeless()
                    showBusForm("getFuzzyThreshold")
                    ' A threshold outside 50 to 100 is reset to 100: 30 becomes 100, while 75 is
                    ' kept.
                    If busformReturn <> 2 Then
                        autoMode = 2
                        If mtThreshold < 50 Or mtThreshold > 100 Then mtThreshold = 100
                        loopAllSegments()
                        autoMode = 0
                    End If

                End If

                ' Every key in mode 5 stops here, so the shortcuts below only work in other modes.
                Exit Sub
            End If

            If fnPtr(fnNb, 5) = 0 Then
                If aKeyCode = Keys.I And e.Control Then
                    ' As with Insert above, Cancel or empty input adds no line, but the key is
                    ' still consumed.
                    sString = InputBox("Source content" & vbNewLine & "Other fields will be editable after entry creation", "New entry")
                    If Len(sString) > 0 Then
                        insertNewLine(sString)

                    End If
                    e.SuppressKeyPress = True
                    Exit Sub
                End If

                If aKeyCode = Keys.D And e.Control Then

                    deleteLine()
                    e.SuppressKeyPress = True
                    Exit Sub
                End If
            End If

            ' Edit Fullsize
            If aKeyCode = Keys.Enter And e.Control Then
                ' Full-size editing is only offered for files whose name has no "://". In mode 5
                ' the key is still consumed without opening an editor.
                If InStr(fileName(fnNb, 0), "://") = 0 Then
                    If fnPtr(fnNb, 3) <> 5 Then editCellFreehand()
                    e.SuppressKeyPress = True
                    blockEvents = False
                    isGridKeyDown = True   ' Mono's grid then takes Ctrl+Enter as Ctrl+Down: its move is put back
                End If
            End If

            If aKeyCode = Keys.L And e.Control Then
                ' filter
                HideModeless()
                ' Only one filter may be active; state 1 refuses a new one.
                If FilterIsApplied(fnNb) = 1 Then
                    WfMessageBox("A filter is aready applied. Cancel it before applying a new one.", MsgBoxStyle.OkOnly, "PlusTools")
                    blockEvents = False
                    Exit Sub

                End If

                showBusForm("filter")
                e.SuppressKeyPress = True
                ' Results 1 and 6 accept the dialog, and its tab picks the filter. Any other
                ' result gives -1, which matches no case below.
                If busformReturn = 1 Or busformReturn = 6 Then filterTab = busFormDialogTab Else filterTab = -1
                Select Case filterTab
                    ' Each tab sets a filter type (adjacent 1, concordance 2, highlight 7, replace
                    ' 3) with theJob = 6. The first two also need non-empty criteria.
                    Case 0 ' Adjacent Filter

                        explainFilter()
                        If Len(findFilter(fnNb, 0)) > 0 And Len(filterOperande(fnNb)) > 0 Then
                            theJob = 6
                            typeOfFilter(fnNb) = 1
                            applyFilterOnFile()
                        End If

                    Case 1 ' concordance

                        checkFilterConcordance()
                        If Len(findConc(fnNb)) > 0 Then
                            theJob = 6
                            typeOfFilter(fnNb) = 2
                            applyFilterOnFile()
                        End If

                    Case 2 ' highlight

                        theJob = 6
                        typeOfFilter(fnNb) = 7
                        applyFilterOnFile()

                    Case 3 ' replace

                        theJob = 6
                        typeOfFilter(fnNb) = 3
                        applyFilterOnFile()

                End Select
                blockEvents = False
                Exit Sub
            End If

            ' These Ctrl shortcuts act only while filter state 1 is applied. A, B and R rewrite
            ' the marker characters, then rebuild strBuildFilter from singleBlockPtr so it stays
            ' in step.
            If FilterIsApplied(fnNb) = 1 And e.Control Then

                If aKeyCode = Keys.A Then
                    ' hide
                    dataBlock = dataBlock.Replace(ChrW(3) & ChrW(5), ChrW(3) & ChrW(4))
                    singleBlock = dataBlock
                    singleBlockPtr = singleBlockPtr.Replace(ChrW(5), ChrW(4))
                    strBuildFilter = New StringBuilder(singleBlockPtr)
                    displayEditorPage(True, False)
                    e.SuppressKeyPress = True
                    blockEvents = False
                    Exit Sub

                End If
                If aKeyCode = Keys.B Then
                    ' show
                    dataBlock = dataBlock.Replace(ChrW(3) & ChrW(4), ChrW(3) & ChrW(5))
                    singleBlock = dataBlock
                    singleBlockPtr = singleBlockPtr.Replace(ChrW(4), ChrW(5))
                    strBuildFilter = New StringBuilder(singleBlockPtr)
                    displayEditorPage(True, False)
                    e.SuppressKeyPress = True
                    blockEvents = False
                    Exit Sub
                End If

                If aKeyCode = Keys.R Then
                    ' invert
                    singleBlock = dataBlock
                    ' Swaps ChrW(4) and ChrW(5) through ChrW(6) as a temporary, e.g. 4,5 becomes
                    ' 6,5, then 6,4, then 5,4. Any ChrW(6) already present would end up as
                    ' ChrW(5).
                    singleBlockPtr = singleBlockPtr.Replace(ChrW(4), ChrW(6))
                    singleBlockPtr = singleBlockPtr.Replace(ChrW(5), ChrW(4))
                    singleBlockPtr = singleBlockPtr.Replace(ChrW(6), ChrW(5))

                    ' Unlike hide and show, the invert swaps every marker in the whole block, not
                    ' only those following ChrW(3).
                    singleBlock = singleBlock.Replace(ChrW(4), ChrW(6))
                    singleBlock = singleBlock.Replace(ChrW(5), ChrW(4))
                    singleBlock = singleBlock.Replace(ChrW(6), ChrW(5))
                    strBuildFilter = New StringBuilder(singleBlockPtr)
                    dataBlock = singleBlock
                    displayEditorPage(True, False)
                    e.SuppressKeyPress = True
                    blockEvents = False
                    Exit Sub
                End If

                If aKeyCode = Keys.C Then
                    ' clipboard
                    If FilterIsApplied(fnNb) = 1 Then
                        ' This repeats the outer filter check; theJob = 5 makes the whole-file
                        ' pass copy to the clipboard.
                        theJob = 5
                        processEntireFile("Copying to clipboard")
                        e.SuppressKeyPress = True
                        blockEvents = False
                        Exit Sub
                    End If
                End If

                If aKeyCode = Keys.Delete Then
                    ' delete
                    If FilterIsApplied(fnNb) = 1 Then
                        HideModeless()
                        ' Lines are deleted only when the confirmation returns 1; Cancel still
                        ' consumes the key.
                        If WfMessageBox("Delete all selected (""blue"") lines?", MsgBoxStyle.OkCancel, "PlusTools") = 1 Then
                            theJob = 4
                            processEntireFile("Deleting lines")

                            ' After deletion every cached block and builder is emptied and the
                            ' file is read again from offset 0. Pointers are then reset so the
                            ' page redraws from the start.
                            resetsingleBlock()
                            singleBlock = ""
                            singleBlockPtr = ""
                            strBuildFilter = New StringBuilder("")
                            dataBlock = ""
                            Dim longZero As Long = 0
                            readBinaryText(longZero, True)
                            isFilteredFile(True)
                            Button1.Visible = False
                            flObject(fnNb).bBlockPointer = 0
                            fnPtr(fnNb, 2) = 1
                            fnPtr(fnNb, 9) = 1
                            displayEditorPage(True, False)
                        End If
                        e.SuppressKeyPress = True
                        blockEvents = False
                        Exit Sub
                    End If
                End If
            End If

            If aKeyCode = Keys.V And e.Control Then
                ' After pasting, an existing filter type is applied again; with no filter type the
                ' button is hidden.
                If WfMessageBox("Paste all lines from the clipboard?", MsgBoxStyle.OkCancel, "PlusTools") = 1 Then
                    appendTM(True)
                    ' reset current entry
                    isFilteredFile(True)
                    If typeOfFilter(fnNb) <> 0 Then
                        applyFilterOnFile()
                    Else
                        Button1.Visible = False
                    End If

                End If
                e.SuppressKeyPress = True
                blockEvents = False
            End If

            ' Ctrl-T TBX/XLS/TXT convert

            If aKeyCode = Keys.T AndAlso e.Control Then
                e.SuppressKeyPress = True
                blockEvents = False

                ' If we are on a server, upload it
                If InStr(fileName(fnNb, 0), "://") > 0 Then
                    ' Files whose name has "://" are uploaded through the server dialog instead of
                    ' converted.
                    showBusForm("wfserver")
                    Exit Sub
                End If

                sString = "1"

                ' Only mode 2 asks for languages. Each prompt defaults to the file's own code, or
                ' the user's code when that is empty.
                If fnPtr(fnNb, 3) = 2 Then

                    userData = flObject(fnNb).bSourceLang
                    If userData.Length < 1 Then userData = userSourceLang
                    flObject(fnNb).bSourceLang = InputBox("Source language", "Exporting to TBX", userData)
                    ' A code must be 2 to 6 characters: "en" passes, while "e" or "english" sets
                    ' sString to "0" and skips the conversion. Cancel gives an empty string and
                    ' also skips it.
                    If flObject(fnNb).bSourceLang.Length < 2 Or flObject(fnNb).bSourceLang.Length > 6 Then sString = "0"

                    userData = flObject(fnNb).bTargetLang
                    If userData.Length < 1 Then userData = userTargetLang
                    flObject(fnNb).bTargetLang = InputBox("Target language", "Exporting to TBX", userData)
                    If flObject(fnNb).bTargetLang.Length < 2 Or flObject(fnNb).bTargetLang.Length > 6 Then sString = "0"

                End If

                If sString = "1" Then
                    ' theJob = 9 converts the whole file, and the result is then opened.
                    theJob = 9
                    processEntireFile("Converting to TXT")
                    OpenAnyFile()
                End If

            End If


        End If

    End Sub

    ''' <summary>
    ''' Selects the first grid row whose source cell starts with strT. The match ignores case, and
    ''' InStr must return 1, not just any position. Without a match the row pointer is left
    ''' unchanged.
    ''' </summary>
    Sub findSelectTextInScreen(ByVal strT As String)
        For theCell As Integer = 0 To MainGrid.Rows.Count - 1
            If InStr(1, MainGrid.Rows(theCell).Cells(gridSourceIdx).Value.ToString, strT, CompareMethod.Text) = 1 Then
                fnPtr(fnNb, 0) = theCell
                selectCell()
                Exit For
            End If
        Next
    End Sub

    Sub catShowHideUI()
        ' Nothing is changed while an automatic run is active.
        If autoMode <> 0 Then Exit Sub
        ' hide progress bar if not needed
        Dim showSearchTools As Boolean = (Not WebBrowserTarget.Visible And Not gridEditBox.Visible Or fnPtr(fnNb, 3) = 8)
        TrackBar1.Visible = False

        If WebBrowserTarget.Visible Then
            ' The progress bar follows catProgress only while the target browser is shown;
            ' otherwise it is hidden.
            ProgressBar1.Visible = catProgress
            LabelProgress.Visible = catProgress
        Else
            ProgressBar1.Visible = False
            LabelProgress.Visible = False
        End If

        ' searchTools
        searchBox.Visible = showSearchTools
        iconBrowse.Visible = showSearchTools
        iconHamburger.Visible = showSearchTools
        addressBox.Enabled = showSearchTools

        ' The bar stays hidden until the trimmed search text has two characters, e.g. "a" keeps it
        ' closed while the box itself stays visible.
        If Len(Trim(searchBox.Text)) < 2 Then showSearchTools = False

        showSearchBar(showSearchTools)

    End Sub

    ''' <summary>
    ''' Fills the target at most once, until catWasPrefilled is reset, and only when catPrefill is
    ''' on. targetToFill is passed by value, so the result reaches the web target and not the
    ''' caller's variable.
    ''' </summary>
    Sub preFillTarget(targetToFill As String)
        If catWasPrefilled Then Exit Sub

        If Not catPrefill Then Exit Sub
        ' pre-fill target

        Dim score As Integer = safeIntVal(Mid(tmTUs(0), 4, 3))
        ' Scores 99 and 100 take the TM text. Lower scores use the first MT result unless it still
        ' reads as waiting. A 99+ hit that yields an empty segment does not fall back to MT.
        If score > 98 Then targetToFill = makeTargetSegment(tmTUs(0))
        If score < 99 Then
            If firstMTindex > -1 Then
                If InStr(mtTUs(firstMTindex), "Waiting for server…") = 0 Then targetToFill = makeTargetSegment(mtTUs(firstMTindex))
            End If
        End If

        If targetToFill.Length > 0 Then
            webTargetSegmentHTML = tagXLIFFSegment_To_HTML(targetToFill, 100, editorHTMLforecolor, webTargetBackHTMLcolor, False)
            catTool.writeIntoWebTarget(webTargetSegmentHTML)
            catWasPrefilled = True
        End If

    End Sub

    ''' <summary>
    ''' Returns the target text of a TM or MT hit in XLIFF tag form, or an empty string when there
    ''' is none. It writes the field array into the shared zh, so each call replaces the previous
    ''' contents.
    ''' </summary>
    Function makeTargetSegment(theSeg As String) As String

        Dim i As Integer = InStr(theSeg, ChrW(3)) ' non optimal
        ' Text after the first ChrW(3) is split on tabs unless the hit starts with "TM ". TM hits
        ' and any text without ChrW(3) go to catTool for their target.
        If i > 0 And Mid(theSeg, 1, 3) <> "TM " Then
            zh = Split(Mid(theSeg, i + 1), vbTab)
        Else
            ' tmTUs(0) is tab delimited but not mtTUs
            zh = New String(7) {}
            zh(6) = catTool.getTargetFromMtedTU(theSeg)
        End If

        ' Fewer than seven fields, or a target shorter than two characters, gives an empty result.
        If zh.Length < 7 Then Return ""
        If zh(6) Is Nothing Then zh(6) = ""
        If zh(6).Length < 2 Then Return ""

        ' A TM's text is plain, as convertXLIFFtagsToWFC writes it: its "&", "<" and ">" go back escaped.
        If Mid(theSeg, 1, 3) = "TM " Then zh(6) = System.Text.RegularExpressions.Regex.Replace(zh(6), "&(?!t[A-Z];)", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
        Return catTool.convertWFCtagsToXLIFF(zh(6))

    End Function

    ''' <summary>
    ''' Opens the current cell for editing: the segment editor in mode 5, or the floating edit box
    ''' sized to the cell otherwise.
    ''' </summary>
    Sub enterCellEdit()
        If vbBusy And blockEvents And isPcom Then Exit Sub
        Dim sString As String = ""
        ' Edit cell

        Dim this_sIdx As Integer
        Dim that_sIdx As Integer

        If TrackBar1.Visible Then TrackBar1.Visible = False

        If autoMode <> 0 Then
            ' In QA mode (autoMode 6) no editor is opened.
            If autoMode = 6 Then Exit Sub
        End If

        ' close the bottom frame if not the same tu
        If Not goGetOneTU() Then Exit Sub

        If gridEditBox.Visible Then
            ' keep paragraph TU while filter is not validated
            If StrComp(thisRawCellText, thisCellText, CompareMethod.Text) <> 0 Then
                showHelp(19, "", "Another cell is opened for editing. Finalize it before opening another cell.", MsgBoxStyle.OkOnly, "")
                Exit Sub
            End If

            gridEditBox.Visible = False
        End If

        setScrollersVisible(False)

        ' The progress bar is only refreshed during automatic runs, and only when catProgress is
        ' set and the bar is hidden.
        If autoMode <> 0 Then
            If catProgress Then
                If Not ProgressBar1.Visible Then refreshTranslationProgress()
            End If
        End If

        suspendDisplay = True
        modelessFormRunning = 1

        ' A segment is edited trimmed; a cell is written into its entry as the file has it, with the empty fields at its end.
        If fnPtr(fnNb, 3) = 5 Then trimWhiteSpaces(thisEntry, "")
        ' The entry and its line pointers are saved before editing, so later code can compare with
        ' or restore them.
        thisEntryBeforeEdit = thisEntry
        fnPtr(fnNb, 9) = linePtr(fnPtr(fnNb, 0), 1)
        thisPointerBeforeEdit = linePtr(fnPtr(fnNb, 0), 0)
        thisRawEntry = thisEntry

        If fnPtr(fnNb, 3) = 5 Then

            ' The column pointer is set to the source field, because the edited XLIFF row can have
            ' been scrolled sideways.
            fnPtr(fnNb, 1) = tuSourceIdx ' a XLIFF file can be scrollled H when edited

            Timer1.Stop() : timerIsStarted = False

            centerLine()
            suspendDisplay = True
            this_sIdx = InStr(thisEntry, " id=")
            that_sIdx = InStr(thisEntry, " id =")
            ' Takes whichever of " id=" and " id =" comes first, or the one that exists. For
            ' example, positions 20 and 5 give 5.
            If that_sIdx > 0 And that_sIdx < this_sIdx Or this_sIdx = 0 Then this_sIdx = that_sIdx
            If this_sIdx > 0 Then
                ' Keeps the entry's first this_sIdx + 10 characters (22 when the id is at 12), cut
                ' at the first ">" if there is one.
                thisEntryXlfIdx = Mid(thisEntry, 1, this_sIdx + 10)
                If InStr(thisEntryXlfIdx, ">") > 0 Then
                    truncateStr(thisEntryXlfIdx, ">", CompareMethod.Binary, 0)
                End If
            Else
                thisEntryXlfIdx = ":,?<>" ' invalid val
            End If

            docSourceXLIFF = ""
            repaintProgressBar1 = True
            tButton14.Text = "All"
            catTool.CATLoad()

            catShowHideUI()

            setActiveControl()
            selectCell()
            blockEvents = False
            suspendDisplay = True
            isGridKeyDown = False
            vbBusy = False ' even if we display waiting indicator, the Form_resize may kick in after vbBusy=true

            ' Undo priming, prefill, the user notice and the timer only happen in interactive
            ' editing, not during automatic runs.
            If autoMode = 0 Then
                If Not isMacMode Then myInvokeScript("primeUndo", WebBrowserTarget, True, "")
                ' The target is only prefilled when the browser target is still empty.
                If Len(targetAsSeenInBrowser) < 1 Then preFillTarget(targetAsSeenInBrowser)

                skipNextTick = True
                If Not userInformed Then informUser()

                If isFirstSegment > 0 Then
                    isFirstSegment = 0
                    tButton1.BackColor = tButton2.BackColor
                End If

                needsFocusToTarget = True

                Timer1.Start() : timerIsStarted = True

            End If


        Else
            blockEvents = True
            ' The cell's text is the field at the current column pointer, and the raw copy keeps
            ' it for the comparison above.
            thisRawCellText = tuFields(fnPtr(fnNb, 1))
            thisCellText = thisRawCellText

            ' multiline encoding
            editHadUnicodeArrows = False
            ' A True result means line breaks were encoded. The help then names either the entity
            ' form (when the text already had the arrow characters) or the arrows.
            If encodeUnprintables(thisCellText) Then
                If editHadUnicodeArrows Then
                    sString = "entities:§&&t#CR;§&&t#13;§&&t#10;§&&t#11;"
                    userEducation(1) = 0
                Else
                    sString = "characters:§🡇§🡄§⮨"
                End If
                ' Each "§" becomes four spaces, so the listed markers are spaced apart in the help
                ' text.
                sString = "The following " & sString.Replace("§", "    ") & "~~encode and preserve carriage returns, and/or line feeds."
                If editHadUnicodeArrows Then
                    sString += "~~Warning! The text already contains 🡇 🡄 ⮨, but those are part of the text."
                Else
                    sString += " Do not delete them, unless necessary.~~Copy-paste them if you need to move them."
                End If
                showHelp(1, "Editing a cell", sString, MsgBoxStyle.OkOnly, "")
            End If
            trimWhiteSpaces(thisRawCellText, "")

            gridEditBox.Multiline = True
            Dim sz1 As Size
            ' Wide columns are measured at their width minus 4. Under 200 pixels the width is 250;
            ' otherwise it is 1.2 times the width, so 220 gives 264.
            If MainGrid.Columns(fnPtr(fnNb, 1)).Width > 250 Then
                sz1 = getTestSize(thisCellText, gridLabelTestSize, MainGrid.Columns(fnPtr(fnNb, 1)).Width - 4, 600)
            Else
                this_sIdx = MainGrid.Columns(fnPtr(fnNb, 1)).Width
                If this_sIdx < 200 Then this_sIdx = 250 Else this_sIdx = CInt(this_sIdx * 1.2)
                sz1 = getTestSize(thisCellText, gridLabelTestSize, this_sIdx, 600)
            End If

            gridEditBox.Font = New Font(gridFontName, CSng(gridFontSize + 0.2), FontStyle.Regular)
            ' The edit box is never shorter than one grid row.
            If sz1.Height < gridRowHeight Then sz1.Height = gridRowHeight
            positionObject(gridEditBox, sz1.Width, sz1.Height)

            gridEditBox.Text = thisCellText
            modelessFormRunning = 1
            suspendDisplay = True
            gridEditBox.Visible = True
            catShowHideUI()
            gridEditBox.BringToFront()
            ' Focus moves to the edit box last, after it is shown and brought to the front.
            Me.ActiveControl = gridEditBox

        End If

    End Sub

End Class
