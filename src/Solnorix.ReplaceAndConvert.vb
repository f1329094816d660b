' Applies one find-and-replace step to the current entry and helps write converted output with
' header rows, footer text and tab- or CSV-formatted rows. The members share form-level state:
' fnNb picks the active file slot, thisEntry and tuFields hold the current entry and its fields,
' and slot 9 of fnPtr and flObject describes the output. doReplacement uses myRegex for regex
' matches, and FoundText with replaceInLine for literal matches. makeFileHeader sets slot 9's
' format codes, which makeFooterAndAddToStrBuild1 later reads to choose the closing tags.
Option Strict Off
Option Explicit On

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

#Region "Solnorix Pro 1-49"

#Region "Solnorix Pro 2"

    ''' <summary>
    ''' Returns True only when the target text changed or would change. In preview,
    ''' searchReplacementText gets the original text; otherwise the new text is written back and
    ''' replacementsMade grows by one.
    ''' </summary>
    Public Function doReplacement(ByVal preview As Boolean, ByRef searchReplacementText As String, ByRef searchReplacedText As String) As Boolean
        Dim cnt As Integer
        Dim iRes As Integer

        doReplacement = False
        vbBusy = True
        Try

            If preview = False Then
                ' Previews are not counted as processed lines.
                processedLineCnt += 1
            End If

            ' we are processing the target segment
            Select Case doReplaceIdx(fnNb)
                Case 99
                    If replaceRegex(fnNb) = True And Not myRegex Is Nothing Then
                        searchReplacedText = myRegex.Replace(thisEntry, FR_ReplaceText(fnNb))
                        ' The comparison is binary, so a case-only change still counts. Identical
                        ' output means no match, and the function ends returning False.
                        If StrComp(thisEntry, searchReplacedText, vbBinaryCompare) = 0 Then GoTo skipDoRepNextLine
                        ' update the data block (strBuild1)
                        If preview = True Then ' just a preview of the changes to be done
                            searchReplacementText = thisEntry
                        Else
                            replacementsMade = replacementsMade + 1
                            thisEntry = searchReplacedText
                        End If
                        doReplacement = True
                        Exit Function

                    Else
                        ' FoundText first confirms that a literal match exists; replaceInLine then
                        ' rewrites every occurrence.
                        iRes = FoundText(thisEntry, 1, False)
                        If iRes > 0 Then
                            If preview = True Then
                                searchReplacementText = thisEntry
                                searchReplacedText = replaceInLine(thisEntry, cnt)
                            Else
                                replacementsMade = replacementsMade + 1
                                ' Replace in entry
                                thisEntry = replaceInLine(thisEntry, cnt)
                            End If
                            doReplacement = True
                            Exit Function
                        End If
                    End If

                Case Else
                    If replaceRegex(fnNb) = True And Not myRegex Is Nothing Then
                        searchReplacedText = myRegex.Replace(tuFields(doReplaceIdx(fnNb)), FR_ReplaceText(fnNb))
                        If StrComp(tuFields(doReplaceIdx(fnNb)), searchReplacedText, vbBinaryCompare) = 0 Then GoTo skipDoRepNextLine
                        ' update the data block (strBuild1)
                        If preview = True Then ' just a preview of the changes to be done
                            searchReplacementText = tuFields(doReplaceIdx(fnNb))
                        Else
                            replacementsMade = replacementsMade + 1
                            tuFields(doReplaceIdx(fnNb)) = searchReplacedText
                            ' After the field is written back, insertFieldIntoTU is called and its
                            ' result becomes thisEntry, so the entry reflects the changed field.
                            thisEntry = insertFieldIntoTU(doReplaceIdx(fnNb))
                        End If
                        doReplacement = True
                        Exit Function
                    Else
                        iRes = FoundText(tuFields(doReplaceIdx(fnNb)), 1, False)
                        If iRes > 0 Then
                            ' Replace in the field
                            searchReplacedText = replaceInLine(tuFields(doReplaceIdx(fnNb)), cnt)
                            If preview = True Then ' just a preview of the changes to be done
                                searchReplacementText = tuFields(doReplaceIdx(fnNb))
                            Else
                                tuFields(doReplaceIdx(fnNb)) = searchReplacedText
                                thisEntry = insertFieldIntoTU(doReplaceIdx(fnNb))
                                replacementsMade = replacementsMade + 1
                            End If
                            doReplacement = True
                            Exit Function
                        End If
                    End If
            End Select
' Reached when a regex gave no change or no literal match was found; the result stays False.
skipDoRepNextLine:

        Catch ex As Exception
            ' Any exception, such as a bad regex replacement pattern, is reported here and the
            ' function returns False.
            WfMessageBox("There was an error in the operation." & "~~" & _
                         "Possibly, a regex replacement error.", vbOKOnly, "PlusTools")
            vbBusy = False
        End Try
    End Function

    Sub makeFooterAndAddToStrBuild1()
        Dim n1 As Integer
        Dim n2 As Integer
        Dim stTxt As String

        stTxt = ""
        ' A footer is built only when output slot 9 has format code 3 or 4, the codes
        ' makeFileHeader sets in its TMX and TBX header cases.
        If fnPtr(9, 3) <> 3 And fnPtr(9, 3) <> 4 Then
            Exit Sub
        End If

        ' Reuses the input's own tail, from "</body>" onward, when it is present.
        n1 = InStr(1, dataBlock, "</body>", vbTextCompare)
        If n1 > 0 Then
            stTxt = Mid(dataBlock, n1)
        End If
        FileEditorTools.trimWhiteSpaces(stTxt, "")
        ' The search starts at character 4, past the opening "</" of "</body>", so the tail is
        ' kept only if a further closing tag follows.
        If InStr(4, stTxt, "</") = 0 Then
            stTxt = ""
        End If
        ' A missing or very short tail, for example a lone "</body>" of 7 characters, falls back
        ' to a generated closing block.
        If Len(stTxt) < 12 Then
            n1 = Len(fileName(fnNb, 0)) - 5
            If n1 < 1 Then
                n1 = 1
            End If
            n2 = Len(fileName(fnNb, 0)) - 5
            If n2 < 1 Then
                n2 = 1
            End If
            If fnPtr(9, 3) = 4 Then
                ' Entries tagged termEntry close with a martif root; other TBX output closes with
                ' tbx.
                If InStr(startEntryTag, "termEntry") > 0 Then
                    stTxt = "  </body>" & theEOL & " </text>" & theEOL & "</martif>"
                Else
                    stTxt = "  </body>" & theEOL & " </text>" & theEOL & "</tbx>"
                End If
            Else
                stTxt = "  </body>" & theEOL & "</tmx>"
            End If
        End If
        If strBuild1.Length > 4 Then
            ' Checks whether the buffer's last character is CR or LF; if it is neither, an EOL is
            ' prepended so the footer starts on its own line.
            If InStr(vbCrLf, CStr(strBuild1(strBuild1.Length - 1)), vbBinaryCompare) = 0 Then
                stTxt = theEOL & stTxt
            End If
        End If
        ' The case-insensitive check keeps a second call from appending the footer twice.
        If strBuild1.ToString.IndexOf("</body", StringComparison.InvariantCultureIgnoreCase) < 0 Then
            strBuild1.Append(stTxt & theEOL)
        End If
        needToWrite9 = True
    End Sub

    Function makeFileHeader() As String
        Dim n As Integer
        Dim strResult As String
        strResult = ""

        ' The source slot's format code (1 to 4) chooses the output format. Any other code, or a
        ' failed getLanguages call, yields an empty header.
        Select Case fnPtr(fnNb, 3)
            Case 1
                ' Only case 1 fills fileAllLanguages from the source languages before calling
                ' getLanguages.
                fileAllLanguages = flObject(fnNb).bSourceLang & "|" & flObject(fnNb).bTargetLang
                If getLanguages() = False Then
                    makeFileHeader = ""
                    Exit Function
                End If
                flObject(9).bSourceLang = flObject(fnNb).bSourceLang
                flObject(9).bTargetLang = flObject(fnNb).bTargetLang
                fnPtr(9, 3) = 3
                fnPtr(9, 5) = 1
                fnPtr(9, 6) = 0
                strResult = makeTMXheader()
            Case 2
                If getLanguages() = False Then
                    makeFileHeader = ""
                    Exit Function
                End If
                flObject(9).bSourceLang = flObject(fnNb).bSourceLang
                flObject(9).bTargetLang = flObject(fnNb).bTargetLang
                fnPtr(9, 3) = 4
                fnPtr(9, 5) = 1
                fnPtr(9, 6) = 1
                strResult = makeTBXheader()
            Case 3 'Txt(value within attributes) From TMX or TBX
                If getLanguages() = False Then
                    makeFileHeader = ""
                    Exit Function
                End If
                fnPtr(9, 3) = 1
                fnPtr(9, 5) = 0
                fnPtr(9, 6) = 0
                flObject(9).bSourceLang = flObject(fnNb).bSourceLang
                flObject(9).bTargetLang = flObject(fnNb).bTargetLang
                n = fnNb
                ' makeTXTheader reads the active slot, so fnNb is switched to 9 for the call and
                ' then restored.
                fnNb = 9
                strResult = makeTXTheader()
                fnNb = n
                ' Only this attribute-style case resets the source block pointer to
                ' gridHeaderSize.
                flObject(fnNb).bBlockPointer = gridHeaderSize
            Case 4 'Txt(value within elements) From TMX or TBX
                If getLanguages() = False Then
                    makeFileHeader = ""
                    Exit Function
                End If
                flObject(9).bSourceLang = flObject(fnNb).bSourceLang
                flObject(9).bTargetLang = flObject(fnNb).bTargetLang
                fnPtr(9, 3) = 2
                fnPtr(9, 5) = 0
                fnPtr(9, 6) = 1
                n = fnNb
                fnNb = 9
                strResult = makeTXTheader()
                fnNb = n
        End Select
        makeFileHeader = strResult
    End Function

    ''' <summary>
    ''' Replaces literal occurrences of findText left to right and sets iCnt to how many were made.
    ''' An empty find text returns the input unchanged and leaves iCnt untouched.
    ''' </summary>
    Function replaceInLine(ByVal theText As String, ByRef iCnt As Integer) As String
        Dim offset As Integer

        If findText(fnNb).Length < 1 Then
            replaceInLine = theText
            Exit Function
        End If
        offset = FoundText(theText, 1, False)
        iCnt = 0

        ' The 256 cap bounds the loop. For example, "aXbX" with find "X" and replacement "YY"
        ' becomes "aYYbX" and then "aYYbYY", with iCnt 2.
        While offset > 0 And iCnt < 256
            'replace
            theText = Mid(theText, 1, offset - 1) & _
                      FR_ReplaceText(fnNb) & _
                      Mid(theText, offset + findText(fnNb).Length)

            'Set IP to following the FR_ReplaceText
            offset = offset + FR_ReplaceText(fnNb).Length
            ' Moving offset past the inserted text stops the replacement text itself from being
            ' matched again.
            iCnt += 1
            offset = FoundText(theText, offset, False)
        End While
        replaceInLine = theText
        Exit Function
    End Function

    Sub csvConvert(ByRef theText As String)
        ' Text with quotes has each quote doubled and is wrapped in quotes, so He said "hi"
        ' becomes "He said ""hi""". Text with only commas is just wrapped.
        If InStr(theText, Chr(34)) > 0 Then
            theText = Chr(34) & theText.Replace(Chr(34), Chr(34) & Chr(34)) & Chr(34)
        Else
            If InStr(theText, ",") > 0 Then
                theText = Chr(34) & theText & Chr(34)
            End If
        End If
    End Sub

    Function convertXML_TU_2_WFC_TU() As String ' Only for TMX
        Dim theResult As String
        ' When fnPtr(fnNb, 6) is nonzero, the row is only source, target and three tabs, with no
        ' EOL.
        If fnPtr(fnNb, 6) <> 0 Then
            Return tuFields(tuSourceIdx) & vbTab & tuFields(tuTargetIdx) & vbTab & vbTab & vbTab
        End If
        ' A TU that lacks either side is counted in tuLngError and yields no row.
        If tuFields(tuSourceIdx).Length < 1 Or tuFields(tuTargetIdx).Length < 1 Then
            tuLngError += 1
            Return ""
        End If
        ' Every T in field 0 becomes a hyphen and only the first 15 characters are kept, so a
        ' 16-character value loses its last character.
        tuFields(0) = Mid(tuFields(0).Replace("T", "-"), 1, 15) ' Storing the date
        ' The columns are field 0, file name, a literal 0, source language and text, target
        ' language and text, then three empty columns and an EOL.
        theResult = tuFields(0) & vbTab & fileName(fnNb, 0) & vbTab & "0" & vbTab & flObject(fnNb).bSourceLang & vbTab & tuFields(tuSourceIdx)
        theResult &= vbTab & flObject(fnNb).bTargetLang & vbTab & tuFields(tuTargetIdx) & vbTab & vbTab & vbTab & theEOL
        Return theResult
    End Function

#End Region

#End Region

End Class
