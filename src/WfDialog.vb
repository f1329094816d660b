''' <summary>
''' Shows a message or input box whose behavior comes from shared settings. msgBoxButtons picks the
''' button captions, a msgBoxTitle starting with "INPUT" turns on the text box filled from
''' inputBoxDefault, and edIdx above zero adds a "Skip next time" checkbox tied to userEducation.
''' Load lays out the controls, and each button handler writes busformReturn and closes.
''' msgBoxButtons goes back to OkOnly after every load, so callers must set it before each show. The
''' title label also serves as a drag handle.
''' </summary>
Public Class WfDialog

    Private Sub OkYesDialog_Load(sender As Object, e As EventArgs) Handles Me.Load

        Dim YesNoCancel As String = ""
        Dim NoOnly As String = ""
        Dim YesOnly As String = ""

        ' A font size of 12, for example, gives a ratio of 1.2.
        uiRatio = uiFontSize / 10

        resetControls(Me)
        Label1.Left = reZoom(10)

        ' Starts at 0, so closing without a button leaves 0 rather than an earlier dialog's
        ' result.
        busformReturn = 0

        ' The three captions map to ButtonOK, ButtonNO and ButtonCancel in myMessageBox's argument
        ' order, and a style passes empty captions for buttons it does not use.
        If msgBoxButtons = MsgBoxStyle.OkOnly Then YesOnly = "&OK"
        If msgBoxButtons = MsgBoxStyle.OkCancel Then
            YesOnly = "&OK"
            YesNoCancel = "&Cancel"
        End If

        If msgBoxButtons = MsgBoxStyle.YesNoCancel Then
            YesOnly = "&Yes"
            NoOnly = "&No"
            YesNoCancel = "&Cancel"
        End If

        If msgBoxButtons = MsgBoxStyle.YesNo Then
            YesOnly = "&Yes"
            NoOnly = "&No"
        End If

        ' The prefix must be at position 1, and Mid from 6 drops its five letters, so "INPUTName"
        ' becomes "Name".
        If InStr(msgBoxTitle, "INPUT") = 1 Then
            msgBoxTitle = Mid(msgBoxTitle, 6)
            isInputBox = True

        Else
            isInputBox = False
        End If

        myMessageBox(Me, Label1, ButtonOK, ButtonNO, ButtonCancel, YesOnly, NoOnly, YesNoCancel, False)
        With LabelTitle
            .AutoSize = False
            .Width = ClientSize.Width + 4
            ' The title bar is 3.5 times the font size high, for example 35 at size 10.
            .Height = CInt(uiFontSize * 3.5)
            .Font = New Drawing.Font(uiFontName, uiFontSize, FontStyle.Bold)
            .Text = " " & msgBoxTitle
            .BackColor = idleTabBackColor
            .ForeColor = UItextColor
            .Visible = True
        End With

        Label1.Top = LabelTitle.Height + 6

        If isInputBox Then

            ' In input mode the text box sits near the bottom, with Cancel above it and OK above
            ' Cancel, both right-aligned.
            setCtrl(TextBox1, Me.ClientSize.Height - reZoom(29), reZoom(10), LabelTitle.Width - reZoom(20), reZoom(19), inputBoxDefault, "", -1)
            ButtonCancel.Top = TextBox1.Top - ButtonCancel.Height - reZoom(10)
            ButtonOK.Top = ButtonCancel.Top - ButtonCancel.Height - reZoom(10)
            ButtonCancel.Left = Me.ClientSize.Width - ButtonCancel.Width - reZoom(10)
            ButtonOK.Left = ButtonCancel.Left
        Else
            TextBox1.Visible = False
        End If

        If edIdx > 0 Then setCtrl(CheckBox1, ButtonOK.Top + reZoom(6), reZoom(10), reZoom(120), reZoom(19), "Skip next time", "", -1)

        ' The reset means a later caller that does not set a style gets an OK-only box.
        msgBoxButtons = MsgBoxStyle.OkOnly
        If ButtonOK.Visible Then Me.ActiveControl = Me.ButtonOK


    End Sub

    Private Sub ButtonOK_Click(sender As System.Object, e As System.EventArgs) Handles ButtonOK.Click
        ' userEducation changes only when OK is pressed with the skip checkbox shown.
        If edIdx > 0 And InStr(CheckBox1.Text, "Skip") > 0 And CheckBox1.Visible Then
            If CheckBox1.Checked Then
                userEducation(edIdx) = 1
            Else
                userEducation(edIdx) = 0
            End If
        End If


        ' One button serves as both Yes and OK, so a case-insensitive check of its caption decides
        ' which result is returned.
        If InStr(1, ButtonOK.Text, "yes", vbTextCompare) > 0 Then
            busformReturn = MsgBoxResult.Yes
        Else
            busformReturn = MsgBoxResult.Ok
        End If

        If isInputBox Then
            ' inputBoxDefault carries the typed text back to the caller.
            inputBoxDefault = TextBox1.Text
            isInputBox = False
        End If

        Me.Close()

    End Sub

    Private Sub ButtonNO_Click(sender As Object, e As EventArgs) Handles ButtonNO.Click
        busformReturn = MsgBoxResult.No
        isInputBox = False
        Me.Close()
    End Sub

    Private Sub ButtonCancel_Click(sender As System.Object, e As System.EventArgs) Handles ButtonCancel.Click
        busformReturn = MsgBoxResult.Cancel

        If isInputBox Then
            ' Cancel empties the shared text, so the caller sees an empty string instead of the
            ' default.
            inputBoxDefault = ""
            isInputBox = False
        End If
        Me.Close()

    End Sub

    Private isMouseDown As Boolean
    Private mouseOffset As Point
    Private originalMouseOffset As Point
    Private mouseMoved As Integer

    Private Sub LabelTitle_MouseUp(sender As Object, e As MouseEventArgs) Handles LabelTitle.MouseUp
        isMouseDown = False

        originalMouseOffset.X = -9999
        mouseMoved = 0

    End Sub

    Private Sub LabelTitle_MouseDown(sender As Object, e As MouseEventArgs) Handles LabelTitle.MouseDown

        If e.Button = MouseButtons.Left Then

            mouseOffset.X = Cursor.Position.X - Location.X
            mouseOffset.Y = Cursor.Position.Y - Location.Y
            isMouseDown = True
        End If

        ' Any press other than the left button clears the flag, so only left-button drags move the
        ' dialog.
        isMouseDown = (e.Button = MouseButtons.Left)


    End Sub

    Private Sub LabelTitle_MouseMove(sender As Object, e As MouseEventArgs) Handles LabelTitle.MouseMove
        If isMouseDown Then
            Left = Cursor.Position.X - mouseOffset.X
            Top = Cursor.Position.Y - mouseOffset.Y
            If Math.Abs(Cursor.Position.X - originalMouseOffset.X) > mouseMoved Then mouseMoved = Math.Abs(Cursor.Position.X - originalMouseOffset.X)
        End If
    End Sub

    Private Sub WfDialog_Closing(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Covers closing by any path other than the buttons, so input mode never carries over to
        ' the next dialog.
        isInputBox = False
    End Sub


End Class
