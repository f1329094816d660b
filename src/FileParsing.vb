Imports System.Text.RegularExpressions

' Entry parsing of every file type (WFC tab text, TMX, TBX, XLIFF), tag finders, file names, headers, and the
' conversions between WFC text and TMX/TBX.
Public Module FileParsing

#Region "Numbers and arrays"

    ' Reads the leading number of theText as Val does (leading white space and a sign allowed, the rest ignored).
    ' overflow is set when the digits do not fit a Long.
    Private Function leadingNumber(ByVal theText As String, ByRef overflow As Boolean) As Long
        Dim i As Integer = 0, neg As Boolean = False, v As Long = 0
        overflow = False
        If theText Is Nothing Then Return 0
        While i < theText.Length AndAlso InStr(" " & vbTab & vbCr & vbLf, theText(i)) > 0
            i += 1
        End While
        If i < theText.Length AndAlso (theText(i) = "-"c Or theText(i) = "+"c) Then neg = (theText(i) = "-"c) : i += 1
        While i < theText.Length AndAlso theText(i) >= "0"c AndAlso theText(i) <= "9"c
            If v > (Long.MaxValue - 9) \ 10 Then overflow = True : v = Long.MaxValue : Exit While
            v = v * 10 + AscW(theText(i)) - 48
            i += 1
        End While
        If neg Then v = -v
        Return v
    End Function

    ''' <summary>Val as an Integer that never throws: no number gives 0, values past the Integer range are clamped.</summary>
    Public Function safeIntVal(ByVal theText As String) As Integer
        Dim overflow As Boolean
        Dim v As Long = leadingNumber(theText, overflow)
        If v > Integer.MaxValue Then Return Integer.MaxValue
        If v < Integer.MinValue Then Return Integer.MinValue
        Return CInt(v)
    End Function

    ''' <summary>Val as a Long (file offsets and lengths) that never throws: no number or an overflow gives 0.</summary>
    Public Function safeVal(ByVal theText As String) As Long
        Dim overflow As Boolean
        Dim v As Long = leadingNumber(theText, overflow)
        If overflow Then Return 0
        Return v
    End Function

    ''' <summary>Sets every element to "". newUpperBound -1 keeps the size; keepContent keeps the values and only
    ''' replaces Nothing.</summary>
    Public Sub resetStringArray(ByRef theArray() As String, ByVal newUpperBound As Integer, ByVal keepContent As Boolean)
        If newUpperBound >= 0 Then
            If keepContent Then ReDim Preserve theArray(newUpperBound) Else ReDim theArray(newUpperBound)
        End If
        If theArray Is Nothing Then Exit Sub
        For i As Integer = 0 To theArray.Length - 1
            If Not keepContent Or theArray(i) Is Nothing Then theArray(i) = ""
        Next
    End Sub

    ''' <summary>Sets every element of a two-dimensional string array to "", keeping its bounds.</summary>
    Public Sub resetTwoDimStringArray(ByVal theArray(,) As String)
        If theArray Is Nothing Then Exit Sub
        For i As Integer = 0 To theArray.GetUpperBound(0)
            For j As Integer = 0 To theArray.GetUpperBound(1)
                theArray(i, j) = ""
            Next
        Next
    End Sub

#End Region

#Region "File names"

    ''' <summary>Returns the trimmed path for fileName(fnNb, 0) and fills the parts of slot fnNb: (2) folder with its
    ''' separator, (3) name, (4) extension with its dot. Remote names keep no parts.</summary>
    Public Function makeFileName(ByVal thePath As String) As String
        If thePath Is Nothing Then thePath = ""
        thePath = Trim(thePath)
        fileName(fnNb, 2) = "" : fileName(fnNb, 3) = "" : fileName(fnNb, 4) = ""
        If InStr(thePath, "://") > 0 Then Return thePath
        Dim cut As Integer = Math.Max(InStrRev(thePath, "\"), InStrRev(thePath, "/"))
        Dim dot As Integer = InStrRev(thePath, ".")
        If dot <= cut + 1 Then dot = 0
        fileName(fnNb, 2) = Mid(thePath, 1, cut)
        If dot > 0 Then
            fileName(fnNb, 3) = Mid(thePath, cut + 1, dot - cut - 1)
            fileName(fnNb, 4) = Mid(thePath, dot)
        Else
            fileName(fnNb, 3) = Mid(thePath, cut + 1)
        End If
        Return thePath
    End Function

    ''' <summary>The filter side file of a document: beside a local file, in applicationDir for a remote one.</summary>
    Public Function makeFltFileName(ByVal theFileName As String) As String
        If theFileName Is Nothing Then theFileName = ""
        If InStr(theFileName, "://") > 0 Then Return applicationDir & makeValidFileName(theFileName) & ".flt"
        Return theFileName & ".flt"
    End Function

    ''' <summary>Shortens a path for display to maxLen characters: its start, "..." and the file name.</summary>
    Public Function shortPathFile(ByVal thePath As String, ByVal maxLen As Integer) As String
        If thePath Is Nothing Then Return ""
        If thePath.Length <= maxLen Or maxLen < 8 Then Return thePath
        Dim cut As Integer = Math.Max(InStrRev(thePath, "\"), InStrRev(thePath, "/"))
        Dim tail As String = Mid(thePath, Math.Max(cut, 1))
        If cut = 0 Or tail.Length + 6 > maxLen Then Return "..." & Right(thePath, maxLen - 3)
        Return Left(thePath, maxLen - 3 - tail.Length) & "..." & tail
    End Function

    ''' <summary>Creates the output file of a whole-file job in slot 9 and opens it: the name of slot fnNb with
    ''' part1 replaced by part2 (a conversion, e.g. ".txt" to ".tmx"), or with ".tmp"/".clip" added. The file takes
    ''' the encoding of slot fnNb. Returns False when it cannot be created or the user keeps an existing file.</summary>
    Public Function createTMPfile(ByVal part1 As String, ByVal part2 As String) As Boolean
        Dim src As String = fileName(fnNb, 0), newName As String, k As Integer = fnNb
        Dim uni As Integer = flObject(fnNb).bUnicode
        Dim head() As Byte = {}
        If src Is Nothing OrElse src.Length < 2 Then Return False
        Dim isTemp As Boolean = (part2 = ".tmp" Or part2 = ".clip" Or Len(part1) = 0)
        If InStr(src, "://") > 0 Then
            newName = applicationDir & makeValidFileName(src) & part2
        ElseIf Not isTemp AndAlso src.EndsWith(part1, StringComparison.OrdinalIgnoreCase) Then
            newName = Mid(src, 1, src.Length - part1.Length) & part2
        Else
            newName = src & part2
        End If
        If String.Equals(newName, src, StringComparison.OrdinalIgnoreCase) Then Return False
        If Not isTemp AndAlso Not Solnorix.warnIfFileExistsProceed(newName) Then Return False

        If uni Mod 2 = 0 Then
            uni = 2 : head = New Byte() {&HFF, &HFE}
        ElseIf uni = 3 And flObject(fnNb).bBomSize = 3 Then
            head = New Byte() {&HEF, &HBB, &HBF}
        End If
        fnNb = 9
        ' Job 5 works on slot 9 itself, a copy that shares the document's open handles.
        If k <> 9 Then
            closeBinaryFile()
        Else
            flObject(9).bStream = Nothing : flObject(9).bRead = Nothing : flObject(9).bWrite = Nothing
        End If
        Try
            IO.File.WriteAllBytes(newName, head)
        Catch ex As Exception
            fnNb = k
            WfMessageBox("The file~~" & newName & "~~cannot be written.", MsgBoxStyle.OkOnly, "PlusTools")
            Return False
        End Try
        fileName(9, 0) = makeFileName(newName)
        ' A file of 3 bytes or fewer is not sniffed by openBinaryFile, so it keeps the encoding set here.
        flObject(9).bUnicode = uni
        flObject(9).bBomSize = head.Length
        flObject(9).bBlockPointer = 0
        flObject(9).bStatus = 0
        openBinaryFile(True)
        createTMPfile = flObject(9).bStatus > 0
        fnNb = k
    End Function

#End Region

#Region "Tags"

    ' True when the tag name found just before afterPos ends there: a name ending in a name character must be
    ' followed by a space, ">", "/", a tab or a line break, so "<tu" does not match "<tuv".
    Private Function tagNameEnds(ByVal theText As String, ByVal afterPos As Integer, ByVal tagName As String) As Boolean
        Dim last As Char = tagName(tagName.Length - 1)
        If Not (Char.IsLetterOrDigit(last) Or last = ":"c Or last = "-"c Or last = "_"c) Then Return True
        If afterPos > theText.Length Then Return False
        Return InStr(" >/" & vbTab & vbCr & vbLf, theText(afterPos - 1)) > 0
    End Function

    ''' <summary>InStr for a tag: the first tagName at or after startPos whose name ends there ("&lt;w:p" is not
    ''' "&lt;w:pPr"). 0 when none.</summary>
    Public Function instrTag(ByVal startPos As Integer, ByVal theText As String, ByVal tagName As String, Optional ByVal compare As CompareMethod = CompareMethod.Binary) As Integer
        If theText Is Nothing OrElse tagName Is Nothing OrElse tagName.Length = 0 Then Return 0
        If startPos < 1 Then startPos = 1
        If startPos > theText.Length Then Return 0
        Dim p As Integer = InStr(startPos, theText, tagName, compare)
        While p > 0
            If tagNameEnds(theText, p + tagName.Length, tagName) Then Return p
            p = InStr(p + 1, theText, tagName, compare)
        End While
        Return 0
    End Function

    ''' <summary>The last real tagName starting at or before startPos (startPos 0 or less: from the end). 0 when none.</summary>
    Public Function instrRevTag(ByVal theText As String, ByVal tagName As String, ByVal startPos As Integer) As Integer
        If theText Is Nothing OrElse tagName Is Nothing OrElse tagName.Length = 0 Then Return 0
        Dim lim As Integer = theText.Length
        If startPos > 0 Then lim = Math.Min(theText.Length, startPos + tagName.Length - 1)
        Dim p As Integer
        Do
            If lim < tagName.Length Then Return 0
            p = InStrRev(theText, tagName, lim, CompareMethod.Binary)
            If p = 0 Then Return 0
            If tagNameEnds(theText, p + tagName.Length, tagName) Then Return p
            lim = p + tagName.Length - 2
        Loop
    End Function

    ''' <summary>The first occurrence of theWord in theText with a word border (LeftWordBorder/RightWordBorder) on
    ''' both sides. 0 when none.</summary>
    Public Function instrWholeWord(ByVal theText As String, ByVal theWord As String, Optional ByVal compare As CompareMethod = CompareMethod.Binary) As Integer
        If theText Is Nothing OrElse theWord Is Nothing OrElse theWord.Length = 0 Then Return 0
        Dim p As Integer = InStr(1, theText, theWord, compare)
        While p > 0
            If isBorder(theText, p - 1, LeftWordBorder) And isBorder(theText, p + theWord.Length, RightWordBorder) Then Return p
            p = InStr(p + 1, theText, theWord, compare)
        End While
        Return 0
    End Function

    Private Function isBorder(ByVal theText As String, ByVal pos As Integer, ByVal borders As String) As Boolean
        If pos < 1 Or pos > theText.Length Then Return True
        Dim c As Char = theText(pos - 1)
        If Len(borders) > 0 Then Return InStr(borders, c) > 0
        Return Not Char.IsLetterOrDigit(c)
    End Function

    ''' <summary>Position of the next entry start (startEntryTag) at or after fromPos; for tab text, the next line
    ''' feed. 0 when none.</summary>
    Public Function posStartTag(ByVal theText As String, ByVal fromPos As Integer) As Integer
        If theText Is Nothing Then Return 0
        If fromPos < 1 Then fromPos = 1
        If fromPos > theText.Length Then Return 0
        If Len(startEntryTag) < 2 Then Return InStr(fromPos, theText, vbLf)
        Return instrTag(fromPos, theText, startEntryTag, CompareMethod.Binary)
    End Function

    ''' <summary>Position of the next endEntryTag at or after fromPos. 0 when none.</summary>
    Public Function posEndTag(ByVal theText As String, ByVal fromPos As Integer) As Integer
        If theText Is Nothing Then Return 0
        If fromPos < 1 Then fromPos = 1
        If fromPos > theText.Length Then Return 0
        If Len(endEntryTag) < 1 Then Return InStr(fromPos, theText, vbLf)
        Return InStr(fromPos, theText, endEntryTag)
    End Function

    ''' <summary>Position of the last entry start at or before fromPos (for tab text, the last line feed). 0 when
    ''' none or fromPos &lt; 1.</summary>
    Public Function posRevStartTag(ByVal theText As String, ByVal fromPos As Integer) As Integer
        If theText Is Nothing OrElse theText.Length = 0 Or fromPos < 1 Then Return 0
        If Len(startEntryTag) < 2 Then Return InStrRev(theText, vbLf, Math.Min(fromPos, theText.Length))
        Return instrRevTag(theText, startEntryTag, fromPos)
    End Function

    ''' <summary>Position of the last endEntryTag at or before fromPos (0: from the end). 0 when none.</summary>
    Public Function posRevEndTag(ByVal theText As String, ByVal fromPos As Integer) As Integer
        If theText Is Nothing OrElse theText.Length = 0 Or fromPos < 0 Then Return 0
        Dim tag As String = endEntryTag
        If Len(tag) < 1 Then tag = vbLf
        Dim lim As Integer = theText.Length
        If fromPos > 0 Then lim = Math.Min(theText.Length, fromPos + tag.Length - 1)
        If lim < tag.Length Then Return 0
        Return InStrRev(theText, tag, lim)
    End Function

    ''' <summary>The whole opening tag tagName ("&lt;" to "&gt;") at or after startPos, with its position in
    ''' foundPos; "" and foundPos 0 when none.</summary>
    Public Function grabTag(ByVal theText As String, ByVal tagName As String, ByRef foundPos As Integer, ByVal startPos As Integer, Optional ByVal compare As CompareMethod = CompareMethod.Binary) As String
        foundPos = instrTag(startPos, theText, tagName, compare)
        If foundPos = 0 Then Return ""
        Dim e As Integer = InStr(foundPos, theText, ">")
        If e = 0 Then foundPos = 0 : Return ""
        Return Mid(theText, foundPos, e - foundPos + 1)
    End Function

    ''' <summary>The whole element tagName at or after startPos, from its opening tag through its matching closing
    ''' tag (nested ones counted); a self-closing tag alone. "" when none or unclosed.</summary>
    Public Function grabPairedTag(ByVal theText As String, ByVal tagName As String, ByRef foundPos As Integer, ByVal startPos As Integer, Optional ByVal ignoreCase As Boolean = False) As String
        Dim cmp As CompareMethod = If(ignoreCase, CompareMethod.Text, CompareMethod.Binary)
        Dim openTag As String = grabTag(theText, tagName, foundPos, startPos, cmp)
        If openTag.Length = 0 Then Return ""
        If openTag.EndsWith("/>") Then Return openTag
        Dim nameTag As String = tagName.Split(" "c)(0)
        Dim closeTag As String = "</" & Mid(nameTag, 2) & ">"
        Dim depth As Integer = 1, p As Integer = foundPos + openTag.Length, nextOpen, nextClose As Integer
        Do
            nextClose = InStr(p, theText, closeTag, cmp)
            If nextClose = 0 Then foundPos = 0 : Return ""
            nextOpen = instrTag(p, theText, nameTag, cmp)
            If nextOpen > 0 And nextOpen < nextClose Then
                If Mid(theText, InStr(nextOpen, theText, ">") - 1, 1) <> "/" Then depth += 1
                p = nextOpen + nameTag.Length
            Else
                depth -= 1
                p = nextClose + closeTag.Length
                If depth = 0 Then Return Mid(theText, foundPos, p - foundPos)
            End If
        Loop
    End Function

    ''' <summary>The first opening tag tagName at or after startPos whose text contains attribute (e.g. " id=""seg""").</summary>
    Public Function grabTagWithAttribute(ByVal theText As String, ByVal tagName As String, ByVal attribute As String, ByVal ignoreCase As Boolean, ByVal startPos As Integer) As String
        Dim cmp As CompareMethod = If(ignoreCase, CompareMethod.Text, CompareMethod.Binary)
        Dim found As Integer, t As String
        Do
            t = grabTag(theText, tagName, found, startPos, cmp)
            If found = 0 Then Return ""
            If InStr(1, t, attribute, cmp) > 0 Then Return t
            startPos = found + 1
        Loop
    End Function

    ''' <summary>The HTML element of the source browser page that shows tag placeholder tagNumber, so that the same
    ''' tag can be pasted in the target; the bare placeholder when it has no element of its own.</summary>
    Public Function getWholeTagHTML(ByVal sourceHtml As String, ByVal tagNumber As Integer) As String
        Dim ph As String = lessThan & tagNumber & moreThan
        If sourceHtml Is Nothing Then Return ph
        Dim p As Integer = InStr(sourceHtml, ph)
        If p < 2 Then Return ph
        Dim s As Integer = InStrRev(sourceHtml, "<", p - 1)
        If s = 0 OrElse Mid(sourceHtml, s + 1, 1) = "/" Then Return ph
        Dim nameTag As String = "<" & Regex.Match(Mid(sourceHtml, s + 1), "^[A-Za-z][A-Za-z0-9:-]*").Value
        If nameTag.Length < 2 Then Return ph
        Dim found As Integer
        Dim el As String = grabPairedTag(sourceHtml, nameTag, found, s)
        Dim gt As Integer = InStr(s, sourceHtml, ">")
        ' The placeholder is an attribute of this tag (e.g. an input's value).
        If gt > p Then Return If(found = s And el.Length > 0, el, Mid(sourceHtml, s, gt - s + 1))
        If found = s AndAlso s + el.Length > p AndAlso InStr(",<div,<body,<html,<p,", "," & nameTag.ToLower & ",") = 0 Then Return el
        Return ph
    End Function

    ''' <summary>theSeg without PlusTools placeholders (〈n〉); keepSpace puts a space in their place.</summary>
    Public Function removePlusToolsTags(ByVal theSeg As String, Optional ByVal keepSpace As Boolean = False) As String
        If theSeg Is Nothing Then Return ""
        Dim p As Integer = InStr(theSeg, lessThan), q As Integer
        While p > 0
            q = InStr(p + 1, theSeg, moreThan)
            If q > 0 And q - p <= 5 Then
                theSeg = Mid(theSeg, 1, p - 1) & If(keepSpace, " ", "") & Mid(theSeg, q + 1)
                If p > theSeg.Length Then Exit While
                p = InStr(p, theSeg, lessThan)
            Else
                p = InStr(p + 1, theSeg, lessThan)
            End If
        End While
        Return theSeg
    End Function

    ''' <summary>theText without its WFC placeholder tags &amp;t…; and &amp;f…;.</summary>
    Public Function removeWFCTags(ByVal theText As String) As String
        DeleteTagsFromString(theText, "tf")
        Return theText
    End Function

    ''' <summary>Deletes in place the WFC tags "&amp;x…;" of every tag letter x in tagKinds ("tf": &amp;tA; and &amp;fA; tags).</summary>
    Public Sub DeleteTagsFromString(ByRef theText As String, ByVal tagKinds As String)
        If theText Is Nothing OrElse InStr(theText, "&") = 0 Then Exit Sub
        Dim kinds As String = ""
        For Each c As Char In If(tagKinds, "")
            If Char.IsLetter(c) Then kinds &= c
        Next
        If kinds.Length = 0 Then Exit Sub
        theText = Regex.Replace(theText, "&[" & kinds & "][A-Za-z0-9#]{1,5};", "")
    End Sub

    ''' <summary>Trims spaces, tabs and no-break spaces at both ends and around every line break, in place.</summary>
    Public Sub noWhiteSpaceInAround(ByRef strT As String)
        If strT Is Nothing Then strT = "" : Exit Sub
        strT = Regex.Replace(strT, "[ \t\u00A0]*([\r\n]+)[ \t\u00A0]*", "$1")
        strT = strT.Trim(" "c, ChrW(9), ChrW(160))
    End Sub

    ''' <summary>Makes line breaks visible for the grid and the cell editor, in place: CR 🡄, LF 🡇, VT ⮨; when the text
    ''' already holds these arrows, the entities &amp;t#CR; (CRLF), &amp;t#13;, &amp;t#10; and &amp;t#11;. True when
    ''' anything was replaced.</summary>
    Public Function encodeUnprintables(ByRef theText As String) As Boolean
        If theText Is Nothing Then Return False
        If InStr(theText, vbCr) + InStr(theText, vbLf) + InStr(theText, vbVerticalTab) = 0 Then Return False
        Dim arrowCR As String = Char.ConvertFromUtf32(&H1F844), arrowLF As String = Char.ConvertFromUtf32(&H1F847), arrowVT As String = ChrW(&H2BA8)
        If theText.Contains(arrowCR) Or theText.Contains(arrowLF) Or theText.Contains(arrowVT) Then
            editHadUnicodeArrows = True
            theText = theText.Replace(vbCrLf, "&t#CR;").Replace(vbCr, "&t#13;").Replace(vbLf, "&t#10;").Replace(vbVerticalTab, "&t#11;")
        Else
            theText = theText.Replace(vbCr, arrowCR).Replace(vbLf, arrowLF).Replace(vbVerticalTab, arrowVT)
        End If
        Return True
    End Function

    ''' <summary>True when theText holds a digit, as a header date does.</summary>
    Public Function dateHasNumbers(ByVal theText As String) As Boolean
        If theText Is Nothing Then Return False
        Return theText.IndexOfAny("0123456789".ToCharArray) >= 0
    End Function

#End Region

#Region "Entry parsing"

    ' The marker of column c for slot fnNb (nCol), or the type's default markers before grabFileDetails set them.
    Private Function colMarker(ByVal c As Integer) As String
        Dim m As String = nCol(fnNb, c)
        If Len(m) > 0 Then Return m
        Select Case fnPtr(fnNb, 3)
            Case 4
                If c < 2 Then Return "<term"
            Case 5
                If c = 0 Then Return "<source"
                If c = 1 Then Return "<target"
            Case Else
                Select Case c
                    Case 0 : Return "creationdate="
                    Case 1 : Return "creationid="
                    Case 2 : Return "usagecount="
                    Case 3 : Return "lang=""" & flObject(fnNb).bSourceLang & """"
                    Case 5 : Return "lang=""" & flObject(fnNb).bTargetLang & """"
                    Case 4, 6 : Return "<seg"
                End Select
        End Select
        Return ""
    End Function

    ' Position of lang="code" (xml:lang or lang, any case) at or after startPos; a code with a region falls back
    ' to its two letters ("en-US" finds lang="en-GB" when no en-US is there). 0 when none.
    Private Function findLang(ByVal theTU As String, ByVal code As String, ByVal startPos As Integer) As Integer
        If Len(code) < 2 Or startPos < 1 Then Return 0
        Dim p, nx As Integer
        For pass As Integer = 1 To 2
            p = InStr(startPos, theTU, "lang=""" & code, CompareMethod.Text)
            While p > 0
                nx = p + 6 + code.Length
                If nx <= theTU.Length AndAlso InStr("""-_", theTU(nx - 1)) > 0 Then Return p
                p = InStr(p + 1, theTU, "lang=""" & code, CompareMethod.Text)
            End While
            If code.Length <= 2 Then Exit For
            code = Mid(code, 1, 2)
        Next
        Return 0
    End Function

    ' Finds column marker m in theTU from startPos: an attribute ("creationdate=", lang="en-US", " id=") gives its
    ' value, an element ("<seg", "<prop type=""x""") its content. Returns the value's position (0: not found) and
    ' sets nextPos after it.
    Private Function grabColumn(ByVal theTU As String, ByVal m As String, ByVal startPos As Integer, ByRef value As String, ByRef nextPos As Integer) As Integer
        Dim p, q As Integer
        value = ""
        If Len(m) = 0 OrElse m = "z*!" OrElse startPos < 1 Then Return 0
        If m.StartsWith("<") Then
            p = instrTag(startPos, theTU, m)
            If p = 0 Then Return 0
            q = InStr(p, theTU, ">")
            If q = 0 Then Return 0
            nextPos = q + 1
            If Mid(theTU, q - 1, 1) = "/" Then Return q + 1
            Dim closeTag As String = "</" & Mid(m.Split(" "c)(0), 2) & ">"
            Dim e As Integer = InStr(q + 1, theTU, closeTag)
            If e = 0 Then Return 0
            value = Mid(theTU, q + 1, e - q - 1)
            nextPos = e + closeTag.Length
            Return q + 1
        End If
        If m.StartsWith("lang=""") Then
            p = findLang(theTU, Mid(m, 7).TrimEnd(""""c), startPos)
            If p = 0 Then Return 0
            p += 5
        Else
            p = InStr(startPos, theTU, m, CompareMethod.Text)
            If p = 0 Then Return 0
            p += m.Length
        End If
        While p <= theTU.Length AndAlso theTU(p - 1) = " "c
            p += 1
        End While
        If p > theTU.Length OrElse (theTU(p - 1) <> """"c And theTU(p - 1) <> "'"c) Then Return 0
        q = InStr(p + 1, theTU, theTU(p - 1))
        If q = 0 Then Return 0
        value = Mid(theTU, p + 1, q - p - 1)
        nextPos = q + 1
        Return p + 1
    End Function

    ' Status of a WFC tab-text line and its fields (at least 12), with xCol(10, c) the 0-based offset of field c.
    Private Function splitTxt(ByVal theLine As String, ByVal isGlossary As Boolean, ByRef fields() As String) As Integer
        Dim s As String = theLine, lead As Integer = 0
        Dim k As Integer = InStr(s, Chr(3))
        If k > 0 Then s = Mid(s, 1, k - 1)
        s = s.TrimEnd(ChrW(13), ChrW(10))
        ' Job 6 puts a rank digit in front of each line of a local concordance filter.
        If k > 0 AndAlso typeOfFilter(fnNb) = 2 AndAlso FilterIsApplied(fnNb) = 1 AndAlso InStr(fileName(fnNb, 0), "://") = 0 Then
            If s.Length > 1 AndAlso Char.IsDigit(s(0)) Then s = Mid(s, 2) : lead = 1
        End If
        fields = Split(s, vbTab)
        Dim n As Integer = fields.Length
        If n < 12 Then ReDim Preserve fields(11)
        Dim off As Integer = lead
        For c As Integer = 0 To fields.Length - 1
            If fields(c) Is Nothing Then fields(c) = ""
            If c > 21 Then Continue For
            If c < n Then xCol(10, c) = off Else xCol(10, c) = lead + s.Length
            off += fields(c).Length + 1
        Next

        Dim t As String = s.Trim(" "c, ChrW(9), ChrW(&HFEFF))
        If t.Length = 0 Then Return 0
        If (t.StartsWith("%") And InStr(t, vbTab & "%") > 0) Or (t.StartsWith("!") And InStr(t, vbTab & "!") > 0) Or t.StartsWith("FileCharacters=") Then Return 0
        If t.StartsWith("//") Then Return -1
        If t.Length < 3 Then Return -2
        If isGlossary Then
            If n >= 2 AndAlso Trim(fields(0)).Length > 0 Then Return 1
        Else
            If n >= 7 AndAlso Trim(fields(4)).Length > 0 Then Return 1
        End If
        Return 2
    End Function

    ' Status of an entry of slot fnNb and its fields in the tuFields layout of the file type (TM: date, user,
    ' count, source language, source, target language, target, props; glossary and TBX: source, target, notes;
    ' XLIFF: id, source, target). XML fields keep their raw content.
    Private Function splitEntry(ByVal theLine As String, ByRef fields() As String) As Integer
        If theLine Is Nothing Then theLine = ""
        If fnPtr(fnNb, 5) = 0 Then Return splitTxt(theLine, fnPtr(fnNb, 6) = 1, fields)

        Dim fType As Integer = fnPtr(fnNb, 3), st, c, p, nx As Integer
        Dim pos(11) As Integer
        fields = New String(11) {}
        For c = 0 To 11
            fields(c) = ""
            xCol(10, c) = 0
        Next
        Dim t As String = theLine.Trim()
        If t.Length = 0 Then Return 0
        If t.StartsWith("<!--") Then Return -1
        If t.Length < 6 Then Return -2
        Select Case fType
            Case 4 : st = instrTag(1, theLine, "<conceptEntry") : If st = 0 Then st = instrTag(1, theLine, "<termEntry")
            Case 5 : st = instrTag(1, theLine, "<trans-unit")
            Case Else : st = instrTag(1, theLine, "<tu")
        End Select
        If st = 0 Then Return -3

        If fType = 5 Then
            If InStr(Mid(theLine, st, InStr(st, theLine & ">", ">") - st), """untranslatable""") > 0 Then Return -3
            pos(0) = grabColumn(theLine, " id=", st, fields(0), nx)
            pos(1) = grabColumn(theLine, colMarker(0), st, fields(1), nx)
            pos(2) = grabColumn(theLine, colMarker(1), st, fields(2), nx)
        ElseIf fType = 4 Then
            ' Each term is looked for in the section of its language, else in order.
            p = findLang(theLine, flObject(fnNb).bSourceLang, st)
            pos(0) = grabColumn(theLine, colMarker(0), If(p > 0, p, st), fields(0), nx)
            p = findLang(theLine, flObject(fnNb).bTargetLang, st)
            If p = 0 And pos(0) > 0 Then p = nx
            pos(1) = grabColumn(theLine, colMarker(1), p, fields(1), nx)
            For c = 2 To 5
                pos(c) = grabColumn(theLine, colMarker(c), st, fields(c), nx)
            Next
        Else
            Dim m As String, langCols As Integer = 0
            For c = 0 To 10
                p = st
                m = colMarker(c)
                ' A segment is looked for inside the variant of the language found in the column before it.
                If c > 0 AndAlso m.StartsWith("<") AndAlso colMarker(c - 1).StartsWith("lang=") Then p = pos(c - 1)
                If m.StartsWith("lang=") Then
                    ' Without a language code, the first variant is the source and the second the target.
                    langCols += 1
                    If m.Length < 9 Or InStr(1, m, "lang=""xx", CompareMethod.Text) = 1 Then
                        m = "lang="
                        For i As Integer = 1 To langCols
                            If p > 0 Then p = InStr(p, theLine, "lang=") : If p > 0 And i < langCols Then p += 5
                        Next
                    End If
                End If
                pos(c) = grabColumn(theLine, m, p, fields(c), nx)
            Next
        End If
        For c = 0 To 11
            If pos(c) > 0 Then xCol(10, c) = pos(c) - 1 Else If c > 0 Then xCol(10, c) = xCol(10, c - 1)
        Next
        xCol(10, 12) = theLine.Length

        Select Case fType
            Case 4, 5 : If pos(If(fType = 5, 1, 0)) > 0 Then Return 1
            Case Else : If pos(4) > 0 And pos(6) > 0 Then Return 1
        End Select
        Return 2
    End Function

    ''' <summary>Classifies one entry of slot fnNb and, with splitIt, splits it into tuFields (xCol(10, c) gets each
    ''' field's offset in the entry). Returns 0 blank or header, 1 well-formed, 2 malformed, 3 well-formed and passing
    ''' the filter being applied or selected in a filtered block during a job (an unselected one gives 0), -1 comment, -2 too short, -3 XML that
    ''' is not an entry.</summary>
    Public Function lineStatusAndSplit(ByVal theLine As String, ByVal splitIt As Boolean) As Integer
        Dim fields() As String = Nothing
        Dim st As Integer = splitEntry(theLine, fields)
        If Not splitIt Then Return st
        tuFields = fields
        If st = 1 Then
            If theJob = 6 And FilterIsApplied(fnNb) = 2 And typeOfFilter(fnNb) > 0 Then
                ' Job 6 keeps the entries that pass the filter (foundFilter reads tuFields).
                Dim savedPointer As Integer = filterPointer, p As Integer = 1
                If foundFilter(theLine, p) Then st = 3
                filterPointer = savedPointer
            ElseIf InStr(theLine, Chr(3)) > 0 Then
                thisLineIsSelected = InStr(theLine, Chr(3) & Chr(4)) > 0
                If theJob <> 0 Then st = If(thisLineIsSelected, 3, 0)
            ElseIf theJob = 13 And Len(singleBlockPtr) > 3 Then
                ' Find-replace in a filtered file reads the file itself: its selected lines are in the pointer list.
                If Solnorix.isSelectedPtr(thisLinePtr) > 0 Then st = 3
            End If
        ElseIf st = 2 And theJob = 11 Then
            If fnPtr(fnNb, 5) <> 0 And fnPtr(fnNb, 3) = 3 And (Len(tuFields(3)) = 0 Or Len(tuFields(5)) = 0) Then tuLngError += 1 Else tuMalFormed += 1
        End If
        Return st
    End Function

    ''' <summary>Splits a plain tab-delimited line into tuFields (at least 12 fields), with no status checks.</summary>
    Public Sub simpleSplitAnyLineToFields(ByVal theLine As String)
        If theLine Is Nothing Then theLine = ""
        Dim fields() As String = Split(theLine.TrimEnd(ChrW(13), ChrW(10)), vbTab)
        If fields.Length < 12 Then ReDim Preserve fields(11)
        For c As Integer = 0 To fields.Length - 1
            If fields(c) Is Nothing Then fields(c) = ""
        Next
        tuFields = fields
    End Sub

#End Region

#Region "Headers"

    ''' <summary>Reads the WFC header line at the start of dataBlock ("%" fields for a TM, "!" for a glossary: date,
    ''' user, S=, source language, L=, target language, M=) into the languages, counts, creator and date of slot fnNb.</summary>
    Public Sub getTXTheaderDetails()
        Dim hdr As String = dataBlock.TrimStart(ChrW(&HFEFF), " "c, ChrW(13), ChrW(10))
        Dim i As Integer = InStr(hdr, vbLf)
        If i > 0 Then hdr = Mid(hdr, 1, i - 1)
        hdr = hdr.TrimEnd(ChrW(13))
        If Not ((hdr.StartsWith("%") And InStr(hdr, vbTab & "%") > 0) Or (hdr.StartsWith("!") And InStr(hdr, vbTab & "!") > 0)) Then Exit Sub
        Dim f() As String = Split(hdr, vbTab)
        If f.Length < 8 Then ReDim Preserve f(7)
        For i = 0 To f.Length - 1
            f(i) = Trim(If(f(i), "")).TrimStart("%"c, "!"c)
            If f(i).StartsWith("L=") Then fnPtr(fnNb, 7) = safeIntVal(Mid(f(i), 3))
            If f(i).StartsWith("M=") Then fnPtr(fnNb, 8) = safeIntVal(Mid(f(i), 3))
        Next
        If dateHasNumbers(f(0)) Then fileDetails(2) = f(0)
        If f(1).Length > 0 Then fileName(fnNb, 5) = f(1)
        If f(3).Length > 1 And InStr(f(3), "=") = 0 Then flObject(fnNb).bSourceLang = f(3)
        If f(5).Length > 1 And InStr(f(5), "=") = 0 Then flObject(fnNb).bTargetLang = f(5)
    End Sub

    ''' <summary>A new WFC header line for slot fnNb, without a line end: "%" fields for a TM, "!" for a glossary,
    ''' then eight tabs.</summary>
    Public Function makeTXTheader() As String
        Dim user As String = fileName(fnNb, 5)
        If Len(user) < 1 Then user = fileUserNameIni
        If Len(user) < 1 Then user = "X"
        Dim s As String = "%"
        Dim first As String = Format(Now, "yyyyMMdd~HHmmss")
        If fnPtr(fnNb, 6) = 1 Then s = "!" : first = "Solnorix Glossary"
        Dim hdr As String = s & first & vbTab & s & user & vbTab & s & "S=0000000000" & vbTab & s & flObject(fnNb).bSourceLang & vbTab & s & "L=0000000000" & vbTab & s & flObject(fnNb).bTargetLang & vbTab & s & "M=0000000000"
        If s = "%" Then hdr &= vbTab & "Solnorix Classic TM"
        ' Trailing tabs leave room for updateTxtHeader, which rewrites the line in place.
        Return hdr & StrDup(8, vbTab)
    End Function

    Private Function xmlEncodingName() As String
        If flObject(fnNb).bUnicode <> 0 And flObject(fnNb).bUnicode Mod 2 = 0 Then Return "UTF-16"
        Return "UTF-8"
    End Function

    ''' <summary>The TMX prologue for slot fnNb, through "&lt;body&gt;".</summary>
    Public Function makeTMXheader() As String
        Dim eol As String = If(Len(theEOL) > 0, theEOL, vbCrLf)
        Dim user As String = If(Len(fileName(fnNb, 5)) > 0, fileName(fnNb, 5), fileUserNameIni)
        Return "<?xml version=""1.0"" encoding=""" & xmlEncodingName() & """?>" & eol & "<tmx version=""1.4"">" & eol &
            "<header creationtool=""Solnorix PlusTools"" creationtoolversion=""0.8.5.8"" datatype=""plaintext"" segtype=""sentence"" adminlang=""" &
            xmlEscape(flObject(fnNb).bSourceLang) & """ srclang=""" & xmlEscape(flObject(fnNb).bSourceLang) & """ o-tmf=""Solnorix"" creationdate=""" &
            Format(Now.ToUniversalTime, "yyyyMMddTHHmmssZ") & """ creationid=""" & xmlEscape(user) & """/>" & eol & "<body>"
    End Function

    ''' <summary>The TBX (TBX-Basic, conceptEntry) prologue for slot fnNb, through "&lt;body&gt;".</summary>
    Public Function makeTBXheader() As String
        Dim eol As String = If(Len(theEOL) > 0, theEOL, vbCrLf)
        Return "<?xml version=""1.0"" encoding=""" & xmlEncodingName() & """?>" & eol &
            "<tbx type=""TBX-Basic"" style=""dca"" xml:lang=""" & xmlEscape(flObject(fnNb).bSourceLang) & """ xmlns=""urn:iso:std:iso:30042:ed-2"">" & eol &
            "<tbxHeader>" & eol & "<fileDesc>" & eol & "<sourceDesc>" & eol & "<p>Solnorix PlusTools</p>" & eol & "</sourceDesc>" & eol &
            "</fileDesc>" & eol & "</tbxHeader>" & eol & "<text>" & eol & "<body>"
    End Function

#End Region

#Region "Conversion"

    Private Function xmlEscape(ByVal theText As String) As String
        If theText Is Nothing Then Return ""
        Return theText.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;")
    End Function

    ' XML field content as one line of plain text: tags dropped, entities decoded, tabs and breaks made spaces.
    Private Function plainField(ByVal theText As String) As String
        convertXml2Text(theText, True)
        Return Trim(theText.Replace(vbCrLf, " ").Replace(vbCr, " ").Replace(vbLf, " ").Replace(vbTab, " "))
    End Function

    ' The language of slot fnNb, or the given one when the slot has none.
    Private Function langOr(ByVal fileLang As String, ByVal entryLang As String) As String
        If Len(fileLang) > 1 And InStr(1, fileLang, "xx", CompareMethod.Text) <> 1 Then Return fileLang
        Return Trim(entryLang)
    End Function

    ''' <summary>One WFC TM line (date yyyyMMdd~HHmmss, user, count, source language, source, target language,
    ''' target) as a TMX &lt;tu&gt;. converted is 1 on success, 0 for a header, blank or malformed line. asFileLine
    ''' ends it with theEOL.</summary>
    Public Function makeTMXtuFromWFC(ByVal wfcEntry As String, ByVal asFileLine As Boolean, ByRef converted As Integer) As String
        Dim f() As String = Nothing
        converted = 0
        If splitTxt(If(wfcEntry, ""), False, f) <> 1 Then Return ""
        Dim eol As String = If(Len(theEOL) > 0, theEOL, vbCrLf)
        Dim d As String = Regex.Replace(Trim(f(0)), "^(\d{8})[~T\- _]?(\d{6})Z?$", "$1T$2Z")
        If Not Regex.IsMatch(d, "^\d{8}T\d{6}Z$") Then d = Format(Now.ToUniversalTime, "yyyyMMddTHHmmssZ")
        Dim tu As String = "<tu creationdate=""" & d & """"
        If Trim(f(1)).Length > 0 Then tu &= " creationid=""" & xmlEscape(Trim(f(1))) & """"
        tu &= " usagecount=""" & Math.Max(0, safeIntVal(f(2))) & """>" & eol
        tu &= "  <tuv xml:lang=""" & xmlEscape(langOr(flObject(fnNb).bSourceLang, f(3))) & """><seg>" & xmlEscape(f(4)) & "</seg></tuv>" & eol
        tu &= "  <tuv xml:lang=""" & xmlEscape(langOr(flObject(fnNb).bTargetLang, f(5))) & """><seg>" & xmlEscape(f(6)) & "</seg></tuv>" & eol & "</tu>"
        converted = 1
        If asFileLine Then tu &= eol
        Return tu
    End Function

    ''' <summary>One WFC glossary line (source, target, note, F1, F2, F3) as a TBX entry in the dialect of the open
    ''' file (conceptEntry, or termEntry for a martif file), numbered by tbxEntryNbr. converted as in makeTMXtuFromWFC.</summary>
    Public Function makeTBXentry(ByVal wfcEntry As String, ByVal asFileLine As Boolean, ByRef converted As Integer) As String
        Dim f() As String = Nothing
        converted = 0
        If splitTxt(If(wfcEntry, ""), True, f) <> 1 Then Return ""
        Dim eol As String = If(Len(theEOL) > 0, theEOL, vbCrLf)
        Dim entryTag As String = "conceptEntry", secTag As String = "langSec", termTag As String = "termSec"
        If startEntryTag = "<termEntry" Then entryTag = "termEntry" : secTag = "langSet" : termTag = "tig"
        tbxEntryNbr += 1
        Dim e As String = "<" & entryTag & " id=""c" & tbxEntryNbr & """>" & eol
        If Trim(f(2)).Length > 0 Then e &= "  <descrip type=""note"">" & xmlEscape(Trim(f(2))) & "</descrip>" & eol
        For c As Integer = 3 To 5
            If Trim(f(c)).Length > 0 Then e &= "  <descrip type=""F" & (c - 2) & """>" & xmlEscape(Trim(f(c))) & "</descrip>" & eol
        Next
        e &= "  <" & secTag & " xml:lang=""" & xmlEscape(flObject(fnNb).bSourceLang) & """><" & termTag & "><term>" & xmlEscape(Trim(f(0))) & "</term></" & termTag & "></" & secTag & ">" & eol
        If Trim(f(1)).Length > 0 Then e &= "  <" & secTag & " xml:lang=""" & xmlEscape(flObject(fnNb).bTargetLang) & """><" & termTag & "><term>" & xmlEscape(Trim(f(1))) & "</term></" & termTag & "></" & secTag & ">" & eol
        e &= "</" & entryTag & ">"
        converted = 1
        If asFileLine Then e &= eol
        Return e
    End Function

    ''' <summary>Splits one entry of slot fnNb into tuFields by its columns (xCol(10, c) = offset of column c in
    ''' theTU) and returns it as a WFC line ending with theEOL: a TMX &lt;tu&gt; becomes a TM line (date, user,
    ''' count, languages, plain source and target, props); tab text comes back as it is. converted is 1 for a
    ''' well-formed entry, else 0.</summary>
    Public Function splitTMXGetColsAndWfcTxt(ByVal theTU As String, ByRef converted As Integer) As String
        Dim f() As String = Nothing
        Dim st As Integer = splitEntry(theTU, f)
        tuFields = f
        converted = 0
        If st <> 1 Then Return ""
        converted = 1
        If fnPtr(fnNb, 5) = 0 Then Return theTU
        If fnPtr(fnNb, 3) = 4 Then Return splitTBXGetColsAndWfcTxt(theTU, converted)
        Dim eol As String = If(Len(theEOL) > 0, theEOL, vbCrLf)
        If fnPtr(fnNb, 3) = 5 Then Return plainField(f(1)) & vbTab & plainField(f(2)) & vbTab & vbTab & vbTab & eol
        Dim d As String = Regex.Replace(f(0), "\D", "")
        If d.Length = 14 Then d = Mid(d, 1, 8) & "~" & Mid(d, 9) Else If f(0).Length > 0 Then d = f(0) Else d = Format(Now, "yyyyMMdd~HHmmss")
        Dim w(11) As String
        w(0) = d : w(1) = plainField(f(1)) : w(2) = If(Trim(f(2)).Length > 0, Trim(f(2)), "0") : w(3) = f(3) : w(4) = plainField(f(4)) : w(5) = f(5) : w(6) = plainField(f(6))
        For c As Integer = 7 To 10
            w(c) = plainField(f(c))
        Next
        w(11) = ""
        Return Join(w, vbTab) & eol
    End Function

    ''' <summary>Splits one TBX entry of slot fnNb into tuFields and returns it as a WFC glossary line ending with
    ''' theEOL: source term, target term, note, F1, F2, F3. converted as in splitTMXGetColsAndWfcTxt.</summary>
    Public Function splitTBXGetColsAndWfcTxt(ByVal theTU As String, ByRef converted As Integer) As String
        Dim f() As String = Nothing, v As String = "", nx As Integer
        converted = 0
        If splitEntry(theTU, f) <> 1 Then tuFields = f : Return ""
        tuFields = f
        Dim w(5) As String
        w(0) = plainField(f(0)) : w(1) = plainField(f(1))
        For Each m As String In {"<descrip type=""note""", "<note", "<descrip type=""definition"""}
            If grabColumn(theTU, m, 1, v, nx) > 0 Then w(2) = plainField(v) : Exit For
        Next
        For c As Integer = 3 To 5
            grabColumn(theTU, "<descrip type=""F" & (c - 2) & """", 1, v, nx)
            w(c) = plainField(v)
            v = ""
        Next
        converted = 1
        Return Join(w, vbTab) & If(Len(theEOL) > 0, theEOL, vbCrLf)
    End Function

    ''' <summary>Removes trailing empty fields and white space (tabs, line breaks, spaces) of an entry, in place.</summary>
    Public Sub trimTU(ByRef theTU As String)
        If theTU Is Nothing Then theTU = "" : Exit Sub
        theTU = theTU.TrimEnd(ChrW(9), ChrW(13), ChrW(10), " "c)
    End Sub

    ' Decodes the numeric character references (&#233; &#xE9;) except those of the codes listed in keep (",38,").
    Private Function decodeNumericEntities(ByVal theText As String, ByVal keep As String) As String
        Return Regex.Replace(theText, "&#(x[0-9A-Fa-f]{1,6}|[0-9]{1,7});",
            Function(mt As Match) As String
                Dim code As Integer
                If mt.Groups(1).Value.StartsWith("x") Then code = Convert.ToInt32(Mid(mt.Groups(1).Value, 2), 16) Else code = CInt(mt.Groups(1).Value)
                If InStr(keep, "," & code & ",") > 0 Or code < 1 Or code > &H10FFFF Or (code >= &HD800 And code <= &HDFFF) Then Return mt.Value
                Return Char.ConvertFromUtf32(code)
            End Function)
    End Function

    ' Decodes the XML entities, &amp; last so that "&amp;lt;" gives "&lt;".
    Private Function decodeXml(ByVal theText As String) As String
        theText = decodeNumericEntities(theText, ",38,")
        Return theText.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&quot;", """").Replace("&apos;", "'").Replace("&#38;", "&").Replace("&amp;", "&")
    End Function

    ''' <summary>XML text (a TMX segment, an MT reply) as plain text, in place: with removeTags the markup goes, the
    ''' inline codes (bpt, ept, ph, it, ut) with their content; then the entities are decoded.</summary>
    Public Sub convertXml2Text(ByRef theText As String, ByVal removeTags As Boolean)
        If theText Is Nothing Then theText = "" : Exit Sub
        If removeTags AndAlso InStr(theText, "<") > 0 Then
            theText = Regex.Replace(theText, "<(bpt|ept|ph|it|ut)\b[^>]*?(/>|>.*?</\1\s*>)", "", RegexOptions.Singleline)
            theText = Regex.Replace(theText, "</?[A-Za-z!?][^<>]*>", "")
        End If
        If InStr(theText, "&") > 0 Then theText = decodeXml(theText)
    End Sub

    ''' <summary>Target HTML as plain text: tags stripped, character entities decoded. Nothing gives "".</summary>
    Public Function convertHTML2Text(ByVal theSeg As String) As String
        If theSeg Is Nothing Then Return ""
        theSeg = Regex.Replace(theSeg, "<[^<>]*>", "")
        Return System.Net.WebUtility.HtmlDecode(theSeg)
    End Function

    ''' <summary>Decodes in place the escapes of HTML characters in an MT reply: \u003c-style escapes of &lt; &gt;
    ''' &amp; ' and ", "\/", numeric entities and &amp;apos;. Quotes that would end a JSON value and &amp;lt; &amp;gt;
    ''' &amp;amp; are left for the later steps.</summary>
    Public Sub convertJsonHTML(ByRef theText As String)
        If theText Is Nothing Then theText = "" : Exit Sub
        Dim isJson As Boolean = theText.TrimStart().StartsWith("{") Or theText.TrimStart().StartsWith("[")
        theText = Regex.Replace(theText, "\\u00(3[cCeE]|26|27)", Function(mt As Match) ChrW(Convert.ToInt32(mt.Groups(1).Value, 16)).ToString)
        theText = theText.Replace("\/", "/").Replace("&apos;", "'").Replace("&#39;", "'").Replace("&#x27;", "'")
        If Not isJson Then theText = theText.Replace("&quot;", """").Replace("&#34;", """").Replace("&#x22;", """")
        theText = decodeNumericEntities(theText, ",34,38,60,62,")
    End Sub

#End Region

End Module
