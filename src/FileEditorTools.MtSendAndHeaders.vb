' Prepares machine-translation requests and rewrites file headers in place. truncateMTchunk cuts
' the shared sourceChunkToMT back at <hr> or <wbr> tags until it fits the channel's length limit,
' and returns the removed text for later chunks. sendMachineTranslate then fills the channel's
' URL, header and post templates with the chunk and starts requestHttpAsync. grabXMLheader,
' updateXMLheader and updateTxtHeader work on the shared dataBlock and the file slot fnNb.
' updateTxtHeader rebuilds a tab-separated header that must fit in the space of the old one, and
' makeValidFileName turns text into a usable file name.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.Net
Imports System.Net.Http

Partial Module FileEditorTools
    ''' <summary>
    ''' Cuts sourceChunkToMT back, one tag boundary per pass, until its length is below mtMaxLength,
    ''' measured URL-encoded when the URL template carries {ss}. It returns the removed tail in
    ''' source order, or "" when nothing was cut or the limit is 0. Each pass prepends its newly cut
    ''' tail to wp, so text cut later, which lies earlier in the source, ends up in front.
    ''' </summary>
    Function truncateMTchunk() As String
        Dim pttn As Integer
        Dim len0 As Integer
        Dim truncateAt As Integer
        Dim subStr As String
        Dim doesEncAmpers As Boolean
        Dim loopCount As Integer
        Dim wp As String
        Dim prevPttn As Integer
        Dim nextTag As Integer
        Dim tagLen As Integer
        Dim found As Integer
        wp = ""
        If InStr(mtProperties(mtChannel).mtUrl, "{ss}") > 0 Then doesEncAmpers = True
        If mtProperties(mtChannel).mtMaxLength = 0 Then  'User choice in the settings - never truncate
            truncateMTchunk = ""
            Exit Function
        End If
        ' Starting at the chunk's length lets the first backward search find the last tag in the
        ' chunk.
        pttn = sourceChunkToMT.Length
        Do While (loopCount < 5012 And pttn > 0) ' theoretical infinite loop protection
            ' ---------------------- /*************  truncate **********************\
            '                        | truncate this chunk at max API ss capacity |
            '                         \***************************************  */

            ' find maximum length of ss of the "clean" text
            '
            If doesEncAmpers Then
                ' A segment bound for the URL is measured after encoding, because escapes such as
                ' %20 make it longer than the raw text.
                len0 = WebUtility.UrlEncode(sourceChunkToMT).Length
            Else
                len0 = sourceChunkToMT.Length
            End If
            If (len0 < mtProperties(mtChannel).mtMaxLength) Then
                truncateMTchunk = wp
                Exit Function
            End If
            prevPttn = pttn
            ' The later of the last <hr> and the last <wbr> at or before the previous cut wins,
            ' and tagLen records which tag it was. With neither tag present the chunk cannot be
            ' cut further, and the tail gathered so far is returned.
            pttn = InStrRev(sourceChunkToMT, "<hr>", prevPttn, CompareMethod.Text)
            found = InStrRev(sourceChunkToMT, "<wbr>", prevPttn, CompareMethod.Text)
            If (found > pttn) Or pttn = 0 Then
                pttn = found
                tagLen = "<wbr>".Length
            Else
                tagLen = "<hr>".Length
            End If
            If pttn = 0 Then
                truncateMTchunk = wp
                Exit Function
            End If
            truncateAt = InStrRev(sourceChunkToMT, "<wbr>", pttn, CompareMethod.Text)
            found = InStrRev(sourceChunkToMT, "<hr>", pttn, CompareMethod.Text)
            If (found > truncateAt) Or truncateAt = 0 Then truncateAt = found
            If truncateAt > pttn Then pttn = truncateAt
            If pttn = 0 Then
                truncateMTchunk = wp
                Exit Function
            End If

            '  pttn tells us where is the closest high level code before the text limit
            '      pttn is the end of the truncated ss, truncateAt the beginning of the next
            nextTag = InStr(pttn + 3, sourceChunkToMT, "<wbr>")
            ' nextTag limits the punctuation extension below; with no following tag it falls back
            ' to the chunk end.
            found = InStr(pttn + 3, sourceChunkToMT, "<hr>")
            If (found > 0 And found < nextTag) Or nextTag = 0 Then nextTag = found
            If nextTag = 0 Or nextTag > sourceChunkToMT.Length Then nextTag = sourceChunkToMT.Length
            'nextTag tells us where is the next high level tag in the original language
            'The looped code extends the truncate position over punctuation and spaces, to the limit of 16 extra characters.
            truncateAt = pttn + tagLen
            len0 = 0
            If truncateAt > sourceChunkToMT.Length Then truncateAt = sourceChunkToMT.Length
            ' Extends the cut over at most 16 sentence marks and whitespace characters right after
            ' the tag, such as ". ", stopping at the first other character or at nextTag.
            Do While (len0 < 16 And truncateAt < nextTag)
                If InStr(".?!: " & ChrW(160) & ChrW(9) & Chr(13) & Chr(10) & vbVerticalTab, Mid(sourceChunkToMT, truncateAt, 1)) Then
                    If InStr("{", Mid(sourceChunkToMT, truncateAt, 1)) > 0 Then
                        Exit Do
                    End If
                    truncateAt = truncateAt + 1
                    len0 = len0 + 1
                Else
                    Exit Do
                End If
            Loop

            If truncateAt > 2 Then
                subStr = Mid(sourceChunkToMT, truncateAt - 2, 10)
            Else
                subStr = ""
            End If
            ' A four-digit run starting with 1-9 in the ten characters around the cut keeps the
            ' extended position and moves it tagLen+1 further. Otherwise the cut is reset to five
            ' characters past the tag start. Example: <wbr> at 100 gives truncateAt 105, so the
            ' chunk keeps 105 characters (the tag and one more), text from 106 onward is trimmed
            ' into wp, and pttn becomes 101 for the next backward search.
            If subStr Like "*[1-9][0-9][0-9][0-9]*" Then
                truncateAt = truncateAt + (tagLen + 1)
                pttn = pttn - (tagLen + 1)
            Else
                truncateAt = pttn + 5
                pttn = truncateAt - tagLen + 1
            End If

            ' -------------------------- /************ Move beginning of the next ss to wp *************\
            '                            | take all chars up after selected translate section end-tag, |
            '                            |  add them to wp to become the beginning in coming iterations|
            '                             \******************************************************** */

            wp = Trim(Mid(sourceChunkToMT, truncateAt + 1)) & " " & wp

            '        | Only the chars before the truncate position shall go into the current translate section (i.e. ss)
            ' ------------------------ \*********************** Leave beginning of the next ss **********/
            sourceChunkToMT = Mid(sourceChunkToMT, 1, truncateAt)
            ' Keeps the next InStrRev start position positive.
            If pttn < 1 Then pttn = 1
            loopCount = loopCount + 1
        Loop

        ' The loop only ends here when no Exit Function fired; the message appears only when the
        ' pass counter was the cause.
        If loopCount > 5000 Then MsgBox("problem in truncateMTchunk()")

    End Function

    ''' <summary>
    ''' Prepares text in place for use as a JSON string value. A backslash before a quote or another
    ''' backslash is marked with Chr(5) and then removed, so an existing escape such as \" is not
    ''' escaped twice. ListReplace then applies its line-break and spacing list, and finally each
    ''' backslash and quote is escaped.
    ''' </summary>
    Sub jsonEncode(ByRef theText As String)
        Dim i As Integer
        i = 0
        Do
            i = InStr(i + 1, theText, "\")
            If i = 0 Then Exit Do
            If InStr("""" & "\", Mid(theText, i + 1, 1)) <> 0 Then
                Mid$(theText, i, 1) = Chr(5)
            End If
        Loop
        If InStr(theText, Chr(5)) > 0 Then theText = Replace(theText, Chr(5), "")
        ListReplace(theText, ",^013: ,^011: ,^010: ,^009:,^008:,^032^032:^032,\r\n\r\n:\n,\n\n:\n,\n:,:", CompareMethod.Binary)
        ' Backslashes are doubled before quotes are escaped; the reverse order would double the
        ' backslashes just added in front of quotes.
        If InStr(theText, "\") > 0 Then theText = Replace(theText, "\", "\\") 'escape all \ for Json
        If InStr(theText, """") > 0 Then theText = Replace(theText, """", "\""") 'escape all " for Json
    End Sub

    ''' <summary>
    ''' Builds and starts one request for the current mtChannel. When the URL template contains
    ''' {ss}, the segment goes into the URL URL-encoded; otherwise it is JSON-encoded for the post
    ''' body and header templates. The final URL, post and header are also copied into mtProperties
    ''' entry 22.
    ''' </summary>
    Sub sendMachineTranslate(preppedForMT As String)
        Dim z1 As Integer
        Dim i As Integer
        Dim j As Integer
        Dim z2 As String
        Dim MThost As String
        Dim MTpost As String
        Dim MYheader As String
        Dim selfChannel As Integer

        selfChannel = mtChannel
        MThost = ""
        MTpost = ""
        MYheader = ""
        ' A URL of exactly one character leaves the channel unused. An empty URL is loaded through
        ' getMTparameters and then checked again.
        If Len(mtProperties(mtChannel).mtUrl) = 1 Then Exit Sub
        If Len(mtProperties(mtChannel).mtUrl) < 1 Then getMTparameters()
        If Len(mtProperties(mtChannel).mtUrl) = 1 Then Exit Sub
        MThost = mtProperties(mtChannel).mtUrl

        ' Definitions containing [datatype=text, or matching the second name, pass the segment
        ' through nonHtmlTags before any encoding.
        If InStr(1, mtProperties(mtChannel).mtDef, "[datatype=text", vbTextCompare) + InStr(1, mtProperties(mtChannel).mtDef, "mymemory", vbTextCompare) > 0 Then nonHtmlTags(preppedForMT, True)
        If InStr(MThost, "{ss}") > 0 Then
            MThost = Replace(MThost, "{ss}", WebUtility.UrlEncode(preppedForMT))
        Else
            jsonEncode(preppedForMT)
        End If
        mtProperties(22).mtUrl = MThost
        ' Before an HttpClient exists, a session string longer than 4 characters serves as the
        ' header. Once a client exists, the header template is used if it is longer than 4
        ' characters.
        If (flObject(mtChannel).bHttpClient Is Nothing) And (mtProperties(mtChannel).mtSession.Length > 4) Then
            MYheader = mtProperties(mtChannel).mtSession
            If MYheader.Length < 2 Then MYheader = mtProperties(mtChannel).mtHeader
        Else
            If (mtProperties(mtChannel).mtHeader.Length > 4) Then MYheader = mtProperties(mtChannel).mtHeader
        End If
        MTpost = mtProperties(mtChannel).mtPost
        ListReplace(MTpost, ",^013:,^011:,^010:,^009:,^008:,^032^032:^032,\r:\n,\n\n:\n,\n:,:", CompareMethod.Binary)
        ' The header receives the segment before the HTML wrapping below, so only the post body
        ' gets the <html><body> envelope.
        ReplaceIfFound(MYheader, "{ss}", preppedForMT, CompareMethod.Binary)

        If InStr(1, mtProperties(mtChannel).mtDef, "html", CompareMethod.Text) > 0 Then
            ' For HTML definitions, Chr(160) is written as &nbsp; and the segment is wrapped as a
            ' complete html document.
            If (InStr(preppedForMT, Chr(160)) > 0) Then preppedForMT = Replace(preppedForMT, Chr(160), "&nbsp;")
            preppedForMT = "<html><body>" + preppedForMT + "</body></html>"
        End If

        ' A "max_tokens" entry in the post template is rewritten to half the prepared segment's
        ' length plus 120. The old value ends at the next comma or closing brace, whichever comes
        ' first, and that delimiter is restored. Example: a 400-character segment gives 200+120,
        ' and since Str adds a leading space the result is "max_tokens": 320,.
        z1 = InStrRev(MTpost, """max_tokens""")
        If z1 > 2 Then
            j = CInt(preppedForMT.Length * 0.5)
            i = InStr(z1, MTpost, ",")
            z2 = ","
            If (i = 0) Or (InStr(z1, MTpost, "}") < i) Then
                i = InStr(z1, MTpost, "}")
                z2 = "}"
            End If
            If i > z1 Then MTpost = Mid(MTpost, 1, z1 - 1) & """max_tokens"":" & Str(j + 120) & z2 & Mid(MTpost, i + 1)
        End If

        ' The key is filled in before {ss}, so a segment that itself contains {apiKey} is not
        ' replaced with the key.
        ReplaceIfFound(MTpost, "{apiKey}", mtProperties(mtChannel).mtApiKey, CompareMethod.Text)
        ReplaceIfFound(MYheader, "{apiKey}", mtProperties(mtChannel).mtApiKey, CompareMethod.Text)
        ReplaceIfFound(MTpost, "{ss}", preppedForMT, CompareMethod.Binary)
        If MTpost.Length > 2 Then mtProperties(22).mtPost = MTpost
        If MYheader.Length > 2 Then
            mtProperties(22).mtHeader = MYheader
            ' Entry 22 keeps the header as substituted, because its copy is taken before this
            ' line-break pass.
            ListReplace(MYheader, ",^013^010^010,^013:^010,\r\n:^010,\r:^010,\n:^010,^010^010:^010,^010^010:^010,:", CompareMethod.Binary)
        End If
        ' A new request is not swallowed by an earlier failure (bStatus -2), as in testMT.
        If flObject(mtChannel).bStatus = -2 Then flObject(mtChannel).bStatus = 0
        ' True goes as the third argument only when a client already exists and the header differs
        ' from the one sent last time. bPreviousHeader is updated afterwards for the next
        ' comparison.
        If (MYheader.Length > 2) And (flObject(mtChannel).bPreviousHeader <> MYheader) And (Not flObject(mtChannel).bHttpClient Is Nothing) Then
            requestHttpAsync(MThost, MYheader, True, MTpost, mtChannel, True)
        Else
            requestHttpAsync(MThost, MYheader, False, MTpost, mtChannel, True)
        End If
        flObject(mtChannel).bPreviousHeader = MYheader
        ' Once the request is started, status 3 moves to 4 and any other status to 2.
        If MTstatus(mtChannel) = 3 Then
            MTstatus(mtChannel) = 4
        Else
            MTstatus(mtChannel) = 2
        End If
        ' Restores mtChannel in case a routine called above changed it.
        mtChannel = selfChannel

    End Sub

    ''' <summary>
    ''' Reads the current file's first block and returns its leading header. That is the text before
    ''' the first &lt;body&gt; or &lt;body ...&gt; tag. If that tag is missing or lies within the
    ''' first 10 characters, it is the text up to the &lt;/header&gt;, &lt;/martifHeader&gt; or
    ''' &lt;/tbxHeader&gt; end tag.
    ''' </summary>
    Function grabXMLheader() As String
        Dim i As Integer
        Dim j As Integer
        Dim endHeaderTag As String
        Dim trgDataBlock As Long
        grabXMLheader = ""
        endHeaderTag = ""
        trgDataBlock = 0
        Call readBinaryText(trgDataBlock, True)
        i = posRevEndTag(dataBlock, 0)
        ' Keeps dataBlock only up to the end of the last endEntryTag that posRevEndTag reports.
        If i > 0 Then dataBlock = Mid(dataBlock, 1, i + endEntryTag.Length - 1)
        grabXMLheader = dataBlock
        i = InStr(1, dataBlock, "<body ", CompareMethod.Text)
        j = InStr(1, dataBlock, "<body>", CompareMethod.Text)
        ' The earlier of the two body forms wins, and j replaces i when i is 0.
        If (j > 0 And j < i) Or i = 0 Then i = j

        If i > 10 Then
            grabXMLheader = Mid(dataBlock, 1, i - 1)
        Else
            endHeaderTag = "</header>"
            If InStr(dataBlock, "<martifHeader>") > 0 Then
                endHeaderTag = "</martifHeader>"
            End If
            If InStr(dataBlock, "</tbxHeader>") > 0 Then
                endHeaderTag = "</tbxHeader>"
            End If
            i = InStr(grabXMLheader, endHeaderTag)
            ' The returned text runs one character past the end tag: a </header> starting at 50
            ' ends at 58, and 59 characters are kept. Without an end tag past position 10, the
            ' whole cut block is returned.
            If i > 10 Then grabXMLheader = Mid(dataBlock, 1, i + endHeaderTag.Length)
        End If

    End Function

    ''' <summary>
    ''' A type 5 file with a name is rewritten through reWriteBinaryFile. Types 6 and 7, and files
    ''' with bStatus 0 or below, are left alone. Otherwise only a filtered view has dataBlock
    ''' written to its makeFltFileName file.
    ''' </summary>
    Sub updateXMLheader()
        If fnPtr(fnNb, 3) = 5 Then
            If fileName(fnNb, 0).Length > 0 Then
                reWriteBinaryFile()
            End If
        Else
            If (fnPtr(fnNb, 3) = 6) Or (fnPtr(fnNb, 3) = 7) Or (flObject(fnNb).bStatus <= 0) Then
                Exit Sub
            End If
            If FilterIsApplied(fnNb) > 0 Then
                writeStringIntoFile(makeFltFileName(fileName(fnNb, 0)), dataBlock)
            End If
        End If
    End Sub

    ''' <summary>
    ''' After shortPathFile limits the name to 70, "..." becomes "___" and each listed character,
    ''' including space, slash and quote, becomes an underscore. Single dots remain, so "a b:c.txt"
    ''' becomes "a_b_c.txt". An empty result becomes "xx".
    ''' </summary>
    Function makeValidFileName(fileName As String) As String
        '/*
        ' *  Makes the output file name safe
        ' *  param[1]: input file name
        ' *  returns: safe file name
        ' */
        Dim k As String
        Dim i As Integer
        k = "#%&{}\<>*?/$!'" & """:@+`|= "
        fileName = shortPathFile(fileName, 70)

        ReplaceIfFound(fileName, "...", "___", CompareMethod.Binary)
        For i = 1 To k.Length
            If InStr(fileName, Mid(k, i, 1)) > 0 Then
                fileName = Replace(fileName, Mid(k, i, 1), "_")
            End If
        Next
        If fileName.Length < 1 Then fileName = "xx"
        makeValidFileName = fileName

    End Function

    ''' <summary>
    ''' Rebuilds the tab-separated header line of the current text file and writes it over the old
    ''' one at offset 0 without moving the entries after it, so the new header must fit in the old
    ''' one's length. Fields are marked with % when fnPtr(fnNb, 6) is 0 and with ! otherwise.
    ''' </summary>
    Sub updateTxtHeader()
        Dim pos As Integer
        Dim i As Integer
        Dim headerEnd As Integer
        Dim fileSize As Long
        Dim sep As String
        Dim firstLine As String
        Dim newHeader As String
        Dim blockPos As Long
        If fileName(fnNb, 0).Length > 0 Then
            If fnPtr(fnNb, 3) = 5 Then reWriteBinaryFile()
        End If

        If (fnPtr(fnNb, 3) = 5) Or (fnPtr(fnNb, 3) = 6) Or (fnPtr(fnNb, 3) = 7) Then
            Exit Sub
        End If
        ' bStatus 0 stops here, and a filtered view only has dataBlock saved to its filter file. A
        ' negative bStatus stops at the next check.
        If flObject(fnNb).bStatus = 0 Then Exit Sub
        If FilterIsApplied(fnNb) > 0 Then
            writeStringIntoFile(makeFltFileName(fileName(fnNb, 0)), dataBlock)

            Exit Sub
        End If
        If Not (flObject(fnNb).bStatus > 0) Then Exit Sub
        pos = 1
        i = 0
        sep = ""
        firstLine = ""
        newHeader = ""
        blockPos = 0
        readBinaryText(blockPos, False)
        firstLine = dataBlock
        trimWhiteSpaces(firstLine, "")
        truncateStr(firstLine, vbLf, CompareMethod.Binary, 0)
        truncateStr(firstLine, vbCr, CompareMethod.Binary, 0)
        ' A file without a header line keeps its first entry.
        If InStr(firstLine, vbTab & "%") + InStr(firstLine, vbTab & "!") = 0 Then Exit Sub
        ' headerEnd is the last character of the first line within dataBlock.
        headerEnd = InStr(dataBlock, firstLine) + firstLine.Length - 1
        ' For type 1 files, the header region runs up to the first line starting with 19 or 20, if
        ' that line begins within 1000 characters. When no line starts with 20, pos stays 0,
        ' headerEnd turns negative, and the check below leaves the sub.
        If fnPtr(fnNb, 3) = 1 Then
            pos = InStr(pos, dataBlock, vbLf & "20")
            If pos > 0 Then i = InStr(dataBlock, vbLf & "19")
            If i > 0 And i < pos Then pos = i
            If pos < 1000 Then headerEnd = pos - theEOL.Length
        End If
        If headerEnd < 20 Then Exit Sub
        firstLine = Replace(firstLine, "%", "")
        firstLine = Replace(firstLine, "!", "")
        zh = Split(firstLine & " ", vbTab)
        ' zh gets 7 entries (0-6), and % headers widen it to 12 so field 7 can hold the tool name.
        ReDim Preserve zh(6)
        If fnPtr(fnNb, 6) = 0 Then
            sep = "%"
            If UBound(zh, 1) < 11 Then ReDim Preserve zh(11)
            ' A date field of 13 to 18 characters that has digits is kept. Otherwise the current
            ' time is stamped as yyyyMMdd~HHmmss, which is 15 characters.
            If Len(zh(0)) < 13 Or Len(zh(0)) > 18 Or Not dateHasNumbers(zh(0)) Then zh(0) = DateTime.Now.ToString("yyyyMMdd~HHmmss")
            If Len(zh(1)) < 1 Then zh(1) = fileName(fnNb, 5)
            If Len(zh(1)) < 1 Then zh(1) = fileUserNameIni
            If Len(zh(1)) < 1 Then zh(1) = "X"
            zh(3) = flObject(fnNb).bSourceLang
            zh(5) = flObject(fnNb).bTargetLang
            zh(7) = "Solnorix Classic TM"
        Else
            sep = "!"
            zh(0) = "Solnorix Glossary"
        End If
        zh(0) = sep & zh(0)
        zh(1) = sep & zh(1)
        zh(3) = sep & zh(3)
        zh(5) = sep & zh(5)
        fileSize = flObject(fnNb).bFileLenChars
        ' An even bUnicode doubles the character count, so 12345 characters give S=0000024690.
        If flObject(fnNb).bUnicode Mod 2 = 0 Then fileSize = fileSize * 2
        zh(2) = sep & "S=" & CStr(fileSize).PadLeft(10, "0"c)
        zh(4) = sep & "L=" & CStr(fnPtr(fnNb, 7)).PadLeft(10, "0"c)
        zh(6) = sep & "M=" & CStr(fnPtr(fnNb, 8)).PadLeft(10, "0"c)
        newHeader = Join(zh, vbTab)
        ' pos is the spare room before headerEnd. While it is below 1, the steps below run in
        ' order: a compacting ListReplace pass, then blanking optional fields (type 2 files get
        ' the short !W and !X form), then trimTU.
        pos = headerEnd - newHeader.Length
        If pos < 1 Then
            ListReplace(newHeader, ",^009 ^009, ^009:^009,^009^009^009:^009,Solnorix:,Classic:,Glossary:,=0000:=,=000:=,=00:=,=0:=,,", CompareMethod.Text)
            zh = Split(newHeader, vbTab)
            pos = headerEnd - newHeader.Length
        End If
        If pos < 1 Then
            If fnPtr(fnNb, 3) = 2 Then
                zh(0) = "!W"
                zh(1) = "!X"
                zh(3) = ""
                zh(5) = ""
                For i = 6 To zh.Length - 1
                    zh(i) = ""
                Next
            Else
                For i = 7 To zh.Length - 1
                    zh(i) = ""
                Next
                zh(1) = "%"
            End If
            newHeader = Join(zh, vbTab)
            trimTU(newHeader)
            pos = headerEnd - newHeader.Length
        End If
        If pos < 1 Then
            trimTU(newHeader)
            pos = headerEnd - newHeader.Length
        End If
        ' The header is written when there is room beyond a line end, or when the old line lacks
        ' the current fnPtr(fnNb, 7) count; pos is clamped at 0. Example: headerEnd 120, header 90
        ' and a two-character theEOL give 90+2+28 tabs = 120, with the padding's CR/LF turned into
        ' tabs. Appending theEOL makes 122 characters, covering the old line and its line end.
        If pos > theEOL.Length Or InStr(firstLine, CStr(fnPtr(fnNb, 7))) = 0 Then
            If pos < 0 Then pos = 0
            If pos - theEOL.Length > 0 Then
                newHeader = newHeader & theEOL & StrDup(pos - theEOL.Length, vbTab)
            Else
                If pos > 0 Then newHeader &= StrDup(pos, vbTab)
            End If
            newHeader = Replace(newHeader, vbCr, vbTab)
            newHeader = Replace(newHeader, vbLf, vbTab)
            newHeader &= theEOL
            pos = headerEnd - newHeader.Length
            blockPos = 0
            writeBinaryText(blockPos, newHeader, False)
            ' Patches dataBlock the same way, so the copy in memory matches the file.
            Mid(dataBlock, 1, newHeader.Length) = newHeader
        End If
    End Sub
End Module
