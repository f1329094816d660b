Option Strict Off
Option Explicit On

Imports System.IO.Compression

Partial Public Module FileEditorTools
    Public sVar As String = ""

    Public Sub downloadFile(ByVal theUri As String, ByVal theFile As String)
        ' Download errors are not caught here; readFileIntoString catches them.
        Using client As New System.Net.WebClient()
            client.DownloadFile(theUri, theFile)
        End Using
    End Sub

    ''' <summary>
    ''' localContent must hold a "&lt;!--WFN … NFW--&gt;" marker with the source path and chunks
    ''' framed as extractZipped writes them. All changes go to a copy named with the target
    ''' language.
    ''' </summary>
    Public Sub updateZipped(ByVal localContent As String)
        ' updates a compressed (zip, docx, etc) file with the contents of localContent
        ' I assume that the timing is perfect and that the user won't switch offline or online
        '   until the whole process terminates

        Dim chunkStart, chunkEnd As Integer
        Dim iStart As Integer
        Dim bStr As String = ""
        Dim strA As String = ""
        Dim originalFile As String = ""
        Dim translatedFile As String = ""
        Dim zipChunk As Integer
        Dim localChunk As String = ""

        ' remove all extra CRLFs before trying to extract the content of each chunk
        '   these will be reconstructed automatically later on
        ' It is important to remove them here, since the following cycle DOES NOT take into consideration
        '   the need to preserve them.
        localContent = localContent.Replace(vbCrLf, "")
        If InStr(localContent, vbCr) > 0 Then
            localContent = localContent.Replace(vbCr, "")
        End If
        If InStr(localContent, vbLf) > 0 Then
            localContent = localContent.Replace(vbLf, "")
        End If

        ' now get the original file name if there is any
        ' original file name might be present if the original file had to be changed before zipping
        '   the main reason is bug in .NET 4.6.1, as discused here https://stackoverflow.com/questions/42984908/get-exception-length-cannot-be-less-than-zero-when-open-zip-file-with-zip-fil/57326943#57326943
        '   that prevents the proper processing of zip/docx archives beyond a given size
        chunkStart = InStr(localContent, "<!--WFN")

        If chunkStart > 0 Then
            chunkEnd = InStr(chunkStart, localContent, "NFW-->")
        End If
        If chunkEnd > chunkStart And chunkStart > 0 Then
            ' get the original file name, then remove the chunk markers <!--WFN fileName NFW-->
            originalFile = Mid(localContent, chunkStart + 7, chunkEnd - chunkStart - 7)
            localContent = Mid(localContent, 1, chunkStart - 1) + Mid(localContent, chunkEnd + 6)
        End If

        ' An empty originalFile also fails this test, so text without the file name marker stops
        ' here with the second message.
        If Not fileExists(originalFile, False) Then
            ' original file (being modified) no longer present
            If Len(originalFile) > 1 Then
                bStr = "The original file was not found! Maybe it was moved, renamed, or deleted. Try again."
                bStr = bStr & "~~" & originalFile
            Else
                bStr = "The original file name was not found in~~" & fileName(fnNb, 0)
            End If
            WfMessageBox(bStr, vbOKOnly, "PlusTools")
            Exit Sub
        End If

        ' create a new docx file for the translated content by copying the original
        chunkEnd = InStrRev(originalFile, ".docx", -1, vbTextCompare)

        Try
            If chunkEnd > 0 Then
                ' For "report.docx" with target language "fr" this gives "report_fr.docx". The
                ' search is case-insensitive and takes the last ".docx". Any earlier file of that
                ' name is deleted before the copy.
                translatedFile = Mid(originalFile, 1, chunkEnd - 1) & "_" & flObject(fnNb).bTrgLng & Mid(originalFile, chunkEnd)
                fileExists(translatedFile, True)
                waitMilliSeconds(10, False)
                FileCopy(originalFile, translatedFile)
                waitMilliSeconds(10, False)
                originalFile = translatedFile
            Else
                WfMessageBox("There was an error creating the translated file name!", MsgBoxStyle.OkOnly, "PlusTools")
                Exit Sub
            End If
        Catch ex As Exception
            WfMessageBox("There was an error creating the translated file!~~" & translatedFile, vbOKOnly, "PlusTools")
            Exit Sub
        End Try

        ' build the progressbar form
        If Not justPreview Then
            busformReturn = -2
            Solnorix.showProgressBar("Saving translated file")
            busFormShown = True
        End If

        Try
            ' NOW update the zipped file's chunks (document.xml, endnotes.xml, etc) contents
            Using archive As IO.Compression.ZipArchive = IO.Compression.ZipFile.Open(originalFile, IO.Compression.ZipArchiveMode.Update)

                ' process every interesting chunk
                For zipChunk = 0 To 9

                    ' check if the chunk is present in the .xlf file
                    bStr = "<!--WFD" & xmlChunks(zipChunk, 1) & "DFW-->"
                    chunkStart = InStr(1, localContent, bStr, vbTextCompare)
                    chunkEnd = 0
                    If chunkStart > 0 Then
                        chunkEnd = InStr(chunkStart, localContent, "<!--WFEEFW-->")
                    End If
                    If chunkStart > 0 And chunkEnd > chunkStart Then

                        progressBarCaption = "Updating " & xmlChunks(zipChunk, 1) & " - "
                        refreshProgressBar(iStart, progressBarCaption)
                        ' Leaving the loop still disposes the archive, and that writes to disk the
                        ' chunks already replaced in this run.
                        If processFailedOrCancelled = True Then
                            Exit For
                        End If

                        ' chunk is also present in the .xlf
                        ' extract the content
                        bStr = Mid(localContent, chunkStart + bStr.Length, chunkEnd - chunkStart - bStr.Length)
                        ' Anything before the chunk's root element tag is dropped. The tag must be
                        ' followed by a space to match, and a match at position 1 leaves the text
                        ' as it is.
                        chunkStart = InStr(1, bStr, xmlChunks(zipChunk, 0) & " ", vbTextCompare)
                        If chunkStart > 1 Then bStr = Mid(bStr, chunkStart)

                        ' UPDATE the original content of the chunk
                        XLIFF_to_XML(bStr)

                        ' add the XML declaration
                        localChunk = "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?>" & vbCrLf
                        localChunk = localChunk & bStr

                        ' write localChunk to the zip archive file:

                        ' first, delete the old chunk from the zipfile
                        ' It had to be deleted because CreateEntryFromFile won't overwrite an existing file

                        translatedFile = "word/" & xmlChunks(zipChunk, 1) & ".xml"
                        Dim entry As IO.Compression.ZipArchiveEntry = archive.GetEntry(translatedFile)
                        If entry IsNot Nothing Then
                            entry.Delete()
                        End If

                        ' it's best to save the archive using a temporary file
                        ' with an existing file, CreateEntryFromFile() won't work if the file exists
                        strA = originalFile & ".tmp"

                        ' save the original file number and then switch to 9
                        chunkEnd = fnNb
                        fnNb = 9
                        fileName(fnNb, 0) = strA
                        ' isFileUTF8 and openWFSconnection also use 3 for UTF-8. A BOM size of 3
                        ' matches the three-byte UTF-8 byte order mark.
                        flObject(fnNb).bUnicode = 3
                        flObject(fnNb).bBomSize = 3

                        refreshProgressBar(0, "Deleting" & shortPathFile(fileName(fnNb, 0), 60) & " - ")

                        fileExists(fileName(fnNb, 0), True) ' delete any old references to the temp file

                        ' give the system some time to actually delete the file
                        waitMilliSeconds(10, True)

                        refreshProgressBar(0, "Saving" & shortPathFile(fileName(fnNb, 0), 60) & " - ")

                        ' it's more reliable to use the method for openwriting files reserved for internal use
                        openBinaryFile(True)
                        flObject(fnNb).bFileLenChars = 2 * Len(localChunk) ' needed to write text with Unicode characters

                        Dim writePosition As Long = 0 ' this variable has no meaning in writeBinaryText(), but ByRef requires a valid variable
                        writeBinaryText(writePosition, localChunk, False)
                        closeBinaryFile()

                        ' it was observed that the following instruction fails randomly on Windows systems
                        ' the reason is believed to be on the file system's side, therefore caching and delay go a long way to cure the issue

                        waitMilliSeconds(10, True)

                        refreshProgressBar(0, "Updating archive word/" & xmlChunks(zipChunk, 1) & ".xml - ")

                        archive.CreateEntryFromFile(fileName(fnNb, 0), "word/" & xmlChunks(zipChunk, 1) & ".xml")

                        ' give the system some time to actually do what was requested
                        waitMilliSeconds(10, True)

                        ' now delete the temp file
                        fileExists(fileName(fnNb, 0), True) ' delete the temp file
                        fileName(fnNb, 0) = ""

                        refreshProgressBar(0, "Done updating word/" & xmlChunks(zipChunk, 1) & ".xml - ")

                        fnNb = chunkEnd
                    End If
                Next zipChunk
            End Using
        Catch ex As Exception
            If fnNb = 9 Then
                closeBinaryFile()
                fnNb = chunkEnd
            End If
            processFailedOrCancelled = True
            MsgBox("There was an error accessing " & originalFile)
        End Try

        ' destroy the progressbar form
        If busFormShown Then
            busForm.Close()
            busFormShown = False
        End If

        ' unblock rest of PlusTools
        modelessFormRunning = 0
        blockEvents = False

        ' update ToolStripStatusLabel2.tag = translated file name, so that it's possible to reopen it with @F
        If processFailedOrCancelled = False Then Solnorix.ToolStripStatusLabel2.Tag = originalFile

        If Not processFailedOrCancelled And Not justPreview Then
            bStr = shortPathFile(originalFile, 80) & "~~is ready. It has a _" & flObject(fnNb).bTrgLng & " suffix."

            If isMacMode Then
                chunkStart = WfMessageBox(bStr, vbOKOnly, "PlusTools")
            Else
                bStr = bStr & "~~Click 'OK' to open the translated file, 'Cancel' to ignore."
                chunkStart = WfMessageBox(bStr, vbOKCancel, "PlusTools")
                If chunkStart = vbOK Then
                    ' The path is quoted so that a name with spaces reaches Explorer as one
                    ' argument.
                    Call System.Diagnostics.Process.Start("explorer.exe", """" & originalFile & """")
                End If
            End If
        End If

        ' reset processFailedOrCancelled
        processFailedOrCancelled = False ' to restore operation, if this wasn't a real error

    End Sub ' updateZipped


    ''' <summary>
    ''' The exchange file's full name is returned through xliffFileName.
    ''' </summary>
    Public Sub extractZipped(ByVal zipPathName As String, ByRef xliffFileName As String)
        ' extracts relevant parts (chunks) of document from a zipped file:
        ' BODY or CONTENT or whatever the archive holds (.docx in OpenXML, content.xml in ODF and OpenOffice)
        ' PLUS relevant HEADER and FOOTER parts (usually header.xml, headerxx.xml, footer.xml, footerxx.xml)
        ' zipChunk = an array with the names holding the info of the chunks to be processed
        Dim zipChunk As Integer
        Dim srcFile As String
        Dim bStr As String = ""
        Dim nbrParts As Integer
        Dim aliFile As String = ""
        Dim mtPointer As Integer

        busformReturn = -2
        Solnorix.showProgressBar("Extracting content") ' also reset processFailedOrCancelled
        busForm.ProgressBar1.Maximum = 100
        busFormShown = True

        originalDocToMT = ""
        originalDocPtTags = ""
        mtPointer = 0

        ' For every usable MT channel with pretranslation on, the file named by makeAliFileName is
        ' deleted.
        While nextUsableMT(mtPointer)
            mtChannel = mtPointer
            targetDocAfterMT = ""
            getMTparameters()
            If mtIsActive And catPretranslateOnOpen Then
                ' pretranslations are used
                aliFile = makeAliFileName(fileName(fnNb, 0))
                fileExists(aliFile, True)
            End If
            mtPointer = mtPointer + 1
        End While

        srcFile = zipPathName
        ' Only the bare file name is kept, and it is placed in applicationDir. "C:\docs\a.docx"
        ' gives applicationDir & "a.docx", and the exchange file becomes "a.docx.ptxlf". Without a
        ' separator the name is used as given.
        mtPointer = InStrRev(srcFile, folderSeparator, -1, vbBinaryCompare)
        If mtPointer > 0 Then
            srcFile = applicationDir & Mid(srcFile, mtPointer + 1)
        End If

        ' the file that receives the extracted parts inherets the original file's name
        xliffFileName = srcFile & ".ptxlf"
        ' The exchange file is recreated empty through slot 9 with UTF-8 settings and closed at
        ' once, and chunks are then appended with File.AppendAllText. Meanwhile mtPointer holds
        ' the caller's file number.
        fileExists(xliffFileName, True)
        waitMilliSeconds(10, False)
        mtPointer = fnNb
        fnNb = 9
        fileName(fnNb, 0) = xliffFileName
        flObject(9).bUnicode = 3
        flObject(fnNb).bBomSize = 3
        flObject(9).bSourceLang = flObject(mtPointer).bSourceLang
        flObject(9).bTargetLang = flObject(mtPointer).bTargetLang
        openBinaryFile(True)

        ' give the system some time to actually do what was requested
        waitMilliSeconds(10, False)
        closeBinaryFile()
        fnNb = mtPointer

        ' attention!!! each chunk written to the .ptxlf file gets a header and a footer
        '   the header is <!--WFD & xmlChunks(0, 1) & DFW-->
        '   the footer is <!--WFEEFW-->
        docId = 1
        docParId = 1

        ' srcFile = full path and file name for the zipped file (usually docx, xlsx, etc ...)
        bStr = Replace(xliffFileName, ".ptxlf", ".tmp", 1, -1, vbTextCompare)
        Try
            Using archive As IO.Compression.ZipArchive = IO.Compression.ZipFile.Open(zipPathName, IO.Compression.ZipArchiveMode.Read)

                For zipChunk = 0 To 9

                    Dim entry As IO.Compression.ZipArchiveEntry = archive.GetEntry("word/" & xmlChunks(zipChunk, 1) & ".xml")
                    If entry IsNot Nothing Then
                        ' entry exists, extract it to a temp file NOW!
                        fileExists(bStr, True)
                        waitMilliSeconds(10, False)

                        entry.ExtractToFile(bStr)

                        waitMilliSeconds(10, False)
                        srcFile = IO.File.ReadAllText(bStr)
                        ' The XML declaration is dropped, up to its closing '>', before the chunk
                        ' goes into the .ptxlf. updateZipped writes a fresh UTF-8 declaration when
                        ' the chunk is put back. Content without a declaration is kept whole.
                        mtPointer = InStr(srcFile, "<?xml", vbBinaryCompare)
                        If mtPointer > 0 Then
                            mtPointer = InStr(mtPointer, srcFile, ">", vbBinaryCompare)
                            If mtPointer > 0 Then
                                srcFile = Mid(srcFile, mtPointer + 1)
                            End If
                        End If

                        ' srcFile = content extracted from archive's chunk = the source XML that has to be translated
                        If Len(srcFile) > 0 Then
                            XML_to_XLIFF(srcFile, zipChunk, zipPathName)
                            ' updateZipped searches for exactly these header and footer markers. A
                            ' chunk missing either one is left unchanged in the translated copy.
                            srcFile = "<!--WFD" & xmlChunks(zipChunk, 1) & "DFW-->" & vbCrLf & srcFile & vbCrLf
                            srcFile = srcFile & "<!--WFEEFW-->" & vbCrLf

                            ' add the xml chunk to the .xlf file
                            System.IO.File.AppendAllText(xliffFileName, srcFile)
                        End If
                    End If

                Next zipChunk

                archive.Dispose()

            End Using

            ' we now have the XLIFF file ready, with all relevant chunks pretranslated if needed
            If catPretranslateOnOpen Then
                ' nbrParts remembers catMTOneByOne as 1 or 0 before the minimal-setup rule may
                ' clear it. The value is put back after pretranslation.
                If catMTOneByOne = True Then
                    nbrParts = 1
                Else
                    nbrParts = 0
                End If
                If catMinimalSetup And catMinimalMTOneByOne = False Then
                    catMTOneByOne = False
                End If
                If busFormShown Then
                    busForm.Label1.Text = "Pretranslating"
                    busForm.ProgressBar1.Maximum = 100
                End If

                ' MT of big files in one shot seems to be a lot more effective when multiple spaces are compressed to one space
                StripMultipleSpaces(originalDocToMT)

                mtPointer = 0
                If nextUsableMT(mtPointer) And mtIsActive And catPretranslateOnOpen Then
                    ' needs at least one suitable MT plugin to be available
                    ' copy the appropriate MT string and parameters to channel 20 = ptExport
                    mtProperties(20) = mtProperties(mtPointer)
                    mtChannel = 20
                    getMTparameters()

                    sourceChunkToMT = ""
                    If Len(originalDocToMT) > 0 Then
                        ' send what has been collected in originalDocToMT to MT
                        preMachineTranslate(True)
                        preMachineTranslate(True)
                    End If
                End If
                catMTOneByOne = (nbrParts = 1)
            End If
        Catch ex As Exception
            WfMessageBox("There was an error reading the DOCX file!~~Maybe it's locked by another application.", vbOKOnly, "PlusTools")
        End Try

        ' destroy the progressbar form
        If busFormShown Then
            busForm.Close()
            busFormShown = False
        End If

        ' update the message column
        Solnorix.ToolStripStatusLabel1.Text = "Converting from DOCX OpenXML to XLIFF (100%)"
        ' bStr holds the temp file name from before the archive is opened until here, so it must
        ' not be reused in between. The last extracted chunk is removed here even after an error.
        fileExists(bStr, True)
    End Sub ' extractZipped

    Public Sub httpClientDispose(ByVal thisChannel As Integer)
        If flObject(thisChannel).bHttpClient Is Nothing Then Exit Sub

        Try
            ' Pending requests are cancelled before the client is disposed.
            flObject(thisChannel).bHttpClient.CancelPendingRequests()
            If flObject(thisChannel).bHttpClient IsNot Nothing Then flObject(thisChannel).bHttpClient.Dispose()
        Catch ex As Exception
            If isDebugger Then Debugger.Break()
        End Try

        ' Cleared even when cancelling or disposing threw, so a second call returns at once.
        flObject(thisChannel).bHttpClient = Nothing
    End Sub


    Public Function fileExists(ByVal pathFile As String, ByVal killFile As Boolean) As Boolean
        ' INPUT a path\file
        ' OUTPUT: if kill = TRUE, then check and delete; otherwise, just return True/False
        Dim chunkPointer As Integer
        Dim bStr As Boolean = False

        ' A URL containing "@" is reported as existing without any check and is never deleted.
        If InStr(pathFile, "://") > 0 And InStr(pathFile, "@") > 0 Then
            Return True
        End If

        ' I think this catches an invalid UNC file name
        If InStr(pathFile, "\\\") > 0 Then Return False

        For chunkPointer = 1 To 7
            If InStr(pathFile, Mid("<>[];,""", chunkPointer), vbTextCompare) > 0 Then Return False
        Next chunkPointer

        ' An exception from an invalid path leaves the result False.
        Try
            bStr = IO.File.Exists(pathFile)
        Catch ex As Exception
            ' this happens when there are invalid characters in pathFile
            ' like [, ], <, >, ", :
        End Try

        If bStr Then
            If killFile Then
                Try
                    IO.File.Delete(pathFile)
                Catch ex As Exception
                    If isDebugger Then MsgBox("Could not delete " & pathFile)
                End Try
            End If
            ' The result reports that the file existed, also when the delete failed.
            Return True
        Else
            Return False
        End If

    End Function ' fileExists()

    Public Sub readFileIntoString(ByVal theFileName As String, ByRef theString As String, Optional ByVal theURI As String = "")
        ' reads a text file into a single string so that it can be processed in one fell swoop
        ' this may take less time and is far more efficient
        Dim CRLFcount, chunkPointer As Integer
        Dim aStr As String = ""
        Dim downloadPointer As Integer = 0

        If isDebugger Then debugReport("LOADING TEXT FILE: " & theFileName, "")

        ' downloadPointer: up to 2 attemtps to retrieve a file
        While downloadPointer < 2
            If theString = Nothing Then theString = ""
            If Not fileExists(theFileName, False) Then
                If isDebugger Then debugReport("FILE NOT FOUND!", "")
                theString = ""
                If theURI.Length > 0 Then
                    GoTo tryDownload
                Else
                    Exit Sub
                End If
            End If

            ' file exists
            Try
                ' Encoding.Default is the system ANSI code page on .NET Framework. A byte order
                ' mark in the file still takes precedence over it.
                Using xRead As New System.IO.StreamReader(theFileName, System.Text.Encoding.Default)
                    theString = xRead.ReadToEnd()
                    ' Close the xRead nonetheless
                    xRead.Close()
                    xRead.Dispose()    ' kill it when done
                End Using
            Catch ex As Exception
                theString = ""
                If isDebugger Then alertException("closeBinaryFile", ex.ToString) ' VERBOSE
            End Try

            If isDebugger Then
                aStr = "TEXT FILE LOADED. Size: " & Str(Int(Len(theString) / 1024)) & " Kbytes"
                debugReport(aStr, "")
            End If

            ' Sanity check: a valid file must have at least 4 \r\n at the beginning
            CRLFcount = InStr(4, theString, vbLf, vbBinaryCompare)
            chunkPointer = 0
            While CRLFcount > 0 And chunkPointer < 4
                chunkPointer = chunkPointer + 1
                If Mid(theString, CRLFcount - 1, 1) = vbCr Then
                    CRLFcount = InStr(CRLFcount + 1, theString, vbLf, vbBinaryCompare)
                    Continue While
                End If

                ' invalid file, try to fix it
                theString = Replace(theString, vbLf, vbCrLf)
                theString = Replace(theString, vbCr & vbCr, vbCr)
                Exit While
            End While

            Exit Sub

tryDownload:
            Try
                aStr = theFileName
                ' Only the file name is appended to theURI, so theURI has to end with its own
                ' separator.
                CRLFcount = InStrRev(theFileName, folderSeparator, -1, vbBinaryCompare)
                If CRLFcount > 0 Then aStr = Mid(aStr, CRLFcount + 1)
                downloadFile(theURI & aStr, theFileName)
                downloadPointer = downloadPointer + 1
            Catch ex As Exception
                WfMessageBox(theURI & aStr & vbCrLf & "~~could not be downloaded." & _
                    "~~This download only happens once, and is part of the installation. " & _
                    "Once that is done, +Tools operates online.", vbOKOnly, "PlusTools")
                downloadPointer = downloadPointer + 1
            End Try

        End While ' downloadPointer < 2

    End Sub

    Public Sub writeStringIntoFile(ByVal theFileName As String, ByRef theString As String)
        ' (theFileName As string, ByRef theString as String)
        ' writes a string into a text file
        Dim savePointer As Integer

        ' The caller's file number and the variables kept by pushFileVariables(6, False) are saved
        ' here and restored at the end, around the borrowed slot 9.
        savePointer = fnNb
        pushFileVariables(6, False)

        fnNb = 9
        fnPtr(fnNb, 3) = 0
        closeBinaryFile()
        ' An existing file is deleted, so the write starts from an empty file.
        fileExists(theFileName, True)
        fileName(fnNb, 0) = theFileName

        flObject(fnNb).bUnicode = 2
        flObject(fnNb).bStatus = 0

        openBinaryFile(True)

        flObject(fnNb).bUnicode = 2
        Dim writePosition As Long = 0 ' writeBinaryText needs a LONG as first argument
        writeBinaryText(writePosition, theString, False)
        closeBinaryFile()
        fileName(fnNb, 0) = ""
        fnNb = savePointer
        popFileVariables(6, False)
    End Sub

    Public Function getFileNumberToDisk() As Integer
        ' A current file whose fnPtr(…, 3) is 5 is written through slot 21 instead.
        If fnPtr(fnNb, 3) = 5 Then
            Return 21
        Else
            Return fnNb
        End If
    End Function

    Public Sub openWFSconnection()
        ' open the WFS file
        Dim chunkPointer As Integer
        Dim tempString As String
        Dim savedGridBlock, savedGridBusy As Boolean

        tempString = ""
        ' prevent callback from XML_gridFromLoader to reenter here
        savedGridBlock = blockEvents
        savedGridBusy = isGridBusy

        If isEscape Or isQuit Then Exit Sub
        blockEvents = True
        isGridBusy = True

        mtChannel = getFileNumberToDisk()
        If connectWFR() Then
            fileDetails(mtChannel) = ""
            fileBlockSize = 10001
            ' get all necessary data from the Solnorix server
            flObject(mtChannel).bFileLenChars = 0
            flObject(mtChannel).bUnicode = 2
            getServerCounters(tempString)
            If flObject(mtChannel).bFileLenChars < 1 Then
                ' main file connection failed, try a simple connection
                httpHelp(fileURL, mtChannel)
                tempString = "A"
            End If
            If tempString.Length < 3 Then
                If tempString.Length < 1 Then
                    MsgBox("The connection failed")
                End If
                ' failed connection
                flObject(mtChannel).bHttpClient = Nothing
                flObject(mtChannel).bStatus = -2
            Else
                ' must adjust UNICODE/UNICODELE to either UNICODE or UNICODEBE
                If InStr(1, tempString, "UTF-8", vbTextCompare) > 0 Then
                    tempString = Replace(tempString, "UTF-8", "UTF8", 1, -1, vbTextCompare)
                End If
                If fnPtr(mtChannel, 3) = 7 Then
                    ' searching for loFileFormat= to get Unicode params in the WFC header in PlusTools
                    chunkPointer = InStr(1, tempString, "loFileFormat=", vbTextCompare)
                    If chunkPointer = 0 Then
                        chunkPointer = InStr(1, tempString, "TMFileFormat=", vbTextCompare)
                    End If
                Else
                    ' searching for TMFileFormat= to get Unicode params in the WFC/TXT header in Solnorix Pro
                    chunkPointer = InStr(1, tempString, "TMFileFormat=", vbTextCompare)
                    If chunkPointer = 0 Then
                        chunkPointer = InStr(1, tempString, "loFileFormat=", vbTextCompare)
                    End If
                End If
                If chunkPointer > 0 Then
                    ' Both keys are 13 characters long, so adding 12 puts chunkPointer on the '='.
                    ' The 19- and 9-character windows below start there.
                    chunkPointer = chunkPointer + 12
                End If

                If chunkPointer = 0 Then
                    ' pre v4.1 Solnorix connections, or failed connection
                    If InStr(1, tempString, "IsUnicode=1", vbTextCompare) > 0 Then
                        ' The Mid statement replaces only as many characters as the new text has,
                        ' up to 9. "ANSI" overwrites the first 4 characters and "UNICODEBE" the
                        ' first 9. When several IsUnicode values are present the later test wins,
                        ' and chunkPointer = 1 makes the checks below read from the start of the
                        ' string.
                        Mid(tempString, 1, 9) = "ANSI"
                        chunkPointer = 1
                    End If
                    If InStr(1, tempString, "IsUnicode=2", vbTextCompare) > 0 Then
                        Mid(tempString, 1, 9) = "UNICODE"
                        chunkPointer = 1
                    End If
                    If InStr(1, tempString, "IsUnicode=3", vbTextCompare) > 0 Then
                        Mid(tempString, 1, 9) = "UNICODEBE"
                        chunkPointer = 1
                    End If
                    If InStr(1, tempString, "IsUnicode=4", vbTextCompare) > 0 Then
                        Mid(tempString, 1, 9) = "UTF8"
                        chunkPointer = 1
                    End If
                End If

                If chunkPointer = 0 Then
                    chunkPointer = 1
                    Mid(tempString, 1, 9) = "UNICODE"
                End If

                If chunkPointer > 0 Then
                    ' Later tests override earlier ones, so a window holding both "ANSI" and
                    ' "UTF8" ends as 3. The text compare also lets "UNICODEBE" match "Unicode",
                    ' which gives 2.
                    If InStr(1, Mid(tempString, chunkPointer, 19), "ANSI", vbTextCompare) > 0 Then
                        flObject(mtChannel).bUnicode = 1
                    End If
                    If InStr(1, Mid(tempString, chunkPointer, 19), "Unicode", vbTextCompare) + InStr(1, Mid(tempString, chunkPointer, 9), "16", vbTextCompare) > 0 Then
                        flObject(mtChannel).bUnicode = 2
                    End If
                    If InStr(1, Mid(tempString, chunkPointer, 19), "UTF8", vbTextCompare) + InStr(1, Mid(tempString, chunkPointer, 9), "UTF-8", vbTextCompare) > 0 Then
                        flObject(mtChannel).bUnicode = 3
                    End If
                End If
                fileDetails(mtChannel) = tempString ' this forces the reading of the file

                ' adjust file lengths for Unicode files
                If flObject(mtChannel).bUnicode = 2 Then
                    ' Converts the byte count to characters. CLng rounds half to even, so 2000
                    ' becomes 1000 and 2001 (1000.5) also becomes 1000.
                    flObject(mtChannel).bFileLenChars = CLng(flObject(mtChannel).bFileLenChars / 2)
                End If

                ' set the gridbox
                If fnPtr(mtChannel, 3) <> 5 Then
                    If fnPtr(mtChannel, 3) = 7 Then
                        nbrColumns(mtChannel) = 6
                    Else
                        nbrColumns(mtChannel) = 11
                    End If

                    For chunkPointer = 0 To 6
                        nCol(mtChannel, chunkPointer) = ""
                    Next chunkPointer
                End If
            End If
        End If

        blockEvents = savedGridBlock
        isGridBusy = savedGridBusy

        ' These are set even after a failed connection.
        savedEOF = flObject(mtChannel).bFileLenChars
        savedGridCntLines = fnPtr(mtChannel, 7)
    End Sub

    Public Sub isFileUTF8()
        ' verify if a file in read all text format is in UTF-8, without changing the file's pointer
        ' three tests are run:
        '   encoding="UTF-8" found in header
        '   UTF-8 on/off switches found in header
        '   00 byte not present

        ' attempt auto-detection of UTF-8 w/o BOM for non-UNICODE files
        Dim wastedBytes As Long
        Dim encodingScheme As String = ""
        Dim bigChunk As Boolean
        Dim readLimit, chunkPointer, chunkStart, chunkEnd As Integer

        wastedBytes = flObject(fnNb).bStream.Length
        fileDetails(1) = "ANSI"

        ' bUnicode changes only for files under 20 bytes and on a positive detection. Otherwise it
        ' keeps the caller's value, while fileDetails(1) reads "ANSI".
        If wastedBytes < 20 Then
            ' too short to be an XML file
            flObject(fnNb).bUnicode = 1
            Exit Sub ' no routes from here
        End If

        ' test 1: look for an XML encoding declaration, chunk by chunk
        ' initial chunk size is 120 Kbytes
        ' init the counters
        chunkPointer = 0
        ' Reading starts at offset 3, past the first three bytes.
        wastedBytes = 3 ' salting with file's first 3 bytes
        readLimit = 120000
        ' At most 50 chunks of 120000 bytes are examined, about 6 MB. Past that, nothing more is
        ' tested.
        While chunkPointer < 50
            ' new chunks till end of file
            flObject(fnNb).bRead.BaseStream.Seek(wastedBytes, System.IO.SeekOrigin.Begin)
            ' The last chunk stops 2 bytes short of the end. For a 200000-byte file read from
            ' offset 120003, readLimit becomes 200000 - 120003 - 2 = 79995.
            If wastedBytes + readLimit > flObject(fnNb).bStream.Length Then
                readLimit = CInt(flObject(fnNb).bStream.Length - wastedBytes - 2)
                bigChunk = True
            End If
            If readLimit < 1 Then readLimit = 1
            encodingScheme = System.Text.Encoding.GetEncoding(28591).GetString(flObject(fnNb).bRead.ReadBytes(readLimit))

            ' chunkStart, chunkEnd = markers for the <?xml version=="1.0" encoding="UTF-8"?>
            chunkStart = InStr(encodingScheme, "ml versio", vbBinaryCompare)
            chunkEnd = 0

            ' did not find an <?xml ...> declaration (present in ODF content.xml, sometimes in settings.xml
            If chunkStart = 0 Then chunkStart = InStr(encodingScheme, "<xml ", vbBinaryCompare)
            If chunkStart > 0 Then chunkStart = InStr(chunkStart, encodingScheme, "encoding", vbTextCompare)

            ' encoding="UTF-8" puts the UTF-8 marker) in the first 15 characters
            If chunkStart > 0 Then
                chunkEnd = InStr(chunkStart, encodingScheme, "UTF-8", vbTextCompare)
            Else
                chunkEnd = 0
            End If
            If chunkEnd = 0 And chunkStart > 0 Then
                ' 1-insufficient reading
                ' 2-processing some other kinds of files
                chunkEnd = InStr(chunkStart, encodingScheme, "UTF8", vbTextCompare)
            End If

            ' A "UTF-8" or "UTF8" name counts only if it begins within 15 characters after
            ' "encoding".
            If chunkEnd > 0 And chunkEnd > chunkStart And chunkEnd < chunkStart + 15 Then
                flObject(fnNb).bUnicode = 3
                fileDetails(1) = "UTF-8"
                Exit Sub ' no need to process the remainder of the file
            End If

            If isStringUTF8(encodingScheme) = True Then
                flObject(fnNb).bUnicode = 3
                fileDetails(1) = "UTF-8"
                Exit Sub ' no need to process the remainder of the file
            End If

            ' check if we've reached the file end:
            If bigChunk Or wastedBytes + readLimit > flObject(fnNb).bStream.Length Then
                Exit Sub
            End If
            wastedBytes = wastedBytes + readLimit
            chunkPointer = chunkPointer + 1
        End While

    End Sub ' isFileUTF8


    Private Function IsFileOpen(ByVal file As IO.FileInfo) As Boolean
        Dim stream As IO.FileStream = Nothing

        ' The module's own open handle is closed first, so it cannot be taken for another
        ' process's lock.
        If flObject(fnNb).bStatus > 0 Then
            ' close the file if open
            closeBinaryFile()
        End If

        Try
            ' FileShare.None asks for exclusive access. An IOException marks the file busy and
            ' sets bStatus to -2, while other exceptions fall through to False.
            stream = file.Open(IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
            stream.Close()
        Catch ex As Exception
            If TypeOf ex Is IO.IOException Then
                flObject(fnNb).bStatus = -2
                ' file seems locked as its contents are being updated by another process
                If stream IsNot Nothing Then
                    stream.Close()
                    stream = Nothing
                End If
                Return True
            End If
        End Try

        Return False
    End Function ' IsFileOpen()

End Module
