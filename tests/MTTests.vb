Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

' Starts the MT stand-in (stubs/MtServer, built here if needed) on a free port of 127.0.0.1 for the MT tests,
' and ends that process (by its id) when they are done.
Public Class MtStandIn
    Implements IDisposable
    Public ReadOnly Port As Integer
    Private ReadOnly server As Process

    Public Sub New()
        Me.New(0)
    End Sub

    ' On this port, as a server that comes back where it was (0: a free one).
    Friend Sub New(ByVal atPort As Integer)
        ' Walks up from the test binaries' folder, one parent at a time, until a folder holding
        ' stubs/MtServer turns up. Above the root Parent is Nothing, so a tree without that folder
        ' ends in an exception rather than an endless loop.
        Dim dir As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until Directory.Exists(Path.Combine(dir.FullName, "stubs", "MtServer"))
            dir = dir.Parent
        Loop
        Dim project As String = Path.Combine(dir.FullName, "stubs", "MtServer")
        ' The executable is looked for where a Debug build for net48 puts it. Only that path
        ' decides whether a build is needed.
        Dim exe As String = Path.Combine(project, "bin", "Debug", "net48", "MtServer.exe")
        ' The build runs only when that executable is missing, and the constructor waits for it to
        ' end. An existing executable is started as it is, even if the project has changed since
        ' it was built.
        If Not File.Exists(exe) Then Process.Start(New ProcessStartInfo("dotnet", "build -v q """ & project & """") With {.UseShellExecute = False}).WaitForExit()
        Port = If(atPort = 0, FreePort(), atPort)
        ' The port is passed as the only argument after the quoted path. UseShellExecute must be
        ' False for the redirection to be allowed.
        server = Process.Start(New ProcessStartInfo("mono", """" & exe & """ " & Port) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Blocks until the server prints its first line, so the constructor returns only after the
        ' process has written output. A test's first request then does not race the server's
        ' start.
        server.StandardOutput.ReadLine()
    End Sub

    ''' <summary>A port of 127.0.0.1 that was just free: nothing listens there.</summary>
    Public Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    ''' <summary>An MT_Web definition that points the program at the stand-in.</summary>
    Public Function Definition(Optional ByVal port As Integer = 0) As String
        If port = 0 Then port = Me.Port
        Return "[id=ST:Stand-in MT][active=yes][url=http://127.0.0.1:" & port & "/translate?sl={sl}&tl={tl}&json=translatedText&q={ss}][json=translatedText][key=]"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only a running process is killed. A server that already ended is left as it is, since
        ' Kill on an exited process throws.
        If Not server.HasExited Then server.Kill()
    End Sub
End Class

''' <summary>
''' Every test starts the program, works inside UiThread.Run and calls closeAndRestore in Finally.
''' The ini and the MT settings one test changes are therefore put back before the next test starts.
''' </summary>
Public Class MTTests
    Implements IClassFixture(Of MtStandIn)
    Private ReadOnly mt As MtStandIn

    Public Sub New(ByVal standIn As MtStandIn)
        mt = standIn
    End Sub

    ' The program's multi-purpose dialog, its default instance as the program reaches it.
    Private ReadOnly Property dlg As filterTest
        Get
            ' The default form instance the program reaches through My.Forms. Controls set here
            ' are the ones the program's own code reads.
            Return Global.PlusTools.My.MyProject.Forms.filterTest
        End Get
    End Property

    ' A new start, as a new process of the program begins it: the quit flags of the last close are cleared.
    Private Shared Sub startFresh()
        ' The ini is read on the UI thread after the program has started, and kept for
        ' closeAndRestore. Nothing in iniKept means no ini file existed at that point.
        UiThread.StartProgram()
        UiThread.Run(Sub() iniKept = If(File.Exists(iniPathFile), File.ReadAllText(iniPathFile), Nothing))
    End Sub
    Private Shared iniKept As String

    ' Closes the program and puts its ini back as the test found it (the engines and MT switches set here).
    Private Shared Sub closeAndRestore()
        ' The program is closed before the ini is written back. Anything the close writes to the
        ' ini is therefore replaced by the kept text, or the file is deleted if there was none.
        UiThread.CloseProgram()
        UiThread.Run(Sub()
                         If iniKept Is Nothing Then File.Delete(iniPathFile) Else File.WriteAllText(iniPathFile, iniKept)
                     End Sub)
    End Sub

    ' Languages of the current tab, MT engine 1 = the stand-in (or a dead port), user MT on, as the settings leave them.
    Private Sub useEngine(ByVal definition As String)
        ' Both the long codes (en-US, fr-FR) and the short ones (en, fr) of the current tab are
        ' set. The requests then carry English to French, which the assertions' French answers
        ' rely on.
        flObject(fnNb).bSourceLang = "en-US" : flObject(fnNb).bTargetLang = "fr-FR"
        flObject(fnNb).bSrcLng = "en" : flObject(fnNb).bTrgLng = "fr"
        ' Engine slot 0 gets the definition, and its URL and name are emptied. Each test then
        ' starts slot 0 from the definition alone.
        mtProperties(0).mtDef = definition
        mtProperties(0).mtUrl = "" : mtProperties(0).mtName = ""
        ' The status of tab 0 and the HTTP client of engine 0 are reset on every call. The header
        ' test relies on this when it switches slot 0 to its own listener.
        flObject(0).bStatus = 0 : httpClientDispose(0)
        ' User MT is turned on, and the minimal setup, models and auto mode are turned off. The
        ' request is then made through engine 1 as the settings name it.
        userUsesMT = True : catMinimalSetup = False : catModels = 0 : autoMode = 0
        mtChannel = 0
    End Sub

    <Fact>
    Public Sub SegmentGetsItsMtSuggestionFromTheStandIn()
        startFresh()
        Try
            UiThread.Run(Sub()
                             useEngine(mt.Definition())
                             ' The sentence holds an inline tag between lessThan and moreThan. The
                             ' expected answer has the tag at the same place, so the round trip
                             ' must keep it untouched.
                             sourceAsSeenInBrowser = "The red " & lessThan & "1" & moreThan & "cat is in the house."
                             ' The suggestion, the prepared source and the fetch count of slot 0
                             ' are emptied, and its status is set to 1. The assertion then reads
                             ' only what this request writes.
                             mtTUs(0) = "" : mtSourcePreppedForMT = "" : MTstatus(0) = 1 : MTfetches(0) = 0
                             ' As leverageUnit does: send on every usable engine, then wait for the reply.
                             Dim h As Integer = 0
                             ' Starting from h = 0, the test expects nextUsableMT to find a usable
                             ' engine. h is then the slot waitForMT waits on.
                             Assert.True(catTool.nextUsableMT(h))
                             catTool.doMachineTranslate(False, False)
                             catTool.waitForMT(h, 0)
                             ' The reply is split on tabs and its first field compared. That field
                             ' is MT, the engine id ST from the definition, and the translation
                             ' with the tag in place.
                             Assert.Equal("MT ST Le rouge " & lessThan & "1" & moreThan & "chat est dans le maison.", Split(mtTUs(0), vbTab)(0))
                         End Sub)
        Finally
            closeAndRestore()
        End Try
    End Sub

    <Fact>
    Public Sub EngineThatDoesNotAnswerGivesTheProgramsError()
        ' Taken before the program starts and never listened on. The engine's URL therefore leads
        ' nowhere.
        Dim deadPort As Integer = MtStandIn.FreePort()
        startFresh()
        Try
            ' Timed from before the request, so the 15-second bound below covers sending, waiting
            ' and the error question together.
            Dim took As Stopwatch = Stopwatch.StartNew()
            ' No is queued before the run for the question the failure brings up. The run does not
            ' stay on a modal dialog.
            UiThread.Answer("No")
            UiThread.Run(Sub()
                             useEngine(mt.Definition(deadPort))
                             sourceAsSeenInBrowser = "The red cat." : mtTUs(0) = "" : mtSourcePreppedForMT = "" : MTstatus(0) = 1 : MTfetches(0) = 0
                             catTool.doMachineTranslate(False, False)
                             catTool.waitForMT(0, 0)
                             ' A dead engine leaves slot 0 without a suggestion.
                             Assert.Equal("", mtTUs(0))
                         End Sub)
            ' Checked after Run has returned, so the time includes the whole failing exchange on
            ' the UI thread.
            Assert.True(took.Elapsed.TotalSeconds < 15)
            ' The program's own wording is searched among the texts of the dialogs shown during
            ' the test.
            Assert.Contains(UiThread.DialogTexts, Function(t) t.Contains("takes a long time to respond"))
        Finally
            closeAndRestore()
        End Try
    End Sub

    ' The clipboard dialog (F9) with this engine as the minimal setup's, translating a sentence with its button.
    Private Sub clipTranslate(ByVal definition As String)
        useEngine(definition)
        ' catFreeMTidx 0 points the minimal setup at slot 0, which useEngine has just filled.
        ' catMinimalUsesMT lets that setup use it.
        catFreeMTidx = 0 : catMinimalUsesMT = True
        ' Every test of this dialog sets filterDialog before Show, naming the role the dialog is
        ' shown in.
        filterDialog = "clipTranslate"
        dlg.Show()
        dlg.TextBox1.Text = "Thank you for the new book."
        ' Button1 sends the sentence in TextBox1. Callers read the answer from TextBox2.
        dlg.Button1.PerformClick()
    End Sub

    <Fact>
    Public Sub ClipboardTranslationFillsTheRightHandBox()
        startFresh()
        Try
            UiThread.Run(Sub()
                             clipTranslate(mt.Definition())
                             Assert.Equal("Merci vous pour le nouveau livre.", dlg.TextBox2.Text.Trim)
                             Assert.Equal(-43, modelessFormRunning)
                             ' The dialog is closed inside Run, before closeAndRestore closes the
                             ' program.
                             dlg.Close()
                         End Sub)
        Finally
            closeAndRestore()
        End Try
    End Sub

    <Fact>
    Public Sub ClipboardTranslationAnswersAgainOnceTheEngineIsBack()
        Dim deadPort As Integer = MtStandIn.FreePort()
        startFresh()
        Try
            UiThread.Answer("No")
            UiThread.Run(Sub()
                             clipTranslate(mt.Definition(deadPort))
                             ' With no engine behind the port, the right-hand box stays empty.
                             Assert.Equal("", dlg.TextBox2.Text.Trim)
                         End Sub)
            ' The engine's server starts again where it was: the next request gets its answer. A "takes a
            ' long time" asked again is given up at once by this test's timer, not kept trying.
            Dim giveUp As New Windows.Forms.Timer With {.Interval = 100}
            ' The timer is started inside Run, on the UI thread, so its ticks come while a modal
            ' dialog waits there. Every 100 ms, each open WfDialog gets No clicked.
            AddHandler giveUp.Tick, Sub()
                                        ' ToList copies the open forms first, since clicking No
                                        ' closes a dialog and OpenForms would change during the
                                        ' loop.
                                        For Each d As WfDialog In Application.OpenForms.OfType(Of WfDialog)().ToList()
                                            d.ButtonNO.PerformClick()
                                        Next
                                    End Sub
            Using back As New MtStandIn(deadPort)
                UiThread.Run(Sub()
                                 giveUp.Start()
                                 dlg.Button1.PerformClick()
                                 ' Disposed right after the click, so no later dialog gets No
                                 ' clicked for it.
                                 giveUp.Dispose()
                                 Assert.Equal("Merci vous pour le nouveau livre.", dlg.TextBox2.Text.Trim)
                                 dlg.Close()
                             End Sub)
            End Using
        Finally
            closeAndRestore()
        End Try
    End Sub

    <Fact>
    Public Sub SetupMtTestReportsAWrongPortThenShowsTheStandInsAnswer()
        startFresh()
        Try
            UiThread.Run(Sub()
                             useEngine(mt.Definition(1))
                             catTestSentence = "Hello world"
                             filterDialog = "setupMT"
                             dlg.Show()
                             ' Test on the engine's wrong port gives the dialog's error at once; the user mends the port and tests again.
                             dlg.Button3.PerformClick()
                             ' thisEntry holds the text the dialog's test leaves, and the failure
                             ' must name the engine by its id.
                             Assert.Contains("ST did not answer with a translation.", thisEntry)
                             ' TextBox3 holds the engine URL as the dialog shows it. Only the
                             ' host-and-port part is swapped, so the rest of the definition stays
                             ' as it was.
                             dlg.TextBox3.Text = Replace(dlg.TextBox3.Text, "127.0.0.1:1/", "127.0.0.1:" & mt.Port & "/")
                             dlg.Button3.PerformClick()
                             Assert.Contains("Translation: Bonjour monde", thisEntry)
                             ' newTargetRaw keeps the reply as received, JSON field name included.
                             Assert.Contains("translatedText", newTargetRaw)
                             ' The test brings up tmCompanion with a title naming the engine. It
                             ' is closed here so it does not outlive the dialog.
                             Assert.Equal("Testing a connection with MT: ST:Stand-in MT", Global.PlusTools.My.MyProject.Forms.tmCompanion.Text)
                             Global.PlusTools.My.MyProject.Forms.tmCompanion.Close()
                             ' Button1 saves the definition into slot 0. The saved text puts
                             ' active before id, the reverse of how Definition wrote them, and
                             ' carries the mended port.
                             dlg.Button1.PerformClick()
                             Assert.Contains("[active=yes][id=ST:Stand-in MT]", mtProperties(0).mtDef)
                             Assert.Contains("127.0.0.1:" & mt.Port & "/translate", mtProperties(0).mtDef)
                         End Sub)
        Finally
            closeAndRestore()
        End Try
    End Sub

    ' A POST engine whose request header holds the source text: each request brings its own header, the second
    ' one too (its client, made for the first, keeps that one's header). A listener of the test's own answers.
    <Fact>
    Public Sub EachRequestCarriesTheHeaderMadeForIt()
        Dim port As Integer = MtStandIn.FreePort()
        ' Filled on the serving thread and read only after both requests have been answered.
        Dim seen As New List(Of String)
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        ' The background thread serves until the listener is closed in Finally. GetContext then
        ' throws, which the empty Catch turns into the thread's end.
        Dim serving As New Thread(Sub()
                                      Try
                                          Do
                                              Dim c As HttpListenerContext = listener.GetContext()
                                              ' One entry per request, in the order they arrive. A
                                              ' request without the header adds Nothing.
                                              seen.Add(c.Request.Headers("X-Source"))
                                              ' Every reply is the same JSON, so the two requests
                                              ' can be told apart only by their headers.
                                              Dim reply() As Byte = Text.Encoding.UTF8.GetBytes("{""translatedText"":""Bonjour.""}")
                                              ' Closing the response completes the request, which
                                              ' lets waitForMT return.
                                              c.Response.OutputStream.Write(reply, 0, reply.Length) : c.Response.Close()
                                          Loop
                                      Catch ex As Exception   ' the listener is closed
                                      End Try
                                  End Sub) With {.IsBackground = True}
        ' Started before the program, so the first request finds a listener.
        serving.Start()
        startFresh()
        Try
            UiThread.Run(Sub()
                             ' Both the header template and the POST body hold {ss}. HK becomes
                             ' the prefix of each suggestion.
                             useEngine("[id=HK:Header MT][active=yes][url=http://127.0.0.1:" & port & "/][json=translatedText][header=X-Source: {ss}][post={""q"":""{ss}""}][key=]")
                             For Each sentence As String In {"Hello.", "Good night."}
                                 sourceAsSeenInBrowser = sentence : mtTUs(0) = "" : mtSourcePreppedForMT = "" : MTstatus(0) = 1 : MTfetches(0) = 0
                                 catTool.doMachineTranslate(False, False)
                                 catTool.waitForMT(0, 0)
                                 Assert.Equal("MT HK Bonjour.", Split(mtTUs(0), vbTab)(0))
                             Next
                         End Sub)
            ' A header built for the first request and reused would show Hello. twice here.
            Assert.Equal({"Hello.", "Good night."}, seen)
        Finally
            listener.Close()
            closeAndRestore()
        End Try
    End Sub

    <Fact>
    Public Sub AlignerWritesTheTwoTextsAsATm()
        ' Six hex characters of a new GUID keep this run's TM name apart from files that earlier
        ' runs left in applicationDir.
        Dim tmName As String = "ALIGN_test_" & Guid.NewGuid().ToString("N").Substring(0, 6) & ".txt"
        ' Four paragraphs on each side, matched one to one: a heading, a long one, a very short
        ' one and a long one.
        Dim source As String = "Introduction" & vbCrLf & "The first paragraph talks about the red house near the river." & vbCrLf _
            & "A very short one." & vbCrLf & "The last paragraph closes the text with a green door and two windows."
        Dim target As String = "Introduction FR" & vbCrLf & "Le premier paragraphe parle de la maison rouge près de la rivière." & vbCrLf _
            & "Un très court." & vbCrLf & "Le dernier paragraphe ferme le texte avec une porte verte et deux fenêtres."
        startFresh()
        Try
            ' No is queued for the question asked once the TM is written. The test then checks
            ' that question's text rather than a new tab.
            UiThread.Answer("No")
            UiThread.Run(Sub()
                             filterDialog = "align"
                             dlg.Show()
                             dlg.TextBox1.Text = source
                             dlg.TextBox2.Text = target
                             dlg.TextBox3.Text = "en-US"
                             dlg.TextBox4.Text = "fr-FR"
                             dlg.TextBox5.Text = "tester"
                             dlg.TextBox6.Text = tmName
                             ' Reset before the click, so the assertion reads the value Button1
                             ' leaves.
                             busformReturn = 0
                             dlg.Button1.PerformClick()
                             ' What the welcome panel's link does when the dialog returns with Align.
                             Assert.Equal(1, busformReturn)
                             ' Called directly, since the dialog only returns its choice in
                             ' busformReturn.
                             runAligner()
                         End Sub)
            ' The TM lands in applicationDir under the name typed into TextBox6.
            Dim lines() As String = File.ReadAllLines(Path.Combine(applicationDir, tmName))
            ' The first line is the header, with the source language as a %-marked field.
            Assert.Contains(vbTab & "%en-US" & vbTab, lines(0))
            ' Five lines: the header and the four pairs, so lines(2) holds the second pair.
            Assert.Equal(5, lines.Length)
            Dim unit() As String = Split(lines(2), vbTab)
            ' Field 0 is skipped. The next six fields are the user typed in TextBox5, a 0, then
            ' language and text of each side.
            Assert.Equal({"tester", "0", "en-US", "The first paragraph talks about the red house near the river.", "fr-FR",
                          "Le premier paragraphe parle de la maison rouge près de la rivière."}, unit.Skip(1).Take(6).ToArray)
            Assert.Contains(UiThread.DialogTexts, Function(t) t.Contains("Do you want to open it in a new tab?"))
        Finally
            closeAndRestore()
        End Try
    End Sub

    <Fact>
    Public Sub GlossaryFromPastedColumnsIsSavedAsPreviewed()
        startFresh()
        Try
            UiThread.Run(Sub()
                             ' The minimal setup with its own language pair is what
                             ' getGlossaryFileName is called under. It gives the glossary file
                             ' this dialog saves to.
                             catMinimalSetup = True : userSourceLang = "en-US" : userTargetLang = "fr-FR"
                             Dim glossary As String = getGlossaryFileName()
                             ' Deleted first, so the lines read later come only from this save.
                             If File.Exists(glossary) Then File.Delete(glossary)
                             filterDialog = "glossary"
                             dlg.Show()
                             ' A header row, a row of two comma-separated terms with a third
                             ' column, and a plain pair.
                             dlg.TextBox1.Text = "Source" & vbTab & "Target" & vbCrLf & "amazing, incredible" & vbTab & "incroyable" & vbTab & "adj." & vbCrLf & "door" & vbTab & "porte" & vbCrLf
                             ' The paste's key release shows the Preview and Save buttons.
                             GetType(Control).GetMethod("OnKeyUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(dlg.TextBox1, {New KeyEventArgs(Keys.Control Or Keys.V)})
                             dlg.Button5.PerformClick()
                             ' The preview has four items.
                             Assert.Equal(4, dlg.ListViewGlo.Items.Count)
                             dlg.Button1.PerformClick()
                             Dim lines() As String = File.ReadAllLines(glossary)
                             ' The saved file starts with a line holding a tab followed by !.
                             Assert.Contains(vbTab & "!", lines(0))
                             ' The comma row is saved as two lines, one per term, each keeping the
                             ' same target and third column.
                             Assert.Equal({"amazing", "incroyable", "adj."}, Split(lines(2), vbTab).Take(3).ToArray)
                             Assert.Equal({"incredible", "incroyable", "adj."}, Split(lines(3), vbTab).Take(3).ToArray)
                             Assert.Equal({"door", "porte"}, Split(lines(4), vbTab).Take(2).ToArray)
                             ' A single pasted term is saved too.
                             File.Delete(glossary)
                             ' The same form instance is shown again for the second paste.
                             dlg.Show()
                             dlg.TextBox1.Text = "window" & vbTab & "fenêtre" & vbCrLf
                             GetType(Control).GetMethod("OnKeyUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(dlg.TextBox1, {New KeyEventArgs(Keys.Control Or Keys.V)})
                             dlg.Button5.PerformClick()
                             dlg.Button1.PerformClick()
                             Assert.Equal({"window", "fenêtre"}, Split(File.ReadAllLines(glossary)(1), vbTab).Take(2).ToArray)
                         End Sub)
        Finally
            closeAndRestore()
        End Try
    End Sub
End Class
