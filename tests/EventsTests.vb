Imports System.Reflection

' The form's events as the user raises them: each test goes through a control's own event (its
' protected On... method), so the Handles wiring is what gets tested.
Public Class EventsTests

    ' Raises an event on a control as Windows Forms does for the user's action.
    ' A WFC tab-text TM (the "%" header line, then the entries), in the test's own folder.
    Friend Shared Function MakeTM(ByVal name As String, ByVal entries As Integer) As String
        ' Each call makes a new folder named by a fresh GUID, so no two tests share or overwrite a
        ' TM file; name only sets the file's name inside that folder.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "pt-events-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        ' The header's fields each carry a "%" mark, and the languages sit in the fourth and sixth
        ' fields, where each entry below keeps them too; every line ends in CRLF.
        Dim s As New System.Text.StringBuilder("%20240105~100000" & vbTab & "%JB" & vbTab & "%S=0000000000" & vbTab & "%en-US" & vbTab & "%L=0000000000" & vbTab & "%fr-FR" & vbTab & "%M=0000000000" & vbTab & "Solnorix Classic TM" & StrDup(8, vbTab) & vbCrLf)
        For i As Integer = 1 To entries
            ' Entry i has "Source sentence i" as source and "Phrase cible i" as target, which the
            ' tests look for in a grid row's Tag; the first field ends in i Mod 10, so entries 2
            ' and 12 share it and only their text tells them apart.
            s.Append("20240105~10000" & (i Mod 10) & vbTab & "JB" & vbTab & "0" & vbTab & "en-US" & vbTab & "Source sentence " & i & vbTab & "fr-FR" & vbTab & "Phrase cible " & i & StrDup(5, vbTab) & vbCrLf)
        Next
        Dim f As String = Path.Combine(dir, name)
        ' WriteAllText without an encoding writes UTF-8 with no byte order mark, unlike the TM
        ' that JobsTests.MakeTM writes.
        File.WriteAllText(f, s.ToString)
        ' The full path comes back so that tests can compare it with fileName(fnNb, 0) to check
        ' which file a tab holds.
        Return f
    End Function

    ' A new start with no tab open: the quit flags of an earlier close are cleared, as in a new process.
    Private Shared Sub StartWithoutTabs()
        UiThread.StartProgram()
        ' Tabs reopened from the settings of an earlier run are closed, so the test's own file
        ' lands in the first tab and nbrTabs starts from zero.
        UiThread.Run(Sub() CloseTabs())
    End Sub

    Private Shared Sub CloseTabs()
        ' At most five passes, so a tab that will not close cannot hang the test; a pass ends the
        ' loop once no tab is left or the first slot holds no file name.
        For i As Integer = 1 To 5
            If nbrTabs < 1 Or fileName(0, 0).Length < 1 Then Exit For
            ' A left-button release on tabX0 closes the current tab, the same release later tests
            ' check by expecting fileName(0, 0) to become "".
            Raise(Main.tabX0, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
        Next
    End Sub

    Friend Shared Sub TypeInAddressBar(ByVal thePath As String)
        Main.addressBox.Text = thePath
        ' Enter in the address bar is what opens the typed path; setting Text alone opens nothing.
        Raise(Main.addressBox, "OnKeyDown", New KeyEventArgs(Keys.Enter))
    End Sub

    <Fact>
    Public Sub DroppedFileOpensAndDownKeyMovesTheSelection()
        ' Six entries, so the grid has rows below the first selection for the Down key to move
        ' into.
        Dim tm As String = MakeTM("dropped.txt", 6)
        StartWithoutTabs()
        Try
            UiThread.Run(Sub()
                             Dim drop As New DataObject(DataFormats.FileDrop, New String() {tm})
                             ' The drop carries one path in FileDrop format with Copy as both
                             ' allowed and chosen effect, as a file dragged onto the window would.
                             Raise(Main, "OnDragDrop", New DragEventArgs(drop, 0, 10, 10, DragDropEffects.Copy, DragDropEffects.Copy))
                             Assert.Equal(tm, fileName(fnNb, 0))
                             Assert.True(Main.MainGrid.Rows.Count >= 6)
                             ' fnPtr(fnNb, 0) is the selected row of the current tab; Down must
                             ' move both it and the grid's current cell by exactly one row.
                             Dim before As Integer = fnPtr(fnNb, 0)
                             Raise(Main.MainGrid, "OnKeyDown", New KeyEventArgs(Keys.Down))
                             Assert.Equal(before + 1, fnPtr(fnNb, 0))
                             Assert.Equal(before + 1, Main.MainGrid.CurrentCell.RowIndex)
                             ' The tab is closed while still on the UI thread, before the Finally
                             ' block closes the program.
                             CloseTabs()
                         End Sub)
        Finally
            ' CloseProgram runs even when an assertion fails, so the next test can start the
            ' program again.
            UiThread.CloseProgram()
        End Try
    End Sub

    <Fact>
    Public Sub AddressBarEnterOpensThePathTyped()
        Dim tm As String = MakeTM("typed.txt", 3)
        StartWithoutTabs()
        Try
            UiThread.Run(Sub()
                             TypeInAddressBar(tm)
                             Assert.Equal(tm, fileName(fnNb, 0))
                             Assert.Equal(1, nbrTabs)
                             ' A row's Tag holds its entry's text, and row 0 is the first entry
                             ' rather than the "%" header.
                             Assert.Contains("Source sentence 1", Main.MainGrid.Rows(0).Tag.ToString)
                             ' Enter on what the bar then shows re-opens the same file in the same tab.
                             TypeInAddressBar(Main.addressBox.Text)
                             Assert.Equal(tm, fileName(fnNb, 0))
                             ' The re-entered path must reuse the open tab, so the count stays at
                             ' one.
                             Assert.Equal(1, nbrTabs)
                             CloseTabs()
                         End Sub)
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    <Fact>
    Public Sub TabsSwitchAndCloseAndTheNextStartReopensThem()
        Dim tm1 As String = MakeTM("first.txt", 3), tm2 As String = MakeTM("second.txt", 3)
        StartWithoutTabs()
        ' No Try here: the program must close normally below, because closing is what writes the
        ' settings file read next.
        UiThread.Run(Sub()
                         TypeInAddressBar(tm1)
                         TypeInAddressBar(tm2)
                         Assert.Equal(2, nbrTabs)
                         ' fnNb is the zero-based index of the current tab; the second path opened
                         ' in its own tab, which became current.
                         Assert.Equal(1, fnNb)
                         ' A release near the left of tabLabel0 switches to the first tab without
                         ' closing it.
                         Raise(Main.tabLabel0, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
                         Assert.Equal(0, fnNb)
                     End Sub)
        ' Closing the window saves the settings, and the next start reopens both tabs.
        UiThread.CloseProgram()
        Dim ini As String = File.ReadAllText(Path.Combine(UiThread.SettingsDir, "PlusTools.ini"))
        ' The settings number the files from 1 while fileName numbers tab slots from 0.
        Assert.Contains("File#1PathName=" & tm1, ini)
        Assert.Contains("File#2PathName=" & tm2, ini)
        ' This start skips StartWithoutTabs, so the two tabs from the saved settings are what it
        ' must show.
        UiThread.StartProgram()
        Try
            UiThread.Run(Sub()
                             Assert.Equal(2, nbrTabs)
                             Assert.Equal(tm1, fileName(0, 0))
                             Assert.Equal(tm2, fileName(1, 0))
                             ' A release on the right end of the other tab's label closes that tab, and hides its label.
                             Raise(Main.tabLabel1, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, Main.tabLabel1.Width - 2, 1, 0))
                             Assert.Equal(1, nbrTabs)
                             Assert.Equal(tm1, fileName(0, 0))
                             Assert.False(Main.tabLabel1.Visible)
                             Raise(Main.tabX0, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
                             Assert.Equal("", fileName(0, 0))
                         End Sub)
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    <Fact>
    Public Sub KeysGoBackToTheGridAfterAMessageAndALetterOpensNoCellEditor()
        Dim tm As String = MakeTM("focus.txt", 3)
        StartWithoutTabs()
        Try
            UiThread.Run(Sub()
                             TypeInAddressBar(tm)
                             Main.MainGrid.Focus()
                             ' F5 ends in its message, which the user closes.
                             Raise(Main.MainGrid, "OnKeyDown", New KeyEventArgs(Keys.F5))
                         End Sub)
            ' Pending window messages are processed between the two UI calls, so the focus check
            ' runs after F5's message has gone.
            UiThread.Pump()
            UiThread.Run(Sub()
                             Assert.True(Main.MainGrid.Focused)
                             ' A letter as the window system hands it to the grid: the program edits in its own box.
                             Dim letter As Message = Message.Create(Main.MainGrid.Handle, &H100, New IntPtr(Keys.M), IntPtr.Zero)
                             ' ProcessKeyEventArgs is protected in DataGridView, so reflection is
                             ' the way to hand it the message; this is the path on which a typed
                             ' letter would start the grid's own cell editor.
                             GetType(DataGridView).GetMethod("ProcessKeyEventArgs", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Main.MainGrid, New Object() {letter})
                             Assert.False(Main.MainGrid.IsCurrentCellInEditMode)
                             CloseTabs()
                         End Sub)
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    <Fact>
    Public Sub CellEditorEnterStoresTheEditAndEscapeDropsIt()
        Dim tm As String = MakeTM("edited.txt", 3)
        StartWithoutTabs()
        Try
            UiThread.Run(Sub()
                             TypeInAddressBar(tm)
                             ' fnPtr(fnNb, 1) is the current column, read before editing so the
                             ' stored value can be checked in that cell.
                             Dim col As Integer = fnPtr(fnNb, 1)
                             ' Enter on the grid opens gridEditBox, the program's editor, instead
                             ' of a grid cell editor.
                             Raise(Main.MainGrid, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                             Assert.True(Main.gridEditBox.Visible)
                             Main.gridEditBox.Text = "Dropped edit"
                             ' Escape hides the box and must leave the row's Tag without the typed
                             ' text.
                             Raise(Main.gridEditBox, "OnKeyDown", New KeyEventArgs(Keys.Escape))
                             Assert.False(Main.gridEditBox.Visible)
                             Assert.DoesNotContain("Dropped edit", Main.MainGrid.Rows(0).Tag.ToString)

                             Raise(Main.MainGrid, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                             Main.gridEditBox.Text = "Edited entry"
                             ' Enter in the box hides it and stores the text in the current cell.
                             Raise(Main.gridEditBox, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                             Assert.False(Main.gridEditBox.Visible)
                             Assert.Equal("Edited entry", Main.MainGrid.Rows(0).Cells(col).Value.ToString)
                             CloseTabs()
                         End Sub)
            ' By the time its tab has closed, the stored edit has reached the file on disk.
            Assert.Contains("Edited entry", File.ReadAllText(tm))
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    <Fact>
    Public Sub KeysGoBackToTheGridWhenThePropertiesPanelIsHidden()
        Dim tm As String = MakeTM("panel.txt", 3)
        StartWithoutTabs()
        Try
            UiThread.Run(Sub()
                             TypeInAddressBar(tm)
                             Main.MainGrid.Focus()
                             ' The file-properties icon shows the panel, and a second click hides it.
                             Raise(Main.iconFileProperties, "OnClick", EventArgs.Empty)
                             ' The second click hides the panel again; focus has to return to the
                             ' grid, checked after the pump below.
                             Raise(Main.iconFileProperties, "OnClick", EventArgs.Empty)
                         End Sub)
            UiThread.Pump()
            UiThread.Run(Sub()
                             Assert.True(Main.MainGrid.Focused)
                             CloseTabs()
                         End Sub)
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub
End Class
