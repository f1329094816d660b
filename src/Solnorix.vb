' A Windows Forms window that declares its controls (data grids, text boxes, label-based icons and
' tabs, a timer, file dialogs, a progress bar, a track bar and two WebBrowser views), along with
' fields holding strings, flags, counters, points and three fixed-size arrays. The constructor
' builds the controls through InitializeComponent. createWebBrowserHandlers then wires key
' handlers onto the two WebBrowser controls and a mouse-up handler onto the target view's
' document. Flags in ConcordanceState persist across calls, so the method can run repeatedly. Key
' handlers are re-attached on each call, while document wiring happens once, and only after a Body
' exists.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form

    Dim srcLang As String = ""
    Dim trgLang As String = ""
    Dim wasResized As Boolean
    Dim mouseCursorOffset As Integer
    Dim highlightedMessage As Integer
    Dim cursorClock As Integer = -1
    Dim visibleTabX As String = ""
    Dim oldTopOfCursor As Integer
    Dim needToSaveEdits As Boolean
    Dim mouseMoved As Integer
    Dim isFormMouseDown As Boolean = False
    Dim originalMouseOffset As System.Drawing.Point
    Dim mouseOffset As System.Drawing.Point
    Dim cellPos As System.Drawing.Point
    Dim isCursorMouseDown As Boolean
    Dim wasProcessed As Boolean
    Dim scrollButton As Boolean
    ''' <summary>
    ''' With an upper bound of 100, each of targetUndos, targetPos and targetPosLen holds 101
    ''' elements, indices 0 to 100.
    ''' </summary>
    Dim targetUndos(100) As String
    Dim targetPos(100) As Integer
    Dim targetPosLen(100) As Integer
    Dim targetUndoPile As Integer
    Dim targetCurrentUndo As Integer
    Dim lastTick As DateTime
    Dim lastTabIdx As Integer
    Dim formWidth As Integer
    Dim formHeight As Integer
    Dim formLeft As Integer
    Dim formTop As Integer
    Dim previewKeyIsBusy As Boolean
    Dim gridEditBoxKeyDown As Boolean

    Private components As System.ComponentModel.IContainer

    Friend WithEvents Button1 As Button
    Friend WithEvents ToolTip1 As ToolTip
    Friend WithEvents iconMin As Label
    Friend WithEvents iconMax As Label
    Friend WithEvents iconClose As Label
    Friend WithEvents iconBrowse As Label
    Friend WithEvents gridLabelTestSize As Label
    Friend WithEvents iconHamburger As Label
    Friend WithEvents searchIcon As Label
    Friend WithEvents myScrollCursor As Label
    Friend WithEvents OpenFileDialog1 As OpenFileDialog
    Friend WithEvents iconFileProperties As Label
    Friend WithEvents MainGrid As DataGridView
    Friend WithEvents addressBox As TextBox
    Friend WithEvents DataGridView2 As DataGridView
    Friend WithEvents searchBox As TextBox
    Friend WithEvents tabLabel0 As Label
    Friend WithEvents tabLabel1 As Label
    Friend WithEvents tabLabel2 As Label
    Friend WithEvents tabLabel3 As Label
    Friend WithEvents tabLabel4 As Label
    Friend WithEvents findNextIcon As Label
    Friend WithEvents findPrevIcon As Label
    Friend WithEvents findCaseIcon As Label
    Friend WithEvents findWholeIcon As Label
    Friend WithEvents textBoxMeasure As TextBox
    Friend WithEvents Timer1 As Timer
    Friend WithEvents ToolStripStatusLabel1 As Label
    Friend WithEvents ToolStripStatusLabel2 As Label
    Friend WithEvents Column1 As DataGridViewTextBoxColumn
    Friend WithEvents Column2 As DataGridViewTextBoxColumn
    Friend WithEvents Column3 As DataGridViewTextBoxColumn
    Friend WithEvents Column4 As DataGridViewTextBoxColumn
    Friend WithEvents Column5 As DataGridViewTextBoxColumn
    Friend WithEvents Column6 As DataGridViewTextBoxColumn
    Friend WithEvents Column7 As DataGridViewTextBoxColumn
    Friend WithEvents Column8 As DataGridViewTextBoxColumn
    Friend WithEvents Column9 As DataGridViewTextBoxColumn
    Friend WithEvents Column10 As DataGridViewTextBoxColumn
    Friend WithEvents Column11 As DataGridViewTextBoxColumn
    Friend WithEvents Column12 As DataGridViewTextBoxColumn
    Friend WithEvents tabX4 As Label
    Friend WithEvents tabX3 As Label
    Friend WithEvents tabX2 As Label
    Friend WithEvents tabX1 As Label
    Friend WithEvents tabX0 As Label
    Friend WithEvents Column21 As DataGridViewTextBoxColumn
    Friend WithEvents Column22 As DataGridViewTextBoxColumn
    Friend WithEvents Column23 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridView3 As DataGridView
    Friend WithEvents Column30 As DataGridViewTextBoxColumn
    Friend WithEvents ToolStripStatusLabel3 As Label
    Friend WithEvents DataGridView1 As DataGridView
    Friend WithEvents SaveFileDialog1 As SaveFileDialog
    Friend WithEvents DataGridViewTextBoxColumn4 As DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn5 As DataGridViewTextBoxColumn
    Friend WithEvents tabSeps As Label
    Friend WithEvents ProgressBar1 As ProgressBar
    Friend WithEvents myScrollDown As Label
    Friend WithEvents myScrollUp As Label
    Friend WithEvents webTestBox As TextBox
    Friend WithEvents gridEditBox As TextBox
    Friend WithEvents WebBrowserSource As System.Windows.Forms.WebBrowser
    Friend WithEvents WebBrowserTarget As System.Windows.Forms.WebBrowser
    Friend WithEvents TrackBar1 As TrackBar
    Friend WithEvents tButton1 As Label
    Friend WithEvents tButton2 As Label
    Friend WithEvents tButton3 As Label
    Friend WithEvents tButton4 As Label
    Friend WithEvents tButton5 As Label
    Friend WithEvents tButton12 As Label
    Friend WithEvents tButton13 As Label
    Friend WithEvents tButton11 As Label
    Friend WithEvents tButton10 As Label
    Friend WithEvents tButton9 As Label
    Friend WithEvents tButton8 As Label
    Friend WithEvents tButton7 As Label
    Friend WithEvents tButton6 As Label
    Friend WithEvents tButton14 As Label
    Friend WithEvents LabelProgress As Label
    Friend WithEvents tabBack As Label
    Friend WithEvents LabelQAtape As Label
    Friend WithEvents catLabelTestSize As Label

    ''' <summary>
    ''' InitializeComponent must run before createWebBrowserHandlers, which reads WebBrowserTarget
    ''' and WebBrowserSource. While those are still Nothing, the first RemoveHandler throws and the
    ''' call ends in the Catch with nothing wired.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Wires handlers onto the source view, the target view or both, and can be called as often as
    ''' needed. Each call re-attaches the key handlers. Where a view's Body now exists and its
    ''' ConcordanceState flag is still False, the call completes the document step and sets that
    ''' flag.
    ''' </summary>
    Public Sub createWebBrowserHandlers(whichOne As String)
        Try

            ' InStr returns the 1-based position of whichOne within "AT". "A" gives 1 and "T"
            ' gives 2, so both enter here, while "S" gives 0 and skips the target view.
            If InStr("AT", whichOne) > 0 Then
                ' The key handler goes on the control, which takes the focus with or without a
                ' Document (under Mono it has none); removed first, it is never attached twice.
                RemoveHandler WebBrowserTarget.PreviewKeyDown, AddressOf WebBrowserTarget_PreviewKeyDown
                AddHandler WebBrowserTarget.PreviewKeyDown, AddressOf WebBrowserTarget_PreviewKeyDown
                ' The document's handler is attached only once the page has a Document and Body.
                ' Before that the flag stays False, so a later call can try again.
                If WebBrowserTarget.Document IsNot Nothing Then
                    If WebBrowserTarget.Document.Body IsNot Nothing Then
                        ' The shared flag keeps a repeated call from adding the same handler
                        ' twice, which would make each mouse-up run the handler twice.
                        If ConcordanceState.isHandleTarget = False Then
                            ' The flag is set only after this AddHandler returns. If attaching
                            ' throws, control goes to the Catch with isHandleTarget still False,
                            ' and the next call tries again.
                            AddHandler WebBrowserTarget.Document.MouseUp, New HtmlElementEventHandler(AddressOf WebBrowserTarget_MouseUp)
                            ConcordanceState.isHandleTarget = True
                        End If
                    End If
                End If
            End If


            ' Same test against "AS": "A" gives 1 and "S" gives 2, so "A" wires both views in one
            ' call, while "T" gives 0 and leaves the source view alone. Any value found in neither
            ' string, such as "X", does nothing at all.
            If InStr("AS", whichOne) > 0 Then
                ' The source view gets a key handler only, on the control as the target's; mouse-up is
                ' wired on the target view alone.
                RemoveHandler WebBrowserSource.PreviewKeyDown, AddressOf WebBrowserSource_PreviewKeyDown
                AddHandler WebBrowserSource.PreviewKeyDown, AddressOf WebBrowserSource_PreviewKeyDown
                If WebBrowserSource.Document IsNot Nothing Then
                    If WebBrowserSource.Document.Body IsNot Nothing Then
                        ' Once the source page has a Body, this block runs a single time. After
                        ' isHandleSource is set, later calls skip it and only re-attach the source
                        ' key handler.
                        If ConcordanceState.isHandleSource = False Then
                            If ConcordanceState.isReallyMac = False Then
                            End If
                            ConcordanceState.isHandleSource = True
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' One Try covers both views, so an exception in the target part also skips the source
            ' part for that call. The exception is dropped, and a message box appears only when
            ' isDebugger is True.
            If ConcordanceState.isDebugger = True Then
                MsgBox("Error in createWebBrowserHandlers")
            End If
        End Try
    End Sub
End Class
