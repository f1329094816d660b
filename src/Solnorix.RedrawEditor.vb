Imports System.Drawing.Text
Imports System.IO
Imports System.IO.Compression
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading
Imports System.ComponentModel
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Runtime.InteropServices.ComTypes
Imports System.ComponentModel.Design
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds the whole editor layout for the tab in fnNb: it sizes the grids, scroll arrows,
    ''' status labels and filter button, then loads the visible page through displayEditorPage. The
    ''' early exit needs vbBusy, blockEvents and isPcom all True. In the lines below, Not binds
    ''' tighter than And, so "Not catMinimalSetup And userUsesMT" means full setup with MT enabled.
    ''' </summary>
    Public Sub redrawEditor()  ' VITAL 
        If vbBusy And blockEvents And isPcom Then
            Return
        End If
        Dim i, j, m, n As Integer, o As String = "", p As Integer, ff As Single, rr As Integer
        ToolStripStatusLabel1.Tag = ""
        ToolStripStatusLabel2.Tag = ""
        mtIsActive = (Not catMinimalSetup And userUsesMT) Or (catMinimalSetup And catMinimalUsesMT)
        ' Scale factor relative to a 10-point UI font, e.g. uiFontSize 12 gives uiRatio 1.2.
        uiRatio = uiFontSize / 10.0F
        If Not catMinimalSetup And userUsesMT Then mtIsActive = nextUsableMT(0)  ' allow reading the MTs
        ' blockEvents is set True again before each group of control changes so property
        ' assignments do not run event handlers mid-layout; the method clears it only at the
        ' font-size block near the end.
        blockEvents = True

        ' Tab indexes outside 0..7 fall back to slot 0 before any fileName or fnPtr access.
        If fnNb < 0 Or fnNb > 7 Then fnNb = 0
        ' Names containing "@" skip the disk check; otherwise a name whose file no longer exists
        ' is replaced by makeFileName("").
        If InStr(1, fileName(fnNb, 0), "@", vbTextCompare) = 0 Then
            If Not fileExists(fileName(fnNb, 0), False) Then fileName(fnNb, 0) = makeFileName("")
        End If

        blockEvents = True
        With DataGridView2
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
            .RowHeadersVisible = False
            .DataSource = Nothing
            .Width = MainGrid.Width
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        End With

        ' rr is the top edge of the grid area, a zoomed 39 px below tabLabel0; the scroll arrows
        ' and the file-properties icon are positioned from it too.
        rr = tabLabel0.Top + tabLabel0.Height + reZoom(39)
        pixelsPerCharInPopup = 0
        charsPerLineInPopup = 0
        myScrollCursor.Width = reZoom(12)

        With MainGrid
            .AllowDrop = True
            .Top = rr
            .Left = 22
            .Width = ClientSize.Width - .Left - myScrollCursor.Width - 4
            .RowHeadersVisible = False
            .DataSource = Nothing
            ' Sample rows of "Ag" (a tall and a descending letter) are put in the grid so
            ' AutoResizeRows produces a real row height for the current font; row 0's height is
            ' read and the rows are cleared again after the With block.
            If .Rows.Count < 1 Then
                ' Split yields five cells, one per expected column.
                .Rows.Add(Split("Ag-Wg-Pg-Wg-Lg", "-"))
                .Rows.Add(Split("Ag-Wg-Pg-Wg-Lg", "-"))
            Else
                For i = 0 To .Columns.Count - 1
                    ' Existing rows are overwritten with "Ag" in every column so no longer text
                    ' inflates the measured row height.
                    .Rows(0).Cells(i).Value = "Ag"  ' make the first row shorter
                Next
            End If
            .RowTemplate.Height = uiFontSize * 3
            .RowsDefaultCellStyle.WrapMode = DataGridViewTriState.False
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
            .AutoResizeRows()
            gridRowHeight = .Rows(0).Height
            ' fnPtr(fnNb, 3) = 5 is the XLIFF mode; there the headers are hidden and a header
            ' height of 0 enters the vertical budget below.
            If fnPtr(fnNb, 3) = 5 Then  ' xliff
                .ColumnHeadersVisible = False
                gridColumnHeaderHeight = 0
            Else
                .ColumnHeadersVisible = True
                gridColumnHeaderHeight = .ColumnHeadersHeight
            End If
            ' Automatic row sizing is switched off after measuring, so later cell contents do not
            ' change row heights.
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            .BackgroundColor = selectedTabBackColor
        End With
        MainGrid.Rows.Clear()
        ' Line height for the label measurement font, taken from the size of "A" on
        ' catLabelTestSize minus a 6 px trim.
        dgvLineHeight = getTestSize("A", catLabelTestSize, 200, 600).Height - 6  ' 6 is the trim above

        With DataGridView3
            .Rows.Clear()
            .Width = MainGrid.Width
            .Rows.Add("Ag")
            .RowTemplate.Height = uiFontSize * 3
        End With

        ' Measurements under 10 px are replaced with zoomed defaults so the line arithmetic below
        ' never divides by a near-zero height.
        If dgvLineHeight < 10 Then dgvLineHeight = reZoom(15)
        If gridRowHeight < 10 Then gridRowHeight = reZoom(28)
        ToolStripStatusLabel1.Height = reZoom(23)
        ' Height left for rows: client height minus grid top, header, status label and a 12 px
        ' margin. Example: 800 - 100 - 25 - 23 - 12 = 640; with 30 px rows CInt(21.33) gives 21
        ' visible lines, then clamped to 6..50.
        j = ClientSize.Height - rr - gridColumnHeaderHeight - ToolStripStatusLabel1.Height - 12
        gridMaxVisibleLines = CInt(j / gridRowHeight)
        If gridMaxVisibleLines > 50 Then gridMaxVisibleLines = 50
        If gridMaxVisibleLines < 6 Then gridMaxVisibleLines = 6
        ' XLIFF always forces single-line mode (fnPtr(fnNb, 4) = 1).
        If fnPtr(fnNb, 3) = 5 Then fnPtr(fnNb, 4) = 1  ' XLIFF forced onto single line

        ' In single-line mode the grid is one row shorter, e.g. 21 lines of 30 px give a height of
        ' 600 instead of 630.
        If fnPtr(fnNb, 4) = 1 Then
            gridMaxHeight = gridRowHeight * (gridMaxVisibleLines - 1)
        Else
            gridMaxHeight = gridRowHeight * gridMaxVisibleLines
        End If
        MainGrid.Height = gridMaxHeight
        blockEvents = True
        ' formHeight is recorded only in the Normal window state, so maximized or minimized sizes
        ' are never stored.
        If WindowState = FormWindowState.Normal Then formHeight = Me.Height

        blockEvents = True ' block refenrences to temporary grid
        addressBox.Visible = True  ' can use addressBox.text
        ' The search box shows only when at least one tab is open; with no tabs both boxes are
        ' also emptied.
        searchBox.Visible = nbrTabs > 0
        If nbrTabs < 1 Then
            addressBox.Text = ""
            searchBox.Text = ""
        End If

        blockEvents = True  ' entry scrollCursor
        j = ClientSize.Width - 16
        ' The scroll track starts just below the up arrow, and the cursor is placed 2 px lower at
        ' the right edge of the client area.
        myScrollTop = rr + myScrollUp.Height
        myScrollHeight = 100
        setCtrl(myScrollCursor, myScrollTop + 2, ClientSize.Width - myScrollCursor.Width - 2,
            -12, -36, "", "", -1)

        myScrollCursor.BackColor = scrollButtonColor
        myScrollUp.ForeColor = scrollButtonColor
        myScrollUp.BackColor = selectedTabBackColor
        myScrollDown.ForeColor = scrollButtonColor
        myScrollDown.BackColor = selectedTabBackColor
        ' Both arrows share the cursor's column so the custom scroll bar lines up vertically.
        myScrollUp.Left = myScrollCursor.Left
        myScrollDown.Left = myScrollCursor.Left
        myScrollUp.Top = rr
        myScrollUp.Visible = True
        myScrollDown.Visible = True
        myScrollUp.Font = New Font(uiFontName, 14)
        myScrollDown.Font = New Font(uiFontName, 14, FontStyle.Regular)
        myScrollCursor.BringToFront()


        j = MainGrid.Top + MainGrid.Height + 1
        j = ClientSize.Height - reZoom(37)
        m = ClientSize.Height - j
        ' Status label 1 runs from the grid's left edge and leaves room on the right for one
        ' seventh of the form width plus a zoomed 106 px.
        n = ClientSize.Width - MainGrid.Left - CInt(Me.Width / 7) - reZoom(106)
        setCtrl(ToolStripStatusLabel1, j, MainGrid.Left, n, m, "", "", -1)
        n = MainGrid.Left + MainGrid.Width - reZoom(84)
        j = ClientSize.Height - reZoom(32)
        ' The "TM" and "Glo" labels sit side by side near the right end of the grid, 4 px apart.
        setCtrl(ToolStripStatusLabel2, j, n, -40, -21, "TM", "", -1)
        setCtrl(ToolStripStatusLabel3, j, ToolStripStatusLabel2.Left + ToolStripStatusLabel2.Width + 4, -40, -21, "Glo", "", -1)
        ToolStripStatusLabel1.BackColor = selectedTabBackColor
        ToolStripStatusLabel1.Padding = New Padding(0, 0, 0, 0)
        ToolStripStatusLabel1.TextAlign = ContentAlignment.MiddleLeft
        ToolStripStatusLabel2.Padding = New Padding(0, 0, 0, 0)
        ToolStripStatusLabel2.TextAlign = ContentAlignment.BottomLeft
        ToolStripStatusLabel3.Padding = New Padding(0, 0, 0, 0)
        ToolStripStatusLabel3.TextAlign = ContentAlignment.BottomLeft

        If fnPtr(fnNb, 3) = 5 Then  ' xliff
            ' A remote TM whose setting still contains the placeholder text "URL:PORT" or
            ' "tmName:passWord" is switched off.
            If catRemoteTMactive Then  ' get remoteTM  URL
                If InStr(catRemoteTM, "URL:PORT") + InStr(catRemoteTM, "tmName:passWord") > 0 Then catRemoteTMactive = False
            End If
            ' In full setup the TM and glossary labels show as 3D boxes in idle colours; minimal
            ' setup hides them.
            If Not catMinimalSetup Then
                ToolStripStatusLabel2.BackColor = ToolStripStatusLabel1.BackColor
                ToolStripStatusLabel3.BackColor = ToolStripStatusLabel1.BackColor
                ToolStripStatusLabel2.BorderStyle = BorderStyle.Fixed3D
                ToolStripStatusLabel2.BackColor = idleTabBackColor
                ToolStripStatusLabel2.ForeColor = UItextColor
                ToolStripStatusLabel2.TextAlign = ContentAlignment.MiddleCenter
                ToolStripStatusLabel3.BorderStyle = BorderStyle.Fixed3D
                ToolStripStatusLabel3.BackColor = idleTabBackColor
                ToolStripStatusLabel3.ForeColor = UItextColor
                ToolStripStatusLabel3.TextAlign = ContentAlignment.MiddleCenter

                ToolTip1.SetToolTip(ToolStripStatusLabel1, "")
                ToolTip1.SetToolTip(ToolStripStatusLabel2, "")
                ToolTip1.SetToolTip(ToolStripStatusLabel3, "")
                ToolStripStatusLabel2.Visible = True
                ToolStripStatusLabel3.Visible = True
            Else
                ToolStripStatusLabel2.Visible = False
                ToolStripStatusLabel3.Visible = False
            End If
        Else  ' not xliff
            ToolStripStatusLabel2.Visible = False
            ToolStripStatusLabel3.Visible = False
        End If
        ' After either branch, labels 2 and 3 take label 1's border style, replacing the Fixed3D
        ' set above.
        ToolStripStatusLabel2.BorderStyle = ToolStripStatusLabel1.BorderStyle
        ToolStripStatusLabel3.BorderStyle = ToolStripStatusLabel1.BorderStyle


        ' p keeps isFilteredFile's result (0 no filter file, 1 filter file present, 2 filter
        ' applied). It is computed only outside XLIFF and when FilterIsApplied is not 2.
        p = 0  ' isFiltered
        If fnPtr(fnNb, 3) <> 5 And FilterIsApplied(fnNb) <> 2 Then  ' if not XLIFF
            ProgressBar1.Visible = False
            LabelProgress.Visible = False
            ' savedEOF must be set before isFilteredFile, which compares the filter file's
            ' FileCharacters value against it.
            savedEOF = flObject(fnNb).bFileLenChars
            p = isFilteredFile(False)
            xCol(0, 0) = 0
            xCol(1, 0) = 0
            xCol(1, 1) = 0
        End If

        ' Columns must exist before equalizeColumns and the page load below use them.
        createColumns()  ' distributes colummns horizontally on MainGrid
        If Len(findFilter(fnNb, 0)) > 0 Then explainFilter()

        blockEvents = True
        MainGrid.Visible = True

        If Len(fileName(fnNb, 0)) > 0 Then
            blockEvents = True
            equalizeColumns(0, tuSourceIdx)

            blockEvents = True
            ' in displayEditorPage, lastchar must be with \n else problems!
            If backFromFilter > 0 Then
                flObject(fnNb).bBlockPointer = backFromFilter
                fnPtr(fnNb, 2) = 1  ' = bClause
                fnPtr(fnNb, 9) = 1  ' = indexSource
                If fnPtr(fnNb, 6) > 0 Then m = 200 Else m = 600  ' compensation for the extra line of muli-line mode.
                If fnPtr(fnNb, 5) > 0 Then m *= 4  ' multiline editor page is larger
                flObject(fnNb).bBlockPointer = entryStartAfter(flObject(fnNb).bBlockPointer - m)  ' an entry's start, not inside the header line

            End If
            ' All six cache slots are emptied so displayEditorPage cannot reuse blocks from a
            ' previous file or view.
            For m = 0 To 5
                dataBlockCache(m) = "" ' vital
            Next
            ' An empty dataBlock makes the page load read from the document. With a filter applied
            ' and more than 10 characters of filtered text, that text becomes dataBlock instead
            ' and reading starts at pointer 0.
            If FilterIsApplied(fnNb) < 1 Then  ' no filter : docs are already open 
                dataBlock = ""
            Else
                ' if filtered, we precede by displaying the filtered text
                If singleBlock.Length > 10 Then
                    dataBlock = singleBlock
                    flObject(fnNb).bBlockPointer = 0
                    fnPtr(fnNb, 2) = 1  ' = bClause
                    fnPtr(fnNb, 9) = 1  ' = indexSource
                Else
                    dataBlock = ""
                End If
            End If
            displayEditorPage(True, False)  ' DOES THE JOB OF READING, PARSING AND LOADING :  now uses _dataBlockPointer

            If backFromFilter > 0 Then
                findTextInPage(backFromFilterText)
                ' Clearing backFromFilter after the search keeps the next redraw from jumping back
                ' to the found text again.
                backFromFilter = 0  ' VITAL!
            End If

        End If

        ' The toggle button shows whenever a filter file exists or a filter is applied. It reads
        ' "Show unfiltered" only when filtered text is loaded and the filter is applied (p = 2),
        ' and "Show filtered" otherwise.
        If p > 0 Or FilterIsApplied(fnNb) <> 0 Then
            If singleBlock.Length > 10 And FilterIsApplied(fnNb) > 0 Then p = 2 Else p = 1
            n = ClientSize.Height - reZoom(34)
            m = ClientSize.Width - reZoom(161)
            If p = 1 Then
                o = "Show filtered"
            Else
                o = "Show unfiltered"
            End If
            setCtrl(Button1, n, m, -140, -29, o, "F8 toggles filtered/unfiltered", -1)
            If Not isMacMode Then
                Button1.BackColor = gridSelectedBackground
                Button1.ForeColor = gridTextColor
            End If
            Button1.Font = New Font(uiFontName, uiFontSize, FontStyle.Regular)
            Button1.BringToFront()

        Else
            Button1.Visible = False
        End If
        If fnPtr(fnNb, 3) = 5 Then setToolStrip(False)
        setGridColor()
        ' The name is normalised through makeFileName. If it ends up shorter than 2 characters, or
        ' the grid has no rows, the welcome panel replaces the editor.
        fileName(fnNb, 0) = makeFileName(fileName(fnNb, 0))

        If Len(fileName(fnNb, 0)) < 2 Or MainGrid.Rows.Count = 0 Then
            emptyWindow(False)
            showFirstHelp(True)
        Else
            ' The file-properties icon sits a quarter of the way down the grid; its font is
            ' uiFontSize × 1.4 clamped to 13..16, e.g. 10 gives 14.
            n = rr + CInt(gridMaxHeight * 0.25)
            If fnPtr(fnNb, 3) <> 5 Then  ' if not XLIFF
                setCtrl(iconFileProperties, n, -8, 26, 26, "📄", "File properties", 0)
                ff = uiFontSize * 1.4
                If ff > 16 Then ff = 16
                If ff < 13 Then ff = 13
                iconFileProperties.BackColor = selectedTabBackColor
                iconFileProperties.Font = New Font(uiFontName, ff, FontStyle.Regular)
                iconFileProperties.Left = -7
            Else
                iconFileProperties.Visible = False
            End If
            emptyWindow(True)
        End If

        setAddressBar(True)
        setActiveControl()
        If fnPtr(fnNb, 3) = 5 Then  ' if XLIFF
            mtChannel = 0
            ' Each of the 20 MT channels (0..19) whose definition contains "[active=yes", or
            ' contains freeMTname ignoring case, reads the same file, derived from the document
            ' name by makeAliFileName, into its own cacheMT slot. mtChannel is left at 20
            ' afterwards.
            Do
                If InStr(mtProperties(mtChannel).mtDef, "[active=yes") > 0 Or InStr(1, mtProperties(mtChannel).mtDef, freeMTname, vbTextCompare) > 0 Then
                    o = makeAliFileName(fileName(fnNb, 0))
                    readFileIntoString(o, cacheMT(mtChannel), "")
                End If
                mtChannel += 1
            Loop Until mtChannel > 19

            ' Glossary and TM indexes are loaded only in XLIFF mode, after the MT caches.
            openGlossaryLoadIndex(-1)
            openTMloadIndex()
            ' catLastSave gets the current minute (0–59) just before Timer1 starts.
            catLastSave = Now.Minute  ' bidouille to start the auto-save
            If catProgress Then  '   OK 
                ' The progress bar is a tenth of the form width but at least 120 px (a 1000 px
                ' form gives 120). It sits left of the TM label, or at the grid's right end in
                ' minimal setup, where those labels are hidden.
                j = Me.Width / 10
                If j < 120 Then j = 120
                If j < 90 Then j = 90
                If catMinimalSetup Then
                    m = MainGrid.Left + MainGrid.Width - j - 4
                Else
                    m = ToolStripStatusLabel2.Left - j - 4  ' VITAL 
                End If
                setCtrl(ProgressBar1, ToolStripStatusLabel2.Top + 1, m, j, ToolStripStatusLabel2.Height - 2, "", "", -1)
                If currentTheme = 2 Then
                    ProgressBar1.BackColor = idleTabBackColor
                    ProgressBar1.ForeColor = gridSelectionBackColor
                End If
                ProgressBar1.Maximum = 100
                getDocumentProgress()  ' far away in the code
                repaintProgressBar1 = True
            End If
            ' Status label 1 is shortened to end 4 px before the progress bar.
            ToolStripStatusLabel1.Width = ProgressBar1.Left - ToolStripStatusLabel1.Left - 4

            Timer1.Start()
            timerIsStarted = True

        Else
            ' Outside XLIFF the progress display is hidden, the bar is parked at the grid's right
            ' edge, and label 1 extends up to label 2.
            If ProgressBar1.Visible Or LabelProgress.Visible Then
                ProgressBar1.Visible = False
                LabelProgress.Visible = False

            End If
            ProgressBar1.Left = MainGrid.Left + MainGrid.Width
            If MainGrid.Visible Then ToolStripStatusLabel1.Width = ToolStripStatusLabel2.Left - ToolStripStatusLabel1.Left - 4
        End If

        addressBox.BackColor = selectedTabBackColor
        searchBox.BackColor = selectedTabBackColor
        iconBrowse.BackColor = selectedTabBackColor
        searchIcon.BackColor = selectedTabBackColor

        ' The hidden font-size TrackBar fills the strip left of the grid. Its Value is set while
        ' events are blocked, and only then is blockEvents cleared, the only place this method
        ' sets it False.
        blockEvents = True  ' from here is fontSize
        j = ClientSize.Height - 67
        n = MainGrid.Left - 1
        setCtrl(TrackBar1, j, 0, n, 60, "", "", -1)
        TrackBar1.Visible = False
        TrackBar1.Value = ptFontSize
        TrackBar1.BackColor = selectedTabBackColor
        TrackBar1.SendToBack()
        blockEvents = False

        setLabelProgress()

        ' punctuationList holds ".?!:" plus userSegmentBreak. Full-width CJK punctuation is added
        ' when SourceLanguageFamily exceeds 2, and softBreak is added when segmentAtSoftBreaks is
        ' on.
        punctuationList = ".?!:" & userSegmentBreak
        If SourceLanguageFamily > 2 Then punctuationList &= "。？！："
        If segmentAtSoftBreaks Then punctuationList &= softBreak

    End Sub

    ''' <summary>
    ''' Only XLIFF mode with catProgress shows the label. It is placed 2 px below the bar's top in a
    ''' font 2 points smaller than the UI font; refreshTranslationProgress later sets its text,
    ''' colours and horizontal position.
    ''' </summary>
    Public Sub setLabelProgress() ' puts or hides text above progressBar
        If fnPtr(fnNb, 3) = 5 And catProgress Then
            LabelProgress.Top = ProgressBar1.Top + 2
            LabelProgress.AutoSize = True
            LabelProgress.TextAlign = ContentAlignment.MiddleRight
            LabelProgress.Font = New Font(uiFontName, uiFontSize - 2, FontStyle.Regular)
            LabelProgress.Height = ProgressBar1.Height
            LabelProgress.Visible = True
            LabelProgress.BringToFront()
        Else
            LabelProgress.Visible = False
        End If
    End Sub
    Public Sub refreshTranslationProgress()  ' OK 
        Dim i As Integer, bg As Color, fg As Color, bg2 As Color, fg2 As Color
        ' If catCntDone exceeds catCntLines by more than 10, the counts are rebuilt; catCntLines
        ' is then raised to catCntDone if still lower, so the percentage cannot exceed 100.
        If catCntLines < catCntDone - 10 Then  ' may happen
            getDocumentProgress()
            If catCntLines < catCntDone Then catCntLines = catCntDone  ' VERY bad hack!!!!!
        End If
        ' The percentage is done over total, rounded, e.g. 45 of 180 gives 25, capped at the bar's
        ' Maximum; zero lines gives 0 and avoids dividing by zero.
        If catCntLines > 0 Then
            i = CInt(catCntDone / catCntLines * 100)
            If i > ProgressBar1.Maximum Then i = ProgressBar1.Maximum
            ProgressBar1.Value = i
        Else
            i = 0
            ProgressBar1.Value = 0
        End If

        LabelProgress.Text = i & "%"
        ' fg2 and bg2 always keep the bar's own colours. In Mac mode, bg and fg are replaced with
        ' white and blue for the label backgrounds.
        bg = ProgressBar1.BackColor
        fg = ProgressBar1.ForeColor
        fg2 = ProgressBar1.ForeColor
        bg2 = ProgressBar1.BackColor

        If isMacMode Then
            bg = Color.White
            fg = Color.FromArgb(33, 149, 255)
        End If

        ' The label's colours match the part of the bar it covers. Below 10 % it is centred over
        ' the empty part and above 90 % over the filled part, e.g. a 120 px bar and a 30 px label
        ' give an offset of 45.
        If i < 10 Or i > 90 Then
            If i < 10 Then
                LabelProgress.BackColor = bg
                LabelProgress.ForeColor = fg2
            Else
                LabelProgress.BackColor = fg
                LabelProgress.ForeColor = bg2
            End If
            i = CInt((ProgressBar1.Width - LabelProgress.Width) / 2)
            LabelProgress.Left = ProgressBar1.Left + i
        Else
            ' From 10 to 49 % the label sits at the right end over the empty part; from 50 to 90 %
            ' it sits 20 px from the left over the filled part.
            If i < 50 Then
                LabelProgress.Left = ProgressBar1.Left + (ProgressBar1.Width - LabelProgress.Width - 10)
                LabelProgress.BackColor = bg
                LabelProgress.ForeColor = fg2
            Else
                LabelProgress.Left = ProgressBar1.Left + 20
                LabelProgress.BackColor = fg
                LabelProgress.ForeColor = bg2
            End If
        End If
    End Sub

    ''' <summary>
    ''' With turnOn False, the measurement label and status labels get back their normal padding,
    ''' sizing, border and font, are hidden, and the form repaints. With turnOn True, the editor is
    ''' hidden and a welcome panel is built from three stacked controls: a title label with icon,
    ''' the text in ToolStripStatusLabel1, and a clickable line in ToolStripStatusLabel2.
    ''' </summary>
    Public Sub showFirstHelp(turnOn As Boolean)
        Dim s As String, sz As Size, k, l, kk As Integer
        If Not turnOn Then
            gridLabelTestSize.Visible = False
            gridLabelTestSize.Padding = New Padding(2)
            gridLabelTestSize.AutoSize = True
            gridLabelTestSize.BorderStyle = BorderStyle.FixedSingle
            gridLabelTestSize.Font = gridFont
            gridLabelTestSize.Image = Nothing

            ToolStripStatusLabel1.Visible = False
            ToolStripStatusLabel1.Padding = New Padding(0, 0, 0, 0)
            ToolStripStatusLabel1.AutoSize = False
            ToolStripStatusLabel2.Visible = False
            ToolStripStatusLabel2.Padding = New Padding(0, 0, 0, 0)
            ToolStripStatusLabel2.AutoSize = False
            Refresh()
            Return
        End If
        MainGrid.Visible = False
        ProgressBar1.Visible = False
        LabelProgress.Visible = False
        ' The 14 controls named tButton1..tButton14 are found by name and hidden.
        For k = 1 To 14    ' for xliff mode only
            Me.Controls("tButton" & k).Visible = False
        Next

        ' The panel is centred by offsetting zoomed 280 and 180 px from the middle, but kept at
        ' least 60 px from the left and at least 20 zoomed px below the address box.
        k = CInt(ClientSize.Width / 2) - reZoom(280)
        l = CInt(ClientSize.Height / 2) - reZoom(180)
        kk = addressBox.Top + addressBox.Height + reZoom(20)
        If l < kk Then l = kk
        If k < 60 Then k = 60
        s = "PlusTools as a translation tool:"
        s &= vbCrLf & vbCrLf & "    Drag-drop / browse to open a DOCX document."
        s &= vbCrLf & vbCrLf & "PlusTools as a localization utility:"
        s &= vbCrLf & vbCrLf & "    Drag-drop / browse to open a TXT/TMX/TBX file,"
        s &= vbCrLf & "    or enter a WFS HTTP connection in the address bar,"
        With catLabelTestSize
            .AutoSize = True
            .Font = catFont
            .Padding = New Padding(2)
            .BorderStyle = BorderStyle.None
            .TextAlign = ContentAlignment.MiddleLeft
            ' The panel width is measured from the longest line with padding spaces, plus 32; the
            ' height is the whole text measured wrapped at that width, plus 8.
            sz.Width = getTestSize("      or enter a WFS HTTP connection in the address bar,    ", catLabelTestSize, -1, 600).Width + 32
            sz.Height = getTestSize(s, catLabelTestSize, sz.Width, 600).Height + 8
        End With
        catLabelTestSize.MaximumSize = New Size(700, 700)
        catLabelTestSize.AutoSize = False
        catLabelTestSize.Padding = New Padding(16, 16, 16, 4)

        setCtrl(catLabelTestSize, l, k, sz.Width, -52, "           Welcome to PlusTools 0.8.5.8", "", -1)

        catLabelTestSize.Font = catFont
        catLabelTestSize.TextAlign = ContentAlignment.BottomLeft
        catLabelTestSize.Image = My.Resources.faviconPT
        catLabelTestSize.ImageAlign = ContentAlignment.TopLeft
        catLabelTestSize.ForeColor = editorTextForeColor
        catLabelTestSize.BackColor = editorTarget100ColorBack
        catLabelTestSize.AllowDrop = True
        ' Each control starts 1 px above the previous one's bottom, so the three borders overlap
        ' into one panel.
        l = catLabelTestSize.Top + catLabelTestSize.Height - 1
        ToolStripStatusLabel1.AllowDrop = True
        ToolStripStatusLabel1.Font = uiFont
        ToolStripStatusLabel1.Padding = New Padding(16, 4, 16, 0)
        ToolStripStatusLabel1.AutoSize = False
        setCtrl(ToolStripStatusLabel1, l, k, sz.Width, sz.Height, s, "", -1)
        ToolStripStatusLabel1.ForeColor = editorTextForeColor
        ToolStripStatusLabel1.BackColor = editorTarget100ColorBack

        l = ToolStripStatusLabel1.Top + ToolStripStatusLabel1.Height - 1
        s = "    or click here to align two documents to create a TM."  ' bug=333
        ToolStripStatusLabel2.AllowDrop = True
        ToolStripStatusLabel2.AutoSize = False
        ToolStripStatusLabel2.Font = uiFont
        ToolStripStatusLabel2.Padding = New Padding(16, 0, 16, 16)
        setCtrl(ToolStripStatusLabel2, l, k, sz.Width, -42, s, "", -1)
        ToolStripStatusLabel2.TextAlign = ContentAlignment.TopLeft
        ToolStripStatusLabel2.ForeColor = editorTextForeColor
        ToolStripStatusLabel2.BackColor = editorTarget100ColorBack
        ToolStripStatusLabel2.Cursor = Cursors.Hand
        searchBox.Visible = False

    End Sub

    ''' <summary>
    ''' Returns 0 when there is no usable filter file, 1 when a valid one exists but is not applied,
    ''' and 2 when it is applied and its text is loaded into dataBlock. The filter file name comes
    ''' from the document name through makeFltFileName.
    ''' </summary>
    Public Function isFilteredFile(Optional ByVal deleteIt As Boolean = False) As Integer  ' 0=no  1=yes 2=displayed
        Dim filterPstn As Long = 0, endPstn As Integer, tmp As String = "", flp As String = "", filt As String = ""
        If fileName(fnNb, 0).Length < 2 Then Return 0
        explainFilter()  ' is filterMessage

        flp = makeFltFileName(fileName(fnNb, 0))
        ' With deleteIt set, fileExists is called with True on the filter file and all filter
        ' state is cleared before returning 0.
        If deleteIt Then
            fileExists(flp, True)
            resetsingleBlock()
            FilterIsApplied(fnNb) = 0
            singleBlock = ""
            singleBlockPtr = ""
            Return 0
        End If

        If Not fileExists(flp, False) Then
            resetsingleBlock()
            singleBlockPtr = ""
            Return 0
        End If

        ' The filter file is read between closeBinaryFile and openBinaryFile(False).
        closeBinaryFile()  ' when in filter mode, no binary file is open!
        readFileIntoString(flp, singleBlock, "")
        ' The file holds the filtered text, then the 12-character marker "§END!OF!FLT§", then
        ' pointer data. Example: with the marker at position 501, singleBlock keeps characters
        ' 1..500 and singleBlockPtr starts at 513.
        endPstn = InStr(singleBlock, "§END!OF!FLT§")
        If endPstn > 0 Then
            singleBlockPtr = Mid(singleBlock, endPstn + 12)  ' VITAL posA and posB
            If InStr(singleBlockPtr, "") = 0 Then singleBlockPtr = "" & singleBlockPtr
            singleBlock = Mid(singleBlock, 1, endPstn - 1)  ' VITAL 
        Else
            singleBlockPtr = ""
        End If
        ' strBuildFilter starts from the pointer data kept after the marker.
        strBuildFilter = New StringBuilder(singleBlockPtr)
        openBinaryFile(False)

        ' Only the first 200 characters are searched for the "FileCharacters=" and "Filter="
        ' values, each ending at ";".
        tmp = Mid(singleBlock, 1, 200)  ' we search for 2 parameters
        filt = findIniParam(tmp, "FileCharacters=", ";")
        If filt.Length > 0 Then filterPstn = SafeVal(filt)  ' CORRECT 120318b Safeval used to be CInt...
        filt = findIniParam(tmp, "Filter=", ";")

        ' For local files, the recorded character count must be within 1 of savedEOF or the filter
        ' counts as stale. Names containing "://" skip this check and are set to 1.
        If InStr(fileName(fnNb, 0), "://") = 0 Then
            If filterPstn < savedEOF - 1 Or filterPstn > savedEOF + 1 Then
                filterPstn = 0 ' VITAL
            End If
        Else
            filterPstn = 1
        End If

        ' A stale filter, or a Filter value under 10 characters, is dropped; fileExists with True
        ' is called on the file only when the header text was longer than 10 characters.
        If filt.Length < 10 Or filterPstn = 0 Then  ' we clumsily preserve the file filter
            If tmp.Length > 10 Then fileExists(flp, True)
            resetsingleBlock()
            singleBlock = ""
            singleBlockPtr = ""
            Return 0
        End If
        If FilterIsApplied(fnNb) = 1 Then
            dataBlock = singleBlock
            ' While the filter is applied, the file length is the filtered text's length, so
            ' paging stays inside dataBlock.
            flObject(fnNb).bFileLenChars = dataBlock.Length  ' VITAL
            filterPstn = InStr(filt, "(")
            ' Up to 12 characters after the first "(" in the filter text are passed to SafeIntVal
            ' to get linesInsingleBlock.
            If filterPstn > 0 Then linesInsingleBlock = SafeIntVal(Mid(filt, filterPstn + 1, 12))
            ' findFilter(fnNb, 3) keeps the full filter text. The copy in findFilter(fnNb, 2) is
            ' passed through truncateStr at a double space and at "(", then trimmed.
            findFilter(fnNb, 3) = filt
            truncateStr(filt, "  ", CompareMethod.Binary, 0)
            truncateStr(filt, "(", CompareMethod.Binary, 0)
            findFilter(fnNb, 2) = Trim(filt)

            ' The type is chosen by case-insensitive substrings checked in order, so a later match
            ' wins: "oncordance" gives 2, "edundant" 3, "uspicious" 7, otherwise 1.
            typeOfFilter(fnNb) = 1
            If InStr(1, filt, "oncordance", vbTextCompare) > 0 Then typeOfFilter(fnNb) = 2  ' this difference is important 
            If InStr(1, filt, "edundant", vbTextCompare) > 0 Then typeOfFilter(fnNb) = 3
            If InStr(1, filt, "uspicious", vbTextCompare) > 0 Then typeOfFilter(fnNb) = 7
            FilterIsApplied(fnNb) = 1  ' We lie
            Return 2
        Else
            ' When the filter is not applied, the loaded text is discarded, leaving the file on
            ' disk, and 1 reports that a valid filter exists.
            resetsingleBlock()
            singleBlock = ""
            singleBlockPtr = ""
            Return 1
        End If
    End Function

End Class
