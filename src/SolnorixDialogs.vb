Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    Public Sub openSettingsDialog()
        ' F4 or the menu. Cancel (2) drops the changes by reading the ini again; anything else
        ' saves them. The aligner, when asked for there, opens once the settings are saved.
        HideModeless()
        openAlignerAfterSettings = False : newFileAfterSettings = False
        ' The ini gets the open tabs first, so that reading it again on Cancel keeps them.
        saveConfig()
        showBusForm("settings")
        If busformReturn = 2 Then loadConfig() Else saveConfig()
        OpenAnyFile()
        If newFileAfterSettings Then createNewFile()
        If openAlignerAfterSettings Then
            openAlignerAfterSettings = False
            showFilterTest("align")
            If busformReturn = 1 Then runAligner()
        End If
    End Sub

    Public Sub positionObject(ByVal theControl As Control, ByVal boxWidth As Integer, ByVal boxHeight As Integer)
        ' Over the current cell, moved left or up as needed to stay inside the form.
        Dim x As Integer = MainGrid.Left, y As Integer = MainGrid.Top
        If fnPtr(fnNb, 0) < MainGrid.Rows.Count And fnPtr(fnNb, 1) < MainGrid.Columns.Count Then
            Dim r As Rectangle = MainGrid.GetCellDisplayRectangle(fnPtr(fnNb, 1), fnPtr(fnNb, 0), False)
            x += r.Left : y += r.Top
        End If
        theControl.Size = New Size(boxWidth, boxHeight)
        theControl.Location = New Point(Math.Max(0, Math.Min(x, ClientSize.Width - boxWidth)), Math.Max(0, Math.Min(y, ClientSize.Height - boxHeight)))
    End Sub

    Public Sub getTextLeftOfCaret()
        ' The target editor's text left of the caret, never Nothing.
        Dim s As String = myInvokeScript("textLeftOfCaret", WebBrowserTarget, False, "")
        If s Is Nothing OrElse s = " nothing " Then s = ""
        truncateStr(s, "(!§", vbBinaryCompare, 0)
        textLeftOfCaret = s
    End Sub

    Public Sub debuggingMessage(ByVal theText As String)
        ' Written to the debug log only, so the target editor keeps the focus.
        debugReport("debuggingMessage: " & theText)
    End Sub

    Public Sub showTMcompanion(ByVal dialogName As String)
        ' The companion shown modelessly is closed first; blockEvents keeps its setting on.
        If tmCompanion.Visible Then
            blockEvents = True
            tmCompanion.Close()
        End If
        busFormDialogName = dialogName
        blockEvents = False
        tmCompanion.ShowDialog(Me)
        tmCompanion.Dispose()
    End Sub
End Class
