''' <summary>
''' The general dialog. Load lays out the controls of the mode named in busFormDialogName. The
''' answer goes back through busformReturn (1 OK, 2 Cancel or closed, -33 go to settings) and the
''' variables each caller reads afterwards. The modal modes keep their place in busFormX/busFormY;
''' "progressBar" is the modeless window of showProgressBar.
''' </summary>
Public Class busForm
    Dim mode As String = ""
    Dim answered As Boolean
    ' The settings and filter pages are built in code; each control adds the routine that
    ' stores its value, and OK runs them all.
    Dim savers As New List(Of Action)
    Dim page As TabPage
    Dim pageX, pageY As Integer
    ' A filtered entry's concordance rank and its selection marker and pointer (from Chr(3) on): kept out of the edit box.
    Dim filterHead As String = "", filterMark As String = ""

    Private Sub busForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim m As Integer = reZoom(10)
        mode = busFormDialogName
        resetControls(Me)
        If mode = "progressBar" Then
            ' showProgressBar has set the title, size and place; Cancel flags the running job.
            setCtrl(Label1, m, m, ClientSize.Width - 2 * m, -36, Label1.Text, "", -1)
            setCtrl(ProgressBar1, Label1.Bottom + m \ 2, m, ClientSize.Width - 2 * m, -18, "", "", -1)
            setCtrl(Button2, ProgressBar1.Bottom + m, ClientSize.Width - reZoom(100), -90, -30, "Cancel", "", -1)
            If Button2.Bottom + m > ClientSize.Height Then ClientSize = New Size(ClientSize.Width, Button2.Bottom + m)
            Exit Sub
        End If
        busformReturn = 2
        ClientSize = New Size(reZoom(460), reZoom(170))
        Select Case mode
            Case "OS"
                Text = "PlusTools"
                ControlBox = False
                ClientSize = New Size(reZoom(420), reZoom(110))
                setCtrl(Label1, m, m, ClientSize.Width - 2 * m, -40, "Is this computer a Windows PC or a Mac?", "", -1)
                okCancel("Windows", "Mac")
                CancelButton = Nothing

            Case "http"
                ' Free-hand edit of a whole entry, a hex dump or the debug log.
                Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
                Dim w As Integer = Math.Min(Math.Max(boxXY.Width, reZoom(560)), CInt(area.Width * 0.9))
                Dim h As Integer = Math.Min(Math.Max(boxXY.Height, reZoom(300)), CInt(area.Height * 0.75))
                Text = "Edit"
                ClientSize = New Size(w + 2 * m, h + reZoom(60))
                With TextBox1
                    .Multiline = True : .ScrollBars = ScrollBars.Both : .AcceptsReturn = True : .AcceptsTab = True
                    .MaxLength = Integer.MaxValue
                    .WordWrap = InStr(editFreehand, "HEXA VIEW") = 0
                End With
                Dim inFile As String = entryInFile(editFreehand)
                If inFile.Length < editFreehand.Length Then filterMark = Mid(editFreehand, InStr(editFreehand, ChrW(3)))
                filterHead = Mid(editFreehand, 1, editFreehand.Length - filterMark.Length - inFile.Length)
                setCtrl(TextBox1, m, m, w, h, inFile, "", -1)
                okCancel("OK", "Cancel")

            Case "concordance"
                Text = "Concordance"
                setCtrl(Label1, m, m, -440, -20, "Show the units that contain:", "", -1)
                setCtrl(TextBox1, -34, m, -440, -24, findConc(fnNb), "", -1)
                setCtrl(CheckBox1, -68, m, -300, -22, "Exact phrase", "", -1)
                CheckBox1.Checked = findConcExact(fnNb)
                okCancel("OK", "Cancel")

            Case "getFuzzyThreshold"
                Text = "Pretranslate"
                setCtrl(Label1, m, m, -440, -20, "Use TM matches at or above this score (50-100%):", "", -1)
                setCtrl(NumericUpDown1, -34, m, -70, -24, "", "", -1)
                If mtThreshold >= 50 And mtThreshold <= 100 Then NumericUpDown1.Value = mtThreshold Else NumericUpDown1.Value = 100
                setCtrl(CheckBox1, -68, m, -300, -22, "Machine-translate the other segments", "", -1)
                CheckBox1.Checked = catPretranslateToolWithMT
                okCancel("OK", "Cancel")

            Case "filter"
                Text = "Filter"
                ClientSize = New Size(reZoom(640), reZoom(400))
                setCtrl(TabControl1, m \ 2, m \ 2, ClientSize.Width - m, ClientSize.Height - reZoom(55), "", "", -1)
                newPage("Field filter")
                addFieldFilter()
                newPage("Concordance")
                addText("Units containing:", findConc(fnNb), Sub(v) findConc(fnNb) = v.Trim, 360)
                addCheck("Exact phrase", findConcExact(fnNb), Sub(v) findConcExact(fnNb) = v)
                newPage("Suspicious units")
                addSuspicious()
                newPage("Redundant units")
                addRedundant()
                TabControl1.SelectedIndex = Math.Max(0, Array.IndexOf(New Integer() {1, 2, 7, 3}, typeOfFilter(fnNb)))
                savers.Add(Sub() busFormDialogTab = TabControl1.SelectedIndex)
                okCancel("Apply", "Cancel")

            Case "settings"
                Text = "Settings"
                ClientSize = New Size(reZoom(820), reZoom(580))
                setCtrl(TabControl1, m \ 2, m \ 2, ClientSize.Width - m, ClientSize.Height - reZoom(55), "", "", -1)
                addSettingsPages()
                okCancel("Save", "Cancel")

            Case "reorganize"
                Text = "Reorganize file"
                setCtrl(Label1, m, m, -440, -20, "Clean up every unit, then also:", "", -1)
                setCtrl(CheckBox1, -36, m, -300, -22, "Swap source and target", "", -1)
                setCtrl(CheckBox2, -62, m, -300, -22, "Anonymize (see Settings, Filters)", "", -1)
                setCtrl(CheckBox3, -88, m, -300, -22, "Remove tags", "", -1)
                CheckBox1.Checked = reverseFile : CheckBox2.Checked = anonymizeFile : CheckBox3.Checked = reorganizeRemoveTags
                okCancel("OK", "Cancel")

            Case "document"
                Text = "Translate from scratch"
                ClientSize = New Size(reZoom(600), reZoom(400))
                setCtrl(Label1, m, m, -580, -20, "Type or paste the text to translate (more than 100 characters):", "", -1)
                TextBox1.Multiline = True : TextBox1.ScrollBars = ScrollBars.Vertical : TextBox1.AcceptsReturn = True
                TextBox1.MaxLength = Integer.MaxValue
                setCtrl(TextBox1, -34, m, -580, ClientSize.Height - reZoom(94), "", "", -1)
                okCancel("OK", "Cancel")

            Case "customExport"
                Text = "Custom export"
                ClientSize = New Size(reZoom(460), reZoom(200))
                setCtrl(Label1, m, m, -440, -20, "Write one line per unit with:", "", -1)
                setCtrl(CheckBox1, -36, m, -300, -22, "Source", "", -1)
                setCtrl(CheckBox2, -62, m, -300, -22, "Target", "", -1)
                setCtrl(CheckBox3, -88, m, -400, -22, "Both as comma-separated values (CSV)", "", -1)
                setCtrl(CheckBox4, -114, m, -300, -22, "Remove tags", "", -1)
                CheckBox1.Checked = exportSource : CheckBox2.Checked = exportTarget
                CheckBox3.Checked = exportCSV : CheckBox4.Checked = exportRemoveTags
                okCancel("Export", "Cancel")

            Case "find"
                Text = "Find and replace"
                ClientSize = New Size(reZoom(500), reZoom(240))
                setCtrl(Label1, -13, m, -110, -20, "Find:", "", -1)
                setCtrl(TextBox1, m, -120, -370, -24, FR_FindText(fnNb), "", -1)
                setCtrl(Label2, -47, m, -110, -20, "Replace with:", "", -1)
                setCtrl(TextBox2, -44, -120, -370, -24, FR_ReplaceText(fnNb), "", -1)
                setCtrl(Label3, -81, m, -110, -20, "In:", "", -1)
                setCtrl(ComboBox1, -78, -120, -250, -24, "", "", -1)
                ' Item i is column i (tuFields(i)); the first item is the whole unit (99).
                ComboBox1.Items.Add("the whole unit")
                For Each c As DataGridViewColumn In Solnorix.MainGrid.Columns
                    ComboBox1.Items.Add(c.HeaderText)
                Next
                ' Index 0 is the first column when that column is the source (a glossary's term), else it means the whole unit.
                If (doReplaceIdx(fnNb) > 0 Or tuSourceIdx = 0) And doReplaceIdx(fnNb) < ComboBox1.Items.Count - 1 Then ComboBox1.SelectedIndex = doReplaceIdx(fnNb) + 1 Else ComboBox1.SelectedIndex = 0
                setCtrl(CheckBox1, -114, -120, -300, -22, "Match case", "", -1)
                setCtrl(CheckBox2, -140, -120, -300, -22, "Whole words", "", -1)
                setCtrl(CheckBox3, -166, -120, -300, -22, "Regular expression", "", -1)
                CheckBox1.Checked = (findCase(fnNb) = CompareMethod.Binary)
                CheckBox2.Checked = findWW(fnNb) : CheckBox3.Checked = replaceRegex(fnNb)
                okCancel("Replace", "Cancel")

            Case "password"
                ' The address is scheme://account:password@host; the ini keeps "*****" in place of
                ' the password.
                Dim acc As String = accountOfAddress()
                Text = "Remote file"
                setCtrl(Label1, -13, m, -110, -20, "Account:", "", -1)
                setCtrl(TextBox1, m, -120, -320, -24, Split(acc & ":", ":")(0), "", -1)
                setCtrl(Label2, -47, m, -110, -20, "Password:", "", -1)
                TextBox2.PasswordChar = "*"c
                setCtrl(TextBox2, -44, -120, -320, -24, Mid(acc, InStr(acc & ":", ":") + 1), "", -1)
                If TextBox2.Text = StrDup(5, "*") Then TextBox2.Text = ""
                okCancel("Connect", "Cancel")

            Case "wfserver"
                Text = "Commands to the server"
                ClientSize = New Size(reZoom(520), reZoom(300))
                setCtrl(Label1, -13, m, -130, -20, "Command number:", "", -1)
                setCtrl(TextBox1, m, -140, -80, -24, "", "", -1)
                setCtrl(Label2, -47, m, -130, -20, "Parameter:", "", -1)
                setCtrl(TextBox2, -44, -140, -370, -24, "", "", -1)
                TextBox3.Multiline = True : TextBox3.ReadOnly = True : TextBox3.ScrollBars = ScrollBars.Vertical
                setCtrl(TextBox3, -78, m, -500, -160, "", "", -1)
                okCancel("Reorganize on server", "Close")
                Button1.Width = reZoom(170) : Button1.Left = Button2.Left - Button1.Width - m
                setCtrl(Button3, Button1.Top, m, -90, -30, "Send", "", -1)
                AcceptButton = Button3

            Case "preTranslate"
                Text = "Open a document for translation"
                ClientSize = New Size(reZoom(520), reZoom(230))
                setCtrl(Label1, m, m, -500, -60, "Document:  " & fileName(12, 0) & vbCrLf & vbCrLf & "It is converted for translation into the PlusTools folder.", "", -1)
                setCtrl(Label2, -81, m, -150, -20, "Source language:", "", -1)
                setCtrl(TextBox1, -78, -170, -80, -24, userSourceLang, "", -1)
                setCtrl(Label3, -115, m, -150, -20, "Target language:", "", -1)
                setCtrl(TextBox2, -112, -170, -80, -24, userTargetLang, "", -1)
                setCtrl(CheckBox1, -146, m, -480, -22, "Pre-translate the whole document with machine translation", "", -1)
                CheckBox1.Checked = catPretranslateOnOpen
                okCancel("Open", "Cancel")
                setCtrl(Button3, Button1.Top, m, -110, -30, "Settings...", "", -1)

            Case "languages"
                ' The list comes from fileAllLanguages ("|"-separated) or else from the language table.
                Text = "Languages of this file"
                setCtrl(Label1, -13, m, -150, -20, "Source language:", "", -1)
                setCtrl(ComboBox1, m, -170, -270, -24, "", "", -1)
                setCtrl(Label2, -47, m, -150, -20, "Target language:", "", -1)
                setCtrl(ComboBox2, -44, -170, -270, -24, "", "", -1)
                Dim choices As String = fileAllLanguages
                If choices.Length < 2 Then
                    For Each s As String In Split(getLanguageList(), ",")
                        If s.Length > 2 Then choices &= s.Substring(0, s.Length - 1) & "|"
                    Next
                End If
                For Each s As String In Split(choices, "|")
                    If s.Trim.Length > 1 Then ComboBox1.Items.Add(s.Trim) : ComboBox2.Items.Add(s.Trim)
                Next
                ComboBox1.DropDownStyle = ComboBoxStyle.DropDown : ComboBox2.DropDownStyle = ComboBoxStyle.DropDown
                ComboBox1.Text = flObject(fnNb).bSourceLang : ComboBox2.Text = flObject(fnNb).bTargetLang
                If InStr(1, ComboBox1.Text, "xx", CompareMethod.Text) = 1 Then ComboBox1.Text = ""
                If InStr(1, ComboBox2.Text, "xx", CompareMethod.Text) = 1 Then ComboBox2.Text = ""
                okCancel("OK", "Cancel")
        End Select
        ' Themes the controls the pages have just created; the hex view keeps its columns aligned.
        resetControls(Me)
        If Not TextBox1.WordWrap Then TextBox1.Font = New Font(FontFamily.GenericMonospace, uiFontSize)
        placeDialog()
    End Sub

    Private Sub busForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        ' The entry is edited from its start, not replaced by the first key.
        If mode = "http" Then TextBox1.Select(0, 0)
    End Sub

    Private Sub okCancel(ByVal okText As String, ByVal cancelText As String)
        ' OK and Cancel at the bottom right, pressed by Enter and Escape.
        Dim t As Integer = ClientSize.Height - reZoom(40)
        setCtrl(Button2, t, ClientSize.Width - reZoom(100), -90, -30, cancelText, "", -1)
        setCtrl(Button1, t, Button2.Left - reZoom(100), -90, -30, okText, "", -1)
        AcceptButton = Button1 : CancelButton = Button2
    End Sub

    Private Sub placeDialog()
        ' The last place, kept inside the screen, else the middle of the screen.
        Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
        Dim p As New Point(area.Left + (area.Width - Width) \ 2, area.Top + (area.Height - Height) \ 3)
        If busFormX <> 0 Or busFormY <> 0 Then p = New Point(busFormX, busFormY)
        StartPosition = FormStartPosition.Manual
        Location = New Point(Math.Max(area.Left, Math.Min(p.X, area.Right - Width)), Math.Max(area.Top, Math.Min(p.Y, area.Bottom - Height)))
    End Sub

    Private Function accountOfAddress() As String
        Dim p1 As Integer = InStr(fileName(fnNb, 0), "://") + 3
        Return Mid(fileName(fnNb, 0), p1, InStr(p1, fileName(fnNb, 0), "@") - p1)
    End Function

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Select Case mode
            Case "http"
                editFreehand = filterHead & TextBox1.Text & filterMark
            Case "concordance"
                findConc(fnNb) = TextBox1.Text.Trim
                findConcExact(fnNb) = CheckBox1.Checked
            Case "getFuzzyThreshold"
                mtThreshold = CInt(NumericUpDown1.Value)
                catPretranslateToolWithMT = CheckBox1.Checked
            Case "reorganize"
                reverseFile = CheckBox1.Checked : anonymizeFile = CheckBox2.Checked : reorganizeRemoveTags = CheckBox3.Checked
            Case "document"
                dataBlock = TextBox1.Text
            Case "customExport"
                exportSource = CheckBox1.Checked : exportTarget = CheckBox2.Checked
                exportCSV = CheckBox3.Checked : exportRemoveTags = CheckBox4.Checked
            Case "find"
                FR_FindText(fnNb) = TextBox1.Text
                FR_ReplaceText(fnNb) = TextBox2.Text
                If ComboBox1.SelectedIndex > 0 Then doReplaceIdx(fnNb) = ComboBox1.SelectedIndex - 1 Else doReplaceIdx(fnNb) = 99
                If CheckBox1.Checked Then findCase(fnNb) = CompareMethod.Binary Else findCase(fnNb) = CompareMethod.Text
                findWW(fnNb) = CheckBox2.Checked : replaceRegex(fnNb) = CheckBox3.Checked
            Case "password"
                fileName(fnNb, 0) = Replace(fileName(fnNb, 0), "://" & accountOfAddress() & "@", "://" & TextBox1.Text.Trim & ":" & TextBox2.Text & "@", 1, 1)
            Case "wfserver"
                Solnorix.WFSreorganize()
            Case "preTranslate"
                savePreTranslate()
            Case "languages"
                flObject(fnNb).bSourceLang = langCodeOf(ComboBox1.Text)
                flObject(fnNb).bTargetLang = langCodeOf(ComboBox2.Text)
                flObject(fnNb).bSrcLng = Mid(flObject(fnNb).bSourceLang, 1, 2)
                flObject(fnNb).bTrgLng = Mid(flObject(fnNb).bTargetLang, 1, 2)
        End Select
        For Each save As Action In savers
            save()
        Next
        closeWith(1)
    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        If mode = "progressBar" Then
            processFailedOrCancelled = True
            Label1.Text = "Cancelling..."
            Exit Sub
        End If
        closeWith(2)
    End Sub

    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Select Case mode
            Case "wfserver"
                TextBox3.Text = postCommandWFR(safeIntVal(TextBox1.Text), TextBox2.Text) & vbCrLf & cmdStatus
            Case "preTranslate"
                savePreTranslate()
                closeWith(-33)
        End Select
    End Sub

    Private Sub savePreTranslate()
        If TextBox1.Text.Trim.Length > 1 Then userSourceLang = TextBox1.Text.Trim
        If TextBox2.Text.Trim.Length > 1 Then userTargetLang = TextBox2.Text.Trim
        catPretranslateOnOpen = CheckBox1.Checked
    End Sub

    Private Sub closeWith(ByVal answer As Integer)
        busformReturn = answer
        answered = True
        Close()
    End Sub

    Private Sub busForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        If mode = "progressBar" Then Exit Sub
        ' Closing the window is a Cancel, even after a dialog opened from here answered.
        If Not answered Then busformReturn = 2
        busFormX = Left : busFormY = Top
    End Sub

    Private Function langCodeOf(ByVal choice As String) As String
        ' The first word shaped like a code, e.g. "fr-CA" in "fr-CA French (Canada)", else the text.
        For Each w As String In Split(Trim(choice), " ")
            If System.Text.RegularExpressions.Regex.IsMatch(w, "^[a-z]{2,3}(-[A-Za-z0-9]{2,4})?$") Then Return w
        Next
        Return Trim(choice)
    End Function

    ' ---------- pages built in code: settings and filter ----------

    Private Sub newPage(ByVal title As String)
        page = New TabPage(title) With {.AutoScroll = True}
        TabControl1.TabPages.Add(page)
        pageX = reZoom(10) : pageY = reZoom(10)
    End Sub

    Private Sub nextColumn()
        pageX += reZoom(395) : pageY = reZoom(10)
    End Sub

    Private Sub place(ByVal ctrl As Control, ByVal caption As String)
        ' One row: an optional caption, then the control.
        Dim x As Integer = pageX
        ctrl.Font = uiFont
        If caption.Length > 0 Then
            page.Controls.Add(New Label With {.Text = caption, .AutoSize = True, .Font = uiFont, .Location = New Point(pageX, pageY + reZoom(3))})
            x += reZoom(200)
        End If
        ctrl.Location = New Point(x, pageY)
        page.Controls.Add(ctrl)
        pageY += Math.Max(reZoom(29), ctrl.Height + reZoom(6))
    End Sub

    Private Sub addCheck(ByVal caption As String, ByVal value As Boolean, ByVal saver As Action(Of Boolean))
        Dim c As New CheckBox With {.Text = caption, .Checked = value, .AutoSize = True}
        place(c, "")
        savers.Add(Sub() saver(c.Checked))
    End Sub

    Private Function addText(ByVal caption As String, ByVal value As String, ByVal saver As Action(Of String), Optional ByVal boxWidth As Integer = 170) As TextBox
        Dim t As New TextBox With {.Text = value, .Width = reZoom(boxWidth)}
        place(t, caption)
        savers.Add(Sub() saver(t.Text))
        Return t
    End Function

    Private Sub addNumber(ByVal caption As String, ByVal value As Integer, ByVal saver As Action(Of Integer))
        addText(caption, CStr(value), Sub(v) saver(safeIntVal(v)), 60)
    End Sub

    Private Sub addCombo(ByVal caption As String, ByVal items As IEnumerable(Of String), ByVal selected As Integer, ByVal saver As Action(Of Integer), Optional ByVal boxWidth As Integer = 170)
        Dim c As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = reZoom(boxWidth)}
        c.Items.AddRange(items.ToArray())
        If selected >= 0 And selected < c.Items.Count Then c.SelectedIndex = selected
        place(c, caption)
        savers.Add(Sub() saver(c.SelectedIndex))
    End Sub

    Private Sub addFile(ByVal caption As String, ByVal value As String, ByVal saver As Action(Of String))
        Dim t As TextBox = addText(caption, value, saver, 380)
        Dim b As New Button With {.Text = "Browse...", .AutoSize = True, .Font = uiFont, .Location = New Point(t.Right + reZoom(4), t.Top - 2)}
        AddHandler b.Click, Sub()
                                Using d As New OpenFileDialog With {.Filter = "TM or glossary|*.txt;*.tmx;*.tbx|All files|*.*"}
                                    If d.ShowDialog() = DialogResult.OK Then t.Text = d.FileName
                                End Using
                            End Sub
        page.Controls.Add(b)
    End Sub

    Private Sub addButton(ByVal caption As String, ByVal action As Action)
        Dim b As New Button With {.Text = caption, .AutoSize = True}
        AddHandler b.Click, Sub() action()
        place(b, "")
    End Sub

    Private Sub addFieldFilter()
        ' filterField: 0 any field, else grid column + 1; filterOperator: the index in ops. The
        ' optional second condition sits at fnNb + 10; findFilter(fnNb, 0) keeps the first text.
        Dim cols As New List(Of String) From {"any field"}
        For Each c As DataGridViewColumn In Solnorix.MainGrid.Columns
            cols.Add(c.HeaderText)
        Next
        Dim ops() As String = {"contains", "does not contain", "is", "starts with", "ends with", "is greater than", "is less than"}
        For Each k As Integer In {fnNb, fnNb + 10}
            Dim slot As Integer = k
            If slot > fnNb Then place(New Label With {.Text = "and (optional):", .AutoSize = True}, "")
            addCombo("Field:", cols, filterField(slot), Sub(v) filterField(slot) = Math.Max(v, 0))
            addCombo("Condition:", ops, filterOperator(slot), Sub(v) filterOperator(slot) = Math.Max(v, 0))
            addText("Text:", filterOperande(slot), Sub(v) filterOperande(slot) = v, 360)
        Next
        savers.Add(Sub() findFilter(fnNb, 0) = filterOperande(fnNb))
    End Sub

    Private Sub addSuspicious()
        addCheck("Length outside these limits", suspiciousLength, Sub(v) suspiciousLength = v)
        addNumber("Minimum length:", suspiciousMinimum, Sub(v) suspiciousMinimum = v)
        addNumber("Maximum length:", suspiciousMaximum, Sub(v) suspiciousMaximum = v)
        savers.Add(Sub() suspiciousMinimax = suspiciousMinimum & "," & suspiciousMaximum)
        addCheck("Source and target lengths differ", suspiciousLengthRatio, Sub(v) suspiciousLengthRatio = v)
        addNumber("by more than (%):", suspiciousLengthRatioValue, Sub(v) suspiciousLengthRatioValue = v)
        addCheck("Too many stop words", suspiciousStopWords, Sub(v) suspiciousStopWords = v)
        addNumber("Stop-word ratio (%):", suspiciousStopWordRatio, Sub(v) suspiciousStopWordRatio = v)
        addCheck("Too many symbols", suspiciousSymbolRatio, Sub(v) suspiciousSymbolRatio = v)
        addNumber("Symbol ratio (%):", suspiciousSymbolRatioValue, Sub(v) suspiciousSymbolRatioValue = v)
        addCheck("Target identical to source", suspiciousIdentical, Sub(v) suspiciousIdentical = v)
        addCheck("Run as a filter", suspiciousRunFilter, Sub(v) suspiciousRunFilter = v)
    End Sub

    Private Sub addRedundant()
        addCheck("Compare the target too", redSourceTarget, Sub(v) redSourceTarget = v)
        addCheck("Case-sensitive", redCase, Sub(v) redCase = v)
        addCheck("Numbers must match", redNumbers, Sub(v) redNumbers = v)
        addCheck("Keep the youngest unit", redYoungest, Sub(v) redYoungest = v)
        addCheck("Only the units passing the filter", redPassFilter, Sub(v) redPassFilter = v)
    End Sub

    Private Function mtLine(ByVal i As Integer) As String
        If mtProperties(i).mtDef.Length < 1 Then Return (i + 1) & ": (empty)"
        Return (i + 1) & ": " & findIniParam(mtProperties(i).mtDef, "[id=", "]") & If(InStr(1, mtProperties(i).mtDef, "[active=yes]", CompareMethod.Text) > 0, "", "  (inactive)")
    End Function

    Private Sub addSettingsPages()
        Dim engines As New List(Of String)
        For i As Integer = 0 To 19
            engines.Add(mtLine(i))
        Next

        newPage("General")
        addText("User name:", fileUserNameIni, Sub(v) fileUserNameIni = v.Trim)
        addText("Source language:", userSourceLang, Sub(v) userSourceLang = v.Trim, 80)
        addText("Target language:", userTargetLang, Sub(v) userTargetLang = v.Trim, 80)
        ' Fonts are kept in both copies, as loadConfig sets them; sizes outside 9-19 are ignored.
        addText("Interface font:", uiFontName, Sub(v) If v.Trim.Length > 0 Then uiFontName = v.Trim : winUIfontName = uiFontName)
        addText("Interface font size:", CStr(uiFontSize), Sub(v) If Val(v) >= 9 And Val(v) <= 19 Then uiFontSize = CSng(Val(v)) : winUIfontSize = uiFontSize, 60)
        addText("Content font:", gridFontName, Sub(v) If v.Trim.Length > 0 Then gridFontName = v.Trim : winGridFontName = gridFontName)
        addText("Content font size:", CStr(gridFontSize), Sub(v) If Val(v) >= 9 And Val(v) <= 19 Then gridFontSize = CSng(Val(v)) : winGridFontSize = gridFontSize, 60)
        addNumber("Translation font step (0-3):", ptFontSize, Sub(v) ptFontSize = v)
        addCombo("Theme:", {"Light", "Dark", "Warm"}, currentTheme, Sub(v) currentTheme = Math.Max(v, 0))
        addCheck("Mac mode (Cmd keys, Mac fonts)", isMacMode, Sub(v) isMacMode = v)
        addCheck("No icons on tabs", noIconsOnTabs, Sub(v) noIconsOnTabs = v)
        addCheck("Clipboard translation starts in automatic mode", clipBoardMode, Sub(v) clipBoardMode = v)
        addText("Administrator password:", adminPassword, Sub(v) adminPassword = v).PasswordChar = "*"c
        addText("Regex sample text:", regexSample, Sub(v) regexSample = v, 360)
        addText("MT test sentence:", catTestSentence, Sub(v) catTestSentence = v, 360)

        newPage("Translation")
        addCheck("Minimal setup", catMinimalSetup, Sub(v) catMinimalSetup = v)
        addCombo("Free MT engine:", engines, catFreeMTidx, Sub(v) catFreeMTidx = Math.Max(v, 0), 260)
        addCheck("Minimal setup uses MT", catMinimalUsesMT, Sub(v) catMinimalUsesMT = v)
        addCheck("Minimal setup uses the TM", catMinimalUsesTM, Sub(v) catMinimalUsesTM = v)
        addCheck("Minimal setup uses the glossary", catMinimalUsesGlo, Sub(v) catMinimalUsesGlo = v)
        addCheck("Minimal setup: MT one segment at a time", catMinimalMTOneByOne, Sub(v) catMinimalMTOneByOne = v)
        addCheck("Use machine translation", userUsesMT, Sub(v) userUsesMT = v)
        addCheck("Use the translation memory", userUsesTM, Sub(v) userUsesTM = v)
        addCheck("Use the client glossary", userUsesGlo1, Sub(v) userUsesGlo1 = v)
        addCheck("Use the translator glossary", userUsesGlo2, Sub(v) userUsesGlo2 = v)
        addCheck("MT one segment at a time", catMTOneByOne, Sub(v) catMTOneByOne = v)
        addCheck("No MT when the TM has a 100% match", mtIgnore100, Sub(v) mtIgnore100 = v)
        addCheck("Segment at soft line breaks", segmentAtSoftBreaks, Sub(v) segmentAtSoftBreaks = v)
        addCheck("Pretranslate with MT below the threshold", catPretranslateToolWithMT, Sub(v) catPretranslateToolWithMT = v)
        addCheck("Copy the source when nothing matches", catCopySource, Sub(v) catCopySource = v)
        nextColumn()
        addNumber("Pretranslation threshold (%):", mtThreshold, Sub(v) mtThreshold = v)
        addNumber("Automatic fuzzy score (%):", autoFuzzy, Sub(v) autoFuzzy = v)
        addCheck("Show segment numbers", catShowNumbers, Sub(v) catShowNumbers = v)
        addCheck("Show tags", catShowTags, Sub(v) catShowTags = v)
        addCheck("Toolbar in the segment", catInSegmentToolbar, Sub(v) catInSegmentToolbar = v)
        addCheck("Show the progress bar", catProgress, Sub(v) catProgress = v)
        addCheck("Prefill the target with the best match", catPrefill, Sub(v) catPrefill = v)
        addCheck("TM companion window", catShowTMcompanion, Sub(v) catShowTMcompanion = v)
        addCheck("Glossary companion window", catShowGloCompanion, Sub(v) catShowGloCompanion = v)

        newPage("TM and glossaries")
        addFile("Translation memory (TXT):", catTMfile, Sub(v) catTMfile = v.Trim)
        addFile("Client glossary:", catGlossaryFile(0), Sub(v) catGlossaryFile(0) = v.Trim)
        addFile("Translator glossary:", catGlossaryFile(1), Sub(v) catGlossaryFile(1) = v.Trim)
        addText("Remote TM address:", catRemoteTM, Sub(v) catRemoteTM = v.Trim, 380)
        addCheck("Use the remote TM", catRemoteTMactive, Sub(v) catRemoteTMactive = v)
        addCheck("Use the remote glossary", userUsesRemoteGlossary, Sub(v) userUsesRemoteGlossary = v)
        addCheck("New terms go to the remote glossary", gloAddToRemote, Sub(v) gloAddToRemote = v)
        addCheck("New terms go to the client glossary", gloAddToCritical, Sub(v) gloAddToCritical = v)
        addCheck("New terms go to the translator glossary", gloAddToAuxiliary, Sub(v) gloAddToAuxiliary = v)
        ' fnPtr(22, 5) 1 for TMX/TBX, fnPtr(22, 6) 1 for a glossary: what createNewFile makes.
        addCombo("New empty file:", {"TXT TM", "TXT glossary", "TMX TM", "TBX glossary"}, fnPtr(22, 5) * 2 + fnPtr(22, 6), Sub(v)
                                                                                                                          fnPtr(22, 5) = Math.Max(v, 0) \ 2
                                                                                                                          fnPtr(22, 6) = Math.Max(v, 0) Mod 2
                                                                                                                      End Sub)
        addButton("Create the new file...", Sub()
                                                newFileAfterSettings = True
                                                Button1.PerformClick()
                                            End Sub)
        addButton("Glossary from pasted columns...", AddressOf pasteGlossary)
        addButton("Align two documents into a TM...", Sub()
                                                          openAlignerAfterSettings = True
                                                          Button1.PerformClick()
                                                      End Sub)

        newPage("MT engines")
        Dim mtList As New ListBox With {.Width = reZoom(560), .Height = reZoom(380)}
        mtList.Items.AddRange(engines.ToArray())
        place(mtList, "")
        addButton("Set up the selected engine...", Sub()
                                                       If mtList.SelectedIndex < 0 Then Exit Sub
                                                       Dim kept As Integer = mtChannel
                                                       mtChannel = mtList.SelectedIndex
                                                       showFilterTest("setupMT")
                                                       mtList.Items(mtChannel) = mtLine(mtChannel)
                                                       mtChannel = kept
                                                   End Sub)

        newPage("QA")
        addCheck("Reports only", catFullQAonlyReports, Sub(v) catFullQAonlyReports = v)
        addCheck("Spell check", catSpellcheck, Sub(v) catSpellcheck = v)
        addCheck("Check tags", qaVerifyTags, Sub(v) qaVerifyTags = v)
        addCheck("Check placeables", qaVerifyPlaceables, Sub(v) qaVerifyPlaceables = v)
        addCheck("Check punctuation", qaVerifyPunctuation, Sub(v) qaVerifyPunctuation = v)
        addCheck("Check lengths", qaVerifyLengths, Sub(v) qaVerifyLengths = v)
        addCheck("Check proper names", qaVerifyProperNames, Sub(v) qaVerifyProperNames = v)
        addCheck("Check the first letter", qaVerifyFirstLetter, Sub(v) qaVerifyFirstLetter = v)
        addCheck("Check terminology", qaVerifyTerminology, Sub(v) qaVerifyTerminology = v)
        addCheck("Check the block list", qaVerifyBlockList, Sub(v) qaVerifyBlockList = v)
        nextColumn()
        addCheck("Minimal setup: live QA in the tape", catMinimalQAinTape, Sub(v) catMinimalQAinTape = v)
        addCheck("Minimal setup: tape at the bottom", catMinimalQAinTapeBottom, Sub(v) catMinimalQAinTapeBottom = v)
        addCheck("Live QA in the tape", catFullQAinTape, Sub(v) catFullQAinTape = v)
        addCheck("Live QA warnings", catFullQAwarnings, Sub(v) catFullQAwarnings = v)
        addCheck("Live QA in a note", catFullQAinPostIt, Sub(v) catFullQAinPostIt = v)

        newPage("Filters")
        addSuspicious()
        nextColumn()
        addRedundant()
        addCheck("Reorganize: remove tags", reorganizeRemoveTags, Sub(v) reorganizeRemoveTags = v)
        addText("Anonymization list file:", fileOfAnonymous, Sub(v) fileOfAnonymous = v.Trim)
        addCheck("Anonymize figures", anonymousFigures, Sub(v) anonymousFigures = v)
        addCheck("Anonymize e-mail addresses", anonymousEmails, Sub(v) anonymousEmails = v)
        addCheck("Anonymize the names below", anonymousInList, Sub(v) anonymousInList = v)
        Dim names As TextBox = addText("Names, one a line:", listOfAnonymous, Sub(v) listOfAnonymous = v, 170)
        names.Multiline = True : names.ScrollBars = ScrollBars.Vertical : names.Height = reZoom(90)
    End Sub

    Private Sub pasteGlossary()
        ' Outside the minimal setup the glossary dialog hands its text back in thisEntry.
        Dim kept As String = thisEntry
        thisEntry = ""
        showFilterTest("glossary")
        If busformReturn = 1 And Not catMinimalSetup And thisEntry.Length > 0 Then writeStringIntoFile(getGlossaryFileName(), thisEntry)
        thisEntry = kept
    End Sub

End Class
