''' <summary>
''' Hosts one of several dialogs in a single form, chosen by the shared busFormDialogName:
''' "TmCompanion" lists translation memory units, "reSegment" shows the current paragraph as
''' editable HTML with OK and Cancel buttons, and "HTTP_Error" shows the result of an MT connection
''' test. tmFormRefresh builds the page for the active mode and writes it into WebBrowserTM. In
''' TmCompanion mode, the window's place and size persist in companionsPos. The shared blockEvents
''' flag is raised around setup so handlers and recordPos skip work done by the code itself.
''' </summary>
Public Class tmCompanion
    ''' <summary>
    ''' Fills the client area with the browser. In reSegment mode a 60-pixel strip is left below it,
    ''' where tmFormRefresh places the buttons and label at .Height + 10.
    ''' </summary>
    Sub resizeBrowser()
        WebBrowserTM.Width = Me.ClientSize.Width
        If (busFormDialogName = "reSegment") Then
            WebBrowserTM.Height = Me.ClientSize.Height - 60
        Else
            WebBrowserTM.Height = Me.ClientSize.Height
        End If
        If (busFormDialogName = "TmCompanion") Then recordPos()
    End Sub
    Private Sub tmCompanion_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        If blockEvents Or applicationIsClosing Then Exit Sub
        blockEvents = True
        resizeBrowser()
        If (busFormDialogName = "TmCompanion") Then
            Me.Text = "Translation Memory"
            ' A zero width and height means nothing is saved, so the form defaults to the top-left
            ' corner, the main form's width and a height of 600.
            If companionsPos(2) = 0 And companionsPos(3) = 0 Then
                companionsPos(0) = 0 : companionsPos(1) = 0
                companionsPos(2) = Solnorix.Width : companionsPos(3) = 600
            End If
            ' Clamps the saved values: left and top to 0..2000, width to 500..2000 and height to
            ' 200..2000. For example, a saved width of 300 becomes 500 and a left of -50 becomes
            ' 0.
            If companionsPos(0) < 1 Then companionsPos(0) = 0
            If (companionsPos(0) > 2000) Then companionsPos(0) = 2000
            If companionsPos(1) < 1 Then companionsPos(1) = 0
            If (companionsPos(1) > 2000) Then companionsPos(1) = 2000
            If companionsPos(2) < 500 Then companionsPos(2) = 500
            If (companionsPos(2) > 2000) Then companionsPos(2) = 2000
            If companionsPos(3) < 200 Then companionsPos(3) = 200
            If (companionsPos(3) > 2000) Then companionsPos(3) = 2000
            Me.Left = companionsPos(0) : Me.Top = companionsPos(1) : Me.Width = companionsPos(2) : Me.Height = companionsPos(3)
            recordPos()
        End If
        tmFormRefresh() : blockEvents = False
    End Sub
    Public Sub recordPos()
        ' Slots 0 to 3 hold Left, Top, Width and Height. Nothing is stored while blockEvents is
        ' set, so moves made by setup code are not saved.
        If blockEvents Then Exit Sub
        companionsPos(0) = Me.Left : companionsPos(1) = Me.Top : companionsPos(2) = Me.Width : companionsPos(3) = Me.Height
    End Sub
    Public Sub tmFormRefresh()
        Dim ct, ctg As Integer : Dim tmp2, tmp3 As String : Dim tmp_old, tmp1 As String
        tmp1 = "" : tmp2 = "" : tmp3 = "" : tmp_old = ""
        blockEvents = True
        ' tmp2 is the page prefix that each mode's body is appended to, and tmp1 builds the
        ' finished page.
        tmp2 = htmlHeader + bodyHTML
        ' Other modes start near the screen corner; reSegment then moves itself relative to the
        ' main form.
        If busFormDialogName <> "TmCompanion" Then Me.Left = 10 : Me.Top = 10
        With WebBrowserTM
            .Height = Me.ClientSize.Height - 4
            .Width = Me.ClientSize.Width : .Left = 0 : .Top = 0

            If busFormDialogName = "HTTP_Error" Then
                ' Each "~" in thisEntry becomes a line break. The title shows the value of
                ' "[id=...]" from the current MT channel's definition.
                thisEntry = Replace(thisEntry, "~", "<br>") : tmp1 = findIniParam(mtProperties(mtChannel).mtDef, "[id=", "]")
                Me.Text = "Testing a connection with MT: " & tmp1
                tmp1 = tmp2 + thisEntry + "</div></body></html>"
                Me.Height = 600
                .Height = Me.ClientSize.Height
            End If

            If busFormDialogName = "reSegment" Then
                Me.Text = "Change segmentation in this paragraph (add or remove line breaks)"
                Me.Left = Solnorix.Left + 50 : Me.Top = Solnorix.Top + 100 : Me.Width = 750 : Me.Height = 550
                ' The OK button sits at ClientSize.Width - 190 and Cancel at ClientSize.Width -
                ' 100. The label runs from x = 10 to just left of OK.
                .ScrollBarsEnabled = True : .Height = Me.ClientSize.Height - 60 : .Width = Me.ClientSize.Width
                setCtrl(Button1, .Height + 10, Me.ClientSize.Width - 190, 80, 32, "OK", "", -1)
                setCtrl(Button2, .Height + 10, Me.ClientSize.Width - 100, 90, 32, "Cancel", "", -1)
                setCtrl(Label1, .Height + 10, 10, Button1.Left - 12, 50, "Add or remove line breaks, using the Delete, or Enter key.", "", -1)
                tmp1 = docSourceRawNoTags
                ListReplace(tmp1, ",{pAr}:</p><p>,^013^010:,^013:,^010:,:", CompareMethod.Binary)
            End If

            If busFormDialogName = "TmCompanion" Then
                For ctg = 0 To UBound(tmTUs)
                    ' A unit is shown only if a Chr(3) is found past position 5, searching from
                    ' character 4. The tab-separated fields after it are split, and 12 extra tabs
                    ' keep zg(4) and zg(6) in range even when fields are missing.
                    ct = InStr(4, tmTUs(ctg), Chr(3))
                    If ct > 5 Then
                        zg = Split(Mid(tmTUs(ctg), ct + 1) + StrDup(12, vbTab), vbTab)
                        tmp1 = tmp1 + "<tr STYLE=" & Chr(34) & " color:" & String.Format("#{0:X2}{1:X2}{2:X2}", concordanceGrayColor.R, concordanceGrayColor.G, concordanceGrayColor.B) & ";" & Chr(34) & "><td width=100%>"
                        tmp1 = tmp1 + "TM " & escapeXML_HTML(getTUparams(tmTUs(ctg), False))
                        tmp1 = tmp1 + "</td><tr STYLE=" & Chr(34) & "background-color:" & htmlColor(editorSourceColorBack) & ";" & Chr(34) & "><td>" + escapeXML_HTML(zg(4)) + "</td></tr>"
                        tmp1 = tmp1 + "<tr STYLE=" & Chr(34) & "background-color:" & String.Format("#{0:X2}{1:X2}{2:X2}", editorTarget100ColorBack.R, editorTarget100ColorBack.G, editorTarget100ColorBack.B) & ";" & Chr(34) & "><td>" + escapeXML_HTML(zg(6)) + "</td></tr><tr><td>&nbsp;</td></tr>"
                    Else
                        ' Unmarked entries at indexes 0 to 2 are skipped. The first unmarked entry
                        ' after that ends the loop.
                        If (ctg > 2) Then Exit For
                    End If
                Next
                ' ctg now holds the length of the rows built; zero means no unit was rendered.
                ctg = Len(tmp1)
                tmp1 = tmp2 + "<table STYLE=" & Chr(34) & "width:100%; padding:2px;" & Chr(34) & ">" + tmp1
                If ctg < 1 Then
                    With Solnorix
                        Dim sessionVisible As Boolean = .webTestBox.Visible
                        tmp1 = tmp1 + "<tr STYLE=" & Chr(34) & " color:" & String.Format("#{0:X2}{1:X2}{2:X2}", concordanceGrayColor.R, concordanceGrayColor.G, concordanceGrayColor.B) & ";" & Chr(34) & "><td width=100%>"
                        ' The placeholder text depends on whether the main form's source browser
                        ' is visible.
                        sessionVisible = .WebBrowserSource.Visible
                        If Not sessionVisible Then
                            tmp1 = tmp1 & "Start a translation session to see matching TM units displayed here, if applicable."
                        Else
                            tmp1 = tmp1 & "No Translation Memory unit matches your segment."
                        End If
                    End With
                    tmp1 = tmp1 & "</td></tr>"
                End If
                tmp1 = tmp1 & "</table></div></body></html>"
            End If
            ' Runs for every mode, so tags are converted before any page is written.
            tmp1 = convertWFCtagsToXLIFF(tmp1)
            If busFormDialogName = "reSegment" Then
                ' Plain text without "<html>" is wrapped in an editable div "seg". Any
                ' contenteditable "false" becomes "true" so the whole paragraph can be edited.
                If InStr(tmp1, "<html>") = 0 Then tmp1 = tmp2 & "<div id=" & Chr(34) & "seg" & Chr(34) & " contenteditable=" & Chr(34) & "true" & Chr(34) & " style=" & Chr(34) & " color:" & htmlColor(editorTextForeColor) & "; overflow:hidden;" & Chr(34) & ">" & tmp1 & "</div></body></html>"
                tmp1 = Replace(tmp1, "contenteditable=" & Chr(34) & "false", "contenteditable=" & Chr(34) & "true")
            End If
            'Send the text to the display browser, used in many places, not just Translation Memory. 
            writeIntoWebSource(tmp1, WebBrowserTM)
        End With
        blockEvents = False
    End Sub
    Private Sub tmCompanion_HandleDestroyed(sender As Object, e As EventArgs) Handles MyBase.HandleDestroyed
        ' Saves the place on close in TmCompanion mode, unless blockEvents is set.
        If busFormDialogName = "TmCompanion" Then recordPos()
    End Sub
    Private Sub mtCompanion_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Copies the icon from gloCompanion, and resetControls prepares the form's controls.
        Me.Icon = Drawing.Icon.FromHandle(gloCompanion.Icon.Handle)
        resetControls(Me)
        ' Under Mono, Shown runs inside Show() while the caller still holds blockEvents, and exits:
        ' the saved place is applied here.
        If busFormDialogName = "TmCompanion" And companionsPos(2) > 0 Then Me.Left = Math.Min(Math.Max(companionsPos(0), 0), 2000) : Me.Top = Math.Min(Math.Max(companionsPos(1), 0), 2000)
    End Sub
    Private Sub tmCompanion_ResizeEnd(sender As Object, e As EventArgs) Handles MyBase.ResizeEnd
        resizeBrowser()
    End Sub

    ''' <summary>
    ''' Resize fires throughout a drag, so only a change of window state (maximize, restore) is
    ''' handled here; drag sizing is left to ResizeEnd.
    ''' </summary>
    Private lastWindowState As FormWindowState = FormWindowState.Normal

    Private Sub tmCompanion_Resize(sender As Object, e As EventArgs) Handles MyBase.Resize
        If Me.WindowState = lastWindowState Then Exit Sub
        lastWindowState = Me.WindowState
        ' A minimized form has no usable client area to size the browser to.
        If Me.WindowState <> FormWindowState.Minimized Then resizeBrowser()
    End Sub
    Private Sub tmCompanion_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        If blockEvents Then Exit Sub
        ' Clears the shared flag that keeps the TM companion shown, except when closing happens
        ' while blockEvents is set.
        catShowTMcompanion = False
    End Sub
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        blockEvents = True
        ' In reSegment mode, the edited browser HTML replaces docSourceRawNoTags. blockEvents is
        ' cleared before Close so the Closing handler runs.
        If busFormDialogName = "reSegment" Then docSourceRawNoTags = getBrowserHTML(WebBrowserTM, True)
        blockEvents = False : Me.Close()
    End Sub
    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        ' Cancel stores the marker "canCelled" in docSourceRawNoTags in place of the edited text.
        docSourceRawNoTags = "canCelled" : Me.Close()
    End Sub
End Class
