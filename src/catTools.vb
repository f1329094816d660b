Imports System.Net, System.IO, System.Text, System.Threading.Thread, System.Convert, System.Text.RegularExpressions
Imports System.Security.Cryptography, System.Globalization, System.Threading

Partial Public Module catTool
    ' prepare for MT: a tag like <1> becomes <A1>, <B1> (space before), <C1> (space after) or <D1> (spaces on both sides)

    Public Function prepareTagsForMT(theSeg As String) As String
        ' Each marker pair is rewritten in place. For example, "x", a space, the opening marker,
        ' "1", the closing marker and "y" give blocType 1 (space before only), so Chr(65 + 1) =
        ' "B" and the tag becomes "<B1>"; after the padding below, the result is "x <B1> y".
        Dim e1, e4 As Integer : Dim blocType As Integer = 0
        Dim blocIsAllTagged As Boolean = False
        e1 = InStr(theSeg, lessThan)
        ' A segment with no opening marker is returned unchanged, untrimmed.
        If e1 = 0 Then
            Return theSeg
        End If

        e1 = InStr(theSeg, lessThan)

        While e1 > 0
            e4 = InStr(e1, theSeg, moreThan)
            blocType = 0
            If e4 > e1 And e4 < e1 + 4 Then
                If e1 > 1 Then
                    If Mid(theSeg, e1 - 1, 1) = " " Then blocType = 1
                End If
                If e1 < theSeg.Length Then
                    ' Mid returns "" past the end of the string, so a tag that ends the segment
                    ' never counts as having a space after it.
                    If Mid(theSeg, e4 + 1, 1) = " " Then
                        If blocType = 1 Then
                            blocType = 3
                        Else
                            blocType = 2
                        End If
                    End If
                End If
            End If
            ' Only the two markers are replaced, by "<" plus the letter and by ">"; the number
            ' between them is copied unchanged.
            If e4 > e1 Then theSeg = Mid(theSeg, 1, e1 - 1) & "<" & Chr(65 + blocType) & Mid(theSeg, e1 + 1, e4 - e1 - 1) & ">" & Mid(theSeg, e4 + 1)
            e1 = InStr(e1 + 1, theSeg, lessThan)
        End While

        ' Every tag is padded with a space on each side; the letter already records the original
        ' spacing, and restoreTagsAfterMT removes this padding again.
        If InStr(theSeg, "<") > 0 Then
            theSeg = Replace(theSeg, "<", " <")
            If InStr(theSeg, ">") > 0 Then theSeg = Replace(theSeg, ">", "> ")
        End If
        ' A single pass turns each pair of spaces into one, so an original space beside a tag plus
        ' the new padding ends up as one space.
        If InStr(theSeg, "  ") > 0 Then theSeg = Replace(theSeg, "  ", " ")
        Return theSeg.Trim
    End Function

    ''' <summary>
    ''' Changes the caller's string in place through ByRef.
    ''' </summary>
    Public Sub decodeU_encoded(ByRef theSeg As String)
        'treat \u003ca> and \u003c/a>
        theSeg = Replace(theSeg, "\u003c", "<")
        theSeg = Replace(theSeg, "\u003e", ">")

        Dim e0 As Integer
        e0 = InStr(theSeg, "\u")
        Do While e0 > 0
            Dim thisNumber As Integer = Val("&h" & Mid(theSeg, e0 + 2, 4))
            If Not thisNumber = 0 Then
                Mid(theSeg, e0, 6) = ChrW(thisNumber) & StrDup(5, Chr(5)) ' replacing with same length => job's done
            End If
            e0 = InStr(e0 + 4, theSeg, "\u")
        Loop
        theSeg = theSeg.Replace(Chr(5), "") ' removing as many Chr(5) as there was locations with \u....
    End Sub

    ''' <summary>
    ''' Reverses prepareTagsForMT on text returned from MT. For example, "x &lt;B1&gt; y" loses its
    ''' padding and becomes "x&lt;B1&gt;y", and the B then puts back a space before the marker: "x",
    ''' space, marker 1, "y".
    ''' </summary>
    Public Function restoreTagsAfterMT(theSeg As String) As String
        Dim e1, e4, numBloc, idxU As Integer : Dim seg As String = " "

        If InStr(1, theSeg, "{src", vbTextCompare) > 0 Then nonHtmlTags(theSeg, False)

        If InStr(1, theSeg, "\u", vbTextCompare) > 0 Then decodeU_encoded(theSeg)

        ' Wrapping <html> and </html> tags are removed with case-insensitive matching.
        If InStr(1, theSeg, "html>", vbTextCompare) > 0 Then
            ReplaceIfFound(theSeg, "<html>", "", vbTextCompare)
            ReplaceIfFound(theSeg, "</html>", "", vbTextCompare)
        End If
        e1 = 0
        ' Here e1 is only a flag. "&gt;" is unescaped only when at least one escaped marker tag
        ' was found, so other "&gt;" text is kept.
        If InStr(1, theSeg, "&lt;A", vbTextCompare) > 0 Then theSeg = Replace(theSeg, "&lt;A", "<A", , , vbTextCompare) : e1 = 1
        If InStr(1, theSeg, "&lt;B", vbTextCompare) > 0 Then theSeg = Replace(theSeg, "&lt;B", "<B", , , vbTextCompare) : e1 = 1
        If InStr(1, theSeg, "&lt;C", vbTextCompare) > 0 Then theSeg = Replace(theSeg, "&lt;C", "<C", , , vbTextCompare) : e1 = 1
        If InStr(1, theSeg, "&lt;D", vbTextCompare) > 0 Then theSeg = Replace(theSeg, "&lt;D", "<D", , , vbTextCompare) : e1 = 1
        If e1 = 1 Then theSeg = Replace(theSeg, "&gt;", ">", , , vbTextCompare)

        ' &nbsp; becomes the non-breaking space Chr(160), not a plain space.
        If InStr(1, theSeg, "&nbsp;", vbTextCompare) > 0 Then
            theSeg = Replace(theSeg, "&nbsp;", Chr(160), , , vbTextCompare)
        End If

        ' Removes the padding added before MT so that only the letter decides the spacing; this
        ' also removes spaces beside any other < or >.
        If InStr(1, theSeg, "> ", vbTextCompare) > 0 Then theSeg = Replace(theSeg, "> ", ">")
        If InStr(1, theSeg, " <", vbTextCompare) > 0 Then theSeg = Replace(theSeg, " <", "<")

        e1 = InStr(theSeg, "<")
        Do While e1 > 0
            e4 = InStr(e1, theSeg, ">")
            ' Only tags whose ">" is 3 or 4 characters after "<" qualify, which means one- or
            ' two-digit numbers. For "<A1>", Mid returns "1>" and Val gives 1; "<B12>" gives 12.
            ' Any other tag, or a number of 0, is left alone.
            If (e4 - e1 = 3 Or e4 - e1 = 4) Then numBloc = Val(Mid(theSeg, e1 + 2, 2)) Else numBloc = 0
            If numBloc > 0 Then
                Select Case Mid(theSeg, e1 + 1, 1)
                    Case "A"
                        ' String.Replace rewrites every identical copy of this tag text in the
                        ' segment, not only the one at e1.
                        theSeg = theSeg.Replace(Mid(theSeg, e1, e4 - e1 + 1), lessThan & numBloc & moreThan)
                    Case "B"
                        theSeg = theSeg.Replace(Mid(theSeg, e1, e4 - e1 + 1), seg & lessThan & numBloc & moreThan)
                    Case "C"
                        theSeg = theSeg.Replace(Mid(theSeg, e1, e4 - e1 + 1), lessThan & numBloc & moreThan & seg)
                    Case "D"
                        theSeg = theSeg.Replace(Mid(theSeg, e1, e4 - e1 + 1), seg & lessThan & numBloc & moreThan & seg)
                End Select
            End If
            e1 = InStr(e1 + 3, theSeg, "<")
        Loop

        ' Markers numbered 0 are deleted; doubled spaces left by the B, C and D rebuilds are then
        ' reduced in one pass.
        ReplaceIfFound(theSeg, lessThan & "0" & moreThan, "", vbBinaryCompare)
        If InStr(theSeg, "  ") > 0 Then theSeg = theSeg.Replace("  ", " ")

        Return Trim(theSeg)
    End Function

    ''' <summary>
    ''' Returns the inner HTML of the element with id "seg". It returns "" when the document, the
    ''' element or its HTML is missing, or when reading throws. Unless keepParagraphs is set,
    ''' ListReplace is given a list that pairs &amp;nbsp;, &amp;lt;, &amp;gt;, &lt;p&gt;,
    ''' &lt;/p&gt;, &lt;br&gt; and &lt;br/&gt; with replacements.
    ''' </summary>
    Public Function getBrowserHTML(ByVal thisBrowser As WebBrowser, Optional ByVal keepParagraphs As Boolean = False) As String
        If thisBrowser.Document Is Nothing Then Return ""
        Dim seg As String = ""
        If thisBrowser.Document.GetElementById("seg") Is Nothing Then Return ""
        If thisBrowser.Document.GetElementById("seg").InnerHtml Is Nothing Then Return ""
        Try
            seg = thisBrowser.Document.GetElementById("seg").InnerHtml
            If Not keepParagraphs Then
                ListReplace(seg, ",&nbsp;: ,&lt;:<,&gt;:>,<p>:,</p>:,<br>:,<br/>:,:", vbTextCompare)
            End If
            Return seg
        Catch ex As Exception
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' ACcache stores each entry as a space, the text and a tab. The duplicate check looks for a
    ''' space plus the text, ignoring case, so a text that is the start of an earlier entry also
    ''' counts as present.
    ''' </summary>
    Public Sub addToAC(strU As String)
        Dim originU As String = ""

        originU = strU
        If ACcache.IndexOf(" " & strU, 0, StringComparison.OrdinalIgnoreCase) > -1 Then Exit Sub
        ACcache = ACcache & " " & strU & vbTab

        If strU.IndexOf("<") = 0 Then
            ' The leading tab makes Split yield an empty first cell, so the text lands in column 1
            ' and any tab-separated parts go to later columns; showPopup sizes column 0.
            Solnorix.DataGridView1.Rows.Add(Split(vbTab & strU, vbTab))
        Else
            If strU.IndexOf(gloArrow) > -1 Then
                Solnorix.DataGridView1.Rows.Add(Split(vbTab & strU, vbTab))
            Else
                ' if they are double height, we may need to cut the seg down if it's too long:
                If acDoubleHeight = 3 And acListType = 1 Then
                    ' For example, with charsPerLineInPopup 40, a 95-character entry shows as its
                    ' first 80 characters plus "…".
                    If strU.Length > charsPerLineInPopup * 2 Then strU = Mid(strU, 1, CInt(charsPerLineInPopup * 2)) & "…"
                End If
                Solnorix.DataGridView1.Rows.Add(Split(vbTab & strU, vbTab))
            End If
        End If
        ' The Tag always keeps the untruncated text; showPopup measures widths and builds the
        ' display text from it.
        Solnorix.DataGridView1.Rows(Solnorix.DataGridView1.Rows.Count - 1).Tag = originU
    End Sub

    ''' <summary>
    ''' With acListType 2 (glossary), the grid is placed at webCursor. Other lists sit below the
    ''' target browser, and acDoubleHeight picks the layout: 1 is a single line, 2 wraps within the
    ''' target area, and 3 wraps across source and target. With no rows, the grid is hidden and
    ''' acListType is reset to 0.
    ''' </summary>
    Public Sub showPopup(ACidx As Integer)
        If autoMode Then Exit Sub
        Dim colorSafety As Integer
        Dim textTyped As String = ""
        Dim maxBoxRight, tmpVal, rCount, excelGeometry As Integer
        Dim strMax As String = "W" : Dim maxPixelsPix As Size

        With Solnorix.DataGridView1

            If .Rows.Count < 1 Then
                Solnorix.ToolStripStatusLabel1.Text = "" : Solnorix.makeGridView1Visible(False) : acListType = 0 : Exit Sub
            Else
                If acListType = 2 Then ' glossary lists
                    .Columns(1).DefaultCellStyle.ForeColor = Color.DarkBlue
                    If catShowNumbers Then colorSafety = reZoom(26) Else colorSafety = reZoom(4)
                    strMax = "W"
                    ' Finds the longest column-1 text; starting from "W" means the measured string
                    ' is never empty.
                    For tmpVal = 0 To .Rows.Count - 1
                        textTyped = .Rows(tmpVal).Cells(1).Value.ToString
                        If textTyped Is Nothing Then textTyped = ""
                        If textTyped.Length > strMax.Length Then strMax = textTyped
                    Next tmpVal

                    maxPixelsPix = Solnorix.getTestSize(strMax, Solnorix.gridLabelTestSize, Solnorix.WebBrowserTarget.Width + 2, 600)
                    maxBoxRight = maxPixelsPix.Width + colorSafety + 6

                    ' Shifts the box left so its right edge stays within the target browser, then
                    ' keeps it at least 2 pixels from the left.
                    If (webCursor.X + maxBoxRight) > (Solnorix.WebBrowserTarget.Left + Solnorix.WebBrowserTarget.Width) Then webCursor.X = (Solnorix.WebBrowserTarget.Left + Solnorix.WebBrowserTarget.Width) - maxBoxRight
                    If webCursor.X < 2 Then webCursor.X = 2

                    .Left = webCursor.X : .Top = webCursor.Y

                    Solnorix.DataGridView1.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.False
                Else
                    ' Assigning to an Integer rounds the result: gridFontSize 10 gives 28, and the
                    ' 1.1 factor for remote TM turns that into 30.8, stored as 31.
                    colorSafety = 28 * gridFontSize / 10
                    If catRemoteTMactive Then colorSafety *= 1.1
                    If Solnorix.tButton10.Visible Then colorSafety *= 1.6

                    .Top = Solnorix.WebBrowserTarget.Top + Solnorix.WebBrowserTarget.Height + 8
                    ' pixels per character size
                    If pixelsPerCharInPopup < 0.1 Then
                        ' Measured once and cached in pixelsPerCharInPopup as the sample's pixel
                        ' width divided by its length. The value is raised to 6 if under 5 and
                        ' multiplied by 2.2 when typeOfSourceLanguage is 3; charsPerLineInPopup is
                        ' then the source browser width less 58, divided by it.
                        textTyped = "This long string is testing the mean horizontal number of pixels per character in the AUTOCOMPLETE drop-down. It's a rough estimate to keep AutoComplete from wrapping too much."
                        Solnorix.gridLabelTestSize.Font = Solnorix.DataGridView1.DefaultCellStyle.Font
                        tmpVal = Solnorix.getTestSize(textTyped, Solnorix.gridLabelTestSize, 3800, 600).Width
                        pixelsPerCharInPopup = tmpVal / textTyped.Length
                        If pixelsPerCharInPopup < 5 Then pixelsPerCharInPopup = 6
                        If typeOfSourceLanguage = 3 Then pixelsPerCharInPopup *= 2.2
                        charsPerLineInPopup = (Solnorix.WebBrowserSource.Width - 58) / pixelsPerCharInPopup
                    End If

                    ' widest text in the list
                    tmpVal = 0
                    For rCount = 0 To Solnorix.DataGridView1.Rows.Count - 1
                        ' Counts the characters after the first Chr(3) in the row's Tag; with no
                        ' Chr(3), InStr returns 0 and the whole Tag counts. Pixels are estimated
                        ' as that count times pixelsPerCharInPopup times 1.2.
                        excelGeometry = Solnorix.DataGridView1.Rows(rCount).Tag.ToString.Length - InStr(Solnorix.DataGridView1.Rows(rCount).Tag.ToString, Chr(3))
                        maxBoxRight = excelGeometry * pixelsPerCharInPopup * 1.2
                        If maxBoxRight > tmpVal Then tmpVal = maxBoxRight
                    Next

                    acDoubleHeight = 1 ' aka 1 line by default; is switched to two, if necessary
                    maxBoxRight = Solnorix.WebBrowserTarget.Width - 20
                    If tmpVal > maxBoxRight Then
                        acDoubleHeight = 2
                    End If

                    ' When fnPtr(fnNb, 10) is 0, the grid aligns with MainGrid, past its numbers
                    ' column when that column is shown.
                    If fnPtr(fnNb, 10) = 0 Then
                        If catShowNumbers Then tmpVal = Solnorix.MainGrid.Columns(0).Width Else tmpVal = 0
                        .Left = Solnorix.MainGrid.Left + tmpVal + 3
                        maxBoxRight = Solnorix.WebBrowserTarget.Width - 8
                        If acDoubleHeight > 1 Then Solnorix.DataGridView1.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
                    Else
                        ' Example: target 500 and source 600 pixels wide, colorSafety 28, so the
                        ' limit is 524. A widest row of 1060 exceeds 1048 with 3 rows, so level 3
                        ' is tried; 1060 stays under the combined 1094, so level 3 stands. A
                        ' widest row of 1100 exceeds 1094 but not 2188, so it drops back to 2.
                        maxBoxRight = Solnorix.WebBrowserTarget.Width + colorSafety - 4
                        If tmpVal > maxBoxRight Then
                            acDoubleHeight = 2
                            If tmpVal > maxBoxRight * 2 Then
                                ' Level 3 is only considered when there are fewer than five rows.
                                If Solnorix.DataGridView1.Rows.Count < 5 Then acDoubleHeight = 3
                            End If
                        End If
                        If acDoubleHeight = 3 Then
                            maxBoxRight = Solnorix.WebBrowserSource.Width + Solnorix.WebBrowserTarget.Width - 6
                            If tmpVal > maxBoxRight Then
                                acDoubleHeight = 2
                                If tmpVal > maxBoxRight * 2 Then
                                    If Solnorix.DataGridView1.Rows.Count < 5 Then acDoubleHeight = 3
                                End If
                            End If
                        End If
                        If acDoubleHeight = 3 Then
                            Solnorix.DataGridView1.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
                            .Left = Solnorix.WebBrowserSource.Left + 3
                            maxBoxRight = Solnorix.WebBrowserSource.Width + Solnorix.WebBrowserTarget.Width - 6
                        Else
                            maxBoxRight = Solnorix.WebBrowserTarget.Width + colorSafety - 4
                            ' Starting colorSafety pixels left of the target browser, with column
                            ' 0 that wide, makes column 1 begin 2 pixels inside the target
                            ' browser.
                            .Left = Solnorix.WebBrowserTarget.Left - colorSafety + 2
                            Solnorix.DataGridView1.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True
                        End If
                    End If
                End If

                If maxBoxRight < 10 Then maxBoxRight = 10
                .Width = maxBoxRight

                textTyped = .Rows(0).Cells(1).Value.ToString
                If textTyped Is Nothing Then textTyped = ""

                ' A first row that starts with the marker turns column 1 red only in glossary
                ' lists; in other lists, the colour is then left as it was.
                If InStr(textTyped, lessThan) = 1 Then
                    If Not .Columns(1).DefaultCellStyle.ForeColor = Color.Red And acListType = 2 Then .Columns(1).DefaultCellStyle.ForeColor = Color.Red
                Else
                    If Not .Columns(1).DefaultCellStyle.ForeColor = Color.DarkBlue Then .Columns(1).DefaultCellStyle.ForeColor = Color.DarkBlue
                End If

                If acListType = 2 Then ' glossary lists
                    .Columns(0).Visible = False
                    .Columns(1).Width = maxBoxRight - 2
                Else
                    .Columns(0).Visible = True
                    .Columns(0).Width = colorSafety
                    .Columns(1).Width = maxBoxRight - colorSafety - 2

                    If acDoubleHeight > 1 Then
                        maxBoxRight = maxBoxRight - colorSafety

                        ' Characters that fit in acDoubleHeight lines of the text column, minus 5.
                        ' For example, 400 pixels at 8 per character over 2 lines gives 100, then
                        ' 95.
                        maxCharInAC = maxBoxRight / pixelsPerCharInPopup * acDoubleHeight
                        maxCharInAC -= 5
                        For tmpVal = 0 To .Rows.Count - 1
                            ' A row showing the "Waiting for server…" placeholder uses that text
                            ' instead of its Tag, and the text is written back into the Tag.
                            If .Rows(tmpVal).Cells(1).Value.ToString.IndexOf("Waiting for server…") > -1 Then
                                textTyped = "Waiting for server…"
                            Else
                                textTyped = .Rows(tmpVal).Tag.ToString
                            End If
                            If textTyped Is Nothing Then textTyped = ""
                            .Rows(tmpVal).Tag = textTyped
                            ' The displayed text is the part after the first Chr(3) and before the
                            ' first Chr(2); with no Chr(3), it starts at the first character.
                            textTyped = Mid(textTyped, InStr(textTyped, Chr(3)) + 1)
                            If InStr(textTyped, Chr(2)) > 0 Then textTyped = Mid(textTyped, 1, InStr(textTyped, Chr(2)) - 1)
                            ' With wrapping on, entries shorter than one line get line breaks
                            ' appended (two at level 3) so they span several lines; longer entries
                            ' are cut to maxCharInAC plus "…".
                            If textTyped.Length < maxBoxRight / pixelsPerCharInPopup Then
                                If acDoubleHeight = 3 Then textTyped &= vbCrLf
                                .Rows(tmpVal).Cells(1).Value = textTyped & vbCrLf
                            Else
                                If textTyped.Length < maxCharInAC Then
                                    .Rows(tmpVal).Cells(1).Value = textTyped
                                Else
                                    .Rows(tmpVal).Cells(1).Value = Mid(textTyped, 1, maxCharInAC) & "…"
                                End If
                            End If
                        Next
                    End If
                End If
                .FirstDisplayedScrollingRowIndex = 0

                .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
                .AutoResizeRows()

                ' Height is 4 plus the auto-sized row heights, and never less than 24 pixels.
                rCount = 4
                For tmpVal = 0 To .Rows.Count - 1
                    rCount += .Rows(tmpVal).Height
                Next
                If rCount < 24 Then rCount = 24

                .Height = rCount

                Solnorix.makeGridView1Visible(True)

                ' Then, the statusbar if source is TM
                If acDoubleHeight > 0 And acListType = 1 Then
                    ' For TM lists, the status bar shows the first row's Tag up to its first
                    ' Chr(3); with no Chr(3), 999 lets Mid take up to 998 characters.
                    tmpVal = InStr(.Rows(0).Tag.ToString, Chr(3))
                    If tmpVal = 0 Then tmpVal = 999

                    Solnorix.ToolStripStatusLabel1.Text = Mid(.Rows(0).Tag.ToString, 1, tmpVal - 1)

                    statusBarIsTM = True
                Else
                    Solnorix.ToolStripStatusLabel1.Text = ""
                End If
            End If
        End With
        ' Reached only when the grid has been shown; the empty-list path exits earlier.
        Solnorix.setActiveControl()
        Solnorix.DataGridView1.BringToFront()
    End Sub

    ' Function pasteTextAtCursor called by AUTOCOMPLETE BAR. Pasting the selected segment or character string at cursor
    Public Sub pasteTextAtCursor(textToBePasted As String)
        ' In TM lists (acListType 1), the whole target segment is replaced by the entry converted
        ' to HTML. Other lists insert at the caret, after handling the root word the user has
        ' already typed.
        Dim blocStart As Integer = 1, st As String = "", rootWordFound As Boolean = False

        ' Does nothing while blockEvents is set; the insert path below sets it and does not clear
        ' it.
        If textToBePasted Is Nothing Or blockEvents Then Exit Sub
        If textToBePasted.Length < 1 Then Exit Sub
        If acListType = 1 Then
            If textToBePasted.IndexOf("Waiting for server…") > -1 Then Exit Sub
            webTargetSegmentHTML = tagXLIFFSegment_To_HTML(textToBePasted, 100, editorHTMLforecolor, webTargetBackHTMLcolor, False)
            writeIntoWebTarget(webTargetSegmentHTML)
        Else
            If autoCompleteRootWord.Length < 1 Then Exit Sub
            Solnorix.makeGridView1Visible(False)
            blockEvents = True
            ' Refreshes the root word from the text left of the caret: truncateStr cuts it at
            ' "(!§", and then only what follows the last space is kept.
            st = Solnorix.myInvokeScript("textLeftOfCaret", Solnorix.WebBrowserTarget, False, "")
            If Len(st) > 0 Then
                autoCompleteRootWord = st
                truncateStr(autoCompleteRootWord, "(!§", vbBinaryCompare, 0)
                blocStart = InStrRev(Trim(autoCompleteRootWord), " ")
                autoCompleteRootWord = Mid(autoCompleteRootWord, blocStart + 1)
            End If

            blocStart = Len(autoCompleteRootWord)
            ' We suppose that users don't want the typed root word to be replicated in the target
            If InStr(1, autoCompleteRootWord, Mid(textToBePasted, 1, blocStart), vbTextCompare) = 1 Then rootWordFound = True

            ' Runs once per root-word character. Root "tra" and entry "translation" match ignoring
            ' case, so three characters are dropped and "nslation" is pasted; with root "trx",
            ' three characters before the caret are deleted and the full entry is pasted.
            For blocStart = 1 To autoCompleteRootWord.Length
                If InStr("*/<", autoCompleteRootWord) > 0 And textToBePasted.IndexOf(lessThan) > -1 Then
                    blocStart = safeIntVal(Mid(textToBePasted, 2))
                    textToBePasted = getWholeTagHTML(webSourceSegmentHTML, blocStart) ' webSourceSegmentHTML is global var
                    Solnorix.myInvokeScript("deleteOneCharBack", Solnorix.WebBrowserTarget, False, "")
                    Exit For
                Else
                    If Len(textToBePasted) < 1 Or Len(autoCompleteRootWord) < 1 Then Exit For
                    If Not rootWordFound Then
                        Solnorix.myInvokeScript("deleteOneCharBack", Solnorix.WebBrowserTarget, False, "")
                    Else
                        textToBePasted = Mid(textToBePasted, 2)
                    End If
                End If
            Next blocStart
            ' Inserts through the target browser's pasteHtmlAtCaret script, after which
            ' oldQAtarget is cleared.
            st = Solnorix.myInvokeScript("pasteHtmlAtCaret", Solnorix.WebBrowserTarget, False, textToBePasted)
            If isDebugger Then
                Solnorix.debuggingMessage(getBrowserHTML(Solnorix.WebBrowserTarget, False))
            End If
            oldQAtarget = ""
        End If
    End Sub

    ''' <summary>
    ''' Returns the whole HTML tag in webSourceSegmentHTML around the first match of theTag,
    ''' prefixed by a space, or "" if there is none. It steps back to the nearest "&lt;" and forward
    ''' to the next "&gt;"; theTag "t1" in a&lt;span id="t1"&gt;b gives " &lt;span id="t1"&gt;".
    ''' </summary>
    Public Function getTagFromSource(theTag As String) As String
        Dim tagStart As Integer
        Dim tagEnd As Integer = 0
        tagStart = InStr(webSourceSegmentHTML, theTag)
        If tagStart > 0 Then
            tagStart = InStrRev(webSourceSegmentHTML, "<", tagStart)
            If tagStart > 0 Then tagEnd = InStr(tagStart, webSourceSegmentHTML, ">")
            If tagEnd > tagStart And tagStart > 0 Then
                Return " " & Mid(webSourceSegmentHTML, tagStart, tagEnd - tagStart + 1)
            End If
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Writes a new glossary file for the current whichGlo: the header from makeTXTheader, then one
    ''' sample entry of three tab-separated columns. fnPtr(fnNb, 6) is 1 only while the file is
    ''' being written.
    ''' </summary>
    Public Sub createDefaultGlo()
        fileName(fnNb, 0) = makeFileName(catGlossaryFile(whichGlo))
        openBinaryFile(True)
        fnPtr(fnNb, 6) = 1
        Dim stuffToWrite As String = makeTXTheader()
        stuffToWrite &= vbCrLf & "New glossary entry" & vbTab &
            "Nouvelle entrée de glossaire" & vbTab & "This is a sample glossary" & vbCrLf
        writeBinaryText(0, stuffToWrite, False)
        closeBinaryFile()
        fnPtr(fnNb, 6) = 0
    End Sub

    ''' <summary>
    ''' Loads the glossary into CatGloContent(whichGlo) and exits without change when no file name
    ''' is returned. CatGloIndex is a lowercased copy in which each LF becomes CR, so a CRLF line
    ''' end turns into two CRs.
    ''' </summary>
    Public Sub openCatGlo()
        Dim tmpS As String = getGlossaryFileName()
        If Len(tmpS) < 1 Then Exit Sub
        readFileIntoString(tmpS, CatGloContent(whichGlo), "")
        Dim zCount As Integer = 0
        ' The body runs exactly twice (zCount 1, then 2), repeating both collapses so that runs
        ' shortened by the first pass are reduced again.
        Do
            ReplaceIfFound(CatGloContent(whichGlo), vbCrLf & vbCrLf, vbCrLf, vbBinaryCompare)
            ReplaceIfFound(CatGloContent(whichGlo), vbTab & vbTab & vbTab & vbTab, vbTab & vbTab, vbBinaryCompare) ' in case of 2 empty cols in lines
            zCount += 1
        Loop Until zCount > 1
        StripMultipleSpaces(CatGloContent(whichGlo)) ' needed with some big glossaries

        If Len(CatGloContent(whichGlo)) > 0 Then CatGloIndex(whichGlo) = Replace(CatGloContent(whichGlo).ToLower, vbLf, vbCr)
        ' An index shorter than 2 characters is replaced by three spaces, so the index is never
        ' empty.
        If Len(CatGloIndex(whichGlo)) < 2 Then CatGloIndex(whichGlo) = "   "
    End Sub
End Module
