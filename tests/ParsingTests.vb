Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions

' Opening each file type in the grid, converting between them with Ctrl+T, and the parsing rules of
' their entries (tags with attributes, entities, UTF-16 and non-ASCII text).
Public Class ParsingTests

    ''' <summary>
    ''' T is the tab that separates the fields of every WFC text line; StrDup(n, T) appends n empty
    ''' fields to pad a line.
    ''' </summary>
    Private Const T As String = vbTab

    ''' <summary>
    ''' Opens a file the way a user does: it sets the address box, then raises its OnKeyDown with
    ''' Enter through Raise. After this, fnNb is the tab of the opened file, and the assertions that
    ''' follow read the file through it.
    ''' </summary>
    Private Shared Sub TypeInAddressBar(ByVal thePath As String)
        Main.addressBox.Text = thePath
        Raise(Main.addressBox, "OnKeyDown", New KeyEventArgs(Keys.Enter))
    End Sub

    ''' <summary>
    ''' Clicks the close control tabX0 until nbrTabs drops below 1. There are at most five clicks,
    ''' so a click that closes nothing cannot loop forever. Tabs are closed inside UiThread.Run,
    ''' before UiThread.CloseProgram.
    ''' </summary>
    Private Shared Sub CloseAllTabs()
        For i As Integer = 1 To 5
            If nbrTabs < 1 Then Exit For
            Raise(Main.tabX0, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
        Next
    End Sub

    ''' <summary>
    ''' Reads a grid cell as trimmed text. The cell must hold a value, because ToString on a Nothing
    ''' Value throws.
    ''' </summary>
    Private Shared Function Cell(ByVal row As Integer, ByVal col As Integer) As String
        Return Main.MainGrid.Rows(row).Cells(col).Value.ToString.Trim
    End Function

    ' A WFC TM: the "%" header line, then one line per entry.
    Private Shared Function TmText() As String
        Return "%20240105~101500" & T & "%JB" & T & "%S=0000000000" & T & "%en-US" & T & "%L=0000000003" & T & "%fr-FR" & T & "%M=0000000000" & T & "Solnorix Classic TM" & StrDup(8, T) & vbCrLf &
            "20240105~101500" & T & "JB" & T & "0" & T & "en-US" & T & "Hello world" & T & "fr-FR" & T & "Bonjour le monde" & StrDup(5, T) & vbCrLf &
            "20240106~101600" & T & "AN" & T & "2" & T & "en-US" & T & "The cat &tA;sleeps&tB; <b> & ""q""" & T & "fr-FR" & T & "Le chat &tA;dort&tB;" & StrDup(5, T) & vbCrLf &
            "20240107~101700" & T & "JB" & T & "0" & T & "en-US" & T & "Crème brûlée for 5 €" & T & "fr-FR" & T & "Crème brûlée pour 5 €" & StrDup(5, T) & vbCrLf
    End Function

    ' Fields 0 to 6 of the entries of a WFC text file (the header and blank lines left out).
    Private Shared Function Entries(ByVal file As String) As List(Of String)
        Dim result As New List(Of String)
        For Each line As String In IO.File.ReadAllLines(file)
            ' Blank lines, "%" TM headers and "!" glossary headers are skipped. This lets a
            ' header-less converted file compare equal to its source.
            If line.Trim.Length = 0 Or line.StartsWith("%") Or line.StartsWith("!") Then Continue For
            ' Seven tabs are appended before splitting, so Take(7) always yields seven fields. For
            ' example, "a" & T & "b" becomes "a", "b" and five empty fields. Fields after the
            ' seventh are dropped, so different trailing padding after a round trip does not
            ' matter.
            result.Add(String.Join(T, (line & StrDup(7, T)).Split(CChar(T)).Take(7)))
        Next
        Return result
    End Function

    <Fact>
    Public Sub TheTabsOfTheIniShowTmGlossaryTmxAndTbxEntriesInTheirColumns()
        Dim dir As String = NewDir()
        Dim tm As String = Path.Combine(dir, "tm.txt"), glo As String = Path.Combine(dir, "glo.txt")
        Dim tmx As String = Path.Combine(dir, "mem.tmx"), tbx As String = Path.Combine(dir, "terms.tbx")
        File.WriteAllText(tm, TmText())
        ' The glossary has no "!" header, so its first line is already an entry.
        File.WriteAllText(glo, "house" & T & "maison" & T & "building" & T & T & T & vbCrLf & "snow" & T & "neige" & T & "weather; ñ" & T & T & T & vbCrLf)
        ' A single tu, with an "&amp;" entity and an em dash, checks entity and UTF-8 handling in
        ' the TMX tab.
        File.WriteAllText(tmx, "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & "<tmx version=""1.4"">" & vbCrLf &
            "<header creationtool=""x"" datatype=""plaintext"" segtype=""sentence"" adminlang=""en-US"" srclang=""en-US"" o-tmf=""x""/>" & vbCrLf & "<body>" & vbCrLf &
            "<tu creationdate=""20230101T120000Z"" creationid=""joe"" usagecount=""3"">" & vbCrLf &
            "  <tuv xml:lang=""en-US""><seg>Tom &amp; Jerry</seg></tuv>" & vbCrLf & "  <tuv xml:lang=""fr-FR""><seg>Tom et Jerry — ça</seg></tuv>" & vbCrLf & "</tu>" & vbCrLf &
            "</body>" & vbCrLf & "</tmx>" & vbCrLf)
        File.WriteAllText(tbx, "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & "<tbx type=""TBX-Basic"" style=""dca"" xml:lang=""en"" xmlns=""urn:iso:std:iso:30042:ed-2"">" & vbCrLf &
            "<tbxHeader><fileDesc><sourceDesc><p>test</p></sourceDesc></fileDesc></tbxHeader>" & vbCrLf & "<text>" & vbCrLf & "<body>" & vbCrLf &
            "<conceptEntry id=""1"">" & vbCrLf & "  <langSec xml:lang=""en""><termSec><term>printer</term></termSec></langSec>" & vbCrLf &
            "  <langSec xml:lang=""de""><termSec><term>Drucker</term></termSec></langSec>" & vbCrLf & "</conceptEntry>" & vbCrLf &
            "<conceptEntry id=""2"">" & vbCrLf & "  <langSec xml:lang=""de""><termSec><term>Bürostuhl</term></termSec></langSec>" & vbCrLf &
            "  <langSec xml:lang=""en""><termSec><term>office chair</term></termSec></langSec>" & vbCrLf & "</conceptEntry>" & vbCrLf &
            "</body>" & vbCrLf & "</text>" & vbCrLf & "</tbx>" & vbCrLf)

        ' The ini names the four tabs (and the languages of the XML files), as the last session left them.
        Dim iniFile As String = Path.Combine(UiThread.SettingsDir, "PlusTools.ini")
        ' A fresh ini is built from the existing one. Only the File#, CurrentTab and section lines
        ' are dropped, so other settings survive while this test's four files replace the last
        ' session's tabs.
        Dim ini As New StringBuilder("[Solnorix PlusTools]" & vbCrLf)
        If File.Exists(iniFile) Then
            For Each line As String In File.ReadAllLines(iniFile)
                If Not line.StartsWith("File#") And Not line.StartsWith("CurrentTab=") And Not line.StartsWith("[") Then ini.AppendLine(line)
            Next
        End If
        ini.AppendLine("File#1PathName=" & tm).AppendLine("File#2PathName=" & glo)
        ini.AppendLine("File#3PathName=" & tmx).AppendLine("File#3Languages=en-US,fr-FR")
        ini.AppendLine("File#4PathName=" & tbx).AppendLine("File#4Languages=en,de").AppendLine("CurrentTab=0")
        File.WriteAllText(iniFile, ini.ToString)
        ' A TM of 2019 with "-" in its dates and language codes too long to be checked.
        Dim tm2019 As String = Path.Combine(dir, "tm2019.txt")
        ' "2024010" becomes "2019031", so "20240105~101500" becomes "20190315-101500". The "~"
        ' becomes "-", and every "en-US" in the header and the entries becomes "sr-Latn-RS".
        File.WriteAllText(tm2019, TmText().Replace("2024010", "2019031").Replace("~", "-").Replace("en-US", "sr-Latn-RS"))

        ' The program is started only after the ini and the files exist, because the test expects
        ' it to open the four tabs the ini names.
        UiThread.StartProgram()
        Try
            UiThread.Run(Sub()
                             Assert.Equal(4, nbrTabs)
                             ' WFC TM: date, user, count, languages, source and target in their columns.
                             Assert.Equal(0, fnNb)
                             ' fnPtr(tab, 3) holds the file type, as OnSlot22 sets it: 1 TM, 2
                             ' glossary, 3 TMX, 4 TBX.
                             Assert.Equal(1, fnPtr(0, 3))
                             ' The header line makes no row, so three entries give three rows.
                             Assert.Equal(3, Main.MainGrid.Rows.Count)
                             Assert.Equal("Source", Main.MainGrid.Columns(4).HeaderText)
                             Assert.Equal("20240106~101600", Cell(1, 0))
                             Assert.Equal("en-US", Cell(1, 3))
                             Assert.Equal("Crème brûlée for 5 €", Cell(2, 4))
                             Assert.Equal("Crème brûlée pour 5 €", Cell(2, 6))
                             Assert.Equal("en-US", flObject(0).bSourceLang)

                             ' Clicking a tab label switches the grid to that file; tabLabel1 is
                             ' the second tab.
                             Raise(Main.tabLabel1, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
                             Assert.Equal(2, fnPtr(1, 3))
                             Assert.Equal("Source term", Main.MainGrid.Columns(0).HeaderText)
                             Assert.Equal(2, Main.MainGrid.Rows.Count)
                             Assert.Equal("maison", Cell(0, 1))
                             Assert.Equal("weather; ñ", Cell(1, 2))

                             Raise(Main.tabLabel2, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
                             Assert.Equal(3, fnPtr(2, 3))
                             Assert.Equal(1, Main.MainGrid.Rows.Count)
                             ' The user column comes from creationid. Contains is used for the
                             ' source so that the assertion does not depend on how "&amp;" is
                             ' shown.
                             Assert.Equal("joe", Cell(0, 1))
                             Assert.Contains("Jerry", Cell(0, 4))
                             Assert.Equal("fr-FR", Cell(0, 5))
                             Assert.Equal("Tom et Jerry — ça", Cell(0, 6))

                             ' TBX: each term comes from the section of its language, whatever their order.
                             Raise(Main.tabLabel3, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
                             Assert.Equal(4, fnPtr(3, 3))
                             Assert.Equal(2, Main.MainGrid.Rows.Count)
                             Assert.Equal("Drucker", Cell(0, 1))
                             Assert.Equal("office chair", Cell(1, 0))
                             Assert.Equal("Bürostuhl", Cell(1, 1))
                             ' Its dates make it a TM all the same: its entries show in the TM's columns.
                             TypeInAddressBar(tm2019)
                             ' The file opens in a new tab at fnNb. Type 1 shows it was taken as a
                             ' TM despite its ".txt" dates with "-".
                             Assert.Equal(1, fnPtr(fnNb, 3))
                             Assert.Equal("sr-Latn-RS", Cell(0, 3))
                             Assert.Equal("Hello world", Cell(0, 4))
                             CloseAllTabs()
                         End Sub)
        Finally
            ' The program is closed in Finally, so that a failed assertion does not leave it
            ' running for the next test.
            UiThread.CloseProgram()
        End Try
    End Sub

    <Fact>
    Public Sub CtrlTConvertsTmToTmxAndBackAndGlossaryToTbxAndBack()
        Dim dir As String = NewDir()
        Dim tm As String = Path.Combine(dir, "tm.txt"), glo As String = Path.Combine(dir, "glo.txt")
        File.WriteAllText(tm, TmText())
        File.WriteAllText(glo, "!Solnorix Glossary" & T & "!JB" & T & "!S=0000000000" & T & "!en-US" & T & "!L=0000000002" & T & "!fr-FR" & T & "!M=0000000000" & StrDup(8, T) & vbCrLf &
                          "house" & T & "maison" & T & "building" & T & T & T & vbCrLf & "snow" & T & "neige" & T & "weather; ñ" & T & T & T & vbCrLf)
        UiThread.StartProgram()
        Try
            UiThread.Run(Sub()
                             TypeInAddressBar(tm)
                             ' Cancel at the languages converts nothing.
                             UiThread.Answer("Cancel")
                             Raise(Main.MainGrid, "OnKeyDown", New KeyEventArgs(Keys.Control Or Keys.T))
                             Assert.False(File.Exists(Path.Combine(dir, "tm.tmx")))
                             ' The languages are confirmed, and the new file is not opened in a tab.
                             UiThread.Answer("OK", "No")
                             Raise(Main.MainGrid, "OnKeyDown", New KeyEventArgs(Keys.Control Or Keys.T))
                         End Sub)
            ' The converted file takes the source's name with a ".tmx" extension.
            Dim tmx As String = Path.Combine(dir, "tm.tmx")
            Assert.Equal(3, Regex.Matches(File.ReadAllText(tmx), "<tu ").Count)
            ' "&" inside "&tA;" is escaped like any other "&", so the marker survives the
            ' conversion as plain text. The tag and the quotes become "&lt;b&gt;" and "&quot;".
            Assert.Contains("<seg>The cat &amp;tA;sleeps&amp;tB; &lt;b&gt; &amp; &quot;q&quot;</seg>", File.ReadAllText(tmx))
            File.Copy(tmx, Path.Combine(dir, "back.tmx"))
            UiThread.Run(Sub()
                             TypeInAddressBar(Path.Combine(dir, "back.tmx"))
                             Assert.Equal(3, fnPtr(fnNb, 3))
                             Assert.Equal(3, Main.MainGrid.Rows.Count)
                             UiThread.Answer("OK", "No")
                             Raise(Main.MainGrid, "OnKeyDown", New KeyEventArgs(Keys.Control Or Keys.T))
                             ' The TMX stays on view in its tab; converting again into the TXT now open in a tab opens no second one.
                             Assert.Equal(3, Main.MainGrid.Rows.Count)
                             ' The TMX's tab number is taken before back.txt is opened, since
                             ' opening it changes fnNb.
                             Dim tmxTab As Integer = fnNb
                             TypeInAddressBar(Path.Combine(dir, "back.txt"))
                             ' The TMX tab is reselected so that the next Ctrl+T converts the TMX
                             ' again, into back.txt, which is now open in a tab.
                             Raise(CType(Main.Controls("tabLabel" & tmxTab), Label), "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
                             Dim tabs As Integer = nbrTabs
                             UiThread.Answer("OK", "OK", "OK", "OK")
                             Raise(Main.MainGrid, "OnKeyDown", New KeyEventArgs(Keys.Control Or Keys.T))
                             Assert.Equal(tabs, nbrTabs)
                         End Sub)
            ' Only the first seven fields of the entries are compared, so the round trip may drop
            ' the header and change the padding.
            Assert.Equal(Entries(tm), Entries(Path.Combine(dir, "back.txt")))

            UiThread.Run(Sub()
                             TypeInAddressBar(glo)
                             ' Source and target language prompts, the languages, then no new tab.
                             UiThread.Answer("OK", "OK", "OK", "No")
                             Raise(Main.MainGrid, "OnKeyDown", New KeyEventArgs(Keys.Control Or Keys.T))
                         End Sub)
            Dim tbx As String = Path.Combine(dir, "glo.tbx")
            ' There is one conceptEntry per glossary entry.
            Assert.Equal(2, Regex.Matches(File.ReadAllText(tbx), "<conceptEntry ").Count)
            ' The copy makes the back conversion write terms.txt rather than overwrite glo.txt.
            File.Copy(tbx, Path.Combine(dir, "terms.tbx"))
            UiThread.Run(Sub()
                             TypeInAddressBar(Path.Combine(dir, "terms.tbx"))
                             Assert.Equal(4, fnPtr(fnNb, 3))
                             UiThread.Answer("OK", "No")
                             Raise(Main.MainGrid, "OnKeyDown", New KeyEventArgs(Keys.Control Or Keys.T))
                         End Sub)
            ' Index 0 is not checked; the entries are expected from the second line on.
            Dim back As String() = File.ReadAllLines(Path.Combine(dir, "terms.txt"))
            Assert.Contains("house" & T & "maison" & T & "building", back(1))
            Assert.Contains("snow" & T & "neige" & T & "weather; ñ", back(2))
            UiThread.Run(Sub() CloseAllTabs())
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    ' Runs a parsing rule on slot 22 as a file of the given type, and puts the shared state back.
    Private Shared Sub OnSlot22(ByVal fileType As Integer, ByVal rule As Action)
        ' The rule runs on the UI thread because it reads and writes the program's shared state.
        UiThread.Run(Sub()
                         ' fnNb and both entry tags are saved so that they can be restored even if
                         ' the rule throws. theJob is not saved here; tests that change it restore
                         ' it themselves.
                         Dim savedNb As Integer = fnNb, savedStart As String = startEntryTag, savedEnd As String = endEntryTag
                         fnNb = 22
                         ' Flag 5 is set for types above 2 and flag 6 for even types. Type 3 (TMX)
                         ' gives 1 and 0; type 1 (TM) gives 0 and 0; type 4 (TBX) gives 1 and 1.
                         fnPtr(22, 3) = fileType : fnPtr(22, 5) = If(fileType > 2, 1, 0) : fnPtr(22, 6) = If(fileType Mod 2 = 0, 1, 0)
                         ' The slot's column settings are cleared so that earlier use of slot 22
                         ' cannot change how lines split.
                         For c As Integer = 0 To 21 : nCol(22, c) = "" : Next
                         flObject(22).bSourceLang = "en-US" : flObject(22).bTargetLang = "fr-FR"
                         ' A TMX entry is bounded by "<tu" and "</tu>"; a text line is bounded by
                         ' line feeds.
                         startEntryTag = If(fileType = 3, "<tu", vbLf) : endEntryTag = If(fileType = 3, "</tu>", vbLf)
                         Try
                             rule()
                         Finally
                             fnNb = savedNb : startEntryTag = savedStart : endEntryTag = savedEnd
                             ' Flags 0 to 11 of slot 22 are zeroed, so the slot is left empty
                             ' after every rule.
                             For c As Integer = 0 To 11 : fnPtr(22, c) = 0 : Next
                         End Try
                     End Sub)
    End Sub

    <Fact>
    Public Sub TmxSegmentsKeepTheirTagsInTheGridAndLoseThemAsText()
        OnSlot22(3, Sub()
                        ' The tu's languages differ from the file's en-US and fr-FR: "EN-us" by
                        ' case and "fr-CA" by region.
                        Dim tu As String = "<tu tuid=""7"" creationdate=""20230101T120000Z""><prop type=""client"">ACME</prop>" &
                            "<tuv xml:lang=""EN-us""><seg>Click <bpt i=""1"" x=""1"">&lt;b&gt;</bpt>here<ept i=""1"">&lt;/b&gt;</ept> &amp; AT&T &#233;</seg></tuv>" &
                            "<tuv xml:lang=""fr-CA""><seg>Cliquez ici</seg></tuv></tu>" & vbCrLf
                        ' Language variants match by their first two letters when the exact code is missing.
                        Assert.Equal(1, lineStatusAndSplit(tu, True))
                        ' tuFields keeps the language code as the tu writes it, not the file's
                        ' code.
                        Assert.Equal("EN-us", tuFields(3))
                        ' The source field keeps its inline bpt markup and its escaped entities.
                        Assert.StartsWith("Click <bpt i=""1"" x=""1"">&lt;b&gt;</bpt>here", tuFields(4))
                        ' xCol(10, 4) is the zero-based offset of the source text within the tu.
                        ' Mid counts from 1, hence the +1.
                        Assert.Equal("Click", Mid(tu, xCol(10, 4) + 1, 5))
                        Dim k As Integer = 0
                        ' k is passed by reference and counts the lines produced.
                        Dim line As String = splitTMXGetColsAndWfcTxt(tu, k)
                        Assert.Equal(1, k)
                        ' "20230101T120000Z" becomes "20230101~120000". The user is empty and the
                        ' count is "0" because the tu has neither attribute. The bpt and ept
                        ' elements go with their content, and "&amp;" and "&#233;" are decoded.
                        Assert.Equal("20230101~120000" & T & T & "0" & T & "EN-us" & T & "Click here & AT&T é" & T & "fr-CA" & T & "Cliquez ici", String.Join(T, line.Split(CChar(T)).Take(7)))
                        ' A tu without a variant in the file's languages is malformed; markup around entries is not an entry.
                        Assert.Equal(2, lineStatusAndSplit("<tu><tuv xml:lang=""de""><seg>x</seg></tuv></tu>", True))
                        Assert.Equal(-3, lineStatusAndSplit("<body>" & vbCrLf, True))
                    End Sub)
    End Sub

    <Fact>
    Public Sub TabTextLinesAreHeadersEntriesOrMalformed()
        OnSlot22(1, Sub()
                        Assert.Equal(0, lineStatusAndSplit("%20240105~101500" & T & "%JB" & T & "%S=0000000000" & T & "%en-US" & vbCrLf, True))
                        ' A line starting with spaces and "FileCharacters=" is taken as a header,
                        ' like a "%" line.
                        Assert.Equal(0, lineStatusAndSplit("  FileCharacters=120; Filter=x    (2 lines);" & T & "%S=00" & vbCrLf, True))
                        ' Four fields are too few for an entry, so the line is malformed.
                        Assert.Equal(2, lineStatusAndSplit("20240105~101500" & T & "JB" & T & "0" & T & "en-US" & vbCrLf, True))
                        Dim entry As String = "20240105~101500" & T & "JB" & T & "0" & T & "en-US" & T & "Ελληνικά" & T & "fr-FR" & T & "Grec" & T & T
                        Assert.Equal(1, lineStatusAndSplit(entry & vbCrLf, True))
                        Assert.Equal("Ελληνικά", tuFields(4))
                        ' xCol(10, 6) is the zero-based offset of the target text within the line,
                        ' the same offset IndexOf returns.
                        Assert.Equal(entry.IndexOf("Grec"), xCol(10, 6))
                        ' In a filtered block during a job, a selected line counts as selected and an unselected one is left out.
                        Dim savedJob As Integer = theJob
                        theJob = 13
                        ' The same entry followed by ChrW(3), then ChrW(4) or ChrW(5), and "!!"
                        ' gives 3 in the first case and 0 in the second, the status values the
                        ' comment above describes.
                        Assert.Equal(3, lineStatusAndSplit(entry & ChrW(3) & ChrW(4) & "!!" & vbCrLf, True))
                        Assert.Equal(0, lineStatusAndSplit(entry & ChrW(3) & ChrW(5) & "!!" & vbCrLf, True))
                        theJob = savedJob
                        ' tuFields(6) still holds "Grec" after the two filtered-block calls.
                        Assert.Equal("Grec", tuFields(6))
                    End Sub)
    End Sub

    <Fact>
    Public Sub Utf16TmShowsItsNonAsciiText()
        Dim dir As String = NewDir()
        Dim tm As String = Path.Combine(dir, "utf16.txt")
        ' Encoding.Unicode writes UTF-16 little-endian with a byte order mark.
        File.WriteAllText(tm, TmText().Replace("Hello world", "日本語のテキスト").Replace("Bonjour le monde", "Текст"), Encoding.Unicode)
        UiThread.StartProgram()
        Try
            UiThread.Run(Sub()
                             TypeInAddressBar(tm)
                             ' A bUnicode of 2 is what the program records for this UTF-16 file.
                             Assert.Equal(2, flObject(fnNb).bUnicode)
                             Assert.Equal(3, Main.MainGrid.Rows.Count)
                             Assert.Equal("日本語のテキスト", Cell(0, 4))
                             Assert.Equal("Текст", Cell(0, 6))
                             CloseAllTabs()
                         End Sub)
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub

    <Fact>
    Public Sub CancelAtTheLanguagesOfAConversionLeavesTheFileOfThatNameAsItWas()
        Dim dir As String = NewDir()
        Dim tm As String = Path.Combine(dir, "conv.txt")
        File.WriteAllText(tm, TmText())
        Dim before As Byte() = File.ReadAllBytes(tm)
        UiThread.StartProgram()
        Try
            UiThread.Run(Sub()
                             TypeInAddressBar(tm)
                             ' The conversion is confirmed with OK and the new conv.tmx is not
                             ' opened.
                             UiThread.Answer("OK", "No")
                             Raise(Main.MainGrid, "OnKeyDown", New KeyEventArgs(Keys.Control Or Keys.T))
                             TypeInAddressBar(Path.Combine(dir, "conv.tmx"))
                             ' Back to conv.txt: its overwrite is agreed (OK), the languages are cancelled.
                             InBusForm(Sub(f) f.Button2.PerformClick())
                             ' Converting conv.tmx targets conv.txt, the file whose bytes were
                             ' saved.
                             Raise(Main.MainGrid, "OnKeyDown", New KeyEventArgs(Keys.Control Or Keys.T))
                             CloseAllTabs()
                         End Sub)
            Assert.Equal(before, File.ReadAllBytes(tm))
        Finally
            UiThread.CloseProgram()
        End Try
    End Sub
End Class
