' Turns the tab-separated QA results held in QAreturns into one of two displays: a single-line red
' label (the tape) laid over the editor browsers, or rows in the QAform grid. QAformRefresh
' chooses between them from autoMode and the setup flags, and calls QAtapeRefresh when the tape is
' chosen. For the grid, it splits each result into the shared arrays zh and zg, then calls
' QAformUpdateRow once per grid row; that method reads both arrays. QAformClearDGV blanks rows
' instead of removing them, so later refreshes overwrite the same rows in place. qaLastRedCell
' carries red tag marks from one refresh to the next.
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing

Partial Public Module catTool


#Region "     =====   QA tape    ================="

    Public Sub QAtapeRefresh()   '                                                       ==========================

        ' Row index of the previous red tag mark; reused across refreshes to detect marks that
        ' need resetting.
        Dim redCell As Integer
        ' Reused three times: first as the label's vertical offset, then as the loop index, then
        ' as the length limit and a search position.
        Dim o As Integer = 0
        Dim shift As Integer = 0
        Dim n As String = ""
        Dim qaContent As Label = Solnorix.LabelQAtape

        With qaContent

            ' Layout is only computed while the label is hidden, so size and position are set on
            ' the first display and kept on later refreshes.
            If Not .Visible Then
                .Height = reZoom(21)
                ' shift narrows the label so it does not overlap the segment toolbar.
                If catInSegmentToolbar Then shift = catInSegmentToolbarWidth - Solnorix.tButton1.Left
                If Not catInSegmentToolbar And fnPtr(fnNb, 10) <> 0 Then o = Solnorix.WebBrowserTarget.Height

                ' In this branch the label covers the target browser instead of sitting above it,
                ' and takes that browser's colours.
                If catInSegmentToolbar And (catMinimalQAinTapeBottom Or fnPtr(fnNb, 10) <> 0) Then
                    o = Solnorix.WebBrowserTarget.Height
                    .BackColor = Solnorix.WebBrowserTarget.BackColor
                    .Left = Solnorix.WebBrowserTarget.Left + 1
                    .Width = Solnorix.WebBrowserTarget.Width - 2
                Else
                    If fnPtr(fnNb, 10) <> 0 Then
                        .Left = Solnorix.WebBrowserTarget.Left + shift + 1
                        .Width = Solnorix.WebBrowserTarget.Width - shift - 2
                        .BackColor = Solnorix.WebBrowserTarget.BackColor

                    Else
                        .Left = Solnorix.WebBrowserSource.Left + shift + 1
                        .Width = Solnorix.WebBrowserSource.Width - shift - 2
                        .BackColor = editorSourceColorBack

                    End If
                End If

                ' With o = 0 the label sits one pixel above the target browser. With o = the
                ' target's height it sits just inside the target's bottom edge.
                .Top = Solnorix.WebBrowserTarget.Top - .Height - 1 + o
                .ForeColor = textForeColorRed
                .Font = New Font(uiFontName, uiFontSize - 1, FontStyle.Regular)
                .Visible = True

            End If

        End With


        ' building result
        For o = 0 To QAreturns.Length - 1

            ' Short entries before index 6 are skipped, and a short entry after that ends the
            ' loop. Each kept entry adds its field 1 and a " ~ " separator.
            If Len(QAreturns(o)) > 3 Then ' not an empty report  (at least 3 chars to account for \t\t)
                zh = Split(QAreturns(o), vbTab)  ' splitting fields
                ' zh.0: all tags Glo
                ' zh.1: QA errors in segment ~ number
                ' zh.2: source
                ' zh.3: target 1
                ' zh.4: target 2

                n = n & zh(1) & " ~ "

            Else

                If o > 5 Then Exit For

            End If

        Next

        ' Character budget for the tape: 150 when fnPtr(fnNb, 10) is 1, otherwise 300.
        If fnPtr(fnNb, 10) = 1 Then
            o = 150
        Else
            o = 300

        End If

        ' Over budget, every span from gloArrow to a "~§" marker is removed, up to ten times, so
        ' the tape keeps just the shorter parts.
        If n.Length > o Then
            o = InStr(n, gloArrow)
            shift = 0

            While o > 0 And shift < 10 ' in case OK button was clicked many times

                DeleteBetween(n, gloArrow, "~§", CompareMethod.Binary, 0)
                shift += 1
                o = InStr(n, gloArrow)

            End While

        End If

        ReplaceIfFound(n, "Glo:", "", CompareMethod.Binary)
        ReplaceIfFound(n, "~§", "", CompareMethod.Binary)

        ' Drops a trailing ", " or a trailing "~" left by the last separator. For example "A ~ B ~
        ' " (length 8) has its last "~" at position 7, which is past 5, so it becomes "A ~ B ".
        If n.Length > 4 Then
            o = InStrRev(n, ", ")
            If o > n.Length - 5 Then n = Mid(n, 1, o - 1)
            o = InStrRev(n, "~")
            If o > n.Length - 3 Then n = Mid(n, 1, o - 1)

        End If

        qaContent.Text = n
        qaContent.BringToFront()
        qaContent = Nothing

    End Sub


    Public Sub QAformRefresh()

        ' Mode 6 always falls through to the grid. Other modes use the tape when the source
        ' browser is visible and the setup flags ask for it, and use the grid only when
        ' catFullQAinPostIt is set.
        If autoMode <> 6 Then

            If Solnorix.WebBrowserSource.Visible Then

                If catMinimalSetup Then 'tape mode

                    If catMinimalQAinTape Then

                        QAtapeRefresh()

                    End If

                    Exit Sub

                ElseIf catFullQAinTape Then
                    QAtapeRefresh()

                    Exit Sub

                End If

            End If

            If Not catFullQAinPostIt Then
                Exit Sub

            End If

        End If


        Dim r As Integer
        Dim s As Integer = 0
        Dim qaLines As Integer
        Dim maxRows As Integer = 16


        ' Showing the form once creates its handle, so the grid can be filled even when the form
        ' has never been opened.
        If Not QAform.IsHandleCreated Then
            QAform.Show()

        End If

        With QAform.dgvGlo

            ' clearing content

            If .Rows.Count > 0 Then
                ' If browse or QA mode, table cleared on top

                If autoMode = 6 Then
                    ' Mode 6 rebuilds the grid from nothing. Other modes keep the existing rows,
                    ' blank them, and overwrite them below.
                    .Rows.Clear()
                Else
                    QAformClearDGV()

                End If

            End If

            Dim cols As Integer = .Columns.Count

            ' QAform size

            If InStr(QAform.Text, "report") = 0 Then

                ' Mode 7 turns the form into a small borderless yellow note. Setting its title to
                ' "" makes later refreshes skip this block. The full report sets a title
                ' containing "report", which skips the whole sizing block from then on.
                If autoMode = 7 Then

                    If QAform.Text <> "" Then
                        .RowsDefaultCellStyle.BackColor = Color.Yellow
                        .RowsDefaultCellStyle.ForeColor = Color.Black
                        .DefaultCellStyle.SelectionBackColor = Color.Yellow
                        .DefaultCellStyle.SelectionForeColor = Color.Black

                        QAform.FormBorderStyle = FormBorderStyle.None
                        QAform.ControlBox = False
                        QAform.Text = ""
                        QAform.Height = reZoom(150)
                        QAform.Height = reZoom(150)
                        .ScrollBars = ScrollBars.None
                        .ReadOnly = True
                        QAform.Text = ""
                        ' The saved position counts as unset only when both coordinates are 0; it
                        ' then defaults to 20,20.
                        If qaWindowLeft = 0 And qaWindowTop = 0 Then qaWindowTop = 20 : qaWindowLeft = 20
                        QAform.Top = qaWindowTop
                        QAform.Left = qaWindowLeft
                        QAform.Width = reZoom(190)
                        QAform.Height = reZoom(190)
                        .Columns(0).Visible = False
                        .Columns(1).Width = QAform.ClientSize.Width
                        .Width = QAform.ClientSize.Width
                        .Height = QAform.ClientSize.Height
                        .RowsDefaultCellStyle.WrapMode = DataGridViewTriState.[False]
                        .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None

                    End If

                    maxRows = 2

                Else
                    setGridColorsAndFont(QAform.dgvGlo)
                    .DefaultCellStyle.SelectionBackColor = gridBackColor
                    .DefaultCellStyle.SelectionForeColor = gridTextColor
                    .ScrollBars = ScrollBars.Both
                    QAform.Text = "QA report.       Click a segment number to reach it."
                    QAform.Width = CInt(Solnorix.Width * 0.8)
                    QAform.Height = CInt(Solnorix.Height * 0.8)
                    .Width = QAform.ClientSize.Width - 2
                    .Height = QAform.ClientSize.Height
                    .Columns(0).Width = 40
                    .Columns(1).Width = .Width - 68

                    QAform.Top = 20
                    QAform.Left = 20

                    .RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
                    .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells

                End If
                .DefaultCellStyle.Font = New Font(uiFontName, uiFontSize, FontStyle.Regular)

            End If

            ' =======  Adding rows for the report =============

            If autoMode = 7 Then

                ' Mode 7 pre-fills twelve blank rows so results can overwrite rows instead of
                ' adding them. This matches the limit of twelve result rows enforced further down.
                If .Rows.Count < 12 Then
                    If zg.Length < 2 Then ReDim zg(1)
                    zg(0) = " " : zg(1) = " " : .Rows.Add(zg)
                    zg(0) = " " : zg(1) = " " : .Rows.Add(zg)
                    zg(0) = " " : zg(1) = " " : .Rows.Add(zg)
                    zg(0) = " " : zg(1) = " " : .Rows.Add(zg)
                    zg(0) = " " : zg(1) = " " : .Rows.Add(zg)
                    zg(0) = " " : zg(1) = " " : .Rows.Add(zg)
                    zg(0) = " " : zg(1) = " " : .Rows.Add(zg)
                    zg(0) = " " : zg(1) = " " : .Rows.Add(zg)
                    zg(0) = " " : zg(1) = " " : .Rows.Add(zg)
                    zg(0) = " " : zg(1) = " " : .Rows.Add(zg)
                    zg(0) = " " : zg(1) = " " : .Rows.Add(zg)
                    zg(0) = " " : zg(1) = " " : .Rows.Add(zg)

                End If

            End If

            .ColumnHeadersVisible = False

            ' Clears the red bold marks left by the previous refresh by copying one reference
            ' cell's colour to all rows. qaLastRedCell is then reset so this runs only once per
            ' mark.
            If qaLastRedCell > -1 And .Rows.Count > qaLastRedCell Then
                Dim regularFont As New Font(uiFontName, uiFontSize, FontStyle.Regular)
                For qaLines = 0 To .Rows.Count - 1
                    .Rows(qaLines).Cells(1).Style.ForeColor = .Rows(1).Cells(0).Style.ForeColor
                    .Rows(qaLines).Cells(1).Style.Font = regularFont
                Next
                qaLastRedCell = -1

            End If


            qaLines = 0

            For r = 0 To QAreturns.Length - 1 ' all cr delimited results from macro 1 (three fields in each).
                ' messages in first field about one QA problem
                ' next fields with source/target

                ' every cr delimited field separately ---------------------------

                If Len(Trim(QAreturns(r))) < 3 Then
                    ' The first entry shorter than 3 characters after trimming ends processing, so
                    ' results after it are ignored.
                    Exit For

                Else
                    '   ----   One QAreturn per segment

                    QAreturns(r) = Replace(QAreturns(r), "~§", "") ' returns created before cancel: cleanup
                    ' Field 2 fills the main cell. In mode 6, fields 3 and 4 fill two extra rows,
                    ' and field 0 goes to column 0.
                    zh = Split(QAreturns(r), vbTab)

                    If zh.Length > 3 Then  ' At least one QA problem for a given segment
                        ReDim zg(1) : Dim qaSegmentNumber As Integer

                        If autoMode = 6 Then ' writing source & target in file 
                            'in 6 mode, line breaks and colons because they are not in QAreturns; not TAB
                            zg(0) = vbCrLf & zh(0)
                            ' Upper-cases the label before the first colon. For example "seg 12:
                            ' text" becomes "SEG 12: text".
                            qaSegmentNumber = InStr(zh(2), ":")

                            If qaSegmentNumber > 0 Then zh(2) = UCase(Mid(zh(2), 1, qaSegmentNumber)) & Mid(zh(2), qaSegmentNumber + 1)
                            zg(1) = vbCrLf & zh(2) & ": "

                        Else
                            zg(0) = " " : zg(1) = zh(2)

                        End If

                        ' QAformUpdateRow reads zg for the cell values and zh(1) for the tag
                        ' check, so both must be set before this call.
                        QAformUpdateRow(qaLines) 'Adding row in a new segment section
                        qaLines += 1

                        If autoMode = 6 Then

                            ' Blank source or target text is shown as "[empty!]" so the row stays
                            ' visible. The two rows take the source and target background colours.
                            If Len(zh(3).Trim) < 1 Then zh(3) = "[empty!]"

                            zg(0) = "" : zg(1) = zh(3)
                            QAformUpdateRow(qaLines)

                            .Rows(qaLines).Cells(1).Style.BackColor = editorSourceColorBack
                            .Rows(qaLines).Cells(1).Style.ForeColor = editorTextForeColor
                            qaLines += 1

                            If Len(zh(4).Trim) < 1 Then zh(4) = "[empty!]"

                            zg(0) = "" : zg(1) = zh(4)
                            QAformUpdateRow(qaLines)
                            .Rows(qaLines).Cells(1).Style.BackColor = editorTarget100ColorBack
                            .Rows(qaLines).Cells(1).Style.ForeColor = editorTextForeColor

                            qaLines += 1

                        Else

                            ' After twelve rows, qaLines is 12 and the loop stops. This limit
                            ' applies outside mode 6.
                            If qaLines > 11 Then ' limiting results to actual reporting table
                                Exit For

                            End If

                        End If

                    End If

                End If

            Next

            Dim borderColor As Drawing.Color

            If autoMode = 7 Then
                ' No result rows means a green note with a single message in row 0; one row is
                ' added first if the grid is empty.
                If qaLines < 1 Then
                    borderColor = Color.LawnGreen  'no error: green border
                    If .Rows.Count < 1 Then
                        zg(0) = "" : zg(1) = ""
                        .Rows.Add(zg)

                    End If

                    .Rows(0).Cells(1).Value = "No QA checks to report"

                Else
                    borderColor = Color.Yellow ' errors: coloured border

                End If

                qaLines = .Rows.Count

                ' Row background comes from RowsDefaultCellStyle, so the whole note takes the
                ' border colour.
                For qaLines = 0 To .Rows.Count
                    .RowsDefaultCellStyle.BackColor = borderColor
                Next

                .DefaultCellStyle.SelectionBackColor = borderColor
                .DefaultCellStyle.SelectionForeColor = Color.Black

            Else
                ' Outside mode 7, wrapped rows are resized to fit their text.
                .AutoResizeRows()

            End If

            If .Rows.Count > 1 Then .CurrentCell = .Rows(1).Cells(1)

        End With

    End Sub


    Public Sub QAformUpdateRow(ByVal rowID As Integer)

        ' Existing rows are overwritten in place. A new row is appended only when rowID is past
        ' the end, so callers must pass consecutive indices.
        If rowID < QAform.dgvGlo.Rows.Count Then
            QAform.dgvGlo.Rows(rowID).Cells(1).Value = zg(1)
            QAform.dgvGlo.Rows(rowID).Cells(0).Value = zg(0)

        Else
            QAform.dgvGlo.Rows.Add(zg)

        End If

        ' In mode 7, marks tag errors in red bold. The last marked row is remembered, so the next
        ' refresh knows to reset the marks.
        If InStr(zh(1), "Tag ") > 0 And autoMode = 7 Then
            QAform.dgvGlo.Rows(rowID).Cells(1).Style.ForeColor = Color.Red
            QAform.dgvGlo.Rows(rowID).Cells(1).Style.Font = New Font(uiFontName, uiFontSize, FontStyle.Bold)
            qaLastRedCell = rowID

        End If

    End Sub

    ''' <summary>
    ''' Blanks rows whose first cell is non-empty and copies the second cell's colours onto the
    ''' first. Rows are kept, so mode 7's pre-filled rows survive clearing.
    ''' </summary>
    Public Sub QAformClearDGV()

        Dim ri As Integer

        With QAform.dgvGlo

            For ri = 0 To .Rows.Count - 1

                ' Result rows outside mode 6 hold " " in column 0, which counts as non-empty, so
                ' they are cleared here.
                If .Rows(ri).Cells(0).Value.ToString <> "" Then
                    .Rows(ri).Cells(0).Value = ""
                    .Rows(ri).Cells(1).Value = ""
                    .Rows(ri).Cells(0).Style.BackColor = .Rows(ri).Cells(1).Style.BackColor
                    .Rows(ri).Cells(0).Style.ForeColor = .Rows(ri).Cells(1).Style.ForeColor

                End If

            Next

        End With

    End Sub


#End Region


End Module
