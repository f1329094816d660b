' Keeps the main window's status bar, translation progress counts, tab switching, shutdown,
' startup folders and line deletion in step with the file slot selected by fnNb. Per-slot state
' lives in shared arrays: fnPtr(fnNb, n) holds the current row (0), the column (1), the view mode
' (3, where 5 is the concordance view), a translated-file flag (5) and a line count (7), while
' flObject holds each slot's stream, status and length. Switching tabs and closing both finalize a
' dirty block and rewrite the file header before releasing file handles. Closing walks slots 0
' through 19. A name containing "://" marks a connection rather than a local file throughout.
Option Explicit On
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Permissions
Imports System.Drawing.Drawing2D
Imports System.Threading
Imports System.Reflection

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    '———————————————————————Solnorix variables

    Public Sub updateStatusBar()
        ' When isDebugger is set the routine does nothing, so the status bar keeps its last text.
        If isDebugger Then Exit Sub
        Dim pctProgress, entitySourcePtr, entityLastPointer As Integer
        Dim lengthSofar, testcontent As Long
        Dim msg As String = ""
        Dim msgSuffix As String = ""
        Dim filterKeysHint As String = ""
        ' Clamp a negative row pointer to 0, because it indexes MainGrid.Rows and linePtr further
        ' down.
        If fnPtr(fnNb, 0) < 0 Then fnPtr(fnNb, 0) = 0

        ' A value above 1 leaves a highlighted message on screen untouched. A value of 1 restores
        ' the label color, resets the flag to 0 and lets normal text be written.
        If highlightedMessage > 1 Then Exit Sub
        If highlightedMessage = 1 Then
            ToolStripStatusLabel1.BackColor = selectedTabBackColor
            highlightedMessage = 0
        End If

        If isGridBusy Then Exit Sub

        ' An empty grid for a named slot means nothing could be shown. A bStatus of -2 selects the
        ' "in use" or "connection failed" text; any other status selects "no data".
        If MainGrid.Rows.Count < 1 And Len(fileName(fnNb, 0)) > 0 Then
            minimalDisplay()

            If flObject(fnNb).bStatus <> -2 Then
                msg = "Sorry, no data to display"
                msgSuffix = ""
                ' For a translated file the message names the language pair and suggests retrying
                ' with other languages.
                If fnPtr(fnNb, 5) <> 0 Then
                    msg = msg & " for " & flObject(fnNb).bSourceLang & " > " & flObject(fnNb).bTargetLang & ". "
                    msgSuffix = " with other languages"
                Else
                    msg = msg & ". "
                End If
                If InStr(fileName(fnNb, 0), "://", CompareMethod.Binary) > 0 Then msg = msg & "Verify the connection. "
            Else
                If InStr(fileName(fnNb, 0), "://", CompareMethod.Binary) = 0 Then
                    msg = "This file is already used by another process. "
                Else
                    msg = "This connection failed. "
                End If
            End If

            msg = msg & "To retry" & msgSuffix & ", click in the address bar, then press Enter."
            ToolStripStatusLabel1.Text = msg
            ' Leave the concordance view mode (5) so the next refresh takes the ordinary branches.
            fnPtr(fnNb, 3) = 0
            ' The Tag is cleared to "" once data is displayed again, so the popup returns after
            ' the next failure.
            If ToolStripStatusLabel1.Tag.ToString <> "!" Then ' uses statusStrip1.tag to avoid annoying repetition
                ' Each sentence break becomes ".~~", the form the other message box calls here
                ' also use between lines.
                msg = Replace(msg, ". ", ".~~")
                WfMessageBox(msg, MsgBoxStyle.OkOnly, "PlusTools")
                ToolStripStatusLabel1.Tag = "!"
            End If
            isFilteredFile(True)

            ' Reset the block pointer and the row and column so that later calls do not index into
            ' the empty grid.
            flObject(fnNb).bBlockPointer = 0
            fnPtr(fnNb, 0) = 0
            fnPtr(fnNb, 1) = 0
            isEscape = False
            setGridColor()
            setAddressBar(True)
            Exit Sub
        End If

        ToolStripStatusLabel1.Tag = ""
        ' Only FilterIsApplied = 1 gets filter text plus the copy and delete shortcuts. Types 1
        ' and 2 show the filter note on one line, with each CRLF turned into three spaces. Type 3
        ' shows a fixed label, type 7 inspects the current row, and any other type leaves msg
        ' empty.
        If FilterIsApplied(fnNb) = 1 Then
            filterKeysHint = "     Ctrl+C: Copy selected    Ctrl+Del: Delete selected."
            Select Case typeOfFilter(fnNb)
                Case 1, 2  ' segment as a tab
                    msg = Replace(getFilterNote(), vbCrLf, Space(3)) & filterKeysHint
                Case 3
                    msg = "Redundant filter" & filterKeysHint
                Case 7  ' list suspect TU
                    ' The current row's Tag string is used as the unit text for both calls.
                    lineStatusAndSplit(MainGrid.Rows(fnPtr(fnNb, 0)).Tag.ToString, True)
                    msg = " "
                    msgSuffix = " "
                    isSuspiciousTU(MainGrid.Rows(fnPtr(fnNb, 0)).Tag.ToString, msg, msgSuffix)
                    msg = msg & "  " & msgSuffix & filterKeysHint
            End Select
        Else
            If fnPtr(fnNb, 3) = 5 Then  ' we showing the concordance file
                ' A visible target browser means a segment is open for editing, so editing
                ' shortcuts are listed. Otherwise the start hint is also stored in the Tag.
                If WebBrowserTarget.Visible Then
                    msg = altKey & "+S: Copy source   Ctrl+" & altKey & "+X: Clear target   " & altKey & "+End or Escape: Close segment   F6: (re-)query MT"
                Else
                    msg = "Start translating: " & altKey & "+Down"
                    If Len(catTMfile) > 0 Then msg = msg & "    Concordance: Ctrl+" & altKey & "+C"
                    ToolStripStatusLabel1.Tag = msg
                End If
            Else
                ' The offset of the current row is shown against the file length. For example, an
                ' offset of 12345 in a 200000-character file reads "Offset: 12,345/200,000".
                msg = "Offset: " & Format(linePtr(fnPtr(fnNb, 0), 0), "#,##0") ' display relative position (approx.)
                If flObject(fnNb).bFileLenChars > 0 Then
                    If savedEOF > 0 Then pctProgress = CInt((linePtr(fnPtr(fnNb, 0), 0) / savedEOF) * 100)
                    msg = msg & "/" & Format(flObject(fnNb).bFileLenChars, "#,##0")
                End If
            End If
        End If

        ' A prefix longer than 20 characters takes the whole label, so the normal message is
        ' dropped.
        If statusPrefix.Length > 20 Then msg = ""
        ToolStripStatusLabel1.Text = statusPrefix & " " & msg
        ' A prefix survives one extra refresh. The first display appends Chr(160) as a marker, and
        ' the next call finds that marker and clears the prefix unless autoMode is nonzero. For
        ' example, "Saved" shows, becomes "Saved"+Chr(160), shows again, and then disappears on
        ' the third call.
        If InStr(statusPrefix, Chr(160), CompareMethod.Binary) > 0 Then
            If autoMode = 0 Then statusPrefix = ""
        Else
            If statusPrefix.Length > 0 Then statusPrefix = statusPrefix & Chr(160)
        End If
        ' The second label shows "TM" in the concordance view. Otherwise it shows the filtered
        ' block's line count, then the stored count, and finally an F5 hint when no count is
        ' known.
        If fnPtr(fnNb, 3) = 5 Then
            ToolStripStatusLabel2.Text = "TM"
        Else
            If linesInsingleBlock > 0 And FilterIsApplied(fnNb) > 0 Then
                msg = Format(linesInsingleBlock, "#,##0") & " lines "
            Else
                If fnPtr(fnNb, 7) > 0 Then
                    msg = Format(fnPtr(fnNb, 7), "#,##0") & " lines "
                Else
                    msg = " F5: count lines "
                End If
            End If
            ToolStripStatusLabel2.Text = msg
        End If
    End Sub
    ''' <summary>
    ''' Computes translation progress by scanning dataBlock for trans-unit elements. It sums each
    ''' unit's source length into catCntLines, and sums the same length into catCntDone when the
    ''' unit's target holds text. The results are cached, so the scan runs only while catCntLines is
    ''' 0, but the tooltip and the progress refresh always run.
    ''' </summary>
    Public Sub getDocumentProgress()
        Dim pctProgress As Integer
        Dim curStrLen, entityFromPtr, endOfSegment, entitySourcePtr, entityLastPointer As Integer
        Dim entiresRemaining, lengthSofar As Long
        Dim entireSentence As VariantType

        Dim ptr As Integer = 1

        If catCntLines = 0 Then        ' count only when not counted yet
            catCntDone = 0
            ' The loop ends when InStr returns 0. Each search starts 10 characters past the
            ' previous hit, which skips the "<trans-unit" just found.
            While ptr > 0
                ptr = InStr(ptr + 10, dataBlock, "<trans-unit", CompareMethod.Binary)
                Dim endOfSegmentPtr As Integer = 0
                Dim sourceTagPtr As Integer
                ' Variables declared with an initializer inside the loop are reset on every pass,
                ' so a previous unit's target pointer never carries over.
                Dim targetTagPtr As Integer = 0
                Dim endOfTargetTagPtr As Integer
                Dim tagPointer As Integer
                curStrLen = 0
                If ptr > 0 Then
                    endOfSegmentPtr = InStr(ptr, dataBlock, "</trans-unit", CompareMethod.Binary)
                    ' A type="untranslatable" attribute before the unit's closing tag zeroes the
                    ' segment end. curStrLen then stays 0, and the unit counts toward neither
                    ' total.
                    tagPointer = InStr(ptr, dataBlock, "ype=" & Chr(34) & "untranslatable" & Chr(34), CompareMethod.Binary)
                    If tagPointer > 0 And tagPointer < endOfSegmentPtr Then endOfSegmentPtr = 0 ' Untranslatable can have source but no target
                End If
                If endOfSegmentPtr > 0 Then
                    sourceTagPtr = InStr(ptr + 10, dataBlock, "<source", CompareMethod.Binary)
                    If sourceTagPtr > 0 Then
                        tagPointer = InStr(sourceTagPtr, dataBlock, ">", CompareMethod.Binary)
                        If tagPointer > 0 Then sourceTagPtr = tagPointer + 1
                    Else
                        ' A unit with no following source element ends the whole scan.
                        Exit While
                    End If
                    ' endOfTargetTagPtr is reused here to hold the end of the source text.
                    endOfTargetTagPtr = InStr(ptr + 10, dataBlock, "</source", CompareMethod.Binary)
                    ' When a '<' lies inside the source text, the length is taken after
                    ' tagXLIFFSegment_To_Display strips inline tags. Otherwise it is the raw
                    ' character distance, so "<source>Hello</source>" gives 5.
                    tagPointer = InStr(sourceTagPtr, dataBlock, "<", CompareMethod.Binary)
                    If tagPointer > 0 And tagPointer < endOfTargetTagPtr Then
                        curStrLen = tagXLIFFSegment_To_Display(Mid(dataBlock, sourceTagPtr, endOfTargetTagPtr - sourceTagPtr), 0, 1, False).Length  ' use len after removing tags
                    Else
                        curStrLen = (endOfTargetTagPtr - sourceTagPtr)
                    End If
                End If
                If curStrLen > 0 Then
                    ' catCntLines sums the source lengths of all units, and catCntDone adds the
                    ' same length when a target element holds text before its closing tag. For
                    ' example, units of 40 and 60 characters, only the first translated, give 100
                    ' and 40.
                    catCntLines += curStrLen
                    ' The target must start before the unit's closing tag; otherwise the unit
                    ' counts as untranslated.
                    targetTagPtr = InStr(ptr + 1, dataBlock, "<target", CompareMethod.Binary)
                    If targetTagPtr > 0 And targetTagPtr < endOfSegmentPtr Then
                        tagPointer = InStr(targetTagPtr, dataBlock, ">", CompareMethod.Binary)
                        If tagPointer > 0 Then
                            targetTagPtr = tagPointer + 1
                        Else
                            targetTagPtr = 0
                        End If
                        If targetTagPtr > 0 Then
                            endOfTargetTagPtr = InStr(ptr + 1, dataBlock, "</target>", CompareMethod.Binary)
                        Else
                            targetTagPtr = 0
                        End If
                    Else
                        targetTagPtr = 0
                    End If
                End If
                ' A unit counts as done when "</target>" appears after the opening target tag's
                ' '>'.
                If targetTagPtr > 0 Then
                    endOfTargetTagPtr = InStr(ptr + 1, dataBlock, "</target>", CompareMethod.Binary)
                    If endOfTargetTagPtr > targetTagPtr Then catCntDone += curStrLen
                End If
            End While
            ' Clamp so the progress ratio never exceeds 100%.
            If catCntDone > catCntLines Then catCntDone = catCntLines
        End If
        ToolTip1.SetToolTip(ProgressBar1, "Translation progress. Click for more stats.")
        refreshTranslationProgress()
    End Sub
    ''' <summary>
    ''' Switches to tab thisIndex in a fixed order: finalize the editing cell, close the companion
    ''' windows, save the slot variables, flush a dirty block, and update the header. It then
    ''' releases the file handles of the current slot and of the mtFnnb slot, and only then selects
    ''' and opens the new slot.
    ''' </summary>
    Public Sub tabIndexChange(ByVal thisIndex As Integer)
        If vbBusy And blockEvents And isPcom Then Exit Sub
        Dim catFnnb As Integer = 11      ' we capture catFnnb to display the concordance result should there be one.

        ' A True result from finalizeCell cancels the switch and leaves the current tab active.
        If finalizeCell(False) Then Exit Sub
        If tmCompanion.IsHandleCreated Then tmCompanion.Close()
        If gloCompanion.IsHandleCreated Then gloCompanion.Close()
        pushFileVariables(fnNb, False)
        If catBlockIsDirty > 0 Then saveBlockIfneeded(True)
        If fnPtr(fnNb, 5) <> 0 Then   ' this is a translated file 
            ' The header of a translated file is not updated while the concordance view is shown.
            If fnPtr(fnNb, 3) <> 5 Then updateXMLheader()
        Else    '    non-translated file (i.e., a translation memory)
            updateTxtHeader()
        End If
        closeBinaryFile()   'release this file for access by other Windows processes
        ' closeBinaryFile works on fnNb, so fnNb is pointed at mtFnnb before the call and is
        ' overwritten with thisIndex right after.
        If flObject(mtFnnb).bStatus <> 0 Then
            fnNb = mtFnnb
            closeBinaryFile()   ' release this tm file for access by other Windows processes
        End If
        fnNb = thisIndex
        countReorganizeTabs() ' count new number of tabs and move caption back to correct tab
        OpenAnyFile()   ' do maintenance on the new file as needed

        If Len(fileName(catFnnb, 0)) > 0 Then     ' we display the concordance result if there is one.
            WfMessageBox(fileName(catFnnb, 0), MsgBoxStyle.OkOnly, "PlusTools")
        End If
    End Sub

    Public Sub closeAll()
        Dim fnBak As Integer

        ' blockEvents is raised around closing the companion windows so that event handlers do not
        ' run during those closes.
        blockEvents = True
        If tmCompanion.IsHandleCreated Then tmCompanion.Close()
        If gloCompanion.IsHandleCreated Then gloCompanion.Close()
        blockEvents = False
        isEscape = True     ' escape any possible future choice for the current TU
        isQuit = True
        ' A second call stops here, after setting isEscape and isQuit, so saving and closing
        ' happen only once.
        If applicationIsClosing Then Exit Sub
        If catBlockIsDirty > 0 Then saveBlockIfneeded(True)

        If fnPtr(fnNb, 5) <> 0 Then   ' this is a translated file 
            updateXMLheader()
        Else    '    non-translated file (i.e., a translation memory)
            updateTxtHeader()
        End If
        Timer1.Stop()
        timerIsStarted = False
        fnBak = fnNb
        fnNb = 0
        ' Each of slots 0 through 19 is visited. A status of -1 calls DisconnectWFR, a positive
        ' status closes the stream, and every status is reset to 0.
        Do
            If flObject(fnNb).bStatus = -1 Then DisconnectWFR()
            If flObject(fnNb).bStatus > 0 Then   'always gets called except when exiting without loading a file.
                closeBinaryFile()
            End If
            flObject(fnNb).bStatus = 0  ' initialize all file object address
            fnNb = fnNb + 1
        Loop While fnNb <= 19
        ' The active slot is restored before saveConfig runs.
        fnNb = fnBak
        isEscape = True     ' escape any possible future choice for the current TU
        isQuit = True   ' will bypass the line corruption test if isEscape is set to True
        saveConfig()
        applicationIsClosing = True
    End Sub
    Public Sub getAppDirs()

        Dim confFile As String = ""
        Dim cancellableMessages As String = ""
        Dim usrINIfile As String = ""
        Dim ptr, Idx As Integer
        Dim lng As Long

        ptCopyright = "Copyright (c) Jordan Blake, 1998-" & DateTime.Today.Year
        folderSeparator = "\"

        ' First choice is a folder under Documents, created when missing. If it still does not
        ' exist after a short wait, the path is cleared so that the fallback below applies.
        If Len(applicationDir) < 1 Then                 'app data in location defined in the cfg file
            Try
                applicationDir = My.Computer.FileSystem.SpecialDirectories.MyDocuments & folderSeparator & "PlusTools"
                ReplaceIfFound(applicationDir, folderSeparator & folderSeparator, folderSeparator, CompareMethod.Binary)
                If Not Directory.Exists(applicationDir) Then       'single folder
                    Directory.CreateDirectory(applicationDir)
                    waitMilliSeconds(10, False)  ' wait up to 10 milliseconds to ensure folder is properly created
                    If Not Directory.Exists(applicationDir) Then applicationDir = ""
                End If
            Catch Ex As Exception
                applicationDir = ""
            End Try
        End If

        ' Fallback is the application's base directory.
        If Len(applicationDir) < 2 Then
            Try
                applicationDir = AppDomain.CurrentDomain.BaseDirectory & folderSeparator
            Catch Ex As Exception
                applicationDir = ""
            End Try
        End If

        ' A separator is appended and any doubled separators are collapsed, so a base directory
        ' that already ends in "\" does not end up with "\\".
        applicationDir = applicationDir & folderSeparator
        ReplaceIfFound(applicationDir, folderSeparator & folderSeparator, folderSeparator, CompareMethod.Binary)

        readFileIntoString(applicationDir & "PlusTools.cfg", confFile, "") ' get the needed params in the config file

        iniPathFile = findIniParam(confFile, "CurrentSetup=", "")       ' get the location of the current setup file

        ' A configuration text of 10 characters or fewer is treated as absent, and the message
        ' flags and languages keep their current values.
        If Len(confFile) > 10 Then
            If iniPathFile.Length > 0 Then  '   11/6/2022 test for malformed ini path
                If Not fileExists(iniPathFile, False) Then
                    ' No warning is shown when the missing file is itself the default ini name,
                    ' compared case-insensitively.
                    If InStr(1, iniPathFile, "plustools.ini", CompareMethod.Text) = 0 Then
                        WfMessageBox(iniPathFile & "~~was not found! Defaulting to PlusTools.ini", MsgBoxStyle.OkOnly, "PlusTools")
                    End If
                    iniPathFile = applicationDir & "PlusTools.ini"
                End If
            End If
            ' Padding with 31 zeros gives each of the 31 flags a digit. For example, "101" sets
            ' flags 0 and 2 to 1 and all the rest to 0.
            cancellableMessages = findIniParam(confFile, "CancellableMessages=", "") & StrDup(31, "0")
            For Idx = 0 To 30  ' initialize all user education warnings with values stored in cfg file
                userEducation(Idx) = CInt(Val(Mid(cancellableMessages, Idx + 1, 1)))
            Next

            cancellableMessages = findIniParam(confFile, "Languages=", "")
            ' "Languages=en,fr" gives source "en" and target "fr". When there is no comma, or the
            ' value starts with one, both languages stay as they were.
            Idx = InStr(cancellableMessages, ",", CompareMethod.Binary)
            If Idx > 1 Then
                userSourceLang = Mid(cancellableMessages, 1, Idx - 1)
                userTargetLang = Mid(cancellableMessages, Idx + 1)
            End If
        End If

        If iniPathFile.Length > 0 Then
            If Not fileExists(iniPathFile, False) Then iniPathFile = ""  ' 3/16/2022 clear if this ini file is inaccessible
        End If
        If iniPathFile.Length < 1 Then  'last ditch effort to identify an ini file
            If applicationDir.Length > 1 Then
                iniPathFile = applicationDir & "PlusTools.ini"
            Else
                iniPathFile = applicationDir & "PlusTools.ini"
            End If
        End If
        If isDebugger Then MsgBox(CurDir() & vbCrLf & vbCrLf & applicationDir & vbCrLf & vbCrLf & iniPathFile)

        fileExists(applicationDir & "events.log", True)    'initialize the debug file
    End Sub

    Private Sub Solnorix_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Script in both browser pages can call public members of this form.
        WebBrowserSource.ObjectForScripting = Me
        WebBrowserTarget.ObjectForScripting = Me
        Dim msg As String = ""
        muteDebug = True
        If isMacMode Then
            Me.ControlBox = True
            Me.Text = "Solnorix PlusTools 0.8.5.8"
        End If
        Me.MaximumSize = Screen.FromRectangle(Me.Bounds).WorkingArea.Size   'prevents going below status bar for when the bottom filtering window is displayed
        'the following lines turn on double buffering for the controls:
        MainGrid.GetType().InvokeMember("DoubleBuffered", BindingFlags.SetProperty Or BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, MainGrid, New Object() {True})
        ' DoubleBuffered is a protected property, so it is set through reflection with the
        ' NonPublic flag.
        DataGridView1.GetType().InvokeMember("DoubleBuffered", BindingFlags.SetProperty Or BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, DataGridView1, New Object() {True})
        DataGridView2.GetType().InvokeMember("DoubleBuffered", BindingFlags.SetProperty Or BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, DataGridView2, New Object() {True})
        DataGridView3.GetType().InvokeMember("DoubleBuffered", BindingFlags.SetProperty Or BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, DataGridView3, New Object() {True})

        WebBrowserSource.GetType().InvokeMember("DoubleBuffered", BindingFlags.SetProperty Or BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, WebBrowserSource, New Object() {True})
        WebBrowserTarget.GetType().InvokeMember("DoubleBuffered", BindingFlags.SetProperty Or BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, WebBrowserTarget, New Object() {True})

        lastStop = timeNow.ElapsedMilliseconds   'initialize cursor move processing
        busFormShown = False
        buttonDefaultBackColor = Button1.BackColor
        buttonDefaultForeColor = Button1.ForeColor
        ' The configuration is loaded before the slot's block state is reset.
        loadConfig()
        resetsingleBlock()
    End Sub

    Private Sub Solnorix_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        If blockEvents Then Exit Sub
        ' blockEvents stays raised while Width and Height are adjusted, so the resize events those
        ' changes raise do not re-enter this handler.
        blockEvents = True
        Dim isResized As Boolean
        If Me.WindowState <> FormWindowState.Maximized Then
            If Me.Height < 400 Then Me.Height = 400
            ' Minimum size is 400 pixels high and 600 pixels wide, or 180 pixels per tab once
            ' there are 4 or more tabs; for example, 5 tabs require 900 pixels.
            If nbrTabs < 4 Then
                If Me.Width < 600 Then Me.Width = 600
            Else
                If Me.Width < nbrTabs * 180 Then Me.Width = nbrTabs * 180
            End If
            ' A one-pixel tolerance means the tabs and editor are redrawn only when the size
            ' really changed.
            If formWidth < Me.Width - 1 Or formWidth > Me.Width + 1 Then
                formWidth = Me.Width
                isResized = True
            End If

            If formHeight < Me.Height - 1 Or formHeight > Me.Height + 1 Then
                formHeight = Me.Height
                isResized = True
            End If
            windowIsMaximized = False
        Else
            windowIsMaximized = True
        End If
        blockEvents = False
        If isResized Then
            drawTabs()
            redrawEditor()
        End If
        blockEvents = False
    End Sub

    Private Sub DGV_Click(sender As Object, e As EventArgs) Handles MainGrid.Click
        If MainGrid.CurrentCell Is Nothing Or isGridBusy Or blockEvents Then Exit Sub
        ' A True result from finalizeCell stops the click from moving the selection.
        If finalizeCell(True) Then Exit Sub
        ' The clicked row and column are stored in the slot pointers before selectCell repositions
        ' from them.
        If MainGrid.CurrentCell.RowIndex > -1 Then fnPtr(fnNb, 0) = MainGrid.CurrentCell.RowIndex
        If MainGrid.CurrentCell.ColumnIndex > -1 Then fnPtr(fnNb, 1) = MainGrid.CurrentCell.ColumnIndex
        selectCell()        ' reposition cell and use editBox if dgv is not selected
    End Sub

    Public Sub deleteLine()
        Dim catOffset As Long
        Dim Idx, ptr As Integer
        Dim tmp As String = ""
        Dim src, trg As String
        Dim msg As String = ""

        If fnPtr(fnNb, 3) = 5 Or vbBusy Or MainGrid.CurrentCell Is Nothing Or flObject(fnNb).bStatus = 0 Then
            Exit Sub      ' not usable when concordance grid displayed
        End If

        If Not dgvVerifySelectedLineColumn(False) Then Exit Sub

        ' The last remaining row cannot be deleted.
        If MainGrid.Rows.Count < 2 Then
            WfMessageBox("Sorry, this is not possible.", MsgBoxStyle.OkOnly, "Deleting a line")
            Exit Sub
        End If

        If Not goGetOneTU() Then    'ONLY observe this line when the DGV has focus
            Exit Sub
        End If
        If thisEntry.Length < 3 Then Exit Sub

        ' Trailing CR and LF characters are removed one at a time by checking the last character
        ' against vbCrLf, stopping at one character.
        Do While InStr(vbCrLf, Mid(thisEntry, thisEntry.Length), CompareMethod.Binary) > 0
            thisEntry = Mid(thisEntry, 1, thisEntry.Length - 1)
            If thisEntry.Length < 2 Then Exit Do
        Loop
        ' The state saved here is restored by the matching popFileVariables(5, False) after the
        ' file write.
        pushFileVariables(5, False)
        src = tuFields(tuSourceIdx)
        ' Each field in the confirmation prompt is cut to 60 characters followed by "...".
        If src.Length > 60 Then src = Mid(src, 1, 60) & "..."
        trg = tuFields(tuTargetIdx)
        If Len(trg) > 60 Then trg = Mid(trg, 1, 60) & "..."
        src = "Source:~  " & src & "~~Target:~  " & trg
        ' For a short unit, the marker after each label is dropped to keep the prompt compact.
        If src.Length < 40 And trg.Length < 40 Then                       'short TU segment, short prompt
            src = src.Replace(":~", ":")
        End If
        ListReplace(src, ",^013:,^010:,°°°:^013^013,:", CompareMethod.Binary)
        ' Any answer other than Yes leaves the data unchanged.
        If WfMessageBox(src, MsgBoxStyle.YesNo, "Delete the current line?") <> vbYes Then
            blockEvents = False
            Exit Sub
        End If

        vbBusy = True
        If InStr(fileName(fnNb, 0), "://", CompareMethod.Binary) > 0 Then
            deleteWFSEntry(thisEntry)
        End If
        ' The entry is blanked with an equal number of spaces rather than removed, so every later
        ' offset in dataBlock and in the file stays valid. For example, a 25-character entry
        ' becomes 25 spaces.
        src = thisEntry
        thisEntry = Space(thisEntry.Length)
        If FilterIsApplied(fnNb) > 0 Then
            ' In a filtered view the same blanking is applied to dataBlock and singleBlock, and
            ' the block is written back to the filter file.
            ReplaceIfFound(dataBlock, src, thisEntry, CompareMethod.Binary)
            singleBlock = dataBlock
            writeStringIntoFile(makeFltFileName(fileName(fnNb, 0)), dataBlock)
        End If

        If InStr(fileName(fnNb, 0), "://", CompareMethod.Binary) = 0 Then
            catOffset = linePtr(fnPtr(fnNb, 0), 0)
            ' The file holds the entry without its filter marker, in its own units (UTF-8: bytes).
            writeBinaryText(catOffset, Space(unitLength(entryInFile(src))), False)
            If FilterIsApplied(fnNb) > 0 Then flObject(fnNb).bFileLenChars = dataBlock.Length
        End If
        popFileVariables(5, False)
        ' All six cached blocks are cleared so that the next page is read fresh.
        For Idx = 0 To 5
            dataBlockCache(Idx) = ""
        Next
        If FilterIsApplied(fnNb) < 1 Then
            ' Without a filter the block is emptied so that the page is read again from the file.
            dataBlock = ""
            ' A filtered view saved before still holds the line: F8 must not bring it back.
            fileExists(makeFltFileName(fileName(fnNb, 0)), True)
        End If
        vbBusy = False
        blockEvents = False
        ' A known line count is reduced by one; an uncounted file stays at 0.
        If fnPtr(fnNb, 7) > 0 Then fnPtr(fnNb, 7) -= 1
        displayEditorPage(True, False)
        blockEvents = False
    End Sub

    Public Sub resetsingleBlock()
        FilterIsApplied(fnNb) = 0
        lastPageDisplayed = False

        ' A status of 0, or a status below -1, means there is no usable stream, so the block state
        ' is simply cleared.
        If flObject(fnNb).bStatus = 0 Or flObject(fnNb).bStatus < -1 Then
            singleBlock = ""
            singleBlockPtr = ""
            Exit Sub
        End If

        If InStr(fileName(fnNb, 0), "://", CompareMethod.Binary) = 0 Then   ' this is a file...
            Try
                ' A failure reading the stream length leaves the previous length in place.
                flObject(fnNb).bFileLenChars = flObject(fnNb).bStream.Length
            Catch ex As Exception
            End Try
            ' An even bUnicode value marks two-byte characters, so the byte length is halved; for
            ' example, 1000 bytes give 500 characters.
            If (flObject(fnNb).bUnicode Mod 2) = 0 Then flObject(fnNb).bFileLenChars /= 2       'unicode character
            savedEOF = flObject(fnNb).bFileLenChars
        Else        ' this is a WFR connection
            ' For a connection, the saved length and line count are restored only when the single
            ' block holds more than 10 characters and a length was saved.
            If Len(singleBlock) > 10 And savedEOF > 0 Then
                flObject(fnNb).bFileLenChars = savedEOF
                fnPtr(fnNb, 7) = savedGridCntLines
            End If
        End If
    End Sub

End Class
