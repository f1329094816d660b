' Handles the tab bar, the window buttons, the search box with its text matcher, and opening a
' file into the current tab slot fnNb. Most per-tab state lives in arrays indexed by fnNb, such as
' fileName, fnPtr, findText and flObject. Opening runs from iconBrowse_Click through
' browseOpenFile to userOpensFile, which checks the extension, rejects files already in use and
' sets the slot's fnPtr entries; DOCX files first pass through the busForm dialogs and are named
' after their extracted XLIFF. Any rejection calls doNotOpenFile, which steps nbrTabs and fnNb
' back. Searching runs from searchBox_KeyUp, which stores findText(fnNb) and calls searchInFile or
' searchBack; FoundText is the matcher. Most handlers call HideModeless first, which closes
' whatever modelessFormRunning records.
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns the 1-based position of findText(fnNb) in theText, starting at iOffset, or 0 when
    ''' there is no acceptable hit. Inside the loop a rejected hit is marked by making it negative,
    ''' and the next pass resumes at its absolute value plus 1. For example, a hit at 7 that fails
    ''' the whole-word test becomes -7, and the search resumes at 8. A 0 from InStr ends the loop
    ''' and is returned as is.
    ''' </summary>
    Public Function FoundText(ByRef theText As String, Optional ByVal iOffset As Integer = 1, Optional ByVal adjustUTF8 As Boolean = False) As Integer
        If theText.Length < findText(fnNb).Length Then Return 0
        ' This is the valid start range. With a text of 10 characters and a pattern of 3, the last
        ' possible start is 8, so an iOffset of 9 returns 0.
        If iOffset < 1 Or iOffset > theText.Length - findText(fnNb).Length + 1 Then Return 0
        If InStr(findText(fnNb), vbTab) > 0 Then
            ' A pattern that contains a tab is searched from position 1 whatever iOffset was. It
            ' also skips the whole-word, line-validity and UTF-8 steps below.
            iOffset = InStr(1, theText, findText(fnNb), findCase(fnNb))
            If iOffset > 1 Then
                If InStr(iOffset - 1, theText, findText(fnNb), findCase(fnNb)) < iOffset - 1 Then iOffset = 0
                If InStr(iOffset - 1, theText, findText(fnNb), findCase(fnNb)) = 0 Then iOffset = 0
            End If
            Return iOffset
        End If
        Do While iOffset > 0
            ' The compare method in findCase(fnNb) decides whether the match is case-sensitive.
            iOffset = InStr(iOffset, theText, findText(fnNb), findCase(fnNb))
            If iOffset = 0 Then Exit Do
            'check whole word
            If findWW(fnNb) Then
                If iOffset > 1 Then
                    ' The character before the hit must appear in LeftWordBorder. A hit at
                    ' position 1 has no character before it, so it passes this test.
                    If InStr(LeftWordBorder, Mid(theText, iOffset - 1, 1)) = 0 Then
                        iOffset *= -1
                    End If
                End If
                ' A hit that ends on the last character makes Mid return an empty string. InStr
                ' reports an empty string as found, so the end of the text counts as a right
                ' border.
                If iOffset > 0 And iOffset < Len(theText) Then
                    If InStr(RightWordBorder, Mid(theText, iOffset + Len(findText(fnNb)), 1)) = 0 Then
                        iOffset *= -1
                    End If
                End If
            End If
            'fix for line at pointer
            If iOffset > 0 And fnPtr(fnNb, 5) > 0 Then
                If Not lineAtPointerIsValid(theText, iOffset) Then
                    ' On an invalid line, the next occurrence is looked up from two characters
                    ' further on, and the result is negated so the loop resumes one past it. When
                    ' no further occurrence exists, the result is 0 and the function returns 0.
                    iOffset = -InStr(iOffset + 2, theText, findText(fnNb), findCase(fnNb))
                End If
            End If
            If iOffset > 0 Then
                ' For files whose bUnicode is 3, the position can be shifted by diffUTF16toUTF8.
                ' That function is given the first iOffset characters of dataBlock, not of
                ' theText.
                If flObject(fnNb).bUnicode = 3 And adjustUTF8 Then iOffset += diffUTF16toUTF8(Mid(dataBlock, 1, iOffset))
                Exit Do
            Else
                ' At this point iOffset is either 0, meaning not found, or negative, meaning
                ' rejected. Only 0 ends the search.
                If iOffset > -1 Then Exit Do
            End If
            iOffset = Math.Abs(iOffset) + 1
        Loop
        Return iOffset
    End Function

    ''' <summary>
    ''' Returns True unless the pointer sits between a start tag and an end tag and
    ''' lineStatusAndSplit rejects that entry. Every case where no complete entry can be framed
    ''' counts as valid.
    ''' </summary>
    Public Function lineAtPointerIsValid(ByRef theText As String, ByVal thePointer As Integer) As Boolean

        'is thePointer in some line?
        Dim revS As Integer = posRevStartTag(theText, thePointer)
        If revS = 0 Then Return True
        Dim e As Integer = posEndTag(theText, thePointer)
        ' A missing end tag, or one closer than 6 characters to the start tag, is treated as a
        ' valid line.
        If e = 0 Or e < revS + 6 Then Return True
        ' Passes the entry from the start tag up to the end tag, plus the end tag's length and two
        ' more characters. Only a status of 1 is accepted.
        If lineStatusAndSplit(Mid(theText, revS, e - revS + endEntryTag.Length + 2), True) = 1 Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Search box keys work as follows. Escape cancels highlighting. Enter starts a new search from
    ''' the current block. Ctrl+N or Ctrl+Down finds the next match, and Ctrl+P or Ctrl+Up finds the
    ''' previous one. Any other key is ignored.
    ''' </summary>
    Private Sub searchBox_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles searchBox.KeyUp
        Dim doFind = 0
        Dim s As String = ""
        HideModeless()
        If e.KeyCode = Keys.Escape Then
            e.SuppressKeyPress = True
            ' fnPtr(fnNb, 11) is the find-active flag. emptyWindow reads it to decide whether the
            ' find icons are shown.
            fnPtr(fnNb, 11) = 0
            DGV_KeyDown(MainGrid, New System.Windows.Forms.KeyEventArgs(Keys.Escape))
            setActiveControl()
            Exit Sub
        End If

        If e.Control Then
            If e.KeyCode = Keys.N Or e.KeyCode = Keys.Down Or e.KeyCode = Keys.Up Or e.KeyCode = Keys.P Then doFind = 1
        End If
        ' Plain Enter passes on its own. Down, Up, N and P pass only with Ctrl held.
        If doFind = 0 And Not e.KeyCode = Keys.Enter Then Exit Sub
        If MainGrid.Visible = False Then Exit Sub
        If MainGrid.Rows.Count < 1 Then Exit Sub
        utf8Search = ""
        s = Trim(searchBox.Text)
        If Len(s) < 1 Then
            displayEditorPage(True, False)
            Exit Sub
        End If

        ' Text that contains the magnifier glyph is treated as no query, and the editor page is
        ' redisplayed instead.
        If InStr(s, "🔍") > 0 Then
            displayEditorPage(True, False)
            Exit Sub
        End If
        findText(fnNb) = s
        findText(fnNb) = findText(fnNb)
        ' searchWords is split on tabs only the first time. After that, only element 0 is replaced
        ' with the new query, and any later elements stay.
        If searchWords Is Nothing Then
            searchWords = Split(findText(fnNb), vbTab)
        Else
            searchWords(0) = findText(fnNb)
        End If
        MainGrid.Refresh()

        If e.KeyCode = Keys.Enter Then
            ' Enter clears fnPtr(fnNb, 0) and fnPtr(fnNb, 1), so the new search does not continue
            ' from an earlier one.
            fnPtr(fnNb, 0) = 0
            fnPtr(fnNb, 1) = 0
        End If

        'default is next occurrence
        If e.KeyCode = Keys.N Or e.KeyCode = Keys.Down Or e.KeyCode = Keys.Enter Then
            e.SuppressKeyPress = True
            If e.KeyCode = Keys.Enter Then
                ' A new search starts at one less than the file's current block pointer.
                findPosInFile = flObject(fnNb).bBlockPointer - 1
                searchInFile("")
            Else
                searchInFile(" again")
            End If
            ' Success is judged from the status label text. Only a found result shows the help
            ' note and turns on the find-active flag.
            If InStr(ToolStripStatusLabel1.Text, "was not found") = 0 Then
                showHelp(18, "Finding text (Ctrl+F)", "Found text is highlighted.~~" & "To cancel a search and the associated highlights, click in the search bar, press Escape", MsgBoxStyle.OkOnly, "")
                fnPtr(fnNb, 11) = 1
            End If
        End If

        'previous occurrence?
        If e.KeyCode = Keys.Up Or e.KeyCode = Keys.P Then
            e.SuppressKeyPress = True
            fnPtr(fnNb, 11) = 1
            searchBack(" again")
        End If
        setActiveControl()

    End Sub

    ''' <summary>
    ''' Shows or hides the control named "tabX" followed by i, and brings it to the front when
    ''' shown. Nothing happens while blockEvents is set.
    ''' </summary>
    Public Sub tabXEnter(ByVal i As String, ByVal isEnter As Boolean)
        If blockEvents Then Exit Sub
        With Me.Controls("tabX" & i)
            .Visible = isEnter
            If isEnter Then .BringToFront()
        End With
    End Sub
    Private Sub tabXMouseEnter(sender As Object, e As EventArgs) Handles tabX0.MouseEnter, tabX1.MouseEnter, tabX2.MouseEnter, tabX3.MouseEnter, tabX4.MouseEnter
        ' If label IS tabX, fade it in. If it's a "tabLabel" label, reveal its "tabX"
        If isFormMouseDown Then
            'this happens sometimes when the user drags label from tab bar to moves pane
            isFormMouseDown = False
            originalMouseOffset.X = -9999
            Exit Sub
        End If

        With CType(sender, Label)
            ' visibleTabX is left set only when the X label's text has no "x". tabXMouseLeave
            ' reads it to decide whether to hide the label.
            visibleTabX = .Name
            If InStr(Controls(visibleTabX).Text, "x") > 0 Then
                .ForeColor = UItextColor
                .BringToFront()
                visibleTabX = ""
            End If
        End With
    End Sub

    Private Sub tabXMouseLeave(sender As Object, e As EventArgs) Handles tabX0.MouseLeave, tabX1.MouseLeave, tabX2.MouseLeave, tabX3.MouseLeave, tabX4.MouseLeave
        ' If label is tabX, fade it out. Else reset its associated tabX
        If isFormMouseDown Then
            'this happens sometimes when the user drags label from tab bar to moves pane
            isFormMouseDown = False
            originalMouseOffset.X = -9999
            Exit Sub
        End If

        If visibleTabX.Length > 0 Then
            If InStr(Controls(visibleTabX).Text, "x") > 0 Then
                With CType(sender, Label)
                    ' The label is hidden by painting its text in its own background colour.
                    .ForeColor = .BackColor
                End With
            End If
        End If
    End Sub

    Private Sub tabLabelMouseEnter(sender As Object, e As EventArgs) Handles tabLabel0.MouseEnter, tabLabel1.MouseEnter, tabLabel2.MouseEnter, tabLabel3.MouseEnter, tabLabel4.MouseEnter
        Dim myLabel As Label
        myLabel = CType(sender, Label)
        If isFormMouseDown Then
            'this happens sometimes when the user drags label from tab bar to moves pane
            isFormMouseDown = False
            originalMouseOffset.X = -9999
        End If

        ' Maps a tab label to its close label by name. For example, "tabLabel3" becomes "tabX3",
        ' which is then shown in UItextColor and brought to the front.
        If InStr(myLabel.Name, "Label") > 0 Then
            visibleTabX = Replace(myLabel.Name, "Label", "X")
            Me.Controls(visibleTabX).ForeColor = UItextColor
            Me.Controls(visibleTabX).BringToFront()
        End If
    End Sub

    ''' <summary>
    ''' Picks the tab icon from the file type: 5 gives word, 3 or 4 gives oasis, 6 or 7 gives WFS,
    ''' 13 gives clip, and any other value gives wf. noIconsOnTabs removes the image.
    ''' </summary>
    Public Sub setTabIcon(ByVal myLabel As Label, ByVal localFileType As Integer)
        If noIconsOnTabs Then
            myLabel.Image = Nothing
            Exit Sub
        End If
        ' A ".tmp" anywhere in the tab text forces the clip icon, whatever type was passed.
        If InStr(myLabel.Text, ".tmp") > 0 Then localFileType = 13
        Select Case localFileType
            Case 5
                myLabel.Image = My.Resources.Resources.word
            Case 3, 4
                myLabel.Image = My.Resources.Resources.oasis
            Case 6, 7
                myLabel.Image = My.Resources.Resources.WFS
            Case 13
                myLabel.Image = My.Resources.Resources.clip
            Case Else
                myLabel.Image = My.Resources.Resources.wf
        End Select
    End Sub
    Private Sub tabLabelMouseLeave(sender As Object, e As EventArgs) Handles tabLabel0.MouseLeave, tabLabel1.MouseLeave, tabLabel2.MouseLeave, tabLabel3.MouseLeave, tabLabel4.MouseLeave
        ' If label is tabX, fade it out. Else reset its associated tabX

        With CType(sender, Label)
            If InStr(.Name, "Label") > 0 Then
                visibleTabX = Replace(.Name, "Label", "X")
                ' The close label is hidden again only when its text lacks "x". Otherwise it stays
                ' visible.
                If InStr(Controls(visibleTabX).Text, "x") = 0 Then
                    Me.Controls(visibleTabX).ForeColor = .BackColor
                    visibleTabX = ""
                End If
            End If
        End With
    End Sub
    Private Sub iconMin_Click(sender As Object, e As EventArgs) Handles iconMin.Click
        HideModeless()
        Me.WindowState = FormWindowState.Minimized
    End Sub
    Private Sub iconMax_Click(sender As Object, e As EventArgs) Handles iconMax.Click

        HideModeless()
        blockEvents = True
        ' The normal size is saved just before maximizing and restored when leaving the maximized
        ' state. windowIsMaximized follows each change.
        If Me.WindowState = FormWindowState.Maximized Then
            Me.WindowState = FormWindowState.Normal
            Me.Width = formWidth
            Me.Height = formHeight
            windowIsMaximized = False
        Else
            formWidth = Me.Width
            formHeight = Me.Height
            Me.WindowState = FormWindowState.Maximized
            windowIsMaximized = True
        End If
        drawTabs()
        redrawEditor()
    End Sub
    Public Sub HideModeless()
        ' Does nothing while vbBusy, blockEvents and isPcom are all set, which leaves those flags
        ' untouched.
        If vbBusy And blockEvents And isPcom Then Exit Sub

        ' highlightedMessage counts down by one on each call but never goes below 1.
        If highlightedMessage > 1 Then highlightedMessage -= 1
        ' modelessFormRunning records which modeless window is open. Codes 2 and 4 toggle the
        ' hamburger menu, code 1 ends suspended display, and codes 256 and 456 close busForm. Code
        ' 5 restores the address bar only when events are not blocked and busForm is not shown.
        ' Code 3 is left open.
        Select Case modelessFormRunning
            Case 2, 4
                showHideHamburgerMenu()
                modelessFormRunning = 0
            Case 1
                modelessFormRunning = 0
                suspendDisplay = False
            Case 5
                If blockEvents = False And busFormShown = False Then
                    setAddressBar(True)
                    modelessFormRunning = 0
                End If
            Case 256  'window behind PleaseWait during translation
                busForm.Close()
                modelessFormRunning = 0
            Case 456
                busForm.Close()
                modelessFormRunning = 0
            Case 3  'behind convFrame is nothing
        End Select
        If gridLabelTestSize.Visible Then
            If MainGrid.Visible Then gridLabelTestSize.Visible = False
        End If
        If DataGridView2.Visible Then DataGridView2.Visible = False
        ' These two flags are cleared on every call that gets past the first check, whatever the
        ' code was.
        blockEvents = False
        suspendDisplay = False
    End Sub
    Private Sub iconCloseClick(sender As Object, e As EventArgs) Handles iconClose.Click
        HideModeless()
        ' Only slots 0 to 4 have tabs, so an out-of-range fnNb is reset to 0 before closeAll.
        If fnNb > 4 Then fnNb = 0
        closeAll()
        ' The closing flag is set before Close, and any exception from Close is ignored.
        applicationIsClosing = True
        Try
            Me.Close()
        Catch ex As Exception
            'do nothing
        End Try
    End Sub
    Private Sub iconCloseMouseEnter(sender As Object, e As EventArgs) Handles iconClose.MouseEnter
        iconClose.BackColor = System.Drawing.Color.Red
    End Sub
    Private Sub iconMouseEnter(sender As Object, e As EventArgs) Handles iconMin.MouseEnter, iconMax.MouseEnter
        With CType(sender, Label)
            .BackColor = tabSeps.BackColor
        End With
    End Sub
    Private Sub iconMouseLeave(sender As Object, e As EventArgs) Handles iconMin.MouseLeave, iconMax.MouseLeave, iconClose.MouseLeave
        With CType(sender, Label)
            .BackColor = idleTabBackColor
        End With
    End Sub
    ''' <summary>
    ''' Resets the session, translation and machine-translation state before a file is opened, then
    ''' redraws the tabs and editor. Nothing happens under the same busy condition as HideModeless.
    ''' </summary>
    Public Sub OpenAnyFile()
        If vbBusy And blockEvents And isPcom Then Exit Sub
        isFirstSegment = 1
        readBuilder = False
        writeBuilder = False
        translationInProgress = False
        ' The HttpClient of the current channel is dropped before mtChannel is reset to 0 further
        ' down.
        If flObject(mtChannel).bHttpClient IsNot Nothing Then flObject(mtChannel).bHttpClient = Nothing
        catCntLines = 0
        fileName(10, 0) = ""
        startEntryTag = ""
        savedGridCntLines = 0
        flObject(fnNb).bStatus = 0
        ' The 22 column settings in xCol are cleared only when the slot has no file name.
        If Len(fileName(fnNb, 0)) < 1 Then
            For i = 0 To 21
                xCol(fnNb, i) = 0
            Next
        End If
        If InStr(fileName(fnNb, 0), "://") > 0 Then
            emptyWindow(False)
        End If
        ' A prefix that contains "100%" comes from userOpensFile's pre-translation notice and is
        ' kept. Any other prefix is replaced with the version text.
        If InStr(statusPrefix, "100%") = 0 Then statusPrefix = "+Tools version 0.8.5.8" & Chr(160)

        'clear translation console data
        For i = 0 To 19
            mtProperties(i).mtUrl = ""
            cacheMT(i) = ""
        Next
        singleBlock = ""
        drawTabs()
        mtChannel = 0
        redrawEditor()
    End Sub
    ''' <summary>
    ''' Clears every find, replace, filter and concordance setting of the current tab. Filter
    ''' settings are held in two sets per tab, at index fnNb and at fnNb + 10.
    ''' </summary>
    Public Sub resetFiltersAndConcordance()
        findText(fnNb) = ""
        findConcExact(fnNb) = False
        findFilter(fnNb, 0) = ""
        findFilter(fnNb, 1) = ""
        findFilter(fnNb, 2) = ""

        FR_ReplaceText(fnNb) = ""
        findCase(fnNb) = CompareMethod.Binary
        findWW(fnNb) = False
        findSelected(fnNb) = False

        FR_FindText(fnNb) = ""
        FR_ReplaceText(fnNb) = ""

        filterOperande(fnNb) = ""
        filterOperande(fnNb + 10) = ""
        filterField(fnNb) = 0
        filterField(fnNb + 10) = 0
        filterOperator(fnNb) = 0
        filterOperator(fnNb + 10) = 0

        concordanceIndex(fnNb) = 0
        filterOffset = 0
    End Sub

    Private Sub addressBox_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles addressBox.KeyUp
        ' Tab is swallowed, so it does not move focus out of the address box.
        If e.KeyCode = Keys.Tab Then
            e.SuppressKeyPress = True
            Exit Sub
        End If
        If e.KeyCode = Keys.O And e.Control Then   'respond to ctrl+O
            ' blockEvents is cleared before Ctrl+O is forwarded to DGV_KeyDown.
            blockEvents = False
            DGV_KeyDown(addressBox, e)
            MainGrid.Visible = True
            setActiveControl()
            e.SuppressKeyPress = True

            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Returns the path chosen in the save dialog, or "" on cancel. The default file is used only
    ''' to find the starting folder, which falls back to applicationDir. An empty filter leaves the
    ''' dialog's current filter in place.
    ''' </summary>
    Public Function saveFileAs(ByVal defaultFile As String, ByVal theFilter As String) As String
        Dim dpath As String = ""
        Dim fname As String = defaultFile
        Dim fnoext As String = ""
        Dim fext As String = ""
        ProcessFileName(fname, dpath, fnoext, fext)
        If dpath = "" Then dpath = applicationDir
        SaveFileDialog1.InitialDirectory = dpath
        If theFilter.Length > 0 Then SaveFileDialog1.Filter = theFilter
        If SaveFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Return SaveFileDialog1.FileName
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Returns the chosen path, or "" on cancel or on any dialog exception. Under the debugger, an
    ''' exception also shows a message and breaks. When no default file is given, the current tab's
    ''' file supplies the folder and the prefilled name.
    ''' </summary>
    Public Function browseOpenFile(ByVal theFilter As String, ByVal theDefault As String, Optional ByVal defaultFile As String = "") As String
        Dim dpath As String = ""
        Dim fname As String = ""
        Dim fext As String = ""
        If defaultFile.Length < 1 Then defaultFile = fileName(fnNb, 0)
        ProcessFileName(defaultFile, dpath, fname, fext)
        OpenFileDialog1.Filter = theFilter
        If Len(fext) < 1 Then fext = theDefault
        If Len(fext) > 0 Then OpenFileDialog1.DefaultExt = theDefault
        OpenFileDialog1.FileName = fname         'default
        If Len(dpath) > 0 Then OpenFileDialog1.InitialDirectory = dpath
        Try
            If OpenFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Me.BringToFront()
                Return OpenFileDialog1.FileName
            End If
        Catch ex As Exception
            If isDebugger Then
                MsgBox("Error opening file")
                Debugger.Break()
            End If
        End Try
        Return ""
    End Function

    Private Sub iconBrowse_Click(sender As Object, e As EventArgs) Handles iconBrowse.Click

        Dim mynewFile As String = ""
        ' A cancelled dialog returns "". userOpensFile treats that as too short and rolls back
        ' through doNotOpenFile, and reallyOpenFile is still called afterwards.
        closeBinaryFile()
        HideModeless()
        modelessFormRunning = 0
        iconBrowse.ForeColor = UItextColor
        mynewFile = browseOpenFile("All +Tools files|*.txt;*.tmx;*.tbx;*.docx;*.txlf;*.tmp|Solnorix Classic|*.txt|TMX|*.tmx|TBX|*.tbx|Word DOCX|*.docx|All files|*.*", "txt", "")
        userOpensFile(mynewFile)
        reallyOpenFile()
    End Sub

    ''' <summary>
    ''' Undoes the tab reserved for an open. It decrements nbrTabs and fnNb, with fnNb clamped at 0,
    ''' and then clears that slot's name and its fnPtr entries 3 and 5.
    ''' </summary>
    Public Sub doNotOpenFile()
        nbrTabs -= 1
        fnNb -= 1
        If fnNb < 0 Then fnNb = 0
        fileName(fnNb, 0) = ""
        fnPtr(fnNb, 3) = 0
        fnPtr(fnNb, 5) = 0
        drawTabs()
        redrawEditor()
    End Sub
    Public Sub userOpensFile(ByVal theFileName As String)
        Dim p As Integer
        Dim p1 As Integer
        Dim xliffFileName As String = ""

        ' A URL returns here without rolling anything back.
        If InStr(theFileName, "://", CompareMethod.Binary) > 0 Then
            Exit Sub
        End If
        If Len(theFileName) < 2 Then
            doNotOpenFile()
            Exit Sub
        End If
        Timer1.Stop()
        timerIsStarted = False
        p = InStrRev(theFileName, ".")
        ' The dot must leave at least two characters after it. "a.t" has its dot at 2 with a
        ' length of 3, so it fails.
        If p > 0 And p < theFileName.Length - 1 Then
            ' Mid from the dot gives the extension with its dot, such as ".xlf". p1 is nonzero for
            ' XLIFF-type names, and it also decides below whether the DOCX path is taken. ".tmp"
            ' is in both lists.
            p1 = InStr(1, ",.txlf,.xlf,.xliff,.sdlxliff,.ptxlf,.tmp,", Mid(theFileName, p))
            If InStr(1, ",.docx,.txt,.tmx,.tbx,.tmp,", Mid(theFileName, p)) = 0 And p1 = 0 Then
                WfMessageBox("Supported file types are:~~DOCX, TXT, TMX, TBX, TXLF, XLF, XLIFF, PXLF, TMP.", MsgBoxStyle.OkOnly, "Unsupported file type!")
                doNotOpenFile()
                Exit Sub
            End If
        Else
            MsgBox("This file's extension is not recognized!")
            doNotOpenFile()
            Exit Sub
        End If
        If fileAlreadyUsed(theFileName, True, fnNb) Then
            doNotOpenFile()
            Exit Sub
        End If
        ' Fresh pointers for the slot: block 0 and fnPtr entries 9, 2 and 1 set to 1. fnPtr(fnNb,
        ' 0) is cleared, as it is for a new search.
        flObject(fnNb).bBlockPointer = 0
        fnPtr(fnNb, 9) = 1
        fnPtr(fnNb, 2) = 1
        fnPtr(fnNb, 0) = 0
        fnPtr(fnNb, 1) = 1
        'Docx files get a pre-translate splash screen
        If InStr(1, theFileName, ".docx", CompareMethod.Text) > 0 And p1 = 0 Then
            busformReturn = 2
            ' A value of 5 in fnPtr(fnNb, 3) makes emptyWindow hide the file-properties icon. A
            ' value of 1 in fnPtr(fnNb, 5) turns on FoundText's line check.
            fnPtr(fnNb, 3) = 5
            fnPtr(fnNb, 5) = 1
            busFormDialogName = ""
            busformReturn = 0
            blockEvents = False
            ' fileName(12, 0) carries the DOCX path to the busForm dialogs.
            fileName(12, 0) = theFileName
            showBusForm("preTranslate")
            preTranslationRunning = 0

            ' A return of 2 from the pre-translate dialog cancels the open.
            If busformReturn = 2 Then
                doNotOpenFile()
                Exit Sub
            End If
            ' A return of -33 opens the settings dialog. The language pair is kept in fileName(12,
            ' 1) and (12, 2) so it can be restored afterwards. A return of 2 there reloads the
            ' configuration, and any other return saves it.
            If busformReturn = -33 Then
                fileName(12, 0) = theFileName
                fileName(12, 1) = userSourceLang
                fileName(12, 2) = userTargetLang
                fileName(fnNb, 0) = ""
                fnPtr(fnNb, 3) = 0
                fnPtr(fnNb, 5) = 0
                busformReturn = 0

                showBusForm("settings")

                If busformReturn = 2 Then
                    loadConfig()
                Else
                    saveConfig()
                End If

                'reset these values so that they won't end  up in the relator's translation output
                fileName(12, 0) = ""
                userSourceLang = fileName(12, 1)
                userTargetLang = fileName(12, 2)
                ReDim zh(1)
                zh(0) = theFileName
                ' The file is reopened through the drag-and-drop path, with zh(0) holding its
                ' name.
                processDragDrop()
                Exit Sub
            End If

            mtProperties(0).mtName = ""
            setCatMinimalMT()
            showHelp(12, "Opening a file for translation", "Do not rename or move~~   " & shortPathFile(theFileName, 60) & "~~" & "during the translation process!" & "~Opening it only for viewing is fine.~~It will be needed when translation is done.~~", MsgBoxStyle.OkOnly, "")
            fileName(fnNb, 0) = theFileName
            extractZipped(theFileName, xliffFileName)
            ' The tab name is built from xliffFileName after extractZipped, not from the DOCX path.
            fileName(fnNb, 0) = makeFileName(xliffFileName)
            ' MTstatus(20) other than 2 is reported as fully pre-translated; a value of 2 is
            ' reported as still running in the background.
            If catPretranslateOnOpen Then
                If MTstatus(20) <> 2 Then
                    statusPrefix = "This document was 100% pre-MTed."
                Else
                    statusPrefix = "This document's pretranslation is still in progress in the background."
                End If
            End If
        Else
            fileName(fnNb, 0) = makeFileName(theFileName)
        End If
        ' A name longer than 2 characters counts as success. TMX and TBX files get source language
        ' "xx" and an empty target. For example, in "C:\x.tmx", of length 8, ".tmx" is found at 5,
        ' which is greater than 2.
        If fileName(fnNb, 0).Length > 2 Then
            setAddressBar(True)
            p = fileName(fnNb, 0).Length
            If InStr(1, fileName(fnNb, 0), ".tmx", CompareMethod.Text) > p - 6 Or InStr(1, fileName(fnNb, 0), ".tbx", CompareMethod.Text) > p - 6 Then
                flObject(fnNb).bSourceLang = "xx"
                flObject(fnNb).bTargetLang = ""
            End If
            Exit Sub
        End If
        doNotOpenFile()

    End Sub
    Private Sub addressBox_MouseUp(sender As Object, e As MouseEventArgs) Handles addressBox.MouseUp

    End Sub
    ''' <summary>
    ''' With notEmpty False, the grid's rows are cleared and its columns hidden, but only while the
    ''' file status is below 1. blockEvents is held set during the work and then restored to its
    ''' earlier value.
    ''' </summary>
    Public Sub emptyWindow(ByVal notEmpty As Boolean)
        Dim i As Integer
        Dim oldblockEvents As Boolean
        Dim showFind As Boolean = False

        oldblockEvents = blockEvents
        blockEvents = True
        If Not notEmpty Then
            If flObject(fnNb).bStatus < 1 Then
                If MainGrid.Rows.Count > 0 Then MainGrid.Rows.Clear()
                For i = 0 To MainGrid.Columns.Count - 1
                    MainGrid.Columns(i).Visible = False
                Next
            End If
        End If
        iconFileProperties.Visible = notEmpty And Not (fnPtr(fnNb, 3) = 5)
        TrackBar1.Visible = False
        iconHamburger.Visible = notEmpty
        If Not notEmpty Then If myScrollCursor.Visible = True Then setScrollersVisible(False)

        If MainGrid.Rows.Count < 1 Then If myScrollCursor.Visible Then setScroll()

        gridLabelTestSize.Visible = False
        ' The find icons are shown only when a query exists, the find-active flag is 1 and the
        ' grid has rows.
        If findText(fnNb).Length > 0 Then
            If fnPtr(fnNb, 11) = 1 And MainGrid.Rows.Count > 0 Then showFind = True
        End If
        findNextIcon.Visible = showFind
        findPrevIcon.Visible = showFind
        findCaseIcon.Visible = showFind
        findWholeIcon.Visible = showFind
        blockEvents = oldblockEvents
    End Sub

    Private Sub searchBox_MouseUp(sender As Object, e As MouseEventArgs) Handles searchBox.MouseUp
        HideModeless()
        ' Selecting all the text means the next typed query replaces the old one.
        searchBox.SelectAll()
    End Sub
End Class
