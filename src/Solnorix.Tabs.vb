' Rebuilds the form's top area from the current settings: it normalizes fonts and window chrome
' for the Mac or Windows mode, reopens the active file and sets its QA options, then lays out one
' tab per open file, followed by the window buttons and the address/search toolbar row. drawTabs
' uses tuFields as a scratch table. Slots 0–4 hold the tab texts, 10–14 copy fileName(z, 4), 20–24
' hold the measured widths, 30–34 hold the type labels, slot 9 collects text for measuring, and
' slots 28/29 keep running totals as strings. blockEvents is raised while controls are moved and
' cleared near the end.
Imports System.IO
Imports System.IO.Compression
Imports Microsoft.VisualBasic.ControlChars

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

#Region " Draw tabs "

    Sub drawTabs()

        ' The early exit needs all three flags set at once; any other combination redraws.
        If vbBusy And blockEvents And isPcom Then Exit Sub
        Dim zifont As Single
        Dim zs, zj, zk, zl As Integer
        Dim zcolor As Color
        Dim z, mFilterType As Integer
        Dim mSpace As Integer = 0
        Dim maxTabNb As Integer
        Dim avgWidth As Integer = 80
        Dim baseline As Integer
        Dim mtext As String = ""
        Dim shortText As String = ""
        Dim tabTooltip As String = ""

        webSourceBackHTMLColor = ""
        webTargetBackHTMLcolor = ""

        ' Handlers are detached and the browser tags cleared so the browsers start empty after the
        ' redraw.
        If isHandleTarget Then removeWebBrowserHandlers("A")
        If isHandleSource Then removeWebBrowserHandlers("A")

        WebBrowserTarget.Tag = ""
        WebBrowserSource.Tag = ""

        If QAform.IsHandleCreated Then QAform.Close()

        ' These are the default note and angle marks; the Mac branch below swaps the note marks
        ' for guillemets.
        lessThanNote = "❬"
        moreThanNote = "❭"
        lessThan = "〈"
        moreThan = "〉"
        If isMacMode = True Then

            With Me
                .ControlBox = True
                .MinimizeBox = True
                .MaximizeBox = True
                .Text = "Solnorix +Tools 0.8.5.8"
                altKey = "Cmd"
                lessThan = "〈"
                moreThan = "〉"
                lessThanNote = "«"
                moreThanNote = "»"
                ' ptFontSize is forced into 0..3 before it indexes fontSizes. If the size it picks
                ' is still outside 9..19, both fall back to index 1; for example ptFontSize = 5
                ' becomes 1.
                If ptFontSize < 0 Or ptFontSize > 3 Then ptFontSize = 1
                gridFontSize = fontSizes(ptFontSize)
                If gridFontSize < 9 Or gridFontSize > 19 Then
                    gridFontSize = fontSizes(1)
                    ptFontSize = 1
                End If
                uiFontSize = gridFontSize - 1
                ' A grid font whose first four letters match either prefix (case-insensitive) is
                ' replaced, and the UI font then follows the grid font.
                If InStr(1, "Taho,Sego", Mid(gridFontName, 1, 4), vbTextCompare) > 0 Then gridFontName = "Arial Unicode MS"
                uiFontName = gridFontName
                gloArrow = " >> "
            End With

        Else

            With Me
                uiFontSize = winUIfontSize
                uiFontName = winUIfontName
                gridFontSize = winGridFontSize
                gridFontName = winGridFontName
                ' A font name shorter than two characters resets both the grid and UI fonts, and
                ' the reset is written back to the win* settings.
                If Len(gridFontName) < 2 Then
                    gridFontName = "Segoe UI"
                    winGridFontName = gridFontName
                    uiFontName = "Tahoma"
                    winUIfontName = uiFontName
                End If
                ' Sizes outside 9..19 are reset, and the default is persisted too, so the next
                ' call sees a valid value.
                If uiFontSize < 9 Or uiFontSize > 19 Then uiFontSize = 10 : winUIfontSize = 10
                If gridFontSize < 9 Or gridFontSize > 19 Then gridFontSize = 11 : winGridFontSize = 11
                gloArrow = " ⮞ "

                .ControlBox = False
                .MinimizeBox = False
                .MaximizeBox = False
                .Text = ""
            End With
        End If
        ' The angle marks are appended only when missing, so repeated redraws don't grow the list.
        If InStr(ListOfAllPunctuationAndSpecials, lessThan) = 0 Then ListOfAllPunctuationAndSpecials = ListOfAllPunctuationAndSpecials & lessThan & moreThan
        ' uiRatio scales the icon fonts below; for example a UI size of 12 gives 1.2, so the
        ' minimize glyph becomes 18 points.
        uiRatio = uiFontSize / 10
        boxLineHeight = 0
        hl.Width = 0

        DataGridView1.DefaultCellStyle.BackColor = Color.White
        setGridColor()

        resetControls(Me)

        ' Restyles tButton1 through tButton14 with a font two points below the UI size.
        For z = 1 To 14
            With Controls("tButton" & z)
                .Font = New System.Drawing.Font(uiFontName, uiFontSize - 2, FontStyle.Regular)
                .BackColor = Color.Silver
                .ForeColor = Color.Black
            End With
        Next

        gridLabelTestSize.Font = uiFont
        gridLabelTestSize.AutoSize = True
        catLabelTestSize.Font = catFont
        catLabelTestSize.AutoSize = True
        catLabelTestSize.Image = Nothing
        catLabelTestSize.Padding = New Padding(2)
        catLabelTestSize.Height = 23
        gridLabelTestSize.Height = 23
        webTestBox.Font = New System.Drawing.Font(gridFontName, gridFontSize + 1, FontStyle.Regular)
        webTestBox.Padding = New Padding(0, 0, 0, 0)

        Timer1.Stop()
        timerIsStarted = False
        WebBrowserSource.Visible = False
        WebBrowserTarget.Visible = False
        ' Events stay blocked while controls are resized and moved; they are released again after
        ' the toolbar row is placed.
        blockEvents = True

        If windowIsMaximized Then
            Me.WindowState = FormWindowState.Maximized
        Else
            Me.WindowState = FormWindowState.Normal
            Me.Width = formWidth
            Me.Height = formHeight
        End If

        ' fnNb must be 0..5 before it indexes the per-file arrays; it is narrowed again against
        ' nbrTabs further down.
        If fnNb < 0 Or fnNb > 5 Then fnNb = 0

        suspendDisplay = False
        vbBusy = False
        For z = 0 To 5
            dataBlockCache(z) = ""
        Next
        ' The shared data block survives only when a filter is applied or the active file's type
        ' is 5.
        If FilterIsApplied(fnNb) < 1 And fnPtr(fnNb, 3) <> 5 Then dataBlock = ""

        FileEditorTools.closeBinaryFile()
        ' A name containing three backslashes is not reopened. Otherwise the file is reopened and
        ' its type guessed, and a busformReturn of 2 marks a failure, which clears the type and
        ' name so the tab shows as empty.
        If InStr(fileName(fnNb, 0), "\\\") = 0 Then
            flObject(fnNb).bStatus = 0
            FileEditorTools.openBinaryFile(False)
            startEntryTag = ""
            busformReturn = 0
            guessFileType()
            If busformReturn <> 2 Then grabFileDetails()
            If busformReturn = 2 Then fnPtr(fnNb, 3) = 0 : fileName(fnNb, 0) = "" : REM close file on error
        End If

        ' The list is searched for each two-letter code, and a match on either the target or the
        ' source language turns proper-name checking off.
        If Len(flObject(fnNb).bTrgLng) = 2 Then
            If InStr(",de,lb,et,fi,lt,lv,", flObject(fnNb).bTrgLng) + InStr(",de,lb,et,fi,lt,lv,", flObject(fnNb).bSrcLng) > 0 Then REM German, Luxembourgish, Estonian, Finnish, Lithuanian, Latvian = no capitals for names
                qaVerifyProperNames = False

            End If
        End If

        ' Proper-name checking is also turned off when either language family is above 1, whatever
        ' the language codes.
        If SourceLanguageFamily > 1 Or targetLanguageFamily > 1 Then
            qaVerifyProperNames = False
        End If

        savedEOF = flObject(fnNb).bFileLenChars

        '  Clean the edit boxes and the labels
        MainGrid.Left = reZoom(19)

        addressBox.BackColor = selectedTabBackColor
        ToolStripStatusLabel1.BackColor = selectedTabBackColor
        ToolStripStatusLabel3.BackColor = selectedTabBackColor
        ToolStripStatusLabel1.ForeColor = UItextColor
        ToolStripStatusLabel2.ForeColor = UItextColor
        ToolStripStatusLabel3.ForeColor = UItextColor

        ToolStripStatusLabel1.BorderStyle = BorderStyle.None
        ToolStripStatusLabel2.BorderStyle = BorderStyle.None

        searchBox.BackColor = selectedTabBackColor
        iconFileProperties.BackColor = selectedTabBackColor
        iconFileProperties.ForeColor = UItextColor
        findPrevIcon.BackColor = selectedTabBackColor
        findNextIcon.BackColor = selectedTabBackColor
        findCaseIcon.BackColor = selectedTabBackColor
        findWholeIcon.BackColor = selectedTabBackColor
        Me.BackColor = selectedTabBackColor
        gridLabelTestSize.Font = New System.Drawing.Font(uiFontName, uiFontSize, FontStyle.Regular)

        ' These arrays are only grown, never shrunk; ReDim without Preserve drops their old
        ' contents.
        If zh.Length < 10 Then ReDim zh(10)
        If nbrTabs < 1 Then nbrTabs = 1
        ' fnNb is checked against nbrTabs after nbrTabs is capped at 5.
        If nbrTabs > 5 Then nbrTabs = 5
        ' The order matters: a count capped at 5 leaves fnNb valid only when it is below that
        ' count, otherwise the first tab is selected.
        If fnNb >= nbrTabs Then fnNb = 0
        For z = 0 To MainGrid.Columns.Count - 1
            MainGrid.Columns(z).HeaderText = " "
        Next

        ' The loop writes tuFields up to slot 34, so shorter arrays are regrown.
        If tuFields.Length < 50 Then ReDim tuFields(50)
        For z = 0 To nbrTabs - 1

            tabTooltip = ""

            ' Only the selected tab starts from its stored type. The others start at -1 so their
            ' type is inferred from the name below.
            If fnPtr(z, 3) <> 0 And z = fnNb Then
                mFilterType = fnPtr(z, 3)
            Else
                mFilterType = -1
            End If

            ' A name counts as a server address only if it holds "@" and then "://". In that case
            ' zk ends at the "://" position; otherwise it is 0.
            zk = InStr(fileName(z, 0), "@")
            If zk > 0 Then zk = InStr(fileName(z, 0), "://")

            If zk < 1 Then ' means this is a path to an ordinary file
                ' For a local file the tab shows the text after the last separator and the tooltip
                ' shows the full path; for example "C:\docs\a.tmx" becomes "a.tmx".
                zk = InStrRev(fileName(z, 0), folderSeparator)
                If zk > 0 Then tuFields(z) = Mid(fileName(z, 0), zk + 1) Else tuFields(z) = fileName(z, 0)
                tuFields(10 + z) = fileName(z, 4)
                tabTooltip = fileName(z, 0)
            Else
                tabTooltip = Mid(fileName(z, 0), zk + 3)
                zk = InStr(tabTooltip, "@") : REM find the end of username/password
                zl = InStr(tabTooltip, ":") : REM find the delimiter of username/password
                If zl > 0 And zl < zk Then tabTooltip = Mid(tabTooltip, 1, zl - 1) & Mid(tabTooltip, zk)
                FileEditorTools.truncateStr(tabTooltip, ":", vbBinaryCompare, 0)
                tuFields(z) = tabTooltip : REM remove the username/password
                tuFields(10 + z) = ""
                ' The full-address tooltip from above is replaced by a shortened form of at most
                ' 80 characters.
                tabTooltip = shortPathFile(fileName(z, 0), 80)
            End If

            ' mtext is fileName(z, 4) for local files and empty for server files, so the
            ' TMX/TBX/tmp tests below can only match local entries.
            mtext = tuFields(10 + z)

            zk = InStr(fileName(z, 0), "@")
            ' As above, a name goes to the server branch only when it holds both "@" and "://".
            If zk > 0 Then zk = InStr(fileName(z, 0), "://")
            If zk = 0 Then

                zk = InStrRev(fileName(z, 0), ".")
                zl = 0 : REM A local file

                ' Mid from the dot keeps the dot, so ".xlf" is found inside the comma list. The
                ' length test skips a name that ends in a dot or has a single character after it.
                If zk > 0 And zk < fileName(z, 0).Length - 1 Then zl = InStr(1, ",.txlf,.xlf,.xliff,.sdlxliff,", Mid(fileName(z, 0), zk))
                ' With no dot, zk becomes 1 so Mid gets a valid start; the zk > 1 test below then
                ' keeps such names from matching ".ptxlf".
                If zk = 0 Then zk = 1

                If zl > 0 Then
                    tuFields(30 + z) = "Oasis XLIFF"
                    mFilterType = 5
                End If

                ' ".ptxlf" overrides the XLIFF label set just before, and zl is reset to 0.
                If InStr(1, ".ptxlf,", Mid(fileName(z, 0), zk)) > 0 And zk > 1 Then
                    tuFields(30 + z) = "Ms-Word"
                    zl = 0
                    mFilterType = 5
                End If

                ' These tests run in order, and a later match replaces the label and type set by
                ' an earlier one.
                If InStr(1, mtext, ".tmx", vbTextCompare) > 0 Then
                    tuFields(30 + z) = "Oasis TMX"
                    mFilterType = 3
                End If

                If InStr(1, mtext, ".tbx", vbTextCompare) > 0 Then
                    tuFields(30 + z) = "Oasis TBX"
                    mFilterType = 4
                End If

                If InStr(1, mtext, ".tmp", vbTextCompare) > 0 Then tuFields(30 + z) = "Clipboard"
                ' The fallbacks apply only when no label has been set yet. Types 2 and 1 keep
                ' their WFC labels, and any other type becomes a TXT tab of type 1.
                If mFilterType = 2 And Len(tuFields(30 + z)) < 2 Then tuFields(30 + z) = "WFC Glo" : mFilterType = 2
                If mFilterType = 1 And Len(tuFields(30 + z)) < 2 Then tuFields(30 + z) = "WFC TM" : mFilterType = 1
                If Len(tuFields(30 + z)) < 1 Then tuFields(30 + z) = " TXT file" : mFilterType = 1
            Else '  That's a file on a server

                ' On a server, type 7 keeps the glossary label, and anything still unlabelled
                ' becomes a TM of type 6.
                If mFilterType = 7 Then tuFields(30 + z) = "WFS Glo" : mFilterType = 7
                If Len(tuFields(30 + z)) < 1 Then tuFields(30 + z) = "WFS TM" : mFilterType = 6
            End If

            ' And binds tighter than Or. The inferred type is stored for every other tab with a
            ' known type, and for any tab whose stored type is 0, so a nonzero type on the
            ' selected tab is never overwritten.
            If z <> fnNb And mFilterType <> -1 Or fnPtr(z, 3) = 0 Then fnPtr(z, 3) = mFilterType

            ' The "W" added per tab gives each name a little extra room when the total is measured
            ' below.
            tuFields(9) &= tuFields(z) & "W" : REM for textCharWidth

            ' Widths are measured with the UI-font test label, capped at 600. Each tab gets 8
            ' extra pixels, and slot 29 keeps a running total stored as a string.
            zk = getTestSize(tuFields(z), gridLabelTestSize, -1, 600).Width
            tuFields(20 + z) = zk + 8 : REM This line sets the total width of each TAB
            tuFields(29) = zk + Val(tuFields(29)) : REM this is the total width of text in tabs
        Next

        textCharWidth = getTestSize(tuFields(9), gridLabelTestSize, -1, 600).Width

        maxTabNb = nbrTabs
        If maxTabNb < 1 Then maxTabNb = 1
        zs = 40
        If noIconsOnTabs Then zs = 10 Else zs = 40
        ' The room left for tab text is the client width minus a per-tab allowance for the icon
        ' (40, or 10 without icons), minus 27, minus the toolbar reserve. For example, a width of
        ' 1200 with 3 tabs and reZoom(135) = 135 gives 918, so avgWidth is 306.
        mSpace = ClientSize.Width - maxTabNb * zs - 27 - reZoom(135)

        If mSpace < 20 Then mSpace = 20
        avgWidth = mSpace / maxTabNb

        tuFields(9) = "" : REM for textCharWidth
        ' Up to seven shrink passes run while the measured text is wider than the available space;
        ' z stays 0 when no tab is wider than avgWidth, and that ends the passes.
        For zs = 1 To 7
            If textCharWidth < mSpace Then Exit For
            tuFields(9) = "" : REM for textCharWidth
            z = 0
            For zk = 0 To nbrTabs - 1
                If textCharWidth < mSpace Then Exit For
                zl = safeIntVal(tuFields(zk + 20))
                If zl > avgWidth Then
                    ' The ellipsis from an earlier pass is removed before the name is cut again,
                    ' so the markers don't pile up.
                    FileEditorTools.ReplaceIfFound(tuFields(zk), " … ", "", vbBinaryCompare)
                    If tuFields(zk) Is Nothing Then tuFields(zk) = ""
                    ' The text is cut to its first 40% and its tail starting at position len − zl.
                    ' For example, 30 characters give zl = 12 and z = 18, so 12 chars + " … " + 13
                    ' chars. Names under 17 characters are left as they are.
                    zl = tuFields(zk).Length * 0.4
                    z = tuFields(zk).Length - zl
                    If zl > 6 Then tuFields(zk) = Mid(tuFields(zk), 1, zl) & " … " & Mid(tuFields(zk), z)
                    zl = getTestSize(tuFields(zk), gridLabelTestSize, -1, 600).Width
                    tuFields(20 + zk) = zl + 8
                End If
                tuFields(9) &= tuFields(zk)
                tuFields(28) = zl + Val(tuFields(28)) : REM this is the total width of text in tabs
            Next
            If z > 0 Then textCharWidth = getTestSize(tuFields(9), gridLabelTestSize, -1, 600).Width Else Exit For
        Next
        tuFields(9) = "" : REM for textCharWidth

        ' Any tab still wider than avgWidth shows its type label without the first word instead,
        ' for example "Oasis XLIFF" becomes "XLIFF" and " TXT file" becomes "TXT file". No 8-pixel
        ' margin is added here.
        For zk = 0 To nbrTabs - 1
            If textCharWidth < mSpace Then Exit For
            If Val(tuFields(20 + zk)) > avgWidth Then
                zl = InStr(tuFields(30 + zk), " ")
                If zl > 0 Then tuFields(zk) = Mid(tuFields(30 + zk), zl + 1)
                z = getTestSize(tuFields(zk), gridLabelTestSize, -1, 600).Width
                tuFields(20 + zk) = z
            End If
        Next
        textCharWidth = getTestSize(tuFields(9), gridLabelTestSize, -1, 600).Width

        ' The same replacement runs again after textCharWidth has been re-measured.
        For zk = 0 To nbrTabs - 1
            If textCharWidth < mSpace Then Exit For
            If Val(tuFields(20 + zk)) > avgWidth Then
                zl = InStr(tuFields(30 + zk), " ")
                If zl > 0 Then tuFields(zk) = Mid(tuFields(30 + zk), zl + 1)
                z = getTestSize(tuFields(zk), gridLabelTestSize, -1, 600).Width
                tuFields(20 + zk) = z
            End If
        Next

        ' On Windows the title bar is hidden, so minimize, maximize and close are drawn from the
        ' right edge leftward, each reZoom(36) wide. On Mac the system buttons are used instead
        ' and these are hidden.
        If Not isMacMode Then

            avgWidth = reZoom(36)
            baseline = reZoom(28)
            zs = ClientSize.Width - avgWidth - 2
            setCtrl(iconClose, -2, zs, avgWidth, baseline + 2, "✕", "", 0)
            If isMacMode Then iconClose.Text = "x"
            iconClose.BringToFront()
            zs = zs - iconClose.Width
            setCtrl(iconMax, -2, zs, avgWidth, baseline + 2, "☐", "", 0)
            iconMax.BringToFront()
            zs = zs - iconMax.Width
            setCtrl(iconMin, -2, zs, avgWidth, baseline, "–", "", 0)
            iconMin.BringToFront()
            iconMin.BackColor = idleTabBackColor
            iconMax.BackColor = idleTabBackColor
            iconClose.BackColor = idleTabBackColor

            iconMin.Font = New System.Drawing.Font(uiFontName, 15 * uiRatio, FontStyle.Regular)
            iconMin.ForeColor = UItextColor
            iconMax.Font = New System.Drawing.Font(uiFontName, 14 * uiRatio, FontStyle.Regular)
            iconMax.ForeColor = UItextColor
            If isMacMode Then
                zifont = 15 * uiRatio
            Else
                zifont = 12.5 * uiRatio
            End If

            iconClose.Font = New System.Drawing.Font(uiFontName, zifont, FontStyle.Regular)
            iconClose.ForeColor = UItextColor

        Else

            iconClose.Visible = False
            iconMin.Visible = False
            iconMax.Visible = False
        End If

        ' The shortcut hints use altKey, which the Mac branch sets to "Cmd".
        ToolTip1.SetToolTip(tButton1, "Start translation / Next segment (" & altKey & "+Down)")
        ToolTip1.SetToolTip(tButton3, "Expand/Shrink re-segment (" & altKey & "+PgUp)")
        ToolTip1.SetToolTip(tButton4, "Delete target segment (Ctrl+" & altKey & "+X)")
        ToolTip1.SetToolTip(tButton5, "End translation (" & altKey & "+End or Escape)")
        ToolTip1.SetToolTip(tButton6, "Concordance (Ctrl+" & altKey & "+C)")
        baseline = reZoom(36)
        zs = MainGrid.Left
        For z = 0 To nbrTabs - 1

            ' The selected tab takes the toolbar color so it visually joins the row beneath; the
            ' other tabs take the idle color.
            If z = fnNb Then zcolor = selectedTabBackColor Else zcolor = idleTabBackColor

            With Controls("tabLabel" & z)

                .AutoSize = True

                If InStr(tuFields(z), "\\\") > 0 Then tuFields(z) = "    "

                ' The leading padding depends on the UI size: 12 spaces below 10, 8 from 10 to 14,
                ' 5 above 14, and 1 when tab icons are off.
                If uiFontSize < 10 Then zj = 12 Else zj = 8
                If uiFontSize > 14 Then zj = 5
                If noIconsOnTabs Then zj = 1
                tabLabel0.TextAlign = ContentAlignment.MiddleLeft
                ' The padded text is wrapped in dots so AutoSize counts the trailing spaces. After
                ' the width is recorded, the label shows the text without the first dot and the
                ' last seven characters; that leaves four trailing spaces, and the extra width
                ' gives the tab's "x" button room.
                shortText = "." & StrDup(zj, " ") & tuFields(z) & StrDup(10, " ") & "."
                .Font = New Font(uiFontName, uiFontSize, FontStyle.Regular)
                .Text = shortText
                avgWidth = .Width
                .AutoSize = False
                .Text = Mid(shortText, 2, shortText.Length - 8)
                .BackColor = zcolor
                .ForeColor = UItextColor
                .Height = baseline
                ' When another tab is selected, the first tab is moved right and narrowed by one
                ' pixel.
                If fnNb > 0 And z = 0 Then
                    .Width = avgWidth - 1
                    .Left = zs + 1 : REM don't hide the reduced viewer button
                Else
                    .Width = avgWidth
                    .Left = zs
                End If
                .Top = 0

                ' A one-pixel gap follows each tab except the tab just before the selected one and
                ' the selected tab itself, so the selected tab sits flush against both of them.
                If (z < fnNb - 1 Or z > fnNb) And z < nbrTabs Then zs = zs + (avgWidth + 1) Else zs = zs + avgWidth
                .Visible = True
                ' Only labels 0–4 get an icon for the tab's stored file type.
                Select Case z
                    Case 0
                        setTabIcon(Me.tabLabel0, fnPtr(z, 3))
                    Case 1
                        setTabIcon(Me.tabLabel1, fnPtr(z, 3))
                    Case 2
                        setTabIcon(Me.tabLabel2, fnPtr(z, 3))
                    Case 3
                        setTabIcon(Me.tabLabel3, fnPtr(z, 3))
                    Case 4
                        setTabIcon(Me.tabLabel4, fnPtr(z, 3))
                End Select
                ToolTip1.SetToolTip(Controls(.Name), tuFields(30 + z))
                ' After the loop, endOfTabs holds the right edge of the last tab plus 2; the
                ' separator strip below uses it.
                endOfTabs = .Left + .Width + 2

            End With

            ' Each tab's "x" sits inside the right end of its label. Its foreground equals its
            ' background, so with these colors the "x" doesn't show.
            With Controls("tabX" & z)

                .Width = reZoom(24)
                .Height = baseline - reZoom(6)

                If fnNb > 0 Then
                    .Left = zs - reZoom(27)
                Else
                    .Left = zs - reZoom(26)
                End If

                .Top = 3
                .BackColor = zcolor
                .ForeColor = zcolor
                .Text = "x"
                .Font = New Font(uiFontName, uiFontSize + 1, FontStyle.Regular)
                .Visible = True
                .BringToFront()
            End With
        Next

        ' After the loop z equals nbrTabs, so the next button becomes the "+" after the last tab
        ' and all higher ones are hidden. With five tabs the loop runs zero times and no "+"
        ' appears.
        For zj = z To 4
            With Controls("tabX" & zj)

                .BackColor = idleTabBackColor
                .ForeColor = UItextColor
                .Height = baseline - reZoom(6)
                .Top = 3

                If zj = z Then
                    .Width = reZoom(34)
                    .Text = "+"
                    .Left = zs + 2
                    .Visible = True
                    .Font = New Font(uiFontName, uiFontSize + 2, FontStyle.Regular)
                    .BringToFront()
                Else
                    .Width = reZoom(24)
                    .Visible = False
                    .Text = "x"
                    .Font = New Font(uiFontName, uiFontSize + 1, FontStyle.Regular)
                End If
            End With
        Next

        ' avgWidth is reused here as the top of the toolbar row, just under the tabs.
        avgWidth = tabLabel0.Top + tabLabel0.Height + reZoom(10)
        zs = ClientSize.Width - reZoom(28)
        ToolStripStatusLabel1.Width = zs * 0.8
        ToolStripStatusLabel1.Height = reZoom(19)
        ToolStripStatusLabel2.Height = reZoom(19)
        z = avgWidth - reZoom(4)
        setCtrl(iconHamburger, z, zs, -28, -31, "☰", "Main menu", 0)

        iconHamburger.Font = New System.Drawing.Font(uiFontName, 14 * uiRatio, FontStyle.Regular)
        iconHamburger.BackColor = selectedTabBackColor
        iconHamburger.ForeColor = UItextColor

        setCtrl(iconBrowse, avgWidth - 3, -18, -24, -21, "📂", "(Ctrl+O) Browse your local disk to open a file", 0)
        If isMacMode Then
            iconBrowse.Text = "1"
            iconBrowse.Font = New System.Drawing.Font("Wingdings", 12 * uiRatio, FontStyle.Regular)
        Else
            iconBrowse.Font = New System.Drawing.Font(uiFontName, (12 * uiRatio))
        End If
        iconBrowse.ForeColor = UItextColor
        zs = iconBrowse.Left + iconBrowse.Width + reZoom(6)
        iconBrowse.Visible = (nbrTabs > 0)
        baseline = reZoom(21)
        ' z reserves the width of five small icons plus a margin, and the address box gets 55% of
        ' what remains. With reZoom as identity, z = 5·21 + 8 = 113.
        z = 5 * reZoom(21) + reZoom(8)
        mSpace = ClientSize.Width - zs - z
        setCtrl(addressBox, avgWidth + 1, zs, 0.55 * mSpace, baseline, fileName(fnNb, 0), "", 1)
        addressBox.ScrollBars = ScrollBars.None
        addressBox.ForeColor = UItextColor
        blockEvents = True
        zs = addressBox.Left + addressBox.Width
        ' The search box takes the rest of the row, less the icon reserve and 32 more pixels.
        mSpace = ClientSize.Width - zs - z - reZoom(32)
        setCtrl(searchBox, avgWidth + 1, zs, mSpace, baseline, findText(fnNb), "", 1)
        searchBox.ForeColor = UItextColor
        searchBox.BackColor = selectedTabBackColor
        searchBox.ScrollBars = ScrollBars.None
        searchBox.TextAlign = HorizontalAlignment.Right
        zs = searchBox.Left + searchBox.Width + 2
        setCtrl(findNextIcon, avgWidth + 2, zs, -21, baseline, "V", "Find Next (Ctrl+Down)", 0)
        findNextIcon.ForeColor = UItextColor
        zs = zs + findNextIcon.Width
        setCtrl(findPrevIcon, avgWidth + 2, zs, -21, baseline, "Λ", "Find previous (Ctrl+Up)", 0)
        findPrevIcon.ForeColor = UItextColor
        zs = zs + findPrevIcon.Width
        setCtrl(findCaseIcon, avgWidth + 2, zs, -21, baseline, "aA", "Case-sensitive search", 0)
        findCaseIcon.ForeColor = UItextColor
        zs = zs + findCaseIcon.Width
        setCtrl(findWholeIcon, avgWidth + 2, zs, -21, baseline, "|a|", "Search whole words", 0)
        findWholeIcon.ForeColor = UItextColor
        zs = zs + (findWholeIcon.Width - 6)
        ' Both find toggles show the selected tab's own settings; case sensitivity is shown as on
        ' when findCase is 0.
        setFindIcon(findCaseIcon, findCase(fnNb) = 0)
        setFindIcon(findWholeIcon, findWW(fnNb))
        z = avgWidth - reZoom(4)
        setCtrl(searchIcon, z, zs, -21, baseline, "⇄", "Find-replace (Ctrl+H)", 0)
        searchIcon.Font = New Font(uiFontName, CSng(uiFontSize * 1.5), FontStyle.Regular)
        ' The replace icon is positioned but kept hidden.
        searchIcon.Visible = False
        searchIcon.ForeColor = UItextColor

        gridEditBox.ForeColor = Color.Black
        gridEditBox.BackColor = Color.White

        blockEvents = False

        findNextIcon.Font = New Font(uiFontName, uiFontSize - 1, FontStyle.Regular)
        findPrevIcon.Font = New Font(uiFontName, uiFontSize - 1, FontStyle.Regular)
        findNextIcon.BackColor = selectedTabBackColor
        findPrevIcon.BackColor = selectedTabBackColor
        findCaseIcon.BackColor = selectedTabBackColor
        findWholeIcon.BackColor = selectedTabBackColor

        ' The separator strip spans from the first tab to endOfTabs in the selected color and is
        ' sent behind the labels.
        With tabSeps
            .Top = 4
            .Height = tabLabel0.Height - reZoom(8)
            If fnNb = 0 And z > 0 Then .Left = tabLabel0.Left Else .Left = tabLabel0.Left - 1
            If fnNb = nbrTabs - 1 Then .Width = endOfTabs - tabLabel0.Left - 1 Else .Width = endOfTabs - tabLabel0.Left
            .BackColor = selectedTabBackColor
            .Text = ""
            .Visible = True
            .SendToBack()
        End With

        ' A full-width idle-colored strip is sent to the very back as the background of the tab
        ' row.
        With tabBack
            .Top = 0
            .Left = 2
            .Width = ClientSize.Width
            .Height = tabLabel0.Height
            .BackColor = idleTabBackColor
            .Text = ""
            .Visible = True
            .SendToBack()
        End With

        iconMin.BackColor = idleTabBackColor
        iconMax.BackColor = idleTabBackColor
        iconClose.BackColor = idleTabBackColor
        ' With fewer than five tabs, the "+" button is reset to the idle color.
        If nbrTabs < 5 Then Controls("tabX" & nbrTabs).BackColor = idleTabBackColor

        textCharWidth = 0

        ' The test label returns to the grid font so later measurements elsewhere use the grid
        ' font again.
        gridLabelTestSize.Font = gridFont
    End Sub
#End Region

End Class
