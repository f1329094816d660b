Imports System.Reflection

' The jobs of the file properties panel, the column layout and the line count, Find and the concordance,
' and a new empty TM or glossary, each run the way the user runs it.
Public Class JobsTests

    ''' <summary>
    ''' KeyDown and KeyUp are both raised, so handlers that act on either one see a whole key press.
    ''' </summary>
    Friend Shared Sub Key(ByVal c As Control, ByVal k As Keys)
        Raise(c, "OnKeyDown", New KeyEventArgs(k))
        Raise(c, "OnKeyUp", New KeyEventArgs(k))
    End Sub

    Private Shared Sub Click(ByVal c As Control)
        Raise(c, "OnClick", EventArgs.Empty)
    End Sub

    ' A WFC TM in its own temp folder: the "%" header line, then n entries, each padded with pad characters.
    Private Shared Function MakeTM(ByVal n As Integer, ByVal pad As Integer, Optional ByVal extra As Dictionary(Of Integer, String) = Nothing) As String
        ' A fresh GUID folder per TM; the file in it is always tm.txt, and the glossary test
        ' writes its file next to it.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "pt-jobs-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim s As New System.Text.StringBuilder("%20240105~100000" & vbTab & "%JB" & vbTab & "%S=0000000000" & vbTab & "%en-US" & vbTab & "%L=0000000000" & vbTab & "%fr-FR" & vbTab & "%M=0000000000" & vbTab & "Solnorix Classic TM" & StrDup(8, vbTab) & vbCrLf)
        For i As Integer = 1 To n
            ' Each entry number is wrapped in "#" so EntryNb can read it back from a row; extra
            ' text for chosen entries comes before the padding, and the first field ends in i Mod
            ' 60 as two digits.
            s.Append("20240105~1000" & (i Mod 60).ToString("00") & vbTab & "JB" & vbTab & "0" & vbTab & "en-US" & vbTab & "Source sentence #" & i & "# " & If(extra IsNot Nothing AndAlso extra.ContainsKey(i), extra(i), "") & New String("x"c, pad) & vbTab & "fr-FR" & vbTab & "Phrase cible #" & i & "#" & StrDup(5, vbTab) & vbCrLf)
        Next
        Dim f As String = Path.Combine(dir, "tm.txt")
        ' UTF8Encoding(True) writes a byte order mark ahead of the text.
        File.WriteAllText(f, s.ToString, New System.Text.UTF8Encoding(True))
        Return f
    End Function

    ''' <summary>
    ''' Starts the program and opens the TM as a path typed in the address bar, so it becomes the
    ''' current tab.
    ''' </summary>
    Private Shared Sub Start(ByVal tm As String)
        UiThread.StartProgram()
        UiThread.Run(Sub()
                         Main.addressBox.Text = tm
                         Raise(Main.addressBox, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                     End Sub)
    End Sub

    ''' <summary>
    ''' Each tab is closed first, at most five times, and then the program, whose close writes the
    ''' settings.
    ''' </summary>
    Private Shared Sub CloseAll()
        UiThread.Run(Sub()
                         For i As Integer = 1 To 5
                             If nbrTabs < 1 Or fileName(0, 0).Length < 1 Then Exit For
                             Raise(Main.tabX0, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
                         Next
                     End Sub)
        UiThread.CloseProgram()
    End Sub

    ' Entry number of grid row r, and of the selected row.
    Private Shared Function Selected() As Integer
        ' The entry number of the selected row, which fnPtr(fnNb, 0) gives as a row index.
        Return EntryNb(fnPtr(fnNb, 0))
    End Function

    Private Shared Function EntryNb(ByVal r As Integer) As Integer
        Dim t As String = Main.MainGrid.Rows(r).Tag.ToString
        Dim a As Integer = t.IndexOf("#"c)
        ' The number sits between the first two "#" marks, and the line's fields before the source
        ' hold none; a Tag with "Source sentence #145# Zebras x" gives 145.
        Return CInt(t.Substring(a + 1, t.IndexOf("#"c, a + 1) - a - 1))
    End Function

    Private Shared Function VisibleColumns() As Integer
        Return Main.MainGrid.Columns.Cast(Of DataGridViewColumn).Count(Function(c) c.Visible)
    End Function

    Friend Shared Function Panel(ByVal name As String) As String
        For Each r As DataGridViewRow In Main.DataGridView2.Rows
            ' Column 1 holds a property's name and column 2 its value; names are trimmed before
            ' comparing, and a name not in the panel gives Nothing.
            If CStr(r.Cells(1).Value).Trim = name Then Return CStr(r.Cells(2).Value)
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub PropertiesPanelColumnLayoutAndLineCount()
        ' With 1300 padding bytes each, the 150 lines total about 200 KB, so the program first
        ' reports the line count as unknown until F5 counts it.
        Dim tm As String = MakeTM(150, 1300)
        Start(tm)
        Try
            UiThread.Run(Sub()
                             Click(Main.iconFileProperties)
                             Assert.True(Main.DataGridView2.Visible)
                             ' The created date is read from the header's first field with its "%"
                             ' mark dropped, and the languages from the fourth and sixth.
                             Assert.Equal("20240105~100000", Panel("Date created"))
                             Assert.Equal("en-US", Panel("Source lang."))
                             Assert.Equal("fr-FR", Panel("Target lang."))
                             Assert.Equal("(unknown - F5:count)", Panel("Total lines"))
                             ' The second click hides the panel; F2 then switches the column
                             ' layout, which changes how many columns show.
                             Click(Main.iconFileProperties)
                             Dim shown As Integer = VisibleColumns()
                             Key(Main.MainGrid, Keys.F2)
                             Dim other As Integer = VisibleColumns()
                             Assert.NotEqual(shown, other)
                             ' A click on the header of column 4 (row index -1 is the header row)
                             ' must bring back the column count from before F2.
                             Raise(Main.MainGrid, "OnColumnHeaderMouseClick", New DataGridViewCellMouseEventArgs(4, -1, 5, 5, New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)))
                             Assert.Equal(shown, VisibleColumns())
                             Key(Main.MainGrid, Keys.F5)
                             ' Each block of a large file counts its first line too.
                             Assert.Contains(UiThread.DialogTexts, Function(t) t.Contains("Approximately 150 lines found"))
                             Assert.StartsWith("%20240105~100000" & vbTab & "%JB" & vbTab, File.ReadAllLines(tm)(0))
                             ' F5 writes the count into the header's L= field as ten digits, 150
                             ' giving 0000000150, and keeps the fields before it.
                             Assert.Contains(vbTab & "%L=0000000150" & vbTab, File.ReadAllLines(tm)(0))
                             Click(Main.iconFileProperties)
                             Assert.Equal("150", Panel("Total lines"))
                             ' A glossary's header keeps its one "!" mark.
                             Dim glo As String = Path.Combine(Path.GetDirectoryName(tm), "glo.txt")
                             ' A glossary whose header fields are marked with "!" instead of "%",
                             ' holding one entry.
                             File.WriteAllText(glo, "!Solnorix Glossary" & vbTab & "!JB" & vbTab & "!S=0000000000" & vbTab & "!en-US" & vbTab & "!L=0000000001" & vbTab & "!fr-FR" & vbTab & "!M=0000000000" & StrDup(8, vbTab) & vbCrLf & "house" & vbTab & "maison" & vbTab & vbTab & vbTab & vbTab & vbCrLf, New System.Text.UTF8Encoding(True))
                             Main.addressBox.Text = glo
                             Raise(Main.addressBox, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                             Key(Main.MainGrid, Keys.F5)
                             ' After F5 rewrites the header, its first field must still start with
                             ' one "!" and not gain a second mark.
                             Assert.StartsWith("!Solnorix Glossary" & vbTab, File.ReadAllLines(glo)(0))
                         End Sub)
        Finally
            CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub FindGoesToEachHitAcrossBlocksWithCaseAndWholeWord()
        ' Entry 3 holds "Zebra crossing", entry 140 "a zebra" and entry 145 "Zebras"; each find
        ' step below chooses among these three.
        Dim tm As String = MakeTM(150, 1300, New Dictionary(Of Integer, String) From {{3, "Zebra crossing "}, {140, "a zebra "}, {145, "Zebras "}})
        ' Tab 0's search settings are kept here, because the test changes them and the Finally
        ' block puts them back.
        Dim keptCase As CompareMethod = findCase(0), keptWW As Boolean = findWW(0), keptText As String = findText(0)
        Start(tm)
        Try
            UiThread.Run(Sub()
                             ' As the last search in this tab left them: case counts, not only whole words.
                             findCase(fnNb) = CompareMethod.Binary : findWW(fnNb) = False
                             Key(Main.MainGrid, Keys.Control Or Keys.F)
                             Assert.True(Main.findNextIcon.Visible)
                             ' Ctrl+F shows the find icons and moves the focus to the search box.
                             Assert.Same(Main.searchBox, Main.ActiveControl)
                             Main.searchBox.Text = "Zebra"
                             Key(Main.searchBox, Keys.Enter)
                             Assert.Equal(3, Selected())
                             Assert.True(Main.MainGrid.Rows(fnPtr(fnNb, 0)).Cells(fnPtr(fnNb, 1)).Selected)
                             ' Case counts at first: "a zebra" (140) is passed over.
                             Key(Main.MainGrid, Keys.Control Or Keys.N)
                             ' With case counting, the next hit after 3 skips 140 and lands on
                             ' 145, whose "Zebras" holds "Zebra".
                             Assert.Equal(145, Selected())
                             Key(Main.MainGrid, Keys.Control Or Keys.P)
                             Assert.Equal(3, Selected())
                             ' The case icon turns case off, so the next hit after entry 3 is now
                             ' entry 140.
                             Click(Main.findCaseIcon)
                             Click(Main.findNextIcon)
                             Assert.Equal(140, Selected())
                             Click(Main.findNextIcon)
                             Assert.Equal(145, Selected())
                             Click(Main.findPrevIcon)
                             Assert.Equal(140, Selected())
                             ' Whole words only: "Zebras" (145) is no hit.
                             Click(Main.findWholeIcon)
                             ' Ctrl+Home goes to the top, so Enter's search starts before entry 3.
                             Key(Main.MainGrid, Keys.Control Or Keys.Home)
                             Key(Main.searchBox, Keys.Enter)
                             Assert.Equal(3, Selected())
                             Click(Main.findNextIcon)
                             Assert.Equal(140, Selected())
                             Click(Main.findNextIcon)
                             ' Whole words leave no hit after 140, since "Zebras" in 145 does not
                             ' count, and the status bar says so.
                             Assert.Contains("[Zebra] was not found again", Main.ToolStripStatusLabel1.Text)
                             Main.searchBox.Text = "no such words"
                             Key(Main.searchBox, Keys.Enter)
                             ' A text with no hit at all gets a different message, ending "was not
                             ' found.".
                             Assert.Contains("[no such words] was not found.", Main.ToolStripStatusLabel1.Text)
                         End Sub)
        Finally
            ' The tab keeps its search settings for its next file: they are put back as they were.
            UiThread.Run(Sub()
                             ' Restored on the UI thread, in tab 0, the only tab this test opened.
                             findCase(0) = keptCase : findWW(0) = keptWW : findText(0) = keptText
                         End Sub)
            CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub ConcordanceShowsTheLinesWithTheWords()
        ' Entries 4 and 9 hold both "red" and "apple", entry 140 holds "green pears", far down in
        ' a later block of the file.
        Dim tm As String = MakeTM(150, 1300, New Dictionary(Of Integer, String) From {{4, "red apples "}, {9, "red apple pie "}, {140, "green pears "}})
        Start(tm)
        Try
            UiThread.Run(Sub()
                             ' The dialog shows the last words asked, as the user typed them.
                             findConc(fnNb) = "red apple" : findConcExact(fnNb) = True
                             Key(Main.MainGrid, Keys.Control Or Keys.Alt Or Keys.C)
                             ' A value of 1 in FilterIsApplied means the grid now shows only the
                             ' matching rows, here entries 4 and 9.
                             Assert.Equal(1, FilterIsApplied(fnNb))
                             Assert.Equal({4, 9}, Enumerable.Range(0, Main.MainGrid.Rows.Count).Select(Function(r) EntryNb(r)))
                             Assert.Contains("CONCORDANCE", Main.ToolStripStatusLabel1.Text)
                             Assert.Contains(UiThread.DialogTexts, Function(t) t.StartsWith("Concordance |"))
                             ' F8 removes the filter before the next search.
                             Key(Main.MainGrid, Keys.F8)
                             ' Other words, in a later block: those words, not the ones asked before.
                             findConc(fnNb) = """green pears""" : findConcExact(fnNb) = False : filterField(fnNb) = 0
                             Key(Main.MainGrid, Keys.Control Or Keys.Alt Or Keys.C)
                             Assert.Equal({140}, Enumerable.Range(0, Main.MainGrid.Rows.Count).Select(Function(r) EntryNb(r)))
                             Key(Main.MainGrid, Keys.F8)
                             ' A field filter after it starts again at the top of the file (Source contains "#1").
                             filterField(fnNb) = 5 : filterOperator(fnNb) = 0 : filterOperande(fnNb) = "#1"
                             Key(Main.MainGrid, Keys.Control Or Keys.L)
                             Assert.Equal({1, 10, 11, 12}, Enumerable.Range(0, 4).Select(Function(r) EntryNb(r)))
                             Key(Main.MainGrid, Keys.F8)
                             ' The tab's filter and concordance settings are cleared so a later
                             ' file in this tab starts without them.
                             filterField(fnNb) = 0 : filterOperande(fnNb) = "" : findConc(fnNb) = "" : findConcExact(fnNb) = False
                         End Sub)
        Finally
            CloseAll()
        End Try
    End Sub

    ' F4 opens the settings; while they are shown, inDialog works in them as the user does.
    Private Shared Sub InSettings(ByVal inDialog As Action(Of busForm))
        ' F4 goes through a worker task because its call does not return while the settings dialog
        ' is open; the test thread keeps polling meanwhile.
        Dim f4 As Task = Task.Run(Sub() UiThread.Run(Sub() Key(Main.MainGrid, Keys.F4)))
        Dim dlg As busForm = Nothing
        ' Polls every 20 ms for a visible busForm titled "Settings", and stops if F4 finished
        ' without one, in which case dlg is still Nothing.
        Do While dlg Is Nothing And Not f4.IsCompleted
            Threading.Thread.Sleep(20)
            UiThread.Run(Sub() dlg = Application.OpenForms.OfType(Of busForm).FirstOrDefault(Function(f) f.Visible And f.Text = "Settings"))
        Loop
        UiThread.Run(Sub() inDialog(dlg))
        ' Waiting on the task lets F4's handler finish after the dialog closes, before the test
        ' reads its results.
        f4.Wait()
    End Sub

    <Fact>
    Public Sub NewEmptyTmxFromTheSettingsOpensInANewTab()
        Dim tm As String = MakeTM(3, 0)
        Dim newTm As String = Path.Combine(Path.GetDirectoryName(tm), "new.tmx")
        Start(tm)
        Try
            UiThread.Run(Sub()
                             ' The languages the settings show, and the name the user types in the Save dialog.
                             userSourceLang = "en-US" : userTargetLang = "fr-FR"
                             Main.SaveFileDialog1.FileName = newTm
                         End Sub)
            InSettings(Sub(dlg)
                           ' The dialog's first TabControl, switched to the page that holds the
                           ' new-file controls.
                           Dim tc As TabControl = AllControls(dlg).OfType(Of TabControl).First
                           tc.SelectedTab = tc.TabPages.Cast(Of TabPage).First(Function(p) p.Text = "TM and glossaries")
                           ' The combo box is found by its "TMX TM" item, which also picks the
                           ' format of the new file.
                           AllControls(dlg).OfType(Of ComboBox).First(Function(c) c.Items.Contains("TMX TM")).SelectedItem = "TMX TM"
                           ' The expiry message after the redisplay, the Save dialog, then "the current file?".
                           UiThread.Answer("OK", "Save", "Yes")
                           AllControls(dlg).OfType(Of Button).First(Function(b) b.Text = "Create the new file...").PerformClick()
                       End Sub)
            Assert.Contains(UiThread.DialogTexts, Function(t) t.Contains("Make the newly created TM") And t.Contains(newTm))
            Dim xml As String = File.ReadAllText(newTm, System.Text.Encoding.UTF8)
            ' The new TMX starts with a UTF-8 XML declaration and holds one unit with placeholder
            ' texts in both languages.
            Assert.StartsWith("<?xml version=""1.0"" encoding=""UTF-8""?>", xml)
            Assert.Contains("<tuv xml:lang=""fr-FR""><seg>Edit target text (press Enter)</seg></tuv>", xml)
            ' The file ends in CRLF after the closing tags.
            Assert.EndsWith("</body>" & vbCrLf & "</tmx>" & vbCrLf, xml)
            UiThread.Run(Sub()
                             Assert.Equal(2, nbrTabs)
                             ' The new file opens in a second tab and becomes current.
                             Assert.Equal(newTm, fileName(fnNb, 0))
                             Assert.Equal(3, fnPtr(fnNb, 3))
                             ' Row 0 is the placeholder unit, whose source text shows in its Tag.
                             Assert.Contains("Edit source text (press Enter)", Main.MainGrid.Rows(0).Tag.ToString)
                         End Sub)
        Finally
            CloseAll()
        End Try
    End Sub
End Class
