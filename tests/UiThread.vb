Imports System.Threading

' Runs test code on the one UI thread that the program's default form instances live on, and answers the
' program's modal dialogs as a user would, by clicking their buttons.
Public Module UiThread
    Private host As Control
    Private dialogTimer As Windows.Forms.Timer
    Private ReadOnly answers As New Queue(Of String)
    Private clicking As Boolean
    Private lastSeen As Form
    ''' <summary>The texts of the dialogs shown so far (title and message), newest last.</summary>
    Public ReadOnly DialogTexts As New List(Of String)
    ''' <summary>The folder the program keeps its settings in during the test run.</summary>
    Public SettingsDir As String

    ''' <summary>Runs the action on the UI thread and rethrows what it throws.</summary>
    Public Sub Run(ByVal action As Action)
        If host Is Nothing Then StartThread()
        Dim failure As Exception = Nothing
        host.Invoke(Sub()
                        Try
                            action()
                        Catch ex As Exception
                            failure = ex
                        End Try
                    End Sub)
        If failure IsNot Nothing Then Throw New Exception(failure.ToString(), failure)
    End Sub

    ''' <summary>The next modal dialogs are answered with these buttons, in order ("&amp;" and case ignored).</summary>
    Public Sub Answer(ByVal ParamArray buttonTexts() As String)
        SyncLock answers
            For Each b In buttonTexts
                answers.Enqueue(b)
            Next
        End SyncLock
    End Sub

    ''' <summary>The program's main form: its default instance, as the program's own code reaches it.</summary>
    Public ReadOnly Property Main As Solnorix
        Get
            Return Global.PlusTools.My.MyProject.Forms.Solnorix
        End Get
    End Property

    ''' <summary>Starts the program's main form with the settings folder as it is, as the program's start does.</summary>
    Public Sub StartProgram()
        Run(Sub()
                isQuit = False   ' a new process starts without the last closing's flags
                isEscape = False
                applicationIsClosing = False
                isGridKeyDown = False   ' nor a key held down in the last test's grid
                Main.Show()
                Application.DoEvents()
            End Sub)
    End Sub

    ''' <summary>Closes the main form as the user does, so that the next StartProgram is a new start.</summary>
    Public Sub CloseProgram()
        Run(Sub()
                Main.Close()
                Application.DoEvents()
                Global.PlusTools.My.MyProject.Forms.Solnorix = Nothing
            End Sub)
    End Sub

    ''' <summary>Lets the UI thread process its messages and timers for a while.</summary>
    Public Sub Pump(Optional ByVal milliseconds As Integer = 300)
        Dim sw = Stopwatch.StartNew()
        While sw.ElapsedMilliseconds < milliseconds
            Run(Sub() Application.DoEvents())
            Thread.Sleep(20)
        End While
    End Sub

    ''' <summary>Raises a control's event as the user's mouse or key does, e.g. Raise(Main.MainGrid, "OnKeyDown", args).</summary>
    Public Sub Raise(ByVal c As Control, ByVal onMethod As String, ByVal args As EventArgs)
        c.GetType().GetMethod(onMethod, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(c, New Object() {args})
        Application.DoEvents()
    End Sub

    ''' <summary>The program's own menu: the hamburger icon, then the row that names the command, which the click gives the focus.</summary>
    Public Sub Menu(ByVal command As String)
        Raise(Main.iconHamburger, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))
        With Main.DataGridView2
            For r As Integer = 0 To .Rows.Count - 1
                If InStr(1, CStr(.Rows(r).Cells(1).Value), command, CompareMethod.Text) > 0 Then
                    .Focus()
                    .CurrentCell = .Rows(r).Cells(1)
                    Raise(Main.DataGridView2, "OnCellClick", New DataGridViewCellEventArgs(1, r))
                    Exit Sub
                End If
            Next
        End With
        Throw New Exception("no menu row " & command)
    End Sub

    ''' <summary>Whether a grid (the main grid by default) paints text in its cell (c, r): a blank cell holds only its background color.</summary>
    Public Function CellShowsText(ByVal c As Integer, ByVal r As Integer, Optional ByVal grid As DataGridView = Nothing) As Boolean
        If grid Is Nothing Then grid = Main.MainGrid
        Dim rc As Rectangle = grid.GetCellDisplayRectangle(c, r, False)
        Using bmp As New Bitmap(grid.Width, grid.Height)
            grid.DrawToBitmap(bmp, New Rectangle(0, 0, bmp.Width, bmp.Height))
            Dim colors As New HashSet(Of Integer)
            For x As Integer = rc.Left + 3 To rc.Right - 4
                For y As Integer = rc.Top + 3 To rc.Bottom - 4
                    colors.Add(bmp.GetPixel(x, y).ToArgb)
                Next
            Next
            Return colors.Count > 2
        End Using
    End Function

    ''' <summary>A new empty folder for a test's own files.</summary>
    Public Function NewDir() As String
        Dim dir As String = Path.Combine(Path.GetTempPath(), "pt-test-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    ''' <summary>The next busForm the program shows gets this done to it, as the user works in it, once it is up.</summary>
    Public Sub InBusForm(ByVal inDialog As Action(Of busForm))
        Dim typist As New Windows.Forms.Timer With {.Interval = 50}
        AddHandler typist.Tick, Sub()
                                    Dim f As busForm = Application.OpenForms.OfType(Of busForm).FirstOrDefault(Function(b) b.Visible)
                                    If f Is Nothing Then Exit Sub
                                    typist.Stop()
                                    inDialog(f)
                                End Sub
        typist.Start()
    End Sub

    Private Sub StartThread()
        SettingsDir = Path.Combine(Path.GetTempPath(), "pt-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(SettingsDir)
        applicationDir = SettingsDir
        Dim ready As New ManualResetEvent(False)
        Dim startFailure As Exception = Nothing
        Dim t As New Thread(Sub()
                                Try
                                    host = New Control()
                                    host.CreateControl()
                                    dialogTimer = New Windows.Forms.Timer With {.Interval = 150}
                                    AddHandler dialogTimer.Tick, AddressOf AnswerDialogs
                                    dialogTimer.Start()
                                Catch ex As Exception
                                    startFailure = ex   ' no display: every test fails at once instead of waiting
                                    host = Nothing
                                    Exit Sub
                                Finally
                                    ready.Set()
                                End Try
                                Application.Run()
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.IsBackground = True
        t.Start()
        ready.WaitOne()
        If startFailure IsNot Nothing Then Throw New Exception("The UI thread did not start", startFailure)
    End Sub

    ' The topmost modal dialog gets the queued answer, or else its accept button, as Enter would.
    Private Sub AnswerDialogs(sender As Object, e As EventArgs)
        If clicking Then Exit Sub
        For Each f As Form In Application.OpenForms.Cast(Of Form)().Reverse().ToList()
            If Not f.Modal OrElse Not f.Visible Then Continue For
            Dim buttons = AllControls(f).OfType(Of Button)().Where(Function(b) b.Visible).ToList()
            If buttons.Count = 0 Then Continue For
            ' a dialog is answered from the tick after the one that first sees it, once it has been shown
            If f IsNot lastSeen Then
                lastSeen = f
                Exit For
            End If
            Dim texts = AllControls(f).OfType(Of Label)().Where(Function(l) l.Visible).Select(Function(l) l.Text).ToList()
            ' Mono draws a MsgBox's text itself; it keeps it in a private field
            Dim boxText = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
            If boxText IsNot Nothing Then texts.Add(CStr(boxText.GetValue(f)))
            DialogTexts.Add(f.Text & " | " & String.Join(" | ", texts))
            Dim wanted As String = Nothing
            SyncLock answers
                If answers.Count > 0 Then wanted = answers.Dequeue()
            End SyncLock
            Dim target As Button = Nothing
            If wanted IsNot Nothing Then
                target = buttons.FirstOrDefault(Function(b) String.Equals(b.Text.Replace("&", "").Trim(), wanted, StringComparison.OrdinalIgnoreCase))
            ElseIf TypeOf f.AcceptButton Is Button Then
                target = CType(f.AcceptButton, Button)
            End If
            If target Is Nothing Then target = buttons(0)
            ' posted, so that a dialog this click opens is answered on a later tick
            clicking = True
            f.BeginInvoke(Sub()
                              clicking = False
                              target.PerformClick()
                          End Sub)
            Exit For
        Next
    End Sub

    Public Iterator Function AllControls(ByVal parent As Control) As IEnumerable(Of Control)
        For Each c As Control In parent.Controls
            Yield c
            For Each inner In AllControls(c)
                Yield inner
            Next
        Next
    End Function
End Module
