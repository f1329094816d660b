' A multi-purpose dialog whose layout and button behaviour are chosen by the shared string
' filterDialog, with modes including glossary import, alignment setup, clipboard translation, new
' glossary entry, MT engine setup, about and find/replace confirmation. On Load, redrawFilter
' builds the controls for the current mode with blockEvents set. The button, key and text handlers
' then branch on the same string. Results go back to the caller through shared state such as
' busformReturn, tuFields, thisEntry, fileName and mtProperties. Glossary text flows from TextBox1
' through convertTextToGlossary into ListViewGlo, and from there through getListViewGloAsString
' into a file or thisEntry. Closing resets modelessFormRunning and stores the window position that
' the confirm mode reuses.
Imports System.ComponentModel
Imports System.Drawing.Drawing2D

Public Class filterTest
    Dim theBoxText As String
    Dim oldBoxTop As Integer
    Dim oldLabelText As String = ""
    Dim resourceCulture As System.Globalization.CultureInfo

    ''' <summary>
    ''' In confirm mode this is the "Replace all" button: it sets findReplaceAll and returns 1, the
    ''' same code as Replace. In glossary mode it reruns the conversion.
    ''' </summary>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        Select Case filterDialog
            Case "glossary"     'copy/paste, edit, check then sort out the items
                convertTextToGlossary()

            Case "confirm"      'replace one instance
                findReplaceAll = True
                busformReturn = 1
                Me.Close()
        End Select

    End Sub

    '**************************************************************
    Sub convertTextToGlossary()
        Dim yy As Integer = 0
        Dim xx, ww, zz, c As Integer
        Dim debris() As String
        Dim punctuation As String = ",;:|"        'OR language can inflect synonym/homonym
        Dim temp As String

        ' A tab is required at position 2 or later, so text with no tab, or whose only tab is the
        ' first character, is refused before parsing.
        If InStr(2, TextBox1.Text, vbTab) = 0 Then
            WfMessageBox("Please paste some columned text!", MsgBoxStyle.OkOnly, "PlusTools")
            Exit Sub
        End If

        temp = Replace(TextBox1.Text, vbLf, vbCr)       'convert all Lf to Cr, then remove superfluous Cr
        temp = Replace(temp, vbCrLf & vbLf, vbCr)
        temp = Replace(temp, vbLf, "")         'almost couldn't help but quote Pink Floyd!
        temp = Replace(temp, vbCrLf, vbCr)
        temp = Replace(temp, vbCr & vbCr, vbCr)

        ' zh is shared with insertNewItemAt, which grows it while this loop runs. The Do While
        ' rereads zh.Length on each pass, so inserted lines are converted too.
        zh = Split(temp, vbCr)

        xx = 0
        Do While xx < zh.Length
            zg = Split(zh(xx), vbTab)
            ' Only lines with a tab and non-empty first two columns become rows. Other lines add
            ' nothing and leave yy unchanged, so blank lines and half-filled lines are dropped.
            If zg.Length > 1 Then
                If zg(0).Length > 0 And zg(1).Length > 0 Then
                    ' The marks are tried in the order of the punctuation string, and the first
                    ' one present cuts the source at its first occurrence. Example: for "AMAZING,
                    ' INCREDIBLE TAB INCROYABLE", zz = 8 and zg(0) becomes "AMAZING".
                    ' insertNewItemAt(xx, 8) then puts "INCREDIBLE TAB INCROYABLE" at zh(xx + 1),
                    ' which the next pass turns into its own row.
                    If zg(0) Like "*[\,\;\:\|]*" Then           'deal with punctuation
                        For ww = 1 To punctuation.Length          'synonym/homonym sorted out
                            zz = InStr(zg(0), Mid(punctuation, ww, 1))
                            If zz > 0 Then
                                zg(0) = Mid(zg(0), 1, zz - 1)
                                insertNewItemAt(xx, zz)
                                Exit For
                            End If
                        Next ww
                    End If

                    ListViewGlo.Items.Add(zg(0))               'source
                    ' At most five columns after the source are kept (ww from 1 to 5), matching
                    ' the six column widths set in redrawFilter. Extra columns are ignored.
                    For ww = 1 To zg.Length - 1                    'target & comments
                        If ww > 5 Then Exit For
                        ListViewGlo.Items(yy).SubItems.Add(zg(ww))
                    Next ww
                    yy = yy + 1
                    ' The caption is refreshed every 11 lines. With 200 lines, at xx = 44 it shows
                    ' CInt(44 / 200 * 100) = 22%.
                    If (xx Mod (11)) = 0 Then
                        c = CInt((xx / zh.Length) * 100)
                        Me.Text = "Creating a preview " & CStr(c) & "%"
                    End If

                End If
            End If
            xx = xx + 1
        Loop
        Me.Text = "Copy-paste a glossary from columned text"
    End Sub
    '**************************************************************

    Sub insertNewItemAt(k As Integer, cutAt As Integer)
        ' Inserts after line k the part of zh(k) that follows position cutAt. cutAt lies inside
        ' the first column, which is a prefix of zh(k), so it points at the same character there.
        ' Nothing is inserted when no tab follows cutAt, so a split piece always keeps its target
        ' column.
        Dim xx, yy As Integer
        yy = InStr(cutAt, zh(k), vbTab)
        If yy = 0 Then Exit Sub

        ' The upper bound Length + 2 adds three slots. After the shift the array ends in empty
        ' elements, which have no tab and are skipped by the caller's zg.Length test.
        ReDim Preserve zh(zh.Length + 2)   'last  entry is already = ""

        For xx = zh.Length - 1 To k + 1 Step -1
            zh(xx) = zh(xx - 1)
        Next xx
        ' Trim drops the space after the mark. With cutAt 8, "AMAZING, INCREDIBLE TAB INCROYABLE"
        ' yields "INCREDIBLE TAB INCROYABLE".
        zh(k + 1) = Trim(Mid(zh(k), cutAt + 1))
    End Sub

    ''' <summary>
    ''' Sends the trimmed TextBox1 text through catTool.translateBlob, then shows targetDocAfterMT
    ''' in TextBox2 only when it holds more than one character. Both are emptied first, so a skipped
    ''' or empty translation leaves no earlier result on screen.
    ''' </summary>
    Sub translateTextbox()
        Dim mySource As String = TextBox1.Text.Trim
        targetDocAfterMT = ""                           'IMPORTANT, or drives us crazy!!!
        TextBox2.Text = ""
        vbBusy = False
        blockEvents = False

        ' Text that is "stop" plus at most one more character, such as "Stop.", compared
        ' case-insensitively, is treated as a command and is not translated.
        If InStr(1, mySource, "stop", vbTextCompare) = 1 And Len(mySource) < 6 Then Exit Sub
        ' The banners that enableClipTranslate writes start with "<CLIPBOARD TRANSLATION", so they
        ' are never sent for translation.
        If Len(mySource) < 1 Or InStr(mySource, "<CLIPBOARD TRANSLATION") = 1 Then
            'signal block to turn off modeless return
            Exit Sub
        End If

        catTool.translateBlob(mySource)

        If Len(targetDocAfterMT) > 1 Then TextBox2.Text = targetDocAfterMT
        ' The background follows the theme, and CheckBox1 is recoloured to match because it does
        ' not pick up the new form colour here.
        If currentTheme = 1 Then
            Me.BackColor = Color.DarkBlue
            CheckBox1.BackColor = Me.BackColor
        Else
            Me.BackColor = Color.Turquoise
            CheckBox1.BackColor = Me.BackColor
        End If
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Button1 is the accept button in every mode. The form closes at the end unless a branch
        ' exits early: clipTranslate always stays open, and align stays open on invalid input.
        busformReturn = 1                      'by default

        Select Case filterDialog
            Case "glossary"
                ' With catMinimalSetup the previewed rows are written straight to the glossary
                ' file. Otherwise the same text is left in thisEntry for the caller.
                If catMinimalSetup Then writeStringIntoFile(getGlossaryFileName, getListViewGloAsString()) Else thisEntry = getListViewGloAsString()

            Case "newEntry"
                ' The six boxes map in order to tuFields(0) to tuFields(5), the slots redrawFilter
                ' filled them from.
                tuFields(0) = TextBox1.Text
                tuFields(1) = TextBox2.Text
                tuFields(2) = TextBox3.Text
                tuFields(3) = TextBox4.Text
                tuFields(4) = TextBox5.Text
                tuFields(5) = TextBox6.Text
                ' A choice is copied only from an enabled checkbox, so a glossary that is not
                ' available keeps its previous flag.
                If CheckBox1.Enabled Then gloAddToCritical = CheckBox1.Checked
                If CheckBox2.Enabled Then gloAddToAuxiliary = CheckBox2.Checked
                If CheckBox3.Enabled Then gloAddToRemote = CheckBox3.Checked

            Case "clipTranslate"        'this runs plugin with TextBox in automatic mode.
                ' Translates now and keeps the form open, re-arming the timer with the -43 marker
                ' that redrawFilter and enableClipTranslate also use.
                translateTextbox()
                modelessFormRunning = -43
                solnorix.Timer1.Start()
                timerIsStarted = True
                Exit Sub

            Case "align"
                ' Codes starting with "xx" are emptied, so they fail the 2-to-6 character check
                ' below. Length is checked before trimming, and the codes are stored trimmed.
                If InStr(TextBox3.Text, "xx") = 1 Then TextBox3.Text = ""
                If InStr(TextBox4.Text, "xx") = 1 Then TextBox4.Text = ""

                If TextBox3.Text.Length < 2 Or TextBox3.Text.Length > 6 Or TextBox4.Text.Length < 2 Or TextBox4.Text.Length > 6 Then
                    MsgBox("Please enter valid language codes!")
                    Exit Sub
                End If
                flObject(fnNb).bSourceLang = TextBox3.Text.Trim
                flObject(fnNb).bTargetLang = TextBox4.Text.Trim

                If TextBox5.Text.Length < 1 Then
                    MsgBox("Please choose a user ID for the TM!")
                    Exit Sub
                End If

                If TextBox6.Text.Length < 1 Then
                    MsgBox("Please choose an aligned TM file name")
                    Exit Sub
                End If
                ' makeValidFileName is applied to the typed name before applicationDir is
                ' prefixed, so the aligned TM lands in that folder.
                fileName(fnNb, 0) = makeValidFileName(TextBox6.Text)
                fileName(fnNb, 0) = applicationDir & fileName(fnNb, 0)

                fileUserNameIni = TextBox5.Text.Trim
                sourceAsSeenInBrowser = TextBox1.Text
                targetAsSeenInBrowser = TextBox2.Text
                ' The -17 marker is set only after every check has passed.
                modelessFormRunning = -17

            Case "about"

            Case "confirm"      'find/replace: 1st box = found text; 2nd box = replacement text
                busformReturn = 1

            Case "setupMT"
                buildMT()

            Case "inputbox"
                ' Cr becomes CrLf, then every Lf is removed, so lines end with Cr alone: "a CrLf
                ' b" becomes "a CrLfLf b" and then "a Cr b".
                thisEntry = Replace(TextBox1.Text, vbCr, vbCrLf)
                thisEntry = Replace(thisEntry, vbLf, "")
        End Select
        ' blockEvents is cleared before closing, so other forms' handlers are not left suppressed.
        blockEvents = False
        Me.Close()
    End Sub

    ''' <summary>
    ''' Rebuilds mtDef for mtChannel from scratch, from CheckBox1 and then TextBox1 to TextBox7, as
    ''' the tags active, id, json, url, session, header, post and key. redrawFilter reads each back
    ''' by its tag with findIniParam, so the tag names must match on both sides.
    ''' </summary>
    Sub buildMT()
        Dim aa As Integer
        Dim temp As String = ""

        ' The engine is active only when it is checked and its definition does not contain
        ' "XX:Custom" in any case. This assignment discards the whole previous definition, and
        ' every field below is appended to it.
        If CheckBox1.Checked And InStr(1, mtProperties(mtChannel).mtDef, "XX:Custom", vbTextCompare) = 0 Then mtProperties(mtChannel).mtDef = "[active=yes]" _
        Else mtProperties(mtChannel).mtDef = "[active=no]"

        For aa = 1 To 7
            temp = Controls("TextBox" & aa).Text
            ' Request headers (box 5) and POST data (box 6) store line breaks as a literal \n,
            ' which convertLinesInTextBox turns back. Typed "A: 1 CrLf B: 2" is stored as "A:
            ' 1\nB: 2".
            If aa > 4 And aa < 7 Then
                temp = Replace(temp, vbLf, "")          'deals with Windows Cr, Lf or CrLf situations
                temp = Replace(temp, vbCr, "\n")        'JSON standard use of \n for Windows line breaks
            End If
            If temp Is Nothing Then temp = ""
            ' Each value ends at the next "]" when it is read back with findIniParam, so brackets
            ' are listed here with the &#91; and &#93; forms that redrawFilter turns back. The
            ' key, box 7, is stored as typed.
            If aa < 7 Then ListReplace(temp, ",^013^010:,^013:,^010:,[:&#91;,]:&#93;,:", CompareMethod.Binary)
            Select Case aa
                Case 1
                    mtProperties(mtChannel).mtDef &= "[id=" & temp & "]"
                Case 2
                    mtProperties(mtChannel).mtDef &= "[json=" & temp & "]"
                Case 3
                    If InStr(1, temp, "http://", vbTextCompare) = 0 And InStr(1, mtProperties(mtChannel).mtDef, "XX:Custom", vbTextCompare) > 0 _
                    Then temp = "Use this line to set up a new custom MT engine"
                    mtProperties(mtChannel).mtDef &= "[url=" & temp & "]"
                Case 4
                    mtProperties(mtChannel).mtDef &= "[session=" & temp & "]"
                Case 5
                    mtProperties(mtChannel).mtDef &= "[header=" & temp & "]"
                Case 6
                    mtProperties(mtChannel).mtDef &= "[post=" & temp & "]"
                Case 7
                    mtProperties(mtChannel).mtDef &= "[key=" & temp & "]"
            End Select
        Next aa
    End Sub

    Public Sub ShowLicense()
        ' Joins the license text with ~ separators, like the other messages in this form, and
        ' shows it with WfMessageBox.
        Dim tempLicense As String = ""

        tempLicense = "All Rights Reserved~~" & ptCopyright
        tempLicense &= "~~Free for personal use by self-employed/freelance translators and linguists" _
                 & ". Contact contact@vendor.example for corporate or institutional uses.~~"
        tempLicense &= "The software is provided ""as is"", without warranty of any kind, express or implied," _
                  & " including but not limited to the warranties of merchantability," _
                  & " fitness for a particular purpose and noninfringement. In no event shall the authors or copyright" _
                  & " holders be liable for any claim, damages or other liability, whether in an action of contract," _
                  & " tort or otherwise, arising from, out of or in connection with the software" _
                  & " or the use or other dealings in the software."
        WfMessageBox(tempLicense, MsgBoxStyle.OkOnly, "License")
    End Sub

    Function getListViewGloAsString() As String
        ' Serialises ListViewGlo as tab-delimited text below the makeTXTheader line. Every cell,
        ' including the last, is followed by a tab, so the row AMAZING/INCROYABLE becomes "AMAZING
        ' TAB INCROYABLE TAB CrLf".
        Dim xx, yy, n As Integer
        Dim saveBehavior As Integer
        Dim temp As String

        ' fnPtr(fnNb, 6) is forced to 1 only while the header is built and is restored right
        ' after, so the caller's setting is unchanged.
        saveBehavior = fnPtr(fnNb, 6)
        fnPtr(fnNb, 6) = 1
        getListViewGloAsString = makeTXTheader() & vbCrLf
        fnPtr(fnNb, 6) = saveBehavior

        With ListViewGlo
            yy = .Items.Count - 1
            ' With no item, only the header line is returned.
            If yy >= 0 Then
                For xx = 0 To yy
                    getListViewGloAsString = getListViewGloAsString & .Items.Item(xx).Text & vbTab
                    For aa As Integer = 1 To .Items.Item(xx).SubItems.Count - 1
                        getListViewGloAsString = getListViewGloAsString & .Items.Item(xx).SubItems.Item(aa).Text & vbTab
                    Next aa
                    getListViewGloAsString = getListViewGloAsString & vbCrLf
                    ' The yy > 0 test avoids a division by zero when there is one item. With 45
                    ' items (yy = 44), at xx = 33 the caption shows 75%.
                    If (xx Mod (11)) = 0 And yy > 0 Then
                        n = CInt((xx / yy) * 100)
                        Me.Text = "Saving glossary " & CStr(n) & "%"
                    End If
                Next xx
            End If
        End With
    End Function

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        'Cancel button, but we might also want to do clean up first:
        Select Case filterDialog
            Case "newEntry"
                busformReturn = 2
                Me.Close()
                Exit Sub

            Case "confirm"
                busformReturn = 7
                Me.Close()
                Exit Sub

            Case "setupMT"
                ' buildMT runs first, so the stored definition matches the boxes before testMT is
                ' called. The form stays open for further edits.
                buildMT()
                testMT()

            Case "about"
                ShowLicense()
        End Select
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' Only the listed modes set busformReturn to 2. newEntry, clipTranslate and about just
        ' close and keep whatever value was set before.
        Select Case filterDialog
            Case "glossary", "connectWFR", "setupMT", "align", "inputbox", "confirm"
                busformReturn = 2
                modelessFormRunning = 0      'we want no modeless form
        End Select
        Me.Close()
    End Sub

    Private Sub Label3_Click(sender As Object, e As EventArgs) Handles Label3.Click
        ' The link is active only in about mode, because Label3 is the Note label in newEntry.
        If filterDialog = "about" Then Process.Start("https://docs.vendor.example/PlusTools/PlusTools_Documentation.html")
    End Sub

    Public Sub showGlossaryPreview()
    End Sub

    Sub redrawFilter()
        ' Lays out the form for the filterDialog mode, using setCtrl with reZoom-scaled sizes, and
        ' fills the fields from shared state. It ends by placing the focus. Load calls it with
        ' blockEvents set, so the text and check assignments here do not trigger the handlers.
        Dim temp1, temp2, temp3 As String
        Dim tempWidth, tempLeft As Integer

        temp1 = ""
        temp2 = ""
        temp3 = ""
        ' resetControls runs only when uiFontSize is above 5.
        If uiFontSize > 5 Then resetControls(Me)

        If filterDialog Is Nothing Then filterDialog = ""

        Select Case filterDialog

            Case "glossary"
                ListViewGlo.Items.Clear()
                Me.Text = "(Copy, then) Paste terminology from the clipboard"
                ' Glossary and align modes fill the larger window minus 20 scaled pixels, inset by
                ' 10.
                Me.Height = solnorix.Height - reZoom(20)
                Me.Width = solnorix.Width - reZoom(20)
                Me.Top = solnorix.Top + reZoom(10)
                Me.Left = solnorix.Left + reZoom(10)

                tempWidth = reZoom(40)
                ' tempWidth (40 scaled) serves as the top offset. tempLeft is the width of each
                ' half: TextBox1 sits on the left, and ListViewGlo starts 40 scaled pixels right
                ' of that width.
                tempLeft = (ClientSize.Width - reZoom(60)) / 2
                TextBox1.Multiline = True
                TextBox2.Multiline = True
                TextBox1.ScrollBars = ScrollBars.Both

                setCtrl(TextBox1, tempWidth, -20, tempLeft, ClientSize.Height - tempWidth - reZoom(50), temp1, "", -1)
                TextBox1.MaxLength = 500000

                setCtrl(Label1, -12, -20, TextBox2.Width, -31, "Paste terminology content. Edit it here if needed. Click here for guidance", "", -1)
                Label1.AutoSize = True
                setCtrl(ListViewGlo, tempWidth, tempLeft + reZoom(40), tempLeft, ClientSize.Height - tempWidth - reZoom(50), "", "", -1)

                setCtrl(Button5, -6, tempLeft + reZoom(40), 90, 29, "Preview", "", -1)
                ' tempLeft is reused as the top of the buttons, 10 scaled pixels below TextBox1.
                tempLeft = TextBox1.Top + TextBox1.Height + reZoom(10)
                setCtrl(Button1, tempLeft, ClientSize.Width - reZoom(210), -190, -30, "Save as previewed", "", -1)
                setCtrl(Button2, tempLeft, ClientSize.Width - reZoom(320), -90, -30, "Cancel", "", -1)
                For xx As Integer = 0 To 5
                    Select Case xx
                        Case 0 To 2
                            ' Three wide columns at 28% and three narrow ones at 5% take 99% of
                            ' the list width.
                            ListViewGlo.Columns(xx).Width = ListViewGlo.Width * 0.28
                        Case 3 To 5
                            ListViewGlo.Columns(xx).Width = ListViewGlo.Width * 0.05
                    End Select
                Next

                ListViewGlo.HeaderStyle = ColumnHeaderStyle.Clickable

                ' Save, Preview and the list stay hidden while TextBox2 holds fewer than two
                ' characters. TextBox1_KeyUp and TextBox1_MouseUp reveal them once TextBox1 has
                ' more than two.
                If TextBox2.Text.Length < 2 Then
                    Button1.Visible = False
                    Button5.Visible = False
                    ListViewGlo.Visible = False
                End If

                setCtrl(Label2, Button1.Top + 2, -20, Button2.Left - 24, -31, "File: " & getGlossaryFileName, "", -1)

            Case "align"
                ' Missing codes fall back to the user's languages. The short codes keep the first
                ' two characters, so "en-US" gives "en".
                If flObject(fnNb).bSourceLang.Length < 1 Then flObject(fnNb).bSourceLang = userSourceLang
                If flObject(fnNb).bTargetLang.Length < 1 Then flObject(fnNb).bTargetLang = userTargetLang
                flObject(fnNb).bSrcLng = Mid(flObject(fnNb).bSourceLang, 1, 2)   'the 3-4 2-letter code isn't reliable enough
                flObject(fnNb).bTrgLng = Mid(flObject(fnNb).bTargetLang, 1, 2)   'the 3-4 2-letter code isn't reliable enough

                Me.Text = "PlusTools Aligner"
                Me.Height = solnorix.Height - reZoom(20)
                Me.Width = solnorix.Width - reZoom(20)
                Me.Top = solnorix.Top + reZoom(10)
                Me.Left = solnorix.Left + reZoom(10)

                ' The hint text is recognised by fragments in TextBox_TextChanged and in both
                ' MouseUp handlers, so changes to its wording must be matched there.
                temp1 = "Paste source text here." & kTilde & kTilde & "Please paste a minimum 1,000 of characters, a maximum of 500,000 characters (approximately " _
                & "250 pages)."
                temp1 = Replace(temp1, kTilde, vbCrLf)

                tempWidth = reZoom(40)
                tempLeft = (ClientSize.Width - reZoom(60)) / 2

                TextBox1.Multiline = True
                TextBox2.Multiline = True
                TextBox1.ScrollBars = ScrollBars.Both
                setCtrl(TextBox1, tempWidth, -20, tempLeft, ClientSize.Height - tempWidth - reZoom(50), temp1, "", -1)

                TextBox1.MaxLength = 500000

                ' The target box gets the same hint with "source" swapped for "target".
                temp1 = Replace(temp1, "source", "target")
                setCtrl(TextBox2, tempWidth, tempLeft + reZoom(40), tempLeft, ClientSize.Height - tempWidth - reZoom(50), temp1, "", -1)
                TextBox2.ScrollBars = ScrollBars.Both

                TextBox2.MaxLength = 500000

                setCtrl(Label1, -12, -20, -180, -31, "Source language ", "", -1)
                Label1.AutoSize = True

                setCtrl(TextBox3, -10, Label1.Width + reZoom(20), -70, -31, flObject(fnNb).bSourceLang, "", -1)
                setCtrl(Label2, -12, tempLeft + reZoom(40), 180, 31, "Target language ", "", -1)
                Label2.AutoSize = True

                setCtrl(TextBox4, -10, tempLeft + Label2.Width + reZoom(40), -70, -31, flObject(fnNb).bTargetLang, "", -1)

                tempLeft = TextBox1.Top + TextBox1.Height + reZoom(10)
                setCtrl(Button1, tempLeft, ClientSize.Width - reZoom(120), -90, -30, "Align", "", -1)
                setCtrl(Button2, tempLeft, ClientSize.Width - reZoom(220), -90, -30, "Cancel", "", -1)

                setCtrl(Label4, tempLeft + reZoom(3), -20, -120, -31, "User ID: ", "", -1)
                Label4.AutoSize = True

                setCtrl(TextBox5, tempLeft, Label4.Width + reZoom(20), -70, -31, fileUserNameIni, "", -1)

                tempWidth = TextBox5.Left + reZoom(100)
                setCtrl(Label5, tempLeft + reZoom(3), tempWidth, -100, -31, "Aligned TM name:", "", -1)
                Label5.AutoSize = True

                ' The default name for en and fr is "ALIGN_en2fr_" followed by month, day, 12-hour
                ' hour and minute, then ".txt".
                temp1 = "ALIGN_" & flObject(fnNb).bSrcLng & "2" _
                         & flObject(fnNb).bTrgLng & Date.Now.ToString("_MMddhhmm") & ".txt"

                setCtrl(TextBox6, tempLeft, tempWidth + Label5.Width + reZoom(10), -270, -31, temp1, "", -1)

            Case "clipTranslate"
                Me.Text = "Clipboard translation"
                Me.Width = reZoom(650)
                Me.Height = reZoom(300)

                ' The two boxes split the client width minus 30 scaled pixels. Here tempLeft holds
                ' the box height.
                tempWidth = (ClientSize.Width - reZoom(30)) / 2        'width of the 2 text boxes
                tempLeft = ClientSize.Height - reZoom(50)                   'the box height

                TextBox1.Multiline = True
                setCtrl(TextBox1, -10, -10, tempWidth, tempLeft, temp1, "", -1)

                TextBox2.Multiline = True
                setCtrl(TextBox2, -10, TextBox1.Left + TextBox1.Width + reZoom(10), tempWidth, tempLeft, temp1, "", -1)

                setCtrl(Button1, ClientSize.Height - reZoom(35), ClientSize.Width - reZoom(130), -90, -29, "Translate", "", -1) 'OK after resizing
                setCtrl(CheckBox1, Button1.Top + 4, reZoom(10), reZoom(150), -29, "Automatic mode", "", -1)
                ' The Translate button shows only in manual mode, and the checkbox mirrors
                ' clipBoardMode.
                Button1.Visible = Not clipBoardMode
                CheckBox1.BackColor = Me.BackColor
                CheckBox1.Checked = clipBoardMode
                blockEvents = False

                ' The clipboard text at opening is kept in lastClip before the timer is started
                ' with the -43 marker.
                lastClip = My.Computer.Clipboard.GetText
                modelessFormRunning = -43
                solnorix.Timer1.Start()
                timerIsStarted = True
                tempLeft = Button1.Left + Button1.Width
                setCtrl(Label1, Button1.Top, tempLeft + 2, -30, -32, "ⓘ", "", -1)
                ' An info glyph is used normally and "?" in Mac mode.
                If isMacMode Then Label1.Text = "?"
                Label1.Font = New Font(gridFontName, 15, FontStyle.Regular)
                Label1.TextAlign = ContentAlignment.TopRight

            Case "newEntry"
                Me.Height = reZoom(350)         '1 greyed textbox
                Me.Width = reZoom(550)
                Me.Top = solnorix.Top + reZoom(120)
                Me.Left = solnorix.Left + reZoom(120)
                Me.Text = "Adding an entry to the glossary"

                tempWidth = (ClientSize.Width - reZoom(30)) / 2
                setCtrl(TextBox1, -30, -10, tempWidth, reZoom(23), tuFields(0), "", -1)
                setCtrl(TextBox2, -30, tempWidth + reZoom(20), tempWidth, reZoom(23), tuFields(1), "", -1)

                setCtrl(Label1, -10, -10, tempWidth, reZoom(23), "Source", "", -1)
                setCtrl(Label2, -10, TextBox2.Left, tempWidth, reZoom(23), "Target", "", -1)

                tempLeft = TextBox1.Top + TextBox1.Height + reZoom(10)
                setCtrl(Label3, tempLeft, -10, -90, -23, "Note", "A note describing the glossary entry, is applicable.", -1)

                tempWidth = ClientSize.Width - reZoom(20)
                TextBox3.Multiline = True
                setCtrl(TextBox3, tempLeft + Label3.Height, -10, tempWidth, reZoom(90), tuFields(2), "", -1)        'comments

                tempLeft = TextBox3.Top + TextBox3.Height + reZoom(40)
                tempWidth = (ClientSize.Width - reZoom(40)) / 3

                setCtrl(TextBox4, tempLeft, -10, tempWidth, reZoom(23), tuFields(3), "", -1)     'w/d
                setCtrl(TextBox5, tempLeft, TextBox4.Left + TextBox4.Width + reZoom(10), tempWidth, reZoom(23), tuFields(4), "", -1)     'source lang
                setCtrl(TextBox6, tempLeft, TextBox5.Left + TextBox5.Width + reZoom(10) - 1, tempWidth, reZoom(23), tuFields(5), "", -1) 'source term

                temp1 = "Optional field for custom meta-tag or code"
                setCtrl(Label4, tempLeft - reZoom(23), -10, tempWidth, reZoom(23), "F1", temp1, -1)
                setCtrl(Label5, tempLeft - reZoom(23), TextBox5.Left, tempWidth, reZoom(23), "F2", temp1, -1)
                setCtrl(Label6, tempLeft - reZoom(23), TextBox6.Left, tempWidth, reZoom(23), "F3", temp1, -1)

                myMessageBox(Me, Label1, Button1, Button2, Button3, "&OK", "", "&Cancel", True)
                tempLeft = Button1.Top + 3                         'that's for 1st checkbox only

                ' Glossary target checkboxes appear only without catMinimalSetup. Critical and
                ' auxiliary are enabled only when their file name is longer than four characters
                ' and the matching user flag is set. Remote depends on userUsesRemoteGlossary
                ' alone.
                If Not catMinimalSetup Then
                    setCtrl(Label7, tempLeft - 25, -10, tempWidth, reZoom(23), "Add to the following glossaries:", "", -1)
                    Label7.AutoSize = True

                    setCtrl(CheckBox1, tempLeft, -10, tempWidth, reZoom(23), "critical", "", -1)
                    CheckBox1.AutoSize = True
                    CheckBox1.Checked = gloAddToCritical
                    CheckBox1.Enabled = (Len(catGlossaryFile(0)) > 4) And userUsesGlo1

                    setCtrl(CheckBox2, tempLeft, CheckBox1.Left + CheckBox1.Width + reZoom(16), tempWidth, reZoom(23), "auxiliary", "", -1)
                    CheckBox2.AutoSize = True
                    CheckBox2.Checked = gloAddToAuxiliary
                    CheckBox2.Enabled = (Len(catGlossaryFile(1)) > 4) And userUsesGlo2

                    setCtrl(CheckBox3, tempLeft, CheckBox2.Left + CheckBox2.Width + reZoom(16), tempWidth, reZoom(23), "remote", "", -1)
                    CheckBox3.AutoSize = True
                    CheckBox3.Checked = gloAddToRemote
                    CheckBox3.Enabled = userUsesRemoteGlossary
                End If

            Case "setupMT"
                Me.Text = "Set up Machine Translation"
                Me.Width = reZoom(800)
                Me.Height = reZoom(624)
                Me.Top -= reZoom(100)
                Me.Left = solnorix.Left + reZoom(100)

                ' Except in debugger mode, ReplaceIfFound is applied 20 times to swap freeMTkey
                ' for the {apiKey} token before the fields are read.
                If Not isDebugger Then
                    For aa As Integer = 0 To 19
                        ReplaceIfFound(mtProperties(mtChannel).mtDef, freeMTkey, "{apiKey}", CompareMethod.Binary)     'we erase API key in PlusTools_config.json
                    Next aa
                End If

                tempLeft = reZoom(10)

                setCtrl(Label1, tempLeft, -10, -180, -23, "Name:", "format: 2-letter abbreviation, colon, friendly name (short)", -1)
                setCtrl(Label2, tempLeft, -200, -180, -23, "JSON result key:", "This is used to spot the translation in the data returned by MT", -1)

                ' Each field is read by findIniParam up to the next "]", which is why buildMT
                ' writes brackets inside values as &#91; and &#93; and they are turned back here.
                temp1 = findIniParam(mtProperties(mtChannel).mtDef, "[id=", "]")
                setCtrl(TextBox1, tempLeft + reZoom(23), -10, -180, -29, temp1, "", -1)
                TextBox1.Multiline = False

                temp1 = findIniParam(mtProperties(mtChannel).mtDef, "[json=", "]")
                temp1 = Replace(temp1, "&#91;", "[")
                temp1 = Replace(temp1, "&#93;", "]")
                setCtrl(TextBox2, tempLeft + reZoom(23), -200, -180, -29, temp1, "", -1)

                setCtrl(CheckBox1, tempLeft + reZoom(23), -390, -200, -29, "Active", "This MT engine is active", -1)
                ' The Active box is checked when the definition contains "[active=yes]" in any
                ' case.
                CheckBox1.Checked = InStr(1, mtProperties(mtChannel).mtDef, "[active=yes]", vbTextCompare) > 0

                tempLeft += reZoom(58)
                setCtrl(Label3, tempLeft, -10, ClientSize.Width - reZoom(20), -23, "URL:", "", -1)
                temp1 = findIniParam(mtProperties(mtChannel).mtDef, "[url=", "]")
                temp1 = Replace(temp1, "&#91;", "[")
                temp1 = Replace(temp1, "&#93;", "]")
                setCtrl(TextBox3, tempLeft + reZoom(23), -10, ClientSize.Width - reZoom(20), -29, temp1, "", -1)

                tempLeft += reZoom(59)
                setCtrl(Label4, tempLeft, -10, ClientSize.Width - reZoom(20), reZoom(23), "Session headers:", "These headers are sent only once, when opening a session", -1)

                temp1 = findIniParam(mtProperties(mtChannel).mtDef, "[session=", "]")
                setCtrl(TextBox4, tempLeft + reZoom(23), -10, ClientSize.Width - reZoom(20), -59, temp1, "", -1)
                TextBox4.Multiline = True
                ' convertLinesInTextBox restores brackets and real line breaks, reversing what
                ' buildMT stored.
                convertLinesInTextBox(TextBox4)

                tempLeft += (TextBox4.Height + reZoom(33))
                setCtrl(Label5, tempLeft, 10, ClientSize.Width - reZoom(20), -23, "Request headers:", "These headers are sent with every request", -1)

                temp1 = findIniParam(mtProperties(mtChannel).mtDef, "[header=", "]")
                setCtrl(TextBox5, tempLeft + reZoom(23), -10, ClientSize.Width - reZoom(20), -59, temp1, "", -1)
                TextBox5.Multiline = True
                convertLinesInTextBox(TextBox5)

                tempLeft += (TextBox5.Height + reZoom(33))
                setCtrl(Label6, tempLeft, -10, ClientSize.Width - reZoom(20), -23, "POSTed data:", "Data to POST (if empty, HTTP uses a GET method).", -1)

                temp1 = findIniParam(mtProperties(mtChannel).mtDef, "[post=", "]")
                setCtrl(TextBox6, tempLeft + reZoom(23), -10, ClientSize.Width - reZoom(20), -119, temp1, "", -1)
                TextBox6.Multiline = True
                convertLinesInTextBox(TextBox6)

                tempLeft += (TextBox6.Height + reZoom(33))
                setCtrl(Label7, tempLeft, -10, ClientSize.Width - reZoom(20), -23, "API key:", "This key is provided by your MT provider, not Solnorix.", -1)

                temp1 = findIniParam(mtProperties(mtChannel).mtDef, "[key=", "]")
                setCtrl(TextBox7, tempLeft + reZoom(23), reZoom(10), ClientSize.Width - reZoom(20), -29, temp1, "", -1)
                ' The API key is masked except while the box has focus (see TextBox7_Enter and
                ' Leave).
                TextBox7.PasswordChar = "*"

                tempLeft = ClientSize.Height - reZoom(48)
                setCtrl(Button1, tempLeft, ClientSize.Width - reZoom(70), -60, -30, "OK", "", -1)
                setCtrl(Button2, tempLeft, ClientSize.Width - reZoom(170), -90, -30, "Cancel", "", -1)
                setCtrl(Button3, tempLeft, -10, -80, -30, "Test", "", -1)

            Case "about"
                Me.Width = reZoom(310)
                ' The image area is a fixed 256 pixels, unscaled, plus the scaled space for text
                ' and buttons.
                Me.Height = reZoom(210) + 260
                Me.Text = "About +Tools"
                Label8.Image = My.Resources.PlusTools
                tempLeft = CInt((ClientSize.Width - 256) / 2)
                setCtrl(Label8, 2, tempLeft, 256, 256, "", "", -1)

                temp1 = Replace("Solnorix +Tools" & "~~Version 0.8.5.8, " _
                                & "All Rights Reserved~" & ptCopyright, kTilde, vbCrLf)
                setCtrl(Label2, 258, 0, ClientSize.Width, 90, temp1, "", -1)
                Label2.AutoSize = True
                Label2.Left = CInt((ClientSize.Width - Label2.Width) / 2)
                Label2.Font = New Font(uiFontName, uiFontSize, FontStyle.Regular)
                Label2.TextAlign = ContentAlignment.MiddleCenter

                setCtrl(Label3, Label2.Top + Label2.Height + 12, 0, Label2.Width, -23, "+Tools Documentation", "", -1)
                Label3.ForeColor = UItextColor
                Label3.Font = New Font(uiFontName, uiFontSize, FontStyle.Underline)
                ' The theme-dependent link colour overrides the UItextColor set just above.
                If currentTheme = 1 Then Label3.ForeColor = Color.LightBlue Else Label3.ForeColor = Color.DarkBlue
                Label3.AutoSize = True
                Label3.Cursor = Cursors.Hand
                Label3.TextAlign = ContentAlignment.BottomCenter
                Label3.Left = CInt((ClientSize.Width - Label3.Width) / 2)

                setCtrl(Button1, ClientSize.Height - reZoom(42), -36, -90, -32, "&Close", "", -1)
                setCtrl(Button3, ClientSize.Height - reZoom(42), -140, -120, -32, "License", "", -1)
                Me.BackgroundImage = Nothing
            Case "confirm"
                Me.Height = reZoom(260)
                Me.Width = reZoom(560)
                ' The position saved by the Closing handler is reused only when both coordinates
                ' are non-zero, so the first opening keeps the default placement.
                If filterTestPos.X <> 0 And filterTestPos.Y <> 0 Then
                    Me.Left = filterTestPos.X
                    Me.Top = filterTestPos.Y
                End If
                Dim xx As Integer

                tempWidth = ClientSize.Width - reZoom(20)
                Me.Text = "Confirm replacement"
                setCtrl(Label1, 0, -10, tempWidth, -19, " Before replacement:", "", -1)

                TextBox1.Multiline = True
                setCtrl(TextBox1, -20, -10, tempWidth, -60, foundFindText, "", -1)

                setCtrl(Label2, -84, -10, tempWidth, -19, " After replacement:", "", -1)

                TextBox2.Multiline = True
                setCtrl(TextBox2, -104, -10, tempWidth, -60, foundReplacedText, "", -1)
                TextBox2.Multiline = True

                tempLeft = ClientSize.Height - reZoom(40)
                xx = ClientSize.Width
                ' Buttons run from the right: Cancel, Replace and Skip, with "Replace all" at the
                ' left edge.
                setCtrl(Button1, tempLeft, xx - reZoom(200), -90, -29, "Replace", "", -1)
                setCtrl(Button2, tempLeft, xx - reZoom(100), -90, -29, "Cancel", "", -1)
                setCtrl(Button3, tempLeft, xx - reZoom(300), -90, -29, "Skip", "", -1)
                setCtrl(Button4, tempLeft, -12, -120, -29, "Replace all", "", -1)

            Case Else   'for keyboard shortcuts on the document - should never be called
                ' For any other mode the form becomes a borderless picture, with black made
                ' transparent.
                Me.BackgroundImage = My.Resources.PlusTools
                Me.BackColor = Color.Black
                Me.TransparencyKey = Color.Black
                Me.ControlBox = False
                Me.Text = ""                'placeholder line of code
                Me.FormBorderStyle = FormBorderStyle.None
                ' Adding the border and title sizes back makes the client area exactly 256 by 256.
                Me.Width = 256 + Me.Width - Me.ClientSize.Width
                Me.Height = 256 + Me.Height - Me.ClientSize.Height
                Me.BackgroundImageLayout = ImageLayout.None
        End Select
        filterSetFocusToControl()
    End Sub

    Private Sub filterTest_Load(sender As Object, e As EventArgs) Handles Me.Load
        If applicationIsClosing Then Exit Sub
        ' blockEvents is held during the layout so the TextChanged, CheckedChanged and Enter
        ' handlers ignore the programmatic changes.
        blockEvents = True
        redrawFilter()
        blockEvents = False
    End Sub

    Sub convertLinesInTextBox(theSender As TextBox)
        ' Reverses buildMT's encoding. A stored "\r\n" first becomes "\n\n" and then "\n", so
        ' "A\r\nB" shows as A and B on two lines rather than with a blank line between them.
        Dim temp As String
        temp = Replace(theSender.Text, "&#91;", "[")
        temp = Replace(temp, "&#93;", "]")
        temp = Replace(temp, "\r", "\n")
        temp = Replace(temp, "\n\n", "\n")
        temp = Replace(temp, "\n", vbCrLf)
        theSender.Text = temp
    End Sub

    Sub filterSetFocusToControl()
        ' Any mode name longer than one character brings the form forward.
        If Len(filterDialog) > 1 Then
            Me.BringToFront()
            Me.Activate()
        End If

        ' In newEntry, TextBox1 gets the focus without its text being selected.
        If InStr(",newEntry,", filterDialog) > 0 Then
            If TextBox1.Visible And TextBox1.Enabled Then
                Me.ActiveControl = TextBox1
                Exit Sub
            End If
        End If

        Try
            ' Otherwise the first visible, enabled control among TextBox1, TextBox2, CheckBox1 and
            ' Button1 gets the focus, and text boxes also get selectTextBox. Exceptions here are
            ' swallowed.
            If TextBox1.Visible And TextBox1.Enabled Then
                Me.ActiveControl = TextBox1
                selectTextBox(TextBox1, False)
            ElseIf TextBox2.Visible And TextBox2.Enabled Then
                Me.ActiveControl = TextBox2
                selectTextBox(TextBox2, False)
            ElseIf CheckBox1.Visible And CheckBox1.Enabled Then
                Me.ActiveControl = CheckBox1
            ElseIf Button1.Visible And Button1.Enabled Then
                Me.ActiveControl = Button1
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Button1_MouseClick(sender As Object, e As MouseEventArgs) Handles Button1.MouseClick
        ' In about mode, Button1 is Close, and a mouse click closes the form.
        If filterDialog = "about" Then Me.Close()
    End Sub

    Private Sub CheckBox1_CheckedChanged(sender As Object, e As EventArgs) Handles CheckBox1.CheckedChanged
        ' The checkbox's meaning depends on the mode. In clipTranslate it switches automatic mode,
        ' hides Translate while automatic mode is on and returns the focus to TextBox1.
        If blockEvents Then Exit Sub
        Select Case filterDialog

            Case "clipTranslate"
                clipBoardMode = CheckBox1.Checked
                Button1.Visible = Not clipBoardMode
                TextBox1.Focus()
                Me.ActiveControl = TextBox1

            Case "setupTM"
                userUsesTM = CheckBox1.Checked

            Case "setupGlo"
                userUsesGlo1 = CheckBox1.Checked
        End Select
    End Sub

    Private Sub TextBox6_Enter(sender As Object, e As EventArgs) Handles TextBox6.Enter
        If blockEvents Then Exit Sub
        If filterDialog = "setupMT" Then
            ' While focused, the POST box grows down to 10 pixels above the buttons and is brought
            ' to the front. Leave shrinks it back to end above Label7.
            TextBox6.Height = Button1.Top - TextBox6.Top - 10
            TextBox6.BringToFront()
        End If
    End Sub

    Private Sub TextBox6_Leave(sender As Object, e As EventArgs) Handles TextBox6.Leave
        If filterDialog = "setupMT" Then TextBox6.Height = Label7.Top - TextBox6.Top - 10
    End Sub

    Private Sub TextBox7_Enter(sender As Object, e As EventArgs) Handles TextBox7.Enter
        If blockEvents Then Exit Sub
        ' The key is shown in clear text only while its box is edited, and not during layout.
        TextBox7.PasswordChar = ""
    End Sub

    Private Sub TextBox7_Leave(sender As Object, e As EventArgs) Handles TextBox7.Leave
        TextBox7.PasswordChar = "*"
    End Sub

    Private Sub TextBox_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles TextBox3.KeyUp, TextBox4.KeyUp
        ' The file name is rebuilt on every key release in the language boxes, for example
        ' "ALIGNED_en_fr_" plus yyMMdd-hhmm and ".txt". The language fields are copied from the
        ' boxes only when the name already starts with "ALIGNED_".
        If filterDialog = "align" Then
            If InStr(TextBox6.Text, "ALIGNED_") = 1 Then    'which is supposed to happen...
                flObject(fnNb).bSourceLang = TextBox3.Text
                flObject(fnNb).bSrcLng = Mid(flObject(fnNb).bSourceLang, 1, 2)   'the 3-4 2-letter code isn't reliable enough
                flObject(fnNb).bTargetLang = TextBox4.Text
                flObject(fnNb).bTrgLng = Mid(flObject(fnNb).bTargetLang, 1, 2)   'the 3-4 2-letter code isn't reliable enough
            End If
            TextBox6.Text = "ALIGNED_" & flObject(fnNb).bSrcLng & "_" _
                                  & flObject(fnNb).bTrgLng & Date.Now.ToString("_yyMMdd-hhmm") & ".txt"
        End If
    End Sub

    Public Sub enableClipTranslate(theMode As Boolean)
        ' When disabling, this writes a banner and sets modelessFormRunning to 0. When enabling,
        ' it writes a waiting banner, sets -43 and starts the timer. Both banners start with
        ' "<CLIPBOARD TRANSLATION", which translateTextbox refuses.
        clipBoardMode = theMode
        If Not clipBoardMode Then
            TextBox1.Text = "<CLIPBOARD TRANSLATION DISABLED>"
            modelessFormRunning = 0
        Else
            modelessFormRunning = -43
            TextBox1.Text = "<CLIPBOARD TRANSLATION ENABLED>" & vbCrLf & vbCrLf _
                        & "WAITING FOR CLIPBOARD CONTENT"
            solnorix.Timer1.Start()
            timerIsStarted = True
        End If
    End Sub
    Private Sub TextBox_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) _
    Handles TextBox1.KeyDown, TextBox2.KeyDown
        Select Case filterDialog

            Case "glossary"
                ' In Mac mode, Ctrl or Alt with V replaces the whole of TextBox1 with the
                ' clipboard text.
                If isMacMode And e.KeyCode = Keys.V And (e.Control Or e.Alt) Then TextBox1.Text = Clipboard.GetText

            Case "clipTranslate"        'toggle mode on/off with Key F9
                ' F9 flips the clipboard mode through enableClipTranslate.
                If e.KeyCode = Keys.F9 Then enableClipTranslate(Not clipBoardMode)

        End Select
    End Sub

    Private Sub TextBox_TextChanged(ByVal sender As Object, ByVal e As EventArgs) _
    Handles TextBox2.TextChanged, TextBox1.TextChanged
        ' Ignored during layout. In align mode the caption shows both character counts, and a box
        ' still showing its hint counts as 0.
        If blockEvents Then Exit Sub
        Dim sourceChars, targetChars As Integer
        Dim temp As String = TextBox1.Text

        If filterDialog = "align" Then
            If InStr(temp, "maximum of 500,000 characters (approximately") > 0 Then sourceChars = 0 Else sourceChars = TextBox1.TextLength
            If InStr(TextBox2.Text, "maximum of 500,000 characters (approximately") > 0 Then targetChars = 0 Else targetChars = TextBox2.TextLength
            Me.Text = "PlusTools Aligner   (" & CStr(sourceChars) & " source characters ~" & Str(targetChars) & " target characters)"
        End If

        If filterDialog = "clipTranslate" Then        'toggle mode on/off with commands start/stop
            ' "stop" (under 6 characters) disables, and "start" (under 7 characters, such as
            ' "Start.") re-enables and re-arms the timer. Both are case-insensitive and must begin
            ' the text.
            If InStr(1, temp, "stop", vbTextCompare) = 1 And Len(temp) < 6 Then enableClipTranslate(False)
            If InStr(1, temp, "start", vbTextCompare) = 1 And Len(temp) < 7 Then
                enableClipTranslate(True)
                modelessFormRunning = -43
                solnorix.Timer1.Start()
                timerIsStarted = True
            End If
        End If
    End Sub

    Private Sub filterTest_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' The saved Left and Top are what confirm mode restores on its next opening.
        modelessFormRunning = 0       'the previewer can't be in modeless mode.
        filterTestPos.X = Me.Left
        filterTestPos.Y = Me.Top
    End Sub

    Private Sub TextBox1_MouseUp(sender As Object, e As MouseEventArgs) Handles TextBox1.MouseUp
        If blockEvents Then Exit Sub
        ' Clicking a box that still shows the align hint clears it for pasting. In glossary mode,
        ' the hidden controls appear once there is text.
        If InStr(TextBox1.Text, "paste a minimum 1,000 of characters, a maximum of 500,000") > 0 Then TextBox1.Text = ""
        Select Case filterDialog

            Case "glossary"
                If Not Button1.Visible And TextBox1.Text.Length > 2 Then
                    Button1.Visible = True
                    Button5.Visible = True
                    ListViewGlo.Visible = True
                End If
            Case ""
        End Select
    End Sub

    Private Sub TextBox2_MouseUp(sender As Object, e As MouseEventArgs) Handles TextBox2.MouseUp
        If blockEvents Then Exit Sub
        If InStr(TextBox2.Text, "paste a minimum 1,000 of characters, a maximum of 500,000") > 0 Then TextBox2.Text = ""
    End Sub
    Private Sub Label1_Click(sender As Object, e As EventArgs) Handles Label1.Click
        ' Shows mode-specific guidance, with ~ used as the line separator in the message text.
        Select Case filterDialog

            Case "glossary"
                Dim temp1 As String = _
                     "Paste content copied from an external columned source: spreadsheet, wordprocessor table, tab-delimited TXT file, etc." _
                       & kTilde & "1st column = source terms, 2nd column = target terms, other columns are descriptions." _
                       & kTilde & kTilde & "Edit data in the textbox if needed, then click ""Preview"". Done!." _
                       & kTilde & kTilde & "Punctuation like , ; : | in the source entry is a separator, creating another entry, with the same target term." _
                       & kTilde & "For example," _
                       & kTilde & "     AMAZING, INCREDIBLE   >   INCROYABLE" _
                       & kTilde & "produces:" _
                       & kTilde & "     AMAZING      >   INCROYABLE" _
                       & kTilde & "     INCREDIBLE   >   INCROYABLE" _
                       & kTilde & "Words can have an ending asterisk: INCREDIBL*" _
                       & kTilde & "The first line may be a header - ignore it (but deletion is not a poblem)."

                WfMessageBox(temp1, MsgBoxStyle.OkOnly, "Quick addition of client terminology")

            Case "clipTranslate"
                Dim temp1 As String = "You can copy text (Ctrl+C) in other applications. The text will appear, click ""Translate"" to have it translated." & kTilde
                temp1 &= "In Automatic mode, text is automatically translated, then placed back in the clipboard with an audible beep." _
                       & " You can then use Ctrl+V, in other applications, to paste it to replace the selection."

                temp1 &= kTilde & kTilde & "To suspend/resume clipboard translation mode, press F9 on this dialog box."
                temp1 &= kTilde & kTilde & "In other applications, copy 'stop' to suspend, copy 'start' to resume."
                WfMessageBox(temp1, MsgBoxStyle.OkOnly, "Clipboard translation")
        End Select
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        Select Case filterDialog

            Case "glossary"
                ' The list is cleared first, giving convertTextToGlossary the empty list that its
                ' yy counter relies on.
                ListViewGlo.Items.Clear()
                convertTextToGlossary()
        End Select
    End Sub

    Private Sub filterTest_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' In glossary mode with an empty box, an existing glossary file is loaded only if it has a
        ' tab at position 2 or later, and the user is told what can be done with it.
        If filterDialog = "glossary" And Len(TextBox1.Text) < 2 Then
            Dim temp As String = getGlossaryFileName()
            Dim temp2 As String = Nothing
            If fileExists(temp, False) Then
                readFileIntoString(temp, temp2, "")
                If InStr(2, temp2, vbTab) > 0 Then
                    TextBox1.Text = temp2
                    WfMessageBox("A glossary already exists, and has been loaded. You can:" _
                                       & kTilde & kTilde & "   - Use it as it is, or edit it in the textbox, and/or add content to it." _
                                       & kTilde & kTilde & "   - Select it all (Ctrl/Option+A) and delete it, then paste new content to start anew." _
                                       , MsgBoxStyle.OkOnly, "PlusTools")
                End If
            End If
        End If
    End Sub

    Private Sub TextBox1_KeyUp(sender As Object, e As KeyEventArgs) Handles TextBox1.KeyUp
        ' Typing more than two characters reveals the Save, Preview and list controls hidden by
        ' redrawFilter.
        If Button1.Visible = False And filterDialog = "glossary" Then
            If TextBox1.Text.Length > 2 Then
                Button1.Visible = True
                Button5.Visible = True
                ListViewGlo.Visible = True
            End If
        End If
    End Sub
End Class
