''' <summary>
''' Drives the program's main window through Raise, giving it the names of protected On... handlers,
''' on files each test writes for itself: tab-separated TMs from MakeTM, glossaries from
''' MakeGlossary and TMX or TBX from MakeXml, each in a new folder. Each test calls Start, performs
''' its keys, clicks and menu actions inside UiThread.Run, and closes the program in Finally; files
''' are mostly read back after Run to check what the program wrote. Entries are identified by the
''' #n# mark MakeTM puts in each source and target, which RowNb reads from a row's Tag. fnPtr(fnNb,
''' 0) serves as the selected grid row. Questions are answered ahead of time with UiThread.Answer,
''' and their texts are checked in UiThread.DialogTexts.
''' </summary>
Public Class PagingTests

    Private Shared Sub Key(ByVal k As Keys)
        ' Key down then key up, as a real press sends, so handlers on either event see the key.
        Raise(Main.MainGrid, "OnKeyDown", New KeyEventArgs(k))
        Raise(Main.MainGrid, "OnKeyUp", New KeyEventArgs(k))
    End Sub

    ' A WFC TM: header line and n entries "Source sentence i ..." (padded to make large files).
    Private Shared Function MakeTM(ByVal name As String, ByVal n As Integer, ByVal pad As Integer, ByVal enc As System.Text.Encoding) As String
        Dim s As New System.Text.StringBuilder
        ' The header line: every field is marked with %, the three counters are zeroed, and the
        ' last field names the file's format.
        s.Append("%20240105~100000" & vbTab & "%JB" & vbTab & "%S=0000000000" & vbTab & "%en-US" & vbTab & "%L=0000000000" & vbTab & "%fr-FR" & vbTab & "%M=0000000000" & vbTab & "Solnorix Classic TM" & vbCrLf)
        For i As Integer = 1 To n
            ' Tab fields of each entry: stamp, user, 0, source language, source, target language,
            ' target, then five empty fields, so field 4 is the source and field 6 the target. The
            ' stamp's seconds are i Mod 60: entry 75 ends in 15 and entry 60 in 00. The source is
            ' "Source sentence #i# " followed by pad x's; with pad 0 it still ends in that space.
            s.Append("20240105~1000" & (i Mod 60).ToString("00") & vbTab & "JB" & vbTab & "0" & vbTab & "en-US" & vbTab & "Source sentence #" & i & "# " & New String("x"c, pad) & vbTab & "fr-FR" & vbTab & "Phrase cible élevée #" & i & "#" & vbTab & vbTab & vbTab & vbTab & vbTab & vbCrLf)
        Next
        ' Each file gets its own new folder. Side files the program writes next to it, such as
        ' .bak, .flt and .clip, are never shared with another test.
        Dim f As String = Path.Combine(NewDir(), name)
        ' Written in the encoding given, so its preamble decides whether the file starts with a
        ' BOM.
        File.WriteAllText(f, s.ToString, enc)
        Return f
    End Function

    ' Starts the program as a new process would: the flags an earlier close left in this process are cleared.
    Private Shared Sub Start()
        isQuit = False
        applicationIsClosing = False
        UiThread.StartProgram()
    End Sub

    Private Shared Sub OpenFile(ByVal thePath As String)
        ' A path typed into the address box and confirmed with Enter opens the file in a tab. The
        ' tests then treat that tab as fnNb.
        Main.addressBox.Text = thePath
        Raise(Main.addressBox, "OnKeyDown", New KeyEventArgs(Keys.Enter))
    End Sub

    ' Entry number of grid row r.
    Private Shared Function RowNb(ByVal r As Integer) As Integer
        ' The Tag holds the entry's line. The number is read between the first # and the next one:
        ' a Tag holding "Source sentence #42# ..." gives 42. The first # of a MakeTM line is in
        ' its source, and a line with fewer than two # makes Substring throw.
        Dim t As String = Main.MainGrid.Rows(r).Tag.ToString
        Dim a As Integer = t.IndexOf("#"c)
        Return CInt(t.Substring(a + 1, t.IndexOf("#"c, a + 1) - a - 1))
    End Function

    Private Shared Sub CloseTab()
        ' A left-button release on tabX0 closes the current tab.
        Raise(Main.tabX0, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
    End Sub

    Private Shared Function SelectedNb() As Integer
        ' fnPtr(fnNb, 0) is taken as the grid row of the selection, so this gives the selected
        ' entry's number.
        Return RowNb(fnPtr(fnNb, 0))
    End Function

    <Theory>
    <InlineData(0)>
    <InlineData(1)>
    <InlineData(2)>
    <InlineData(3)>
    <InlineData(4)>
    Public Sub PagesThroughAFileLargerThanOneBlock(ByVal encNb As Integer)
        ' encNb picks the encoding: 0 UTF-8 with a BOM, 1 UTF-8 without, 2 UTF-16 little-endian
        ' with a BOM, 3 UTF-16 big-endian with a BOM, 4 UTF-16 little-endian without one.
        Dim enc As System.Text.Encoding = New System.Text.UTF8Encoding(True)
        If encNb = 1 Then enc = New System.Text.UTF8Encoding(False)
        If encNb = 2 Then enc = System.Text.Encoding.Unicode
        If encNb = 3 Then enc = System.Text.Encoding.BigEndianUnicode
        If encNb = 4 Then enc = New System.Text.UnicodeEncoding(False, False)
        ' 150 sources of 1300 padding x's, about 200,000 characters, or twice that in bytes for
        ' UTF-16. That is what the test name calls larger than one block.
        Dim tm As String = MakeTM("big.txt", 150, 1300, enc)
        Start()
        Try
            UiThread.Run(Sub()
                             OpenFile(tm)
                             Assert.Equal(1, RowNb(0))
                             ' Every entry number on any page shown is collected. Reaching 150
                             ' distinct numbers means paging skipped none.
                             Dim seen As New HashSet(Of Integer)
                             ' The loop ends after 101 presses at most, so paging that never stops
                             ' still lets the test fail instead of hang.
                             Dim guard As Integer = 0
                             Do
                                 For r As Integer = 0 To Main.MainGrid.Rows.Count - 1 : seen.Add(RowNb(r)) : Next
                                 Dim before As Integer = SelectedNb()
                                 Key(Keys.PageDown)
                                 guard += 1
                                 ' A PageDown that leaves the selected entry unchanged is taken as
                                 ' the end of the file.
                                 If SelectedNb() = before Then Exit Do
                             Loop Until guard > 100
                             ' Read once more in case the last PageDown moved the page without
                             ' moving the selection.
                             For r As Integer = 0 To Main.MainGrid.Rows.Count - 1 : seen.Add(RowNb(r)) : Next
                             Assert.Equal(150, seen.Count)
                             Assert.Equal(150, SelectedNb())
                             ' Ctrl+Home and Ctrl+End must jump straight to the first and last
                             ' entries, whichever block holds them.
                             Key(Keys.Control Or Keys.Home)
                             Assert.Equal(1, SelectedNb())
                             Key(Keys.Control Or Keys.End)
                             Assert.Equal(150, SelectedNb())
                             seen.Clear()
                             guard = 0
                             Do
                                 For r As Integer = 0 To Main.MainGrid.Rows.Count - 1 : seen.Add(RowNb(r)) : Next
                                 ' Going up, the top row's entry is compared, since the selection
                                 ' can sit at the top while the pages change. An unchanged top row
                                 ' ends the loop.
                                 Dim before As Integer = RowNb(0)
                                 Key(Keys.PageUp)
                                 guard += 1
                                 If RowNb(0) = before Then Exit Do
                             Loop Until guard > 100
                             Assert.Equal(150, seen.Count)
                             Assert.Equal(1, SelectedNb())
                             ' Down through page ends and a block end, one entry at a time.
                             For i As Integer = 2 To 150
                                 ' Each Down must select exactly the next entry, including at a
                                 ' page end and at the block end.
                                 Key(Keys.Down)
                                 Assert.Equal(i, SelectedNb())
                             Next
                             For i As Integer = 149 To 120 Step -1
                                 ' Back up from 150 to 120, one entry at a time, crossing the page
                                 ' starts again.
                                 Key(Keys.Up)
                                 Assert.Equal(i, SelectedNb())
                             Next
                             ' The mouse wheel moves on from the last row of the page.
                             fnPtr(fnNb, 0) = Main.MainGrid.Rows.Count - 1
                             Dim last As Integer = SelectedNb()
                             ' The selection is put on the page's last row first. A wheel delta of
                             ' -120 is one notch toward the user, and it must select the next
                             ' entry, which is not on the page yet.
                             Raise(Main.MainGrid, "OnMouseWheel", New MouseEventArgs(MouseButtons.None, 0, 0, 0, -120))
                             Assert.Equal(last + 1, SelectedNb())
                             ' The scroll cursor dragged to the middle, to the bottom, to the top.
                             For Each pct As Integer In {50, 100, 0}
                                 ' Each drag is a mouse down, a new percent and cursor Top, then a
                                 ' mouse up. For 50, Top is myScrollTop plus half of the grid
                                 ' height minus the cursor height: with a 400-pixel grid and a
                                 ' 20-pixel cursor that is 190 below myScrollTop.
                                 Raise(Main.myScrollCursor, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 2, 2, 0))
                                 myScrollPercent = pct
                                 Main.myScrollCursor.Top = myScrollTop + CInt((Main.MainGrid.Height - Main.myScrollCursor.Height) * pct / 100)
                                 Raise(Main.myScrollCursor, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 2, 2, 0))
                                 ' Only the middle is checked, against a loose range of 60 to 100
                                 ' of the 150 entries.
                                 If pct = 50 Then Assert.InRange(SelectedNb(), 60, 100)
                             Next
                             ' After the last drag, to 0, the first entry is selected.
                             Assert.Equal(1, SelectedNb())
                             ' This time only myScrollPercent changes and Top is not moved. The
                             ' release must still go to the last entry.
                             Raise(Main.myScrollCursor, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 2, 2, 0))
                             myScrollPercent = 100
                             Raise(Main.myScrollCursor, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 2, 2, 0))
                             Assert.Equal(150, SelectedNb())
                             ' Found near the end of the first block, the page runs on into the next: a target edited there goes into its entry.
                             Key(Keys.Control Or Keys.Home)
                             ' Ctrl+F starts the search from entry 1. Entry 128 is found, and per
                             ' the comment above it is near the end of the first block.
                             Key(Keys.Control Or Keys.F)
                             Main.searchBox.Text = "sentence #128#"
                             Raise(Main.searchBox, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                             Raise(Main.searchBox, "OnKeyUp", New KeyEventArgs(Keys.Enter))
                             Assert.Equal(128, SelectedNb())
                             ' Four rows below the hit is entry 132, which lies on the same page
                             ' but in the next block. Column 6 is the target.
                             Main.MainGrid.CurrentCell = Main.MainGrid.Rows(fnPtr(fnNb, 0) + 4).Cells(6)
                             Raise(Main.MainGrid, "OnClick", EventArgs.Empty)
                             ' Enter opens the edit box on the cell, and Enter in the box commits
                             ' the new text.
                             Key(Keys.Enter)
                             Main.gridEditBox.Text = "Fin #132#"
                             Raise(Main.gridEditBox, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                             Assert.Equal("Fin #132#", File.ReadAllLines(tm, enc)(132).Split(ChrW(9))(6))
                             ' The edited file keeps its byte order and its BOM, or its lack of one.
                             Assert.Equal(enc.GetPreamble().Concat(enc.GetBytes("%2")), File.ReadAllBytes(tm).Take(enc.GetPreamble().Length + enc.GetByteCount("%2")))
                             ' Reorganized block by block, the file keeps each entry once.
                             anonymizeFile = False : reverseFile = False : reorganizeRemoveTags = False
                             ' With anonymize, reverse and tag removal all off, the reorganize is
                             ' expected to leave the file's entries as they are. The check after
                             ' Run holds it to that.
                             Menu("Reorganize")
                         End Sub)
            ' Read after Run in the same encoding. Field 4 of each line after the header is its
            ' source.
            Dim entries = File.ReadAllLines(tm, enc).Skip(1).Select(Function(l) l.Split(ChrW(9))(4)).ToList
            ' Each entry from 1 to 150, exactly once and in order, with its 1300 x's intact.
            Assert.Equal(Enumerable.Range(1, 150).Select(Function(i) "Source sentence #" & i & "# " & New String("x"c, 1300)), entries)
        Finally
            ' The tab is closed on the UI thread before the program is, even when an assertion
            ' above has failed.
            UiThread.Run(Sub() CloseTab())
            UiThread.CloseProgram()
        End Try
    End Sub

    <Fact>
    Public Sub EditedCellIsWrittenIntoTheFileAtItsPlace()
        ' 30 short entries in UTF-8 with a BOM. The expected file can then be built by string
        ' replacements on the original text.
        Dim tm As String = MakeTM("edit.txt", 30, 0, New System.Text.UTF8Encoding(True))
        Dim before As String = File.ReadAllText(tm)
        Start()
        Try
            UiThread.Run(Sub()
                             OpenFile(tm)
                             ' Two Downs select row 2, entry 3. The click on its column 6 then
                             ' targets that entry's target.
                             Key(Keys.Down) : Key(Keys.Down)
                             Main.MainGrid.CurrentCell = Main.MainGrid.Rows(2).Cells(6)
                             Raise(Main.MainGrid, "OnClick", EventArgs.Empty)
                             Key(Keys.Enter)
                             Assert.True(Main.gridEditBox.Visible)
                             ' The edit box opens with the target the file holds.
                             Assert.Equal("Phrase cible élevée #3#", Main.gridEditBox.Text)
                             ' Longer than the old target, so everything after it in the file has
                             ' to move.
                             Main.gridEditBox.Text = "Cible corrigée, bien plus longue qu'avant #3#"
                             Raise(Main.gridEditBox, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                             ' A shorter text in another row, and an edit left with Escape.
                             Main.MainGrid.CurrentCell = Main.MainGrid.Rows(5).Cells(4)
                             ' Row 5, column 4 is entry 6's source. The shorter "Src #6#" replaces
                             ' "Source sentence #6# ", trailing space included.
                             Raise(Main.MainGrid, "OnClick", EventArgs.Empty)
                             Key(Keys.Enter)
                             Main.gridEditBox.Text = "Src #6#"
                             Raise(Main.gridEditBox, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                             ' An empty field after the target: the line keeps its number of fields.
                             EditCell(4, 8, "note")
                             Main.MainGrid.CurrentCell = Main.MainGrid.Rows(7).Cells(4)
                             Raise(Main.MainGrid, "OnClick", EventArgs.Empty)
                             Key(Keys.Enter)
                             Main.gridEditBox.Text = "not kept"
                             ' Escape leaves the edit. "not kept" must not reach the file, which
                             ' the full comparison after Run shows.
                             Raise(Main.gridEditBox, "OnKeyDown", New KeyEventArgs(Keys.Escape))
                             ' A row scrolled in from below the page.
                             Key(Keys.Control Or Keys.Home)
                             ' 27 Downs from entry 1 select entry 28, scrolling the page on.
                             For i As Integer = 1 To 27 : Key(Keys.Down) : Next
                             Assert.Equal(28, SelectedNb())
                             ' fnPtr(fnNb, 0) gives the row, since after the scroll the selected
                             ' entry is no longer at a fixed row.
                             Main.MainGrid.CurrentCell = Main.MainGrid.Rows(fnPtr(fnNb, 0)).Cells(6)
                             Raise(Main.MainGrid, "OnClick", EventArgs.Empty)
                             Key(Keys.Enter)
                             Main.gridEditBox.Text = "Fin #28#"
                             Raise(Main.gridEditBox, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                             ' Del after the page scrolled on: the selected line is the one asked about and blanked.
                             Key(Keys.Down)
                             ' Yes answers the delete question. The question must name entry 29,
                             ' the one just selected by Down.
                             UiThread.Answer("Yes")
                             Key(Keys.Delete)
                             ' The question's text must also carry the entry's #29# mark, tying it
                             ' to the right line.
                             Assert.Contains(UiThread.DialogTexts, Function(t) t.Contains("Delete the current line") And t.Contains("#29#"))
                             CloseTab()
                         End Sub)
            ' The expected file is the original with each kept edit applied as a string
            ' replacement. For the note, "#5#" and two tabs become the same plus "note": field 7
            ' stays empty and field 8 gets the text, so the line keeps its number of fields.
            Dim expected() As String = Split(before.Replace("Phrase cible élevée #3#", "Cible corrigée, bien plus longue qu'avant #3#").Replace("Source sentence #6# ", "Src #6#").Replace("Phrase cible élevée #28#", "Fin #28#").Replace("#5#" & vbTab & vbTab, "#5#" & vbTab & vbTab & "note"), vbCrLf)
            Dim actual() As String = Split(File.ReadAllText(tm), vbCrLf)
            ' Entry 29's line must be blank rather than gone. After that check it is put back so
            ' the whole file can be compared line by line.
            Dim gone As Integer = Array.FindIndex(expected, Function(l) l.Contains("#29#"))
            Assert.Equal("", actual(gone).Trim)
            actual(gone) = expected(gone)
            Assert.Equal(expected, actual)
            UiThread.Run(Sub()
                             OpenFile(tm)
                             ' Reopened, the grid reads the longer target and the note from the
                             ' file itself.
                             Assert.Equal("Cible corrigée, bien plus longue qu'avant #3#", CStr(Main.MainGrid.Rows(2).Cells(6).Value).TrimEnd())
                             Assert.Equal("note", CStr(Main.MainGrid.Rows(4).Cells(8).Value).TrimEnd())
                             CloseTab()
                         End Sub)
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    <Fact>
    Public Sub RawEntryIsEditedWholeAndShownInHex()
        ' Eight short entries, enough for raw editing and the hex view.
        Dim tm As String = MakeTM("raw.txt", 8, 0, New System.Text.UTF8Encoding(True))
        Dim before As String = File.ReadAllText(tm)
        Start()
        Try
            Dim shown As String = "", hex As String = "", hexFirst As String = ""
            UiThread.Run(Sub()
                             OpenFile(tm)
                             Key(Keys.Down) : Key(Keys.Down)
                             ' The form's action is given before the key that shows it. It keeps
                             ' the shown raw line, edits it and clicks Button1.
                             InBusForm(Sub(f)
                                           shown = f.TextBox1.Text
                                           ' The whole line is editable: the target and the user
                                           ' field, JB becoming AB, change in one edit.
                                           f.TextBox1.Text = shown.Replace("Phrase cible élevée #3#", "Cible revue #3#").Replace("JB", "AB")
                                           f.Button1.PerformClick()
                                       End Sub)
                             ' Ctrl+Enter shows the selected line raw in the form.
                             Key(Keys.Control Or Keys.Enter)
                             ' The second action keeps the form's text and clicks Button2.
                             InBusForm(Sub(f)
                                           hex = f.TextBox1.Text
                                           f.Button2.PerformClick()
                                       End Sub)
                             ' Ctrl+F3 shows the selected line in hex. The text kept above is
                             ' checked after Run.
                             Key(Keys.Control Or Keys.F3)
                             CloseTab()
                             ' The first line of a file without header: the places before the file's start are blank.
                             OpenFile(MakeGlossary("hex.txt"))
                             ' The glossary has no header, so its first line starts at offset 0.
                             InBusForm(Sub(f)
                                           hexFirst = f.TextBox1.Text
                                           f.Button2.PerformClick()
                                       End Sub)
                             Key(Keys.Control Or Keys.F3)
                             CloseTab()
                         End Sub)
            ' The hex view of the glossary's first line names offset 0.
            Assert.Contains("HEXA VIEW OF LINE AT OFFSET 0:", hexFirst)
            Assert.Contains("61000 70000 70000 6C000 65000 09000 ", hexFirst) ' apple and a tab
            ' The raw text starts with entry 3's own line: its stamp and its user field before the
            ' edit.
            Assert.StartsWith("20240105~100003" & vbTab & "JB" & vbTab, shown)
            ' Only entry 3's line changes. The JB replacement is tied to "Source sentence #3#", so
            ' every other entry keeps its user field.
            Assert.Equal(before.Replace("JB" & vbTab & "0" & vbTab & "en-US" & vbTab & "Source sentence #3#", "AB" & vbTab & "0" & vbTab & "en-US" & vbTab & "Source sentence #3#").Replace("Phrase cible élevée #3#", "Cible revue #3#"), File.ReadAllText(tm))
            Assert.Contains("HEXA VIEW OF LINE AT OFFSET", hex)
            Assert.Contains("09000 ", hex) ' a tab
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    ' A tab-text glossary sorted on its source terms.
    Private Shared Function MakeGlossary(ByVal name As String) As String
        Dim s As New System.Text.StringBuilder
        ' Fifteen terms in sorted order, apple first.
        For Each t As String In {"apple", "banana", "cherry", "date", "elder", "fig", "grape", "kiwi", "lemon", "mango", "melon", "olive", "peach", "pear", "plum"}
            ' Six fields per line: the term, its upper-case form, a note, then three empty fields.
            s.Append(t & vbTab & t.ToUpper & vbTab & "note " & t & vbTab & vbTab & vbTab & vbCrLf)
        Next
        Dim f As String = Path.Combine(NewDir(), name)
        File.WriteAllText(f, s.ToString, New System.Text.UTF8Encoding(True))
        Return f
    End Function

    <Fact>
    Public Sub InsertDeletePasteAndJumpByLetter()
        Dim glo As String = MakeGlossary("fruit.txt")
        ' Forty more terms, quince10 to quince49, follow plum in sorted order. Their targets have
        ' accented letters of two bytes each in UTF-8.
        File.AppendAllText(glo, String.Concat(Enumerable.Range(10, 40).Select(Function(i) "quince" & i & vbTab & "éèàçù cible" & i & StrDup(5, vbTab) & vbCrLf)))
        Dim tm As String = MakeTM("tm.txt", 12, 0, New System.Text.UTF8Encoding(True))
        Start()
        Try
            UiThread.Run(Sub()
                             OpenFile(glo)
                             Assert.Equal(2, fnPtr(fnNb, 3))
                             ' A letter jumps to the first term that starts with it.
                             Key(Keys.M)
                             ' Pressing M selects mango, the first of mango and melon.
                             Assert.Equal("mango", CStr(Main.MainGrid.Rows(fnPtr(fnNb, 0)).Cells(0).Value).Trim)
                             ' Insert (the key asks for the source, then runs insertNewLine): at its sorted place, ü taking two bytes.
                             Main.insertNewLine("grapefrüit")
                             ' The file is read back after the insert to find the new term's
                             ' place.
                             Dim lines() As String = File.ReadAllLines(glo)
                             Assert.StartsWith("grapefrüit" & vbTab, lines(7))
                             Assert.StartsWith("kiwi" & vbTab, lines(8))
                             ' Inserted further on, the page then starts at a whole entry, and the line count, not known yet, stays unknown.
                             Main.insertNewLine("quince25a")
                             lines = File.ReadAllLines(glo)
                             ' quince25a sorts between quince25 and quince26, far down the file.
                             ' Every term the page shows must start a line of the file, so the
                             ' page begins at a whole entry.
                             For r As Integer = 0 To Main.MainGrid.Rows.Count - 1
                                 Dim term As String = CStr(Main.MainGrid.Rows(r).Cells(0).Value).Trim
                                 If term.Length > 0 Then Assert.Contains(term & vbTab, lines.Select(Function(l) Left(l, term.Length + 1)))
                             Next
                             Assert.Equal(0, fnPtr(fnNb, 7))
                             ' Delete the current line after the question: the whole line is blanked.
                             Key(Keys.Control Or Keys.Home)
                             ' Down until grapefrüit is selected, starting from the top.
                             While CStr(Main.MainGrid.Rows(fnPtr(fnNb, 0)).Cells(0).Value).Trim <> "grapefrüit" : Key(Keys.Down) : End While
                             UiThread.Answer("Yes")
                             Key(Keys.Delete)
                             lines = File.ReadAllLines(glo)
                             Assert.Equal("", lines(7).Trim)
                             Assert.StartsWith("kiwi" & vbTab, lines(8))
                             ' In a filtered view, the filter's own marks are not written into the file.
                             filterField(fnNb) = 1 : filterOperator(fnNb) = 0 : filterOperande(fnNb) = "an"
                             Key(Keys.Control Or Keys.L)
                             UiThread.Answer("Yes")
                             Key(Keys.Delete)
                             lines = File.ReadAllLines(glo)
                             Assert.Equal("", lines(1).Trim)
                             ' cherry's line is written back exactly as made, with no mark of the
                             ' filter added.
                             Assert.Equal("cherry" & vbTab & "CHERRY" & vbTab & "note cherry" & vbTab & vbTab & vbTab, lines(2))
                             ' Insert in a filtered view: into the file at its sorted place, then shown there without the filter.
                             Main.insertNewLine("cat")
                             lines = File.ReadAllLines(glo)
                             Assert.StartsWith("cat" & vbTab, lines(2))
                             Assert.Equal("cherry" & vbTab & "CHERRY" & vbTab & "note cherry" & vbTab & vbTab & vbTab, lines(3))
                             ' After the insert the filter is off, and the new term is the
                             ' selected row.
                             Assert.Equal(0, FilterIsApplied(fnNb))
                             Assert.Equal("cat", CStr(Main.MainGrid.Rows(fnPtr(fnNb, 0)).Cells(0).Value).Trim)
                             CloseTab()
                             ' Paste the clipboard's lines at the end of a TM.
                             Dim clip As String = ""
                             ' Three TM lines, numbered 97 to 99 in their #n# marks, so RowNb can
                             ' read them once pasted.
                             For i As Integer = 97 To 99
                                 clip &= "20240106~120000" & vbTab & "JB" & vbTab & "0" & vbTab & "en-US" & vbTab & "Pasted source #" & i & "#" & vbTab & "fr-FR" & vbTab & "Cible collée #" & i & "#" & vbTab & vbTab & vbTab & vbCrLf
                             Next
                             OpenFile(tm)
                             ' Glossary lines are refused in a TM.
                             My.Computer.Clipboard.SetText(File.ReadAllText(MakeGlossary("refused.txt")))
                             ' The clipboard holds glossary lines, which the TM refuses with the
                             ' program's message.
                             UiThread.Answer("OK", "OK", "OK")
                             Key(Keys.Control Or Keys.V)
                             Assert.Contains(UiThread.DialogTexts, Function(t) t.Contains("TM content can only be added to a TM"))
                             My.Computer.Clipboard.SetText(clip)
                             ' Four OKs are queued for the questions the valid paste may ask.
                             UiThread.Answer("OK", "OK", "OK", "OK")
                             Key(Keys.Control Or Keys.V)
                             Dim after As String = File.ReadAllText(tm)
                             Assert.Contains("Cible collée #99#" & vbCrLf, after)
                             ' No NUL character may end up in the TM after the paste.
                             Assert.DoesNotContain(vbNullChar, after)
                             Key(Keys.Control Or Keys.End)
                             ' Ctrl+End selects entry 99, the last pasted line, so the paste went
                             ' to the end.
                             Assert.Equal(99, SelectedNb())
                             CloseTab()
                         End Sub)
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    <Fact>
    Public Sub AppendedAndPastedUnitsAreConvertedBetweenTxtAndTmx()
        Dim tm As String = MakeTM("base.txt", 5, 0, New System.Text.UTF8Encoding(True))
        Dim tmx As String = Path.Combine(NewDir(), "more.tmx")
        ' Two units, each with a creation date and creator, and an escaped ampersand in the first
        ' source.
        File.WriteAllText(tmx, "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & "<tmx version=""1.4"">" & vbCrLf &
            "<header creationtool=""x"" datatype=""plaintext"" segtype=""sentence"" adminlang=""en-US"" srclang=""en-US"" o-tmf=""x""/>" & vbCrLf & "<body>" & vbCrLf &
            "<tu creationdate=""20230101T120000Z"" creationid=""joe"">" & vbCrLf & "  <tuv xml:lang=""en-US""><seg>Tom &amp; Jerry</seg></tuv>" & vbCrLf & "  <tuv xml:lang=""fr-FR""><seg>Tom et Jerry</seg></tuv>" & vbCrLf & "</tu>" & vbCrLf &
            "<tu creationdate=""20230102T120000Z"" creationid=""ann"">" & vbCrLf & "  <tuv xml:lang=""en-US""><seg>Good night</seg></tuv>" & vbCrLf & "  <tuv xml:lang=""fr-FR""><seg>Bonne nuit</seg></tuv>" & vbCrLf & "</tu>" & vbCrLf &
            "</body>" & vbCrLf & "</tmx>" & vbCrLf)
        Start()
        Try
            UiThread.Run(Sub()
                             OpenFile(tm)
                             ' The user picks the TMX in the file dialog, then confirms the conversion.
                             InOpenFileDialog(tmx)
                             ' The file name is typed and Open clicked in the dialog the menu
                             ' action opens. The OKs are for the conversion questions.
                             UiThread.Answer("OK", "OK", "OK")
                             Menu("Append a TM")
                             ' The reopened TM reads the converted units as its own entries.
                             Key(Keys.Control Or Keys.End)
                             ' The last entry's target is the TMX's second unit.
                             Assert.Equal("Bonne nuit", CStr(Main.MainGrid.Rows(fnPtr(fnNb, 0)).Cells(6).Value).Trim)
                             CloseTab()
                             ' The other way, TM lines pasted into a TMX go into its body, before its closing tags.
                             My.Computer.Clipboard.SetText(File.ReadAllText(tm))
                             ' The whole TM text, header included, is on the clipboard when the
                             ' TMX is opened.
                             OpenFile(tmx)
                             UiThread.Answer("OK", "OK", "OK")
                             Key(Keys.Control Or Keys.V)
                             CloseTab()
                         End Sub)
            ' After Run the TMX must still load as XML.
            Dim units = XDocument.Load(tmx).Root.Element("body").Elements("tu").ToList
            ' The TMX's own 2 units plus the TM's 7 entries (5 of its own and 2 appended) make 9.
            Assert.Equal(9, units.Count)
            ' units(6) is the fifth pasted unit, entry 5 of the TM.
            Assert.Equal("Phrase cible élevée #5#", units(6).Elements("tuv").Last.Value)
            ' The converted units follow the file's own, as TM lines (the program leaves blank lines between them).
            Dim lines() As String = File.ReadAllLines(tm).Where(Function(l) l.Length > 0).ToArray
            ' Eight non-empty lines: the header, five entries and the two converted units.
            Assert.Equal(8, lines.Length)
            ' The unit's date and creator become the stamp and user fields, and &amp; is read as a
            ' plain &.
            Assert.StartsWith("20230101~120000" & vbTab & "joe" & vbTab & "0" & vbTab & "en-US" & vbTab & "Tom & Jerry" & vbTab & "fr-FR" & vbTab & "Tom et Jerry", lines(6))
            Assert.Contains("Good night" & vbTab & "fr-FR" & vbTab & "Bonne nuit", lines(7))
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    ' The next file dialog gets this file name typed in and Open clicked, as a user picks a file.
    Private Shared Sub InOpenFileDialog(ByVal fileName As String)
        ' The two fields read below are private instance fields of FileDialog.
        Dim flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        ' Started on the UI thread inside Run, the timer ticks there every 50 ms, while the dialog
        ' is up.
        Dim typist As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler typist.Tick, Sub()
                                    Dim dlg As FileDialog = Main.OpenFileDialog1
                                    ' The file name box is looked up again on each tick.
                                    Dim box = CType(GetType(FileDialog).GetField("fileNameComboBox", flags).GetValue(dlg), ComboBox)
                                    ' Until the box exists and is visible, the tick does nothing
                                    ' and the timer tries again.
                                    If box Is Nothing OrElse Not box.Visible Then Exit Sub
                                    ' Stopped before typing, so no later tick clicks Open a second
                                    ' time.
                                    typist.Stop()
                                    box.Text = fileName
                                    CType(GetType(FileDialog).GetField("openSaveButton", flags).GetValue(dlg), Button).PerformClick()
                                End Sub
        typist.Start()
    End Sub

    <Fact>
    Public Sub FindAndReplaceRewritesTheFileWithABackup()
        Dim tm As String = MakeTM("replace.txt", 10, 0, New System.Text.UTF8Encoding(True))
        ' An 11th entry with ** marks, used by the empty-replacement case at the end. It has only
        ' one field after its target.
        File.AppendAllText(tm, "20240105~100011" & vbTab & "JB" & vbTab & "0" & vbTab & "en-US" & vbTab & "A **bold** word" & vbTab & "fr-FR" & vbTab & "Phrase au mot **gras**" & vbTab & vbCrLf)
        ' The text before any replace, kept to check the .bak and the rewritten lines.
        Dim before As String = File.ReadAllText(tm)
        Start()
        Try
            UiThread.Run(Sub()
                             OpenFile(tm)
                             ' The dialog shows what was last asked: the target column, plain text.
                             FR_FindText(fnNb) = "élevée" : FR_ReplaceText(fnNb) = "haute"
                             ' Column 6 is the target, and plain text means élevée is matched
                             ' literally.
                             doReplaceIdx(fnNb) = 6 : replaceRegex(fnNb) = False
                             ' Only the text from the first line feed on is compared, since the
                             ' header is expected to change. Every other line must be the original
                             ' with élevée replaced.
                             Key(Keys.Control Or Keys.H)
                             ' The rewritten file gets a fresh header; every entry is kept, replaced in its target.
                             Assert.Equal(before.Replace("élevée", "haute").Substring(before.IndexOf(vbLf)), File.ReadAllText(tm).Substring(File.ReadAllText(tm).IndexOf(vbLf)))
                             ' The .bak holds the file as it was before this first replace.
                             Assert.Equal(before, File.ReadAllText(tm & ".bak"))
                             Assert.Contains("Phrase cible haute #1#", Main.MainGrid.Rows(0).Tag.ToString)
                             ' A regular expression over the whole unit, replacing without confirmation.
                             FR_FindText(fnNb) = "#(\d+)#" : FR_ReplaceText(fnNb) = "[$1]"
                             ' 99 searches the whole line. With the group $1, "#7#" becomes "[7]"
                             ' in both the source and the target.
                             doReplaceIdx(fnNb) = 99 : replaceRegex(fnNb) = True
                             Key(Keys.Control Or Keys.H)
                             ' RowNb could no longer read these entries, as their # marks are
                             ' gone.
                             Assert.Contains("Source sentence [7] ", File.ReadAllText(tm))
                             Assert.Contains("haute [7]", File.ReadAllText(tm))
                             ' Plain text holding tabs, case not matched: the target language of each entry.
                             FR_FindText(fnNb) = vbTab & "FR-FR" & vbTab & "phrase" : FR_ReplaceText(fnNb) = vbTab & "fr-CA" & vbTab & "Phrase"
                             ' CompareMethod.Text ignores case. The search text matches
                             ' "<tab>fr-FR<tab>Phrase", and each match becomes fr-CA followed by
                             ' Phrase.
                             replaceRegex(fnNb) = False : findCase(fnNb) = CompareMethod.Text
                             Key(Keys.Control Or Keys.H)
                             Assert.Contains("Source sentence [7] " & vbTab & "fr-CA" & vbTab & "Phrase cible haute [7]" & vbTab, File.ReadAllText(tm))
                             ' Every entry, the 11th included, loses fr-FR as its target language.
                             Assert.DoesNotContain(vbTab & "fr-FR" & vbTab, File.ReadAllText(tm))
                             ' An empty replacement: each of two adjacent matches goes.
                             FR_FindText(fnNb) = "*" : FR_ReplaceText(fnNb) = ""
                             ' Column 6 again. The target's "**gras**" holds two pairs of adjacent
                             ' * hits, and all of them go.
                             doReplaceIdx(fnNb) = 6
                             Key(Keys.Control Or Keys.H)
                             ' The source's **bold** stays, since only the target column was
                             ' searched.
                             Assert.Contains("A **bold** word" & vbTab & "fr-CA" & vbTab & "Phrase au mot gras" & vbTab, File.ReadAllText(tm))
                             CloseTab()
                         End Sub)
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    ' A TMX (en-US, fr-FR) of n units, or a TBX (en, de) of the terms, in a new folder.
    Private Shared Function MakeXml(ByVal name As String, ByVal n As Integer, ByVal ParamArray terms() As String) As String
        Dim s As New System.Text.StringBuilder("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf)
        ' No terms means a TMX of n units. With terms, n is not used and a TBX is written.
        If terms.Length = 0 Then
            s.Append("<tmx version=""1.4"">" & vbCrLf & "<header creationtool=""x"" datatype=""plaintext"" segtype=""sentence"" adminlang=""en-US"" srclang=""en-US"" o-tmf=""x""/>" & vbCrLf & "<body>" & vbCrLf)
            For i As Integer = 1 To n
                ' Each unit carries the same #i# marks as MakeTM's entries, in its source and its
                ' target.
                s.Append("<tu creationdate=""20230101T120000Z"" creationid=""joe"">" & vbCrLf & "  <tuv xml:lang=""en-US""><seg>Source sentence #" & i & "#</seg></tuv>" & vbCrLf & "  <tuv xml:lang=""fr-FR""><seg>Phrase cible élevée #" & i & "#</seg></tuv>" & vbCrLf & "</tu>" & vbCrLf)
            Next
            s.Append("</body>" & vbCrLf & "</tmx>" & vbCrLf)
        Else
            ' The TBX has a default namespace. Its elements are therefore found by local name when
            ' read back.
            s.Append("<tbx type=""TBX-Basic"" style=""dca"" xml:lang=""en"" xmlns=""urn:iso:std:iso:30042:ed-2"">" & vbCrLf & "<tbxHeader><fileDesc><sourceDesc><p>test</p></sourceDesc></fileDesc></tbxHeader>" & vbCrLf & "<text>" & vbCrLf & "<body>" & vbCrLf)
            For Each t As String In terms
                s.Append("<conceptEntry id=""" & t & """>" & vbCrLf & "  <langSec xml:lang=""en""><termSec><term>" & t & "</term></termSec></langSec>" & vbCrLf & "  <langSec xml:lang=""de""><termSec><term>" & t.ToUpper & "</term></termSec></langSec>" & vbCrLf & "</conceptEntry>" & vbCrLf)
            Next
            s.Append("</body>" & vbCrLf & "</text>" & vbCrLf & "</tbx>" & vbCrLf)
        End If
        Dim f As String = Path.Combine(NewDir(), name)
        ' UTF-8 without a BOM.
        File.WriteAllText(f, s.ToString, New System.Text.UTF8Encoding(False))
        Return f
    End Function

    ' The languages the user gave for the file in this tab.
    Private Shared Sub Languages(ByVal sourceLang As String, ByVal targetLang As String)
        ' The tab's source and target languages, set before a TMX or TBX is opened.
        flObject(fnNb).bSourceLang = sourceLang : flObject(fnNb).bTargetLang = targetLang
    End Sub

    <Fact>
    Public Sub ReplaceInATmxKeepsItValidAndShowsItsFirstUnit()
        Dim tmx As String = MakeXml("replace.tmx", 3)
        Start()
        Try
            UiThread.Run(Sub()
                             ' Languages matching the TMX's, set before the file is opened.
                             Languages("en-US", "fr-FR")
                             OpenFile(tmx)
                             FR_FindText(fnNb) = "élevée" : FR_ReplaceText(fnNb) = "haute"
                             doReplaceIdx(fnNb) = 99 : replaceRegex(fnNb) = False
                             ' Replace all answers the first hit's question, so every unit changes
                             ' at once.
                             UiThread.Answer("Replace all")
                             Key(Keys.Control Or Keys.H)
                             Assert.Equal(3, fnPtr(fnNb, 3))
                             Assert.Contains("#1#", Main.MainGrid.Rows(0).Tag.ToString)
                             CloseTab()
                         End Sub)
            ' XDocument.Load throws on malformed XML, so loading proves the file stayed well
            ' formed.
            Dim units = XDocument.Load(tmx).Root.Element("body").Elements("tu").ToList
            Assert.Equal(3, units.Count)
            Assert.Equal("Phrase cible haute #3#", units(2).Elements("tuv").Last.Value)
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    <Fact>
    Public Sub FindReplaceRefusesAnEmptyTextAndABadExpression()
        Dim tm As String = MakeTM("bad.txt", 5, 0, New System.Text.UTF8Encoding(True))
        Dim before As String = File.ReadAllText(tm)
        Start()
        Try
            UiThread.Run(Sub()
                             OpenFile(tm)
                             ' An empty search text in plain mode.
                             FR_FindText(fnNb) = "" : FR_ReplaceText(fnNb) = "x" : replaceRegex(fnNb) = False
                             Key(Keys.Control Or Keys.H)
                             Assert.Contains(UiThread.DialogTexts, Function(t) t.Contains("Nothing to search!"))
                             ' "(#\d" leaves a group unclosed, which .NET regular expressions
                             ' reject.
                             FR_FindText(fnNb) = "(#\d" : FR_ReplaceText(fnNb) = "x" : replaceRegex(fnNb) = True : doReplaceIdx(fnNb) = 99
                             Key(Keys.Control Or Keys.H)
                             Assert.Contains(UiThread.DialogTexts, Function(t) t.Contains("This regular expression is not valid"))
                             ' Neither refusal may touch the file or the grid's five rows.
                             Assert.Equal(before, File.ReadAllText(tm))
                             Assert.Equal(5, Main.MainGrid.Rows.Count)
                             CloseTab()
                             ' In a glossary the term column, once chosen, is offered again: only terms change.
                             Dim glo As String = MakeGlossary("replace.txt")
                             OpenFile(glo)
                             ' Column 0, the term, is searched case by case. banana becomes
                             ' bANANa, while its target BANANA and its note keep their text.
                             FR_FindText(fnNb) = "an" : FR_ReplaceText(fnNb) = "AN" : replaceRegex(fnNb) = False : doReplaceIdx(fnNb) = 0
                             UiThread.Answer("Replace all")
                             Key(Keys.Control Or Keys.H)
                             Assert.Equal("bANANa" & vbTab & "BANANA" & vbTab & "note banana" & StrDup(3, vbTab), File.ReadAllLines(glo).First(Function(l) l.StartsWith("b")))
                             CloseTab()
                         End Sub)
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    ''' <summary>
    ''' The entry numbers of all rows, in grid order.
    ''' </summary>
    Private Shared Function RowNbs() As List(Of Integer)
        Dim l As New List(Of Integer)
        For r As Integer = 0 To Main.MainGrid.Rows.Count - 1 : l.Add(RowNb(r)) : Next
        Return l
    End Function

    ' The field filter as the dialog (Ctrl+L) shows and applies it: Source (column 4) contains theText.
    Private Shared Sub FilterSourceContains(ByVal theText As String)
        ' filterField 5 with operator 0 is the Source-contains filter that Ctrl+L applies.
        filterField(fnNb) = 5 : filterOperator(fnNb) = 0 : filterOperande(fnNb) = theText
        Key(Keys.Control Or Keys.L)
    End Sub

    <Fact>
    Public Sub FilterShowsTheMatchingLinesAndF8TogglesIt()
        Dim tm As String = MakeTM("filter.txt", 30, 0, New System.Text.UTF8Encoding(True))
        ' Sources holding #2 are entries 2 and 20 to 29. Entry 12's "#12#" has no # directly
        ' before a 2, so it is not among them.
        Dim wanted As New List(Of Integer) From {2, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29}
        Start()
        Try
            UiThread.Run(Sub()
                             OpenFile(tm)
                             ' A concordance of a phrase in quotes shows the units that hold that phrase.
                             findConc(fnNb) = """élevée #2""" : findConcExact(fnNb) = False
                             ' A phrase in quotes is matched as a whole: "élevée #2" occurs in the
                             ' targets of the same eleven entries. They are sorted here because
                             ' the concordance's order is not checked.
                             Key(Keys.Control Or Keys.Alt Or Keys.C)
                             Assert.Equal(wanted, RowNbs().OrderBy(Function(n) n))
                             ' F8 leaves the concordance before the field filter is set.
                             Key(Keys.F8)
                             findConc(fnNb) = ""
                             ' The filtered view must show the same entries, in file order.
                             FilterSourceContains("#2")
                             Assert.Equal(1, FilterIsApplied(fnNb))
                             Assert.Equal(wanted, RowNbs())
                             ' Applying a filter writes a .flt file beside the TM.
                             ' findFilter(fnNb, 2) describes the filter in words.
                             Assert.True(File.Exists(tm & ".flt"))
                             Assert.Contains("Source contains ""#2""", findFilter(fnNb, 2))
                             ' F8 switches between the whole file, from entry 1, and the same
                             ' filtered view.
                             Key(Keys.F8)
                             Assert.Equal(0, FilterIsApplied(fnNb))
                             Assert.Equal(1, RowNb(0))
                             Key(Keys.F8)
                             Assert.Equal(1, FilterIsApplied(fnNb))
                             Assert.Equal(wanted, RowNbs())
                             Key(Keys.F8)
                             ' A filter that no line passes is cancelled with the program's message.
                             FilterSourceContains("no such text")
                             ' A filter that no line passes is not left applied.
                             Assert.Contains(UiThread.DialogTexts, Function(t) t.Contains("did not find any qualifying data"))
                             Assert.Equal(0, FilterIsApplied(fnNb))
                             Assert.Equal(1, RowNb(0))
                             CloseTab()
                         End Sub)
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    ' Edits the cell of row r, column c, as the user does: click, Enter, type, Enter.
    Private Shared Sub EditCell(ByVal r As Integer, ByVal c As Integer, ByVal newText As String)
        Main.MainGrid.CurrentCell = Main.MainGrid.Rows(r).Cells(c)
        Raise(Main.MainGrid, "OnClick", EventArgs.Empty)
        Key(Keys.Enter)
        Main.gridEditBox.Text = newText
        Raise(Main.gridEditBox, "OnKeyDown", New KeyEventArgs(Keys.Enter))
    End Sub

    <Fact>
    Public Sub EditsInAFilteredViewGoToTheirOwnEntries()
        Dim tm As String = MakeTM("filteredit.txt", 30, 0, New System.Text.UTF8Encoding(True))
        Dim wanted As New List(Of Integer) From {2, 20, 21, 22, 23, 24, 25, 26, 27, 28, 29}
        Start()
        Try
            Dim shown As String = ""
            UiThread.Run(Sub()
                             OpenFile(tm)
                             FilterSourceContains("#2")
                             ' A shorter target moves the entries after it in the file.
                             EditCell(1, 6, "C #20#")
                             ' The filtered view still shows the same eleven entries after the
                             ' rest of the file moved.
                             Assert.Equal(wanted, RowNbs())
                             ' Row 3 is entry 22. Its raw line has trailing tabs and line ends
                             ' trimmed and an X added, so the target ends in X.
                             Main.MainGrid.CurrentCell = Main.MainGrid.Rows(3).Cells(4)
                             Raise(Main.MainGrid, "OnClick", EventArgs.Empty)
                             InBusForm(Sub(f)
                                           shown = f.TextBox1.Text
                                           ' Everything after the target is cut before X is added,
                                           ' so X ends up at the end of the target field.
                                           f.TextBox1.Text = shown.TrimEnd(ChrW(9), ChrW(13), ChrW(10)) & "X"
                                           f.Button1.PerformClick()
                                       End Sub)
                             Key(Keys.Control Or Keys.Enter)
                             ' Row 10 is entry 29. Yes confirms its delete, which blanks its line.
                             Main.MainGrid.CurrentCell = Main.MainGrid.Rows(10).Cells(4)
                             Raise(Main.MainGrid, "OnClick", EventArgs.Empty)
                             UiThread.Answer("Yes")
                             Key(Keys.Delete)
                             Key(Keys.F8)
                             ' In a concordance too, the edit goes into the entry as the file has it.
                             findConc(fnNb) = "sentence #25#" : findConcExact(fnNb) = True
                             ' An exact concordance of "sentence #25#" shows entry 25 alone, as
                             ' row 0.
                             Key(Keys.Control Or Keys.Alt Or Keys.C)
                             EditCell(0, 6, "D #25#")
                             Key(Keys.F8)
                             findConc(fnNb) = "" : findConcExact(fnNb) = False
                             ' An edit of the same size in the whole file: F8 then shows no filtered view with the old text.
                             FilterSourceContains("#2")
                             ' F8 after the filter shows the whole file. Row 1 there is entry 2.
                             Key(Keys.F8)
                             ' The same length as the old target, only in upper case.
                             EditCell(1, 6, "PHRASE CIBLE ÉLEVÉE #2#")
                             Key(Keys.F8)
                             Assert.DoesNotContain("Phrase cible élevée #2#", Enumerable.Range(0, Main.MainGrid.Rows.Count).Select(Function(r) CStr(Main.MainGrid.Rows(r).Cells(6).Value).Trim))
                             ' F8 is pressed only when a filter is still on, so the next part
                             ' starts from the whole file.
                             If FilterIsApplied(fnNb) > 0 Then Key(Keys.F8)
                             ' Nor after a Del in the whole file.
                             FilterSourceContains("#2")
                             ' Again the whole file, where row 1 is entry 2, which the Yes answer
                             ' deletes.
                             Key(Keys.F8)
                             Main.MainGrid.CurrentCell = Main.MainGrid.Rows(1).Cells(4)
                             Raise(Main.MainGrid, "OnClick", EventArgs.Empty)
                             UiThread.Answer("Yes")
                             Key(Keys.Delete)
                             Key(Keys.F8)
                             Assert.DoesNotContain("Source sentence #2#", Enumerable.Range(0, Main.MainGrid.Rows.Count).Select(Function(r) CStr(Main.MainGrid.Rows(r).Cells(4).Value).Trim))
                             If FilterIsApplied(fnNb) > 0 Then Key(Keys.F8)
                             CloseTab()
                         End Sub)
            ' The raw line given to the form must not contain ChrW(3).
            Assert.DoesNotContain(CStr(ChrW(3)), shown)
            Dim lines() As String = File.ReadAllLines(tm)
            ' Still 31 lines, the header and 30 entries. Deletes left blank lines rather than
            ' fewer lines.
            Assert.Equal(31, lines.Length)
            ' Line n is entry n. Entry 20's target is the short "C #20#", still followed by its
            ' five empty fields.
            Assert.EndsWith(vbTab & "C #20#" & StrDup(5, vbTab), lines(20))
            Assert.Contains(vbTab & "Phrase cible élevée #22#X", lines(22))
            ' Entry 29, deleted in the filtered view.
            Assert.Equal("", lines(29).Trim)
            ' Entry 25 keeps its own stamp and gets the new target.
            Assert.StartsWith("20240105~100025" & vbTab, lines(25))
            Assert.Contains(vbTab & "D #25#", lines(25))
            ' Entries around the edited ones keep their exact MakeTM line. The source ends in a
            ' space because pad was 0.
            For Each i As Integer In {21, 23, 28, 30}
                Assert.Equal("20240105~1000" & (i Mod 60).ToString("00") & vbTab & "JB" & vbTab & "0" & vbTab & "en-US" & vbTab & "Source sentence #" & i & "# " & vbTab & "fr-FR" & vbTab & "Phrase cible élevée #" & i & "#" & StrDup(5, vbTab), lines(i))
            Next
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    <Fact>
    Public Sub RedundantAndSuspiciousFiltersShowTheirUnits()
        Dim tm As String = Path.Combine(NewDir(), "dup.txt")
        Dim s As New System.Text.StringBuilder
        ' Twelve entries without a header.
        For i As Integer = 1 To 12
            Dim src As String = "Unique source number " & i, trg As String = "Cible unique numéro " & i
            ' 4, 8 and 12 share both source and target.
            If i Mod 4 = 0 Then src = "Repeated source" : trg = "Source répétée"
            ' Entry 7's target is its own source.
            If i = 7 Then trg = src
            ' The stamp rises with i, so entry 12 is the youngest of its group.
            s.Append("202401" & (10 + i).ToString & "~100000" & vbTab & "JB" & vbTab & "0" & vbTab & "en-US" & vbTab & src & vbTab & "fr-FR" & vbTab & trg & vbTab & vbTab & vbCrLf)
        Next
        File.WriteAllText(tm, s.ToString, New System.Text.UTF8Encoding(True))
        Start()
        Try
            UiThread.Run(Sub()
                             OpenFile(tm)
                             ' A field filter is applied and dropped with F8 before the redundancy
                             ' filter runs. The .flt check below then shows which of them was
                             ' recorded.
                             FilterSourceContains("Repeated")
                             Key(Keys.F8)
                             redSourceTarget = True : redCase = False : redNumbers = True : redYoungest = True
                             ' typeOfFilter 3 with the switches above is the redundant filter
                             ' Ctrl+L applies.
                             typeOfFilter(fnNb) = 3
                             Key(Keys.Control Or Keys.L)
                             ' The three repeated entries.
                             Assert.Equal(3, Main.MainGrid.Rows.Count)
                             ' The youngest of the group is kept (not selected); the others are selected.
                             Assert.StartsWith("20240122", Main.MainGrid.Rows(0).Tag.ToString)
                             ' Row 0 is entry 12, the youngest, whose Tag starts with its stamp.
                             ' It is left unselected while the older ones are selected.
                             Assert.NotEqual(gridSelectedBackground, Main.MainGrid.Rows(0).DefaultCellStyle.BackColor)
                             Assert.Equal(gridSelectedBackground, Main.MainGrid.Rows(2).DefaultCellStyle.BackColor)
                             Key(Keys.F8)
                             suspiciousIdentical = True : suspiciousLength = False : suspiciousLengthRatio = False
                             suspiciousSymbolRatio = False : suspiciousStopWords = False
                             ' typeOfFilter 7 with only the identical test on.
                             typeOfFilter(fnNb) = 7
                             Key(Keys.Control Or Keys.L)
                             ' Only entry 7 has a target equal to its source.
                             Assert.Equal(1, Main.MainGrid.Rows.Count)
                             Assert.Contains("Unique source number 7", Main.MainGrid.Rows(0).Tag.ToString)
                             Assert.Contains("identical", Main.ToolStripStatusLabel1.Text)
                             ' The filter record names the filter that ran, not the one before it.
                             Assert.Contains("Filter=SUSPICIOUS TU FILTER", File.ReadAllLines(tm & ".flt")(0))
                             ' The first line of the .flt names the suspicious filter, not the
                             ' redundant one run before it.
                             Key(Keys.F8)
                             CloseTab()
                         End Sub)
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    <Fact>
    Public Sub SelectedLinesOfAFilteredViewAreCopiedAndDeleted()
        Dim tm As String = MakeTM("select.txt", 30, 0, New System.Text.UTF8Encoding(True))
        Start()
        Try
            UiThread.Run(Sub()
                             OpenFile(tm)
                             FilterSourceContains("#2")
                             ' The filtered lines start selected; Space unselects entry 2 and moves on.
                             Key(Keys.Space)
                             ' Space leaves row 0 and selects row 1.
                             Assert.Equal(1, fnPtr(fnNb, 0))
                             Assert.Equal(gridBackColor, Main.MainGrid.Rows(0).DefaultCellStyle.BackColor)
                             ' The keys up to Ctrl+Home and Space change which filtered lines are
                             ' selected. The outcome checked below is that entry 25 is taken and
                             ' entry 2 is not.
                             Key(Keys.Control Or Keys.B)
                             Key(Keys.Control Or Keys.A)
                             Key(Keys.Control Or Keys.R)
                             Key(Keys.Control Or Keys.R)
                             Key(Keys.Control Or Keys.Home)
                             Key(Keys.Space)
                             ' No answers the question the copy asks. The copied lines go into a
                             ' .clip file beside the TM.
                             UiThread.Answer("No")
                             Key(Keys.Control Or Keys.C)
                             Dim clip As String = File.ReadAllText(tm & ".clip")
                             Assert.Contains("Source sentence #25#", clip)
                             Assert.DoesNotContain("Source sentence #2#", clip)
                             ' Ctrl+Delete removes the selected lines. Entry 25 goes, while entry
                             ' 2, unselected, and entries 12 and 30, outside the filter, stay.
                             Key(Keys.Control Or Keys.Delete)
                             Dim after As String = File.ReadAllText(tm)
                             Assert.Contains("Source sentence #2#", after)
                             Assert.Contains("Source sentence #12#", after)
                             Assert.DoesNotContain("Source sentence #25#", after)
                             Assert.Contains("Source sentence #30#", after)
                             ' The removed lines leave no empty line behind, unlike Del, which
                             ' blanks a line.
                             Assert.DoesNotContain(vbCrLf & vbCrLf, after)
                             CloseTab()
                         End Sub)
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    <Fact>
    Public Sub ReplaceInAFilteredViewChangesOnlyTheSelectedLines()
        Dim tm As String = MakeTM("filtered.txt", 30, 0, New System.Text.UTF8Encoding(True))
        Start()
        Try
            UiThread.Run(Sub()
                             OpenFile(tm)
                             FilterSourceContains("#2")
                             ' As in the previous test, Space leaves entry 2 out of the selection.
                             Key(Keys.Space)
                             FR_FindText(fnNb) = "Phrase" : FR_ReplaceText(fnNb) = "Sentence"
                             doReplaceIdx(fnNb) = 6 : replaceRegex(fnNb) = False
                             UiThread.Answer("Replace all")
                             Key(Keys.Control Or Keys.H)
                             ' A file of another tab is not filtered: all its lines are replaced.
                             Dim other As String = MakeTM("other.txt", 30, 0, New System.Text.UTF8Encoding(True))
                             ' A second tab, which fnNb now names, so the replace values below
                             ' belong to it.
                             OpenFile(other)
                             FR_FindText(fnNb) = "Phrase" : FR_ReplaceText(fnNb) = "Sentence"
                             doReplaceIdx(fnNb) = 6 : replaceRegex(fnNb) = False
                             UiThread.Answer("Replace all")
                             Key(Keys.Control Or Keys.H)
                             ' The second tab has no filter, so all its targets change.
                             Assert.DoesNotContain("Phrase cible", File.ReadAllText(other))
                             ' The filtered first tab closes: the other tab keeps its own filter settings, none.
                             CloseTab()
                             ' After the first tab closes, the remaining tab is the other file's,
                             ' with an empty filter text.
                             Assert.Equal(other, fileName(fnNb, 0))
                             Assert.True(String.IsNullOrEmpty(filterOperande(fnNb)))
                             CloseTab()
                         End Sub)
            Dim after As String = File.ReadAllText(tm)
            ' Only selected filtered entries changed: 25 did, 2 was unselected, and 3 is outside
            ' the filter.
            Assert.Contains("Sentence cible élevée #25#", after)
            Assert.Contains("Phrase cible élevée #2#", after)
            Assert.Contains("Phrase cible élevée #3#", after)
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    <Fact>
    Public Sub ReplaceConfirmedHitByHitGoesOnIntoTheNextBlock()
        Dim tm As String = MakeTM("bigreplace.txt", 150, 1300, New System.Text.UTF8Encoding(True))
        Start()
        Try
            UiThread.Run(Sub()
                             OpenFile(tm)
                             ' Column 4, the source. The pattern takes #1, a digit from 2 to 4,
                             ' then any digit: #120# to #149#. #150# fails on its 5.
                             FR_FindText(fnNb) = "#(1[2-4]\d)# " : FR_ReplaceText(fnNb) = "[$1] "
                             doReplaceIdx(fnNb) = 4 : replaceRegex(fnNb) = True
                             ' Thirty Replace answers, one for each hit from 120 to 149, queued
                             ' before the search starts.
                             For i As Integer = 120 To 149 : UiThread.Answer("Replace") : Next
                             Key(Keys.Control Or Keys.H)
                             CloseTab()
                         End Sub)
            Dim after As String = File.ReadAllText(tm)
            Assert.Contains("Source sentence [120] ", after)
            Assert.Contains("Source sentence [149] ", after)
            ' Entry 150 lies outside the pattern and keeps its # marks.
            Assert.Contains("Source sentence #150# ", after)
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    <Fact>
    Public Sub FilteredTmxAndTbxLinesAreCopiedAndDeletedAsValidXml()
        Dim tmx As String = MakeXml("units.tmx", 30)
        ' Unit 1's target is emptied, so the first edit types into an empty seg.
        File.WriteAllText(tmx, File.ReadAllText(tmx).Replace("<seg>Phrase cible élevée #1#</seg>", "<seg></seg>"))
        Dim tbx As String = MakeXml("terms.tbx", 0, "apple", "banana", "cherry", "mango", "orange")
        Start()
        Try
            UiThread.Run(Sub()
                             Languages("en-US", "fr-FR")
                             OpenFile(tmx)
                             ' An empty target takes what is typed into it.
                             EditCell(0, 6, "x &amp; y")
                             ' The typed &amp; is written as an escape, so the loaded value reads
                             ' x & y.
                             Assert.Equal("x & y", XDocument.Load(tmx).Root.Element("body").Element("tu").Elements("tuv").Last.Value)
                             FilterSourceContains("#2")
                             UiThread.Answer("No")
                             Key(Keys.Control Or Keys.C)
                             ' The copy of the eleven filtered units is itself a TMX that loads.
                             Assert.Equal(11, XDocument.Load(tmx & ".clip").Root.Element("body").Elements("tu").Count)
                             CloseTab()
                             Languages("en", "de")
                             OpenFile(tbx)
                             ' The filter on an keeps banana, mango and orange. Copying and
                             ' deleting them must leave apple and cherry.
                             filterField(fnNb) = 1 : filterOperator(fnNb) = 0 : filterOperande(fnNb) = "an"
                             Key(Keys.Control Or Keys.L)
                             UiThread.Answer("No")
                             Key(Keys.Control Or Keys.C)
                             ' The TBX copy loads, with tbx as its root.
                             Assert.Equal("tbx", XDocument.Load(tbx & ".clip").Root.Name.LocalName)
                             UiThread.Answer("OK", "OK")
                             ' Two OKs for the delete's questions. No message about an invalid
                             ' header may appear.
                             Key(Keys.Control Or Keys.Delete)
                             Assert.DoesNotContain(UiThread.DialogTexts, Function(t) t.Contains("Invalid header"))
                             CloseTab()
                         End Sub)
            ' Read by local name because of the TBX's default namespace. Each entry gives its
            ' English and German term.
            Dim terms = XDocument.Load(tbx).Descendants().Where(Function(e) e.Name.LocalName = "term").Select(Function(e) e.Value).ToList
            Assert.Equal({"apple", "APPLE", "cherry", "CHERRY"}, terms)
            ' The header text survives the delete.
            Assert.Contains("<p>test</p>", File.ReadAllText(tbx))
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    <Fact>
    Public Sub FindNextGoesToEachHitInAUtf8File()
        ' 120 entries, so entries 110 to 119 exist.
        Dim tm As String = MakeTM("find.txt", 120, 0, New System.Text.UTF8Encoding(True))
        Start()
        Try
            Dim hits As New List(Of Integer)
            UiThread.Run(Sub()
                             OpenFile(tm)
                             Key(Keys.Control Or Keys.F)
                             ' "sentence #11" matches entry 11 and entries 110 to 119, found in
                             ' file order.
                             Main.searchBox.Text = "sentence #11"
                             Raise(Main.searchBox, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                             Raise(Main.searchBox, "OnKeyUp", New KeyEventArgs(Keys.Enter))
                             hits.Add(SelectedNb())
                             For i As Integer = 1 To 10
                                 Key(Keys.Control Or Keys.N)
                                 hits.Add(SelectedNb())
                             Next
                             CloseTab()
                         End Sub)
            ' Eleven hits: the first from the search box and ten more from Ctrl+N.
            Assert.Equal({11, 110, 111, 112, 113, 114, 115, 116, 117, 118, 119}, hits)
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    <Fact>
    Public Sub ReorganizeAnonymizesAndDropsBlankLines()
        Dim tm As String = Path.Combine(NewDir(), "reorg.txt")
        Dim lines As String = "%20240105~100000" & vbTab & "%JB" & vbTab & "%S=0000000000" & vbTab & "%en-US" & vbTab & "%L=0000000000" & vbTab & "%fr-FR" & vbTab & "%M=0000000000" & vbTab & "Solnorix Classic TM" & vbCrLf
        lines &= "20240105~100001" & vbTab & "JB" & vbTab & "0" & vbTab & "en-US" & vbTab & "Call Jordan Blake on 555 0199" & vbTab & "fr-FR" & vbTab & "Appelez Jordan Blake au 555 0199" & vbTab & vbTab & vbCrLf
        ' A blank line and a line of 40 spaces between the first two entries, both dropped by the
        ' reorganize.
        lines &= vbCrLf & Space(40) & vbCrLf
        lines &= "20240105~100002" & vbTab & "JB" & vbTab & "0" & vbTab & "en-US" & vbTab & "Write to jordan.blake@example.com" & vbTab & "fr-FR" & vbTab & "Écrivez à jordan.blake@example.com" & vbTab & vbCrLf
        ' Runs of spaces in the source and target.
        lines &= "20240105~100003" & vbTab & "JB" & vbTab & "0" & vbTab & "en-US" & vbTab & "Extra   spaces  go" & vbTab & "fr-FR" & vbTab & "Les espaces  en trop partent" & vbTab & vbCrLf
        File.WriteAllText(tm, lines, New System.Text.UTF8Encoding(True))
        Start()
        Try
            UiThread.Run(Sub()
                             OpenFile(tm)
                             ' What the reorganize dialog and the settings show: anonymize names, figures, e-mails.
                             anonymizeFile = True : reverseFile = False : reorganizeRemoveTags = False
                             ' Figures, e-mails and the listed names are all anonymized.
                             anonymousFigures = True : anonymousEmails = True : anonymousInList = True
                             ' The names to hide, one per line.
                             listOfAnonymous = "Jordan" & vbCrLf & "Blake"
                             Menu("Reorganize")
                             Dim after() As String = File.ReadAllLines(tm)
                             ' Four lines remain: the header and three entries, with the blank
                             ' ones gone.
                             Assert.Equal(4, after.Length)
                             ' The header's L field now holds 3, the number of entries.
                             Assert.Contains("%L=0000000003", after(0))
                             ' Each listed name becomes XXX and each digit 0.
                             Assert.Equal("Call XXX XXX on 000 0000", after(1).Split(ChrW(9))(4))
                             Assert.Equal("Appelez XXX XXX au 000 0000", after(1).Split(ChrW(9))(6))
                             ' The whole e-mail address becomes a fixed mask.
                             Assert.Equal("Écrivez à xxx@xxx.xx", after(2).Split(ChrW(9))(6))
                             ' Runs of spaces become single spaces.
                             Assert.Equal("Extra spaces go", after(3).Split(ChrW(9))(4))
                             ' The .bak holds the text as written, blank lines included.
                             Assert.Equal(lines, File.ReadAllText(tm & ".bak"))
                             ' Reversed: each line's languages and texts change places, and it still shows.
                             anonymizeFile = False : reverseFile = True
                             ' Only reverse this time.
                             Menu("Reorganize")
                             ' Fields 3 to 6 swap in pairs: the target's language and text come
                             ' first.
                             Dim fields() As String = File.ReadAllLines(tm)(1).Split(ChrW(9))
                             Assert.Equal({"fr-FR", "Appelez XXX XXX au 000 0000", "en-US", "Call XXX XXX on 000 0000"}, fields.Skip(3).Take(4))
                             ' The grid's column 4 now shows what was the target.
                             Assert.Equal("Appelez XXX XXX au 000 0000", CStr(Main.MainGrid.Rows(0).Cells(4).Value).Trim)
                             CloseTab()
                         End Sub)
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    <Fact>
    Public Sub EveryRowShowsItsTextInBothLayoutsAndNoSuggestionListAtStart()
        ' Three units with distinct numbered texts.
        Dim tmx As String = Path.Combine(NewDir(), "three.tmx")
        File.WriteAllText(tmx, "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & "<tmx version=""1.4"">" & vbCrLf &
            "<header creationtool=""x"" datatype=""plaintext"" segtype=""sentence"" adminlang=""en-US"" srclang=""en-US"" o-tmf=""x""/>" & vbCrLf & "<body>" & vbCrLf &
            String.Concat(Enumerable.Range(1, 3).Select(Function(i) "<tu creationdate=""2023010" & i & "T120000Z"" creationid=""joe"">" & vbCrLf & "  <tuv xml:lang=""en-US""><seg>Good night " & i & "</seg></tuv>" & vbCrLf & "  <tuv xml:lang=""fr-FR""><seg>Bonne nuit " & i & "</seg></tuv>" & vbCrLf & "</tu>" & vbCrLf)) &
            "</body>" & vbCrLf & "</tmx>" & vbCrLf)
        Start()
        Try
            UiThread.Run(Sub()
                             ' The suggestion list is hidden before any file is opened.
                             Assert.False(Main.DataGridView1.Visible)
                             OpenFile(tmx)
                             For layout As Integer = 1 To 2
                                 ' The target column is found by its header text, since its index
                                 ' can differ between layouts.
                                 Dim c As Integer = Main.MainGrid.Columns.Cast(Of DataGridViewColumn).First(Function(col) col.HeaderText = "Target").Index
                                 For r As Integer = 0 To 2
                                     Assert.True(CellShowsText(c, r), "layout " & layout & ", row " & r)
                                 Next
                                 ' F2 switches to the other layout for the second pass.
                                 Key(Keys.F2)
                             Next
                             CloseTab()
                         End Sub)
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    <Fact>
    Public Sub EntryAfterABlankLineIsKeptAndShown()
        ' A blank line after a line with no trailing empty fields.
        Dim tm As String = MakeTM("blank.txt", 2, 0, New System.Text.UTF8Encoding(True))
        ' Entry 3 has no empty fields after its target, and a blank line follows it before entry
        ' 4.
        File.AppendAllText(tm, "20240105~100003" & vbTab & "JB" & vbTab & "0" & vbTab & "en-US" & vbTab & "No empty fields #3#" & vbTab & "fr-FR" & vbTab & "Sans champs vides #3#" & vbCrLf & vbCrLf &
                               "20240105~100004" & vbTab & "JB" & vbTab & "0" & vbTab & "en-US" & vbTab & "After the blank line #4#" & vbTab & "fr-FR" & vbTab & "Après la ligne vide #4#" & vbCrLf)
        ' Three entries: too few CRLF lines, so an insert writes bare line feeds, a blank one first.
        Dim small As String = MakeTM("small.txt", 3, 0, New System.Text.UTF8Encoding(True))
        Start()
        Try
            Dim shown As New List(Of String)
            UiThread.Run(Sub()
                             OpenFile(tm)
                             anonymizeFile = False : reverseFile = False : reorganizeRemoveTags = False
                             ' The reorganize drops the blank line and counts four entries in the
                             ' header.
                             Menu("Reorganize")
                             CloseTab()
                             OpenFile(small)
                             ' Row 1 is clicked, and the new line is expected right after entry 1.
                             Main.MainGrid.CurrentCell = Main.MainGrid.Rows(1).Cells(4)
                             Raise(Main.MainGrid, "OnClick", EventArgs.Empty)
                             ' The inserted line shows in row 1, ahead of entries 2 and 3.
                             Main.insertNewLine("See you later.")
                             For r As Integer = 0 To Main.MainGrid.Rows.Count - 1 : shown.Add(CStr(Main.MainGrid.Rows(r).Cells(4).Value).Trim) : Next
                             CloseTab()
                             ' Reopened from disk, so the second pass shows what the file holds.
                             OpenFile(small)
                             For r As Integer = 0 To Main.MainGrid.Rows.Count - 1 : shown.Add(CStr(Main.MainGrid.Rows(r).Cells(4).Value).Trim) : Next
                             CloseTab()
                         End Sub)
            Dim after() As String = File.ReadAllLines(tm)
            ' The header's L field now counts four entries.
            Assert.Contains("%L=0000000004", after(0))
            Assert.Equal({"Source sentence #1#", "Source sentence #2#", "No empty fields #3#", "After the blank line #4#"}, after.Skip(1).Select(Function(l) l.Split(ChrW(9))(4).Trim))
            Dim rows() As String = {"Source sentence #1#", "See you later.", "Source sentence #2#", "Source sentence #3#"}
            ' The same four rows before and after reopening: the insert reached the file.
            Assert.Equal(rows.Concat(rows), shown)
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    <Fact>
    Public Sub CustomExportWritesSourcesAndTargetsAsCsv()
        Dim tm As String = MakeTM("export.txt", 3, 0, New System.Text.UTF8Encoding(True))
        ' A source with double quotes and a comma, which CSV must quote.
        File.AppendAllText(tm, "20240105~100004" & vbTab & "JB" & vbTab & "0" & vbTab & "en-US" & vbTab & "Say ""hi"", then go" & vbTab & "fr-FR" & vbTab & "Dis « salut »" & vbTab & vbCrLf)
        Start()
        Try
            UiThread.Run(Sub()
                             OpenFile(tm)
                             ' Source and target as CSV, tags kept.
                             exportSource = True : exportTarget = True : exportCSV = True : exportRemoveTags = False
                             Menu("Custom export")
                             Dim csv() As String = File.ReadAllLines(tm & ".clip")
                             ' Fields joined by a comma with the source's trailing space kept.
                             Assert.Contains("Source sentence #2# ,Phrase cible élevée #2#", csv)
                             ' The whole field is enclosed in quotes and each inner quote doubled:
                             ' "hi" inside becomes ""hi"".
                             Assert.Contains("""Say """"hi"""", then go"",Dis « salut »", csv)
                             ' The header line is not exported.
                             Assert.DoesNotContain(csv, Function(l) l.Contains("Solnorix Classic TM"))
                             ' After a conversion to TMX the export is still plain lines, and a glossary exports its terms.
                             UiThread.Answer("OK", "No")
                             ' Ctrl+T converts the tab to TMX. OK and No answer its two questions.
                             Key(Keys.Control Or Keys.T)
                             Menu("Custom export")
                             ' The export after the conversion has no closing XML tags.
                             Assert.DoesNotContain(File.ReadAllLines(tm & ".clip"), Function(l) l.Contains("</"))
                             CloseTab()
                             Dim glo As String = MakeGlossary("terms.txt")
                             OpenFile(glo)
                             Menu("Custom export")
                             ' A glossary exports its term and target.
                             Assert.Contains("mango,MANGO", File.ReadAllLines(glo & ".clip"))
                             CloseTab()
                         End Sub)
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    <Fact>
    Public Sub WholeTMComesBackFromItsRedundantViewAndTheFileStaysAsItWas()
        ' A TM whose header has 16 fields, with entries 4/6 and 7/10 alike; entry 7, the redundant view's first row, starts
        ' 622 characters in: 600 before it lies inside the header line.
        Dim tm As String = Path.Combine(NewDir(), "redundant.txt")
        ' 8 header fields plus 8 more tabs give 16 fields.
        Dim s As New System.Text.StringBuilder("%20240105~100000" & vbTab & "%JB" & vbTab & "%S=0000000000" & vbTab & "%en-US" & vbTab & "%L=0000000000" & vbTab & "%fr-FR" & vbTab & "%M=0000000000" & vbTab & "Solnorix Classic TM" & StrDup(8, vbTab) & vbCrLf)
        For i As Integer = 1 To 12
            ' Entry 6 repeats entry 4's texts and entry 10 repeats entry 7's. ChrW(64 + n) is the
            ' letter n of the alphabet, so entry 6 uses D, like entry 4.
            Dim n As Integer = If(i = 6, 4, If(i = 10, 7, i))
            s.Append("20240105~1000" & i.ToString("00") & vbTab & "JB" & vbTab & "0" & vbTab & "en-US" & vbTab & "Source sentence " & ChrW(64 + n) & vbTab & "fr-FR" & vbTab & "Phrase cible " & ChrW(64 + n) & ", assez longue" & StrDup(5, vbTab) & vbCrLf)
        Next
        File.WriteAllText(tm, s.ToString, New System.Text.UTF8Encoding(True))
        ' The bytes before opening. Nothing in this test may change the file.
        Dim before() As Byte = File.ReadAllBytes(tm)
        Start()
        Try
            UiThread.Run(Sub()
                             ' The file's line count, as its properties show it (and the header gets it).
                             Dim totalLines As Func(Of String) = Function()
                                                                     ' A click shows the properties panel. The Total
                                                                     ' lines entry is read through JobsTests.Panel, and a
                                                                     ' second click hides the panel again.
                                                                     Raise(Main.iconFileProperties, "OnClick", EventArgs.Empty)
                                                                     Dim t As String = JobsTests.Panel("Total lines")
                                                                     Raise(Main.iconFileProperties, "OnClick", EventArgs.Empty)
                                                                     Return t
                                                                 End Function
                             OpenFile(tm)
                             ' The count before any filter, for comparing after each return to the
                             ' whole TM.
                             Dim ownCount As String = totalLines()
                             ' With every switch off, both pairs are redundant, giving 4 rows.
                             redSourceTarget = False : redCase = False : redNumbers = False : redYoungest = False
                             typeOfFilter(fnNb) = 3
                             Key(Keys.Control Or Keys.L)
                             Assert.Equal(4, Main.MainGrid.Rows.Count)
                             ' F8 and the "Show unfiltered" button go back to the whole TM from its first entry, and back again.
                             For k As Integer = 1 To 3
                                 ' The second round uses Button1 instead of F8, so both ways back
                                 ' are tested.
                                 If k = 2 Then Raise(Main.Button1, "OnClick", EventArgs.Empty) Else Key(Keys.F8)
                                 Assert.Equal(0, FilterIsApplied(fnNb))
                                 Assert.Equal(ownCount, totalLines())
                                 ' All twelve entries in order, identified by the first 15
                                 ' characters of each Tag, the stamp.
                                 Assert.Equal(Enumerable.Range(1, 12).Select(Function(i) "20240105~1000" & i.ToString("00")), Enumerable.Range(0, Main.MainGrid.Rows.Count).Select(Function(r) Main.MainGrid.Rows(r).Tag.ToString.Substring(0, 15)))
                                 Key(Keys.F8)
                                 Assert.Equal(4, Main.MainGrid.Rows.Count)
                             Next
                             Key(Keys.F8)
                             CloseTab()
                         End Sub)
        Finally
            UiThread.CloseProgram()
        End Try
        ' Byte for byte the same file after the program has closed.
        Assert.Equal(before, File.ReadAllBytes(tm))
    End Sub

    <Fact>
    Public Sub ShortFilesAndA1999TMAreKeptWhenOpenedAndClosed()
        ' One short line in UTF-16 and in UTF-8, each after its BOM: too short to show, they are left as they are.
        Dim short16 As String = Path.Combine(NewDir(), "hi.txt"), short8 As String = Path.Combine(NewDir(), "ab.txt")
        ' UTF-16 little-endian: a 2-byte BOM plus 4 characters of 2 bytes each, 10 bytes in all.
        File.WriteAllText(short16, "Hi" & vbCrLf, System.Text.Encoding.Unicode)
        ' UTF-8: a 3-byte BOM plus 4 bytes, 7 in all.
        File.WriteAllText(short8, "ab" & vbCrLf, New System.Text.UTF8Encoding(True))
        ' Two terms in 17 bytes without a BOM.
        Dim odd As String = Path.Combine(NewDir(), "odd.txt")
        ' "abc", tab, "de" and CRLF is 8 bytes. "fgh", tab, "ijk" and CRLF is 9 bytes.
        File.WriteAllText(odd, "abc" & vbTab & "de" & vbCrLf & "fgh" & vbTab & "ijk" & vbCrLf, New System.Text.UTF8Encoding(False))
        ' A TM whose first entries are from 1999, the later ones from 2024: its header is rewritten when the user leaves its tab.
        Dim tm As String = MakeTM("old.txt", 6, 0, New System.Text.UTF8Encoding(True))
        ' Only entries 1 and 2 get an older year in their stamps.
        File.WriteAllText(tm, File.ReadAllText(tm).Replace("20240105~100001", "19990105~100001").Replace("20240105~100002", "19990105~100002"), New System.Text.UTF8Encoding(True))
        Dim tmLines() As String = File.ReadAllLines(tm)
        Dim files() As String = {short16, short8, odd, tm}
        Dim before = files.Select(Function(f) File.ReadAllBytes(f)).ToList
        ' seen is the count of dialog texts so far, so only this test's messages are checked.
        Dim shown As New List(Of String), seen As Integer = UiThread.DialogTexts.Count
        Start()
        Try
            UiThread.Run(Sub()
                             For Each f As String In files
                                 OpenFile(f)
                                 ' Row 0, column 0 of each file that shows rows. The two short
                                 ' files add nothing, as shown expects two values.
                                 If Main.MainGrid.Rows.Count > 0 Then shown.Add(CStr(Main.MainGrid.Rows(0).Cells(0).Value).Trim)
                                 ' The short files are closed at once, so the 17-byte file and the
                                 ' TM stay open in two tabs.
                                 If f = short16 Or f = short8 Then CloseTab()
                             Next
                             ' The TM is in the second tab, next to the 17 bytes: the first tab is clicked.
                             Raise(Main.tabLabel0, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
                             ' The first tab, the 17-byte file, is closed, leaving the TM, which
                             ' is closed next.
                             CloseTab()
                             CloseTab()
                         End Sub)
        Finally
            UiThread.CloseProgram()
        End Try
        ' Only messages from this test are searched, and none may report the open error.
        Assert.DoesNotContain(UiThread.DialogTexts.Skip(seen), Function(t) t.Contains("An error occurred in openBinaryFile"))
        Assert.Equal({"abc", "19990105~100001"}, shown)
        For i As Integer = 0 To 2
            ' The two short files and the 17-byte file are untouched.
            Assert.Equal(before(i), File.ReadAllBytes(files(i)))
        Next
        ' Every line after the header is unchanged. The header itself may be rewritten.
        Assert.Equal(tmLines.Skip(1), File.ReadAllLines(tm).Skip(1))
    End Sub
End Class
