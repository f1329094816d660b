' Shows the terminology matches for the open segment as a two-column HTML table in a web browser
' control, and keeps the window's position and size in slots 4 to 7 of the shared companionsPos
' array. On Shown it restores and clamps the saved geometry, builds the table, then sizes the
' browser. While blockEvents is set, recordPos does nothing, so resize events raised during the
' restore cannot overwrite the saved values. ResizeEnd, window-state changes and handle
' destruction save the geometry again.
Imports System.ComponentModel

Public Class gloCompanion
    Public Sub resizeBrowser()
        WebBrowserGlo.Width = Me.ClientSize.Width
        WebBrowserGlo.Height = Me.ClientSize.Height
        recordPos()
    End Sub

    Private Sub gloCompanion_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If ConcordanceState.applicationIsClosing Then Exit Sub
        ConcordanceState.blockEvents = True
        ' When both size slots are zero, defaults are used: the left edge at 0, the top at the
        ' vertical middle of Solnorix, and a 400 by 600 size.
        If ConcordanceState.companionsPos(6) = 0 And ConcordanceState.companionsPos(7) = 0 Then
            ConcordanceState.companionsPos(4) = 0
            ConcordanceState.companionsPos(5) = CInt(Solnorix.Top + (Solnorix.Height / 2))
            ConcordanceState.companionsPos(6) = 400
            ConcordanceState.companionsPos(7) = 600
        End If
        If ConcordanceState.companionsPos(4) < 1 Then ConcordanceState.companionsPos(4) = 0
        If ConcordanceState.companionsPos(4) > 2000 Then ConcordanceState.companionsPos(4) = 2000
        If ConcordanceState.companionsPos(5) < 1 Then ConcordanceState.companionsPos(5) = 0
        If ConcordanceState.companionsPos(5) > 2000 Then ConcordanceState.companionsPos(5) = 2000
        ' The clamps keep the window usable. For example, a saved width of 50 becomes 120 and a
        ' height of 3000 becomes 2000.
        If ConcordanceState.companionsPos(6) < 120 Then ConcordanceState.companionsPos(6) = 120
        If ConcordanceState.companionsPos(6) > 900 Then ConcordanceState.companionsPos(6) = 900
        If ConcordanceState.companionsPos(7) < 200 Then ConcordanceState.companionsPos(7) = 200
        If ConcordanceState.companionsPos(7) > 2000 Then ConcordanceState.companionsPos(7) = 2000
        Me.Left = ConcordanceState.companionsPos(4)
        Me.Top = ConcordanceState.companionsPos(5)
        Me.Width = ConcordanceState.companionsPos(6)
        Me.Height = ConcordanceState.companionsPos(7)
        gloFormRefresh()
        recordPos()
        resizeBrowser()
        ConcordanceState.blockEvents = False
    End Sub
    Public Sub recordPos()
        If ConcordanceState.blockEvents Then Exit Sub
        ConcordanceState.companionsPos(4) = Me.Left
        ConcordanceState.companionsPos(5) = Me.Top
        ConcordanceState.companionsPos(6) = Me.Width
        ConcordanceState.companionsPos(7) = Me.Height
    End Sub

    Public Sub gloFormRefresh()
        Dim i, e As Integer
        Dim c As String = ""
        Dim gloItems As String = ""
        c = ConcordanceState.htmlHeader & ConcordanceState.bodyHTML & "<table width=100%>"
        For i = 0 To 99
            ' The search for the Chr(7) marker starts at character 4. The text after the marker
            ' holds the source and target terms separated by a tab. The scan stops at the first
            ' entry without a marker.
            e = InStr(4, ConcordanceState.foundEntries(i), Chr(7), CompareMethod.Binary)
            If e > 0 Then
                gloItems = Mid(ConcordanceState.foundEntries(i), e + 1)
                ' The two appended tabs make sure zg(1) exists. For "house" with no tab, zg is
                ' {"house", "", ""}, so the target cell is empty.
                ConcordanceState.zg = Split(gloItems & vbTab & vbTab, vbTab)
                If ConcordanceState.zg.Length > 1 Then
                    c = c & "<tr><td STYLE=""padding: 2px; background-color:" & ConcordanceState.htmlColor(ConcordanceState.editorSourceColorBack) & ";"">" & System.Net.WebUtility.HtmlEncode(ConcordanceState.zg(0)) & "</td>"
                    ' Each colour channel is formatted as two hex digits. For example, R=255,
                    ' G=128, B=0 gives "#FF8000".
                    c = c & "<td STYLE=""padding: 2px; background-color:" & String.Format("#{0:X2}{1:X2}{2:X2}", ConcordanceState.editorTarget100ColorBack.R, ConcordanceState.editorTarget100ColorBack.G, ConcordanceState.editorTarget100ColorBack.B) & ";"">" & System.Net.WebUtility.HtmlEncode(ConcordanceState.zg(1)) & "</td></tr>"
                End If
            Else
                Exit For
            End If
        Next i
        ' i stays 0 only when no entry was read, so only an empty scan shows the hint.
        If i = 0 Then
            gloItems = "No matching terminology to display, or no opened segment to look up."
            c = c & "<tr><td STYLE=""background-color:" & ConcordanceState.htmlColor(ConcordanceState.gridBackColor) & ";"">" & gloItems & "</td></tr>"
        End If
        c = c & "</table></div></body></html>"
        catTool.writeIntoWebSource(c, WebBrowserGlo)
        WebBrowserGlo.Width = Me.ClientSize.Width
    End Sub

    Private Sub gloCompanion_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
        ' Saving here lets the next Shown restore the last geometry.
        recordPos()
    End Sub

    Private Sub gloCompanion_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        resizeBrowser()
    End Sub

    Private lastWindowState As FormWindowState = FormWindowState.Normal

    Private Sub gloCompanion_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Drag resizes are handled by ResizeEnd, so this handler reacts only to changes of window
        ' state. It skips the minimized state so that geometry is not recorded and the browser is
        ' not sized.
        If Me.WindowState = lastWindowState Then Exit Sub
        lastWindowState = Me.WindowState
        If Me.WindowState <> FormWindowState.Minimized Then resizeBrowser()
    End Sub

    Private Sub gloCompanion_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        ' While blockEvents is set, the show flag is left unchanged.
        If ConcordanceState.blockEvents Then Exit Sub
        ConcordanceState.catShowGloCompanion = False
    End Sub
End Class
