Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ' ======================================================================================
    ' The form's events that the other files start or announce: start and close, dropped
    ' files, Timer1, the address bar, the cell editor, the translation toolbar, the status
    ' labels and the suggestion popup (DataGridView1).
    ' ======================================================================================

    Private Sub Solnorix_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' Load only reads the settings: this draws the tabs the ini names, or the welcome panel.
        OpenAnyFile()
    End Sub

    Private Sub Solnorix_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        closeAll()
    End Sub

    Private Sub Solnorix_EnabledChanged(sender As Object, e As EventArgs) Handles Me.EnabledChanged
        ' Mono enables the form again when a modal dialog or message box closes, and without a
        ' window manager gives the focus to no control: once the dialog is gone, it goes back to
        ' the form's active control, as on Windows. Mono leaves a control that was hidden (the
        ' menu, after its command) as the active one; the program's own choice is taken then.
        If Enabled Then BeginInvoke(Sub()
                                        If Not Enabled Or ActiveControl Is Nothing Then Exit Sub
                                        If ActiveControl.Visible Then ActiveControl.Focus() Else setActiveControl()
                                    End Sub)
    End Sub

    Private Sub Control_DragDrop(sender As Object, e As DragEventArgs) Handles Me.DragDrop, MainGrid.DragDrop, catLabelTestSize.DragDrop, ToolStripStatusLabel1.DragDrop, ToolStripStatusLabel2.DragDrop
        If Not e.Data.GetDataPresent(DataFormats.FileDrop) Then Exit Sub
        zh = CType(e.Data.GetData(DataFormats.FileDrop), String())
        processDragDrop()
    End Sub

    ''' <summary>
    ''' The deferred jobs: clipboard translation (-43), the open segment (focus, caret, MT replies),
    ''' MT replies left after a segment closed (-37), the progress bar and the XLIFF auto-save.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Static isTicking As Boolean, lastTextLeftOfCaret As String = ""
        ' waitMilliSeconds raises vbBusy or isDoingEvents while it lets events run.
        If isTicking Or vbBusy Or isDoingEvents Or busFormShown Then Exit Sub
        isTicking = True
        Try
            Dim clipDialog As Boolean = filterDialog = "clipTranslate" AndAlso filterTest.IsHandleCreated
            If modelessFormRunning = -43 Or clipDialog Then pollClipboard()
            ' MT replies are read at most every 250 ms, the pace of waitForMT.
            Dim mtTime As Boolean = (Now - lastTick).TotalMilliseconds >= 250
            If mtTime Then lastTick = Now
            If WebBrowserTarget.Visible And autoMode = 0 Then
                If skipNextTick Then
                    skipNextTick = False          ' the segment's page settles during the first tick
                ElseIf needsFocusToTarget Then
                    needsFocusToTarget = False
                    setActiveControl()
                Else
                    ' The suggestions follow the caret once the text left of it changed (the caret back
                    ' at the start shows them again); a pick or Escape that closed them stays.
                    getTextLeftOfCaret()
                    If textLeftOfCaret <> lastTextLeftOfCaret Then lastTextLeftOfCaret = textLeftOfCaret : processAutoComplete()
                End If
                If mtTime Then pollMT(False)
            ElseIf timerFunctionNumber = -37 And mtTime Then
                pollMT(True)
            End If
            If repaintProgressBar1 And ProgressBar1.Visible Then
                repaintProgressBar1 = False
                getDocumentProgress()
            End If
            If fnPtr(fnNb, 3) = 5 And catBlockIsDirty > 0 And catLastSave <> Now.Minute Then
                catLastSave = Now.Minute
                saveBlockIfneeded(True)
            End If
            ' Nothing left to watch: the timer waits for the next Start.
            If Not (fnPtr(fnNb, 3) = 5 Or modelessFormRunning = -43 Or clipDialog Or timerFunctionNumber <> 0) Then
                Timer1.Stop() : timerIsStarted = False
            End If
        Catch ex As Exception
            Timer1.Stop() : timerIsStarted = False
            Throw
        Finally
            isTicking = False
        End Try
    End Sub

    ''' <summary>
    ''' Text copied in another application appears in the clipboard dialog; in automatic mode it is
    ''' translated and put back in the clipboard with a beep. Suspended, only a copied "start" is
    ''' taken, which resumes the mode.
    ''' </summary>
    Private Sub pollClipboard()
        Dim clip As String = ""
        Try
            If My.Computer.Clipboard.ContainsText Then clip = My.Computer.Clipboard.GetText
        Catch ex As Exception
            Exit Sub        ' another application holds the clipboard: next tick
        End Try
        If clip.Length < 1 Or clip = lastClip Then Exit Sub
        lastClip = clip
        If modelessFormRunning <> -43 And Not (InStr(1, clip, "start", vbTextCompare) = 1 And Len(clip) < 7) Then Exit Sub
        blockEvents = False
        filterTest.TextBox1.Text = clip
        If Not clipBoardMode Then Exit Sub
        filterTest.translateTextbox()
        ' translateBlob stops the timer and clears the mode, as after the Translate button.
        modelessFormRunning = -43
        Timer1.Start() : timerIsStarted = True
        If filterTest.TextBox2.Text.Length > 0 Then
            lastClip = filterTest.TextBox2.Text
            My.Computer.Clipboard.SetText(lastClip)
            Beep()
        End If
    End Sub

    ''' <summary>
    ''' Reads the MT channels still waiting for their reply (MTstatus 2): into the suggestion popup
    ''' while the segment is open, or dropped once it closed (-37, ended when none waits).
    ''' </summary>
    Private Sub pollMT(dropReply As Boolean)
        Dim savedChannel As Integer = mtChannel, savedMode As Integer = autoMode
        Dim savedBusy As Boolean = vbBusy, savedBlock As Boolean = blockEvents, waiting As Boolean = False
        For ch As Integer = 0 To 19
            ' Answering No to "takes a long time" sets MTfetches to 99, above the 90 limit.
            If MTstatus(ch) = 2 And MTfetches(ch) <= 90 Then
                mtChannel = ch
                If dropReply Then autoMode = -2
                getMTafterSend(False)
                ' The drop mode (-2) is undone here; doMachineTranslate restores its own flags.
                autoMode = savedMode : vbBusy = savedBusy : blockEvents = savedBlock
                If MTstatus(ch) = 2 And MTfetches(ch) <= 90 Then waiting = True
            End If
        Next
        mtChannel = savedChannel
        If dropReply And Not waiting Then timerFunctionNumber = 0
    End Sub

    ''' <summary>
    ''' Enter in the address bar: a remote address or a local file path typed there opens in a tab
    ''' (a new one unless the current tab is empty); otherwise the current file is re-opened, which
    ''' resets its languages and settings ("press Enter to retry").
    ''' </summary>
    Private Sub addressBox_KeyDown(sender As Object, e As KeyEventArgs) Handles addressBox.KeyDown
        If e.KeyCode <> Keys.Enter Then Exit Sub
        e.SuppressKeyPress = True
        If finalizeCell(True) Then Exit Sub
        Dim s As String = addressBox.Text.Trim
        ' The bar shows the languages after the address, and the password as asterisks.
        If InStr(s, "://") > 0 Then s = Split(s, " ")(0)
        If InStr(s, "://") > 0 And InStr(s, "*****") = 0 And s <> fileName(fnNb, 0) Then
            If nbrTabs > 4 Then
                WfMessageBox("All 5 tabs are used.~~Please close one tab to make space for the new file.", MsgBoxStyle.OkOnly, "PlusTools")
                Exit Sub
            End If
            closeBinaryFile()
            HideModeless()
            If fileName(0, 0).Length < 4 Then nbrTabs = 0
            If nbrTabs = 0 Then
                fnNb = 0 : nbrTabs = 1
            ElseIf fileName(fnNb, 0).Length > 0 Then
                fnNb = nbrTabs : nbrTabs += 1
            End If
            fileName(fnNb, 0) = s
            reallyOpenFile()
        ElseIf IO.File.Exists(s) And StrComp(s, fileName(fnNb, 0), CompareMethod.Text) <> 0 Then
            zh = New String() {s}
            processDragDrop()
        ElseIf fileName(fnNb, 0).Length > 0 Then
            reallyOpenFile()
        End If
    End Sub

    ''' <summary>
    ''' The cell editor opened by enterCellEdit: Enter stores the edited field through
    ''' afterEditEntry, Escape drops the edit.
    ''' </summary>
    Private Sub gridEditBox_KeyDown(sender As Object, e As KeyEventArgs) Handles gridEditBox.KeyDown
        If e.KeyCode <> Keys.Enter And e.KeyCode <> Keys.Escape Then Exit Sub
        e.SuppressKeyPress = True
        gridEditBox.Visible = False
        modelessFormRunning = 0
        blockEvents = False
        suspendDisplay = False
        If e.KeyCode = Keys.Enter Then
            tuFields(fnPtr(fnNb, 1)) = decodeUnprintables(gridEditBox.Text)
            thisEntry = insertFieldIntoTU(fnPtr(fnNb, 1))
            afterEditEntry(False)
            displayEditorPage(True, False)
        End If
        catShowHideUI()
        setActiveControl()
    End Sub

    ''' <summary>
    ''' Puts back the line breaks that encodeUnprintables made visible for the cell editor.
    ''' </summary>
    Function decodeUnprintables(ByVal theText As String) As String
        If editHadUnicodeArrows Then
            Return theText.Replace("&t#CR;", vbCrLf).Replace("&t#13;", vbCr).Replace("&t#10;", vbLf).Replace("&t#11;", vbVerticalTab)
        End If
        Return theText.Replace("🡄", vbCr).Replace("🡇", vbLf).Replace("⮨", vbVerticalTab)
    End Function

    ''' <summary>
    ''' The translation toolbar sends the key its tooltip names to the segment's key handler, or to
    ''' the grid while no segment is open; 7 and 8 open the menu and the settings, and the model
    ''' buttons 9 to 13 (14 for all) re-query MT with that model.
    ''' </summary>
    Private Sub tButton_Click(sender As Object, e As EventArgs) Handles tButton1.Click, tButton2.Click, tButton3.Click, tButton4.Click, tButton5.Click, tButton6.Click, tButton7.Click, tButton8.Click, tButton9.Click, tButton10.Click, tButton11.Click, tButton12.Click, tButton13.Click, tButton14.Click
        Dim keyData As Keys
        Dim n As Integer = safeIntVal(Mid(CType(sender, Label).Name, 8))
        Select Case n
            Case 1 : keyData = Keys.Alt Or Keys.Down
            Case 2 : keyData = Keys.Alt Or Keys.S
            Case 3 : keyData = Keys.Alt Or Keys.PageUp
            Case 4 : keyData = Keys.Control Or Keys.Alt Or Keys.X
            Case 5 : keyData = Keys.Alt Or Keys.End
            Case 6 : keyData = Keys.Control Or Keys.Alt Or Keys.C
            Case 7
                showHideHamburgerMenu()
                Exit Sub
            Case 8
                openSettingsDialog()
                Exit Sub
            Case Else
                If n = 14 Then catModels = 6 Else catModels = n - 8
                keyData = Keys.F6
        End Select
        If WebBrowserTarget.Visible Then
            WebBrowserTarget_PreviewKeyDown(WebBrowserTarget, New PreviewKeyDownEventArgs(keyData))
        Else
            DGV_KeyDown(MainGrid, New KeyEventArgs(keyData))
        End If
    End Sub

    ''' <summary>
    ''' The status labels do what their texts say: open the translated DOCX that updateZipped left
    ''' in ToolStripStatusLabel2.Tag, or, on the welcome panel, start the aligner.
    ''' </summary>
    Private Sub ToolStripStatusLabel_Click(sender As Object, e As EventArgs) Handles ToolStripStatusLabel1.Click, ToolStripStatusLabel2.Click
        Dim lb As Label = CType(sender, Label)
        Dim docx As String = ""
        If ToolStripStatusLabel2.Tag IsNot Nothing Then docx = ToolStripStatusLabel2.Tag.ToString
        If InStr(lb.Text, "click here to align") > 0 Then
            busformReturn = 0
            showFilterTest("align")
            If busformReturn = 1 Then runAligner()
        ElseIf (lb Is ToolStripStatusLabel2 Or InStr(lb.Text, "Click here to open it") > 0) And fileExists(docx, False) Then
            Try
                System.Diagnostics.Process.Start("explorer.exe", """" & docx & """")
            Catch ex As Exception
                WfMessageBox(docx & "~~could not be opened.", MsgBoxStyle.OkOnly, "PlusTools")
            End Try
        End If
    End Sub

    Private Sub ProgressBar1_Click(sender As Object, e As EventArgs) Handles ProgressBar1.Click, LabelProgress.Click
        ' "Translation progress. Click for more stats": the menu's Analyze document.
        If fnPtr(fnNb, 3) <> 5 Then Exit Sub
        autoMode = 0
        analyseOneFile(fileName(fnNb, 0))
    End Sub

    Private Sub DataGridView2_CellMouseDown(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DataGridView2.CellMouseDown
        ' The menu's CellClick reads SelectedCells; Mono raises it on mouse down, before selecting.
        If e.RowIndex < 0 Or e.ColumnIndex < 0 Then Exit Sub
        DataGridView2.ClearSelection()
        DataGridView2.Rows(e.RowIndex).Cells(e.ColumnIndex).Selected = True
    End Sub

    ''' <summary>
    ''' The suggestion popup: a click, or Enter when it has the focus, puts the row's text in the
    ''' segment (TM and MT rows keep their description before Chr(3)); Escape closes it.
    ''' </summary>
    Private Sub DataGridView1_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles DataGridView1.CellClick
        pickSuggestion(e.RowIndex)
    End Sub

    Private Sub DataGridView1_KeyDown(sender As Object, e As KeyEventArgs) Handles DataGridView1.KeyDown
        If e.KeyCode = Keys.Enter And DataGridView1.CurrentCell IsNot Nothing Then
            e.SuppressKeyPress = True
            pickSuggestion(DataGridView1.CurrentCell.RowIndex)
        ElseIf e.KeyCode = Keys.Escape Then
            e.SuppressKeyPress = True
            makeGridView1Visible(False)
            setActiveControl()
        End If
    End Sub

    Sub pickSuggestion(ByVal rowIdx As Integer)
        If rowIdx < 0 Or rowIdx >= DataGridView1.Rows.Count Then Exit Sub
        Dim s As String = ""
        If DataGridView1.Rows(rowIdx).Tag IsNot Nothing Then s = DataGridView1.Rows(rowIdx).Tag.ToString
        If InStr(s, Chr(3)) > 0 Then s = Mid(s, InStr(s, Chr(3)) + 1)
        suggestionRowIdx = rowIdx
        ' A TM or MT suggestion now fills the target, as a pre-fill does.
        If acListType = 1 Then catWasPrefilled = True
        catTool.pasteTextAtCursor(s)
        makeGridView1Visible(False)
        setActiveControl()
    End Sub

End Class
