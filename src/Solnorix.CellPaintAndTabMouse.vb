' Highlights find and filter matches inside main grid cells, handles the tab strip's mouse actions
' (dragging the form, switching, adding and closing tabs), creates a new TXT, TMX or TBX file, and
' passes a parameter to browser scripts. DGV_CellPainting splits a cell's text into the
' gridCellLines rows and calls getTextXY once per occurrence. getTextXY masks each match it
' reports in column 1, so the next call finds the following one, and it hands back any part of a
' phrase that ran onto the next line through paintLeftOver. The tab MouseDown and MouseMove
' handlers share isFormMouseDown, originalMouseOffset and mouseMoved with the MouseUp handlers,
' which treat a press that moved more than a few pixels as a drag and not a click. fnNb selects
' the file slot that most routines here work on, and createNewFile borrows slot 22 before
' switching fnNb back.
Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

#Region " code used for the find/replace on TAB "

    ''' <summary>
    ''' Finds the first not-yet-reported occurrence of searchExpression in gridCellLines, where
    ''' column 0 holds the displayed text of each wrapped line and column 1 a working copy. It
    ''' returns the matched display text, the text to its left and the line index. If the whole
    ''' expression is on no line, it retries with shorter prefixes cut at spaces. A prefix then
    ''' counts only when the rest of the expression starts within the first three characters of the
    ''' next line.
    ''' </summary>
    Public Sub getTextXY(ByVal searchExpression As String, ByRef foundExpression As String, ByRef strFromLeft As String, ByRef lnNb As Integer)

        Dim y0 As Integer
        Dim tstRes As Integer = 0
        ' Starts at 0, so the first pass, which uses the full expression, accepts any match; later
        ' passes, which use shortened prefixes, also check the next line.
        Dim isMultipleWord As Integer
        Dim searchLen As Integer
        Dim searchWord As String = ""
        Dim isFound As Boolean = False

        lnNb = 0
        ' One more than the length, so Mid(searchExpression, 1, searchLen - 1) yields the whole
        ' expression on the first pass.
        searchLen = searchExpression.Length + 1

        While searchLen > 0
            searchWord = Mid(searchExpression, 1, searchLen - 1)
            lnNb = 0
            Do
                ' Searches the masked column 1, case-insensitively, so occurrences already
                ' reported by earlier calls are skipped.
                y0 = InStr(1, gridCellLines(lnNb, 1), searchWord, CompareMethod.Text)
                If y0 > 0 And isMultipleWord > 0 Then
                    If y0 < gridCellLines(lnNb, 1).Length - searchWord.Length + 2 Then
                        ' The remainder after the prefix and its separating space must begin at
                        ' position 1 to 3 of the next line; otherwise this match is rejected.
                        tstRes = InStr(1, gridCellLines(lnNb + 1, 1), Mid(searchExpression, searchLen + 1), CompareMethod.Text)
                        If tstRes = 0 Or tstRes > 3 Then y0 = 0
                    Else
                        y0 = 0
                    End If
                End If
                If y0 > 0 Then
                    ' Position and length found in column 1 are applied to column 0, which the
                    ' masking leaves untouched, so the caller gets the displayed characters.
                    foundExpression = Mid(gridCellLines(lnNb, 0), y0, Len(searchWord))
                    strFromLeft = Mid(gridCellLines(lnNb, 0), 1, y0 - 1)
                    ' Overwrites only the first occurrence with the same number of ChrW(6)
                    ' characters, keeping line lengths and later positions unchanged while hiding
                    ' the match from the next search.
                    gridCellLines(lnNb, 1) = Replace(gridCellLines(lnNb, 1), searchWord, StrDup(Len(searchWord), ChrW(6)), 1, 1, CompareMethod.Text)
                    isFound = True
                    ' Empty on the first pass, because searchLen + 1 is past the end. Example: for
                    ' "red apple" found as "red" on one line, this becomes "apple" and the caller
                    ' then locates it on the next line.
                    paintLeftOver = Trim(Mid(searchExpression, searchLen + 1))
                    Exit Do
                End If
                lnNb += 1
                ' Scanning stops at the first empty display line or after index 9, the last line
                ' the callers fill.
                If Len(gridCellLines(lnNb, 0)) < 1 Or lnNb > 9 Then
                    Exit Do
                End If
            Loop

            ' Moves the cut to the last space before the current end. For "red apple" (searchLen
            ' 10) this gives 4, so the next pass searches "red"; with no space left it gives 0 and
            ' the While ends.
            searchLen = InStrRev(searchWord, " ", searchLen - 1, CompareMethod.Binary)
            isMultipleWord += 1
            If isFound Then Exit Sub
        End While
    End Sub

    ''' <summary>
    ''' Builds a new file in file slot 22 from the format flags fnPtr(22, 5) (XML or TXT) and
    ''' fnPtr(22, 6) (glossary or not), asks for a name, writes the header plus one placeholder
    ''' entry, then offers to use the file as the active TM or glossary, or to open it in a tab.
    ''' Returns False only when the save dialog gives no name.
    ''' </summary>
    Function createNewFile() As Boolean
        Dim newFileText As String = ""
        Dim aMsg As String
        Dim theFile As String = ""
        Dim theFilter As String = ""
        Dim folderDelimiter As Integer
        Dim theTMXheader As String
        Dim lastTabNumber As Integer = -1

        createNewFile = False
        ' Built in slot 22, in the user's languages; tabNb is the tab it is asked from.
        Dim tabNb As Integer = fnNb
        ' fnNb is switched to 22 so the slot-based helpers below work on the new file; tabNb keeps
        ' the calling tab for the prompts and for the restore at the end.
        fnNb = 22 : flObject(22).bSourceLang = userSourceLang : flObject(22).bTargetLang = userTargetLang
        flObject(22).bUnicode = If(fnPtr(22, 5) = 1, 3, 2) : flObject(22).bBomSize = 0

        ' fnPtr(22, 3) receives the type code: 1 or 2 for TXT (2 when the glossary flag is set), 3
        ' for TMX and 4 for TBX.
        If fnPtr(22, 5) = 0 Then
            If fnPtr(22, 6) = 1 Then
                fnPtr(22, 3) = 2
            Else
                fnPtr(22, 3) = 1
            End If

            newFileText = makeTXTheader()
            theFilter = "Solnorix Classic TXT file|*.txt"
        Else
            If fnPtr(22, 6) = 0 Then
                fnPtr(22, 3) = 3
                newFileText = makeTMXheader
                theFilter = "Oasis TMX|*.tmx"
            Else
                fnPtr(22, 3) = 4
                newFileText = makeTBXheader
                theFilter = "Oasis Term base|*.tbx"
            End If
        End If

        If Len(theEOL) < 1 Then theEOL = vbCrLf

        theTMXheader = createNewEntryWFC(fileUserNameIni, "Edit source text (press Enter)", "Edit target text (press Enter)")
        newFileText &= vbCrLf & theTMXheader & vbCrLf
        ' XML formats need their closing body and root tags after the placeholder entry; TXT
        ' output ends with the entry.
        If fnPtr(22, 5) = 1 Then newFileText &= If(fnPtr(22, 6) = 1, "</body>" & vbCrLf & "</text>" & vbCrLf & "</tbx>", "</body>" & vbCrLf & "</tmx>") & vbCrLf

        theFile = saveFileAs("", theFilter)
        ' A cancelled dialog must put fnNb back, because it was switched to 22 above.
        If theFile.Length < 1 Then fnNb = tabNb : Exit Function
        Dim anotherFile As Integer
        anotherFile = 22

        ' closeBinaryFile is called once with fnNb at 22 and once with fnNb at mtFnnb, and fnNb is
        ' back at 22 before the write below.
        closeBinaryFile()

        fnNb = mtFnnb
        closeBinaryFile()
        fnNb = anotherFile

        fileExists(theFile, True)    ' verify if the file exists before saving it with the same name.
        ' Collapses doubled extensions such as ".txt.txt" into a single one.
        ListReplace(theFile, ",.txt.txt:.txt,.tmx.tmx:.tmx,.tbx.tbx:.tbx,:", CompareMethod.Text)
        Dim ext As Integer = InStrRev(theFile, ".", , CompareMethod.Binary)
        folderDelimiter = InStrRev(theFile, folderSeparator, , CompareMethod.Binary)

        ' A name whose last dot comes after the last folder separator, but whose extension is not
        ' one of the three known ones, has that extension replaced by the one matching the chosen
        ' format.
        If ext > 0 And ext > folderDelimiter Then   ' test if the extension is present, otherwise add it
            If InStr(1, ",.txt,.tmx,.tbx", Mid(theFile, ext), CompareMethod.Text) = 0 Then
                theFile = Mid(theFile, 1, ext - 1)
                If fnPtr(22, 5) = 0 Then
                    theFile = theFile & ".txt"
                Else
                    If fnPtr(22, 3) = 4 Then
                        theFile = theFile & ".tbx"
                    Else
                        theFile = theFile & ".tmx"
                    End If
                End If
            End If
        End If

        fileName(22, 0) = theFile
        aMsg = "Make the newly created TM~~" + fileName(22, 0)
        If fnPtr(22, 6) = 1 Then
            aMsg = Replace(aMsg, "TM", "glossary")
            ' A calling tab with type 5 is asked about becoming the active glossary (or TM below);
            ' any other tab is asked about opening the file as the current file.
            If fnPtr(tabNb, 3) = 5 Then
                If WfMessageBox(aMsg & "~~the active glossary?", MsgBoxStyle.YesNo, "PlusTools") = MsgBoxResult.Yes Then
                    catGlossaryFile(whichGlo) = fileName(22, 0)
                    userUsesGlo1 = True
                End If
            Else

                If WfMessageBox(aMsg & "~~the current file?", MsgBoxStyle.YesNo, "PlusTools") = MsgBoxResult.Yes Then

                    ' Opening in a tab adds one tab, up to 5 in the glossary branch and 11 in the
                    ' TM branch, and targets the last tab index, clamped to 0.
                    If nbrTabs < 5 Then nbrTabs += 1

                    lastTabNumber = nbrTabs - 1
                    If lastTabNumber < 0 Then lastTabNumber = 0
                    userUsesTM = True
                End If
            End If
        Else

            If fnPtr(tabNb, 3) = 5 Then
                If WfMessageBox(aMsg & "~~the active TM?", MsgBoxStyle.YesNo, "PlusTools") = MsgBoxResult.Yes Then
                    catTMfile = fileName(22, 0)
                End If
            Else
                If WfMessageBox(aMsg & "~~the current file?", MsgBoxStyle.YesNo, "PlusTools") = MsgBoxResult.Yes Then

                    If nbrTabs < 11 Then nbrTabs += 1
                    lastTabNumber = nbrTabs - 1

                    If lastTabNumber < 0 Then lastTabNumber = 0
                End If
            End If
        End If
        If fnPtr(22, 5) = 1 Then
            flObject(22).bUnicode = 3
        Else
            flObject(22).bUnicode = 2
        End If
        ' Length in characters of the assembled text, set before openBinaryFile creates the file
        ' and the text is written from position 0.
        flObject(22).bFileLenChars = newFileText.Length
        openBinaryFile(True)
        Dim p As Long = 0
        writeBinaryText(p, newFileText, False)
        closeBinaryFile()
        ' Resets slot 22's format flags to the TXT-glossary combination (type code 2) for the next
        ' use of the slot.
        fnPtr(22, 6) = 1
        fnPtr(22, 5) = 0
        fnPtr(22, 3) = 2

        anotherFile = lastTabNumber
        fnNb = tabNb
        ' lastTabNumber stays -1 unless the user chose to open the file, so otherwise the calling
        ' tab simply stays active.
        If anotherFile > -1 Then
            fnNb = anotherFile
            fileName(fnNb, 0) = fileName(22, 0)
            OpenAnyFile()
        End If

        Return True

    End Function

    ''' <summary>
    ''' Toggles the filter of the current tab. Nothing happens while a segment or cell editor is
    ''' open.
    ''' </summary>
    Private Sub Button1_click(sender As Object, e As EventArgs) Handles Button1.Click

        If finalizeCell(True) Then Exit Sub
        HideModeless()
        dgvKeyPressed = False
        ' When a filter is active, the current segment ID and its source text are stored before
        ' the filter is removed, so the editor can return to that segment.
        If FilterIsApplied(fnNb) Then
            Dim i As Integer
            i = fnPtr(fnNb, 0)
            backFromFilter = linePtr(i, 0)      'store current segmentID
            If i < MainGrid.Rows.Count And tuSourceIdx < MainGrid.Columns.Count Then backFromFilterText = MainGrid.Rows(i).Cells(gridSourceIdx).Value.ToString     ' store segment source
            resetsingleBlock()
            typeOfFilter(fnNb) = 0
            redrawEditor()
            Exit Sub
        End If
        FilterIsApplied(fnNb) = 1

        ' Switching the filter on keeps the current block only when isFilteredFile reports 2; in
        ' every other case the block is reset.
        If isFilteredFile(False) <> 2 Then resetsingleBlock()

        backFromFilter = 0
        redrawEditor()
    End Sub

    ''' <summary>
    ''' Owner-draws a grid cell: background, selection and border first, then highlight rectangles
    ''' behind each match of the find text (or, with a type-2 filter, of each filter word), and the
    ''' cell content last so the text stays on top of the rectangles.
    ''' </summary>
    Private Sub DGV_CellPainting(sender As Object, e As DataGridViewCellPaintingEventArgs) Handles MainGrid.CellPainting
        Dim fnd As Integer
        Dim curText As String
        Dim j As Integer
        Dim y0 As Integer

        ' find the text corresponding to the entered expression. And verify length, not only a space.
        Dim searchWord As String
        Dim paintOneWord As Boolean
        Dim searchLen As Integer
        Dim sourceTextToHL As String = ""
        Dim BgBrush As SolidBrush
        Dim theForeColor As Color
        Dim sourcePartBeforeHL As String = ""
        Dim textToHL As String
        Dim ln As Integer
        Dim numberOfLinesToHL As Integer
        Dim textSize As Size
        Dim aPoint As Rectangle
        Dim g As Graphics

        e.Paint(e.CellBounds, DataGridViewPaintParts.Background Or DataGridViewPaintParts.SelectionBackground Or DataGridViewPaintParts.Border)

        ' A type-2 filter highlights its words even when the find bar is hidden or the find text
        ' is empty, so it skips the test that follows.
        If FilterIsApplied(fnNb) > 0 And typeOfFilter(fnNb) = 2 Then GoTo paintThatCellsubBlock

        '       the next block avoids painting the grid while finding a text or clicking on one button when a grid cell is in edit mode.
        If Not findNextIcon.Visible Or autoMode > 0 Or gridEditBox.Visible Or findText(fnNb).Length < 1 Then
            e.PaintContent(e.CellBounds)
            e.Handled = True
            blockEvents = False
            Exit Sub
        End If

paintThatCellsubBlock:
        ' While a key, modeless form, busy form or busy flag is active, fnd starts at 1, so the
        ' cell takes the highlight path even without a match.
        If isGridKeyDown Or modelessFormRunning <> 0 Or busFormShown Or vbBusy Then fnd = 1
        curText = e.Value
        If InStr(1, curText, findText(fnNb), findCase(fnNb)) > 0 Then
            fnd = 1
            ' Whole-word checking applies only to a single word; a find text containing a space is
            ' accepted on a plain substring match.
            If findWW(fnNb) And InStr(findText(fnNb), " ") = 0 Then
                If instrWholeWord(curText, findText(fnNb), findCase(fnNb)) < 1 Then fnd = 0
            End If
        End If

        If FilterIsApplied(fnNb) > 0 And typeOfFilter(fnNb) = 2 Then
            If searchWords Is Nothing Then createSearchWords()
            Dim lastSearchWord As Integer
            lastSearchWord = UBound(searchWords)
            ' The first filter word found in the cell decides, so a whole-word failure on it
            ' clears fnd without trying the later words.
            For j = 0 To lastSearchWord
                If searchWords(j) Is Nothing Then
                    Exit For
                End If
                If searchWords(j).Length < 1 Then
                    Exit For
                End If
                y0 = InStr(1, curText, searchWords(j), findCase(fnNb))
                If y0 > 0 Then
                    fnd = 1
                    If findWW(fnNb) Then     ' whole word verification
                        If instrWholeWord(curText, searchWords(j), findCase(fnNb)) < 1 Then
                            fnd = 0
                        End If
                    End If
                    Exit For
                End If
            Next
        End If

        If fnd = 0 Then
            e.PaintContent(e.CellBounds)
            e.Handled = True
            blockEvents = False
            Exit Sub
        End If

        ' Header cells leave e.Handled unset, so the grid paints them itself.
        If e.RowIndex < 0 Or e.ColumnIndex < 0 Then Exit Sub

        ' Gives a one-element array when no filter words exist, so the highlight loop below runs
        ' its first pass with findText.
        If searchWords Is Nothing Then searchWords = Split("<]@#!", " ")
        textToHL = ""
        aPoint = Nothing
        sourcePartBeforeHL = ""
        sourceTextToHL = ""
        searchWord = ""
        g = e.Graphics
        ' Set during painting and cleared at the end; DGV_SelectionChanged ignores one event while
        ' it is set.
        blockEvents = True

        paintOneWord = (fnPtr(fnNb, 0) = e.RowIndex And fnPtr(fnNb, 1) = e.ColumnIndex)
        gridLabelTestSize.MaximumSize = New Size(e.CellBounds.Width - 2, 1200)


        If InStr(curText, vbCrLf) > 0 Then
            ' Line breaks are removed so positions in curText match the text drawn in the cell.
            curText = curText.Replace(vbCrLf, "")
        End If

        If fnPtr(fnNb, 4) = 1 Then
            createArrayOfLines(curText, False)
        Else
            gridCellLines(0, 0) = curText
            gridCellLines(0, 1) = curText
            gridCellLines(1, 0) = ""
            gridCellLines(1, 1) = ""
        End If

        numberOfLinesToHL = dgvLineHeight + 3
        BgBrush = New SolidBrush(highlightedTextBackground)
        y0 = dgvLineHeight
        For j = 0 To searchWords.Length - 1

            If Not typeOfFilter(fnNb) = 2 Then
                searchWord = Trim(findText(fnNb))
                ' Without a type-2 filter only findText is highlighted, so a single pass is made;
                ' filter words are limited to ten by the check below.
                If j > 0 Then Exit For
            Else
                searchWord = Trim(searchWords(j))
            End If

            If j > 9 Then Exit For
            If Len(searchWord) < 1 Then
                Exit For
            End If

            searchLen = InStr(1, curText, searchWord, findCase(fnNb))

            If findWW(fnNb) Then    ' whole word verification
                If instrWholeWord(curText, searchWord, findCase(fnNb)) < 1 Then
                    searchLen = 0
                End If
            End If
            ln = 0
            paintLeftOver = ""
            ' One iteration per occurrence: getTextXY masks each match it returns, and a pending
            ' paintLeftOver makes the next iteration place the rest of a phrase that was split
            ' across lines.
            Do While searchLen > 0
                If gridCellLines(ln, 0).Length < 1 Or ln > 9 Then    ' Not into array (index >9)
                    Exit Do
                End If

                sourceTextToHL = ""
                If paintLeftOver.Length > 0 Then
                    getTextXY(paintLeftOver, sourceTextToHL, sourcePartBeforeHL, ln)
                    paintLeftOver = ""
                    sizeOfTextToHL = 0
                Else
                    getTextXY(searchWord, sourceTextToHL, sourcePartBeforeHL, ln)
                End If


                ' Single-line cells have only row 0, so a match reported beyond it is not painted.
                If ln > 0 And fnPtr(fnNb, 4) = 0 Then Exit Do
                ' vertical position
                aPoint.Y = e.CellBounds.Y + 3 + dgvLineHeight * ln
                aPoint.Height = dgvLineHeight + 1
                'Horizontal position computing. Remove from the left starting of the cell content until the searchWordfound.
                textSize = TextRenderer.MeasureText(g, sourcePartBeforeHL, gridFont, e.CellBounds.Size, TextFormatFlags.NoPrefix)
                ' The text left of the match sets the rectangle's X; the width of the match itself
                ' is measured, except that on the first pass the cached width is reused when the
                ' cached text begins with the found text.
                If j > 0 Then
                    sizeOfTextToHL = TextRenderer.MeasureText(g, sourceTextToHL, gridFont, e.CellBounds.Size, TextFormatFlags.NoPrefix).Width
                Else
                    If InStr(wasMeasuredText, sourceTextToHL) = 1 Then
                        sizeOfTextToHL = wasMeasuredlength
                        wasMeasuredText = sourceTextToHL
                    Else
                        sizeOfTextToHL = TextRenderer.MeasureText(g, sourceTextToHL, gridFont, e.CellBounds.Size).Width
                        wasMeasuredText = sourceTextToHL
                        wasMeasuredlength = sizeOfTextToHL
                    End If
                End If
                fnd = 1


                ' In wrapped mode the excess is cut off the rectangle: cell width 200, left part
                ' 150 and match 80 give an excess of 30 and a width of 50. A single-line match
                ' that overflows instead has the whole inner width of the cell highlighted.
                If textSize.Width + sizeOfTextToHL > e.CellBounds.Width Then
                    If fnPtr(fnNb, 4) = 1 Then
                        y0 = textSize.Width + sizeOfTextToHL - e.CellBounds.Width
                        sizeOfTextToHL -= y0
                    Else  ' not visible, we avoid writing out of the cell.
                        fnd = 0
                        aPoint.X = e.CellBounds.X + 3
                        aPoint.Width = e.CellBounds.Width - 5
                        If aPoint.Width < 1 Then aPoint.Width = 1
                        g.FillRectangle(BgBrush, aPoint)
                    End If
                End If
                If fnd = 1 Then
                    If textSize.Width > 5 Then
                        aPoint.X = e.CellBounds.X + textSize.Width - 3
                        ' The width is reduced by 0.7 times the font size; a 60-pixel match at
                        ' size 10 gives 53. Text starting within 5 pixels of the left edge uses a
                        ' fixed 5-pixel offset.
                        aPoint.Width = CInt(sizeOfTextToHL - (gridFontSize * 0.7))
                    Else
                        aPoint.X = e.CellBounds.X + 5
                        aPoint.Width = sizeOfTextToHL - 6
                    End If
                    ' Rectangles more than 2 pixels outside the cell bounds are not drawn, so a
                    ' highlight never spills into neighbouring cells.
                    If aPoint.Top + aPoint.Height <= e.CellBounds.Top + e.CellBounds.Height + 2 And aPoint.Left + aPoint.Width <= e.CellBounds.Left + e.CellBounds.Width + 2 Then g.FillRectangle(BgBrush, aPoint)
                End If

                If paintLeftOver.Length = 0 Then
                    ' The next occurrence is searched case-insensitively from the character after
                    ' the current one. While a leftover is pending, searchLen stays unchanged so
                    ' the loop repeats to place it.
                    searchLen = InStr(searchLen + 1, curText, searchWord, CompareMethod.Text)
                End If

            Loop
        Next

        e.PaintContent(e.CellBounds)
        e.Handled = True
        blockEvents = False
    End Sub

    Private Sub tab_MouseDown(sender As Object, e As MouseEventArgs) Handles tabLabel0.MouseDown, tabLabel1.MouseDown, tabLabel2.MouseDown, tabLabel3.MouseDown, tabLabel4.MouseDown, tabBack.MouseDown
        ' Stores the cursor's offset from the form's top-left corner so MouseMove can drag the
        ' form by the tab strip.
        mouseOffset.X = Windows.Forms.Cursor.Position.X - Location.X
        mouseOffset.Y = Windows.Forms.Cursor.Position.Y - Location.Y
        originalMouseOffset = Windows.Forms.Cursor.Position     ' in order to be able to identify the start position of the moving.
        isFormMouseDown = True
    End Sub

    Private Sub tab_MouseMove(sender As Object, e As MouseEventArgs) Handles tabLabel0.MouseMove, tabLabel1.MouseMove, tabLabel2.MouseMove, tabLabel3.MouseMove, tabLabel4.MouseMove, tabBack.MouseMove
        If isFormMouseDown Then
            Left = Windows.Forms.Cursor.Position.X - mouseOffset.X
            Top = Windows.Forms.Cursor.Position.Y - mouseOffset.Y
            ' mouseMoved keeps the largest horizontal distance from the press point; tabX_MouseUp
            ' uses it to tell a drag from a click.
            If Math.Abs(Windows.Forms.Cursor.Position.X - originalMouseOffset.X) > mouseMoved Then mouseMoved = Math.Abs(Windows.Forms.Cursor.Position.X - originalMouseOffset.X)
        End If
    End Sub

    ''' <summary>
    ''' Returns True, after showing help and a status message, when the browser segment editor or
    ''' the grid cell editor is still open. Callers use this to block tab, filter and close actions
    ''' until the edit is finished.
    ''' </summary>
    Function finalizeCell(ByVal showMessage As Boolean) As Boolean
        Dim theMessage As String = ""

        If WebBrowserTarget.Visible Then
            theMessage = "A segment is opened. Please finalize it with " & altKey & "+Down or " & altKey & "+End or Escape."
            showHelp(27, "", theMessage, MsgBoxStyle.OkOnly, "")
            ToolStripStatusLabel1.Text = theMessage
            Return True
        End If

        If gridEditBox.Visible Then
            theMessage = "A cell is opened for edition. Please finalize it with Enter or Escape."
            ToolStripStatusLabel1.Text = theMessage
            showHelp(29, "", theMessage, MsgBoxStyle.OkOnly, "")
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Close button of a tab, also reached from tabLabel_MouseUp for clicks on a label's right
    ''' edge. A click on the last tab, or on a "+" label, adds a tab instead. The tab index is read
    ''' from the label name after its first four characters.
    ''' </summary>
    Private Sub tabX_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tabX0.MouseUp, tabX1.MouseUp, tabX2.MouseUp, tabX3.MouseUp, tabX4.MouseUp
        Dim lb As Label
        Dim tabLabelNumber As Integer
        Dim answerF As Integer
        Dim aText As String

        lb = CType(sender, Label)
        ' An X of -9999 marks that no drag is pending; a press that moved more than 5 pixels
        ' horizontally is taken as a form drag and closes nothing.
        If isFormMouseDown Then
            If Not originalMouseOffset.X = -9999 Then
                If mouseMoved > 5 Then
                    isFormMouseDown = False
                    originalMouseOffset.X = -9999
                    mouseMoved = 0
                    Exit Sub
                End If
            End If
        End If
        aText = Mid(lb.Name, 5)
        tabLabelNumber = safeIntVal(aText)
        isFormMouseDown = False
        originalMouseOffset.X = -9999
        mouseMoved = 0

        ' For a type-5 file in an existing tab, closing needs no open editor and a confirmation.
        ' Result 6 (Yes) or 0 lets it proceed.
        If fnPtr(fnNb, 3) = 5 And tabLabelNumber < nbrTabs Then
            If Not finalizeCell(True) Then
                answerF = showHelp(17, "", "Close this document?", MsgBoxStyle.YesNo, "")
                If answerF <> 0 Then
                    If Not answerF = 6 Then
                        Exit Sub
                    End If
                End If
            Else
                Exit Sub
            End If
        End If

        closeBinaryFile()

        If tabLabelNumber = nbrTabs Or lb.Text = "+" Then    ' if the tab is new (last tab) or the '+' sign was pressed...
            ' At most 5 tabs, and a new one is refused while the tab before it has no file name
            ' (fewer than 2 characters).
            If nbrTabs < 5 Then
                nbrTabs += 1
            Else
                Exit Sub
            End If
            If tabLabelNumber > 0 Then
                If fileName(tabLabelNumber - 1, 0).Length < 2 Then
                    WfMessageBox("Please use an empty tab before creating a New one.", MsgBoxStyle.OkOnly, "Creating a New tab")
                    tabLabelNumber = -1
                End If
            End If
            If tabLabelNumber > -1 Then
                closeBinaryFile()
                fnNb = tabLabelNumber
                fileName(fnNb, 0) = "\\\"
                countReorganizeTabs()
                OpenAnyFile()
            End If
            Exit Sub
        End If

        ' Closing clears the tab's label, file name and type, then moves fnNb to the previous tab
        ' (not below 0) before the tabs are reorganized and that file is reopened.
        If tabLabelNumber < 0 Or tabLabelNumber > 4 Then tabLabelNumber = 0
        fnNb = tabLabelNumber
        Controls("tabLabel" & CStr(tabLabelNumber)).Text = ""
        fileName(fnNb, 0) = makeFileName("")
        fileName(fnNb, 0) = ""
        startEntryTag = ""
        fnPtr(fnNb, 3) = 0
        fnNb -= 1

        If fnNb < 0 Then fnNb = 0

        countReorganizeTabs()

        OpenAnyFile()
    End Sub

    Private Sub tabBack_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles tabBack.MouseUp
        If isFormMouseDown Then
            If Not originalMouseOffset.X = -9999 Then
                If Math.Abs(Windows.Forms.Cursor.Position.X - originalMouseOffset.X) > 2 Or Math.Abs(Windows.Forms.Cursor.Position.Y - originalMouseOffset.Y) > 2 Then      ' more than allowed to moved the form?
                    isFormMouseDown = False
                    originalMouseOffset.X = -9999
                    mouseMoved = 0
                    Exit Sub
                End If
            End If
        End If
        isFormMouseDown = False
    End Sub

    Private Sub tabLabel_MouseUp(sender As Object, e As MouseEventArgs) Handles tabLabel0.MouseUp, tabLabel1.MouseUp, tabLabel2.MouseUp, tabLabel3.MouseUp, tabLabel4.MouseUp
        Dim lb As Label
        Dim tabLabelNumber As Integer
        Dim aText As String

        lb = sender

        ' A release over the rightmost strip of the label, as wide as tabX0, acts as a press of
        ' that tab's close button.
        If e.X >= lb.Width - tabX0.Width Then
            tabX_MouseUp(Controls("tabX" & Mid(lb.Name, 9)), e)
            Exit Sub
        End If
        If isFormMouseDown Then
            If Not originalMouseOffset.X = -9999 Then       ' It means we were moving the form too far to allow the tab changing
                ' Movement of more than 9 pixels on either axis since the press is taken as a form
                ' drag, so the tab is not switched.
                If Math.Abs(Windows.Forms.Cursor.Position.X - originalMouseOffset.X) > 9 Or Math.Abs(Windows.Forms.Cursor.Position.Y - originalMouseOffset.Y) > 9 Then
                    isFormMouseDown = False
                    originalMouseOffset.X = -9999
                    mouseMoved = 0
                    Exit Sub
                End If
            End If
        End If

        isFormMouseDown = False
        originalMouseOffset.X = -9999
        mouseMoved = 0
        If finalizeCell(True) Then Exit Sub
        HideModeless()

        ' Label names are "tabLabel" followed by the index, so the index starts at character 9.
        aText = Mid(lb.Name, 9)
        tabLabelNumber = safeIntVal(aText)
        If fnNb = tabLabelNumber Then Exit Sub
        tabIndexChange(tabLabelNumber)
    End Sub

    Private Sub DGV_DoubleClick(ByVal sender As Object, ByVal e As EventArgs) Handles MainGrid.DoubleClick
        waitMilliSeconds(1, False)    'just a little wait in order to let MainGrid.hit() function work properly.
        If WebBrowserTarget.Visible Or gridEditBox.Visible Then Exit Sub
        enterCellEdit()
    End Sub

    Private Sub DGV_SelectionChanged(sender As Object, e As EventArgs) Handles MainGrid.SelectionChanged
        ' Under Mono the grid moves its own current cell after the key handler: its move is put back on fnPtr.
        ' A click moves it too, also while a key's release went to a dialog: the click's cell stays.
        If isGridKeyDown Then
            ' A row change by the grid while a key is held, with one cell selected and no mouse
            ' button pressed, is put back on the row held in fnPtr(fnNb, 0).
            If MainGrid.SelectedCells.Count = 1 And MainGrid.CurrentCellAddress.Y <> fnPtr(fnNb, 0) And Control.MouseButtons = MouseButtons.None Then selectCell()
            Exit Sub
        End If
        If isGridBusy Then Exit Sub
        ' Swallows one event raised while blockEvents was set, for example during cell painting,
        ' and clears the flag.
        If blockEvents Then
            blockEvents = False
            Exit Sub
        End If
        If (WebBrowserSource.Visible Or gridEditBox.Visible) Then
            Dim savedBlockEvents As Boolean
            savedBlockEvents = blockEvents
            If MainGrid.Rows.Count > 0 Then
                ' While an editor is open, the selection is kept on the edited row; blockEvents
                ' stays True during selectCell so the events it raises are ignored, and its
                ' earlier value is restored afterwards.
                blockEvents = True
                If MainGrid.SelectedRows.Count > 0 Then
                    If Not MainGrid.SelectedRows(0).Index = fnPtr(fnNb, 0) Then selectCell()
                Else
                    selectCell()
                End If
                blockEvents = savedBlockEvents
                Exit Sub
            End If
        End If
        ' Normal selection changes are handed to dgvVerifySelectedLineColumn, which receives True.
        dgvVerifySelectedLineColumn(True)
        blockEvents = False
    End Sub

    ''' <summary>
    ''' Calls a script function in theBrowser's document and returns its result as a string, or ""
    ''' when the browser or document is missing, the script returns nothing or the call fails.
    ''' noReturnNeeded only appears in the debug report.
    ''' </summary>
    Public Function myInvokeScript(ByVal scriptName As String, ByVal theBrowser As WebBrowser, Optional noReturnNeeded As Boolean = False, Optional ByVal theParam As String = "") As String
        Dim res As String = ""
        Dim strObj As [Object]

        If theBrowser Is Nothing Then
            If isDebugger Then MsgBox("WebBrowserTarget object is nothing")
            Return ""
        Else
            If theBrowser.Document Is Nothing Then
                If isDebugger Then MsgBox("WebBrowserTarget.document is nothing")
                Return ""
            End If
        End If

        ' The parameter is passed as the InnerHtml of element "Arg" in theBrowser's document.
        ' InvokeScript gets no arguments.
        theBrowser.Document.GetElementById("Arg").InnerHtml = theParam
        If theBrowser Is Nothing Then
            If isDebugger Then MsgBox("WebBrowserTarget object is nothing")
            Return ""
        Else
            If theBrowser.Document Is Nothing Then
                If isDebugger Then MsgBox("WebBrowserTarget.document is nothing")
                Return ""
            End If
        End If

        Try
            strObj = theBrowser.Document.InvokeScript(scriptName)
            ' " nothing " stands for a null result in the debug report and is turned into ""
            ' before returning.
            If strObj Is Nothing Then
                res = " nothing "
            Else
                res = strObj.ToString
            End If
        Catch ex As Exception
            ' A script error is reported only in debug mode; res stays "" and is returned.
            If isDebugger Then MsgBox("Error invoking javascript: " & scriptName)
            Exit Try
        End Try
        debugReport("Javascript function " & scriptName & "() - With NoReturnNeeded: " & noReturnNeeded.ToString & " - With Param: [" & theParam & "] Returned: " & res, "")

        If res = " nothing " Then res = ""
        If res Is Nothing Then Return ""
        Return res
    End Function


#End Region

End Class
