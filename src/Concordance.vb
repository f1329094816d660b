' Displays the entry held in ConcordanceState in a browser control that fills the form, and sizes
' the form to suit that entry. Showing the form triggers formRefresh, and resizing keeps the
' browser filling the client area. blockEvents is set during a resize, so a refresh that arrives
' mid-resize exits early.
Imports System.Windows.Forms

Public Class Concordance
    Private Sub Form1_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        ConcordanceState.blockEvents = True
        WebBrowserSource.Height = Me.ClientSize.Height
        WebBrowserSource.Width = Me.ClientSize.Width
        ConcordanceState.blockEvents = False
    End Sub

    Public Sub formRefresh()
        If ConcordanceState.blockEvents = True Then Exit Sub
        writeIntoWebSource(ConcordanceState.thisEntry, WebBrowserSource)
        With WebBrowserSource
            .IsWebBrowserContextMenuEnabled = False
            .WebBrowserShortcutsEnabled = False
            .Top = 0
            .Left = 0
            .Width = Me.ClientSize.Width
            .Height = Me.ClientSize.Height
            .BringToFront()

        End With

        ' Entries containing this marker get a fixed 550 by 750 Analysis window, and all others
        ' take the main grid's size.
        If InStr(ConcordanceState.thisEntry, ">50%-74%") > 0 Then
            Me.Text = "Analysis"
            Me.Width = 550
            Me.Height = 750
        Else
            Me.Text = "Concordance"
            Me.Height = Solnorix.MainGrid.Height
            Me.Width = Solnorix.MainGrid.Width
        End If
        ConcordanceState.blockEvents = False
    End Sub

    Private Sub Concordance_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        formRefresh()
        Me.BringToFront()
        Me.Activate()
    End Sub
End Class
