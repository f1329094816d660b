' Builds and shows a pop-up command menu in DataGridView2 over the top-right corner of the main
' grid, and runs the chosen command when a row is clicked. The menu's rows depend on the current
' tab's file type, on whether its name is a URL and on whether a filter is applied. A click runs a
' command either by matching its label text or by replaying its shortcut through DGV_KeyDown.
' modelessFormRunning is the shared state: opening the menu sets it to 2, and closing sets it back
' to 0, or to 1 while WebBrowserSource is visible. The same class also turns the text block into a
' small XML document for a new tab, and recolours the address and search boxes on focus and hover.
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Works as a toggle: a call while the menu is open closes it, and any other call rebuilds
    ''' every row from scratch and grows the grid to the sum of the row heights.
    ''' </summary>
    Public Sub showHideHamburgerMenu()
        Dim iterHamburger As Integer = 0
        Dim i As Integer
        ' isGridKeyDown is held True while the menu changes and is restored on both exit paths, so
        ' the caller's value survives.
        Dim saveIsGridKeyDown As Boolean = isGridKeyDown

        isGridKeyDown = True

        ' The menu sets 2, so any value other than 0 and 1 means it is open and this branch closes
        ' it; a value of 1 does not count as open, so the menu can still open over the web view.
        If modelessFormRunning <> 0 And Not modelessFormRunning = 1 Then
            DataGridView2.SendToBack()
            setActiveControl()
            modelessFormRunning = 0
            ' Puts back the value 1 while the browser is still showing, so that state is not lost
            ' when the menu closes.
            If WebBrowserSource.Visible Then modelessFormRunning = 1
            isGridKeyDown = saveIsGridKeyDown
            Exit Sub
        End If

        modelessFormRunning = 2

        With DataGridView2
            .DefaultCellStyle.BackColor = Color.Cornsilk
            .DefaultCellStyle.ForeColor = Color.DarkBlue
            .ShowCellToolTips = True

            ' Placed 32 below the main grid's top and right-aligned to it with a zoom-scaled
            ' margin of 5.
            .Top = MainGrid.Top + 32
            .Width = reZoom(260)
            .Left = MainGrid.Left + MainGrid.Width - .Width - reZoom(5)
            .DefaultCellStyle.Padding = New System.Windows.Forms.Padding(1)
            .DefaultCellStyle.Font = New System.Drawing.Font(uiFontName, uiFontSize, FontStyle.Regular)

            .Columns(0).Visible = True
            .Columns(1).Visible = True
            .Columns(2).Visible = True
            .Columns(2).DefaultCellStyle.Font = New System.Drawing.Font(uiFontName, uiFontSize - 2, FontStyle.Regular)

            .RowTemplate.Height = reZoom(23)
            .AllowUserToResizeRows = False
            ' Clearing first makes each opening reflect the current tab's state.
            .Rows.Clear()

            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            ' Each row splits into icon, label and shortcut. A tab in the first cell marks a thin
            ' separator. The click handler matches the label text, so renaming an entry can change
            ' which command it runs.
            If Not fnPtr(fnNb, 3) = EdTypes.wfXmlFile Then
                .Rows.Add(Split("☼,Settings,F4", ","))
                .Rows.Add(Split("" & vbTab & ",,-", ","))
                ' A name containing "://" is treated as a remote source, which gets Send commands
                ' and Filter instead of the local file tools.
                If InStr(fileName(fnNb, 0), "://") = 0 Then ' regular file
                    .Rows.Add(Split("" & vbTab & ",,", ","))
                    .Rows.Add(Split("↔,Column layout,F2", ","))

                    ' With a filter applied, the selection commands take the place of Filter and
                    ' Reorganize file.
                    If FilterIsApplied(fnNb) > 0 Then
                        .Rows.Add(Split("O,Select all,Ctrl+A", ","))
                        .Rows.Add(Split("Θ,Unselect all,Ctrl+B", ","))
                        .Rows.Add(Split("Ø,Reverse select,Ctrl+R", ","))
                    Else
                        .Rows.Add(Split("✓,Filter,Ctrl+L", ","))
                        .Rows.Add(Split("Ξ,Reorganize file,", ","))
                    End If
                    .Rows.Add(Split("☈,Custom export,", ","))
                End If
                If InStr(fileName(fnNb, 0), "://") > 0 Then
                    .Rows.Add(Split("Ξ,Send commands,Ctrl+T", ","))
                    .Rows.Add(Split("✓,Filter,Ctrl+L", ",")) 'potential Ctrl+L conflict in WFS
                End If
                If InStr(fileName(fnNb, 0), "://") = 0 Then
                    ' CSV and TXT files both show Convert to TXT, and every convert entry is bound
                    ' to Ctrl+T.
                    If fnPtr(fnNb, 3) = EdTypes.wfTmxFile Then
                        .Rows.Add(Split("♋,Convert to TMX,Ctrl+T", ","))
                    End If
                    If fnPtr(fnNb, 3) = EdTypes.wfTbxFile Then
                        .Rows.Add(Split("♋,Convert to TBX,Ctrl+T", ","))
                    End If
                    If fnPtr(fnNb, 3) = EdTypes.wfTxtFile Then
                        .Rows.Add(Split("♋,Convert to TXT,Ctrl+T", ","))
                    End If
                    If fnPtr(fnNb, 3) = EdTypes.wfCsvFile Then
                        .Rows.Add(Split("♋,Convert to TXT,Ctrl+T", ","))
                    End If
                End If

                If FilterIsApplied(fnNb) > 0 Then
                    .Rows.Add(Split("" & vbTab & ",,-", ","))
                    .Rows.Add(Split("+,Copy to clipboard,Ctrl+C", ","))
                    .Rows.Add(Split("X,Delete,Ctrl+Del", ","))
                End If
                .Rows.Add(Split("»,Paste from clipboard,Ctrl+V", ","))

                ' The Append entry needs no filter, fnPtr(fnNb, 5) at zero and a nonzero bStatus;
                ' fnPtr(fnNb, 6) picks the glossary wording, but both labels call appendTM(False)
                ' in the click handler.
                If FilterIsApplied(fnNb) = 0 And fnPtr(fnNb, 5) = 0 And flObject(fnNb).bStatus <> 0 Then
                    .Rows.Add(Split("" & vbTab & ",,-", ","))
                    If fnPtr(fnNb, 6) = False Then
                        .Rows.Add(Split("±,Append a TM,", ","))
                    Else
                        .Rows.Add(Split("±,Append a glossary,", ","))
                    End If
                End If
                .Rows.Add(Split("" & vbTab & ",,-", ","))


            Else 'The files below display a smaller menu
                ' XML files get translation workflow commands, which the click handler runs by
                ' label, so their shortcuts here are only shown.
                .Rows.Add(Split("☼,Settings,F4", ","))
                .Rows.Add(Split("" & vbTab & ",,-", ","))

                .Rows.Add(Split("»,Translate to fuzzy,Ctrl+" & altKey & "+Dn", ","))
                .Rows.Add(Split("»,Analyze document,F5", ","))
                .Rows.Add(Split("»,Save translated file,Ctrl+S", ","))
                .Rows.Add(Split("»,Commit all segments,Ctrl+F3", ","))
                .Rows.Add(Split("»,Run a QA check,Ctrl+Q", ","))
                .Rows.Add(Split("»,Pretranslate,Ctrl+F5", ","))
                .Rows.Add(Split("" & vbTab & ",,-", ","))

            End If

            .Rows.Add(Split("?,About,F1", ","))
            ' Clears the selection so the first row does not show as highlighted.
            If .SelectedCells.Count > 0 Then .SelectedCells(0).Selected = False
            For i = 0 To .Rows.Count - 1
                With .Rows.Item(i)
                    ' Separators get a height of 2 and other rows reZoom(32) with a larger icon
                    ' font. iterHamburger adds up the heights, so a separator placed first keeps
                    ' the default colour. If reZoom(32) is 32, Settings, a separator and About add
                    ' up to 32 + 2 + 32 = 66.
                    If Not .Cells(0).Value.ToString = Nothing Then ' .Cells(0) = ID, .Cells(1) = Function, .Cells(2) = Shortcut
                        If InStr(.Cells(0).Value.ToString, vbTab) > 0 Then
                            .Height = 2
                            If iterHamburger > 0 Then .DefaultCellStyle.BackColor = Color.Silver
                        Else
                            .Height = reZoom(32)
                            .Cells(0).Style.Font = New System.Drawing.Font(uiFontName, uiFontSize + 2, FontStyle.Regular)
                        End If
                        iterHamburger += .Height
                    End If
                End With
            Next
            .Visible = True
        End With

        ' Grows the grid 5 pixels at a time (heights 2, 7, 12, ...). It repaints only when i is
        ' 16, 36, 56 and so on, which is every fourth step; the exact final height is set after
        ' the loop.
        For i = 1 To iterHamburger Step 5
            DataGridView2.Height = i + 1
            If (i Mod 4 = 0) Then DataGridView2.Refresh()
        Next

        DataGridView2.Height = iterHamburger + 2
        DataGridView2.ClearSelection()

        ' The fractions total 99% of the width; for a width of 260 they give about 29, 159 and 70
        ' after conversion to Integer.
        DataGridView2.Columns(0).Width = DataGridView2.Width * 0.11
        DataGridView2.Columns(1).Width = DataGridView2.Width * 0.61
        DataGridView2.Columns(2).Visible = True
        DataGridView2.Columns(2).Width = DataGridView2.Width * 0.27
        DataGridView2.BringToFront()
        ' Focus moves to the menu so that keys reach it.
        Me.ActiveControl = DataGridView2
        isGridKeyDown = saveIsGridKeyDown
    End Sub

    Private Sub dataGridView2_CellClick(sender As System.Object, e As System.Windows.Forms.DataGridViewCellEventArgs) Handles DataGridView2.CellClick
        ' The click is ignored only when all three flags are set together.
        If vbBusy And blockEvents And isPcom Then Exit Sub
        Dim tempString = ""
        Dim tempClickString = ""
        If DataGridView2.SelectedCells(0).RowIndex < 0 Then Exit Sub
        tempClickString = DataGridView2.Rows(DataGridView2.SelectedCells(0).RowIndex).Cells(1).Value.ToString ' cells(0) = ID, cells(1)=Function, cells(2)=Shortcut
        ' The menu is hidden and its state reset before any command runs, so commands that open
        ' dialogs, or that call showHideHamburgerMenu again, start from a closed menu.
        DataGridView2.Visible = False
        modelessFormRunning = 0
        blockEvents = False
        waitMilliSeconds(1, False)
        ' --------------------------------------- Hamburger menu options

        If InStr(tempClickString, "ranslate to ") > 0 Then
            ' Labels are matched by fragments, often without their first letter, and the first
            ' match wins; "Translate to fuzzy" is tested before the "etranslate" check for
            ' Pretranslate.
            autoMode = 1
            loopAllSegments()
            Exit Sub
        End If

        If InStr(tempClickString, "nalyze ") > 0 Then
            autoMode = 0
            analyseOneFile(fileName(fnNb, 0))
            Exit Sub
        End If

        If InStr(tempClickString, " translated ") > 0 Then
            ' busformReturn is primed to -3 before Ctrl+S is replayed on the main grid.
            busformReturn = -3
            DGV_KeyDown(MainGrid, New KeyEventArgs(Keys.Control Or Keys.S))
            Exit Sub
        End If

        If InStr(tempClickString, "ommit ") > 0 Then
            autoMode = 3
            loopAllSegments()
            Exit Sub
        End If

        If InStr(tempClickString, "etranslate") > 0 Then
            DGV_KeyDown(MainGrid, New KeyEventArgs(Keys.Control Or Keys.F5))
            Exit Sub
        End If

        If InStr(tempClickString, "QA") > 0 Then
            ' The QA entry replays Ctrl+Alt+Q on the main grid, not the Ctrl+Q shown in the menu.
            DGV_KeyDown(MainGrid, New KeyEventArgs(Keys.Alt Or Keys.Control Or Keys.Q))
            Exit Sub
        End If

        If InStr(tempClickString, "Append") > 0 Then
            appendTM(False)
            Exit Sub
        End If

        ' This test and the ones below compare without regard to case.
        If InStr(1, tempClickString, "reorganize", vbTextCompare) > 0 Then
            HideModeless()
            If InStr(fileName(fnNb, 0), "://") > 0 Then
                WFSreorganize()
                blockEvents = False

            Else
                showBusForm("reorganize")
                ' The values 1 and 6 are DialogResult OK and Yes.
                If busformReturn = 1 Or busformReturn = 6 Then ' 1=OK/yes
                    theJob = 3
                    processEntireFile("Reorganizing file")
                    ' The file is reopened after the whole-file job so that the grid shows its
                    ' result.
                    OpenAnyFile()
                End If
            End If
            Exit Sub
        End If

        ' Writes the current text block as a new XML tab and then opens it.
        If InStr(1, tempClickString, "scratch", vbTextCompare) > 0 Then
            HideModeless()
            showBusForm("document")
            convertText2xml()
            OpenAnyFile()
            Exit Sub
        End If

        If InStr(1, tempClickString, "custom", vbTextCompare) > 0 Then
            HideModeless()
            showBusForm("customExport")
            If busformReturn = 1 Or busformReturn = 6 Then
                theJob = 12
                processEntireFile("custom export")
            End If
            Exit Sub
        End If

        If InStr(1, tempClickString, "settings", vbTextCompare) > 0 Then
            openSettingsDialog()
            Exit Sub
        End If

        ' Other entries run by the shortcut text in the third column; an empty shortcut ends the
        ' click here.
        tempClickString = DataGridView2.Rows(DataGridView2.SelectedCells(0).RowIndex).Cells(2).Value.ToString ' cells(0) = ID, cells(1)=Function, cells(2)=Shortcut
        If Len(tempClickString) < 1 Then
            Exit Sub
        Else
            ' modelessFormRunning was set to 0 above, so this call takes the build path and shows
            ' the menu again before the shortcut is replayed.
            showHideHamburgerMenu()
            DataGridView2.Refresh()
            waitMilliSeconds(1, False)
            blockEvents = False

            ' --------------------------------------- Hamburger menu shortcuts
            Select Case tempClickString
                ' Only F2 goes to MainGrid; the others pass DataGridView2 as the sender, and the
                ' "-" of a separator matches no case.
                Case "F2" : DGV_KeyDown(MainGrid, New KeyEventArgs(Keys.F2))
                Case "Ctrl+A" : DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.A))
                Case "Ctrl+B" : DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.B))
                Case "Ctrl+R" : DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.R))
                Case "Ctrl+L" : DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.L))
                Case "Ctrl+Del" : DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.Delete))
                Case "Ctrl+S" : DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.S))
                Case "Ctrl+T" : DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.T))
                Case "Ctrl+C" : DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.C))
                Case "Ctrl+V" : DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.Control Or Keys.V))
                ' About is sent only while the main grid is visible.
                Case "F1" : If MainGrid.Visible Then DGV_KeyDown(DataGridView2, New KeyEventArgs(Keys.F1)) ' Show credits/About
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Turns dataBlock into a one-paragraph-per-line XML document, writes it to a fixed file and
    ''' registers that file under a new tab index.
    ''' </summary>
    Public Sub convertText2xml()
        Dim localDocument As String = ""

        ' The new tab takes index nbrTabs, so nothing is created once nbrTabs is above 5.
        If nbrTabs > 5 Then
            Exit Sub
        End If

        localDocument = Trim(dataBlock)
        ' A short text sets busformReturn to Cancel for callers that read it; the tab counters
        ' stay unchanged because the increment comes after this check.
        If localDocument.Length < 100 Then
            WfMessageBox("The text must have more than 100 characters", vbOKOnly, "PlusTools")
            busformReturn = DialogResult.Cancel
            Exit Sub
        End If
        fnNb = nbrTabs
        nbrTabs += 1
        StripMultipleSpaces(localDocument)
        trimWhiteSpaces(localDocument, "")

        ' Real CRLF pairs are hidden as ETX first, so lone CR and LF can be turned into CRLF
        ' without touching them. The following collapse passes therefore act only on breaks made
        ' from lone characters.
        ReplaceIfFound(localDocument, vbCrLf, ChrW(3), vbBinaryCompare) ' temporary translate CRLF into ETX
        ReplaceIfFound(localDocument, vbCr, vbLf, vbBinaryCompare)  ' CR alone in LF, then CRLF below
        ReplaceIfFound(localDocument, vbLf, vbCrLf, vbBinaryCompare)  ' LF alone in CRLF
        ' Run twice: if ReplaceIfFound replaces pairs the way Replace does, four breaks in a row
        ' become two, and the second pass makes them one.
        ReplaceIfFound(localDocument, vbCrLf & vbCrLf, vbCrLf, vbBinaryCompare)  ' Remove nul lines
        ReplaceIfFound(localDocument, vbCrLf & vbCrLf, vbCrLf, vbBinaryCompare)  ' Remove nul lines

        ReplaceIfFound(localDocument, ChrW(3), vbCrLf, vbBinaryCompare)  ' return ETXcontrolled CRLF
        StripMultipleSpaces(localDocument)

        ' Once spaces beside the breaks are removed, lines that held only spaces become empty, and
        ' the next two passes collapse them.
        ReplaceIfFound(localDocument, vbCrLf & " ", vbCrLf, vbBinaryCompare)  ' Remove leading space
        ReplaceIfFound(localDocument, " " & vbCrLf, vbCrLf, vbBinaryCompare)  ' Remove ending space

        ReplaceIfFound(localDocument, vbCrLf & vbCrLf, vbCrLf, vbBinaryCompare)  ' Remove nul lines
        ReplaceIfFound(localDocument, vbCrLf & vbCrLf, vbCrLf, vbBinaryCompare)  ' Remove nul lines

        'Safexml
        localDocument = escapeXML_HTML(localDocument)
        trimWhiteSpaces(localDocument, "")

        ' Text is escaped before any tags are added, so only content is escaped. Each break
        ' becomes a paragraph boundary: "A", CRLF, "B" ends as <w:p type="txt">A</w:p>, CRLF, <w:p
        ' type="txt">B</w:p>.
        localDocument = Replace(localDocument, vbCrLf, "</w:p>" & vbCrLf & "<w:p type=""txt"">")
        ' Opens the first paragraph; its closing tag and the body and document end tags are added
        ' after the line-break insertion around <body>.
        localDocument = "<?xml version=""1.0"" encoding=""UTF-16""?>" & "<w:document type=""text"">" &
            "<body>" & "<w:p type=""txt"">" & localDocument
        ReplaceIfFound(localDocument, "<body>", vbCrLf & "<body>" & vbCrLf, vbBinaryCompare)
        localDocument &= "</w:p>" & vbCrLf & "</body>" & "</w:document>" & vbCrLf
        ' Every conversion targets the same path in the application folder.
        fileName(fnNb, 0) = applicationDir & "pToolsDoc.xml"
        writeStringIntoFile(fileName(fnNb, 0), localDocument)
    End Sub

    Public Sub addressBox_Leave(sender As Object, e As System.EventArgs) Handles addressBox.Leave
        ''Resets the link bar when leaving it without having used it
        If fnPtr(fnNb, 3) = EdTypes.wfSDLXLIFF Then
            Exit Sub
        End If

        ' The selected-tab colours are applied only when the grid has rows, undoing the hover or
        ' focus colours.
        If MainGrid.Rows.Count > 0 Then
            addressBox.BackColor = selectedTabBackColor
            addressBox.ForeColor = UItextColor
        End If

        setAddressBar(True)
    End Sub

    Public Sub addressBox_MouseLeave(sender As Object, e As System.EventArgs) Handles addressBox.MouseLeave
        ' A focused address box keeps its highlight when the pointer leaves it.
        If Not Me.ActiveControl.Name = "addressBox" Then
            If MainGrid.Rows.Count > 0 Then
                addressBox.BackColor = selectedTabBackColor
                addressBox.ForeColor = UItextColor
            End If
        End If
    End Sub

    Private Sub searchBox_Leave(sender As Object, e As System.EventArgs) Handles searchBox.Leave
        ''TAKES OUT WHAT IS IN THE SEARCHBOX WHEN OUT OF FOCUS
        If MainGrid.Rows.Count > 0 Then
            searchBox.BackColor = selectedTabBackColor
            searchBox.ForeColor = UItextColor
        End If
        ' The search text is kept only while findPrevIcon is visible; otherwise it is cleared.
        If Not findPrevIcon.Visible Then
            searchBox.Text = ""
        End If
    End Sub

    Private Sub searchBox_Enter(sender As Object, e As System.EventArgs) Handles searchBox.Enter
        ''PUTS WHAT WAS IN THE SEARCHBOX BACK

        If searchBox.Text = "" And findText(fnNb).Length > 0 Then
            searchBox.Text = findText(fnNb)
        End If
        If MainGrid.Rows.Count > 0 Then
            searchBox.BackColor = idleTabBackColor
            searchBox.ForeColor = gridTextColor
            ' Selecting all lets new typing replace the restored search text.
            searchBox.SelectAll()
        End If
    End Sub

    Private Sub searchBox_MouseLeave(sender As System.Object, e As System.EventArgs) Handles searchBox.MouseLeave
        Dim tb As TextBox = CType(sender, TextBox)

        ' Repeats the leave logic on pointer exit, except on SDLXLIFF tabs.
        If fnPtr(fnNb, 3) = EdTypes.wfSDLXLIFF Then
            Exit Sub
        End If

        If MainGrid.Rows.Count > 0 Then
            searchBox.BackColor = selectedTabBackColor
            tb.ForeColor = UItextColor
        End If
        If Not findPrevIcon.Visible Then
            searchBox.Text = ""
        End If
    End Sub

    Private Sub addressBox_MouseEnter(sender As System.Object, e As System.EventArgs) Handles addressBox.MouseEnter
        If fnPtr(fnNb, 3) = EdTypes.wfSDLXLIFF Then
            Exit Sub
        End If
        ' Hover uses the same idle-tab colours as focus, and the leave handlers restore the
        ' selected-tab pair.
        If MainGrid.Rows.Count > 0 Then
            addressBox.BackColor = idleTabBackColor
            addressBox.ForeColor = gridTextColor
        End If
    End Sub

    Private Sub searchBox_MouseEnter(sender As Object, e As System.EventArgs) Handles searchBox.MouseEnter
        If fnPtr(fnNb, 3) = EdTypes.wfSDLXLIFF Then
            Exit Sub
        End If

        If MainGrid.Rows.Count > 0 Then
            searchBox.BackColor = idleTabBackColor
            searchBox.ForeColor = gridTextColor
        End If
        ' Hovering also restores the last search text into an empty box, as focusing does.
        If searchBox.Text = "" And findText(fnNb).Length > 0 Then
            searchBox.Text = findText(fnNb)
        End If
    End Sub

End Class
