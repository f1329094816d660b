''' <summary>
''' Lets the user drag the form by pressing on its grid while the grid's first column is hidden,
''' and, when that column is shown, treats a click on a short numeric cell as a jump to that
''' segment. MouseDown records the cursor's offset from the form and the press point, MouseMove
''' moves the form and tracks the largest travel, and MouseUp stores the new position in qaWindowTop
''' and qaWindowLeft before handling right-clicks and cell jumps. isFormMouseDown ties the three
''' handlers together.
''' </summary>
Public Class QAform
    Private mouseOffset As Point
    Private originalMouseOffset As Point
    Private isFormMouseDown As Boolean
    Private mouseMoved As Integer

    Private Sub dgvGlo_MouseDown(sender As Object, e As MouseEventArgs) Handles dgvGlo.MouseDown


        ' While column 0 is visible, presses are kept for cell navigation and never start a drag.
        If dgvGlo.Columns(0).Visible Then Exit Sub


        ' The offset keeps the cursor's grip point fixed on the form: cursor X 500 with form X 420
        ' gives 80, so moving the cursor to 600 puts Left at 520.
        mouseOffset.X = Cursor.Position.X - Location.X
        mouseOffset.Y = Cursor.Position.Y - Location.Y
        originalMouseOffset = Cursor.Position
        isFormMouseDown = True


    End Sub

    Private Sub dgvGlo_MouseMove(sender As Object, e As MouseEventArgs) Handles dgvGlo.MouseMove

        If isFormMouseDown Then
            Left = Cursor.Position.X - mouseOffset.X
            Top = Cursor.Position.Y - mouseOffset.Y
            ' Horizontal and vertical travel are measured, as the largest distance from the press point.
            If Math.Abs(Cursor.Position.X - originalMouseOffset.X) > mouseMoved Then mouseMoved = Math.Abs(Cursor.Position.X - originalMouseOffset.X)
            If Math.Abs(Cursor.Position.Y - originalMouseOffset.Y) > mouseMoved Then mouseMoved = Math.Abs(Cursor.Position.Y - originalMouseOffset.Y)
        End If

    End Sub

    Private Sub dgvGlo_MouseUp(sender As Object, e As MouseEventArgs) Handles dgvGlo.MouseUp

        If isFormMouseDown Then
            ' The position is saved only after more than 5 pixels of travel, so a plain
            ' click keeps the stored position.
            If originalMouseOffset.X <> -9999 AndAlso mouseMoved > 5 Then
                ' Setting X to -9999 marks this drag as saved until the next MouseDown overwrites
                ' the press point.
                originalMouseOffset.X = -9999
                mouseMoved = 0
                qaWindowTop = Me.Top
                qaWindowLeft = Me.Left
            End If
            isFormMouseDown = False
        End If

        ' A right-click never navigates: it asks whether to switch off live QA, and a Yes clears
        ' catFullQAonlyReports and closes the form.
        If e.Button = MouseButtons.Right Then
            Dim ans = WfMessageBox("Turn off live QA notifications?~~You can restore this setting under Setup > QA.", MsgBoxStyle.YesNo, "PlusTools")
            If ans = vbYes Then
                catFullQAonlyReports = False
                Me.Close()
            End If
            Exit Sub
        End If

        If Not dgvGlo.Columns(0).Visible Or dgvGlo.CurrentCell Is Nothing Then Exit Sub

        Dim gotoStr = dgvGlo.Rows(dgvGlo.CurrentCell.RowIndex).Cells(dgvGlo.CurrentCell.ColumnIndex).Value.ToString

        gotoStr = Replace(gotoStr, vbCrLf, "")
        ' Only text of up to four characters starting with 1 to 9 is taken, so "482" passes while
        ' "0123" and "12345" are rejected.
        If InStr("123456789", Mid(gotoStr, 1, 1)) = 0 Or Len(gotoStr) > 4 Then Exit Sub

        Dim segId = safeIntVal(gotoStr)

        If segId > 0 Then
            Solnorix.gotoSegment(segId)
            Solnorix.BringToFront()
        End If

    End Sub

End Class
