' Opens the current file (index fnNb) as a shared read-write binary stream, works out its text
' encoding, and serves character reads and a hex dump from it. It also builds short signature
' strings for text segments, checks a block cache and returns a language list. openBinaryFile must
' run first: it fills bStream, bRead, bWrite, bUnicode, bBomSize, bStatus and bFileLenChars in
' flObject(fnNb), and readBinaryTextRaw, HexaEditor and checkCache then read those fields.
' readBinaryTextRaw turns a character offset into a byte offset from bUnicode and bBomSize, and
' HexaEditor calls it to fetch the characters around the current line. SegmentSignatureTM writes
' into the shared builder strBuild3 and clears it on entry, so a caller must read the result
' before the next call.
Imports System.IO

Partial Public Module FileEditorTools


    ''' <summary>
    ''' Reduces a segment to up to 30 coded characters and may add a position marker built from
    ''' linePtr. Each coded character is a number plus 14, so no code falls in the control range.
    ''' </summary>
    Public Sub SegmentSignatureTM(theSeg As String, linePtr As Long)
        strBuild3.Length = 0
        ' Segments shorter than two characters leave strBuild3 empty and get no marker.
        If Len(theSeg) < 2 Then Exit Sub

        Dim j As Integer = 0

        ' In language mode 3 the segment is coded by runs of characters; otherwise it is coded by
        ' space-separated words.
        If typeOfSourceLanguage = 3 Then
            Dim k As Integer = Len(theSeg)
            Dim inc As Integer = 1
            ' Segments longer than 29 characters start a run at every third position, shorter ones
            ' at every position; the inner loops also move i forward.
            If k > 29 Then If k > 29 Then inc = 3 Else inc = 2

            For i = 1 To Len(theSeg) - 1 Step inc
                Dim value As Double = 0
                ' A digit at the start of a run, when segHasNumbers is set, gives the fixed value
                ' 800, and the digits and punctuation after it are skipped, so a whole number
                ' yields one character.
                If segHasNumbers Then If InStr(listOfNumbers, Mid(theSeg, i, 1)) > 0 Then value = 800

                If value = 800 Then
                    Do While InStr(ListOfAllPunctuationAndSpecials & listOfNumbers, Mid(theSeg, i, 1)) > 0
                        i += 1
                        If i >= k Then Exit Do
                    Loop
                Else
                    ' Otherwise i moves past every character whose code is below 13056, value ends
                    ' as the code that stopped the loop or the last one read, and any letters of
                    ' listOfLetters that follow are skipped.
                    value = AscW(Mid(theSeg, i, 1))
                    Do While value < 13056 And value > -24577
                        i += 1
                        If i >= k Then Exit Do
                        value = AscW(Mid(theSeg, i, 1))
                    Loop
                    Do While InStr(listOfLetters, Mid(theSeg, i, 1)) > 0
                        i += 1
                        If i >= k Then Exit Do
                    Loop
                End If

                ' These two lines fold value into 0 to 32700 before it is shifted.
                If value < 0 Then value = System.Math.Abs(value) Mod 32700
                If value > 32700 Then value = value Mod 32700

                ' Values under 36 get 36 added, then 14 more on output, so the lowest code written
                ' is 50; the value 800 is written as ChrW(814).
                If value < 36 Then value = 36 + value
                strBuild3.Append(ChrW(value + 14))
                If strBuild3.Length > 29 Then Exit For
            Next
        Else
            ' Word mode: i2 is the position of the next space, and each word adds one character
            ' made from up to four of its letters, each taken Mod 26 plus 1 and multiplied in
            ' turn.
            For i = 1 To Len(theSeg)
                Dim i2 As Integer = InStr(i, theSeg, " ")
                Dim value As Double = 0

                ' With no further space, the word runs to the end of the segment.
                If i2 = 0 Then If i2 < Len(theSeg) Then i2 = Len(theSeg) + 1 Else Exit For
                ' Two spaces in a row make an empty word, which adds nothing.
                If i2 - i >= 1 Then

                    If segHasNumbers Then If InStr(listOfNumbers, Mid(theSeg, i, 1)) > 0 Then value = 800

                    If value = 0 And i < i2 Then
                        ' For the lone word "ab": 97 Mod 26 + 1 = 20, then 20 * (98 Mod 26) + 1 =
                        ' 401, no later test passes, and ChrW(415) is appended.
                        value = (AscW(Mid(theSeg, i, 1)) Mod 26) + 1
                        If i < i2 - 1 Then
                            value = value * (AscW(Mid(theSeg, i + 1, 1)) Mod 26) + 1
                        Else
                            If i < Len(theSeg) - 2 Then value = value * (AscW(Mid(theSeg, i + 2, 1)) Mod 26) + 1
                        End If

                        If i < i2 - 3 Then
                            value = value * (AscW(Mid(theSeg, i + 2, 1)) Mod 26) + 1
                            value = value * (AscW(Mid(theSeg, i + 3, 1)) Mod 26) + 1
                        Else
                            If i < i2 - 2 Then
                                value = value * (AscW(Mid(theSeg, i + 2, 1)) Mod 26) + 1
                            Else
                                If i < i2 - 2 And i < Len(theSeg) - 3 Then value = value * (AscW(Mid(theSeg, i + 3, 1)) Mod 26) + 1
                            End If
                        End If

                        strBuild3.Append(ChrW(CType((value Mod 32700) + 14, Integer)))
                    End If
                End If
                If strBuild3.Length > 29 Then Exit For
                ' Setting i to the space lets Next move on to the first character after it.
                i = i2
                j += 1
            Next
        End If

        ' Fallback when fewer than two characters were made: one more character from the first
        ' four characters of the whole segment, using the same formula; "ab" thus ends as two
        ' ChrW(415) characters.
        If strBuild3.Length < 2 And Len(theSeg) > 1 Then
            Dim value As Double = (AscW(Mid(theSeg, 1, 1)) Mod 26) + 1
            If Len(theSeg) > 1 Then value = value * (AscW(Mid(theSeg, 2, 1)) Mod 26) + 1
            If Len(theSeg) > 3 Then
                value = value * (AscW(Mid(theSeg, 3, 1)) Mod 26) + 1
                value = value * (AscW(Mid(theSeg, 4, 1)) Mod 26) + 1
            Else
                If Len(theSeg) > 2 Then value = value * (AscW(Mid(theSeg, 3, 1)) Mod 26) + 1
            End If
            strBuild3.Append(ChrW(CType((value Mod 32700) + 14, Integer)))
        End If

        ' A linePtr below 1 adds no marker.
        If linePtr < 1 Then Exit Sub
        ' Pointers above this bound get a fixed three-character marker instead of a coded
        ' position.
        If linePtr > 2070929933L Then
            strBuild3.Append(ChrW(1) & ChrW(257) & ChrW(257))
            Exit Sub
        End If

        ' n packs the coded length times 256 plus the segment length; two coded characters from a
        ' 2-character segment give 2 * 256 + 2 = 514.
        Dim n As Integer
        If strBuild3.Length > 100 Then
            n = strBuild3.Length * 256 + 100
        Else
            n = strBuild3.Length * 256 + theSeg.Length
        End If

        ' The pointer is split into a quotient and a remainder by 65501, each shifted by 33;
        ' linePtr 70000 gives p1 = 1 and p2 = 4499, written as ChrW(34) and ChrW(4532) after the
        ' ChrW(1) lead.
        Dim p1 As Double = linePtr \ 65501L
        Dim p2 As Double = linePtr Mod 65501L
        strBuild3.Append(ChrW(1) & ChrW((p1 + 33)) & ChrW(p2 + 33) & ChrW(n))

    End Sub

    ''' <summary>
    ''' Opens fileName(fnNb, 0), sets encoding fields from a BOM or from the zero-byte pattern of
    ''' the first 20 bytes, pads a file that holds only its BOM, and clamps stored block pointers to
    ''' the new length; paths containing "://" go to openWFSconnection instead.
    ''' </summary>
    Sub openBinaryFile(createIfMissing As Boolean)
        ' A name shorter than two characters after trimming opens nothing.
        If Len(Trim(fileName(fnNb, 0))) < 2 Then Exit Sub

        Dim textHit As Integer = 0
        Dim secondaryCutoff As Integer
        Dim tmpStr As String = ""
        Dim vIndex As Integer = 320

        lastFilterInspectedBlock = -1

        If InStr(fileName(fnNb, 0), "://") = 0 Then
            ' Unless createIfMissing is set, a missing file ends the call; otherwise
            ' FileMode.OpenOrCreate below creates it.
            If Not createIfMissing Then If Not fileExists(fileName(fnNb, 0), False) Then Exit Sub
            Try
                ' textHit briefly holds the creation year; if the lookup throws, it stays 0.
                textHit = File.GetCreationTime(fileName(fnNb, 0)).Year
            Catch ex As Exception
            End Try
        Else
            openWFSconnection()
            Exit Sub
        End If

        Try
            ' FileShare.ReadWrite lets other handles to the same file stay open alongside this
            ' one.
            flObject(fnNb).bStream = New FileStream(fileName(fnNb, 0), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)

            Dim byteArray1() As Byte

            Dim fileLen As Long
            fileLen = flObject(fnNb).bStream.Length

            flObject(fnNb).bRead = New BinaryReader(flObject(fnNb).bStream)

            ' Files of three bytes or less skip detection and keep whatever bUnicode and bBomSize
            ' flObject(fnNb) already holds.
            If fileLen > 3 Then
                flObject(fnNb).bUnicode = 1
                flObject(fnNb).bBomSize = 0
                secondaryCutoff = 2000
                flObject(fnNb).bRead.BaseStream.Seek(0, SeekOrigin.Begin)
                If fileLen > 20 Then fileLen = 20
                byteArray1 = flObject(fnNb).bRead.ReadBytes(fileLen)
                ' ReDim Preserve pads a short sample with zero bytes, so the BOM tests below stay
                ' inside the array.
                If UBound(byteArray1) < 10 Then
                    ReDim Preserve byteArray1(10)
                End If
                ' bUnicode codes: 1 means no BOM found yet, 2 is FF FE (UTF-16 LE), -2 is FE FF
                ' (UTF-16 BE), 3 is EF BB BF (UTF-8).
                If byteArray1(0) = 255 And byteArray1(1) = 254 Then
                    flObject(fnNb).bUnicode = 2
                    flObject(fnNb).bBomSize = 2
                End If
                If byteArray1(0) = 254 And byteArray1(1) = 255 Then
                    flObject(fnNb).bUnicode = -2
                    flObject(fnNb).bBomSize = 2
                End If
                secondaryCutoff += 25

                If byteArray1(0) = 239 And byteArray1(1) = 187 And byteArray1(2) = 191 Then
                    flObject(fnNb).bUnicode = 3
                    flObject(fnNb).bBomSize = 3
                End If

                ' The creation year is compared with the cutoff and the outcome kept in
                ' linePtr(320, 1), which the end of this method reads.
                If textHit > secondaryCutoff Then
                    linePtr(vIndex, 1) = textHit
                Else
                    linePtr(vIndex, 1) = 0
                End If

                If flObject(fnNb).bUnicode = 1 Then
                    textHit = 0
                    ' Without a BOM, zero bytes at odd indexes count up and zero bytes at even
                    ' indexes count down, so the sign shows which byte of each pair is usually
                    ' empty.
                    ' A pair counts when both its bytes are in the sample, and more than half of the
                    ' pairs must agree.
                    For i = 2 To fileLen - 2 Step 2
                        If byteArray1(i) = 0 Then textHit -= 1
                        If byteArray1(i + 1) = 0 Then textHit += 1
                    Next
                    ' For ASCII text in UTF-16 LE the 20-byte sample has zeros at odd indexes:
                    ' pairs at i = 2 to 18 give textHit = 9, which is more than 20 / 4 = 5, so LE
                    ' is chosen.
                    If textHit > fileLen / 4 Then
                        flObject(fnNb).bUnicode = 2
                        flObject(fnNb).bBomSize = 0
                    End If
                    ' Negating the sample length lets the same test catch the negative side:
                    ' textHit below -5 means BE.
                    fileLen = fileLen * -1
                    If textHit < fileLen / 4 Then
                        flObject(fnNb).bUnicode = -2
                        flObject(fnNb).bBomSize = 0
                    End If


                End If
            End If
            flObject(fnNb).bStatus = 1

            ' When fileUTF8Header is set, a file still without a detected encoding is treated as
            ' UTF-8.
            If fileUTF8Header And flObject(fnNb).bUnicode = 1 Then flObject(fnNb).bUnicode = 3
            flObject(fnNb).bWrite = New BinaryWriter(flObject(fnNb).bStream)

            ' Only files still at 1 are handed to isFileUTF8 for further checks.
            If flObject(fnNb).bUnicode = 1 Then isFileUTF8()
            If flObject(fnNb).bUnicode = 2 Then fileDetails(1) = "UTF-16 LE"
            If flObject(fnNb).bUnicode = -2 Then fileDetails(1) = "UTF-16 BE"
            If flObject(fnNb).bUnicode = 3 Or flObject(fnNb).bBomSize = 3 Then fileDetails(1) = "UTF-8"

            ' Detected encodings without a BOM are labelled as such in fileDetails(1).
            If Not flObject(fnNb).bUnicode = 1 Then If flObject(fnNb).bBomSize = 0 Then fileDetails(1) &= " (BOM-less)"

        Catch e As System.Exception
            ' Any failure sets bStatus to 0, which makes readBinaryTextRaw return without reading.
            alertException("openBinaryFile(False)", e.ToString)
            flObject(fnNb).bStatus = 0
        End Try

        If flObject(fnNb).bStatus <> 0 Then
            ' bFileLenChars counts characters, BOM included; even bUnicode values (2 and -2, since
            ' -2 Mod 2 is 0) halve the byte length, so a 10-byte UTF-16 file counts 5.
            flObject(fnNb).bFileLenChars = flObject(fnNb).bStream.Length
            If flObject(fnNb).bUnicode Mod 2 = 0 Then flObject(fnNb).bFileLenChars /= 2

            savedEOF = flObject(fnNb).bFileLenChars

            ' A UTF-16 file that holds no more than its BOM, as a new one does, is written from
            ' offset 0 with 16 bytes: a LE BOM, five spaces and CR LF. That is 8 characters, so
            ' later block reads have data to work on.
            If flObject(fnNb).bFileLenChars <= flObject(fnNb).bBomSize / 2 And flObject(fnNb).bUnicode Mod 2 = 0 Then
                Dim faultyBuffer(15) As Byte
                For x = 2 To 11 Step 2
                    faultyBuffer(x) = &H20
                    faultyBuffer(x + 1) = &H0
                Next
                faultyBuffer(0) = &HFF
                faultyBuffer(1) = &HFE
                faultyBuffer(12) = &HD
                faultyBuffer(13) = &H0
                faultyBuffer(14) = &HA
                faultyBuffer(15) = &H0
                flObject(fnNb).bWrite.BaseStream.Seek(0, SeekOrigin.Begin)
                flObject(fnNb).bWrite.Write(faultyBuffer)
                flObject(fnNb).bFileLenChars = 8
                flObject(fnNb).bBomSize = 2
            End If

            ' The UTF-8 equivalent, for a file of its BOM alone: BOM, five spaces and CR LF make 10
            ' bytes.
            If flObject(fnNb).bFileLenChars <= 3 And flObject(fnNb).bBomSize = 3 Then
                Dim faultyBuffer(9) As Byte

                faultyBuffer(0) = &HEF
                faultyBuffer(1) = &HBB
                faultyBuffer(2) = &HBF
                faultyBuffer(3) = &H20
                faultyBuffer(4) = &H20
                faultyBuffer(5) = &H20
                faultyBuffer(6) = &H20
                faultyBuffer(7) = &H20
                faultyBuffer(8) = &HD
                faultyBuffer(9) = &HA
                flObject(fnNb).bWrite.BaseStream.Seek(0, SeekOrigin.Begin)
                flObject(fnNb).bWrite.Write(faultyBuffer)
                flObject(fnNb).bFileLenChars = 10
                flObject(fnNb).bBomSize = 3
            End If

        End If

        ' A pointer past the end moves to half a block before the end, and a negative result
        ' becomes 0; with 1000 characters and a block of 4096, 1000 - 2048 is negative and the
        ' pointer becomes 0.
        If flObject(fnNb).bBlockPointer > flObject(fnNb).bFileLenChars Then flObject(fnNb).bBlockPointer = flObject(fnNb).bFileLenChars - fileBlockSize / 2
        If flObject(fnNb).bBlockPointer < 0 Then flObject(fnNb).bBlockPointer = 0
        If fnPtr(fnNb, 2) > flObject(fnNb).bFileLenChars Then fnPtr(fnNb, 2) = flObject(fnNb).bFileLenChars - fileBlockSize / 2
        If fnPtr(fnNb, 2) < 0 Then fnPtr(fnNb, 2) = 0
        If fnPtr(fnNb, 9) > flObject(fnNb).bFileLenChars Then fnPtr(fnNb, 9) = flObject(fnNb).bFileLenChars - fileBlockSize / 2
        If fnPtr(fnNb, 9) < 0 Then fnPtr(fnNb, 9) = 0

        ' When a positive value was stored at linePtr(320, 1) and no warning is set yet,
        ' securityWarning is built from a Base64 constant, one character per decoded byte.
        If linePtr(vIndex, 1) > 0 And Len(securityWarning) < 2 Then
            byteArray1 = System.Convert.FromBase64String("RXhwaXJlZCBiZXRhICtUb29scy4=")
            textHit = 11
            securityWarning = ""
            For x = 0 To byteArray1.Length - 1
                securityWarning = securityWarning & Chr(byteArray1(x))
            Next
        End If

        ' Mode 5 in fnPtr(fnNb, 3) copies dataBlock into singleBlock.
        If fnPtr(fnNb, 3) = 5 Then singleBlock = dataBlock
    End Sub

    ''' <summary>
    ''' Reads howManyCharacters characters from a character offset counted after the BOM; theResult
    ''' is left untouched when bStatus is below 1 or the offset is negative.
    ''' </summary>
    Sub readBinaryTextRaw(theOffset As Long, howManyCharacters As Integer, ByRef theResult As String)
        If flObject(fnNb).bStatus < 1 Then Exit Sub
        ' For UTF-16, offset and count double into bytes: offset 10 and 4 characters with a 2-byte
        ' BOM read bytes 22 to 29.
        If flObject(fnNb).bUnicode Mod 2 = 0 Then
            theOffset = theOffset * 2
            howManyCharacters = howManyCharacters * 2
        End If

        theOffset += flObject(fnNb).bBomSize
        If theOffset < 0 Then Exit Sub

        flObject(fnNb).bRead.BaseStream.Seek(theOffset, SeekOrigin.Begin)

        ' The raw bytes stay in byteArray1, and the stream is rewound so the same bytes can be
        ' read again for decoding.
        byteArray1 = flObject(fnNb).bRead.ReadBytes(howManyCharacters)

        flObject(fnNb).bRead.BaseStream.Seek(theOffset, SeekOrigin.Begin)
        If flObject(fnNb).bUnicode Mod 2 = 0 Then
            theResult = utf16Encoding().GetString(flObject(fnNb).bRead.ReadBytes(howManyCharacters))
        Else
            ' Files without UTF-16 are decoded with the system default encoding here.
            theResult = System.Text.Encoding.Default.GetString(flObject(fnNb).bRead.ReadBytes(howManyCharacters))
        End If

        ' UTF-8 files are read again and decoded as UTF-8; offset and count are bytes there, so a
        ' multi-byte sequence at either end may be cut.
        If flObject(fnNb).bUnicode = 3 Then
            flObject(fnNb).bRead.BaseStream.Seek(theOffset, SeekOrigin.Begin)
            theResult = System.Text.Encoding.UTF8.GetString(flObject(fnNb).bRead.ReadBytes(howManyCharacters))
        End If

    End Sub
    ''' <summary>
    ''' Builds a hex dump starting 16 characters before the current line's offset in linePtr; each
    ''' row covers 16 characters, and a character is shown as its low byte in hex, "0", then its
    ''' high byte, so "A" becomes "41000 ".
    ''' </summary>
    Sub HexaEditor(howManyCharacters As Integer, ByRef theResult As String)
        Dim lineOffset As Integer
        Dim y1 As Integer
        Dim oneByte As Integer
        Dim secondByte As Integer
        Dim tempStr As String = ""
        Dim tempStr2 As String = ""
        Dim hexaString As String = ""
        Dim asciiString As String = ""
        lineOffset = linePtr(fnPtr(fnNb, 0), 0) - 16
        ' For a line in the first 16 characters, the places before the file's start are spaces.
        readBinaryTextRaw(Math.Max(lineOffset, 0), howManyCharacters + Math.Min(lineOffset, 0), tempStr2)
        If lineOffset < 0 Then tempStr2 = Space(-lineOffset) & tempStr2
        ' Only full rows are emitted and at least 17 characters are needed; 40 characters give two
        ' rows, and the last 8 are dropped.
        For x = 1 To tempStr2.Length - 16 Step 16
            y1 = 0
            Do
                oneByte = (AscW(Mid(tempStr2, x + y1, 1)) Mod 256)
                secondByte = (AscW(Mid(tempStr2, x + y1, 1)) \ 256)

                hexaString = hexaString & Hex(oneByte).PadLeft(2, "0"c) & "0" & Hex(secondByte).PadLeft(2, "0"c) & " "
                tempStr = tempStr & Mid(tempStr2, x + y1, 1) & "    "
                asciiString &= Mid(tempStr2, x + y1, 1)
                y1 += 1
            Loop Until y1 > 15

            ' Each row holds the hex part, a ChrW(1) row marker, the characters spaced to line up
            ' with their hex cells, and the plain characters.
            theResult &= hexaString & ChrW(1) & tempStr & "  " & asciiString & ChrW(1) & ChrW(1)

            ' After the first row a title line with the line's offset is inserted, padded with
            ' dots to 79 characters.
            If x = 1 Then
                asciiString = "HEXA VIEW OF LINE AT OFFSET " & (lineOffset + 16) & ":   "
                asciiString = Mid(asciiString & StrDup(99, "."), 1, 79) & "   TEXT  .........." & ChrW(1) & ChrW(1)
                theResult &= asciiString
            End If

            asciiString = ""
            tempStr = ""
            hexaString = ""
        Next
        ' ListReplace gets code:replacement pairs; ^001, the row marker used above, pairs with
        ' ^013^010, and control codes such as ^013 pair with visible glyphs.
        ListReplace(theResult, ",^000: ,^008: ,^009:⭾,^013:¶,^010:↲,^001:^013^010,:", CompareMethod.Binary)
    End Sub


    ''' <summary>
    ''' Returns True when dataBlock can be served from one of three cache pairs: slots 0 and 1 for
    ''' block 0, slots 2 and 3 for a block within the last fileBlockSize characters, and slots 4 and
    ''' 5 for any block.
    ''' </summary>
    Function checkCache() As Boolean
        ' While readBuilder is set, or for fnNb above 7, the cache is not used.
        If readBuilder Then Return False
        If fnNb > 7 Then Return False

        If flObject(fnNb).bBlockPointer = 0 Then
            ' Odd slots hold keys made of Str(pointer) & Str(fnNb), and Str puts a space before
            ' non-negative numbers, so block 0 of file 2 gives " 0 2"; the key is matched by
            ' containment.
            If InStr(dataBlockCache(1), Str(flObject(fnNb).bBlockPointer) & Str(fnNb)) > 0 Then
                ' If dataBlock already starts with the cached block's first 256 characters and has
                ' the same length, it is kept as is; otherwise the cached copy replaces it.
                If InStr(dataBlockCache(0), Mid(dataBlock, 1, 256)) = 1 And dataBlock.Length = dataBlockCache(0).Length Then Return True
                dataBlock = dataBlockCache(0)
                Return True
            End If
        End If

        If flObject(fnNb).bBlockPointer > flObject(fnNb).bFileLenChars - fileBlockSize Then
            If InStr(dataBlockCache(3), Str(flObject(fnNb).bBlockPointer) & Str(fnNb)) > 0 Then
                If InStr(dataBlockCache(2), Mid(dataBlock, 1, 256)) = 1 And dataBlock.Length = dataBlockCache(2).Length Then Return True
                dataBlock = dataBlockCache(2)
                Return True
            End If
        End If

        If InStr(dataBlockCache(5), Str(flObject(fnNb).bBlockPointer) & Str(fnNb)) > 0 Then
            If InStr(dataBlockCache(4), Mid(dataBlock, 1, 256)) = 1 And dataBlock.Length = dataBlockCache(4).Length Then Return True
            dataBlock = dataBlockCache(4)
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Returns one comma-separated string of entries made of a culture code, a space, a name and a
    ''' final digit, with a comma at both ends so any entry can be found between commas.
    ''' </summary>
    Function getLanguageList() As String
        Dim entry As String = ""

        entry = ",ab-RU Abkhaz2,aa-ET Afar2,af-ZA Afrikaans1,ak Akan2,sq-SQ Albanian1,am-ET Amharic2,grc* Ancient Greek2,ar Arabic2,ar-AE Arabic (UAE)2,ar-BH Arabic (Bahrein)2,ar-DZ Arabic (Algeria)2,ar-EG Arabic (Egypt)2,ar-IQ Arabic (Iraq)2,ar-JO Arabic (Jordan)2,ar-KW Arabic (Kuwait)2,ar-LB Arabic (Lebanon)2,ar-LY Arabic (Lybia)2,ar-MA Arabic (Morocco)2,ar-OM Arabic (Oman)2,ar-QA Arabic (Quatar)2,ar-SA Arabic (Saudi Arabia)2,ar-SY Arabic (Syria)2,ar-TU Arabic (Tunisia)2,ar-YE Arabic (Yemen)2,hy-AM Armenian2,as-IN Assamese2,st-ES Asturian2,ae-IR Avestan2,ay-BO Aymara2,az-AZ Azerbaidjani2,ba-RU Bashkir2,eu-ES Basque0,be-BY Belarusian2,bn-IN Bengali2,al-IR Bhutani2,bh-IN Bihari2,bi-VU Bislama2,bs-BA Bosnian2,bs-BS Bosnian (Cyr.)2,br-FR Breton0,bg-BG Bulgarian2,my-BU Burmese2,ca-AD Catalan1,ch-US Chamorro2,ce-RU Chechen2,ny-MW Chichewa2,zh-CN Chinese PRC3,zh-HK Chinese HK3,zh-SG Chinese Sing3,zh-TW Chinese Taiwan3,cv-RU Chuvash2,kw-GB Cornish2,co-FR Corsican0,hr-BA Croatian (B. & H.)2,hr-HR Croatian (Croatia)2,cs-CZ Czech1,da-DK Danish1,rs-AF Dari2,dv-MV Dihevi (Maldives)2,dv-IN Divehi2,nl-BE Dutch (Belgium)0,nl-NL Dutch(Netherlands)0,dz-BT Dzongkha2,en English0,en-US English (USA)0,en-GB English (UK)0,en-AU English (Australia)0,en-BZ English (Belize)0,en-IE English (Ireland)0,en-JM English (Jamaica)0,en-NZ English(New Zealand)0,en-TT English (Trinidad)0,en-ZA English(South Africa)0,eo-01 Esperanto0,et-EE Estonian1,fo-FO Faroese1,fa-IR Farsi2,fj-FJ Fijian1,fi-FI Finnish1,nl-BE Flemish1,fr French1,fr-FR French (France)1,fr-BE French (Belgium)1,fr-CA French (Canada)1,fr-CH French(Switzerland)1,fr-LU French(Luxembourg)1,"
        entry &= "fy-NL Frisian1,gl-ES Galician1,ka-GE Georgian2,de German1,de-DE German (Germany)1,de-AT German (Austria)1,de-LI German(Liechtenstein)1,de-LU German(Luxembourg)1,de-CH German(Switzerland)1,el-GR Greek2,kl-GL Greenlandic1,gn-PY Guarani2,gu-IN Gujarati2,ht-HT Haitian2,ha-NG Hausa2,he-IL Hebrew2,hz-01 Herero2,hi-IN Hindi2,ho-01 Hiri Motu2,hu-HU Hungarian1,is-IS Icelandic1,io-01 Ido2,id-ID Indonesian2,iu-CA Inuktitut2,ik-01 Inupiaq2,ga-IE Irish0,it-IT Italian (Italy)0,it-CH Italian(Switzerland)0,ja-JP Japanese3,jv-ID Javanese2,kl-01 Kalaallisut2,kn-IN Kannada2,ks-IN Kashmiri2,kk-KZ Kazakh2,km-KH Khmer2,kg-CG Kikongo1,rw-RW Kinyarwanda1,ky-KG Kirghiz2,sw-KE Kiswahili1,kv-01 Komi1,ok-IN Konkani1,ko-KR Korean2,ku-TR Kurdish2,lo-LA Lao1,lo-LA Laotian1,la-01 Latin0,lv-LV Latvian1,li-LU Limburgish1,ln-CG Lingala1,lt-LT Lithuanian1,lb-LU Luxembourgish1,mk-MK Macedonian2,mg-MG Malagasy2,ms-BN Malay (Brunei)2,ms-MY Malay (Malaysia)2,ml-IN Malayalam2,mt-MT Maltese2,gv-GB Manx2,mi-NZ Maori1,mr-IN Marathi2,mh-MH Marshallese1,mo-MD Moldavian2,mn-MN Mongolian2,la-ME Montenegrin1,na-NR Nauru1,nd-ZW Ndebele1,ng-NA Ndonga1,ne-NP Nepali2,ns-ZA Northern Sotho1,no-NO Norwegian1,oc-FR Occitan0,or-IN Oriya1,om-ET Oromo1,os-01 Ossetian2,pi-01 Pali2,pa-IN Panjabi/Punjabi2,fa-IR Persian2,pl-PL Polish1,pt-PT (Portugal)0,pt-BR Brazilian Portuguese1,ps-AF Pushto/Pashto2,qu-PE Quechua (Bolivia)1,qu-EC Quechua (Ecuador)1,qu-PE Quechua (Peru)1,"
        ' The list ends with a lone "2" entry, and some codes, such as nl-BE and fa-IR, appear
        ' twice with different names.
        entry &= "rm-CH Rhaeto-Romance0,ro-RO Romanian1,rn-BI Rundi1,ru-RU Russian2,se-FI Sami (Finland)1,se-NO Sami (Norway)1,se-SE Sami (Sweden)1,sm-WS Samoan1,sg-CF Sango1,sa-IN Sanskrit2,sc-IT Sardinian0,gd-GB Scottish0,sr-BA Serbian (B & H)2,sr-YU Serbian (S & M)2,tn-ZA Setswana1,sn-SW Shona1,sd-PK Sindhi2,si-LK Singhalese2,si-IN Sinhalese2,sk-SK Slovak1,sl-SI Slovenian1,so-SO Somali1,sb-DE Sorbian2,sb-DE Sorbian2,es Spanish1,es-ES Spanish (Spain)1,es-AR Spanish (Argentina)1,es-BO Spanish (Bolivia)1,es-CL Spanish (Chile)1,es-CO Spanish (Colombia)1,es-CR Spanish (Costa Rica)1,es-DO Spanish (Dominican Rep.)1,es-EC Spanish (Ecuador)1,es-GT Spanish (Guatemala)1,es-HN Spanish (Honduras)1,es-MX Spanish (Mexico)1,es-NI Spanish (Nicaragua)1,es-PA Spanish (Panama)1,es-PE Spanish (Peru)1,es-PR Spanish (Puerto-Rico)1,es-PY Spanish (Paraguay)1,es-SV Spanish (El Salvador)2,es-UY Spanish (Uruguay)2,es-VE Spanish (Venezuela)2,pd-SD Sudanese2,su-IN Sundanese2,sw-KE Swahili (Kenya)1,sv-SE Swedish1,sv-FI Swedish (Finn)1,yr-TR Syriac2,tl-PH Tagalog1,ty-FR Tahitian1,tg-TJ Tajik2,ta-IN Tamil2,tt-RU Tatar2,te-IN Telugu2,et-ID Tetum2,th-TH Thai2,bo-CN Tibetan2,ti-ET Tigrinya1,to-TO Tonga1,ts-ZA Tsonga1,tn-BW Tswana1,tr-TR Turkish1,tk-TM Turkmen2,tw-01 Twi1,ug-01 Uighur2,uk-UA Ukrainian2,ur-PK Urdu2,ug-CN Uyghur2,uz-UZ Uzbek2,vi-VN Vietnamese1,vo-01 Volapük2,wa-BE Walloon1,cy-GB Welsh1,wo-01 Wolof2,xh-ZA Xhosa1,yi-01 Yiddish1,yo-NG Yoruba2,zu-ZA Zulu1,2,"
        Return entry
    End Function

End Module
