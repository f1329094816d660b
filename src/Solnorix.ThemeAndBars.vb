Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ' ======================================================================================
    ' Subroutine: setAddressBar
    ' Purpose   : sets the path of the project file in the address box, under the menubar
    ' Caller    : startMe subroutine, and others
    ' Calls     : none
    ' ======================================================================================
    Public Sub setAddressBar(Optional bObfuscate As Boolean = False)
        Dim s As String = "", firstChar As String = "", poss As Integer = 0, i As Integer
        Dim bPaused As Boolean
        Dim pseudoFolder As String = ""

        ' s is read before fileName(fnNb, 0) may be blanked below. When that entry is shorter than
        ' two characters, pseudoFolder is shown instead.
        s = fileName(fnNb, 0)   ' path string
        If modelessFormRunning = 5 Then bObfuscate = False
        For poss = 0 To 5
            ' Entries containing "@" and entries of three characters or fewer are skipped. The
            ' first qualifying entry of the six wins.
            If Len(fileName(poss, 0)) > 3 And InStr(fileName(poss, 0), "@") = 0 Then      ' test whether strings are of filenames like *.tfs (3chars + "filetype")
                firstChar = UCase(Mid(fileName(poss, 0), 1, 1))
                Exit For
            End If
        Next
        ' InStr gives 0 for a character not in the list, and 1 for "-" or an empty string. So
        ' digits, punctuation and "-" are dropped, and only a space or A to Z is kept.
        If InStr("- ABCDEFGHIJKLMNOPQRSTUVWXYZ", firstChar) < 2 Then firstChar = ""   ' this is an index to the first letter of each recent project file and should not go below "C'', therefore the initials are ignored
        If Len(firstChar) < 1 Then firstChar = UCase(Mid(applicationDir, 1, 1))   'then use the very first character of the application directory path, or
        If Len(firstChar) < 1 Then firstChar = UCase(Mid(CurDir, 1, 1))   'then use the very first character of the root directory path
        pseudoFolder = "Open a local file, drag-drop a file, or enter a WFS connection."
        If fileName(fnNb, 0).Length < 2 Then    ' recent project has not been set
            If addressBox.AutoCompleteCustomSource.Count > 0 Then
                ' Mid(pseudoFolder, 2) drops the capital "O", so the hint reads " Type C to list
                ' files, or open a local file, ...".
                pseudoFolder = " Type " + firstChar + " to list files, or o" + Mid(pseudoFolder, 2)
            End If
            ToolTip1.SetToolTip(addressBox, pseudoFolder)
            ' Blanked so that the placeholder text replaces s at the end of this Sub.
            fileName(fnNb, 0) = ""      ' init text here is a tooltip for empty addressBox.Text
        Else
            ToolTip1.SetToolTip(addressBox, "To reset/refresh languages and settings, press Enter here")
        End If

        ' keep this UI section in English, to prevent errors due to inverted path? e.g. >> target to the >>
        If InStr(s, "://") = 0 Then    ' s is a local file
            ' Example: a grid 960 px wide gives 960 / 2 / 6 = 80, which is clamped to 70. In OTM
            ' mode it is 80 * 0.8 = 64. The clamp runs after that factor, so the limit is always
            ' 40 to 70.
            poss = CInt((MainGrid.Width / 2) / 6) ' number of characters allowed, roughly, because 6 is approx. width of 1 character in small font
            If fnPtr(fnNb, 3) = 5 Then poss = CInt(poss * 0.8) ' OTM fonts are bigger.
            If poss > 70 Then poss = 70
            If poss < 40 Then poss = 40
            i = InStrRev(s, folderSeparator)
            If i > 0 Then s = Mid(s, 1, i - 1)  ' show only folder path. If file content has a language change, it is ridiculous to show the ISO codes in the path
            If s.Length > poss Then
                poss = CInt(poss / 2)
                ' Example with poss 70: poss becomes 35, and the result is the first 35
                ' characters, "...", then the last 36 characters, because Mid starts at Length -
                ' 35.
                s = Mid(s, 1, poss) + "..." + Mid(s, s.Length - poss)
            End If

            ' filename for non-local files
        Else  ' Is it a URL - display all chars up to colon - then colon '... '
            poss = InStr(s, "@")
            i = InStr(8, s, ":")
            If poss > 0 And bObfuscate Then
                ' Finds the portion between i and @, and replaces it with five asterisks
                If i > poss Then i = poss
                If i > 0 And poss > i Then s = Replace(s, Mid(s, i, poss - i), ":" + StrDup(5, "*"))
            End If
        End If

        ' The earlier blockEvents value is restored at the end rather than cleared, so a caller
        ' that had already blocked events keeps them blocked.
        bPaused = blockEvents
        blockEvents = True
        If InStr(s, "\\\") > 0 Then s = ""   ' false positive!!

        If bObfuscate Or poss = 0 Then
            ' -1 marks a file with more than five columns but no language codes. It forces the
            ' retry hint below.
            If nbrColumns(fnNb) > 5 And (flObject(fnNb).bSourceLang.Length + flObject(fnNb).bTargetLang.Length) = 0 Then poss = -1
            If Len(s) > 1 Then
                If flObject(fnNb).bStatus < -1 Or poss = -1 Then
                    s = s + StrDup(3, " ") + "Click here, press Enter to retry."
                Else
                    ' Add language info. Source language codes beginning with "-" or containing "xx" are left out.
                    If flObject(fnNb).bSourceLang.Length > 1 And InStr(1, flObject(fnNb).bSourceLang, "xx", CompareMethod.Text) = 0 And InStr(flObject(fnNb).bSourceLang, "-") <> 1 Then
                        s = s + StrDup(5, " ") + flObject(fnNb).bSourceLang + " > " + flObject(fnNb).bTargetLang
                    End If
                End If
            End If
        End If

        If Len(fileName(fnNb, 0)) < 2 Then s = pseudoFolder
        addressBox.Text = s
        If Not bObfuscate Then modelessFormRunning = 5  ' preempt additional updating until user has typed in the first Enter key
        blockEvents = bPaused
    End Sub

    ' ======================================================================================
    ' Subroutine: setGridColor
    ' Purpose   : Sets the theme colors, the grid fonts and the HTML body style
    ' ======================================================================================
    Public Sub setGridColor()  ' called only if theme changes, never from within currentTheme.vb
        ' These defaults run before the Select. Theme 2 keeps every editor colour set here. A
        ' currentTheme other than 0, 1 or 2 leaves the grid, tab and dialog colours at their
        ' previous values.
        DataGridView2.DefaultCellStyle.BackColor = Color.Cornsilk
        DataGridView2.DefaultCellStyle.ForeColor = Color.DarkBlue
        concordanceGrayColor = Color.FromArgb(255, 120, 120, 120)
        editorBackgroundColor = Color.White
        editorSourceColorBack = Color.Azure 'old mac default looked exactly like that
        editorTarget0ColorBack = Color.FromArgb(255, 225, 254, 225) ' greenish
        editorTargetFuzzyColorBack = Color.AntiqueWhite
        editorTarget100ColorBack = Color.FromArgb(255, 225, 254, 225)
        editorTextForeColor = Color.Black
        sourceTerminologyColor1 = Color.Turquoise ' for OTM TM entries
        sourceTerminologyColor2 = Color.LawnGreen ' for native PT TM entries
        textForeColorRed = Color.Red
        Select Case currentTheme
            Case 1
                editorBackgroundColor = Color.Black
                editorSourceColorBack = Color.FromArgb(255, 30, 30, 110)
                editorTarget0ColorBack = Color.FromArgb(255, 30, 30, 30)   ' greyish
                editorTargetFuzzyColorBack = Color.FromArgb(255, 80, 70, 10)
                editorTarget100ColorBack = Color.FromArgb(255, 10, 50, 10)
                editorTextForeColor = Color.White
                sourceTerminologyColor1 = Color.Blue
                sourceTerminologyColor2 = Color.DarkGreen
                concordanceGrayColor = Color.LightGray
                idleTabBackColor = Color.Black
                gridBackColor = Color.Black
                gridSelectedBackground = Color.FromArgb(40, 40, 120)
                gridSelectionBackColor = Color.FromArgb(255, 230, 230, 230)  ' for selection highlight
                gridSelectionForeColor = Color.Black
                gridSelectedTextColor = Color.Black
                gridTextColor = Color.White
                selectedTabBackColor = Color.FromArgb(80, 80, 80)
                UItextColor = Color.FromArgb(230, 230, 230)
                highlightedTextBackground = Color.DarkGoldenrod
                MainGrid.ColumnHeadersDefaultCellStyle.BackColor = Color.Silver
                MainGrid.ColumnHeadersDefaultCellStyle.ForeColor = Color.Black
                buttonBackColor = Color.Black
                dialogFormBackColor = Color.FromArgb(70, 70, 70)
                dialogControlBackColor = Color.Black
                dialogInputForeColor = Color.White
                dialogInputBackColor = Color.Black
                scrollButtonColor = Color.Black
                textForeColorRed = Color.Yellow
            Case 2
                idleTabBackColor = Color.Beige
                selectedTabBackColor = Color.Bisque
                gridBackColor = Color.Wheat
                gridSelectedBackground = Color.LightBlue
                gridSelectionForeColor = Color.White
                gridSelectionBackColor = Color.DarkOliveGreen
                gridSelectedTextColor = Color.White
                gridTextColor = Color.FromArgb(80, 0, 0)
                UItextColor = Color.DarkRed
                highlightedTextBackground = Color.DarkGoldenrod
                MainGrid.ColumnHeadersDefaultCellStyle.BackColor = Color.AntiqueWhite
                MainGrid.ColumnHeadersDefaultCellStyle.ForeColor = Color.DarkRed
                buttonBackColor = Color.DarkKhaki
                dialogFormBackColor = Color.Wheat
                dialogControlBackColor = Color.Chocolate
                dialogInputForeColor = Color.White
                dialogInputBackColor = Color.FromArgb(110, 38, 14)
                scrollButtonColor = Color.DarkKhaki
            Case 0       ' default white
                gridSelectedBackground = Color.FromArgb(180, 220, 220)
                gridBackColor = Color.White
                gridSelectionBackColor = Color.FromArgb(220, 220, 220)
                gridSelectionForeColor = Color.Black
                gridSelectedTextColor = Color.Black
                gridTextColor = Color.Black
                selectedTabBackColor = Color.FromArgb(208, 208, 208)
                idleTabBackColor = Color.White
                UItextColor = Color.FromArgb(50, 50, 50)
                highlightedTextBackground = Color.Yellow
                MainGrid.ColumnHeadersDefaultCellStyle.BackColor = Color.Black
                MainGrid.ColumnHeadersDefaultCellStyle.ForeColor = Color.Azure
                scrollButtonColor = Color.FromArgb(95, 95, 95)  ' normally the same as selectedTabBackColor, but could be black
                buttonBackColor = Color.FromArgb(245, 245, 245) ' not secondary dialogs! (saveOTM, modelessUI, receiveMT... ; chk setModelessColor Sub
                ' Copies selectedTabBackColor, so it must follow that assignment. The
                ' dialogControlBackColor line in turn copies this one.
                dialogFormBackColor = selectedTabBackColor
                dialogInputForeColor = Color.Black
                dialogInputBackColor = Color.White
                dialogControlBackColor = dialogFormBackColor
        End Select

        ' Below is a composite hex code for stylesheets: background color concatenated with font color
        editorHTMLforecolor = htmlColor(editorTextForeColor)    ' e.g. for the WebBrowserTarget
        webSourceTerminology1 = String.Format("#{0:X2}{1:X2}{2:X2}", sourceTerminologyColor1.R, sourceTerminologyColor1.G, sourceTerminologyColor1.B) + "; color:" + editorHTMLforecolor
        webSourceTerminology2 = String.Format("#{0:X2}{1:X2}{2:X2}", sourceTerminologyColor2.R, sourceTerminologyColor2.G, sourceTerminologyColor2.B) + "; color:" + editorHTMLforecolor

        ' The following setting of font makes it faster to work on the grid.
        If fnPtr(fnNb, 3) = 5 Then   '-------------------  OTM value
            gridFont = New Font(gridFontName, gridFontSize, FontStyle.Regular)
            catFont = New Font(gridFontName, gridFontSize, FontStyle.Regular)
        Else
            gridFont = New Font(gridFontName, gridFontSize, FontStyle.Regular)
            catFont = New Font(gridFontName, gridFontSize, FontStyle.Regular)
        End If

        ' The style attribute opened with Chr(34) here stays open until the font-family part is
        ' appended. Anything added in between must keep the "; name:value" form.
        bodyHTML = "<body style=" + Chr(34) + "background-color:" + String.Format("#{0:X2}{1:X2}{2:X2}", gridBackColor.R, gridBackColor.G, gridBackColor.B) + "; color:" + String.Format("#{0:X2}{1:X2}{2:X2}", gridTextColor.R, gridTextColor.G, gridTextColor.B)
        Dim fs As String    ' font size
        If isMacMode Then
            ' fs is a String, so the CInt result is converted implicitly. CInt rounds halves to
            ' even: size 9 gives 13.5 -> 14, and size 11 gives 16.5 -> 16.
            fs = CInt(gridFontSize * 1.5)
        Else
            fs = CInt(gridFontSize * 1.4)
        End If
        ' Theme 0 example: <body style="background-color:#FFFFFF; color:#000000; font-size:14px;
        ' font-family:...;">.
        bodyHTML = bodyHTML + "; font-size:" + fs + "px; font-family:'Tahoma','Segoe UI','Geneva','Arial','Helvetica','Microsoft Sans Serif','Verdana';" + Chr(34) + ">" ' if these single quotes are missing, the font size of the entire grid becomes huge!
        htmlHeader = catEditorHead

        setGridColorsAndFont(MainGrid)
        ' Shares the same Font instance as gridFont.
        DataGridView3.DefaultCellStyle.Font = gridFont  ' set the same as the main grid
        ' The suggestion list keeps its colors and font, but its auto-sized rows need the main grid's mend under Mono.
        padAutoSizedRows(DataGridView1)

        DataGridView2.DefaultCellStyle.Font = New Font(uiFontName, uiFontSize, FontStyle.Regular)
        DataGridView2.ColumnHeadersDefaultCellStyle.Font = New Font(uiFontName, uiFontSize, FontStyle.Regular)

        ' Hex codes for HTML markup
    End Sub

    ' ======================================================================================
    ' Function : getTestSize
    ' Variables:
    '          : (in) theText: text to be measured; (in) thisControl: the containing control.
    ' Purpose  : Adjust a given control's size to fit the text in it
    ' Returns  : The size needed for the control to fit all text in it
    ' ======================================================================================
    Public Function getTestSize(theText As String, thisControl As Label, Optional maximumWidth As Integer = -1, Optional maximumHeight As Integer = 600) As Size
        ' Given a string and a control, return the size needed for the control.
        ' When max width is -1, max width is 2800 & max height is 36
        Dim result As Size
        ' Empty text is measured on gridLabelTestSize, not thisControl, and both maximum arguments
        ' are ignored.
        If theText.Length < 1 Then
            gridLabelTestSize.Text = " "   ' empty text: return a default value
            result = gridLabelTestSize.Size
        Else
            With thisControl
                ' -1 also overrides any maximumHeight passed, capping the height at 36.
                If maximumWidth = -1 Then
                    maximumWidth = 2800
                    maximumHeight = 36
                End If
                .MaximumSize = New Size(maximumWidth, maximumHeight)
                .Visible = True
                ' theText is ByVal, so swapping a trailing space for "." leaves the caller's
                ' string unchanged.
                If Mid(theText, theText.Length, 1) = " " Then Mid(theText, theText.Length, 1) = "."
                .Text = theText
                .Visible = False
                ' thisControl is left hidden, with its Text and MaximumSize changed. The size returned
                ' may exceed MaximumSize only by the width adjustment below.
                result = thisControl.Size
                ' Ensure no cropping of text due to excess carriage return at end of string
                If InStr(theText, vbCrLf) > 0 Then
                    If InStrRev(theText, vbCrLf) > theText.Length - 3 Then
                        result.Width = result.Width + 23
                    End If
                End If
            End With
        End If
        Return result
    End Function

    ' ======================================================================================
    ' Subroutine: showSearchBar
    ' Variables: makeVisible = True if the search bar is to be enabled.
    ' Purpose   : Show or hide the search by manipulating the visible property of UI petty widgets
    ' Caller    : Form Loading, setToolStrip,  or if user presses ctr F to toggle showing the search bar
    ' Calls     : none
    ' ======================================================================================
    Public Sub showSearchBar(makeVisible As Boolean)
        ' blockEvents is always False on exit, whatever it was on entry. searchBox itself keeps
        ' its visibility; hiding the bar only clears its text.
        blockEvents = True
        findNextIcon.Visible = makeVisible
        findPrevIcon.Visible = makeVisible
        findCaseIcon.Visible = makeVisible
        findWholeIcon.Visible = makeVisible
        searchIcon.Visible = makeVisible
        If makeVisible Then
            ' The last search text is kept per file, indexed by fnNb.
            searchBox.Text = findText(fnNb) 'display last searched item
        Else
            searchBox.Text = ""
        End If
        blockEvents = False
    End Sub

    ' ======================================================================================
    ' Subroutine: setToolStrip
    ' Variables : (in) False if the size or shape of the focused object has not changed (else True)
    ' Purpose   : Set the icons' exact placement, as well as captions for var buttons
    '              number of focused segment and total number of segments in the current file
    ' Caller    : startMe, Form Load, setFullPath, focusOut (since the contents of the target window also change)
    ' Calls     : findIniParam, truncateStr
    ' ======================================================================================
    Public Sub setToolStrip(showModels As Boolean)
        If fnPtr(fnNb, 3) <> 5 Then Exit Sub   ' check not necessary; but just in case?
        If MainGrid.Rows.Count < 2 Or suspendDisplay Then Exit Sub

        Dim n As Integer, i As Integer, poss As Integer, nextPos As Integer, s As String
        Dim s_param As String = ""
        s = ",1,6,7,X," ' star at left, filtering, traffic light, lookup icon @ right  (commas separate objects)
        Dim buttonWidth As Integer = 24
        Dim buttonHeight As Integer = 24
        Dim loLeft As Integer
        Dim loTop As Integer
        Dim loColor As Color

        ' Set True here, so within this Sub the catInSegmentToolbar tests depend only on
        ' catMinimalSetup.
        catInSegmentToolbar = True

        ' With the target browser hidden, all model handling is skipped and only tButton1 is
        ' placed, on the grid.
        If WebBrowserTarget.Visible = False Then GoTo trkGrid
        ' Get show/hide and "tooltip" data of each var, based on the menu settings for each of them set by the QA Search engine
        If showModels = False Then
            ' s stays ",1,6,7,X,", so only buttons 1, 6 and 7 are shown. X matches no button.
            For n = 8 To 14
                Controls("tButton" + CStr(n)).Visible = False
            Next
        Else
            ' Given the user controlled menu choices, make up a string of visible (thus found) vars 
            s = ",1,2,3,4,5,6,"
            i = 0
            For n = 0 To 19  ' check if at least two var buttons would be shown
                If InStr(mtProperties(n).mtDef, "[active=yes") > 0 And showModels Then
                    poss = InStr(mtProperties(n).mtDef, "[id=")
                    ' Tests the second character after "[id=", which must be a digit from 1 to 5.
                    If InStr("12345", Mid(mtProperties(n).mtDef, poss + 5, 1)) > 0 Then
                        i = i + 1
                    End If
                End If
            Next
            ' With fewer than two qualifying models no model button is labelled, and s keeps only
            ' buttons 1 to 6.
            If i < 2 Then showModels = False
            nextPos = 9  ' if a var occurs as showModels > 1 and the user wants it shown, set the nextPos (as a reference for the var order in the toolbar)
            poss = 0  ' to capture a variable name
            For n = 0 To 19
                If InStr(mtProperties(n).mtDef, "[active=yes") > 0 And showModels Then
                    i = InStr(mtProperties(n).mtDef, "[id=")
                    If InStr("12345", Mid(mtProperties(n).mtDef, i + 5, 1)) > 0 Then
                        s_param = findIniParam(mtProperties(n).mtDef, "id=", "]")   ' return the value of the variable set by the user in the 'Add Variables' section of the QA Search feature 
                        truncateStr(s_param, " (", CompareMethod.Binary, 0)  ' remove the variable string length designation
                        With Controls("tButton" + CStr(nextPos))
                            ' The first three characters of the id value are not shown.
                            .Text = Mid(s_param, 4)
                            .MinimumSize = New Size(buttonWidth, buttonHeight)
                        End With
                        poss = poss + 1
                    End If
                    ' Every active model takes a slot, whether or not its id passed the digit test
                    ' above.
                    s += CStr(nextPos) + ","
                    nextPos += 1
                    ' At most five model buttons, numbered 9 to 13.
                    If nextPos > 13 Then
                        Exit For
                    End If
                End If
            Next
            ' poss counts the labelled models. Two or more add button 14.
            If poss > 1 Then
                With tButton14  ' more than two vars enabled. Set its figure name
                    .Text = "All"
                    .MinimumSize = New Size(buttonWidth, buttonHeight)
                End With
                s += "14,"
            End If
        End If
        ' From here on, poss is the running left edge and nextPos the common top of the buttons.
        poss = WebBrowserTarget.Left
        If fnPtr(fnNb, 10) = 1 Then
            ' The buttons' bottom edge sits one pixel above WebBrowserTarget.
            nextPos = WebBrowserTarget.Top - tButton1.Height - 1 ' place it midway of the segment vertically, at the same horizontal as the traffic light
            ' no - WebBr. area covers upper portion of screen
        Else
            ' The buttons' bottom edge lines up with the bottom of WebBrowserSource.
            nextPos = WebBrowserSource.Top + WebBrowserSource.Height - buttonHeight ' place it close to the bottom row and one pixel above it
        End If

        ' If the grid only is displayed (WebBrowserTarget.Visible = False, get horiz & vert location of the button(s) & label(s) just under the mouse cursor in record screen
trkGrid:
        If WebBrowserTarget.Visible = False Then
            loTop = MainGrid.Top + 1
            ' Clamps the current row index to the last row, so the loop below stays in range.
            If fnPtr(fnNb, 0) >= MainGrid.Rows.Count - 1 Then fnPtr(fnNb, 0) = MainGrid.Rows.Count - 1
            ' Example: current row 3 with 22 px rows gives MainGrid.Top + 1 + 66 = MainGrid.Top +
            ' 67.
            For n = 0 To (fnPtr(fnNb, 0) - 1)
                loTop = loTop + MainGrid.Rows(n).Height
            Next
            loLeft = -1    '=> against the left border of the grid
            If currentTheme = 1 Then
                tButton1.BackColor = Color.Silver  ' When in dark mode, Silver looks best
            Else
                tButton1.BackColor = selectedTabBackColor
            End If
            tButton1.Width = 24
            tButton1.Height = 24
            tButton1.SendToBack()
            tButton1.Visible = True
            tButton1.Left = loLeft
            tButton1.Top = loTop

            ' Note: tButton1 is never made visible as a group
            nextPos = -16
            For n = 2 To 14
                Controls("tButton" + CStr(n)).Visible = False
            Next
            Exit Sub
        End If

        ' if this flow has executed us far so far, WebBrowserTarget is visible, and the existence and quantity of tButtons have been determined.
        ' We now compute the horizontal placement of the toolstrip buttons qnd labels from left to right
        For n = 1 To 14
            With Controls("tButton" + CStr(n))
                ' s is searched with a plain InStr, so a number matches anywhere in the list: "1"
                ' is also found inside ",14,". Buttons 9 to 14 also need showModels, which is
                ' False here when fewer than two models qualified.
                If InStr(s, CStr(n)) > 0 And (n < 9 Or showModels) Then
                    .Visible = True
                    If n = 9 Then
                        ' A 2 px gap separates the first model button from the fixed icons.
                        poss += 2
                    End If
                    .Left = poss
                    If n < 9 Then
                        ' Example: with icons 1 to 6 visible from left edge L, they end at L + 150
                        ' (25 px each), so button 9 starts at L + 152.
                        .Width = buttonWidth
                        i = buttonWidth
                        poss += (i + 1) '(1 px spacing btwn icons)
                    Else
                        .AutoSize = True
                        i = .Width
                        .BackColor = Color.Silver
                        poss += i + 2
                    End If
                    ' Ends as the right edge of the last visible button. The search box is placed
                    ' from it below.
                    catInSegmentToolbarWidth = poss
                    ' colors of the buttons set
                    If WebBrowserTarget.Visible = True And Not catMinimalSetup And catInSegmentToolbar Then
                        If Not catMinimalSetup And catInSegmentToolbar Then
                            If currentTheme = 1 Then    ' Dark theme (omitting the star and traffic light)
                                .BackColor = Color.Silver
                                .ForeColor = Color.Black
                            Else
                                ' If in browser mode on top, bottom row background is gridBackColor
                                If fnPtr(fnNb, 10) = 1 Then
                                    If n < 9 Then .BackColor = gridBackColor
                                    .ForeColor = gridTextColor
                                Else
                                    If n < 9 Then .BackColor = editorSourceColorBack
                                    .ForeColor = WebBrowserSource.ForeColor
                                End If
                            End If
                        End If
                    Else
                        If currentTheme = 1 Then    ' Dark theme (omitting the star and traffic light)
                            .BackColor = Color.Silver
                        Else
                            .BackColor = editorSourceColorBack
                        End If
                    End If
                Else
                    .Visible = False
                End If
                ' Hidden buttons are moved and sized as well.
                .Top = nextPos
                .Width = buttonWidth
                .Height = buttonHeight
                .BringToFront()
            End With
        Next

        ' In case search box is hidden
        catInSegmentToolbarWidth = catInSegmentToolbarWidth + 4
        ' Because catInSegmentToolbar is True here, this runs only when catMinimalSetup is set.
        If catMinimalSetup Or Not catInSegmentToolbar Then
            addressBox.Width = tButton1.Left - addressBox.Left - 4
            searchBox.Left = catInSegmentToolbarWidth
            searchBox.Width = findNextIcon.Left - searchBox.Left
        End If
    End Sub
End Class
