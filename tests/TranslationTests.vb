Imports System.IO.Compression
Imports System.Reflection

' Translation mode as the user runs it: a Word document or an XLIFF opened to translate, its segments
' translated, checked, analysed and saved back to Word. The browser panes have no engine under Mono,
' so the tests read what the program's own code leaves in the document, the TM and the files.
Public Class TranslationTests
    Implements IClassFixture(Of MtStandIn)
    ''' <summary>
    ''' The fixture that xUnit hands to the constructor is shared by every test of this class; Setup
    ''' reads its Definition when a test asks for machine translation, so the suggestions all come
    ''' from the same source.
    ''' </summary>
    Private ReadOnly mt As MtStandIn

    ''' <summary>
    ''' xUnit builds this class once per test and passes in the same class fixture each time;
    ''' keeping it in a field is what lets the instance method Setup reach it.
    ''' </summary>
    Public Sub New(ByVal standIn As MtStandIn)
        mt = standIn
    End Sub

    ' A Word document whose body holds these paragraphs (their runs).
    Private Shared Function MakeDocx(ByVal dir As String, ByVal ParamArray paragraphs() As String) As String
        ' The file is always named letter.docx, so two documents must go into different folders or
        ' the second overwrites the first. Later assertions rely on the name: the opened copy ends
        ' in "letter.docx.ptxlf", the alignment file matches "letter_*.ali" and the saved
        ' translation is "letter_fr.docx".
        Dim f As String = Path.Combine(dir, "letter.docx")
        ' Each argument is the run XML of one paragraph, not plain text, and gets its own w:p with
        ' the same rsid attribute. For example, TwoSentences and BoldParagraph give a body of two
        ' w:p elements, and the first of them becomes two segments.
        Dim body As String = String.Concat(paragraphs.Select(Function(p) "<w:p w:rsidR=""00A1B2C3"">" & p & "</w:p>"))
        ' In a VB Using with two resources the archive is disposed before the file stream. That
        ' order matters: the archive writes its central directory on disposal, so the file must
        ' still be open when it does.
        Using fs As New FileStream(f, FileMode.Create), z As New ZipArchive(fs, ZipArchiveMode.Create)
            ' Three parts make the smallest package Word code accepts here: the content types, the
            ' root relationship pointing to word/document.xml, and the document itself, whose body
            ' ends with an empty sectPr after the paragraphs.
            For Each part As String() In New String()() {
                New String() {"[Content_Types].xml", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><Types xmlns=""http://schemas.openxmlformats.org/package/2006/content-types""><Default Extension=""rels"" ContentType=""application/vnd.openxmlformats-package.relationships+xml""/><Default Extension=""xml"" ContentType=""application/xml""/><Override PartName=""/word/document.xml"" ContentType=""application/vnd.openxmlformats-officedocument.wordprocessingml.document.main+xml""/></Types>"},
                New String() {"_rels/.rels", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><Relationships xmlns=""http://schemas.openxmlformats.org/package/2006/relationships""><Relationship Id=""rId1"" Type=""http://schemas.openxmlformats.org/officeDocument/2006/relationships/officeDocument"" Target=""word/document.xml""/></Relationships>"},
                New String() {"word/document.xml", "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" & vbCrLf & "<w:document xmlns:w=""http://schemas.openxmlformats.org/wordprocessingml/2006/main""><w:body>" & body & "<w:sectPr/></w:body></w:document>"}}
                ' In Create mode an archive allows only one entry stream open at a time. Disposing
                ' the writer closes this entry before the loop creates the next one, and the
                ' writer's default encoding is UTF-8 without a byte order mark.
                Using w As New StreamWriter(z.CreateEntry(part(0)).Open())
                    w.Write(part(1))
                End Using
            Next
        End Using
        Return f
    End Function

    ' A WFC tab-text TM of source/target pairs.
    Private Shared Function MakeTM(ByVal dir As String, ByVal ParamArray pairs() As String) As String
        ' The TM is always memory.txt in the given folder. The index that the program writes for
        ' it is read later as memory.ltx, through Path.ChangeExtension on this path.
        Dim f As String = Path.Combine(dir, "memory.txt")
        ' The header line names en-US and fr-FR as the language pair; its fields begin with "%"
        ' and it ends with eight tabs. Its other fields are copied as they stand.
        Dim s As New System.Text.StringBuilder("%20240105~100000" & vbTab & "%JB" & vbTab & "%S=0000000000" & vbTab & "%en-US" & vbTab & "%L=0000000000" & vbTab & "%fr-FR" & vbTab & "%M=0000000000" & vbTab & "Solnorix Classic TM" & StrDup(8, vbTab) & vbCrLf)
        ' The pairs are read two at a time, and an odd last item is ignored. Five items give i = 0
        ' and 2, so two units; no items give no units and the file holds the header only.
        For i As Integer = 0 To pairs.Length - 2 Step 2
            ' Each unit is one tab-separated line, with the source after en-US and the target
            ' after fr-FR. The text is written raw, with no escaping, which is how the TM test
            ' gets a literal "&" and "<b>" into the memory.
            s.Append("20240105~100000" & vbTab & "JB" & vbTab & "0" & vbTab & "en-US" & vbTab & pairs(i) & vbTab & "fr-FR" & vbTab & pairs(i + 1) & vbTab & vbTab & vbTab & vbTab & vbTab & vbCrLf)
        Next
        ' WriteAllText writes UTF-8 without a byte order mark. TMMatchTakesTheSegmentsNumbers
        ' rewrites the file with a mark to cover the other case.
        File.WriteAllText(f, s.ToString)
        Return f
    End Function

    ''' <summary>
    ''' A file is opened along the path a user's drag takes: a FileDrop data object goes to the main
    ''' form's OnDragDrop through Raise, not to a file-open method.
    ''' </summary>
    Private Shared Sub Drop(ByVal thePath As String)
        Dim drop As New DataObject(DataFormats.FileDrop, New String() {thePath})
        ' The event gets key state 0 and the point (10, 10), with Copy both allowed and chosen, so
        ' the handler sees a plain copy-drop.
        Raise(Main, "OnDragDrop", New DragEventArgs(drop, 0, 10, 10, DragDropEffects.Copy, DragDropEffects.Copy))
    End Sub

    ' The document dropped in, then its first segment opened (Alt+Down on the first row).
    Private Shared Sub OpenFirstSegment(ByVal thePath As String)
        Drop(thePath)
        ' fnPtr(fnNb, 0) is the current row of the open document; the tests read it back as a grid
        ' row index. Setting it to 0 makes the Alt+Down that follows act on the first segment.
        fnPtr(fnNb, 0) = 0
        Key(Keys.Alt Or Keys.Down)
    End Sub

    ' The settings of a translator who works en-US to fr-FR, with a TM (or none) and no MT unless asked.
    Private Sub Setup(ByVal tm As String, Optional ByVal withMT As Boolean = False)
        ' en-US to fr-FR is the pair of every XLIFF, TM and glossary this class builds, so lookups
        ' and MT requests match them.
        userSourceLang = "en-US" : userTargetLang = "fr-FR"
        ' The same pair goes into flObject entries 0 through 4. The settings are process-wide, so
        ' each test resets every value it depends on.
        For i As Integer = 0 To 4
            flObject(i).bSourceLang = "en-US" : flObject(i).bTargetLang = "fr-FR"
        Next
        ' With pretranslation on open turned off, a dropped document opens untranslated.
        ' catPrefill stays on, which lets an exact TM match fill the target, as catWasPrefilled
        ' later confirms.
        catPretranslateOnOpen = False : catMinimalSetup = False : catPrefill = True : catModels = 0
        ' The TM is used only when a path is given. Both thisTMindex entries are cleared so the
        ' next lookup does not start from an index left by an earlier test.
        catTMfile = tm : userUsesTM = tm.Length > 0 : thisTMindex(0) = "" : thisTMindex(1) = Nothing
        userUsesGlo1 = False : userUsesGlo2 = False
        ' The MT definition comes from the fixture only when withMT is set; the name and URL are
        ' always cleared.
        mtProperties(0).mtDef = If(withMT, mt.Definition, "") : mtProperties(0).mtName = "" : mtProperties(0).mtUrl = ""
        ' The three MT switches follow withMT together, so MT suggestions and MT pretranslation
        ' are both on or both off.
        userUsesMT = withMT : mtIsActive = withMT : catPretranslateToolWithMT = withMT
    End Sub

    ' The tabs are closed as the user closes them, and then the program.
    Private Shared Sub CloseAll()
        ' Up to five tabs are closed, one per pass, and the loop stops early once nbrTabs reaches
        ' 0. An open segment is ended first, because a click on the close mark with a segment open
        ' only shows a message and leaves the tab open, as AUnitClosedUnchanged shows.
        UiThread.Run(Sub()
                         For i As Integer = 1 To 5
                             If nbrTabs = 0 Then Exit For
                             If Main.WebBrowserTarget.Visible Then endTranslation()
                             ' A left mouse-up on tabX0 is the user's click on the front tab's
                             ' close mark.
                             Raise(Main.tabX0, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
                         Next
                     End Sub)
        ' CloseProgram runs after the Run block returns, once every tab has closed on the UI
        ' thread.
        UiThread.CloseProgram()
    End Sub

    Private Shared Sub Key(ByVal k As Keys)
        ' The grid's KeyDown handler is called directly, with the grid as sender, just as a key
        ' pressed on a row would reach it.
        Main.DGV_KeyDown(Main.MainGrid, New KeyEventArgs(k))
        ' DoEvents runs the messages and queued work the handler posted, so the assertions after a
        ' key see its result.
        Application.DoEvents()
    End Sub

    Private Shared Sub EditorKey(ByVal k As Keys)
        ' Keys typed in an open segment reach the program through the target browser's
        ' PreviewKeyDown handler, so that handler gets them here.
        Main.WebBrowserTarget_PreviewKeyDown(Main.WebBrowserTarget, New PreviewKeyDownEventArgs(k))
        Application.DoEvents()
    End Sub

    Private Shared Function Targets() As String()
        ' Every <target> in dataBlock, the open document's text, is read in document order with a
        ' lazy match. An empty target gives "", a unit without a target element gives nothing, and
        ' a target that spans a line break is not matched. After two closed segments the result is
        ' {"Bonjour le monde.", "This is a test."}.
        Return Text.RegularExpressions.Regex.Matches(dataBlock, "<target>(.*?)</target>").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value).ToArray
    End Function

    ''' <summary>
    ''' One run with two sentences: segmentation should make two rows of it.
    ''' </summary>
    Private Const TwoSentences As String = "<w:r><w:t>Hello world. This is a test.</w:t></w:r>"
    ''' <summary>
    ''' The middle run is bold, and xml:space="preserve" keeps the spaces around it, so the source
    ''' reads "Second bold paragraph.". The bold run's markup is what later shows as the ph codes 1
    ''' and 2.
    ''' </summary>
    Private Const BoldParagraph As String = "<w:r><w:t xml:space=""preserve"">Second </w:t></w:r><w:r><w:rPr><w:b/></w:rPr><w:t>bold</w:t></w:r><w:r><w:t xml:space=""preserve""> paragraph.</w:t></w:r>"

    <Fact>
    Public Sub DocxOpensAsPtxlfWithItsSentencesAndPretranslatesIntoTheAlignment()
        Dim dir As String = NewDir()
        Dim docx As String = MakeDocx(dir, TwoSentences, BoldParagraph)
        UiThread.StartProgram()
        Try
            UiThread.Run(Sub()
                             ' MT is on and there is no TM, so pretranslation on open can only
                             ' fill the segments from MT.
                             Setup("", True)
                             catPretranslateOnOpen = True
                             Drop(docx)
                             ' A Word document is not translated in place: the tab works on a
                             ' .ptxlf file next to it, and fileName(fnNb, 0) names that file.
                             Dim x As String = File.ReadAllText(fileName(fnNb, 0))
                             Assert.EndsWith("letter.docx.ptxlf", fileName(fnNb, 0))
                             ' The converted file records the Word file's full path inside an XML
                             ' comment, between the WFN and NFW markers.
                             Assert.Contains("<!--WFN" & docx & "NFW-->", x)
                             Assert.Contains("<!--WFDdocumentDFW-->", x)
                             ' The converted Word document gets the same value here, 5, that the
                             ' XLIFF test expects for an XLIFF it opens.
                             Assert.Equal(5, fnPtr(fnNb, 3))
                             ' The lambda reads the grid again on every call, so it also checks
                             ' the second document after the next drop. It takes column 1 of each
                             ' row with the tags stripped.
                             Dim sources = Function() Enumerable.Range(0, Main.MainGrid.Rows.Count).Select(Function(r) removePlusToolsTags(Main.MainGrid.Rows(r).Cells(1).Value.ToString, False).Trim).ToArray
                             ' The first paragraph splits at its sentence end, and the bold
                             ' paragraph stays one segment once its tags are removed.
                             Assert.Equal({"Hello world.", "This is a test.", "Second bold paragraph."}, sources())
                             ' Each row is high enough for its text to be painted, the first one too.
                             For r As Integer = 0 To 2
                                 Assert.True(CellShowsText(1, r), "row " & r)
                             Next
                             ' The alignment file may be written next to the document or into
                             ' applicationDir with a "letter_" prefix. Single fails if it finds
                             ' none, or more than one across both places.
                             Dim ali As String = Directory.GetFiles(dir, "*.ali").Concat(Directory.GetFiles(applicationDir, "letter_*.ali")).Single
                             Dim aligned As String = File.ReadAllText(ali)
                             Assert.StartsWith("PlusTools post-MT alignment.", aligned)
                             ' Each aligned pair starts with the source followed by a tab; the
                             ' next assertion checks that the MT output is in it.
                             Assert.Contains("Hello world." & vbTab, aligned)
                             Assert.Contains("monde", aligned)
                             ' In the next document, the dot of an abbreviation of the source language does not end its sentence.
                             catPretranslateOnOpen = False
                             ' A fresh folder keeps the first letter.docx intact. Pretranslation
                             ' is turned off first, so the drop only segments the text.
                             Drop(MakeDocx(NewDir(), "<w:r><w:t>We met Dr. Smith. He left.</w:t></w:r>"))
                             ' Split at every ". ", the text would give three segments; the
                             ' abbreviation keeps "Dr. Smith" in the first one.
                             Assert.Equal({"We met Dr. Smith.", "He left."}, sources())
                         End Sub)
        Finally
            ' Closing in Finally runs even after a failed assertion, so the next test starts the
            ' program without tabs left open.
            CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub XliffOpensToTranslateWithSourcesAndTargets()
        Dim xlf As String = Path.Combine(NewDir(), "job.xlf")
        ' The second unit holds a g inline element and an empty target, so the XLIFF is opened
        ' with one segment translated and one to do.
        File.WriteAllText(xlf, "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & "<xliff version=""1.2""><file source-language=""en-US"" target-language=""fr-FR"" datatype=""plaintext"" original=""job.txt""><body>" & vbCrLf &
            "<trans-unit id=""1""><source>Good morning.</source><target>Bonjour.</target></trans-unit>" & vbCrLf &
            "<trans-unit id=""2""><source>Press <g id=""1"">Save</g> now.</source><target></target></trans-unit>" & vbCrLf & "</body></file></xliff>")
        ' A second one, its untranslated unit without any <target>.
        Dim half As String = MakeXliff(NewDir(), "half.xlf", "Good morning.", "Bonjour.", "Good evening.", "")
        ' MakeXliff always writes <target></target>; removing it leaves the unit with no target
        ' element at all.
        File.WriteAllText(half, File.ReadAllText(half).Replace("<target></target>", ""))
        UiThread.StartProgram()
        Try
            UiThread.Run(Sub()
                             Setup("")
                             Drop(xlf)
                             ' Unlike a Word document, an XLIFF is opened in place: the tab's file
                             ' is the .xlf itself.
                             Assert.Equal(xlf, fileName(fnNb, 0))
                             Assert.Equal(5, fnPtr(fnNb, 3))
                             ' Each trans-unit becomes one grid row.
                             Assert.Equal(2, Main.MainGrid.Rows.Count)
                             Assert.Equal("Good morning.", Main.MainGrid.Rows(0).Cells(gridSourceIdx).Value.ToString.Trim)
                             Assert.Equal("Bonjour.", Main.MainGrid.Rows(0).Cells(gridTargetIdx).Value.ToString.Trim)
                             ' Removing the program's tags from the source cell leaves the g
                             ' element's text: "Press Save now.".
                             Assert.Equal("Press Save now.", removePlusToolsTags(Main.MainGrid.Rows(1).Cells(gridSourceIdx).Value.ToString, False).Trim)
                             ' Half of its text translated is 50% done: the unit without a target counts in the whole.
                             Drop(half)
                             ' One of two units has a target. Both sources are 13 characters long,
                             ' so counting by units or by length gives the same result: 13 of 26
                             ' is 50.
                             Assert.Equal(50, Main.ProgressBar1.Value)
                         End Sub)
        Finally
            CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub ASegmentTranslatedInAnLfXliffIsFoundInTheTMForTheNextOne()
        Dim dir As String = NewDir()
        ' The TM holds only an unrelated unit, so the first segment finds no match.
        Dim tm As String = MakeTM(dir, "A first unit of the memory.", "Une première unité.")
        ' Both units have the same source and no target, so a match for the second can only come
        ' from the first one's commit.
        Dim xlf As String = MakeXliff(dir, "lf.xlf", "Good morning.", "", "Good morning.", "")
        ' Every CRLF becomes a lone LF, so the file opens and saves with LF line ends.
        File.WriteAllText(xlf, File.ReadAllText(xlf).Replace(vbCrLf, vbLf))
        UiThread.StartProgram()
        Try
            UiThread.Run(Sub()
                             Setup(tm)
                             OpenFirstSegment(xlf)
                             ' Alt+S copies the source into the target; Alt+Down then commits the
                             ' segment to the TM and opens the next one.
                             EditorKey(Keys.Alt Or Keys.S)
                             EditorKey(Keys.Alt Or Keys.Down)
                             ' The second segment's first suggestion is the exact match that the
                             ' first segment just committed.
                             Assert.StartsWith("TM 100", tmTUs(0))
                             ' Alt+End closes the segment without opening another, so CloseAll
                             ' finds nothing open.
                             EditorKey(Keys.Alt Or Keys.End)
                         End Sub)
        Finally
            CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub ALargeXliffGoesToItsEndAndToASegmentNumber()
        Dim pairs As New List(Of String)
        For i As Integer = 1 To 1200
            ' A space follows each number, so "number 1200 " and "number 1100 " cannot match a
            ' longer number that starts with the same digits.
            pairs.Add("Source sentence number " & i & " of a long document.") : pairs.Add("")
        Next
        Dim xlf As String = MakeXliff(NewDir(), "long.xlf", pairs.ToArray)
        UiThread.StartProgram()
        Try
            UiThread.Run(Sub()
                             Setup("")
                             Drop(xlf)
                             ' Ctrl+End moves the current row to the last segment; fnPtr(fnNb, 0)
                             ' is then read as that row's index.
                             Key(Keys.Control Or Keys.End)
                             Assert.Contains("number 1200 ", Main.MainGrid.Rows(fnPtr(fnNb, 0)).Cells(gridSourceIdx).Value.ToString)
                             ' The QA list's segment numbers go to their segment, past 999 too.
                             Main.gotoSegment(1100)
                             Assert.Contains("number 1100 ", Main.MainGrid.Rows(fnPtr(fnNb, 0)).Cells(gridSourceIdx).Value.ToString)
                         End Sub)
        Finally
            CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub SegmentsTranslateOneByOneIntoTheDocumentAndTheTM()
        Dim dir As String = NewDir()
        ' "Hello world." has an exact match; the second unit is there so the TM holds more than
        ' one line.
        Dim tm As String = MakeTM(dir, "Hello world.", "Bonjour le monde.", "A first unit of the memory.", "Une première unité.")
        Dim docx As String = MakeDocx(dir, TwoSentences)
        UiThread.StartProgram()
        Try
            UiThread.Run(Sub()
                             Setup(tm)
                             ' Both companion windows are turned on, so opening the segment shows
                             ' them next to the editor.
                             catShowTMcompanion = True : catShowGloCompanion = True
                             OpenFirstSegment(docx)
                             ' The exact TM match is offered and fills the target.
                             Assert.True(Main.WebBrowserTarget.Visible)
                             Assert.StartsWith("TM 100", tmTUs(0))
                             Assert.True(catWasPrefilled)
                             Assert.True(Global.PlusTools.My.MyProject.Forms.tmCompanion.Visible And Global.PlusTools.My.MyProject.Forms.gloCompanion.Visible)
                             ' Alt+Down puts the pre-filled target into the document and opens the
                             ' second segment.
                             EditorKey(Keys.Alt Or Keys.Down)
                             Assert.Equal("Bonjour le monde.", Targets(0))
                             ' The next segment has no match: its source is copied, then the segment closes.
                             Assert.True(Main.WebBrowserTarget.Visible)
                             ' docSourceRaw is the source of the segment now open, which proves
                             ' the editor moved on.
                             Assert.Equal("This is a test.", docSourceRaw)
                             EditorKey(Keys.Alt Or Keys.S)
                             EditorKey(Keys.Alt Or Keys.End)
                             Assert.False(Main.WebBrowserTarget.Visible)
                             Assert.Equal({"Bonjour le monde.", "This is a test."}, Targets)
                             ' Each closed segment is in the document on disk, without blank lines added.
                             Assert.Contains("<target>This is a test.</target>", File.ReadAllText(fileName(fnNb, 0)))
                             ' Rewriting a unit must not leave a blank line after its closing tag.
                             Assert.DoesNotContain("</trans-unit>" & vbCrLf & vbCrLf, dataBlock)
                             ' Going back to the first segment keeps what was translated.
                             Key(Keys.Control Or Keys.Home)
                             Assert.Equal({"Bonjour le monde.", "This is a test."}, Targets)
                             Assert.Equal("Bonjour le monde.", Main.MainGrid.Rows(0).Cells(gridTargetIdx).Value.ToString.Trim)
                             ' It opens and closes again, unchanged.
                             Key(Keys.Alt Or Keys.Down)
                             Assert.True(Main.WebBrowserTarget.Visible)
                             EditorKey(Keys.Alt Or Keys.End)
                         End Sub)
            ' The TM's index holds each of its three units once.
            Dim index As String = File.ReadAllText(Path.ChangeExtension(tm, ".ltx"))
            ' Split gives one more part than there are separators: three ChrW(2) separators give
            ' four parts. The count of 3 is the two original units plus "This is a test.", with
            ' "Hello world." not added a second time.
            Assert.Equal(3, index.Split(ChrW(2)).Length - 1)
            Dim memory As String = File.ReadAllText(tm)
            ' The new unit keeps the memory's layout: source, a tab, fr-FR, a tab, the target, and
            ' here the target is the copied source.
            Assert.Contains(vbTab & "This is a test." & vbTab & "fr-FR" & vbTab & "This is a test." & vbTab, memory)
            ' Confirming the exact match again did not append a second line for it.
            Assert.Equal(1, Text.RegularExpressions.Regex.Matches(memory, "Bonjour le monde").Count)
        Finally
            CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub TheOpenSegmentTakesItsKeysAndAClickedSuggestionThenTheGridHasThem()
        Dim dir As String = NewDir()
        Dim tm As String = MakeTM(dir, "A first unit of the memory.", "Une première unité.")
        Dim docx As String = MakeDocx(dir, TwoSentences)
        UiThread.StartProgram()
        Try
            UiThread.Run(Sub()
                             ' MT is on, and the TM has no match, so the target stays empty and
                             ' the MT reply is the only suggestion.
                             Setup(tm, True)
                             OpenFirstSegment(docx)
                             ' The keys reach the segment through the browser control's own event, and stay in it.
                             Dim down As New PreviewKeyDownEventArgs(Keys.Down)
                             ' Raise calls the browser control's own OnPreviewKeyDown, the path a
                             ' real key takes, instead of the form's handler.
                             Raise(Main.WebBrowserTarget, "OnPreviewKeyDown", down)
                             ' IsInputKey being true means the control keeps Down for itself and
                             ' focus does not move to the next control.
                             Assert.True(down.IsInputKey)
                         End Sub)
            ' Pump runs outside Run so the UI thread is free to take in the MT reply.
            UiThread.Pump(1500)   ' the MT reply comes into the list
            UiThread.Run(Sub()
                             ' The MT suggestion clicked in the list (no TM match, so no pre-fill) is the target.
                             Assert.Contains("Bonjour monde.", Main.DataGridView1.Rows(0).Tag.ToString)
                             ' A click on column 1 of row 0 chooses the first suggestion.
                             Raise(Main.DataGridView1, "OnCellClick", New DataGridViewCellEventArgs(1, 0))
                         End Sub)
            UiThread.Pump(800)
            UiThread.Run(Sub()
                             ' Choosing a suggestion hides the list.
                             Assert.False(Main.DataGridView1.Visible)
                             ' Alt+End typed in the source pane (the caret was in the target) closes the segment.
                             Main.WebBrowserTarget.Focus()
                             ' The key goes to the source browser while focus is in the target,
                             ' and it still closes the segment and writes its target.
                             Raise(Main.WebBrowserSource, "OnPreviewKeyDown", New PreviewKeyDownEventArgs(Keys.Alt Or Keys.End))
                             Assert.Equal("Bonjour monde.", Targets(0))
                             ' Once the segment closes, the keys go back to the grid.
                             Assert.True(Main.MainGrid.Focused)
                         End Sub)
        Finally
            CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub ParagraphReSegmentsAndConcordanceAndGlossaryTermWork()
        Dim dir As String = NewDir()
        ' The TM unit has the same text as the document, so it can be found again by concordance
        ' after re-segmenting.
        Dim tm As String = MakeTM(dir, "One two three four.", "Un deux trois quatre.")
        ' The glossary file does not exist yet; adding the term creates it, which the assertion
        ' after the Run block checks.
        Dim glossary As String = Path.Combine(dir, "client.txt")
        Dim docx As String = MakeDocx(dir, "<w:r><w:t>One two three four.</w:t></w:r>")
        UiThread.StartProgram()
        Try
            UiThread.Run(Sub()
                             Setup(tm)
                             OpenFirstSegment(docx)
                             Dim companion As Form = Global.PlusTools.My.MyProject.Forms.tmCompanion
                             ' The companion's browser has no engine: the test gives back what the user's Enter after
                             ' "two" leaves in it, the paragraph with that line break.
                             AddHandler companion.Shown, Sub(sender, e)
                                                             ' The lazy match stops at the first </div> that is
                                                             ' followed by the Arg div, so only the segment's own
                                                             ' markup is taken.
                                                             Dim seg As String = Text.RegularExpressions.Regex.Match(docSourceRawNoTags, "<div id=""seg""[^>]*>(.*?)</div><div id=""Arg""").Groups(1).Value
                                                             docSourceRawNoTags = seg.Replace("{pAr}", "</p><p>").Replace("two ", "two</p><p>")
                                                             companion.Close()
                                                         End Sub
                             ' The setting starts off on purpose: re-segmenting turns it on while
                             ' it runs, and the next assertion checks that it is back off.
                             segmentAtSoftBreaks = False   ' the user's setting, which the re-segmenting forces only while it runs
                             ' Alt+PageUp in the open segment starts the re-segmenting that shows
                             ' the companion.
                             EditorKey(Keys.Alt Or Keys.PageUp)
                             Assert.False(segmentAtSoftBreaks)
                             Assert.Equal(2, Main.MainGrid.Rows.Count)
                             ' The "two " that the handler replaced loses its space, so the first
                             ' source is "One two", with no trailing space.
                             Assert.Equal({"One two", "three four."}, Text.RegularExpressions.Regex.Matches(dataBlock, "<source>(.*?)</source>").Cast(Of Text.RegularExpressions.Match).Select(Function(m) m.Groups(1).Value).ToArray)
                             ' The units are numbered again, so the split paragraph now has a unit
                             ' with id 2.
                             Assert.Contains("<trans-unit id=""2"">", dataBlock)

                             ' Concordance on the selected segment's words.
                             fnPtr(fnNb, 0) = 1
                             Key(Keys.Control Or Keys.Alt Or Keys.C)
                             ' thisEntry holds what the concordance shows, here the whole TM
                             ' target.
                             Assert.Contains("Un deux trois quatre.", thisEntry)
                             Assert.True(Global.PlusTools.My.MyProject.Forms.Concordance.Visible)

                             ' The new term, as the "newEntry" dialog returns it, goes into the client glossary.
                             catGlossaryFile(0) = glossary : userUsesGlo1 = True : gloAddToCritical = True : gloAddToAuxiliary = False : gloAddToRemote = False
                             ' The fields come in this order: term, translation, a note, then
                             ' three empty fields.
                             tuFields = {"three", "trois", "a number", "", "", ""}
                             Main.addTermsToGlossary()
                             ' The index in memory holds the term after a carriage return, with
                             ' its translation after a tab.
                             Assert.Contains(vbCr & "three" & vbTab & "trois", CatGloIndex(0))
                         End Sub)
            ' The file is read after the Run block, once the write on the UI thread is done.
            Assert.Contains("three" & vbTab & "trois" & vbTab & "a number", File.ReadAllText(glossary))
        Finally
            CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub BatchTranslatesToFuzzyPretranslatesWithMTAndCommitsAll()
        Dim dir As String = NewDir()
        ' Only the first sentence has an exact match; the TM also holds an unrelated unit.
        Dim tm As String = MakeTM(dir, "Hello world.", "Bonjour le monde.", "A first unit of the memory.", "Une première unité.")
        ' The document has three segments: two sentences and the bold paragraph.
        Dim docx As String = MakeDocx(dir, TwoSentences, BoldParagraph)
        UiThread.StartProgram()
        Try
            UiThread.Run(Sub()
                             Setup(tm, True)
                             Drop(docx)
                             ' Batch translation starts from the current row, so the first row is
                             ' chosen before the keys are sent.
                             fnPtr(fnNb, 0) = 0
                             ' Translate to fuzzy: the exact match goes in, the first other segment opens.
                             Key(Keys.Control Or Keys.Alt Or Keys.Down)
                             Assert.Equal({"Bonjour le monde.", "", ""}, Targets)
                             Assert.True(Main.WebBrowserTarget.Visible)
                             Assert.Equal("This is a test.", docSourceRaw)
                             ' Escape closes the suggestion list, then the segment (unchanged).
                             If Main.DataGridView1.Visible Then EditorKey(Keys.Escape)
                             EditorKey(Keys.Escape)
                             Assert.False(Main.WebBrowserTarget.Visible)
                             ' Pretranslate at 100%: MT for the others, tags kept in place.
                             mtThreshold = 100
                             ' Ctrl+F5 pretranslates the whole document.
                             Key(Keys.Control Or Keys.F5)
                             Dim t() As String = Targets
                             Assert.Equal(3, t.Length)
                             ' The MT output is compared in lower case, so capitalisation does not
                             ' count.
                             Assert.Equal("ce est un test.", t(1).ToLower)
                             ' The bold markup comes back as ph elements 1 and 2 around "bold" in
                             ' the MT target, with the rest of the sentence translated.
                             Assert.Matches("^Second <ph id=""1"">.*</ph>bold<ph id=""2"">.*</ph> paragraphe\.$", t(2))
                             ' autoMode is back to 0 once the run ends; the next step sets it to 3
                             ' on purpose.
                             Assert.Equal(0, autoMode)
                             ' Commit all: the segments the TM lacks go in.
                             autoMode = 3
                             ' With autoMode 3, loopAllSegments walks every segment and commits it
                             ' to the TM.
                             Main.loopAllSegments()
                         End Sub)
            ' The TM is read after the Run block, once the loop has written to it.
            Dim memory As String = File.ReadAllText(tm)

            Assert.Contains(vbTab & "This is a test." & vbTab & "fr-FR" & vbTab, memory)
            ' In the memory the bold tags are stored as the &tA; and &tB; markers around the word.
            Assert.Contains("&tA;bold&tB;", memory)
            Assert.Equal(1, Text.RegularExpressions.Regex.Matches(memory, "Bonjour le monde").Count)
        Finally
            CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub GlossaryTermsOfFourLettersOrLessAreFoundInTheSegment()
        Dim dir As String = NewDir()
        Dim glossary As String = Path.Combine(dir, "client.txt")
        ' The glossary has a "!"-prefixed header naming en-US and fr-FR, then four entries:
        ' "team", "meets", the wildcard "tran*" and "trans". Each entry gives its term and
        ' translation, followed by four tabs.
        File.WriteAllText(glossary, "!Solnorix Glossary" & vbTab & "!JB" & vbTab & "!S=0000000000" & vbTab & "!en-US" & vbTab & "!L=0000000002" & vbTab & "!fr-FR" & vbTab & "!M=0000000000" & vbCrLf & "team" & vbTab & "équipe" & StrDup(4, vbTab) & vbCrLf & "meets" & vbTab & "se réunit" & StrDup(4, vbTab) & vbCrLf &
                          "tran*" & vbTab & "transp." & StrDup(4, vbTab) & vbCrLf & "trans" & vbTab & "trad." & StrDup(4, vbTab) & vbCrLf)
        ' The segment holds "team" and "meets", which must match as whole terms, and
        ' "translation", the word the two "tran" entries are checked against.
        Dim docx As String = MakeDocx(dir, "<w:r><w:t>Our team meets today about the translation.</w:t></w:r>")
        UiThread.StartProgram()
        Try
            UiThread.Run(Sub()
                             Setup("")
                             catGlossaryFile(0) = glossary : userUsesGlo1 = True
                             OpenFirstSegment(docx)
                             ' foundEntries may have empty slots, so each check skips Nothing
                             ' before looking for the translation.
                             Assert.Contains(foundEntries, Function(f) f IsNot Nothing AndAlso f.Contains("équipe"))
                             Assert.Contains(foundEntries, Function(f) f IsNot Nothing AndAlso f.Contains("se réunit"))
                             ' A term that fits the word is kept after one sorted before it that does not ("tran*" for "translation").
                             Assert.Contains(foundEntries, Function(f) f IsNot Nothing AndAlso f.Contains("trad."))
                             EditorKey(Keys.Alt Or Keys.End)
                         End Sub)
        Finally
            CloseAll()
        End Try
    End Sub

    ' An XLIFF of source/target pairs.
    Private Shared Function MakeXliff(ByVal dir As String, ByVal name As String, ByVal ParamArray pairs() As String) As String
        Dim f As String = Path.Combine(dir, name)
        ' Every XLIFF built here has the same language pair and header; only the units change.
        Dim s As New System.Text.StringBuilder("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & "<xliff version=""1.2""><file source-language=""en-US"" target-language=""fr-FR"" datatype=""plaintext"" original=""a.txt""><body>" & vbCrLf)
        For i As Integer = 0 To pairs.Length - 2 Step 2
            ' Unit ids come from the pair index: i = 0, 2, 4 give the ids 1, 2, 3. Text goes in
            ' raw, so a caller must escape "&" itself, and an empty target becomes
            ' <target></target>.
            s.Append("<trans-unit id=""" & (i \ 2 + 1) & """><source>" & pairs(i) & "</source><target>" & pairs(i + 1) & "</target></trans-unit>" & vbCrLf)
        Next
        ' Lines end with CRLF, which the LF test replaces after the file is written.
        File.WriteAllText(f, s.ToString & "</body></file></xliff>")
        Return f
    End Function

    <Fact>
    Public Sub QACheckListsEachSegmentsProblemsOrSaysThereAreNone()
        Dim dir As String = NewDir()
        ' The first target has a 12 that is not in the source and has lost its final period. The
        ' second unit has no problem. The third target lacks the 34 of its source.
        Dim faulty As String = MakeXliff(dir, "faulty.xlf", "See the report.", "Voir la page 12 du rapport", "Good morning.", "Bonjour.", "See page 34.", "Voir la page.")
        Dim clean As String = MakeXliff(dir, "clean.xlf", "Good morning.", "Bonjour.")
        UiThread.StartProgram()
        Try
            UiThread.Run(Sub()
                             Setup("")
                             ' The three checks are turned on, so each problem of the faulty file
                             ' has a rule that reports it.
                             qaVerifyPlaceables = True : qaVerifyTags = True : qaVerifyPunctuation = True
                             Drop(faulty)
                             ' Ctrl+Alt+Q on the grid runs the check and opens the QA window.
                             Key(Keys.Control Or Keys.Alt Or Keys.Q)
                             Dim qa As QAform = Global.PlusTools.My.MyProject.Forms.QAform
                             Assert.True(qa.Visible)
                             ' The text of column 1 of every report row is joined; appending ""
                             ' turns a cell holding Nothing into an empty string.
                             Dim report As String = String.Join(vbLf, qa.dgvGlo.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells(1).Value & ""))
                             Assert.Contains("12", report)
                             Assert.Contains("punctuation", report)
                             ' A number of the source that the target lacks is reported too.
                             Assert.Matches("Untranslatable +34 ", report)
                             ' The problem-free unit does not appear in the report.
                             Assert.DoesNotContain("Bonjour.", report)
                             For r As Integer = 0 To qa.dgvGlo.Rows.Count - 1
                                 Assert.True(CellShowsText(1, r, qa.dgvGlo), "report row " & r)
                             Next
                             qa.Close()
                             ' Messages from earlier steps are cleared, so the next assertion can
                             ' only match the clean file's message.
                             UiThread.DialogTexts.Clear()
                             Drop(clean)
                             ' From the menu, which has the focus from its click and is hidden by the time the message closes.
                             Menu("Run a QA check")
                             Assert.Contains(UiThread.DialogTexts, Function(d) d.Contains("There were no QA errors."))
                         End Sub)
            ' The grid has the keys again.
            UiThread.Pump()
            UiThread.Run(Sub() Assert.True(Main.MainGrid.Focused))
        Finally
            CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub AnalysisReportsTheMatchBands()
        Dim dir As String = NewDir()
        Dim tm As String = MakeTM(dir, "Hello world.", "Bonjour le monde.", "A first unit of the memory.", "Une première unité.")
        ' The third paragraph repeats the first. The expected bands follow from this: the first
        ' "Hello world." is a 100% match of 2 words, its repeat is a repetition of 2 words, and
        ' "This is a test." has no match and 4 words.
        Dim docx As String = MakeDocx(dir, TwoSentences, "<w:r><w:t>Hello world.</w:t></w:r>")
        UiThread.StartProgram()
        Try
            UiThread.Run(Sub()
                             Setup(tm)
                             Drop(docx)
                             ' The analysis runs on the converted .ptxlf file, the file the tab
                             ' has open.
                             Main.analyseOneFile(fileName(fnNb, 0))
                             ' The 50%-74% band is listed even though no segment falls in it.
                             Assert.Contains(">50%-74%", thisEntry)
                             Assert.Contains("<td>Repetitions</td><td>1</td><td>2</td>", thisEntry)
                             Assert.Contains("<td>100%</td><td>1</td><td>2</td>", thisEntry)
                             Assert.Contains("<td>No match</td><td>1</td><td>4</td>", thisEntry)
                             ' The report is shown in the Concordance window, with "Analysis" as
                             ' its title.
                             Assert.Equal("Analysis", Global.PlusTools.My.MyProject.Forms.Concordance.Text)
                             Assert.Equal(0, analysisCounters(10, 10))
                         End Sub)
        Finally
            CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub TranslatedDocxIsSavedAsValidWordAndPlainXliffCannotBe()
        Dim dir As String = NewDir()
        ' Every sentence of the document has an exact match, including the bold paragraph in its
        ' plain-text form.
        Dim tm As String = MakeTM(dir, "Hello world.", "Bonjour le monde.", "This is a test.", "Ceci est un essai.", "Second bold paragraph.", "Second paragraphe en gras.")
        ' The last paragraph is a number alone, which has to come through the save unchanged.
        Dim docx As String = MakeDocx(dir, TwoSentences, BoldParagraph, "<w:r><w:t>2024</w:t></w:r>")
        Dim xlf As String = MakeXliff(dir, "plain.xlf", "Good morning.", "Bonjour.")
        UiThread.StartProgram()
        Try
            UiThread.Run(Sub()
                             Setup(tm)
                             Drop(docx)
                             fnPtr(fnNb, 0) = 0
                             ' With only exact matches, translate to fuzzy fills every segment and
                             ' opens none.
                             Key(Keys.Control Or Keys.Alt Or Keys.Down)
                             Assert.False(Main.WebBrowserTarget.Visible)
                             ' Ctrl+S writes the translated Word document next to the original;
                             ' the assertions after the Run block look for it as letter_fr.docx.
                             Key(Keys.Control Or Keys.S)
                             ' A plain XLIFF records no original file name, so Ctrl+S on it only
                             ' gives the message checked below.
                             Drop(xlf)
                             UiThread.DialogTexts.Clear()
                             Key(Keys.Control Or Keys.S)
                             Assert.Contains(UiThread.DialogTexts, Function(d) d.Contains("The original file name was not found"))
                         End Sub)
            Dim saved As String = Path.Combine(dir, "letter_fr.docx")
            Assert.True(File.Exists(saved))
            Dim xml As New Xml.XmlDocument
            ' Both the archive and the reader are disposed before the assertions, so the file is
            ' not left open.
            Using z As New ZipArchive(File.OpenRead(saved)), r As New StreamReader(z.GetEntry("word/document.xml").Open())
                xml.LoadXml(r.ReadToEnd)
            End Using
            ' InnerText joins the paragraphs with nothing between them. The space between the two
            ' sentences of the first paragraph is kept, so "essai." and "Second" touch but
            ' "monde." and "Ceci" do not.
            Assert.Equal("Bonjour le monde. Ceci est un essai.Second paragraphe en gras.2024", xml.DocumentElement.InnerText)
            ' Only one w:b is left, so the bold markup came back exactly once.
            Assert.Single(xml.GetElementsByTagName("w:b"))
        Finally
            CloseAll()
        End Try
    End Sub

    ' Rules of the tags: a sentence's inner markup becomes numbered codes, the target may move them or
    ' lose one, and the Word XML that comes back is still whole.
    <Fact>
    Public Sub TagsGoFromWordToDisplayToXliffAndBackWhole()
        UiThread.StartProgram()
        Try
            UiThread.Run(Sub()
                             ' The Word XML holds three runs, the middle one bold, and an escaped
                             ' "&" that must stay escaped in every form it takes.
                             Dim xml As String = "<w:document xmlns:w=""x""><w:body><w:p><w:r><w:t xml:space=""preserve"">Press </w:t></w:r><w:r><w:rPr><w:b/></w:rPr><w:t>Save</w:t></w:r><w:r><w:t xml:space=""preserve""> now &amp; then.</w:t></w:r></w:p></w:body></w:document>"
                             Dim ptx As String = xml
                             docId = 1
                             ' XML_to_XLIFF rewrites ptx in place; the next line reads the source
                             ' out of the result.
                             XML_to_XLIFF(ptx, 1, "")
                             Dim src As String = Text.RegularExpressions.Regex.Match(ptx, "<source>(.*?)</source>").Groups(1).Value
                             ' tagList is reset so the display numbers the codes from 1: here 1
                             ' opens the bold run and 2 closes it.
                             resetTwoDimStringArray(tagList)
                             ' In the display form each code becomes its number between the
                             ' lessThan and moreThan marks, and "&amp;" is left as it is.
                             Dim shown As String = tagXLIFFSegment_To_Display(src, 0, 1, False)
                             Assert.Equal("Press " & lessThan & "1" & moreThan & "Save" & lessThan & "2" & moreThan & " now &amp; then.", shown)
                             ' The target as the editor returns it: tag buttons, and the tags around another word.
                             Dim edited As String = tagXLIFFSegment_To_HTML("Appuyez " & lessThan & "1" & moreThan & "maintenant" & lessThan & "2" & moreThan & " &amp; Enregistrer.", 100, "#000000", "#ffffff", False)
                             ' Only the contents of the seg div are kept, where the codes are
                             ' input elements.
                             edited = Text.RegularExpressions.Regex.Match(edited, "<div id=""seg""[^>]*>(.*?)</div>").Groups(1).Value
                             Assert.Contains("<input", edited)
                             Dim trg As String = untagXLIFFSegment_To_VisibleText(edited)
                             ' The expected target is built from the source by replacing its words
                             ' while capturing its ph elements, so the target must carry the same
                             ' ph contents, moved.
                             Assert.Equal(Text.RegularExpressions.Regex.Replace(src, "Press (<ph id=""1"">.*?</ph>)Save(<ph id=""2"">.*?</ph>) now &amp; then\.", "Appuyez $1maintenant$2 &amp; Enregistrer."), trg)
                             Dim back As String = ptx.Replace("<target></target>", "<target>" & trg & "</target>")
                             ' XLIFF_to_XML rewrites back in place into Word XML, which must then
                             ' load without error.
                             XLIFF_to_XML(back)
                             Dim doc As New Xml.XmlDocument : doc.LoadXml(back)
                             ' "&amp;" reads as "&" once parsed, so the ampersand came through
                             ' escaped exactly once.
                             Assert.Equal("Appuyez maintenant & Enregistrer.", doc.DocumentElement.InnerText)
                             ' The w:b's parent is the run properties, and their parent is the
                             ' run, whose text shows that the bold moved with the word.
                             Assert.Equal("maintenant", doc.GetElementsByTagName("w:b")(0).ParentNode.ParentNode.InnerText)
                             ' A target that lost the closing code gets it back after its text.
                             back = ptx.Replace("<target></target>", "<target>" & Text.RegularExpressions.Regex.Replace(trg, "<ph id=""2"">.*?</ph>", "") & "</target>")
                             XLIFF_to_XML(back)
                             doc.LoadXml(back)
                             Assert.Equal("Appuyez maintenant &amp; Enregistrer.".Replace("&amp;", "&"), doc.DocumentElement.InnerText)
                         End Sub)
        Finally
            ' No document tab was opened here, so closing the program is enough.
            UiThread.CloseProgram()
        End Try
    End Sub

    ' Rule: a TM match that differs from the segment only by its numbers is taken (tmTargetRaw, the
    ' best match's target) with the segment's numbers.
    <Fact>
    Public Sub TMMatchTakesTheSegmentsNumbers()
        Dim dir As String = NewDir()
        ' The TM has units for each rule below: a number that differs, an ampersand, quotes, a
        ' look-alike with a literal "<b>" placed after the quoted unit, a target holding "<b>",
        ' and a source full of accented letters.
        Dim tm As String = MakeTM(dir, "See page 5 of the report.", "Voir la page 5 du rapport.", "Tom & Jerry run.", "Tom et Jerry courent.",
                                  "A ""quoted"" word here.", "Un mot « cité » ici.", "A <b> word here.", "Un mot <b> ici.", "All in bold.", "Tout en gras <b>.", "Un café déjà prêt à côté.", "A coffee ready nearby.")
        ' The memory is written again with a UTF-8 byte order mark, so the index has to point at
        ' the right lines despite the extra bytes at the start.
        File.WriteAllText(tm, File.ReadAllText(tm), New System.Text.UTF8Encoding(True))
        ' The document's "&" is escaped as "&amp;" because it sits in Word XML; the TM holds it
        ' raw.
        Dim docx As String = MakeDocx(dir, "<w:r><w:t>See page 7 of the report.</w:t></w:r>", "<w:r><w:t>Tom &amp; Jerry run.</w:t></w:r>",
                                      "<w:r><w:t>A ""quoted"" word here.</w:t></w:r>", "<w:r><w:t>All in bold.</w:t></w:r>", "<w:r><w:t>Un café déjà prêt à côté.</w:t></w:r>")
        UiThread.StartProgram()
        Try
            UiThread.Run(Sub()
                             Setup(tm)
                             OpenFirstSegment(docx)
                             Assert.StartsWith("TM 100", tmTUs(0))
                             ' The TM unit has 5 and the segment has 7, so the target taken is the
                             ' TM's target with 5 replaced by 7.
                             Assert.Equal("Voir la page 7 du rapport.", tmTargetRaw)
                             ' The match goes into the document with the segment's number.
                             EditorKey(Keys.Alt Or Keys.Down)
                             ' The TM holds text as it reads: an "&" of the document matches it.
                             Assert.StartsWith("TM 100", tmTUs(0))
                             ' An exact match stays the match when a look-alike unit comes after it in the TM.
                             EditorKey(Keys.Alt Or Keys.Down)
                             Assert.StartsWith("TM 100", tmTUs(0))
                             ' A TM target's "<" goes into the document as text.
                             EditorKey(Keys.Alt Or Keys.Down)
                             EditorKey(Keys.Alt Or Keys.Down)
                             ' A TM line of many accented letters is found where its index says.
                             Assert.StartsWith("TM 100", tmTUs(0))
                             EditorKey(Keys.Alt Or Keys.End)
                             ' The TM's literal "<b>" ends up escaped in the document, and every
                             ' other target arrives as the TM holds it.
                             Assert.Equal({"Voir la page 7 du rapport.", "Tom et Jerry courent.", "Un mot « cité » ici.", "Tout en gras &lt;b&gt;.", "A coffee ready nearby."}, Targets)
                         End Sub)
        Finally
            CloseAll()
        End Try
    End Sub

    ' A suggestion holding tag marks (drawn in a taller fallback font) shows its text in the list.
    <Fact>
    Public Sub ATaggedSuggestionShowsItsTextInTheList()
        ' With MT on and no TM, the only suggestion is the MT translation of the bold paragraph.
        Dim docx As String = MakeDocx(NewDir(), BoldParagraph)
        UiThread.StartProgram()
        Try
            UiThread.Run(Sub()
                             Setup("", True)
                             OpenFirstSegment(docx)
                         End Sub)
            UiThread.Pump(1500)   ' the MT reply comes into the list
            UiThread.Run(Sub()
                             ' The suggestion keeps its tag codes, drawn with the lessThan mark.
                             Assert.Contains(lessThan, CStr(Main.DataGridView1.Rows(0).Cells(1).Value))
                             Assert.True(CellShowsText(1, 0, Main.DataGridView1))
                         End Sub)
        Finally
            CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub TheSegmentThatTranslateToFuzzyOpensHasTheKeys()
        Dim dir As String = NewDir()
        Dim tm As String = MakeTM(dir, "Hello world.", "Bonjour le monde.", "A first unit of the memory.", "Une première unité.")
        Dim docx As String = MakeDocx(dir, TwoSentences)
        UiThread.StartProgram()
        Try
            UiThread.Run(Sub()
                             Setup(tm)
                             Drop(docx)
                             fnPtr(fnNb, 0) = 0
                             ' The grid has the focus first, so the assertion that follows shows
                             ' the focus really moved to the opened segment.
                             Main.MainGrid.Focus()
                             ' The run's progress window comes and goes, then the segment without an exact match opens.
                             Key(Keys.Control Or Keys.Alt Or Keys.Down)
                         End Sub)
            ' Pump lets the progress window close and the segment open before focus is checked.
            UiThread.Pump()
            UiThread.Run(Sub()
                             Assert.True(Main.WebBrowserTarget.Visible)
                             Assert.True(Main.WebBrowserTarget.Focused)
                             EditorKey(Keys.Alt Or Keys.End)
                             ' The same from the menu, on the first row.
                             fnPtr(fnNb, 0) = 0
                             Menu("Translate to fuzzy")
                         End Sub)
            UiThread.Pump()
            UiThread.Run(Sub() Assert.True(Main.WebBrowserTarget.Focused))
        Finally
            CloseAll()
        End Try
    End Sub

    <Fact>
    Public Sub AUnitClosedUnchangedShowsItsSourceAndTargetInItsRow()
        ' The first unit is translated and the second is empty, so the first one can be closed
        ' unchanged.
        Dim xlf As String = MakeXliff(NewDir(), "tasks.xlf", "Yes.", "Oui.", "Open the book.", "")
        UiThread.StartProgram()
        Try
            UiThread.Run(Sub()
                             Setup("")
                             OpenFirstSegment(xlf)
                             ' Unit 1 closed unchanged by Alt+Down shows its own source again, while unit 2 is open.
                             EditorKey(Keys.Alt Or Keys.Down)
                             Assert.Equal("Yes.", Main.MainGrid.Rows(0).Cells(gridSourceIdx).Value.ToString.Trim)
                             Assert.Equal("Oui.", Main.MainGrid.Rows(0).Cells(gridTargetIdx).Value.ToString.Trim)
                             ' The tab's close mark, while unit 2 is open, only says so: the document stays open.
                             UiThread.DialogTexts.Clear()
                             ' Clicking the close mark while a segment is open only shows a
                             ' message: the file and its rows stay as they were.
                             Raise(Main.tabX0, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
                             Assert.Contains(UiThread.DialogTexts, Function(d) d.Contains("A segment is opened"))
                             Assert.Equal(xlf, fileName(fnNb, 0))
                             Assert.Equal(2, Main.MainGrid.Rows.Count)
                         End Sub)
        Finally
            ' CloseAll ends the open segment before it clicks the close mark, so this time the tab
            ' does close.
            CloseAll()
        End Try
    End Sub

End Class
