' Restores the built-in machine-translation service definitions, aligns a source and a target text
' paragraph by paragraph into a translation-memory file, and sends HTTP requests to translation
' endpoints. Service definitions live in mtProperties slots as strings of bracketed
' "[field=value]" parts, and each slot's API key is carried inside its own definition. Per-channel
' HTTP state (client, content type, status, returned data) lives in flObject slots and is kept
' between calls. The module-level arrays zh and zg are scratch space shared by runAligner,
' symbolicMTsignature and requestHttpAsync, so a call to one can overwrite what another just
' split.
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Http
Imports System.Threading
Partial Public Module FileEditorTools


    ''' <summary>
    ''' InStr searches for whichOne inside each service name, not the other way round, so any part
    ''' of a name selects that service: "l" matches google, deepl, worldlingo and claude, while
    ''' "google translate" matches nothing.
    ''' </summary>
    Public Sub resetMT(whichOne As String)
        Dim mtKey As String

        If InStr("google", whichOne) > 0 Then
            ' The key is read from the current definition before that definition is overwritten,
            ' so a reset keeps the user's key.
            mtKey = getKeyfromMT("google")
            ' The braced markers such as {apiKey}, {sl}, {tl} and {ss} stay literal in the
            ' definition; only the stored key is spliced in here.
            mtProperties(0).mtDef = "[id=GT:Google][active=no][url=https://www.googleapis.com/language/translate/v2?key={apiKey}&source={sl}&target={tl}&q={ss}][json=translatedText][header=Ocp-Apim-Subscription-Key:{apiKey}\r\nContent-Type: application/json\r\n][key=" & mtKey & "]"
        End If
        If InStr("microsoft", whichOne) > 0 Then
            mtKey = getKeyfromMT("microsoft")
            ' Square brackets inside the POST body are written as &#91; and &#93; because a
            ' literal "]" would end the field when the definition is parsed with "]" as
            ' terminator.
            mtProperties(1).mtDef = "[id=MS:Microsoft][active=no][url=https://api.cognitive.microsofttranslator.com/translate?api-version=3.0&from={sl}&to={tl}]" & _
                "[json=text][header=Ocp-Apim-Subscription-Key:{apiKey}\r\nContent-Type: application/json\r\n][session=][post=&#91;{" & ChrW(34) & "textType" & ChrW(34) & ":" & ChrW(34) & "html" & ChrW(34) & "," & ChrW(34) & "Text" & ChrW(34) & ":" & ChrW(34) & "{ss}" & ChrW(34) & "}&#93;][key=" & mtKey & "]"
        End If
        If InStr("deepl", whichOne) > 0 Then
            mtKey = getKeyfromMT("deepl")
            mtProperties(2).mtDef = "[id=DL:deepL][url=https://api.deepl.com/v1/translate]" &
      "[post={" & ChrW(34) & "text" & ChrW(34) & ": &#91;" & ChrW(34) & "{ss}" & ChrW(34) & "&#93;, " & ChrW(34) & "source_lang" & ChrW(34) & ": " & ChrW(34) & "{SL}" & ChrW(34) & ", " & ChrW(34) & "target_lang" & ChrW(34) & ": " & ChrW(34) & "{TL}" & ChrW(34) & ", " & ChrW(34) & "split_sentence" & ChrW(34) & ":" & ChrW(34) & "0" & ChrW(34) & "," & ChrW(34) & "tag_handling" & ChrW(34) & ":" & ChrW(34) & "html" & ChrW(34) & "}]" &
      "[header=Authorization: DeepL-Auth-Key {apiKey}\r\nContent-Type: application/json" & "]" &
      "[json=text]" &
      "[key=" & mtKey & "]"
        End If
        If InStr("worldlingo", whichOne) > 0 Then
            ' This definition has no [key=] part, so no key is looked up.
            mtProperties(3).mtDef = "[id=WL:WorldLingo][active=no][url=https://www.worldlingo.com/api?wl_srclang={sl}&wl_trglang={tl}&wl_password=&wl_mimetype=text%2Fhtml&wl_data={ss}]"
        End If
        If InStr("mymemory", whichOne) > 0 Then
            mtKey = getKeyfromMT("mymemory")
            mtProperties(4).mtDef = "[id=MY:MyMemory][active=no]" &
            "[url=https://mymemory.translated.net/api/get?de=your@address.com&mt=1&langpair={sl}|{tl}&of=json&q={ss}]" &
            "[json=translatedText]" &
            "[key=" & mtKey & "]"
        End If
        If InStr("modernmt", whichOne) > 0 Then
            mtKey = getKeyfromMT("modernmt")
            mtProperties(5).mtDef = "[id=MM:Modern MT][active=no]" &
            "[url=https://api.modernmt.eu/translate?source={sl}&target={tl}&q={ss}]" &
            "[header=MMT-ApiKey:{apiKey}]" &
            "[json=translation]" &
            "[key=" & mtKey & "]"
        End If
        If InStr("yandex", whichOne) > 0 Then
            mtKey = getKeyfromMT("yandex")
            mtProperties(6).mtDef = "[id=YA:Yandex][active=no]" &
            "[url=https://translate.yandex.net/api/v1.5/tr/translate?lang={sl}-{tl}&key={apiKey}&text={ss}]" &
            "[json=text]" &
            "[key=" & mtKey & "]"
        End If

        If InStr("openai", whichOne) > 0 Then
            ' getKeyfromMT returns the key of the first slot whose definition contains "openai",
            ' normally slot 7, and the same mtKey is reused for slots 8 and 9 below.
            mtKey = getKeyfromMT("openai")
            mtProperties(7).mtDef = "[id=A1:Formal][active=no][json=content]" &
            "[header=Content-Type: application/json\nAuthorization: Bearer {apiKey}][url=https://api.openai.com/v1/chat/completions][post={" & ChrW(34) & "model" & ChrW(34) & ": " & ChrW(34) & "gpt-4o" & ChrW(34) & ",\n" &
            ChrW(34) & "messages" & ChrW(34) & ": &#91;{\n" &
            ChrW(34) & "role" & ChrW(34) & ": " & ChrW(34) & "user" & ChrW(34) & ", " & ChrW(34) & "content" & ChrW(34) & " : " & " " & ChrW(34) & "Translate the following text to {tl}; input is in HTML, output must be json and HTML: {ss}" & ChrW(34) & "\n" &
            "}&#93;," & ChrW(34) & "temperature" & ChrW(34) & ": 0.2}]" &
         "[key=" & mtKey & "]"
        End If
        ' Same condition as above, so mtKey still holds the key read for slot 7 and the three
        ' OpenAI variants end up sharing it.
        If InStr("openai", whichOne) > 0 Then
            mtProperties(8).mtDef = "[id=A2:Gender neutral][active=no][json=content]" &
            "[header=Content-Type: application/json\nAuthorization: Bearer {apiKey}][url=https://api.openai.com/v1/chat/completions][post={" & ChrW(34) & "model" & ChrW(34) & ": " & ChrW(34) & "gpt-4o" & ChrW(34) & ",\n" &
            ChrW(34) & "messages" & ChrW(34) & ": &#91;{\n" &
            ChrW(34) & "role" & ChrW(34) & ": " & ChrW(34) & "user" & ChrW(34) & ", " & ChrW(34) & "content" & ChrW(34) & " : " & " " & ChrW(34) & "Translate the following text to {tl}; input is in HTML, output must be json and HTML, using a gender-neutral speech for diversity, equity, inclusiveness: {ss}" & ChrW(34) & "\n" &
            "}&#93;," & ChrW(34) & "temperature" & ChrW(34) & ": 0.2}]" &
         "[key=" & mtKey & "]"

        End If
        If InStr("openai", whichOne) > 0 Then
            mtProperties(9).mtDef = "[id=A3:Casual][active=no][json=content]" &
            "[header=Content-Type: application/json\nAuthorization: Bearer {apiKey}][url=https://api.openai.com/v1/chat/completions][post={" & ChrW(34) & "model" & ChrW(34) & ": " & ChrW(34) & "gpt-4o" & ChrW(34) & ",\n" &
            ChrW(34) & "messages" & ChrW(34) & ": &#91;{\n" &
            ChrW(34) & "role" & ChrW(34) & ": " & ChrW(34) & "user" & ChrW(34) & ", " & ChrW(34) & "content" & ChrW(34) & " : " & " " & ChrW(34) & "Translate the following text to {tl}; input is in HTML, output must be json and HTML, use casual speech: {ss}" & ChrW(34) & "\n" &
            "}&#93;," & ChrW(34) & "temperature" & ChrW(34) & ": 0.2}]" &
         "[key=" & mtKey & "]"
        End If

        If InStr("claude", whichOne) > 0 Then
            ' The lookup text "anthropic.com" matches the endpoint URL inside the Claude
            ' definition, not its id.
            mtKey = getKeyfromMT("anthropic.com")
            mtProperties(10).mtDef = "[id=CL:Claude][active=no][json=text,text]" &
            "[header=x-api-key:{apiKey}\nContent-Type: application/json\nanthropic-version: 2023-06-01][url=https://api.anthropic.com/v1/messages][post={" & ChrW(34) & "model" & ChrW(34) & ": " & ChrW(34) & "claude-3-haiku-20240307" & ChrW(34) & ",\n" &
            ChrW(34) & "messages" & ChrW(34) & ": &#91;{\n" &
            ChrW(34) & "role" & ChrW(34) & ": " & ChrW(34) & "user" & ChrW(34) & ", " & ChrW(34) & "content" & ChrW(34) & " : " & " " & ChrW(34) & "Translate the following HTML text from {sl} to {tl}: {ss}" & ChrW(34) & "\n" &
            "}&#93;," & ChrW(34) & "temperature" & ChrW(34) & ": 0.2," & ChrW(34) & "max_tokens" & ChrW(34) & ":1024}]" &
         "[key=" & mtKey & "]"
        End If

        ' Runs on every call whatever whichOne is, so the definitions in slots 11 to 19 are always
        ' emptied.
        For i = 11 To 19
            mtProperties(i).mtDef = ""
        Next
        ' Clears the parsed fields of slots 0 to 18; getMTparameters is called inside the loop, so
        ' it runs once after each slot is cleared, 19 times in all.
        For i = 0 To 18
            mtProperties(i).mtName = ""
            mtProperties(i).mtUrl = ""
            mtProperties(i).mtHeader = ""
            mtProperties(i).mtPost = ""
            mtProperties(i).mtSession = ""
            getMTparameters()
        Next
    End Sub

    ''' <summary>
    ''' Scans slots 0 to 19 in order and returns the text that findIniParam finds between "[key="
    ''' and "]" in the first matching definition.
    ''' </summary>
    Function getKeyfromMT(mtName As String) As String

        For i As Integer = 0 To 19
            ' The match is case-insensitive and can hit anywhere in the definition (id, URL or
            ' prompt text), so a lower slot that mentions the name wins.
            If InStr(1, mtProperties(i).mtDef, mtName, CompareMethod.Text) > 0 Then
                Return findIniParam(mtProperties(i).mtDef, "[key=", "]")
            End If
        Next

        ' No slot matched; resetMT then writes an empty "[key=]" field.
        Return ""

    End Function

    ''' <summary>
    ''' Splits both browser texts into paragraphs and walks them with two cursors, i for source and
    ''' j for target. Length ratios choose between a 1:1 pair, skipping a paragraph, or merging two
    ''' paragraphs into one unit. Each accepted pair is appended to tmText, and the file is then
    ''' written to the current fileName slot.
    ''' </summary>
    Public Sub runAligner()
        '3/20/2024

        catTool.normalizeParagraphs(sourceAsSeenInBrowser)
        ' With fewer than two paragraphs on either side the method returns without writing a file
        ' or showing a message.
        zh = Split(sourceAsSeenInBrowser, vbCr)
        If zh.Length < 2 Then
            Exit Sub
        End If
        ' The signature array runs parallel to zh; entries that prepForAlign leaves as Nothing
        ' mark paragraphs of one character or less.
        Dim zaSymbolic As String() = New String(zh.Length - 1) {}
        prepForAlign(sourceAsSeenInBrowser, zh, zaSymbolic)
        catTool.normalizeParagraphs(targetAsSeenInBrowser)
        zg = Split(targetAsSeenInBrowser, vbCr)
        If zg.Length < 2 Then
            Exit Sub
        End If
        Dim zgSymbolic As String() = New String(zg.Length - 1) {}
        ' symbolicMTsignature reassigns the module-level zg while prepForAlign is still looping,
        ' so a clone is passed as the paragraph array instead of zg itself.
        prepForAlign(targetAsSeenInBrowser, zg.Clone, zgSymbolic)
        ' zh and zg are split again because signature building has overwritten zg with the words
        ' of the last paragraph.
        zh = Split(sourceAsSeenInBrowser, vbCr) : zg = Split(targetAsSeenInBrowser, vbCr)

        Dim i, j, k, t, m, n As Integer
        Dim tmpo As Integer
        Dim accept As Boolean
        fnPtr(fnNb, 6) = 0 : Dim tmText As String = makeTXTheader() & vbCrLf
        i = 0 : j = 0
        While (i >= 0)
            ' The loop stops before the last element of either array; whatever remains from i and
            ' j is paired after the loop.
            If i > zaSymbolic.Length - 2 Then
                Exit While
            End If
            If j > zgSymbolic.Length - 2 Then
                Exit While
            End If
            m = Len(zh(i))
            n = Len(zg(j))
            k = 0 : accept = True
            ' Only when both paragraphs exceed 24 characters is the length test applied; shorter
            ' pairs keep k = 0 and are paired 1:1.
            If m > 24 And n > 24 Then
                ' And binds tighter than Or, so the index checks guard only the "m < n / 2" half.
                ' Within the loop i + 1 and j + 1 are always valid indexes, because the loop exits
                ' at Length - 2.
                If (m > n * 2 Or m < n / 2 And i < zh.Length - 1 And j < zg.Length - 1) Then
                    'one style looks at top and bottom "+right to left" or vice-versa matches, the other style looks at left to right match, with (i=1&j=1;i+1,j=2, i+2,j=2...
                    accept = False
                    t = Len(zh(i + 1))
                    tmpo = Len(zg(j + 1))
                    ' k = 1 when the next source paragraph fits the current target within a factor
                    ' of two. For example, m = 100, n = 30 and t = 40 gives 40 < 60 and 40 > 15,
                    ' so source i is dropped.
                    If (t < n * 2 And t > n / 2) Then
                        accept = True : k = 1
                    End If
                End If
                If Not accept Then
                    ' tmpo keeps its value from an earlier iteration when the mismatch branch
                    ' above was not entered, but this test only runs after that branch has set it.
                    If (m < tmpo * 2 And m > tmpo / 2) Then
                        accept = True : k = 2
                    End If
                End If
                If Not accept Then
                    ' Example: with m = 100, n = 30, t = 100 and tmpo = 40, k = 1 fails (100 is
                    ' not below 60) and k = 2 fails (100 is not below 80). Here 100 < 2 × 69 = 138
                    ' and 100 > 71 / 2 = 35.5, so k = 3 joins target j and j + 1 against source i.
                    If (m < (n + tmpo - 1) * 2 And m > (n + tmpo + 1) / 2) Then
                        accept = True : k = 3
                    End If
                End If
                If Not accept Then
                    ' The + 1 counts the space inserted when the two source paragraphs are joined
                    ' for k = 4.
                    If (m + t + 1 < n * 2 And m + t + 1 > n / 2) Then
                        accept = True : k = 4
                    End If
                End If
            End If
            ' k: 0 pairs i and j, 1 skips source i, 2 skips target j, 3 pairs i with j+j+1, 4 i+i+1 with j.
            If zaSymbolic(i) Is Nothing Then k = 1 Else If zgSymbolic(j) Is Nothing Then k = 2
            ' Only k = 0, 3 and 4 produce an entry; a paragraph skipped by k = 1 or 2 is dropped
            ' from the memory.
            If k = 0 Or k > 2 Then tmText &= Solnorix.createNewEntryWFC(fileUserNameIni, zh(i) & If(k = 4, " " & zh(i + 1), ""), zg(j) & If(k = 3, " " & zg(j + 1), ""))
            ' Choose is 1-based, hence k + 1. The two lists give the advance of i and j for each
            ' k; for example, k = 3 moves i by 1 and j by 2.
            i += Choose(k + 1, 1, 1, 0, 1, 2) : j += Choose(k + 1, 1, 0, 1, 2, 1)
        End While
        ' The last paragraphs of both texts, when neither is empty, make one unit.
        m = Len(Join(zh.Skip(i).ToArray, "").Trim) : n = Len(Join(zg.Skip(j).ToArray, "").Trim)
        ' Each side must keep more than one non-blank character, or the leftover paragraphs are
        ' discarded.
        If m > 1 And n > 1 Then tmText &= Solnorix.createNewEntryWFC(fileUserNameIni, Join(zh.Skip(i).ToArray, " ").Trim, Join(zg.Skip(j).ToArray, " ").Trim)
        ' The path is copied into zh before the fileName slot is cleared, so the message below can
        ' still show it.
        writeStringIntoFile(fileName(fnNb, 0), tmText) : zh = {fileName(fnNb, 0)} : fileName(fnNb, 0) = ""
        If WfMessageBox("The aligned TM was written to~~" & zh(0) & "~~Do you want to open it in a new tab?", MsgBoxStyle.YesNo, "PlusTools Aligner") = MsgBoxResult.Yes Then Solnorix.processDragDrop()
    End Sub

    ''' <summary>
    ''' Fills zSg with a word signature for every paragraph longer than one character and leaves the
    ''' other entries Nothing, which runAligner treats as paragraphs to skip.
    ''' </summary>
    Public Sub prepForAlign(ByRef theDoc As String, ByRef zAr() As String, ByRef zSg() As String)
        Dim t, dl As Integer

        For t = 0 To zAr.Length - 1
            dl = Len(zAr(t))
            If dl > 1 Then
                zSg(t) = symbolicMTsignature(zAr(t))
                If dl = -126 Then
                    If dl > 2 Then
                        If InStr(")}]'" & ChrW(34), Mid(zAr(t), dl, 1)) > 0 Then
                            dl = dl - 1
                        End If
                    End If
                    If InStr(".!?:ԊԈ", Mid(zAr(t), dl, 1)) = 0 Then
                        zAr(t) += ". {" & docParId & "} ."  'trailing period missing, prevent wrongfully match
                    Else
                        zAr(t) += " {" & docParId & "} ."
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a comma-separated list of clipped content words. Words of three characters or fewer
    ''' are dropped, and stop words are removed. In the shown code runAligner only checks whether a
    ''' signature exists, not its content.
    ''' </summary>
    Function symbolicMTsignature(theParagraph As String) As String
        Dim t, l As Integer
        ListReplace(theParagraph, ",;:,.:,!:,?:,:", CompareMethod.Binary)
        If InStr(theParagraph, ",") > 0 Then
            theParagraph = Replace(theParagraph, ",", "")
        End If
        If InStr(theParagraph, ":") > 0 Then
            theParagraph = Replace(theParagraph, ":", "")
        End If

        ' This overwrites the module-level zg, which is why runAligner clones and re-splits its
        ' target array.
        zg = Split(theParagraph, " ")
        For t = 0 To zg.Length - 1
            l = zg(t).Length
            If l > 3 Then
                ' A word that starts with a character from listOfNumbers is kept whole and
                ' bypasses the stop-word test.
                If InStr(listOfNumbers, Mid(zg(t), 1, 1)) = 0 Then
                    ' Four- and five-letter words stay whole, six-letter words lose two letters
                    ' and longer ones lose three. For example, "window" becomes "wind" and
                    ' "translation" becomes "translat".
                    If l < 6 Then
                        If l = 4 Then
                            zg(t) = Mid(zg(t), 1, 4)
                        End If
                    Else
                        If l < 7 Then
                            zg(t) = Mid(zg(t), 1, l - 2)
                        Else
                            zg(t) = Mid(zg(t), 1, l - 3)
                        End If
                    End If
                    ' The clipped word must appear between commas in the joined stop-word lists to
                    ' be removed.
                    If InStr(iniSourceStopWords & iniTargetStopWords, "," & zg(t) & ",") > 0 Then
                        zg(t) = ""
                    End If
                End If
            Else
                zg(t) = ""
            End If
        Next

        Dim allActiveWords As List(Of String)
        allActiveWords = New List(Of String)
        For Each candidateWord As String In zg
            If Not String.IsNullOrWhiteSpace(candidateWord) Then
                allActiveWords.Add(candidateWord)
            End If
        Next
        zg = allActiveWords.ToArray

        ' The result always starts with a comma, so a paragraph with no kept words returns ","
        ' rather than Nothing.
        Return "," & Join(zg, ",")

    End Function


    ''' <summary>
    ''' Sends one GET or POST through the HttpClient held in flObject(mtOper) and returns the
    ''' response body, or "" on failure. In asynchronous mode it also stores the body in
    ''' bDataReturn.
    ''' </summary>
    Public Async Function requestHttpAsync(theUrl As String, theHeaders As String, isNewHeaders As Boolean, thePostData As String, mtOper As Integer, asynchronousMode As Boolean) As Task(Of String)
        Dim Result As String = ""
        Dim HeaderIndex, ColonIndex As Integer

        ' Marks a request as pending for the current channel before any network work starts.
        isPending = mtChannel + 1
        'https://docs.microsoft.com/en-us/dotnet/api/system.net.http.httpcontent?view=net-5.0
        'https://www.oreilly.com/library/view/c-20-network/9781484205549/9781484205556_Ch24.xhtml

        'run-once initializations:
        If flObject(mtOper).bHttpClient Is Nothing Then
            Try
                ' One client is created per flObject slot and reused for every later request on
                ' that slot, with a 15-second timeout.
                flObject(mtOper).bHttpClient = New System.Net.Http.HttpClient
                debugReport(".HttpClient instanciated", theUrl)
                flObject(mtOper).bHttpClient.Timeout = TimeSpan.FromMilliseconds(15000)  'resets timeout at  no answer (ms)
                flObject(mtOper).bHttpClient.DefaultRequestHeaders.Clear()

                debugReport(".DefaultRequestHeaders.Clear", theUrl)
            Catch ClientError As Exception
                If isDebugger Then Stop
            End Try

            ' Default headers are applied only when the client is created, so a changed header
            ' string takes effect only after the client is discarded and rebuilt.
            If Len(theHeaders) > 2 Then 'apply only once:
                theHeaders = Replace(theHeaders, "\n", vbLf)
                zh = Split(theHeaders, vbLf)
                For HeaderIndex = 0 To zh.Length - 1
                    ' A header line is split at its first colon. "Authorization: Bearer {apiKey}"
                    ' gives the name "Authorization" and the value "Bearer {apiKey}"; lines
                    ' without a colon are ignored.
                    ColonIndex = InStr(zh(HeaderIndex), ":")
                    If ColonIndex > 0 Then
                        Try
                            flObject(mtOper).bHttpClient.DefaultRequestHeaders.TryAddWithoutValidation(Trim(Mid(zh(HeaderIndex), 1, ColonIndex - 1)), Trim(Mid(zh(HeaderIndex), ColonIndex + 1)))
                            debugReport(".DefaultRequestHeaders.TryAddWithoutValidation(" & Trim(Mid(zh(HeaderIndex), 1, ColonIndex - 1)) & ",***)", theUrl)
                            ' HttpClient does not accept Content-Type as a request header, so its
                            ' value is remembered in bContentType and later passed to
                            ' StringContent.
                            If InStr(1, Mid(zh(HeaderIndex), 1, ColonIndex - 1), "content-type", vbTextCompare) > 0 Then
                                flObject(mtOper).bContentType = Trim(Mid(zh(HeaderIndex), ColonIndex + 1))
                            End If
                        Catch HeaderError As Exception
                            If isDebugger Then
                                MsgBox("Header error: " & zh(HeaderIndex))
                            End If
                        End Try
                    End If
                Next
            End If
        End If

        Dim TargetUri As System.Uri = Nothing
        ' On a bad URL, TargetUri stays Nothing and the send below throws into the Catch, because
        ' the client has no base address.
        If Not System.Uri.TryCreate(theUrl, UriKind.Absolute, TargetUri) Then
            MsgBox("Error in URL: " & theUrl)
        End If

        Try
            ' Post data longer than two characters selects a POST; anything shorter selects a GET.
            If thePostData.Length > 2 Then
                If Len(flObject(mtOper).bContentType) < 2 Then flObject(mtOper).bContentType = "text/html"
                Dim RequestContent As New StringContent(thePostData, System.Text.Encoding.UTF8, flObject(mtOper).bContentType)
                ' Per-request headers go on the message itself. A Content-Type found here is
                ' stored only after RequestContent has been built, so it applies from the next
                ' request onward.
                If Len(theHeaders) > 2 And isNewHeaders Then
                    Dim HttpRequest As New HttpRequestMessage(HttpMethod.Post, TargetUri)
                    HttpRequest.Content = RequestContent

                    theHeaders = Replace(theHeaders, "\n", vbLf)
                    zh = Split(theHeaders, vbLf)
                    For HeaderIndex = 0 To zh.Length - 1
                        ColonIndex = InStr(zh(HeaderIndex), ":")
                        If ColonIndex > 0 Then
                            Try
                                HttpRequest.Headers.TryAddWithoutValidation(Trim(Mid(zh(HeaderIndex), 1, ColonIndex - 1)), Trim(Mid(zh(HeaderIndex), ColonIndex + 1)))
                                If InStr(1, Mid(zh(HeaderIndex), 1, ColonIndex - 1), "content-type", vbTextCompare) > 0 Then
                                    flObject(mtOper).bContentType = Trim(Mid(zh(HeaderIndex), ColonIndex + 1))
                                End If
                            Catch PostHeaderError As Exception
                                debugReport("bad header", "")
                                If isDebugger Then Stop
                            End Try
                        End If
                    Next
                    If asynchronousMode Then
                        Using AsyncResponse = Await flObject(mtOper).bHttpClient.SendAsync(HttpRequest)
                            ' A non-success status yields an empty result and clears the stored
                            ' data rather than returning the error body.
                            If AsyncResponse.IsSuccessStatusCode Then
                                Result = AsyncResponse.Content.ReadAsStringAsync.Result
                            Else
                                Result = ""
                                flObject(mtOper).bDataReturn = ""
                            End If
                        End Using
                        '---synchronous :
                    Else
                        ' The synchronous path blocks on the task and reads the body whatever the
                        ' status code.
                        Using SyncResponse = (flObject(mtOper).bHttpClient.SendAsync(HttpRequest)).Result
                            Result = SyncResponse.Content.ReadAsStringAsync.Result
                        End Using
                    End If

                Else
                    If Len(flObject(mtOper).bContentType) < 2 Then flObject(mtOper).bContentType = "application/json"
                    debugReport(".PostAsync(" & theUrl & "," & Mid(thePostData, 1, 180) & ")", theUrl)
                    If asynchronousMode Then
                        Using AsyncPostResponse = Await flObject(mtOper).bHttpClient.PostAsync(TargetUri, RequestContent)
                            If AsyncPostResponse.IsSuccessStatusCode Then
                                Result = AsyncPostResponse.Content.ReadAsStringAsync.Result
                            Else
                                Result = ""
                                flObject(mtOper).bDataReturn = ""
                            End If
                        End Using
                    Else
                        Dim SyncPostResponse As HttpResponseMessage = (flObject(mtOper).bHttpClient.PostAsync(TargetUri, RequestContent)).Result
                        Result = SyncPostResponse.Content.ReadAsStringAsync.Result
                    End If
                End If
            Else
                debugReport(".PostAsync(" & theUrl & ")", theUrl)
                If asynchronousMode Then
                    Using AsyncGetResponse = Await flObject(mtOper).bHttpClient.GetAsync(TargetUri)
                        If AsyncGetResponse.IsSuccessStatusCode Then
                            Result = AsyncGetResponse.Content.ReadAsStringAsync.Result
                        Else
                            Result = ""
                            flObject(mtOper).bDataReturn = ""
                        End If
                    End Using
                Else
                    Dim SyncGetResponse As HttpResponseMessage = (flObject(mtOper).bHttpClient.GetAsync(TargetUri)).Result
                    Result = SyncGetResponse.Content.ReadAsStringAsync.Result
                End If
            End If

        Catch MainException As Exception
            'Flush data if we have a problem, and try later
            If isDebugger Then Stop
            ' A bStatus of -2 also keeps the caller from reading stale data.
            flObject(mtOper).bStatus = -2
            ' Dropping the client makes the next call build a fresh one and re-apply the default
            ' headers.
            flObject(mtOper).bHttpClient = Nothing
            Result = ""
        End Try

        ' bStatus of -2 from the Catch skips storing the result; sendMachineTranslate sets it
        ' back before the channel's next request.
        If asynchronousMode And flObject(mtOper).bStatus > -1 Then
            Try
                flObject(mtOper).bDataReturn = Result
            Catch SaveException As Exception
                flObject(mtOper).bStatus = -2
                flObject(mtOper).bHttpClient = Nothing
                flObject(mtOper).bDataReturn = ""
                Result = ""
                flObject(mtOper).bDataReturn = Nothing
            End Try
        End If
        ' In synchronous mode this return value is the only output; bDataReturn is left untouched.
        Return Result

    End Function





End Module
