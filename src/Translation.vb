Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Translation mode: Word parts to the program's XLIFF (.ptxlf) and back, the inline tags of a segment
''' as placeholders, HTML and XLIFF, the TM and glossary files of the minimal setup, the analysis counts.
''' </summary>
Public Module Translation

    ' Browser formatting that is never a tag of the document: dropped when a segment comes back.
    Private Const htmlTagNames As String = "span|font|input|div|p|br|b|i|u|em|strong|a"

    ''' <summary>
    ''' The page head of every browser view. Its scripts are those myInvokeScript calls; the element
    ''' "Arg" carries their parameter and "seg" is the segment.
    ''' </summary>
    Public Const catEditorHead As String = "<html><head><meta http-equiv=""X-UA-Compatible"" content=""IE=edge""><meta charset=""utf-8"">" &
        "<style>input.tg{font-size:80%;color:#b00000;background:#eeeeee;border:1px solid #bbbbbb;padding:0 1px;margin:0 1px;cursor:default}#seg{outline:none;min-height:1.2em}</style>" &
        "<script>var acOn=false,undoHtml='';" &
        "function seg(){return document.getElementById('seg');}" &
        "function caretRange(){var x=window.getSelection();return x.rangeCount?x.getRangeAt(0):null;}" &
        "function putCaret(r){var x=window.getSelection();x.removeAllRanges();x.addRange(r);}" &
        "function primeUndo(){undoHtml=seg().innerHTML;return '';}" &
        "function sFocus(){var s=seg(),r=document.createRange();s.focus();r.selectNodeContents(s);r.collapse(false);putCaret(r);return '';}" &
        "function ACon(){acOn=true;return '';}" &
        "function ACoff(){acOn=false;return '';}" &
        "function setCaretElement(){var r=caretRange(),m=document.getElementById('caret');if(m)m.parentNode.removeChild(m);if(!r)return '';m=document.createElement('span');m.id='caret';r=r.cloneRange();r.collapse(true);r.insertNode(m);return '';}" &
        "function getCaretXY(){var m=document.getElementById('caret');if(!m)return '';var b=m.getBoundingClientRect(),p=m.parentNode;p.removeChild(m);p.normalize();return Math.round(b.left)+' '+Math.round(b.bottom);}" &
        "function textLeftOfCaret(){var r=caretRange();if(!r)return '';var t=document.createRange();t.selectNodeContents(seg());t.setEnd(r.startContainer,r.startOffset);return t.toString();}" &
        "function deleteOneCharBack(){document.execCommand('delete',false,null);return '';}" &
        "function pasteHtmlAtCaret(){var r=caretRange(),d=document.createElement('div'),f=document.createDocumentFragment(),n,l=null;if(!r)return '';d.innerHTML=document.getElementById('Arg').innerHTML;r.deleteContents();while((n=d.firstChild))l=f.appendChild(n);r.insertNode(f);if(l){r=document.createRange();r.setStartAfter(l);r.collapse(true);putCaret(r);}return '';}" &
        "document.onkeydown=function(e){e=e||window.event;var k=e.keyCode;if(acOn&&(k==38||k==40||k==13))return false;" &
        "if(e.ctrlKey&&k==90&&undoHtml&&!document.queryCommandEnabled('undo')){seg().innerHTML=undoHtml;return false;}};" &
        "</script></head>"

    ' Sources met during an analysis, for the repetition count.
    Private analysedSources As New HashSet(Of String)

#Region "Word parts and XLIFF"

    ''' <summary>
    ''' Turns one Word part into .ptxlf text: its paragraphs become trans-units, all other XML stays in
    ''' WFX comments. The document part also gets the file's head: the declaration, the original path
    ''' that updateZipped needs, and the languages guessFileType reads.
    ''' </summary>
    Public Sub XML_to_XLIFF(ByRef xmlText As String, ByVal zipChunk As Integer, ByVal zipPathName As String)
        strBuild0 = New StringBuilder("")
        If zipChunk = 0 Then
            strBuild0.Append("<?xml version=""1.0"" encoding=""UTF-8""?>" & vbCrLf & "<!--WFN" & zipPathName & "NFW-->" & vbCrLf)
            strBuild0.Append("<?ptxlf source-language=""" & userSourceLang & """ target-language=""" & userTargetLang & """?>" & vbCrLf)
        End If
        progressBarCaption = "Converting " & xmlChunks(zipChunk, 1) & " - "
        loopToCollectAllSegments(xmlText, 0)
        xmlText = strBuild0.ToString
    End Sub

    ''' <summary>
    ''' Appends to strBuild0 every paragraph of theXML as segmentOpenXML cuts it, and the XML between
    ''' paragraphs in WFX comments. An empty paragraph, or one that holds others (a text box), stays
    ''' markup and its inner paragraphs are segmented on their own. segMode 0 (a whole part) shows the
    ''' progress and can be cancelled; 1 (one paragraph being re-segmented) runs silently.
    ''' </summary>
    Public Sub loopToCollectAllSegments(ByVal theXML As String, ByVal segMode As Integer)
        Dim pos As Integer = 1, from As Integer = 1
        Dim parStart, parEnd, tagEnd, inner As Integer
        Dim segmentedPar As String = ""
        If theXML Is Nothing Then Exit Sub
        Do
            parStart = instrTag(from, theXML, "<w:p", 0)
            If parStart = 0 Then Exit Do
            tagEnd = InStr(parStart, theXML, ">")
            parEnd = InStr(parStart, theXML, "</w:p>")
            If tagEnd = 0 Or parEnd = 0 Then Exit Do
            inner = instrTag(tagEnd, theXML, "<w:p", 0)
            If Mid(theXML, tagEnd - 1, 1) = "/" Or (inner > 0 And inner < parEnd) Then
                from = tagEnd + 1
            Else
                If parStart > pos Then strBuild0.Append("<!--WFX" & Mid(theXML, pos, parStart - pos) & "XFW-->" & vbCrLf)
                segmentOpenXML(Mid(theXML, parStart, parEnd + 6 - parStart), segmentedPar)
                strBuild0.Append(segmentedPar)
                pos = parEnd + 6
                from = pos
                If segMode = 0 Then
                    refreshProgressBar(CInt(pos / theXML.Length * 100), progressBarCaption)
                    If processFailedOrCancelled Then Exit Do
                End If
            End If
        Loop
        If pos <= theXML.Length Then strBuild0.Append("<!--WFX" & Mid(theXML, pos) & "XFW-->" & vbCrLf)
    End Sub

    ''' <summary>
    ''' The reverse of XML_to_XLIFF: each trans-unit gives way to its target (its source while the
    ''' target is empty, or for an untranslatable unit) with the inline codes back to Word markup, and
    ''' the WFX comments open up. A code of the source that the target lost goes back before the text
    ''' when the source begins with it, else after it, so the XML stays whole.
    ''' </summary>
    Public Sub XLIFF_to_XML(ByRef theText As String)
        Dim sb As New StringBuilder
        Dim pos As Integer = 1, tuStart, tuEnd As Integer
        Dim tu, src, trg, lead, tail As String
        If theText Is Nothing Then theText = "" : Exit Sub
        theText = theText.Replace(vbCr, "").Replace(vbLf, "")
        Do
            tuStart = InStr(pos, theText, "<trans-unit")
            If tuStart = 0 Then Exit Do
            tuEnd = InStr(tuStart, theText, "</trans-unit>")
            If tuEnd = 0 Then Exit Do
            sb.Append(Mid(theText, pos, tuStart - pos))
            tu = Mid(theText, tuStart, tuEnd - tuStart)
            src = Regex.Match(tu, "<source(?:\s[^>]*)?>(.*?)</source>").Groups(1).Value
            trg = Regex.Match(tu, "<target(?:\s[^>]*)?>(.*?)</target>").Groups(1).Value
            If InStr(tu, """untranslatable""") > 0 Or trg.Trim.Length = 0 Then trg = src
            lead = "" : tail = ""
            For Each m As Match In Regex.Matches(src, "<ph id=""\d+"">.*?</ph>")
                If InStr(trg, m.Value) = 0 Then
                    If Regex.IsMatch(Left(src, m.Index), "^(<ph id=""\d+"">.*?</ph>)*$") Then lead &= m.Value Else tail &= m.Value
                End If
            Next
            trg = Regex.Replace(lead & trg & tail, "<ph id=""\d+"">(.*?)</ph>", Function(m As Match) m.Groups(1).Value.Replace("&lt;", "<").Replace("&gt;", ">").Replace("&amp;", "&"))
            sb.Append(trg)
            ' The markup kept after the sentence (its tail) is inside the unit.
            For Each m As Match In Regex.Matches(Regex.Replace(tu, "<(source|target)(\s[^>]*)?>.*?</\1>", ""), "<!--WFX.*?XFW-->")
                sb.Append(m.Value)
            Next
            pos = tuEnd + 13
        Loop
        sb.Append(Mid(theText, pos))
        theText = Regex.Replace(sb.ToString, "<!--WFN.*?NFW-->|<!--WFX|XFW-->|<userSegmentBreak>", "")
        theText = Regex.Replace(theText, "&(?!(amp|lt|gt|quot|apos|#\d+|#x[0-9a-fA-F]+);)", "&amp;")
    End Sub

    ''' <summary>
    ''' The source of one sentence: its text as it stands in the runs (still XML-escaped) and each run
    ''' of markup between two pieces of text as one &lt;ph&gt; code holding that markup escaped. Text
    ''' counts only inside &lt;w:t&gt;, so field codes and deleted text stay in the codes. Markup before
    ''' the first text and after the last joins catSourceHeadTag and catSourceTailTag, which the caller
    ''' keeps outside the unit.
    ''' </summary>
    Public Function tagOpenXMLSegment_To_XLIFF(ByVal theSegment As String) As String
        Dim sb As New StringBuilder, markup As New StringBuilder
        Dim pos As Integer = 1, lt, gt, phId As Integer
        Dim theTag As String
        Dim openT As Integer = instrTag(1, theSegment, "<w:t", 0)
        Dim closeT As Integer = InStr(theSegment, "</w:t>")
        ' A sentence that starts inside a run's text starts in text.
        Dim inText As Boolean = (openT = 0 And closeT = 0) Or (closeT > 0 And (openT = 0 Or closeT < openT))
        Do While pos <= theSegment.Length
            lt = InStr(pos, theSegment, "<")
            If lt = 0 Then lt = theSegment.Length + 1
            If lt > pos Then
                If inText Then
                    If markup.Length > 0 And sb.Length = 0 Then
                        catSourceHeadTag &= markup.ToString
                    ElseIf markup.Length > 0 Then
                        phId += 1
                        sb.Append("<ph id=""" & phId & """>" & escapeMarkup(markup.ToString) & "</ph>")
                    End If
                    markup.Length = 0
                    sb.Append(Mid(theSegment, pos, lt - pos))
                Else
                    markup.Append(Mid(theSegment, pos, lt - pos))
                End If
            End If
            If lt > theSegment.Length Then Exit Do
            gt = InStr(lt, theSegment, ">")
            If gt = 0 Then gt = theSegment.Length
            theTag = Mid(theSegment, lt, gt - lt + 1)
            If theTag = "</w:t>" Then
                inText = False
            ElseIf (theTag = "<w:t>" Or theTag.StartsWith("<w:t ")) And Not theTag.EndsWith("/>") Then
                inText = True
            End If
            markup.Append(theTag)
            pos = gt + 1
        Loop
        catSourceTailTag = markup.ToString & catSourceTailTag
        Return sb.ToString
    End Function

    Private Function escapeMarkup(ByVal theMarkup As String) As String
        Return theMarkup.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
    End Function

    ''' <summary>
    ''' True when the text outside the tags holds a letter. Field codes and deleted text are not text
    ''' to translate, and entities are no letters.
    ''' </summary>
    Public Function isTranslatable(ByVal theText As String) As Boolean
        Dim inTag, inEntity As Boolean
        If theText Is Nothing Then Return False
        theText = Regex.Replace(theText, "<w:(instrText|delText)(\s[^>]*)?>.*?</w:\1>", "")
        For Each c As Char In theText
            Select Case c
                Case "<"c : inTag = True
                Case ">"c : inTag = False
                Case "&"c : If Not inTag Then inEntity = True
                Case ";"c : inEntity = False
                Case Else
                    If Not inTag And Not inEntity And Char.IsLetter(c) Then Return True
            End Select
        Next
        Return False
    End Function

    ''' <summary>
    ''' Takes out of a paragraph the markup that only splits runs (revision ids, proofing marks, the
    ''' rendering hints) and then joins neighbouring runs whose properties are the same, so a
    ''' sentence carries as few tags as possible. translatableSegment is left as the caller set it.
    ''' </summary>
    Public Sub removeRedundantAttributes(ByRef thePar As String, ByRef translatableSegment As Boolean)
        Dim sb As New StringBuilder, runText As New StringBuilder
        Dim lastEnd As Integer = -1, runs As Integer
        Dim runProps As String = "", firstRun As String = ""
        thePar = Regex.Replace(thePar, "\s(w:rsid\w*|w14:paraId|w14:textId)=""[^""]*""", "")
        thePar = Regex.Replace(thePar, "<w:proofErr[^>]*/>|<w:lastRenderedPageBreak/>|<w:noProof/>|<w:rPr></w:rPr>|<w:rPr/>", "")
        For Each m As Match In Regex.Matches(thePar, "<w:r>((?:<w:rPr>(?:(?!</w:rPr>).)*</w:rPr>)?)<w:t(?: xml:space=""preserve"")?>([^<]*)</w:t></w:r>")
            If m.Index = lastEnd And m.Groups(1).Value = runProps Then
                runText.Append(m.Groups(2).Value)
                runs += 1
            Else
                If lastEnd > -1 Then sb.Append(If(runs > 1, "<w:r>" & runProps & "<w:t xml:space=""preserve"">" & runText.ToString & "</w:t></w:r>", firstRun))
                sb.Append(Mid(thePar, If(lastEnd < 0, 1, lastEnd + 1), m.Index - If(lastEnd < 0, 0, lastEnd)))
                runProps = m.Groups(1).Value : firstRun = m.Value
                runText.Length = 0 : runText.Append(m.Groups(2).Value)
                runs = 1
            End If
            lastEnd = m.Index + m.Length
        Next
        If lastEnd < 0 Then Exit Sub
        sb.Append(If(runs > 1, "<w:r>" & runProps & "<w:t xml:space=""preserve"">" & runText.ToString & "</w:t></w:r>", firstRun))
        sb.Append(Mid(thePar, lastEnd + 1))
        thePar = sb.ToString
    End Sub

#End Region

#Region "Segment display and tags"

    ''' <summary>
    ''' The segment as the grid, QA and the editors show it. Each inline tag (a &lt;ph&gt;, &lt;bpt&gt;,
    ''' &lt;ept&gt; or &lt;it&gt; with its content, any other tag alone) becomes lessThan n moreThan,
    ''' a tag button of the browser becomes its placeholder again, browser formatting goes, comments
    ''' stay. tagsMode -1 drops the tags, 0 numbers them, 1 also keeps each tag in tagList(n - 1, 0)
    ''' and, for a source, its placeholder in tagList(n, 1) for the live tag check. With a tagBase, a
    ''' target tag equal to a source tag takes its number and the others the next free numbers.
    ''' forMTdoc numbers from 0 and keeps tagList as it is. Text stays XML-escaped.
    ''' </summary>
    Public Function tagXLIFFSegment_To_Display(ByVal theSeg As String, ByVal tagBase As Integer, ByVal tagsMode As Integer, ByVal forMTdoc As Boolean) As String
        Dim sb As New StringBuilder
        Dim pos As Integer = 1, lt, gt, num, i As Integer
        Dim newTags As Integer = 0, firstFree As Integer = 0, lastSlot As Integer = tagList.GetUpperBound(0)
        Dim theTag, tagName As String
        Dim used As String = ","
        If theSeg Is Nothing Then Return ""
        If InStr(theSeg, "<") = 0 Then Return theSeg
        If tagBase > 0 Then
            Do While firstFree <= lastSlot AndAlso Len(tagList(firstFree, 0)) > 0
                firstFree += 1
            Loop
        End If
        Do
            lt = InStr(pos, theSeg, "<")
            If lt = 0 Then sb.Append(Mid(theSeg, pos)) : Exit Do
            sb.Append(Mid(theSeg, pos, lt - pos))
            If Mid(theSeg, lt, 4) = "<!--" Then
                gt = InStr(lt + 4, theSeg, "-->")
                If gt = 0 Then gt = theSeg.Length - 2
                sb.Append(Mid(theSeg, lt, gt + 3 - lt))
                pos = gt + 3
                Continue Do
            End If
            gt = InStr(lt, theSeg, ">")
            If gt = 0 Then sb.Append(Mid(theSeg, lt)) : Exit Do
            theTag = Mid(theSeg, lt, gt - lt + 1)
            tagName = Regex.Match(theTag, "^</?([\w:.-]+)").Groups(1).Value.ToLower
            pos = gt + 1
            If tagName = "input" Then
                num = CInt(Val(Regex.Match(theTag, lessThan & "(\d+)" & moreThan).Groups(1).Value))
                If num > 0 And tagsMode > -1 Then sb.Append(lessThan & num & moreThan)
                Continue Do
            End If
            If Regex.IsMatch(tagName, "^(" & htmlTagNames & ")$") Then Continue Do
            If Regex.IsMatch(tagName, "^(ph|bpt|ept|it)$") And Not theTag.StartsWith("</") And Not theTag.EndsWith("/>") Then
                gt = InStr(pos, theSeg, "</" & tagName & ">", CompareMethod.Text)
                If gt > 0 Then
                    pos = gt + tagName.Length + 3
                    theTag = Mid(theSeg, lt, pos - lt)
                End If
            End If
            If tagsMode = -1 Then Continue Do
            num = 0
            If tagBase > 0 Then
                For i = 0 To firstFree - 1
                    If tagList(i, 0) = theTag And InStr(used, "," & i & ",") = 0 Then
                        num = i + 1
                        used &= i & ","
                        Exit For
                    End If
                Next
            End If
            If num = 0 Then
                newTags += 1
                If tagBase > 0 Then num = firstFree + newTags Else num = newTags
                If forMTdoc Then num -= 1
                If tagsMode = 1 And Not forMTdoc Then
                    If num - 1 <= lastSlot Then tagList(num - 1, 0) = theTag
                    If tagBase = 0 And num <= lastSlot Then tagList(num, 1) = lessThan & num & moreThan
                End If
            End If
            sb.Append(lessThan & num & moreThan)
        Loop
        ' The source's list ends with an empty slot, where the tag lists of the editor stop.
        If tagsMode = 1 And tagBase = 0 And Not forMTdoc And newTags <= lastSlot Then
            tagList(newTags, 0) = ""
            If newTags + 1 <= lastSlot Then tagList(newTags + 1, 1) = ""
        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' The whole page of a segment pane: htmlHeader, the body style, the "seg" div (read-only for a
    ''' source) with each placeholder as a tag button whose id is the tag number plus tagBase, and the
    ''' "Arg" element of the page scripts.
    ''' </summary>
    Public Function tagXLIFFSegment_To_HTML(ByVal theSeg As String, ByVal tagBase As Integer, ByVal foreColorHtml As String, ByVal backColorHtml As String, ByVal isSource As Boolean) As String
        Dim body As String = bodyHTML
        If Len(body) < 6 Then body = "<body>"
        If theSeg Is Nothing Then theSeg = ""
        theSeg = Regex.Replace(theSeg, lessThan & "(\d+)" & moreThan, Function(m As Match) "<input type=""button"" tabindex=""-1"" class=""tg"" id=""tg" & (tagBase + CInt(m.Groups(1).Value)) & """ value=""" & m.Value & """>")
        Return htmlHeader & body & "<div id=""seg"" contenteditable=""" & If(isSource, "false", "true") & """ style=""color:" & foreColorHtml & ";background-color:" & backColorHtml & ";"">" &
            theSeg & "</div><div id=""Arg"" style=""display:none""></div></body></html>"
    End Function

    ''' <summary>
    ''' A segment as edited back to XLIFF: tag buttons and placeholders take back the tags tagList keeps
    ''' for them (an unknown one goes), browser formatting goes and &amp;nbsp; becomes a no-break space.
    ''' Other markup and the escaped text stay as they are.
    ''' </summary>
    Public Function untagXLIFFSegment_To_VisibleText(ByVal theSeg As String) As String
        If theSeg Is Nothing Then Return ""
        theSeg = Regex.Replace(theSeg, "<input[^>]*?(" & lessThan & "\d+" & moreThan & ")[^>]*>", "$1", RegexOptions.IgnoreCase)
        theSeg = Regex.Replace(theSeg, "</?(" & htmlTagNames & ")(?=[\s/>])[^>]*>", "", RegexOptions.IgnoreCase)
        theSeg = Regex.Replace(theSeg, lessThan & "(\d+)" & moreThan, Function(m As Match)
                                                                            Dim n As Integer = CInt(m.Groups(1).Value)
                                                                            If n < 1 Or n - 1 > tagList.GetUpperBound(0) Then Return ""
                                                                            Return tagList(n - 1, 0) & ""
                                                                        End Function)
        Return theSeg.Replace("&nbsp;", ChrW(160))
    End Function

    ''' <summary>
    ''' A source word to copy as it is: one holding a tag placeholder or a digit, or a proper name
    ''' (capital first letter). Markup pieces are no words.
    ''' </summary>
    Public Function isPlaceable(ByVal theWord As String) As Boolean
        If theWord Is Nothing OrElse theWord.Length = 0 Then Return False
        If InStr(theWord, "<") > 0 Or InStr(theWord, "=") > 0 Then Return False
        If InStr(theWord, lessThan) > 0 Then Return True
        If theWord.Any(Function(c) Char.IsDigit(c)) Then Return True
        Return Char.IsUpper(theWord(0))
    End Function

    ''' <summary>
    ''' The glossary hit glossaryIdx of the open segment (foundEntries: term, Chr(7), source, tab,
    ''' target) is offered while its target starts with the typed root: glossaryTerm becomes that
    ''' target. An empty slot or another target ends the list.
    ''' </summary>
    Public Function isGlossaryPlaceable(ByRef glossaryTerm As String, ByVal glossaryIdx As Integer) As Boolean
        Dim e As Integer
        Dim sides() As String
        If glossaryIdx < 0 Or glossaryIdx > foundEntries.GetUpperBound(0) Then Return False
        e = InStr(foundEntries(glossaryIdx) & "", Chr(7))
        If e = 0 Or Len(glossaryTerm) < 1 Then Return False
        sides = Split(Mid(foundEntries(glossaryIdx), e + 1) & vbTab & vbTab, vbTab)
        If sides(1).Trim.StartsWith(glossaryTerm, StringComparison.CurrentCultureIgnoreCase) Then
            glossaryTerm = sides(1).Trim
            Return True
        End If
        Return False
    End Function

    ''' <summary>Each punctuation mark, symbol, quote or dash becomes a space; runs of spaces shrink to one.</summary>
    Public Sub removeNonLiterals(ByRef theText As String)
        If theText Is Nothing Then theText = "" : Exit Sub
        For Each c As Char In Aligner.ListOfNonLiterals
            If theText.IndexOf(c) > -1 Then theText = theText.Replace(c, " "c)
        Next
        StripMultipleSpaces(theText)
    End Sub

    ''' <summary>
    ''' The numbers of the TM target just taken (regularTags(i, 2)) are replaced, in their order, by the
    ''' numbers of the document's source (regularTags(i, 0)) where these differ. Numbers are runs of
    ''' listOfNumbers characters, as the placeholders &amp;pA;, &amp;pB;… were made.
    ''' </summary>
    Public Sub substituteNumbers(ByVal placeholderPrefix As String)
        Dim digits As String = listOfNumbers
        Dim idx As Integer = 0
        If Len(digits) = 0 Then digits = "0123456789"
        If Len(regularTags(0, 0)) = 0 Or Len(regularTags(0, 2)) = 0 Or InStr(regularTags(0, 3), placeholderPrefix) <> 1 Then Exit Sub
        catProposedTarget = Regex.Replace(catProposedTarget, "[" & Regex.Escape(digits) & "]+", Function(m As Match)
                                                                                                  Dim swap As String = m.Value
                                                                                                  If idx <= regularTags.GetUpperBound(0) Then
                                                                                                      If m.Value = regularTags(idx, 2) And Len(regularTags(idx, 0)) > 0 Then swap = regularTags(idx, 0)
                                                                                                  End If
                                                                                                  idx += 1
                                                                                                  Return swap
                                                                                              End Function)
    End Sub

#End Region

#Region "TM, glossary and analysis"

    ''' <summary>The TM of the minimal setup: a TXT TM in applicationDir named after the language pair, or "".</summary>
    Public Function getMinimalTM() As String
        Dim pair As String = minimalPair()
        If pair.Length = 0 Then Return ""
        Return applicationDir & "MinimalTM_" & pair & ".txt"
    End Function

    ''' <summary>The glossary of whichGlo, or in the minimal setup its own glossary file; "" for none.</summary>
    Public Function getGlossaryFileName() As String
        Dim pair As String
        If catMinimalSetup Then
            pair = minimalPair()
            If pair.Length = 0 Then Return ""
            Return applicationDir & "MinimalGlossary_" & pair & ".txt"
        End If
        If whichGlo < 0 Or whichGlo > 1 Then Return ""
        Return catGlossaryFile(whichGlo) & ""
    End Function

    Private Function minimalPair() As String
        Dim sl As String = Left(flObject(fnNb).bSourceLang & "", 2), tl As String = Left(flObject(fnNb).bTargetLang & "", 2)
        If sl.Length < 2 Or tl.Length < 2 Then sl = Left(userSourceLang, 2) : tl = Left(userTargetLang, 2)
        If sl.Length < 2 Or tl.Length < 2 Then Return ""
        Return (sl & "-" & tl).ToLower
    End Function

    ''' <summary>
    ''' Adds a translated segment to the TM in use: its line at the end of the TM file and its
    ''' signature in the index entries still to write (thisTMindex(1)). Both sides are display text.
    ''' </summary>
    Public Sub addSegmentToTM(ByVal sourceDisplay As String, ByVal targetDisplay As String)
        Dim savedFn As Integer = fnNb
        Dim tuPos As Long
        If Not (Not catMinimalSetup And userUsesTM Or catMinimalSetup And catMinimalUsesTM) Then Exit Sub
        If Len(fileName(mtFnnb, 0)) < 2 Or Len(sourceDisplay) < 1 Or Len(targetDisplay) < 1 Then Exit Sub
        Dim savedEOL As String = theEOL
        fnNb = mtFnnb
        ' The TM's lines end with CR LF whatever the document's lines end with: ScanTmIndex takes no other.
        theEOL = vbCrLf
        Try
            If flObject(fnNb).bStatus < 1 Then openBinaryFile(True)
            If flObject(fnNb).bStatus > 0 Then
                fnPtr(fnNb, 6) = 0
                tuPos = appendToOpenFile(Solnorix.createNewEntryWFC(fileUserNameIni, convertXLIFFtagsToWFC(sourceDisplay), convertXLIFFtagsToWFC(targetDisplay)))
                SegmentSignatureTM(stripDownSegmentNoTagsNoNumbers(convertXLIFFtagsToWFC(sourceDisplay), False, 0).ToLower, tuPos)
                If thisTMindex(1) Is Nothing Then thisTMindex(1) = SOH & SOH
                thisTMindex(1) &= ChrW(2) & strBuild3.ToString
            End If
        Catch ex As Exception
            If isDebugger Then alertException("addSegmentToTM", ex.ToString)
        End Try
        theEOL = savedEOL
        fnNb = savedFn
    End Sub

    ''' <summary>
    ''' Writes an entry at the end of the file open in slot fnNb, on a line of its own, and returns the
    ''' offset where it starts, counted as the TM index counts (characters, or bytes for 8-bit files).
    ''' </summary>
    Public Function appendToOpenFile(ByVal theEntry As String) As Long
        Dim endPos As Long = flObject(fnNb).bStream.Length - flObject(fnNb).bBomSize
        Dim lastChar As String = ""
        If flObject(fnNb).bUnicode Mod 2 = 0 Then endPos \= 2
        If endPos > 0 Then readBinaryTextRaw(endPos - 1, 1, lastChar)
        If lastChar <> vbLf Then theEntry = theEOL & theEntry
        writeBinaryText(endPos, theEntry, False)
        Return endPos + If(lastChar <> vbLf, theEOL.Length, 0)
    End Function

    ''' <summary>
    ''' One unit of the analysis (job 2): its best TM score puts its segment, word and character counts
    ''' in a band of analysisCounters: 0 repetitions, 1 100%, 2 95-99%, 3 85-94%, 4 75-84%, 5 50-74%,
    ''' 6 no match; columns 0 segments, 1 words, 2 characters. Cell (10, 10) counts the units, and being
    ''' non-zero it marks the run as not interactive.
    ''' </summary>
    Public Sub addToAnalysis(ByVal theSource As String)
        Dim band, words As Integer
        Dim savedFn As Integer = fnNb
        If InStr(thisEntry, """untranslatable""") > 0 Or theSource Is Nothing Then Exit Sub
        If analysisCounters(10, 10) = 0 Then analysedSources.Clear()
        analysisCounters(10, 10) += 1
        sourceAsSeenInBrowser = tagXLIFFSegment_To_Display(theSource.Trim(unPrint), 0, 0, False)
        docSourceRaw = removePlusToolsTags(sourceAsSeenInBrowser, False)
        docSourceWFCTags = convertXLIFFtagsToWFC(sourceAsSeenInBrowser)
        docSourceRawWithTags = stripDownSegmentNoTagsNoNumbers(docSourceWFCTags, True, 0)
        docSourceRawNoTags = docSourceRawWithTags
        If InStr(docSourceRawNoTags, "&t") + InStr(docSourceRawNoTags, "&f") > 0 Then docSourceRawNoTags = removeWFCTags(docSourceRawNoTags)
        If docSourceRaw.Trim.Length = 0 Then Exit Sub
        words = Split(docSourceRaw.Trim, " ").Count(Function(w) w.Length > 0)
        catScore = 0 : catTopRatedTU = 0 : catFoundTUs = 0 : catListOfTMmatches = ""
        If Not analysedSources.Add(docSourceRaw.Trim.ToLower) Then
            band = 0
        Else
            If (Not catMinimalSetup And userUsesTM Or catMinimalSetup And catMinimalUsesTM) And Len(fileName(mtFnnb, 0)) > 1 Then
                fnNb = mtFnnb
                getTMmatches(False)
                fnNb = savedFn
            End If
            Select Case catTopRatedTU
                Case Is >= 100 : band = 1
                Case Is >= 95 : band = 2
                Case Is >= 85 : band = 3
                Case Is >= 75 : band = 4
                Case Is >= 50 : band = 5
                Case Else : band = 6
            End Select
        End If
        analysisCounters(band, 0) += 1
        analysisCounters(band, 1) += words
        analysisCounters(band, 2) += docSourceRaw.Trim.Length
    End Sub

#End Region

End Module
