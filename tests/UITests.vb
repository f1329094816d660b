''' <summary>
''' Drives the program's main form through UiThread, which runs each test body on the one UI thread
''' and clicks queued button answers into modal dialogs. Answers and dialog-working timers are set
''' up before the call that opens a dialog, because that call does not return until the dialog is
''' closed. Program-wide globals and the settings ini are shared across tests, so the tests after
''' the first start the program, act, raise MouseUp on tabX0 and close the program again, and the
''' settings test clears the globals and puts back the ini it found. The checks cover message box
''' results, settings kept through a restart, the About page, and the grid's current row staying
''' equal to fnPtr(fnNb, 0).
''' </summary>
Public Class UITests
    <Fact>
    Public Sub WfMessageBoxAnswersWithTheButtonClicked()
        ' The three answers are dequeued in order, one per message box below, so their order must
        ' match the calls.
        UiThread.Answer("No", "Cancel", "OK")
        UiThread.Run(Sub()
                         ' The "~~" in the message is expected to be shown as a blank line, which
                         ' the assertion after Run checks in the recorded text.
                         Assert.Equal(MsgBoxResult.No, WfMessageBox("Save the changes?~~The file was edited.", MsgBoxStyle.YesNoCancel, "PlusTools"))
                         Assert.Equal(MsgBoxResult.Cancel, WfMessageBox("Proceed?", MsgBoxStyle.OkCancel, "PlusTools"))
                         Assert.Equal(MsgBoxResult.Ok, WfMessageBox("Done.", MsgBoxStyle.OkOnly, "PlusTools"))
                     End Sub)
        ' AnswerDialogs records each dialog as its title, then " | " and its visible labels, plus
        ' the private text field Mono keeps for a message box.
        Assert.Contains(UiThread.DialogTexts, Function(t) t.Contains("Save the changes?" & vbCrLf & vbCrLf & "The file was edited."))
    End Sub

    <Fact>
    Public Sub SettingsAreSavedToTheIniUsedAfterARestartAndCancelReloadsThem()
        ' The program reads its settings from SettingsDir, a fresh temporary folder made when the
        ' UI thread started.
        UiThread.StartProgram()
        Dim iniFile As String = Path.Combine(UiThread.SettingsDir, "PlusTools.ini")
        ' Kept so the end of the test can restore the ini exactly, or delete it if there was none.
        Dim keptIni As String = If(File.Exists(iniFile), File.ReadAllText(iniFile), Nothing)
        ' Values the user has set are shown by F4; Save writes them to the ini.
        UiThread.Answer("Save")
        UiThread.Run(Sub()
                         fileUserNameIni = "Tester7" : userSourceLang = "de-DE" : mtThreshold = 85
                         qaVerifyTags = True : redCase = True : currentTheme = 1
                         ' F4 opens the settings dialog, and the queued "Save" answer closes it
                         ' with the values set just above.
                         Main.DGV_KeyDown(Main.MainGrid, New KeyEventArgs(Keys.F4))
                     End Sub)
        Dim ini As String = File.ReadAllText(iniFile)
        Assert.Contains("UserName=Tester7", ini)
        Assert.Contains("CurrentTheme=1", ini)
        UiThread.CloseProgram()
        ' CloseProgram drops the default form instance, and these globals are cleared, so the
        ' assertions after the restart only pass if the values were reloaded from the ini.
        UiThread.Run(Sub()
                         fileUserNameIni = "" : userSourceLang = "" : mtThreshold = 0
                         qaVerifyTags = False : redCase = False : currentTheme = 0
                     End Sub)
        UiThread.StartProgram()
        UiThread.Run(Sub()
                         Assert.Equal("Tester7", fileUserNameIni)
                         Assert.Equal("de-DE", userSourceLang)
                         Assert.Equal(85, mtThreshold)
                         Assert.True(qaVerifyTags And redCase)
                         Assert.Equal(1, currentTheme)
                     End Sub)
        ' A change typed in the dialog and cancelled is not kept, and the file open in its tab stays.
        Dim tm As String = Path.Combine(UiThread.NewDir(), "tm.txt")
        ' One tab-separated line: column 4 of the grid is expected to show its fifth field,
        ' "Haus".
        File.WriteAllText(tm, "20240105~100001" & vbTab & "JB" & vbTab & "0" & vbTab & "de-DE" & vbTab & "Haus" & vbTab & "fr-FR" & vbTab & "maison" & vbTab & vbCrLf)
        UiThread.Run(Sub()
                         Main.addressBox.Text = tm
                         UiThread.Raise(Main.addressBox, "OnKeyDown", New KeyEventArgs(Keys.Enter))
                         ' The typist timer ticks every 50 ms, while the dialog answerer waits one
                         ' 150 ms tick after first seeing a form, so this edit and Cancel happen
                         ' before the answerer would click anything.
                         UiThread.InBusForm(Sub(f)
                                                UiThread.AllControls(f).OfType(Of TextBox).First(Function(b) b.Text = "Tester7").Text = "Someone else"
                                                CType(f.CancelButton, Button).PerformClick()
                                            End Sub)
                         ' This F4 shows the busForm that the timer above then works in.
                         Main.DGV_KeyDown(Main.MainGrid, New KeyEventArgs(Keys.F4))
                         Assert.Equal("Tester7", fileUserNameIni)
                         Assert.Equal(tm, fileName(fnNb, 0))
                         Assert.Equal("Haus", CStr(Main.MainGrid.Rows(0).Cells(4).Value).Trim)
                         Raise(Main.tabX0, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
                     End Sub)
        UiThread.CloseProgram()
        ' The next tests start from the settings this one found.
        UiThread.Run(Sub()
                         fileUserNameIni = "" : userSourceLang = "" : mtThreshold = 0
                         qaVerifyTags = False : redCase = False : currentTheme = 0
                     End Sub)
        ' Restores the earlier file written as UTF-16, or removes the ini this test created.
        If keptIni Is Nothing Then File.Delete(iniFile) Else File.WriteAllText(iniFile, keptIni, Text.Encoding.Unicode)
    End Sub

    <Fact>
    Public Sub F1ShowsTheAboutPageAndItsLicence()
        UiThread.StartProgram()
        ' The licence box opens from a button of the About page: a timer of this test answers it,
        ' as the dialog answerer is still inside that click.
        Dim licence As String = ""
        Dim okLicence As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler okLicence.Tick, Sub()
                                       ' The list is a snapshot, because clicking OK closes the
                                       ' form and changes OpenForms.
                                       For Each d As WfDialog In Application.OpenForms.OfType(Of WfDialog)().ToList()
                                           ' Read before the click, while the licence box is still
                                           ' open.
                                           licence = d.Label1.Text
                                           d.ButtonOK.PerformClick()
                                       Next
                                   End Sub
        ' "License" opens the licence box from the About page, and "Close" is then used on the
        ' About page itself.
        UiThread.Answer("License", "Close")
        UiThread.Run(Sub()
                         okLicence.Start()
                         Main.DGV_KeyDown(Main.MainGrid, New KeyEventArgs(Keys.F1))
                         okLicence.Dispose()
                     End Sub)
        ' StartsWith checks the dialog's title, since each recorded text begins with it.
        Assert.Contains(UiThread.DialogTexts, Function(t) t.StartsWith("About +Tools") And t.Contains("Version 0.8.5.8") And t.Contains("Copyright (c)"))
        Assert.Contains("Free for personal use", licence)
        UiThread.CloseProgram()
    End Sub

    <Fact>
    Public Sub HighlightedRowStaysTheLineActedOnAfterTheRawEntryDialogAndAPageDisplay()
        Dim tm As String = EventsTests.MakeTM("sel.txt", 4)
        UiThread.StartProgram()
        UiThread.Run(Sub()
                         EventsTests.TypeInAddressBar(tm)
                         ' Keys as the grid gets them: its own OnKeyDown (the program's handler, then Mono's grid) and OnKeyUp.
                         Dim key As Action(Of Keys) = Sub(k) JobsTests.Key(Main.MainGrid, k)
                         ' Two Downs from the first row reach index 2, the "row 3" of the comments
                         ' below.
                         key(Keys.Down) : key(Keys.Down)
                         ' Ctrl+Enter, then Escape and then OK (a page display) in the raw-entry dialog: row 3 stays.
                         For Each ok As Boolean In {False, True}
                             ' Queued before Ctrl+Enter opens the raw-entry dialog: Cancel on the
                             ' first pass, Accept on the second.
                             UiThread.InBusForm(Sub(f) CType(If(ok, f.AcceptButton, f.CancelButton), Button).PerformClick())
                             key(Keys.Control Or Keys.Enter)
                             ' The line pointer and the grid's current row must both still be
                             ' index 2.
                             Assert.Equal(2, fnPtr(fnNb, 0))
                             Assert.Equal(2, Main.MainGrid.CurrentCellAddress.Y)
                         Next
                         ' After the page display, Down moves the highlighted row and the line acted on together.
                         key(Keys.Down)
                         Assert.Equal(3, fnPtr(fnNb, 0))
                         Assert.Equal(3, Main.MainGrid.CurrentCellAddress.Y)
                         ' Two Ups from index 3 give index 1.
                         key(Keys.Up) : key(Keys.Up)
                         Assert.Equal(1, fnPtr(fnNb, 0))
                         Assert.Equal(1, Main.MainGrid.CurrentCellAddress.Y)
                         Raise(Main.tabX0, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
                     End Sub)
        UiThread.CloseProgram()
    End Sub

    <Fact>
    Public Sub HighlightedRowStaysTheLineActedOnAfterTheCountAndThePropertiesPanel()
        Dim tm As String = EventsTests.MakeTM("count.txt", 6)
        UiThread.StartProgram()
        UiThread.Run(Sub()
                         EventsTests.TypeInAddressBar(tm)
                         Dim key As Action(Of Keys) = Sub(k) JobsTests.Key(Main.MainGrid, k)
                         key(Keys.Down) : key(Keys.Down)
                         ' F5 (the count shows the page again), then the properties panel shown and hidden: row 3 stays, and Down moves it.
                         For Each panel As Boolean In {False, True}
                             ' On the second pass, two clicks show and then hide the properties
                             ' panel; on the first, F5 runs the count.
                             If panel Then Raise(Main.iconFileProperties, "OnClick", EventArgs.Empty) : Raise(Main.iconFileProperties, "OnClick", EventArgs.Empty) Else key(Keys.F5)
                             Assert.Equal(2, fnPtr(fnNb, 0))
                             Assert.Equal(2, Main.MainGrid.CurrentCellAddress.Y)
                             key(Keys.Down)
                             Assert.Equal(3, fnPtr(fnNb, 0))
                             Assert.Equal(3, Main.MainGrid.CurrentCellAddress.Y)
                             ' Up returns to index 2, so the next pass starts from the same row.
                             key(Keys.Up)
                         Next
                         Raise(Main.tabX0, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
                     End Sub)
        UiThread.CloseProgram()
    End Sub
End Class
