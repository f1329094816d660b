Imports System.Net

''' <summary>
''' The "Test" button of filterTest "setupMT": the engine of mtChannel, as buildMT has just rebuilt it.
''' </summary>
Public Module MachineTranslation

    ''' <summary>
    ''' Sends catTestSentence through the program's MT client on mtChannel on a fresh connection, waits for
    ''' the reply (or the client's failure, at most 16 s) and shows the request, the raw reply and the
    ''' translation in tmCompanion mode "HTTP_Error". An engine that does not answer is reported there.
    ''' </summary>
    Public Sub testMT()
        Dim waited As Stopwatch = Stopwatch.StartNew()
        Dim oldStatus As Integer = MTstatus(mtChannel)
        Dim translation As String = ""
        Dim request As String
        If Len(catTestSentence) < 2 Then catTestSentence = "Hello world, this is a test of the machine translation."
        If Len(flObject(fnNb).bSourceLang) < 2 Then flObject(fnNb).bSourceLang = userSourceLang
        If Len(flObject(fnNb).bTargetLang) < 2 Then flObject(fnNb).bTargetLang = userTargetLang

        ' The definition is parsed again and the client rebuilt, so edited headers apply and an earlier
        ' failure (bStatus -2) does not swallow this reply.
        httpClientDispose(mtChannel)
        If flObject(mtChannel).bStatus = -2 Then flObject(mtChannel).bStatus = 0
        flObject(mtChannel).bDataReturn = Nothing : flObject(mtChannel).bPreviousHeader = ""
        mtProperties(mtChannel).mtUrl = "" : mtProperties(mtChannel).mtName = ""
        mtProperties(22).mtUrl = "" : mtProperties(22).mtPost = "" : mtProperties(22).mtHeader = ""
        newTargetRaw = ""
        getMTparameters()
        sendMachineTranslate(prepareTagsForMT(catTestSentence))
        Do While flObject(mtChannel).bDataReturn Is Nothing And flObject(mtChannel).bStatus > -2 And waited.ElapsedMilliseconds < 16000
            waitMilliSeconds(100, False)
        Loop
        If flObject(mtChannel).bDataReturn IsNot Nothing Then translation = getMachineTranslate()
        MTstatus(mtChannel) = oldStatus

        request = "URL: " & mtProperties(22).mtUrl
        If mtProperties(22).mtHeader.Length > 0 Then request &= "~Request headers: " & mtProperties(22).mtHeader
        If mtProperties(22).mtPost.Length > 0 Then request &= "~POST: " & mtProperties(22).mtPost
        If Len(mtProperties(mtChannel).mtApiKey) > 2 Then request = Replace(request, mtProperties(mtChannel).mtApiKey, "***")
        thisEntry = WebUtility.HtmlEncode(request & "~~Sent: " & catTestSentence) & "~~"
        If translation.Trim.Length > 0 Then
            thisEntry &= WebUtility.HtmlEncode("Reply: " & newTargetRaw & "~~Translation: " & translation)
        Else
            thisEntry &= "<b>" & WebUtility.HtmlEncode(mtProperties(mtChannel).mtName & " did not answer with a translation" _
                & If(newTargetRaw.Length > 0, ": " & newTargetRaw, ".")) & "</b>~Check the URL, the headers, the POST data and the API key."
        End If

        busFormDialogName = "HTTP_Error"
        blockEvents = False
        If tmCompanion.Visible Then tmCompanion.tmFormRefresh() Else tmCompanion.Show()
    End Sub
End Module
