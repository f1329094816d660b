''' <summary>
''' Dialog and layout helpers shared by the forms: themed message boxes (WfDialog), the general
''' dialog busForm, control placement and theme, and the per-language word lists.
''' </summary>
Public Module UiTools
    ' One tooltip serves every form, because WfDialog and tmCompanion have none of their own.
    Private sharedTip As New ToolTip
    ' Set by the settings page's aligner and new-file buttons; openSettingsDialog runs them after saving.
    Friend openAlignerAfterSettings, newFileAfterSettings As Boolean

    Public Function reZoom(ByVal pixels As Integer) As Integer
        ' Scales a size drawn at UI font size 10, e.g. 21 pixels at size 12 gives 25.
        If uiFontSize < 1 Then Return pixels
        Return CInt(pixels * uiFontSize / 10)
    End Function

    Public Sub setCtrl(ByVal ctrl As Control, ByVal ctrlTop As Integer, ByVal ctrlLeft As Integer, ByVal ctrlWidth As Integer, ByVal ctrlHeight As Integer, ByVal ctrlText As String, ByVal toolTipText As String, ByVal mode As Integer)
        ' A negative value -n stands for reZoom(n). mode 0: caption or toolbar icon label,
        ' 1: title-bar text box, -1: any other control.
        If ctrlTop < 0 Then ctrlTop = reZoom(-ctrlTop)
        If ctrlLeft < 0 Then ctrlLeft = reZoom(-ctrlLeft)
        If ctrlWidth < 0 Then ctrlWidth = reZoom(-ctrlWidth)
        If ctrlHeight < 0 Then ctrlHeight = reZoom(-ctrlHeight)
        If mode = 0 And TypeOf ctrl Is Label Then
            CType(ctrl, Label).AutoSize = False
            CType(ctrl, Label).TextAlign = ContentAlignment.MiddleCenter
        End If
        ctrl.SetBounds(ctrlLeft, ctrlTop, ctrlWidth, ctrlHeight)
        If TypeOf ctrl Is ListView Or TypeOf ctrl Is TrackBar Or TypeOf ctrl Is ProgressBar Then ctrl.Text = "" Else ctrl.Text = ctrlText
        If toolTipText.Length > 0 Then sharedTip.SetToolTip(ctrl, toolTipText)
        ctrl.Visible = True
    End Sub

    Public Sub resetControls(ByVal theForm As Form)
        ' The form's own font is left alone: changing it would rescale every control.
        If uiFontSize < 1 Then uiFontSize = 10
        uiFont = New Font(uiFontName, uiFontSize)
        Dim isDialog As Boolean = Not TypeOf theForm Is Solnorix
        If isDialog Then theForm.BackColor = dialogFormBackColor
        themeControls(theForm.Controls, isDialog)
    End Sub

    Private Sub themeControls(ByVal theControls As Control.ControlCollection, ByVal isDialog As Boolean)
        ' Grids and browsers keep the fonts their own code gives them.
        For Each c As Control In theControls
            If TypeOf c Is WebBrowser Or TypeOf c Is DataGridView Then Continue For
            c.Font = uiFont
            If isDialog Then
                If TypeOf c Is TextBox Or TypeOf c Is ComboBox Or TypeOf c Is ListBox Or TypeOf c Is NumericUpDown Then
                    c.BackColor = dialogInputBackColor : c.ForeColor = dialogInputForeColor
                ElseIf TypeOf c Is Button Then
                    c.BackColor = buttonBackColor : c.ForeColor = UItextColor
                ElseIf TypeOf c Is TabPage Then
                    c.BackColor = dialogFormBackColor : c.ForeColor = UItextColor
                ElseIf Not TypeOf c Is ProgressBar Then
                    c.ForeColor = UItextColor
                End If
            End If
            If c.HasChildren Then themeControls(c.Controls, isDialog)
        Next
    End Sub

    Public Sub setGridColorsAndFont(ByVal theGrid As DataGridView)
        If gridFont Is Nothing Then gridFont = New Font(gridFontName, gridFontSize)
        With theGrid
            .DefaultCellStyle.Font = gridFont
            .DefaultCellStyle.BackColor = gridBackColor
            .DefaultCellStyle.ForeColor = gridTextColor
            .BackgroundColor = gridBackColor
            .GridColor = selectedTabBackColor
            .ColumnHeadersDefaultCellStyle.Font = gridFont
            .EnableHeadersVisualStyles = False
        End With
        padAutoSizedRows(theGrid)
    End Sub

    ' Mono's row auto-size measures the text alone, without the cell's padding and borders, and its
    ' cell painter draws no line that does not fit whole: there, an auto-sized row gets them added.
    Public Sub padAutoSizedRows(ByVal theGrid As DataGridView)
        If Type.GetType("Mono.Runtime") IsNot Nothing Then
            RemoveHandler theGrid.RowHeightChanged, AddressOf addPaddingToAutoSizedRow
            AddHandler theGrid.RowHeightChanged, AddressOf addPaddingToAutoSizedRow
        End If
    End Sub

    Private Sub addPaddingToAutoSizedRow(ByVal sender As Object, ByVal e As DataGridViewRowEventArgs)
        Dim grid As DataGridView = e.Row.DataGridView
        If grid Is Nothing OrElse grid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None Then Exit Sub
        ' Borders and the painter's own margin take 3 pixels beyond the 2 the measure counts.
        Dim needed As Integer = e.Row.GetPreferredHeight(e.Row.Index, DataGridViewAutoSizeRowMode.AllCells, True) + grid.DefaultCellStyle.Padding.Vertical + 3
        If e.Row.Height < needed Then e.Row.Height = needed
    End Sub

    Public Sub selectTextBox(ByVal theBox As TextBox, ByVal caretAtEnd As Boolean)
        theBox.Focus()
        If caretAtEnd Then
            theBox.SelectionStart = theBox.TextLength : theBox.SelectionLength = 0
        Else
            theBox.SelectAll()
        End If
    End Sub

    Public Sub myMessageBox(ByVal theForm As Form, ByVal theLabel As Label, ByVal btn1 As Button, ByVal btn2 As Button, ByVal btn3 As Button, ByVal text1 As String, ByVal text2 As String, ByVal text3 As String, ByVal keepFormLayout As Boolean)
        ' Lays out the button row (OK/Yes, No, Cancel; an empty caption hides the button) at
        ' the bottom right. keepFormLayout = False also sizes the message label and the form.
        Dim buttons() As Button = {btn1, btn2, btn3}
        Dim captions() As String = {text1, text2, text3}
        Dim bw As Integer = reZoom(90), bh As Integer = reZoom(30), rowWidth As Integer = 0
        For i As Integer = 0 To 2
            buttons(i).Font = New Font(uiFontName, uiFontSize)
            buttons(i).Text = captions(i)
            buttons(i).Size = New Size(bw, bh)
            buttons(i).Visible = captions(i).Length > 0
            If buttons(i).Visible Then rowWidth += bw + reZoom(10)
        Next
        If Not keepFormLayout Then
            Dim titleHeight As Integer = CInt(uiFontSize * 3.5) + 6
            theLabel.Font = New Font(uiFontName, uiFontSize)
            theLabel.AutoSize = False
            theLabel.Size = TextRenderer.MeasureText(theLabel.Text, theLabel.Font, New Size(reZoom(620), 0), TextFormatFlags.WordBreak) + New Size(reZoom(8), reZoom(4))
            theLabel.Visible = True
            Dim w As Integer = Math.Max(Math.Max(theLabel.Width, rowWidth) + reZoom(30), reZoom(320))
            Dim h As Integer = titleHeight + theLabel.Height + reZoom(20) + bh + reZoom(10)
            If isInputBox Then h += reZoom(29) + bh + reZoom(10)
            theForm.ClientSize = New Size(w, h)
            Dim area As Rectangle = Screen.PrimaryScreen.WorkingArea
            theForm.StartPosition = FormStartPosition.Manual
            theForm.Location = New Point(area.Left + (area.Width - theForm.Width) \ 2, area.Top + (area.Height - theForm.Height) \ 3)
            theForm.AcceptButton = btn1
            If btn3.Visible Then theForm.CancelButton = btn3
        End If
        Dim x As Integer = theForm.ClientSize.Width - reZoom(10)
        For i As Integer = 2 To 0 Step -1
            If buttons(i).Visible Then
                x -= bw
                buttons(i).Location = New Point(x, theForm.ClientSize.Height - bh - reZoom(10))
                x -= reZoom(10)
            End If
        Next
    End Sub

    Public Function WfMessageBox(ByVal prompt As String, ByVal buttons As MsgBoxStyle, ByVal title As String) As MsgBoxResult
        ' "~" is a line break. Returns 1 OK, 2 Cancel, 6 Yes, 7 No, 0 if closed without a button.
        Return showWfDialog(0, prompt, buttons, title)
    End Function

    Public Function showHelp(ByVal helpIdx As Integer, ByVal title As String, ByVal message As String, ByVal buttons As MsgBoxStyle, ByVal helpUrl As String) As Integer
        ' A message the user chose to skip is not shown and answers 0, leaving busformReturn alone.
        If helpIdx > 0 And helpIdx <= 30 Then
            If userEducation(helpIdx) = 1 Then Return 0
        End If
        If title.Length < 1 Then title = "PlusTools"
        If helpUrl.Length > 0 Then message &= kTilde & kTilde & "Documentation: " & helpUrl
        Return showWfDialog(Math.Max(helpIdx, 0), message, buttons, title)
    End Function

    Private Function showWfDialog(ByVal helpIdx As Integer, ByVal message As String, ByVal buttons As MsgBoxStyle, ByVal title As String) As Integer
        ' A new instance each time, so a message raised while another is open does not close it.
        msgBoxButtons = buttons
        msgBoxTitle = title
        edIdx = helpIdx
        Using dlg As New WfDialog
            dlg.Label1.Text = Replace(message, kTilde, vbCrLf)
            dlg.ShowDialog()
        End Using
        edIdx = 0
        Return busformReturn
    End Function

    Public Function alertException(ByVal whereText As String, ByVal exceptionText As String) As Integer
        Return WfMessageBox("An error occurred in " & whereText & ":~~" & exceptionText, MsgBoxStyle.OkCancel, "PlusTools")
    End Function

    Public Sub showBusForm(ByVal dialogName As String)
        ' Modal modes get their own instance: the default one may be the progress window.
        busFormDialogName = dialogName
        Using dlg As New busForm
            dlg.ShowDialog()
        End Using
    End Sub

    Public Sub refreshProgressBar(ByVal percent As Integer, ByVal caption As String)
        If Not busFormShown Then Exit Sub
        With busForm.ProgressBar1
            .Value = Math.Max(.Minimum, Math.Min(percent, .Maximum))
        End With
        busForm.Label1.Text = caption
        ' Lets a click on Cancel set processFailedOrCancelled, which callers test next.
        Application.DoEvents()
    End Sub

    Public Function getLanguages() As Boolean
        ' Asks the file's source and target languages; False (busformReturn 2) on Cancel.
        showBusForm("languages")
        Return busformReturn <> 2
    End Function

    Public Sub showFilterTest(ByVal dialogName As String)
        ' Every mode starts on a fresh form, because each mode shows only the controls it needs.
        If filterTest.Visible Then filterTest.Close()
        filterTest.Dispose()
        filterDialog = dialogName
        busformReturn = 2
        If dialogName = "clipTranslate" Then
            filterTest.Show(Solnorix)
        Else
            filterTest.ShowDialog()
        End If
    End Sub

    Public Sub langResources(ByVal langCode As String, ByRef stopWords As String, ByRef abbreviations As String)
        ' Lists are ",word,word,"; abbreviations keep their dot. Only the language part of the
        ' code counts, e.g. "fr-CA" gets the French lists.
        Dim sw As String = "", ab As String = ""
        Select Case Left(LCase(langCode), 2)
            Case "en"
                sw = "a,an,the,and,or,but,of,to,in,on,at,by,for,with,from,as,is,are,was,were,be,been,it,its,this,that,these,those,he,she,they,we,you,i,not,no,so,if,then,than,there,which,who,what,will,would,can,could,has,have,had,do,does,did"
                ab = "Mr.,Mrs.,Ms.,Dr.,Prof.,St.,e.g.,i.e.,etc.,vs.,No.,Fig.,approx.,Inc.,Ltd.,Jan.,Feb.,Mar.,Apr.,Aug.,Sept.,Oct.,Nov.,Dec."
            Case "fr"
                sw = "le,la,les,un,une,des,du,de,d,l,et,ou,mais,donc,car,ni,à,au,aux,en,dans,sur,sous,par,pour,avec,sans,ce,cet,cette,ces,il,elle,ils,elles,on,nous,vous,je,tu,qui,que,quoi,dont,où,ne,pas,est,sont,été,être,a,ont,se,sa,son,ses,leur,leurs"
                ab = "M.,MM.,Mme.,Mlle.,Dr.,p.,ex.,etc.,cf.,env.,av.,bd.,n°.,art.,chap.,janv.,févr.,avr.,juil.,sept.,oct.,nov.,déc."
            Case "de"
                sw = "der,die,das,den,dem,des,ein,eine,einer,eines,einem,einen,und,oder,aber,doch,in,im,an,am,auf,aus,bei,mit,nach,von,vom,zu,zum,zur,für,über,unter,ist,sind,war,waren,sein,hat,haben,wird,werden,es,er,sie,wir,ihr,ich,nicht,kein,dass,wie,als,auch,sich"
                ab = "Hr.,Fr.,Dr.,Prof.,z.B.,d.h.,u.a.,usw.,bzw.,ca.,vgl.,Nr.,S.,Abs.,Jan.,Feb.,Aug.,Sept.,Okt.,Nov.,Dez."
            Case "es"
                sw = "el,la,los,las,un,una,unos,unas,y,o,pero,de,del,a,al,en,con,por,para,sin,sobre,entre,que,quien,cual,como,es,son,era,fue,ser,está,están,ha,han,se,su,sus,lo,le,les,no,ni,este,esta,estos,estas,ese,esa,yo,tú,él,ella,nosotros"
                ab = "Sr.,Sra.,Srta.,Dr.,Dra.,Ud.,Uds.,p.ej.,etc.,pág.,núm.,art.,aprox.,ene.,feb.,abr.,ago.,sept.,oct.,nov.,dic."
            Case "it"
                sw = "il,lo,la,i,gli,le,un,uno,una,e,o,ma,di,del,della,dei,a,al,alla,da,dal,in,nel,nella,con,su,sul,per,tra,fra,che,chi,cui,come,è,sono,era,essere,ha,hanno,si,suo,sua,non,questo,questa,quello,quella,io,tu,lui,lei,noi,voi,loro"
                ab = "Sig.,Sig.ra,Dott.,Prof.,ecc.,es.,pag.,n.,art.,cap.,gen.,febbr.,apr.,ago.,sett.,ott.,nov.,dic."
            Case "pt"
                sw = "o,a,os,as,um,uma,uns,umas,e,ou,mas,de,do,da,dos,das,em,no,na,nos,nas,por,para,com,sem,sobre,entre,que,quem,qual,como,é,são,era,foi,ser,está,estão,tem,têm,se,seu,sua,não,este,esta,esse,essa,eu,tu,ele,ela,nós,vós,eles,elas"
                ab = "Sr.,Sra.,Dr.,Dra.,Prof.,p.ex.,etc.,pág.,n.º,art.,cap.,aprox.,jan.,fev.,abr.,ago.,set.,out.,nov.,dez."
            Case "nl"
                sw = "de,het,een,en,of,maar,van,in,op,aan,bij,met,naar,voor,door,over,onder,uit,tot,om,als,dat,die,dit,deze,wie,wat,is,zijn,was,waren,wordt,worden,heeft,hebben,er,hij,zij,ze,wij,we,jij,je,ik,niet,geen,ook,zich,te"
                ab = "dhr.,mevr.,dr.,prof.,bijv.,bv.,d.w.z.,enz.,o.a.,m.b.t.,nr.,blz.,ca.,jan.,feb.,aug.,sept.,okt.,nov.,dec."
        End Select
        If sw.Length > 0 Then stopWords = "," & sw & ","
        If ab.Length > 0 Then abbreviations = "," & ab & ","
    End Sub

End Module
