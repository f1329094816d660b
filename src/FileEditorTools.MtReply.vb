' Turns a machine-translation provider's connection definition into request settings, and turns
' the provider's raw reply back into plain segment text. getMTparameters parses the bracketed
' definition of the current channel into mtProperties fields and calls makeLanguageCode to fill
' the {sl} and {tl} placeholders; it keeps those settings until url or name is cleared.
' getMachineTranslate consumes the reply left in flObject(mtChannel).bDataReturn and normalises
' its entities and escapes. It then uses instrJsonKey and getJsonKey to pull out the value stored
' under the channel's json key. nonHtmlTags switches image tags to and from a brace form.
Imports System.Data.SqlClient
Imports System.BitConverter, System.Math
Imports System.Text
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Text.Encoding
Imports System.Security.Cryptography.CryptoStream
Imports System.Xml.Serialization
Imports System.Xml
Imports System.Security.Cryptography

Partial Public Module FileEditorTools
''' <summary>
''' Replaces the placeholder in mtConnection, which is passed by reference, with the code the
''' provider expects, built from the first two letters of theLanguage. A language shorter than two
''' characters leaves the connection untouched. For openai.com channels theLanguage only passes the
''' length check: both {sl} and {tl} are filled from the file's bSrcLng and bTrgLng through
''' getLanguageList, whatever theCode says.
''' </summary>
Public Sub makeLanguageCode(ByRef mtConnection As String, ByVal theCode As String, ByVal theLanguage As String) 'theCode is either {sl} or {tl}
    Dim ii As Integer, j As Integer
    Dim theCodeFound As String = ""
    Dim thePossibleLanguages As String = ""
    If theLanguage Is Nothing Then theLanguage = ""
    If theLanguage.Length < 2 Then Exit Sub
    If InStr(1, mtProperties(mtChannel).mtDef, "openai.com", CompareMethod.Text) > 0 Then
        thePossibleLanguages = getLanguageList()
        ' The source is looked up by a comma plus up to its first five characters, the target
        ' below by its first two. From the match the code moves to the next space, or four
        ' characters on if that space is more than seven away, or stays on the match if there is
        ' none. It then keeps the text that follows up to the next comma, dropping the comma and
        ' the character before it.
        ii = InStr(1, thePossibleLanguages, "," & Mid(flObject(fnNb).bSrcLng, 1, 5), CompareMethod.Text)
        If ii > 0 Then
            j = InStr(ii, thePossibleLanguages, " ", CompareMethod.Binary)
            If j > ii + 7 Then j = ii + 4
            If j = 0 Then j = ii
            theCodeFound = Mid(thePossibleLanguages, j + 1, 32)
            ii = InStr(theCodeFound, ",", CompareMethod.Binary)
            If ii > 0 Then
                theCodeFound = Mid(theCodeFound, 1, ii - 2)
                mtConnection = Replace(mtConnection, "{sl}", theCodeFound, 1, -1, CompareMethod.Binary)
            End If
        End If
        ii = InStr(1, thePossibleLanguages, "," & Mid(flObject(fnNb).bTrgLng, 1, 2), CompareMethod.Text)
        If ii > 0 Then
            j = InStr(ii, thePossibleLanguages, " ", CompareMethod.Binary)
            If j > ii + 7 Then j = ii + 4
            If j = 0 Then j = ii
            theCodeFound = Mid(thePossibleLanguages, j + 1, 32)
            ii = InStr(theCodeFound, ",", CompareMethod.Binary)
            If ii > 0 Then
                theCodeFound = Mid(theCodeFound, 1, ii - 2)
                mtConnection = Replace(mtConnection, "{tl}", theCodeFound, 1, -1, CompareMethod.Binary)
            End If
        End If
        ' Both placeholders are handled here, so the generic mapping below must not run for this
        ' provider.
        Exit Sub
    End If

    theCodeFound = Mid(theLanguage, 1, 2).ToLower
    ' "tw" or "hk" anywhere in the language, in any case, selects the traditional Chinese
    ' variants. For example, "zh-HK" gives zh-TW for Google and zh-CHT for Microsoft, while
    ' "zh-CN" gives zh-CN and zh-CHS.
    Dim theOriginal As Boolean = (InStr(1, theLanguage, "tw", CompareMethod.Text) + InStr(1, theLanguage, "hk", CompareMethod.Text)) > 0 'true if zh-tw 
    If (InStr(1, mtConnection, "google", CompareMethod.Text) + InStr(1, mtConnection, "worldlingo", CompareMethod.Text)) > 0 And (InStr(1, theCodeFound, "zh", CompareMethod.Text) > 0) Then
        theCodeFound = "zh-CN"
        If theOriginal Then theCodeFound = "zh-TW"
    End If
    If InStr(1, mtConnection, "microsoft", CompareMethod.Text) > 0 Then
        ' Besides the code mapping, a Microsoft connection also has its http: scheme switched to
        ' https: here.
        ReplaceIfFound(mtConnection, "http:", "https:", CompareMethod.Text) 'https for microsoft
        If InStr(1, theCodeFound, "zh", CompareMethod.Text) > 0 Then
            theCodeFound = "zh-CHS"
            If theOriginal Then theCodeFound = "zh-CHT"
        End If
    End If
    If InStr(1, mtConnection, "worldlingo", CompareMethod.Text) > 0 Then 'exceptions
        ' Codes missing from this list get the lwa_ prefix, so "pl" becomes "lwa_pl" while "de"
        ' stays "de".
        If InStr(1, "de,en,es,fr,it,pt,ru,ja,zh,zh-tw,ko,el,nl,ar,sv,", theCodeFound & ",", CompareMethod.Text) = 0 Then theCodeFound = "lwa_" & theCodeFound
    End If
    ' DeepL gets the upper-cased two-letter code, so "fr-FR" becomes "FR".
    If InStr(1, mtConnection, "deepl", CompareMethod.Text) > 0 Then theCodeFound = theCodeFound.ToUpper
    ReplaceIfFound(mtConnection, theCode, theCodeFound, CompareMethod.Text)
End Sub

''' <summary>
''' Returns the cleaned translation once per reply. The raw text is taken from
''' flObject(mtChannel).bDataReturn and that field is cleared, so a second call without a new reply
''' returns an empty string. On success MTstatus(mtChannel) is set to 3 and at least a single space
''' is returned.
''' </summary>
Public Function getMachineTranslate() As String
    Dim theReply As String 'receive data
    Dim ii As Integer, j As Integer
    Dim theJsonKey As String = ""
    j = 0
    Dim shortError As Integer

    '#################################################################
    If flObject(mtChannel).bDataReturn IsNot Nothing Then       '#read incoming translation
        theReply = flObject(mtChannel).bDataReturn
        flObject(mtChannel).bDataReturn = Nothing
    Else : Return ""
    End If

    ' In the MT setup dialog the untouched reply is kept in newTargetRaw before any cleanup.
    If filterDialog = "setupMT" Then newTargetRaw = theReply

    '#####################################massage data from the API
    'strip possible spaces here: to accommodate &amp with space and space
    If InStr(theReply, " ;", CompareMethod.Binary) > 0 Then ListReplace(theReply, ",&lt ;:&lt;,&gt ;:&gt;,&amp ;:&amp;,&quot ;:&quot;,:", CompareMethod.Binary)
    ' Applies the same repair to entities whose semicolon is preceded by a non-breaking space,
    ' Chr(160).
    If InStr(theReply, Chr(160) & ";", CompareMethod.Binary) > 0 Then ListReplace(theReply, ",&lt^160;:&lt;,&gt^160;:&gt;,&amp^160;:&amp;,&quot^160;:&quot;,:", CompareMethod.Binary)
    'remove unwanted spaces inserted sometimes by translation
    StripMultipleSpaces(theReply)
    convertJsonHTML(theReply)
    ' mtProperties slot 22 receives a copy of the reply after entity and space cleanup, before
    ' JSON extraction.
    mtProperties(22).mtName = theReply

    '#convert values from the Translate Provider ############ remove some json tag
    ListReplace(theReply, ",html\n:,`:',''':,'':',\r:\n,\t:,^009: ,^010^013:,^010:,^013:,[ :[,{ :{, ]:], }:},:", CompareMethod.Binary)
    If InStr(1, theReply, "\u", CompareMethod.Text) > 0 Then decodeU_encoded(theReply)

    '#json data: change " : " to ":"
    If mtProperties(mtChannel).mtJson.Length > 0 Then
        ' Normalises the spacing around the key-value colon so that later key searches can rely on
        ' "key":"value" without blanks.
        If InStr(theReply, ": """, CompareMethod.Binary) > 0 Then theReply = Replace(theReply, ": """, ":""", 1, -1, CompareMethod.Binary)
        If InStr(theReply, " :""", CompareMethod.Binary) > 0 Then theReply = Replace(theReply, " :""", ":""", 1, -1, CompareMethod.Binary)
        ' Deleting the space between a key's closing quote and its colon during the scan would
        ' shift positions. So the loop overwrites that space in place with Chr(6) using the Mid
        ' statement and skips quotes escaped by a backslash. It stops after 32 keys, and all
        ' markers are removed in one Replace afterwards.
        ii = InStr(theReply, """ :", CompareMethod.Binary)     'ending of key
        j = 0 : shortError = 0
        While ii > 2 And j < 32
            If Mid(theReply, ii - 1, 1) <> "\" Then Mid(theReply, ii + 1, 1) = Chr(6) : shortError += 1 'mark the space after the key
            ii = InStr(ii + 2, theReply, """ :", CompareMethod.Binary) : j += 1
        End While
        If shortError > 0 Then theReply = Replace(theReply, Chr(6), "", 1, -1, CompareMethod.Binary) 'rebuild string and remove all Chr(6)
    End If

    '#####extract mtTranslation from the json data
    ii = 0
    ' Without a json key the reply is treated as plain text, and only its first character is
    ' dropped.
    If mtProperties(mtChannel).mtJson.Length < 1 Then
        theReply = Mid(theReply, 2)
    Else                                                    'json response, must do more
        ' Collapses runs of four, then three, backslashes to one before the key search.
        If InStr(theReply, "\\\\", CompareMethod.Binary) > 0 Then theReply = Replace(theReply, "\\\\", "\", 1, -1, CompareMethod.Binary)
        If InStr(theReply, "\\\", CompareMethod.Binary) > 0 Then theReply = Replace(theReply, "\\\", "\", 1, -1, CompareMethod.Binary)
        If InStr(1, mtProperties(mtChannel).mtDef, "openai.com", CompareMethod.Text) > 0 Then
            ' For openai.com the reply's own key name is picked from the candidates and stored as
            ' the channel's json key, so it stays in effect for later replies on that channel.
            theJsonKey = getJsonKey(theReply, "translated_text,translated_html,translation,html,text")
            If Len(theJsonKey) > 0 Then mtProperties(mtChannel).mtJson = theJsonKey
            ii = 1
        End If
    End If
    ListReplace(theReply, ",<p>:,</p>:<br>:,<br/>:,:", CompareMethod.Text)
    If InStr(1, theReply, "\u00A0", CompareMethod.Text) > 0 Then theReply = Replace(theReply, "\u00A0", " ", 1, -1, CompareMethod.Text)

    ' A comma in the json key describes a nested value. The text before the first comma locates
    ' the outer object, and the reply is cut to start right after it; everything after that comma
    ' becomes the key searched next. For example, key "data,translation" on
    ' {"statusCode":200,"data":{"translation":"xxxx"}} leaves ":{"translation":"xxxx"}} and then
    ' searches for translation.
    ii = InStr(mtProperties(mtChannel).mtJson, ",", CompareMethod.Binary)
    If ii > 0 Then
        j = InStr(theReply, Mid(mtProperties(mtChannel).mtJson, 1, ii - 1), CompareMethod.Binary) 'case json with {"statusCode":200,"data":{"translation":"xxxx"}}
        If j > 0 Then theReply = Mid(theReply, ii + j)
        theJsonKey = Mid(mtProperties(mtChannel).mtJson, ii + 1) 'last segment
    Else : theJsonKey = mtProperties(mtChannel).mtJson
    End If
    ii = instrJsonKey(theReply, theJsonKey)
    '#must truncate at next [double-quote] like this list: "key":"value" "key2":"value2" ...
    If ii > 0 Then
        ' Skips the key and its closing quote, so the text starts at the colon; leading and
        ' trailing colons, quotes and brackets are then trimmed.
        theReply = Mid(theReply, ii + theJsonKey.Length + 2)         'after key"
        trimWhiteSpaces(theReply, ":'[]\{}""")
        ' The value ends at the first double quote that is not preceded by a backslash. For
        ' example, Bonjour \"ami\"", "k2":"v2" is cut to Bonjour \"ami\", and the escaped quotes
        ' then become plain quotes. A quote in first position ends the search without truncating.
        ii = InStr(theReply, """", CompareMethod.Binary)      'find an ending ". test case "key2":"value2" "key3": "value3"..."
        j = 0
        While ii > 0
            If ii > 1 Then
                If Mid(theReply, ii - 1, 1) <> "\" Then j = ii : Exit While           'this is the ending, skip escaped \"
            Else : Exit While
            End If
            ii = InStr(ii + 1, theReply, """", CompareMethod.Binary)
        End While
        If j > 1 Then theReply = Mid(theReply, 1, j - 1)
        theReply = Replace(theReply, "\""", """", 1, -1, CompareMethod.Binary) 'backslash must be restored after json truncate
        trimWhiteSpaces(theReply, ":'[]{}\""")
    End If

    '##############   Translation is now json free  ##############
    'get rid of a leading "html" that was not made by the user
    ii = InStr(1, theReply, "html", CompareMethod.Text)
    ' A word "html" within the first four characters is removed unless it belongs to an <html tag;
    ' for example, "html Hallo" becomes " Hallo".
    j = InStr(1, theReply, "<html", CompareMethod.Text)
    If ii > 0 And j <> ii - 1 Then      'keep <html> and <html..
        If ii > 0 And ii < 5 Then theReply = Mid(theReply, 1, ii - 1) & Mid(theReply, ii + 4)
    End If
    If InStr(1, mtProperties(mtChannel).mtDef, "html", CompareMethod.Text) > 0 Then
        ' For html channels the content of the body element is preferred, then the html element.
        ' The reply is left as it is when neither is found.
        theJsonKey = grabPairedTag(theReply, "<body", 1, 1, True) 'strip stuff that appear before or after <body> or <html</html>
        If Len(theJsonKey) = 0 Then
            theJsonKey = grabPairedTag(theReply, "<html", 1, 1, True)
            If Len(theJsonKey) > 0 Then theReply = theJsonKey
        Else
            theReply = theJsonKey
        End If
        ' Removes every occurrence of each opening <p tag found, for at most 256 passes, stopping
        ' when grabTag returns fewer than three characters.
        For ii = 0 To 255
            theJsonKey = grabTag(theReply, "<p", 1, 1, CompareMethod.Text)
            If theJsonKey.Length < 3 Then Exit For
            theReply = Replace(theReply, theJsonKey, "", 1, -1, CompareMethod.Binary)
        Next
        If InStr(theReply, "&amp;", CompareMethod.Binary) > 0 Then theReply = Replace(theReply, "&amp;", "&", 1, -1, CompareMethod.Binary)
        If InStr(theReply, "&lt;", CompareMethod.Binary) > 0 Then theReply = Replace(theReply, "&lt;", "<", 1, -1, CompareMethod.Binary)
        If InStr(theReply, "&gt;", CompareMethod.Binary) > 0 Then theReply = Replace(theReply, "&gt;", ">", 1, -1, CompareMethod.Binary)
    End If
    ii = InStr(theReply, "\nNote", CompareMethod.Binary)
    ' For anthropic.com, a "\nNote" that starts past the middle of the reply is cut off together
    ' with everything after it. For example, in a 100-character reply a match at 60 exceeds 52, so
    ' only the first 59 characters remain.
    If ii > theReply.Length / 2 + 2 And InStr(1, mtProperties(mtChannel).mtDef, "anthropic.com", CompareMethod.Text) > 0 Then theReply = Mid(theReply, 1, ii - 1)
    ' Any remaining literal backslash-n pairs are deleted rather than turned into line breaks.
    If InStr(theReply, "\n", CompareMethod.Binary) > 0 Then theReply = Replace(theReply, "\n", "", 1, -1, CompareMethod.Binary)
    trimWhiteSpaces(theReply, "")
    theReply = restoreTagsAfterMT(theReply)

    '    convert XML (if any) into plus tags
    convertXml2Text(theReply, True)       'in case of incomplete xml tag stuff
    ' An empty result is replaced by a single space.
    If theReply.Length < 1 Then theReply = " "
    MTstatus(mtChannel) = 3
    Return theReply
End Function

''' <summary>
''' Returns the position of the opening quote of "key", also accepting an escaped closing quote, or
''' 0 if there is none. When only an XML element &lt;key&gt; is present, theMTedSeg is replaced by
''' the element's content up to &lt;/key&gt; and 0 is still returned. The caller then keeps that
''' extracted text instead of slicing JSON.
''' </summary>
Public Function instrJsonKey(ByRef theMTedSeg As String, ByVal theKey As String) As Integer 'find starting of theKey"
    instrJsonKey = InStr(theMTedSeg, """" & theKey & """", CompareMethod.Binary)
    If instrJsonKey = 0 Then instrJsonKey = InStr(theMTedSeg, """" & theKey & "\""", CompareMethod.Binary)
    If instrJsonKey = 0 Then 'try xml <key>value</key>
        instrJsonKey = InStr(theMTedSeg, "<" & theKey & ">", CompareMethod.Binary)
        If instrJsonKey > 0 Then
            theMTedSeg = Mid(theMTedSeg, instrJsonKey + theKey.Length + 2)
            truncateStr(theMTedSeg, "</" & theKey & ">", CompareMethod.Binary, 0)
        End If
        instrJsonKey = 0 'no longer processing json here at this level.
    End If
End Function
''' <summary>
''' Returns the first candidate key that appears as "key": in the text, spelled as the text spells
''' it, or an empty string when none matches. Each candidate is tried as given and then without
''' underscores, ignoring case. For example, candidates translated_text,text against
''' {"translatedText":"Hola"} return translatedText.
''' </summary>
Public Function getJsonKey(ByVal theText As String, ByVal possibleKeys As String) As String
    '#for openai: return the first of the possible keys found in the json data
    zh = Split(possibleKeys, ",", -1, CompareMethod.Binary)
    ' Unescaping quotes and removing the space before colons lets the single "key": pattern match
    ' escaped or spaced JSON.
    If InStr(theText, "\""", CompareMethod.Binary) > 0 Then theText = Replace(theText, "\""", """", 1, -1, CompareMethod.Binary)  'strip
    If InStr(theText, """ :", CompareMethod.Binary) > 0 Then theText = Replace(theText, """ :", """:", 1, -1, CompareMethod.Binary)
    Dim ii As Integer, i As Integer = 0
    For i = 0 To zh.Length - 1        'possibleKeys
        ii = 0
        ii = InStr(1, theText, """" & zh(i) & """:", CompareMethod.Text)
        If ii = 0 Then zh(i) = Replace(zh(i), "_", "", 1, -1, CompareMethod.Binary) : ii = InStr(1, theText, """" & zh(i) & """:", CompareMethod.Text)
        If ii > 0 Then         'skip " and copy until the next "
            ' The copy starts just after the opening quote and is cut at the next quote, leaving
            ' the bare key name.
            possibleKeys = Mid(theText, ii + 1)
            truncateStr(possibleKeys, """", CompareMethod.Binary, 0)
            Return possibleKeys
        End If
    Next
    Return ""
End Function
''' <summary>
''' Fills url, name, json key, post body, header, api key and maximum segment length of the current
''' channel from its definition string. It does nothing when url and name are already set, or when
''' the file's source or target language has fewer than two characters.
''' </summary>
Public Sub getMTparameters()
    '#read the connection definition of the translate provider
    '#brackets contain url, id, json, post, header and key
    Dim ii As Integer, i As Integer
    Dim theMTconnection As String = ""
    Dim theToken As String = ""

    If Len(mtProperties(mtChannel).mtUrl) > 0 And Len(mtProperties(mtChannel).mtName) > 0 Then Exit Sub
    If Len(flObject(fnNb).bSourceLang) < 2 Or Len(flObject(fnNb).bTargetLang) < 2 Then Exit Sub
    If InStr(1, mtProperties(mtChannel).mtDef, "microsoft", CompareMethod.Text) > 0 Then
        ' A Microsoft definition that lacks "textType":"html" is passed to resetMT before it is
        ' read.
        If InStr(mtProperties(mtChannel).mtDef, """textType"":""html""", CompareMethod.Binary) = 0 Then resetMT("microsoft")
    End If
    mtProperties(mtChannel).mtUrl = ""
    mtProperties(mtChannel).mtJson = ""
    mtProperties(mtChannel).mtPost = ""
    mtProperties(mtChannel).mtHeader = ""
    mtProperties(mtChannel).mtMaxLength = 600
    theMTconnection = mtProperties(mtChannel).mtDef

    ' The [key=...] token, trimmed and longer than two characters, replaces every {apiKey}
    ' placeholder in the definition before it is split.
    ii = InStr(theMTconnection, "[key=", CompareMethod.Binary)
    If ii > 0 Then i = InStr(ii, theMTconnection, "]", CompareMethod.Binary)
    If i > ii Then theToken = Trim(Mid(theMTconnection, ii + 5, i - ii - 5))
    If theToken.Length > 2 Then theMTconnection = Replace(theMTconnection, "{apiKey}", theToken, 1, -1, CompareMethod.Binary)
    'remove anything in front of the first bracket, like 'post="' or 'url="'
    ii = InStr(theMTconnection, "[", CompareMethod.Binary)
    If ii > 1 Then theMTconnection = Mid(theMTconnection, ii)
    makeLanguageCode(theMTconnection, "{sl}", flObject(fnNb).bSourceLang)
    makeLanguageCode(theMTconnection, "{tl}", flObject(fnNb).bTargetLang)

    ' Splitting on "]" leaves each piece as "[name=value". &#91; and &#93; are decoded only after
    ' the split, so brackets written that way can appear inside values. The name up to and
    ' including "=" is matched ignoring case.
    zh = Split(theMTconnection, "]", -1, CompareMethod.Binary)
    For ii = 0 To zh.Length - 1
        If zh(ii) Is Nothing Then zh(ii) = ""
        zh(ii) = Replace(zh(ii), "]", "", 1, -1, CompareMethod.Binary) 'strip double brackets
        ReplaceIfFound(zh(ii), "&#91;", "[", CompareMethod.Binary) 'handle ambiguity before or after extracting command
        ReplaceIfFound(zh(ii), "&#93;", "]", CompareMethod.Binary) 'handle ambiguity before or after extracting command
        i = InStr(zh(ii), "=", CompareMethod.Binary)
        If i > 0 Then
            Select Case Mid(zh(ii), 1, i).ToLower
                Case "[id="
                    mtProperties(mtChannel).mtName = Mid(zh(ii), i + 1)
                    ' The id keeps only the text before its first colon.
                    truncateStr(mtProperties(mtChannel).mtName, ":", CompareMethod.Binary, 0)
                Case "[url="
                    mtProperties(mtChannel).mtUrl = Mid(zh(ii), i + 1)
                Case "[json="
                    mtProperties(mtChannel).mtJson = Mid(zh(ii), i + 1)
                Case "[post="
                    mtProperties(mtChannel).mtPost = Mid(zh(ii), i + 1)
                    ' With [protocol=SOAP], a post body that has neither an XML declaration nor a
                    ' SOAP body is replaced by a standard envelope whose body is the {ss}
                    ' placeholder.
                    If InStr(mtProperties(mtChannel).mtDef, "[protocol=SOAP]", CompareMethod.Binary) > 0 And InStr(mtProperties(mtChannel).mtPost, "<?xml", CompareMethod.Binary) = 0 And InStr(1, mtProperties(mtChannel).mtPost, "</soapenv:Body>", CompareMethod.Text) = 0 Then
                        mtProperties(mtChannel).mtPost = "<?xml version=""1.0"" encoding=""utf-8""?><soapenv:Envelope xmlns:soapenv=""http://schemas.xmlsoap.org/soap/envelope/""><soapenv:Header/><soapenv:Body>{ss}</soapenv:Body></soapenv:Envelope>"
                    End If
                Case "[header="
                    mtProperties(mtChannel).mtHeader = Mid(zh(ii), i + 1)
                Case "[key="
                    mtProperties(mtChannel).mtApiKey = Mid(zh(ii), i + 1)
                    ' Keys held by the application for the free provider, OpenAI and Anthropic
                    ' override the key in the definition when they are longer than one character.
                    If InStr(1, mtProperties(mtChannel).mtDef, freeMTname, CompareMethod.Text) > 0 And freeMTname.Length > 1 Then mtProperties(mtChannel).mtApiKey = freeMTkey
                    If InStr(1, mtProperties(mtChannel).mtDef, "openai.com", CompareMethod.Text) > 0 And openAIkey.Length > 1 Then mtProperties(mtChannel).mtApiKey = openAIkey
                    If InStr(1, mtProperties(mtChannel).mtDef, "anthropic.com", CompareMethod.Text) > 0 And claudeKey.Length > 1 Then mtProperties(mtChannel).mtApiKey = claudeKey
            End Select
        End If
    Next

    'set url and post parameters...ss...
    If InStr(1, mtProperties(mtChannel).mtPost & mtProperties(mtChannel).mtHeader, "{ss}", CompareMethod.Text) = 0 Then
        ' Without {ss} in post or header, the limit depends on the source language: 600 by
        ' default, 1200 for the first list and 1800 for the second. The second list is checked
        ' last, so "en" gives 1800. With {ss} the limit is 4800.
        mtProperties(mtChannel).mtMaxLength = 600
        If InStr(1, ",fr,de,pt,es,nl,da,no,ro,tu,se,fi,lt,lv,ee,", "," & flObject(fnNb).bSrcLng, CompareMethod.Text) > 0 Then mtProperties(mtChannel).mtMaxLength = 1200
        If InStr(1, ",en,ga,eu,it,id,cy", "," & flObject(fnNb).bSrcLng, CompareMethod.Text) > 0 Then mtProperties(mtChannel).mtMaxLength = 1800
    Else
        mtProperties(mtChannel).mtMaxLength = 4800
    End If
    If mtProperties(mtChannel).mtMaxLength < 600 Then mtProperties(mtChannel).mtMaxLength = 600
    If InStr(1, mtProperties(mtChannel).mtUrl, "yandex", CompareMethod.Text) > 0 Then
        ' Yandex urls without a format parameter get &format=html inserted before &key=.
        If InStr(mtProperties(mtChannel).mtUrl, "&format", CompareMethod.Binary) = 0 Then mtProperties(mtChannel).mtUrl = Replace(mtProperties(mtChannel).mtUrl, "&key=", "&format=html&key=", 1, -1, CompareMethod.Binary)
    End If
    If InStr(1, mtProperties(mtChannel).mtUrl, "worldlingo", CompareMethod.Text) > 0 Then
        ListReplace(mtProperties(mtChannel).mtUrl, ",lingo.com/api:lingo.com/ACCOUNT_ID/api,&wl_password=:&de=user@mail.example&wl_password=PASSWORD,:", CompareMethod.Binary)
    End If
    ' An empty url becomes a single space, so the check at the top counts the url as set on the
    ' next call.
    If mtProperties(mtChannel).mtUrl.Length < 1 Then mtProperties(mtChannel).mtUrl = " "
    ' In minimal setup the free provider's name is replaced by freeMTid.
    If InStr(1, mtProperties(mtChannel).mtDef, freeMTname, CompareMethod.Text) > 0 And catMinimalSetup And Len(freeMTname) > 0 Then mtProperties(mtChannel).mtName = freeMTid
End Sub

''' <summary>
''' Encoding turns &lt;img src=a.png&gt; into {src=a.png} and decoding turns it back, handling at
''' most 50 tags each way. While encoding, the Mid statement overwrites "&lt;img " with "{" and four
''' Chr(5) placeholders, so lengths and positions stay fixed during the scan. The placeholders are
''' removed at the end. Each tag closes at the next &gt; (or } when decoding) after its start.
''' </summary>
Public Sub nonHtmlTags(ByRef theSegment As String, ByVal doEncode As Boolean)
    '#encode <img tags so they pass as non html, or restore them
    Dim ii As Integer, j As Integer
    Dim loopStop As Integer = 0
    If doEncode = True Then
        ii = InStr(theSegment, "<img src=", CompareMethod.Binary)
        While ii > 0 And loopStop < 50
            Mid(theSegment, ii) = "{" & StrDup(4, Chr(5))
            j = InStr(ii, theSegment, ">", CompareMethod.Binary)
            If j > 0 Then Mid(theSegment, j, 1) = "}"
            ii = InStr(ii + 1, theSegment, "<img src=", CompareMethod.Binary) : loopStop += 1
        End While
        If InStr(theSegment, Chr(5), CompareMethod.Binary) > 0 Then theSegment = theSegment.Replace(Chr(5), "")
    Else    'opposite of previous
        ii = InStr(1, theSegment, "{src=", CompareMethod.Text)
        While ii > 0 And loopStop < 50
            theSegment = Mid(theSegment, 1, ii - 1) & "<img " & Mid(theSegment, ii + 1)
            j = InStr(ii, theSegment, "}", CompareMethod.Binary)
            If j > 0 Then Mid(theSegment, j, 1) = ">"
            ii = InStr(ii + 1, theSegment, "{src=", CompareMethod.Text) : loopStop += 1
        End While
    End If
End Sub

End Module
