' Decides whether the current data block passes the active filter, escapes markup characters in
' entry text, and finds an encoded pointer in singleBlockPtr. dataBlockPassesFilter shares state
' across calls: lastFilterInspectedBlock and lastFilterFound cache the last answer, conc holds the
' parsed search words, and filterPointer and filterPointerBlock keep separate search positions for
' the main text and the block. checkUnescaped writes its result back into thisEntry as well as
' into its argument.
Partial Public Class Solnorix
    Inherits Form

    Public Function dataBlockPassesFilter() As Boolean
        Dim i, j As Integer
        Dim m As Integer
        Dim l As Integer
        l = filterPointer
        ' The block search starts at fnPtr(fnNb, 9), raised to 1 when lower because InStr needs a
        ' start of at least 1.
        m = fnPtr(fnNb, 9)
        If m < 1 Then m = 1
        If FilterIsApplied(fnNb) = 1 Then 'bypass all filters
            lastFilterFound = True
            Return lastFilterFound
        End If
        ' When the same block pointer comes in again, the cached result is returned without
        ' searching again.
        If lastFilterInspectedBlock = flObject(fnNb).bBlockPointer Then
            Return lastFilterFound
        End If
        ' The pointer is recorded before any early return, so every path below caches its answer
        ' for this block.
        lastFilterInspectedBlock = flObject(fnNb).bBlockPointer
        If theJob = 13 Or filterOperator(fnNb) > 1 Or filterField(fnNb) > 0 Then 'otherwise the filter has no chance 
            lastFilterFound = True
            Return True
        End If
        Select Case typeOfFilter(fnNb)
            Case 1
                If filterOperator(fnNb) = 1 Or filterOperator(fnNb + 10) = 1 Then
                    lastFilterFound = True
                    Return True
                End If
                ' The fields for fnNb and fnNb + 10 are saved and zeroed for the duration of
                ' foundFilter. They are put back only when nothing is found; on a match they stay
                ' zero.
                i = filterField(fnNb)
                filterField(fnNb) = 0
                j = filterField(fnNb + 10)
                filterField(fnNb + 10) = 0
                ' foundFilter works through filterPointer, so it is pointed at the block position
                ' and l is restored afterwards.
                filterPointer = filterPointerBlock
                If foundFilter(dataBlock, m) Then
                    filterPointerBlock = filterPointer 'mark new block position here
                    filterPointer = l 'restore main position for block builder
                    lastFilterFound = True
                    Return True
                Else
                    filterPointer = l
                    filterField(fnNb) = i
                    filterField(fnNb + 10) = j
                End If
            Case 2
                'goes to check the original conc filter
                If conc Is Nothing Then
                    ' conc is built once and reused on later calls. The filter text is split into
                    ' words, but text starting with a quote, or an exact search, becomes one
                    ' trimmed, unquoted term.
                    conc = Split(findConc(fnNb), " ")
                    If Len(conc(0)) < 1 And (InStr(findConc(fnNb), " ") = 0) Then conc(0) = findConc(fnNb)
                    If InStr(findConc(fnNb), """") = 1 Or findConcExact(fnNb) Then
                        If conc.Length < 1 Then ReDim conc(0)
                        conc(0) = Trim(findConc(fnNb)).Trim(""""c)
                    End If
                End If
                For i = 0 To UBound(conc)
                    If Len(conc(i)) < 1 Then Exit For 'should not happen
                    ' Longer words are shortened before matching. For example, "filtering" (9
                    ' characters) searches "filter", and "words" (5) searches "word"; words of 3
                    ' characters or fewer are searched whole.
                    If conc(i).Length > 7 Then
                        j = InStr(m, dataBlock, Mid(conc(i), 1, conc(i).Length - 3), CompareMethod.Text)
                    Else
                        If conc(i).Length > 3 Then
                            j = InStr(m, dataBlock, Mid(conc(i), 1, conc(i).Length - 1), CompareMethod.Text)
                        Else
                            j = InStr(m, dataBlock, conc(i), CompareMethod.Text)
                        End If
                    End If
                    If j > 0 Then
                        ' The hit is moved back with posRevStartTag, and 16 less than that
                        ' position becomes the next starting point.
                        j = posRevStartTag(dataBlock, j)
                        If j > 0 Then
                            fnPtr(fnNb, 9) = j - 16
                        End If
                        filterPointerBlock = j
                        lastFilterFound = True
                        Return True
                    End If
                Next
                lastFilterFound = True
                filterPointerBlock = -1
            Case Else
        End Select
        lastFilterFound = False
        Return False
    End Function 'dataBlockPassesFilter
    ''' <summary>
    ''' Escapes &amp;, &lt; and &gt; in theText. When its length changed, the old text in thisEntry
    ''' is replaced with the escaped form.
    ''' </summary>
    Public Sub checkUnescaped(ByRef theText As String)
        Dim i As Integer
        Dim j As String
        j = theText
        i = InStr(theText, "&")
        While i > 0
            ' Only an ampersand not already starting "&amp;" is rewritten, so running this twice
            ' adds nothing.
            If InStr(i, theText, "&amp;") <> i Then theText = Mid(theText, 1, i - 1) & "&amp;" & Mid(theText, i + 1)
            i = InStr(i + 1, theText, "&")
        End While
        ' Ampersands are done first so the "&lt;" and "&gt;" added below are not escaped again.
        i = InStr(theText, "<")
        While i > 0
            If InStr(i, theText, "&lt;") <> i Then theText = Mid(theText, 1, i - 1) & "&lt;" & Mid(theText, i + 1)
            i = InStr(i + 1, theText, "<")
        End While
        i = InStr(theText, ">")
        While i > 0
            If InStr(i, theText, "&gt;") <> i Then theText = Mid(theText, 1, i - 1) & "&gt;" & Mid(theText, i + 1)
            i = InStr(i + 1, theText, ">")
        End While
        ' Each rewrite makes the text longer, so an unchanged length means nothing was escaped.
        If j.Length <> theText.Length Then
            thisEntry = Replace(thisEntry, j, theText)
        End If
    End Sub
    ''' <summary>
    ''' Returns the index of the low character of a ChrW(4), high, low sequence encoding lnPtr, or 0
    ''' when there is none.
    ''' </summary>
    Public Function isSelectedPtr(lnPtr As Long) As Integer
        Dim i, j As Integer
        ' The pointer is stored as two characters, high part then low part, after ChrW(4).
        ' Example: 70000 gives low 70000 Mod 65501 = 4499, so ChrW(4532), and high 70000 \ 65501 =
        ' 1, so ChrW(34). The +33 keeps both above the ChrW(4) marker.
        j = CInt(lnPtr Mod 65501 + 33)
        i = singleBlockPtr.IndexOf(ChrW(j))
        ' An index above 1 leaves room for the high character and the marker before it. A failed
        ' check searches on from the next position.
        While i > 1
            j = CInt((lnPtr \ 65501) + 33)
            If singleBlockPtr(i - 1) = ChrW(j) Then
                If singleBlockPtr(i - 2) = ChrW(4) Then
                    Return i
                End If
            End If
            j = CInt((lnPtr Mod 65501) + 33)
            i = singleBlockPtr.IndexOf(ChrW(j), i + 1)
        End While
        Return 0
    End Function
End Class
