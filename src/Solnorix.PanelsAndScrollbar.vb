Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.VisualBasic.ApplicationServices
Imports Microsoft.VisualBasic.FileIO

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    Private Sub dataGridView2_CellMouseEnter(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView2.CellMouseEnter
        Dim myGrid As DataGridView
        ' Hover help works only while modeless form 1 or 2 is showing.
        If (modelessFormRunning <> 1 And modelessFormRunning <> 2) Or DataGridView2.Rows.Count < 1 Or e.RowIndex < 0 Then Exit Sub
        If e.RowIndex < 0 Then Exit Sub
        myGrid = DataGridView2
        ' Rows 5 px high or less act as separators and are never highlighted.
        If myGrid.Rows(e.RowIndex).Height > 5 Then
            ' Swapping the grid's fore and back colours shows the hovered row inverted.
            myGrid.Rows(e.RowIndex).DefaultCellStyle.BackColor = myGrid.DefaultCellStyle.ForeColor
            myGrid.Rows(e.RowIndex).DefaultCellStyle.ForeColor = myGrid.DefaultCellStyle.BackColor
            If myGrid.Rows(e.RowIndex).Cells(2).Value IsNot Nothing Then
                Select Case myGrid.Rows(e.RowIndex).Cells(2).Value.ToString
                    Case "Ctrl+F3"
                        ' Some hints are given only in mode 5 and leave the status line unchanged
                        ' otherwise.
                        If fnPtr(fnNb, 3) = 5 Then ToolStripStatusLabel1.Text = "Updates all the document's translated segments into the current TM. Only if the current document was processed outside of +Tools."
                    Case "Ctrl+Q"
                        ToolStripStatusLabel1.Text = "Checks the entire document and produces a detailed QA report. QA options are set up under Settings > QA."
                    Case "F5"
                        If fnPtr(fnNb, 3) = 5 Then ToolStripStatusLabel1.Text = "Produces detailed stats, wordcount, TM leverage on the current document"
                    Case "F8"
                        ToolStripStatusLabel1.Text = "Starts auto 'translation' at the current segment, using TM matches. Stops at the first TM match under the threshold (" & 1 & "). The direct shortcut is F8."
                    Case "F2"
                        If fnPtr(fnNb, 3) = 5 Then
                            ' These keys put their help in the cell tooltip instead of the status
                            ' line.
                            myGrid.Rows(e.RowIndex).Cells(1).ToolTipText = "Translation view mode: left-right or up-down"
                        Else
                            myGrid.Rows(e.RowIndex).Cells(1).ToolTipText = "Toggles between <two> columns (source and target), and <all> columns"
                        End If
                    Case "Ctrl+A"
                        myGrid.Rows(e.RowIndex).Cells(1).ToolTipText = "Selects (selects) all lines. Note: this can take a long time on a remote file!"
                    Case "Ctrl+B"
                        myGrid.Rows(e.RowIndex).Cells(1).ToolTipText = "Unselects (unselects) all lines. Note: this can take a long time on a remote file!"
                    Case "Ctrl+Del"
                        myGrid.Rows(e.RowIndex).Cells(1).ToolTipText = "Reorganizes, removes deleted lines, whitespace. Options: reverse the file, or delete selected lines."
                    Case "Ctrl+U"
                        myGrid.Rows(e.RowIndex).Cells(1).ToolTipText = "Selects lines that are considered suspicious, or malformed."
                    Case "Ctrl+D"
                        myGrid.Rows(e.RowIndex).Cells(1).ToolTipText = "Appends (adds) another TM or glossary at the end of the current one."
                End Select
            End If
        End If
        blockEvents = False
    End Sub

    Private Sub dataGridView2_CellMouseLeave(sender As Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView2.CellMouseLeave
        Dim myGrid As DataGridView
        If DataGridView2.Rows.Count < 1 Or e.RowIndex < 0 Then Exit Sub
        myGrid = DataGridView2
        If myGrid.Rows(e.RowIndex).Height > 5 Then
            ' The row is put back to the grid defaults and the status text cleared.
            myGrid.Rows(e.RowIndex).DefaultCellStyle.BackColor = myGrid.DefaultCellStyle.BackColor
            myGrid.Rows(e.RowIndex).DefaultCellStyle.ForeColor = myGrid.DefaultCellStyle.ForeColor
        End If
        ToolStripStatusLabel1.Text = ""
    End Sub

    Private Sub hamburgerMenu_MouseEnter(sender As Object, e As EventArgs) Handles iconHamburger.MouseEnter
        If modelessFormRunning <> 0 Then HideModeless()
        iconHamburger.BackColor = idleTabBackColor
    End Sub

    Private Sub hamburgerMenu_MouseLeave(sender As Object, e As EventArgs) Handles iconHamburger.MouseLeave
        iconHamburger.BackColor = selectedTabBackColor
    End Sub

    Private Sub hamburgerMenu_MouseUp(sender As Object, e As MouseEventArgs) Handles iconHamburger.MouseUp
        If vbBusy And blockEvents And isPcom Then Exit Sub
        showHideHamburgerMenu()
        blockEvents = False
    End Sub

    Private Sub iconSearch_Click(sender As Object, e As EventArgs) Handles searchIcon.Click
        Dim nb As Integer = 0
        Dim findSaved, replaceSaved As String
        findSaved = ""
        replaceSaved = ""
        If busFormShown Then Exit Sub
        HideModeless()
        showBusForm("find")
        If busformReturn <> 1 Then Exit Sub
        ' An empty search, or a replacement identical to the search, stops before any file work.
        If Len(FR_FindText(fnNb)) < 1 Then
            WfMessageBox("Nothing to search!", MsgBoxStyle.OkOnly, "Find-replace")
            Exit Sub
        End If
        If FR_FindText(fnNb) = FR_ReplaceText(fnNb) Then
            WfMessageBox("Find and Replace arguments are identical!", MsgBoxStyle.OkOnly, "Find-replace")
            Exit Sub
        End If
        ' Remote addresses contain "://". For them, findText and FR_FindText are saved and put
        ' back around wfsSearchReplace.
        If InStr(fileName(fnNb, 0), "://") > 0 Then
            'save submitted arguments
            findSaved = findText(fnNb)
            replaceSaved = FR_FindText(fnNb)
            'we need to save everything
            If findText(fnNb).Length > 0 Then wfsSearchReplace()
            findText(fnNb) = findSaved
            FR_FindText(fnNb) = replaceSaved
            popFileVariables(5, False)
            ' All six cache slots are emptied so the redraw re-reads the changed data.
            For nb = 0 To 5
                dataBlockCache(nb) = ""
            Next
            ' dataBlock is kept when a filter is active or in mode 5.
            If FilterIsApplied(fnNb) < 1 And fnPtr(fnNb, 3) <> 5 Then dataBlock = ""
            allowGoToLastLine = False
            displayEditorPage(True, False)
            Exit Sub
        End If
        'this is for local files only. Remote files deal with find/replace in popfilevariables(5,false)
        nb = 0
        'check if the file was filtered, unfilter
        If FilterIsApplied(fnNb) > 0 And typeOfFilter(fnNb) > 0 Then
            nb = typeOfFilter(fnNb)
            resetsingleBlock()
            singleBlock = ""
        End If
        If FR_FindText(fnNb).Length > 0 Then
            'save submitted arguments
            findSaved = findText(fnNb)
            ' findText briefly holds the replace dialog's search text for processEntireFile and is
            ' restored afterwards.
            findText(fnNb) = FR_FindText(fnNb)
            theJob = 13  'find-replace
            processEntireFile("Find-replace")
            If nb > 0 Then
                ' The warning appears only for files over 5,000,000 chars.
                If flObject(fnNb).bFileLenChars > 5000000 Then WfMessageBox("The filter will be re-applied.~~This is necessary because the operation may have invalidated the filter.", MsgBoxStyle.OkOnly, "PlusTools")
                isFilteredFile(True)
                singleBlock = ""
                singleBlockPtr = ""
                'reset the filter type and value
                typeOfFilter(fnNb) = nb
                ' 2 marks the filter as re-applied after the operation.
                FilterIsApplied(fnNb) = 2
            End If
            findText(fnNb) = findSaved
            ' The job leaves the pointer on the file's last block: the page starts again at the top.
            flObject(fnNb).bBlockPointer = 0
            fnPtr(fnNb, 2) = 1
        End If
        For nb = 0 To 5
            dataBlockCache(nb) = ""
        Next
        allowGoToLastLine = False
        displayEditorPage(True, False)
    End Sub

    Private Sub DGV_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles MainGrid.ColumnHeaderMouseClick
        If vbBusy And blockEvents And isPcom Then Exit Sub
        HideModeless()
        'equalize or reset columns
        If MainGrid.Rows.Count < 1 Then scrollToStart()
        If e.Button = System.Windows.Forms.MouseButtons.Right Then
            If MsgBox("Reset all column widths to default?", MsgBoxStyle.OkCancel, "Right-click in column header") = MsgBoxResult.Ok Then
                'can only do that if the offsets are unset i.e 0
                xCol(0, 0) = 0
                xCol(1, 0) = 0
                xCol(1, 1) = 0
                'this will reset the columns
                createColumns()
                equalizeColumns(0, tuSourceIdx)
                redrawEditor()
            End If
        Else
            showHelp(4, "Click in column header", "Toggles All-column / Source-Target view. A right-click resets all column widths to default.", MsgBoxStyle.OkOnly, "")
            dgvKeyPressed = False
            blockEvents = False
            ' A left click sends F2 through the grid's own key handler, which toggles the column
            ' view.
            DGV_KeyDown(MainGrid, New KeyEventArgs(Keys.F2))
        End If

    End Sub

    Private Sub myScrollbarScroll()
        Dim pcum As Integer
        Dim sv As Long
        If vbBusy And blockEvents And isPcom Then Exit Sub
        If blockEvents Or MainGrid.Rows.Count < 1 Then Exit Sub
        If (flObject(fnNb).bFileLenChars < 1) Or (flObject(fnNb).bStatus = 0) Then Exit Sub
        myScrollHeight = gridMaxHeight - myScrollTop
        pcum = myScrollCursor.Location.Y - myScrollTop
        ' Keeps the measured offset inside the track, so the cursor bottom never counts past the
        ' track end.
        If pcum >= myScrollHeight - myScrollCursor.Height - 2 Then pcum = myScrollHeight - myScrollCursor.Height - 2
        ' sv is the margin taken off the computed pointer: 500 or 2000 chars, times 5 during
        ' search-replace, times 2 in mode 5. So 2000 chars under search-replace in mode 5 becomes
        ' 20,000.
        If fnPtr(fnNb, 6) = 1 Then sv = 500 Else sv = 2000
        If fnPtr(fnNb, 5) = 1 Then sv = sv * 5  'search-replace
        If fnPtr(fnNb, 3) = 5 Then sv = sv * 2
        ' pcum is kept at 1 or more because it is the divisor on the next line.
        If pcum < 1 Then pcum = 1
        flObject(fnNb).bBlockPointer = CLng(flObject(fnNb).bFileLenChars / CInt((myScrollHeight / pcum)))
        flObject(fnNb).bBlockPointer = flObject(fnNb).bBlockPointer - sv
        'just in case it's a small file
        If flObject(fnNb).bFileLenChars < (fileBlockSize * 0.3) Then flObject(fnNb).bBlockPointer = 0
        If flObject(fnNb).bBlockPointer > flObject(fnNb).bFileLenChars - sv Or myScrollPercent > 98 Then
            scrollToEnd(False)
        Else
            If flObject(fnNb).bBlockPointer < 2 And myScrollPercent < 2 Then
                scrollToStart()
            Else
                If singleBlock.Length > 10 Then  'compare it to something
                    flObject(fnNb).bBlockPointer = 1
                    ' With a single block loaded, the drag percentage goes into the start segment
                    ' instead. At 50% of 200,000 chars that is 99,000.
                    fnPtr(fnNb, 2) = CInt(flObject(fnNb).bFileLenChars * myScrollPercent / 100 - 1000)
                Else
                    fnPtr(fnNb, 2) = 1  'startSegment
                    If flObject(fnNb).bFileLenChars < 1000 Then 'avoid site errors when fileLength < blocksize
                        flObject(fnNb).bBlockPointer = 1  'default
                        If myScrollPercent < 1 Then fnPtr(fnNb, 2) = 1
                    Else
                        sv = flObject(fnNb).bFileLenChars - gridHeaderSize
                        ' The header is left out of the scrolled length. With 500,000 chars, a
                        ' 1,000-char header and 40% the pointer is 499,000*0.4-1000 = 198,600.
                        flObject(fnNb).bBlockPointer = CInt(sv * (myScrollPercent / 100) - 1000)
                    End If
                End If
                displayEditorPage(False, False)
                If MainGrid.Rows.Count < 3 Then
                    scrollToEnd(False)
                Else
                    ' The middle row is selected, or the first or last row when the pointer sits
                    ' within reach of the file's start or end.
                    fnPtr(fnNb, 0) = CInt(MainGrid.Rows.Count / 2)
                    If flObject(fnNb).bFileLenChars > 1000 Then
                        If flObject(fnNb).bBlockPointer < gridHeaderSize + 100 Then fnPtr(fnNb, 0) = 0
                        If flObject(fnNb).bBlockPointer > flObject(fnNb).bFileLenChars - 200 Then fnPtr(fnNb, 0) = MainGrid.Rows.Count - 1
                    End If
                    selectCell()
                    blockEvents = False
                End If
            End If
        End If
    End Sub

    Sub showHideFileProperties(openIt As Boolean)
        Dim savisGridKeyDown As Boolean
        Dim k, i, summa As Integer
        Dim bfSize As Long
        ' isGridKeyDown is held True while the panel is built or closed and restored on the close,
        ' already-open and final paths.
        savisGridKeyDown = isGridKeyDown
        isGridKeyDown = True
        Dim heightToAdd, totalHeight, j As Integer
        heightToAdd = 0
        Dim myGridAux As DataGridView
        Dim propString As String = ""
        Dim tmpStrg As String = ""
        myGridAux = DataGridView2
        myGridAux.Columns(0).Visible = False
        myGridAux.Columns(1).Visible = True
        myGridAux.Columns(2).Visible = True
        With myGridAux
            .DefaultCellStyle.Padding = New Padding(0)
            .DefaultCellStyle.Font = New Font(uiFontName, uiFontSize - 1, FontStyle.Regular)
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
        End With
        If openIt = False Then
            ' Closing animation: the panel shrinks 50 px per step before it is sent behind the
            ' editor.
            For totalHeight = myGridAux.Width To 1 Step -50
                myGridAux.Width = totalHeight
                myGridAux.Refresh()
            Next
            myGridAux.SendToBack()
            setActiveControl() : selectCell()
            modelessFormRunning = 0
            isGridKeyDown = savisGridKeyDown
            Exit Sub
        End If
        ' Mode 4 means the panel is already open, so opening again does nothing.
        If modelessFormRunning = 4 Then
            isGridKeyDown = savisGridKeyDown
            Exit Sub
        End If
        HideModeless()
        If flObject(fnNb).bStatus = 0 Then isGridKeyDown = savisGridKeyDown : Exit Sub 'start new
        If InStr(fileName(fnNb, 0), "://") = 0 Then
            ' Entries are "name=value" separated by ";". Names without a double space, such as
            ' "Header", are drawn bold for local files.
            propString = "Header="
            propString = propString & ";    Date created=" & fileDetails(2)
            propString = propString & ";    Created by=" & fileName(fnNb, 5)
            propString = propString & ";    Source lang.=" & flObject(fnNb).bSourceLang
            propString = propString & ";    Target lang.=" & flObject(fnNb).bTargetLang
            propString = propString & ";    Format=" & fileDetails(0)
            ' " = " makes a separator row, with the name and value both a single space.
            propString = propString & "; = ;File specs="
            bfSize = flObject(fnNb).bFileLenChars
            ' Unicode files take two bytes per char. 1,024,000 chars then show as
            ' 2,048,000/1,024,000 = "2.00 Mb".
            If flObject(fnNb).bUnicode = 2 Then bfSize = bfSize * 2
            propString = propString & ";    File size=" & Format(bfSize / 1024000, "###,###0.00") & " Mb;"
            propString = propString & ";    Encoding=" & fileDetails(1)
            ' Zero means the line count is not yet known; pressing F5 counts it.
            If fnPtr(fnNb, 7) = 0 Then tmpStrg = "(unknown - F5:count)" Else tmpStrg = Format(fnPtr(fnNb, 7), "#,##0")
            propString = propString & ";    Total lines=" & tmpStrg & ";"
            If FilterIsApplied(fnNb) = 1 Then  'filtered file, display selected lines
                If fnPtr(fnNb, 8) = 0 Then tmpStrg = "(unknown)" Else tmpStrg = Format(fnPtr(fnNb, 8), "#,##0")
                propString = propString & ";    Select. lines=" & tmpStrg & ";"
            End If
            summa = reZoom(351)
        Else
            propString = Replace(fileDetails(3), "SVersion", "WFS version")
            'horizontally, frame the whole file name if possible within a width limit
            summa = reZoom(491)
        End If
        myGridAux.Columns(0).Width = 2
        ' Columns split 30/70: a width of 351 gives 105 and 246.
        myGridAux.Columns(1).Width = CInt(summa * 0.3)
        myGridAux.Columns(2).Width = CInt(summa * 0.7)
        ' The trailing ";" leaves an empty last token, which the loop skips by stopping at
        ' UBound-1.
        propString = propString & "; = ;"
        'tokenize the full props
        zh = Split(propString, ";")
        myGridAux.Rows.Clear()  'remove all rows
        myGridAux.ShowCellToolTips = False
        ' Rows are added from tuFields, so it must hold at least four entries.
        If tuFields.Length < 4 Then ReDim tuFields(3)
        i = 0  'the rows count
        myGridAux.RowTemplate.Height = reZoom(23)
        myGridAux.AllowUserToResizeRows = False
        Static boldFont As Font
        If boldFont Is Nothing OrElse boldFont.Name <> uiFontName OrElse boldFont.Size <> uiFontSize Then
            If boldFont IsNot Nothing Then boldFont.Dispose()
            boldFont = New Font(uiFontName, uiFontSize, FontStyle.Bold)
        End If
        For j = 0 To UBound(zh) - 1
            ' The split is at the first "=" only, so a value may itself contain "=".
            k = InStr(zh(j), "=")
            If k > 0 Then
                tuFields(0) = ""
                tuFields(1) = Mid(zh(j), 1, k - 1)
                tuFields(2) = Mid(zh(j), k + 1)  'strip out the name component
                myGridAux.Rows.Add(tuFields(0), tuFields(1), tuFields(2))
                If InStr(tuFields(1), "  ") = 0 _
                    And InStr(fileName(fnNb, 0), "://") = 0 Then _
                    myGridAux.Rows(i).DefaultCellStyle.Font = boldFont
                i += 1
            End If
        Next j
        totalHeight = iconFileProperties.Top - 16
        With myGridAux
            .Left = MainGrid.Left
            .Visible = True
            .BringToFront()
            .Top = totalHeight
            .Height = 1
            .Width = 1
            If .Rows.Count > 0 Then
                ' Height is one row per entry plus 4 px.
                .Height = i * .Rows(0).Height + 4
                totalHeight = i * .Rows(0).Height + 4
            End If
            ' Opening animation: the width grows 16 px and the height one row per step. The height
            ' is capped near the final value, and both are set exactly afterwards.
            For k = 1 To summa - 15 Step 16 'width, height 
                .Width = k
                If heightToAdd > totalHeight Then heightToAdd = totalHeight
                heightToAdd += .Rows(0).Height
                .Height = heightToAdd
                waitMilliSeconds(1, False)
                .Refresh()
            Next
            .Width = summa
            .Height = totalHeight
            .Columns(0).Visible = False
            .TabStop = False
            .Refresh()
            modelessFormRunning = 4
            'set focus to the grid, and remove the colour selection
            Me.ActiveControl = DataGridView2
            MainGrid.CurrentCell = Nothing
            .ClearSelection()

        End With
        isGridKeyDown = savisGridKeyDown
    End Sub

    Private Sub findNext_Click(sender As Object, e As EventArgs) Handles findNextIcon.Click
        HideModeless()
        DGV_KeyDown(MainGrid, New KeyEventArgs(Keys.N Or Keys.Control))
    End Sub

    Private Sub findPrev_Click(sender As Object, e As EventArgs) Handles findPrevIcon.Click
        HideModeless()
        DGV_KeyDown(MainGrid, New KeyEventArgs(Keys.P Or Keys.Control))
    End Sub

    Private Sub findIcon_Click(sender As Object, e As EventArgs) Handles findCaseIcon.Click, findWholeIcon.Click
        Dim tempText As Label
        tempText = CType(sender, Label)
        HideModeless()
        If tempText.Name = "findWholeIcon" Then
            findWW(fnNb) = Not (findWW(fnNb))
            setFindIcon(findWholeIcon, findWW(fnNb))
        Else
            If findCase(fnNb) = CompareMethod.Binary Then
                setFindIcon(findCaseIcon, False)
                findCase(fnNb) = CompareMethod.Text
            Else
                setFindIcon(findCaseIcon, True)
                findCase(fnNb) = CompareMethod.Binary
            End If
        End If
    End Sub

    Sub setFindIcon(theLabel As Label, isActive As Boolean)
        If isActive Then theLabel.BorderStyle = BorderStyle.FixedSingle Else theLabel.BorderStyle = BorderStyle.None
        theLabel.Refresh()
    End Sub

    Private Sub Control_DragEnter(sender As Object, e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter, MainGrid.DragEnter, catLabelTestSize.DragEnter, ToolStripStatusLabel1.DragEnter, ToolStripStatusLabel2.DragEnter
        Activate()
        If WebBrowserSource.Visible Then WebBrowserSource.Visible = False
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then e.Effect = DragDropEffects.Copy
    End Sub

    Sub processDragDrop()
        Dim yz As String
        Dim tuidlength As Integer
        ' Only the first dropped entry is opened: the loop returns after it.
        For Each yz In zh
            'a string has been dropped
            Timer1.Stop()
            timerIsStarted = False
            tuidlength = yz.Length - 5
            If tuidlength < 1 Then tuidlength = 1
            ' At most 5 tabs can be open.
            If nbrTabs > 4 Then
                WfMessageBox("All 5 tabs are used.~~Please close one tab to make space for the new file.", MsgBoxStyle.OkOnly, "PlusTools")
                Exit Sub
            End If
            addressBox.Text = yz    'write it to become visible
            closeBinaryFile()
            HideModeless()
            modelessFormRunning = 0  'this is a public variable
            iconBrowse.ForeColor = UItextColor
            ' A first tab with a name under 4 chars counts as empty, so the tab count starts
            ' again.
            If fileName(0, 0).Length < 4 Then nbrTabs = 0
            If nbrTabs > 0 Then
                ' A new tab is used only when the current one already holds a file; otherwise the
                ' current tab is reused.
                If fileName(fnNb, 0).Length > 0 Then
                    fnNb = nbrTabs
                    nbrTabs += 1
                End If
            Else
                fnNb = 0
                nbrTabs = 1
            End If
            Me.BringToFront()
            userOpensFile(yz)
            reallyOpenFile()
            Return
        Next
    End Sub

    Private Sub dataGridView2_Keydown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles DataGridView2.KeyDown
        If e.KeyCode = Keys.Enter And Not WebBrowserTarget.Visible Then
            e.SuppressKeyPress = True
            ' Enter acts as a click on column 1 of the current row, unless the target browser is
            ' showing.
            dataGridView2_CellClick(DataGridView2, New System.Windows.Forms.DataGridViewCellEventArgs(DataGridView2.CurrentCell.RowIndex, 1))
        Else
            Exit Sub
        End If
    End Sub

    Private Sub filePropertiesIcon_Click(sender As Object, e As EventArgs) Handles iconFileProperties.Click
        ' The same icon opens or closes the panel depending on whether mode 4 is active.
        showHideFileProperties(Not (modelessFormRunning = 4))
    End Sub

    ''' <summary>
    '''  Changes columns            
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub changeColumns()
        Dim state As Boolean
        If WebBrowserTarget.Visible Or gridEditBox.Visible Then Exit Sub
        ' Search bar visibility is read before the redraw and restored after it.
        state = findNextIcon.Visible
        If fnPtr(fnNb, 3) = 5 Then Exit Sub  'admin mode 1 column
        ' Any nonzero value goes to 0 and 0 goes to 1, so the two column layouts alternate.
        If fnPtr(fnNb, 4) <> 0 Then fnPtr(fnNb, 4) = 0 Else fnPtr(fnNb, 4) = 1
        redrawEditor()
        showSearchBar(state)
        suspendDisplay = False
        blockEvents = False
    End Sub

    Private Sub hamburgerMenu_MouseClick(sender As Object, e As MouseEventArgs) Handles iconHamburger.MouseClick
        If DataGridView2.Visible Then
            If WebBrowserSource.Visible Then DataGridView2.Visible = False
        End If
        If modelessFormRunning <> 1 And modelessFormRunning <> 2 Then HideModeless()
    End Sub

    Private Sub MouseDownOutside(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        HideModeless()
    End Sub

    Private Sub MyScrollCursorMouseDown(sender As Object, e As MouseEventArgs) Handles myScrollCursor.MouseDown
        If WebBrowserSource.Visible Then Exit Sub
        HideModeless()
        isCursorMouseDown = True
        ' Distance from the mouse to the cursor top, so the cursor does not jump to the pointer
        ' when dragging starts.
        mouseCursorOffset = Cursor.Position.Y - Me.Top - myScrollCursor.Top
        ' The label is sized on "100%", its widest text, and then fixed, so it keeps its width
        ' while the percentage changes.
        LabelProgress.Text = "100%"
        LabelProgress.AutoSize = True
        Dim newWidth As Integer = LabelProgress.Width
        LabelProgress.AutoSize = False
        LabelProgress.Width = newWidth
        LabelProgress.Left = myScrollCursor.Left - newWidth - 2
        LabelProgress.Visible = True
        LabelProgress.ForeColor = UItextColor
        LabelProgress.BackColor = idleTabBackColor
    End Sub

    Private Sub myScrollCursor_MouseMove(sender As Object, e As MouseEventArgs) Handles myScrollCursor.MouseMove
        If WebBrowserSource.Visible Then Exit Sub
        Dim myCursor As Label = CType(sender, Label)
        If isCursorMouseDown Then
            Dim newTopOfCursor, theMouseY As Integer
            theMouseY = Cursor.Position.Y - Me.Top
            newTopOfCursor = theMouseY - myCursor.Top
            ' Moves under 3 px are ignored to limit the number of repaints.
            If Math.Abs(newTopOfCursor - oldTopOfCursor) < 3 Then Exit Sub
            oldTopOfCursor = newTopOfCursor
            ' Clamps the mouse so the cursor stays 2 px inside the track's top and ends at most 2 px
            ' past its bottom, where setScroll puts it at the file's end.
            If theMouseY - mouseCursorOffset < myScrollTop + 2 Then theMouseY = myScrollTop + mouseCursorOffset + 2
            If theMouseY + myScrollCursor.Height - mouseCursorOffset > myScrollTop + myScrollHeight + 2 Then theMouseY = myScrollTop + myScrollHeight + mouseCursorOffset - myScrollCursor.Height + 2
            myScrollCursor.Top = theMouseY - mouseCursorOffset
            If myScrollPercent > 50 Then
                ' In the lower half the percentage is measured against the cursor's travel (track
                ' minus cursor height), so the bottom position reads 100. With a 400 px track and
                ' a 40 px cursor, a mouse 360 px down gives 360/360 = 100%.
                If myScrollHeight - myScrollCursor.Height > 0 Then myScrollPercent = CInt((theMouseY - myScrollTop) / (myScrollHeight - myScrollCursor.Height) * 100)
            Else
                ' In the upper half the full track height is used, so 200 px of 400 gives 50%.
                If myScrollHeight > 0 Then myScrollPercent = CInt((theMouseY - myScrollTop) / myScrollHeight * 100)
            End If
            ' Anything above 98% is shown as 100% and makes myScrollbarScroll jump to the end.
            If myScrollPercent > 98 Then myScrollPercent = 100
            LabelProgress.Top = myScrollCursor.Top - 18
            LabelProgress.Text = myScrollPercent & "%"
        End If
    End Sub

    Private Sub myScrollCursorMouseUp(sender As Object, e As MouseEventArgs) Handles myScrollCursor.MouseUp
        If WebBrowserSource.Visible Then Exit Sub
        If isCursorMouseDown Then
            isCursorMouseDown = False
            myScrollbarScroll()
            cursorClock = -1
        End If
        setLabelProgress()
    End Sub

    Private Sub DGV_MouseUp(sender As Object, e As MouseEventArgs) Handles MainGrid.MouseUp
        If blockEvents Then Exit Sub
        If MainGrid.CurrentCell Is Nothing Then Exit Sub
        If finalizeCell(False) Then Exit Sub   'added to handle clicking outside the editing square in translation mode
        If TrackBar1.Visible Then TrackBar1.Visible = False
        HideModeless()
        blockEvents = False
    End Sub

    Sub reallyOpenFile()
        fileName(fnNb, 0) = makeFileName(fileName(fnNb, 0))
        closeBinaryFile()
        blockEvents = False
        startEntryTag = ""
        endEntryTag = ""
        ' Slot 10 receives the languages of the file being opened.
        flObject(10).bSourceLang = flObject(fnNb).bSourceLang
        flObject(10).bTargetLang = flObject(fnNb).bTargetLang
        propSelected(fnNb) = ""
        descSelected(fnNb) = ""
        ' Remote addresses that contain "@" ask for a password first. Otherwise the file is opened
        ' in mode 0.
        If InStr(fileName(fnNb, 0), "://") > 0 And InStr(fileName(fnNb, 0), "@") > 0 Then
            showBusForm("password")
        Else
            fnPtr(fnNb, 3) = 0
        End If
        MainGrid.Visible = True
        setActiveControl()
        OpenAnyFile()
    End Sub

End Class
