' Sets up the per-file state that the grid and parser need once a file is opened, and lays out the
' grid columns for it. grabFileDetails works on the file picked by fnNb. It fills the type label,
' the nCol tag markers, the block size, the language codes and family, and the abbreviation lists.
' createColumns turns a comma-separated list of header, width-fraction and index triples into grid
' headers and widths, scaled to the grid and remembered in xCol. showProgressBar opens busForm as
' a non-blocking progress window. getEOLAfterEndOfTU finds where the current unit ends in
' dataBlock. tuFields is shared: grabFileDetails reads it, and createColumns then overwrites it
' with the column triples.
Imports System.IO
Imports System.Security.Permissions

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' All per-file arrays are indexed by fnNb, and fnPtr(fnNb, 3) holds the file type code that
    ''' drives every branch below.
    ''' </summary>
    Public Sub grabFileDetails()
        ' perform various initializations upon opening a new file for processing

        Dim chrNr As Integer
        Dim li As Integer
        Dim fo As Integer
        Dim langList As String = ""


        ' bStatus 0 means no file is loaded; startEntryTag is cleared so no tag from the previous
        ' file survives.
        If flObject(fnNb).bStatus = 0 Then       ' if no file
            startEntryTag = ""
            Return
        End If

        ' Names containing "://" return here before any language, abbreviation or column setup is
        ' done.
        If InStr(fileName(fnNb, 0), "://") > 0 Then Return

        Select Case fnPtr(fnNb, 3)
            Case 1, 2
                Call getTXTheaderDetails()      ' grab settings out of the file header
            Case 3, 4   ' TMX, TBX
                If flObject(fnNb).bStatus = 0 Then Return       ' this is non-TXT original
                ' Only TMX and TBX files with a missing language code prompt; busformReturn is
                ' reset first so an old value isn't read as the answer, and a 2 clears the file
                ' name and aborts.
                If flObject(fnNb).bSourceLang.Length < 1 Or flObject(fnNb).bTargetLang.Length < 1 Then
                    busformReturn = 0
                    getLanguages()
                    If busformReturn = 2 Then
                        fileName(fnNb, 0) = ""
                        Return
                    End If
                End If
                ' Element 1 of tuFields becomes the user in fileName column 5 when it is not blank
                ' or whitespace; otherwise fileUserNameIni is used.
                fileDetails(2) = tuFields(0)          ' store language codes for selected language variant
                If Len(Trim(tuFields(1))) > 0 Then
                    fileName(fnNb, 5) = tuFields(1)
                Else
                    fileName(fnNb, 5) = fileUserNameIni
                End If

        End Select

        ' Each list is loaded only while shorter than 2 characters, so lists already loaded are
        ' kept; every call asks for one list and passes an empty string for the other.
        If iniSourceStopWords.Length < 2 Then Call langResources(flObject(fnNb).bSourceLang, iniSourceStopWords, "")
        If iniSourceAbbreviations.Length < 2 Then Call langResources(flObject(fnNb).bSourceLang, "", iniSourceAbbreviations)
        If iniTargetStopWords.Length < 2 Then Call langResources(flObject(fnNb).bTargetLang, iniTargetStopWords, "")
        If iniTargetAbbreviations.Length < 2 Then Call langResources(flObject(fnNb).bTargetLang, "", iniTargetAbbreviations)
        ' The acting lists are rebuilt from the ini lists on each call, so the entries appended
        ' below don't pile up across files.
        actingSourceAbbreviations = iniSourceAbbreviations
        actingTargetAbbreviations = iniTargetAbbreviations
        ' fo 65 to 92 appends ",A.," through ",Z.," and then Chr(91) and Chr(92); while fo is
        ' below 85 it also appends ",0.," up to ",19.,", so fo=84 adds ",T.," and ",19.,".
        For fo = 65 To 92
            actingSourceAbbreviations = actingSourceAbbreviations + "," & Chr(fo) & ".,"
            actingTargetAbbreviations = actingTargetAbbreviations + "," & Chr(fo) & ".,"
            If fo < 85 Then
                actingSourceAbbreviations = actingSourceAbbreviations + "," & (fo - 65) & ".,"
                actingTargetAbbreviations = actingTargetAbbreviations + "," & (fo - 65) & ".,"
            End If
        Next


        ' Type codes outside 1 to 7 leave whatever label fileDetails(0) already held.
        Select Case fnPtr(fnNb, 3)
            Case 1
                fileDetails(0) = "WFC TM"
            Case 2
                fileDetails(0) = "WFC Glo"
            Case 3      ' tmx
                fileDetails(0) = "TMX TM"
            Case 4      ' tbx
                fileDetails(0) = "TBX Glo"
            Case 5      ' xlf
                fileDetails(0) = "XLF DOC"
            Case 6
                fileDetails(0) = "WFS TM"
            Case 7
                fileDetails(0) = "WFS Glo"
        End Select

        ' Text types start with no column markers; nCol entries 0 to 6 are cleared.
        If fnPtr(fnNb, 3) = 1 Or fnPtr(fnNb, 3) = 2 Then        ' txt
            For chrNr = 0 To 6
                nCol(fnNb, chrNr) = ""
            Next
        End If

        ' standardized for all
        If fnPtr(fnNb, 3) = 1 Then fileBlockSize = 180000       ' 90000 long, 180000 moderate, 900000 probably too much
        ' Type 2 gets the same block size as type 1.
        If fnPtr(fnNb, 3) = 2 Then fileBlockSize = 180000
        ' TBX
        If fnPtr(fnNb, 3) = 4 Then          ' code 4 = TBX glossary
            ' For TBX, nCol holds the tag each column's content is found by: columns 0 and 1 both
            ' start at "<term", and index 21 holds the closing tag.
            nCol(fnNb, 0) = "<term"
            nCol(fnNb, 1) = "<term"
            nCol(fnNb, 21) = "</term>"
            For chrNr = 0 To 3          ' term properties
                ' For example, descSel(0) = "subject" gives nCol(fnNb, 2) = <descrip
                ' type="subject"; an empty selection leaves that column with no marker.
                If descSel(chrNr).Length > 0 Then nCol(fnNb, 2 + chrNr) = "<descrip type=""" & descSel(chrNr) & """" Else nCol(fnNb, 2 + chrNr) = ""
            Next
            ' Indexes 5 to 20 receive the "z*!" marker string.
            For chrNr = 5 To 20
                nCol(fnNb, chrNr) = "z*!"
            Next
            fileBlockSize = 180000      ' 90000 long, 180000 moderate, 900000 probably too much
        End If

        ' ** presetting of language codes in case of TMX

        If fnPtr(fnNb, 3) = 3 Then          ' tmx
            ' The lang markers are built from the codes as they stand now, before the "xx"
            ' handling further down in this method changes them.
            nCol(fnNb, 0) = "creationdate="
            nCol(fnNb, 1) = "creationid="
            nCol(fnNb, 2) = "usagecount="
            nCol(fnNb, 3) = "lang=""" & flObject(fnNb).bSourceLang & """"
            nCol(fnNb, 4) = "<seg"
            nCol(fnNb, 5) = "lang=""" & flObject(fnNb).bTargetLang & """"
            nCol(fnNb, 6) = "<seg"

            For chrNr = 0 To 3          ' tu properties
                ' Up to four selected TU prop types map to nCol 7 to 10; for example, propSel(2) =
                ' "x" gives nCol(fnNb, 9) = <prop type="x".
                If propSel(chrNr).Length > 0 Then nCol(fnNb, 7 + chrNr) = "<prop type=""" & propSel(chrNr) & """" Else nCol(fnNb, 7 + chrNr) = ""
            Next

            ' Indexes 11 to 20 receive the "z*!" marker string.
            For chrNr = 11 To 20
                nCol(fnNb, chrNr) = "z*!"
            Next
            fileBlockSize = 180000      ' 90000 long, 180000 moderate, 900000 probably too much
        End If

        ' XLF uses only source and target start tags, and it reads in blocks of 20000000 instead
        ' of 180000.
        If fnPtr(fnNb, 3) = 5 Then          ' presetting for XLF
            For chrNr = 2 To 20
                nCol(fnNb, chrNr) = "z*!"
            Next
            nCol(fnNb, 0) = "<source"
            nCol(fnNb, 1) = "<target"
            nCol(fnNb, 21) = ""
            For chrNr = 2 To 20
                nCol(fnNb, chrNr) = "z*!"
            Next
            fileBlockSize = 20000000        ' 90000 long, 180000 moderate, 900000 probably too much
        End If

        ' *** adjust custom languages here

        If InStr(1, flObject(fnNb).bSourceLang, "xx", CompareMethod.Text) = 1 Then flObject(fnNb).bSourceLang = ""
        ' A code beginning with "xx", compared case-insensitively, counts as unset and is cleared.
        If InStr(1, flObject(fnNb).bTargetLang, "xx", CompareMethod.Text) = 1 Then flObject(fnNb).bTargetLang = ""

        ' If either code is empty the language dialog is shown, and any code still empty
        ' afterwards becomes "xx".
        If Len(flObject(fnNb).bSourceLang) < 1 Or Len(flObject(fnNb).bTargetLang) < 1 Then
            getLanguages()
            If Len(flObject(fnNb).bSourceLang) < 1 Then flObject(fnNb).bSourceLang = "xx"
            If Len(flObject(fnNb).bTargetLang) < 1 Then flObject(fnNb).bTargetLang = "xx"
        End If

        ' Only the first two characters are kept, so "en-GB" gives "en"; a shorter code is kept
        ' whole.
        flObject(fnNb).bSrcLng = Mid(flObject(fnNb).bSourceLang, 1, 2)      ' adjust
        flObject(fnNb).bTrgLng = Mid(flObject(fnNb).bTargetLang, 1, 2)

        ' The family is the character just before the first comma after ",code"; for a list
        ' ",de4,en3," and code "en", the comma after "en3" gives family 3. When the code or the
        ' comma is missing, the family stays 2.
        langList = getLanguageList()    ' get language family
        SourceLanguageFamily = 2        ' fuzzifier langauge family code for source language
        li = InStr(langList, "," & flObject(fnNb).bSrcLng)
        If li > 0 Then
            fo = InStr(li + 1, langList, ",")
            If fo > 2 Then SourceLanguageFamily = safeIntVal(Mid(langList, fo - 1, 1))
        End If
        li = InStr(langList, "," & flObject(fnNb).bTrgLng)
        targetLanguageFamily = 2         ' fuzzifier langauge family code for target language
        If li > 0 Then
            fo = InStr(li + 1, langList, ",")
            If fo > 2 Then targetLanguageFamily = safeIntVal(Mid(langList, fo - 1, 1))
        End If

        ' Among two-letter codes, only "de" and "fi" match inside ",de,fi,", and either side
        ' matching sets the flag.
        isAgglutinative = False
        If InStr(",de,fi,", flObject(fnNb).bSrcLng) > 0 Then isAgglutinative = True
        If InStr(",de,fi,", flObject(fnNb).bTrgLng) > 0 Then isAgglutinative = True

        If InStr(fileName(fnNb, 0), "://") > 0 Then fileBlockSize = 64000
    End Sub

    Public Sub showProgressBar(ByVal theTitle As String)
        ' blockEvents is saved, forced True while the form is rebuilt, and restored at the end, so
        ' a caller's own blocking state is kept.
        Dim evtStatus As Boolean = blockEvents
        Dim dlg As busForm

        blockEvents = True
        ' The old instance is disposed so that My.Forms hands out a new busForm.
        My.Forms.busForm.Dispose()
        busFormDialogName = "progressBar"           ' means: blocks 
        modelessFormRunning = 3
        processFailedOrCancelled = False

        ' The dialog sits 90 pixels right of and below the main form, has no control box, and
        ' opens non-blocking with Show.
        dlg = My.Forms.busForm
        dlg.StartPosition = FormStartPosition.Manual
        dlg.Text = theTitle
        dlg.ControlBox = False
        dlg.Width = 400
        dlg.Height = 150
        dlg.Top = (Me.Top + 90)
        dlg.Left = (Me.Left + 90)
        dlg.Label1.Text = ""
        dlg.Label1.Visible = True
        dlg.Show()
        dlg.BringToFront()
        ' Refresh and a 1 ms wait let the window paint before the caller goes back to its own
        ' work.
        dlg.Refresh()
        waitMilliSeconds(1, False)
        dlg = Nothing
        modelessFormRunning = 3
        blockEvents = evtStatus

    End Sub

    ''' <summary>
    ''' Shows headers and sets widths on MainGrid from the current file type, using widths stored in
    ''' xCol unless firstTime.
    ''' </summary>
    Public Sub createColumns()
        ' presets column header names and widths
        Dim chrNr As Integer
        Dim chrNr2 As Integer
        Dim tmpName As String = ""
        Dim testStr As String = ""
        Dim scaleFac As Single
        ' firstTime is True while the xCol width slots tested here are all zero, that is before
        ' any widths are stored.
        Dim firstTime As Boolean = (xCol(0, 0) = 0 And xCol(1, 0) = 0 And xCol(1, 1) = 0)         ' single time execution - immediately after startup


        blockEvents = True
        ' With fewer than 2 rows, the method goes on only if columns already exist; then it turns
        ' off autosizing and sorting of column 0.
        If MainGrid.Rows.Count < 2 Then
            If MainGrid.Columns.Count > 0 Then       ' don't do anything untill Grid is properly populated
                MainGrid.Columns(0).AutoSizeMode = DataGridViewAutoSizeColumnMode.None        ' false
                MainGrid.Columns(0).SortMode = DataGridViewColumnSortMode.NotSortable
                MainGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            Else
                Return      ' no columns yet
            End If
        End If

        ' These counts and indexes are defaults; the type-specific branches below replace them.
        If fnPtr(fnNb, 6) = 1 Then      ' transposed
            nbrColumns(fnNb) = 7
            gridSourceIdx = 0
            gridTargetIdx = 1
        Else
            nbrColumns(fnNb) = 5            ' put number of "real" columns
            gridSourceIdx = 4       ' adjust
            gridTargetIdx = 6       ' adjust
        End If

        tmpName = ""
        chrNr2 = 0

        If fnPtr(fnNb, 3) = 5 Then          ' xlf   
            firstTime = True
            If catShowNumbers Then
                ' tmpName holds triples of header, width fraction and column index; the trailing
                ' commas only add empty entries.
                tmpName = "#,0.035,0,Source segment,0.47,1,Target segment,0.48,2,,,,,,,,,,,,"
                nbrColumns(fnNb) = 3
                gridSourceIdx = 1
                gridTargetIdx = 2

                ' chrNr2 is first used as the font size and then set to 1, which stops the line
                ' below from replacing column 0's font.
                chrNr2 = uiFontSize - 1         ' size of Segment nr
                MainGrid.Columns(0).DefaultCellStyle.Font = New Font("Arial Narrow", chrNr2, FontStyle.Regular)
                chrNr2 = 1
            Else
                tmpName = "#,0.01,0,Source segment,0.49,0,Target segment,0.49,1,,,,,,,,,,,,"
                nbrColumns(fnNb) = 3
                gridSourceIdx = 1
                gridTargetIdx = 2
            End If
        End If

        If chrNr2 = 0 Then MainGrid.Columns(0).DefaultCellStyle.Font = gridFont

        If fnPtr(fnNb, 3) = 3 Then          ' tmx
            ' TMX has seven fixed columns plus one 0.03-wide column for each selected prop; with
            ' two props chosen, nbrColumns becomes 9.
            tmpName = "Date,0.08,0,User,0.03,1,Cnt,0.02,2,SL,0.05,3,Source,0.18,4,TL,0.05,5,Target,0.18,6,"
            chrNr = 0
            chrNr2 = 0
            Do While chrNr2 < 4
                If propSel(chrNr2).Length > 0 Then
                    tmpName = tmpName & propSel(chrNr2) & ",0.03," & (chrNr2 + 7) & ","
                    chrNr += 1          ' actual number of prop columns
                End If
                chrNr2 += 1
            Loop
            tmpName = tmpName & ",,,,,,,"
            nbrColumns(fnNb) = 7 + chrNr         ' adjust for TMX
        End If

        If fnPtr(fnNb, 3) = 4 Then          ' tbx
            tmpName = "Source term,0.28,0,Target term,0.28,1,"
            chrNr = 0
            chrNr2 = 0
            Do While chrNr2 < 4
                If descSel(chrNr2).Length > 0 Then
                    tmpName = tmpName & descSel(chrNr2) & ",0.1," & chrNr2 + 2 & ","
                    chrNr += 1          ' actual number of key columns
                End If
                chrNr2 += 1
            Loop
            ' With no description column or only one, the two term columns widen from 0.28 to
            ' 0.32.
            If chrNr = 0 Then tmpName = Replace(tmpName, "0.28", "0.32")
            If chrNr = 1 Then tmpName = Replace(tmpName, "0.28", "0.32")
            tmpName = tmpName & ",,,,,,,"
            nbrColumns(fnNb) = 2 + chrNr         ' adjust number of "real" columns for TBX
        End If


        If fnPtr(fnNb, 3) = 1 Or fnPtr(fnNb, 3) = 6 Then              ' wfc and wfs
            tmpName = "Date,0.1,0,User,0.03,1,Cnt,0.02,2,SL,0.05,3,Source,0.23,4,TL,0.05,5,Target,0.23,6,A2,0.03,7,A3,0.03,8,A4,0.03,9,A5,0.03,10,,,,,"
            ' Types 1 and 6 show eleven columns, including A2 to A5.
            nbrColumns(fnNb) = 11
        End If
        ' Types 2 and 7 change only the headers, so nbrColumns keeps the 5 or 7 set above.
        If fnPtr(fnNb, 3) = 2 Or fnPtr(fnNb, 3) = 7 Then tmpName = "Source term,0.32,0,Target term,0.32,1,Note,0.2,2,F1,0.05,3,F2,0.05,4,F3,0.05,5,,,,,,,"         ' wfg and wfgs

        If tmpName.Length < 2 Then              ' after real column names are found in case of other file codes
            ' For other types, the header line is the first line of dataBlock, found from position
            ' 4 on and split on tabs. The last field containing "source" or "target", in any case,
            ' sets that index.
            tmpName = "Col1,0.20,0,Col2,0.20,1,Col3,0.19,2,Col4,0.19,3,Col5,0.19,4,,,,,,,"
            ' use very first TU line to get column header names
            chrNr = InStr(4, dataBlock, vbLf)
            gridSourceIdx = 0
            gridTargetIdx = 1
            If chrNr > 0 Then       ' text column was found
                testStr = Mid(dataBlock, 1, chrNr)
                trimWhiteSpaces(testStr, "")
                zg = Split(testStr, vbTab)
                For chrNr = 0 To zg.Length - 1
                    If InStr(1, zg(chrNr), "source", CompareMethod.Text) > 0 Then gridSourceIdx = chrNr
                    If InStr(1, zg(chrNr), "target", CompareMethod.Text) > 0 Then gridTargetIdx = chrNr
                Next
            End If
            ' If both indexes are still 0, source takes column 0 and target column 1.
            If gridSourceIdx = 0 And gridTargetIdx = 0 Then       ' choose first or second col
                gridSourceIdx = 0
                gridTargetIdx = 1
            End If
            If nbrColumns(fnNb) = 2 And gridSourceIdx = 0 Then  ' choose left or right column
                tmpName = "Source,0.49,0,Target,0.49,,,,,,,,,,,,"
                gridTargetIdx = 1
            End If
        End If

        ' tuFields now holds the triples; entry 3k is a header and entry 3k+1 its width fraction.
        tuFields = Split(tmpName, ",")

        ' *** then show/hide columns and set column name and width
        For chrNr = 0 To MainGrid.Columns.Count - 1          '  e.g. if <prop is missing in a row or enum/bool has no value
            ' Mode 1 of fnPtr(fnNb, 4) shows only the source and target columns; any other mode
            ' makes all columns visible before the unused ones are hidden below.
            If fnPtr(fnNb, 4) = 1 Then
                MainGrid.Columns(chrNr).Visible = (chrNr = gridSourceIdx Or chrNr = gridTargetIdx)
            Else
                If Not MainGrid.Columns(chrNr).Visible Then MainGrid.Columns(chrNr).Visible = True
            End If
        Next
        If fnPtr(fnNb, 3) = 5 And catShowNumbers Then MainGrid.Columns(0).Visible = True
        For chrNr = nbrColumns(fnNb) To MainGrid.Columns.Count - 1
            If MainGrid.Columns(chrNr).Visible Then MainGrid.Columns(chrNr).Visible = False          ' hide all non-used columns
        Next

        ' The two-column widths are reset to half the grid when outside 10 to 1800; for a grid
        ' 1002 wide, each becomes 500.
        If xCol(fnNb, 20) < 10 Or xCol(fnNb, 20) > 1800 Then xCol(fnNb, 20) = ((MainGrid.Width - 2) / 2)          ' fix column width
        If xCol(fnNb, 21) < 10 Or xCol(fnNb, 21) > 1800 Then xCol(fnNb, 21) = ((MainGrid.Width - 2) / 2)          ' fix column width
        If fnPtr(fnNb, 4) = 1 And fnPtr(fnNb, 3) <> 5 Then      ' one column in "Grid 2 columns" mode
            MainGrid.Columns(gridSourceIdx).HeaderText = "Source"
            MainGrid.Columns(gridTargetIdx).HeaderText = "Target"
            MainGrid.Columns(gridSourceIdx).Width = xCol(fnNb, 20)
            MainGrid.Columns(gridTargetIdx).Width = xCol(fnNb, 21)
        End If

        scaleFac = 0
        chrNr2 = 0

        ' The first pass adds up the planned widths. A stored xCol between 1 and 1000 is used
        ' unless firstTime; otherwise grid width times the fraction is used, cut to four
        ' characters, so "0.035" counts as 0.03.
        For chrNr = 0 To tuFields.Length - 2 Step 3
            If chrNr > (nbrColumns(fnNb) * 3) Then Exit For
            tuFields(chrNr + 1) = Mid(tuFields(chrNr + 1), 1, 4)
            If Not firstTime And xCol(fnNb, chrNr2) > 1 And xCol(fnNb, chrNr2) < 1000 Then       ' tu column width setting is already in the file
                scaleFac = scaleFac + xCol(fnNb, chrNr2)
            Else
                scaleFac = scaleFac + CInt(MainGrid.Width * Val(tuFields(chrNr + 1)))    ' use proportional column widths
            End If
            chrNr2 += 1
        Next

        ' The scale makes the widths fill the grid: a 1000-wide grid with a sum of 800 gives 1.25,
        ' and a factor outside 0.25 to 4 is replaced by 1.
        If scaleFac > 0 Then scaleFac = MainGrid.Width / scaleFac        ' ideal is 1.0
        If scaleFac < 0.25 Or scaleFac > 4 Then scaleFac = 1

        chrNr2 = 0

        ' The second pass sets every header, but it sets widths only in one-column mode or for
        ' XLF. New proportional widths are saved back into xCol, and MinimumWidth is the lower
        ' limit.
        For chrNr = 0 To tuFields.Length - 2 Step 3
            If chrNr > (nbrColumns(fnNb) * 3) Then Exit For
            MainGrid.Columns(chrNr2).HeaderText = tuFields(chrNr)
            If fnPtr(fnNb, 4) = 0 Or fnPtr(fnNb, 3) = 5 Then        '*** adjust widths manually for "Grid 1 column" mode and xlf
                If Not firstTime And xCol(fnNb, chrNr2) > 1 And xCol(fnNb, chrNr2) < 1000 Then       ' tu column width setting is already in the file
                    MainGrid.Columns(chrNr2).Width = Math.Max(xCol(fnNb, chrNr2) * scaleFac, MainGrid.Columns(chrNr2).MinimumWidth)
                Else
                    xCol(fnNb, chrNr2) = (MainGrid.Width * Val(tuFields(chrNr + 1)) * scaleFac)      ' use proportional column widths
                    MainGrid.Columns(chrNr2).Width = Math.Max(xCol(fnNb, chrNr2), MainGrid.Columns(chrNr2).MinimumWidth)
                End If
            End If
            chrNr2 += 1
            ' The loop stops once it passes the grid's last column or nbrColumns + 1 columns.
            If chrNr2 > MainGrid.Columns.Count - 1 Or chrNr2 > nbrColumns(fnNb) + 1 Then Exit For
        Next
        MainGrid.EnableHeadersVisualStyles = False       ' allow recolouring to red

        ' Words wrap only in two-column mode.
        If fnPtr(fnNb, 4) = 1 Then MainGrid.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.True Else MainGrid.RowsDefaultCellStyle.WrapMode = DataGridViewTriState.False       ' sets word wrap

        blockEvents = False

    End Sub

    Public Sub getEOLAfterEndOfTU(ByVal theStr As String, ByVal fromPos As Integer, ByRef fndPos As Integer, ByRef lenOfEOF As Integer)

        ' fndPos gets the first LF in dataBlock from fromPos; a CR found earlier, or a missing LF,
        ' makes the CR position the result.
        fndPos = InStr(fromPos, dataBlock, vbLf)
        lenOfEOF = 1
        Dim fndPos2 As Integer = InStr(fromPos, dataBlock, vbCr)
        If fndPos2 > 0 And fndPos2 < fndPos And fndPos > 0 Or fndPos = 0 Then   ' priority on CR
            ' A CR directly before the LF marks a CRLF ending of length 2; any other ending counts
            ' as length 1.
            If fndPos2 = fndPos - 1 Then lenOfEOF = 2 Else lenOfEOF = 1
            fndPos = fndPos2
        End If
        ' When the unit delimiter is a start tag and that tag comes before the line end, fndPos
        ' moves to one character before the tag; lenOfEOF keeps the value set above.
        If fnPtr(fnNb, 5) <> 0 Then     ' TU delimiter is a start tag
            fndPos2 = posStartTag(dataBlock, fromPos)
            If fndPos2 > 0 And fndPos2 < fndPos And fndPos > 0 Or fndPos = 0 Then
                fndPos = fndPos2 - 1
            End If
        End If

    End Sub

End Class
