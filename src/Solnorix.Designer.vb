Partial Class Solnorix
    Inherits System.Windows.Forms.Form

    'NOTE: THE FOLLOWING PROCEDURE IS REQUIRED BY THE WINDOWS FORM DESIGNER
    'IT CAN BE MODIFIED USING THE WINDOWS FORM DESIGNER.
    'DO NOT MODIFY IT USING THE CODE EDITOR.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Solnorix))
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim XColumnHeader5 As System.Windows.Forms.ColumnHeader
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.iconBrowse = New System.Windows.Forms.Label()
        Me.searchIcon = New System.Windows.Forms.Label()
        Me.searchBox = New System.Windows.Forms.TextBox()
        Me.findNextIcon = New System.Windows.Forms.Label()
        Me.findPrevIcon = New System.Windows.Forms.Label()
        Me.findCaseIcon = New System.Windows.Forms.Label()
        Me.findWholeIcon = New System.Windows.Forms.Label()
        Me.TrackBar1 = New System.Windows.Forms.TrackBar()
        Me.tButton1 = New System.Windows.Forms.Label()
        Me.tButton2 = New System.Windows.Forms.Label()
        Me.tButton3 = New System.Windows.Forms.Label()
        Me.tButton4 = New System.Windows.Forms.Label()
        Me.tButton5 = New System.Windows.Forms.Label()
        Me.tButton8 = New System.Windows.Forms.Label()
        Me.tButton7 = New System.Windows.Forms.Label()
        Me.tButton6 = New System.Windows.Forms.Label()
        Me.iconClose = New System.Windows.Forms.Label()
        Me.iconMax = New System.Windows.Forms.Label()
        Me.iconMin = New System.Windows.Forms.Label()
        Me.LabelProgress = New System.Windows.Forms.Label()
        Me.LabelQAtape = New System.Windows.Forms.Label()
        Me.ToolStripStatusLabel2 = New System.Windows.Forms.Label()
        Me.ToolStripStatusLabel3 = New System.Windows.Forms.Label()
        Me.addressBox = New System.Windows.Forms.TextBox()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.tabLabel0 = New System.Windows.Forms.Label()
        Me.tabLabel1 = New System.Windows.Forms.Label()
        Me.tabLabel2 = New System.Windows.Forms.Label()
        Me.tabLabel3 = New System.Windows.Forms.Label()
        Me.tabLabel4 = New System.Windows.Forms.Label()
        Me.gridLabelTestSize = New System.Windows.Forms.Label()
        Me.iconHamburger = New System.Windows.Forms.Label()
        Me.myScrollCursor = New System.Windows.Forms.Label()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.iconFileProperties = New System.Windows.Forms.Label()
        Me.MainGrid = New System.Windows.Forms.DataGridView()
        Me.Column1 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column2 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column3 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column5 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column6 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column7 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column8 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column9 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column10 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column11 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column12 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridView2 = New System.Windows.Forms.DataGridView()
        Me.Column21 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column22 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Column23 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.textBoxMeasure = New System.Windows.Forms.TextBox()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.Label()
        Me.tabX4 = New System.Windows.Forms.Label()
        Me.tabX3 = New System.Windows.Forms.Label()
        Me.tabX2 = New System.Windows.Forms.Label()
        Me.tabX1 = New System.Windows.Forms.Label()
        Me.tabX0 = New System.Windows.Forms.Label()
        Me.DataGridView3 = New System.Windows.Forms.DataGridView()
        Me.Column30 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridView1 = New System.Windows.Forms.DataGridView()
        Me.DataGridViewTextBoxColumn4 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DataGridViewTextBoxColumn5 = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.tabSeps = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.myScrollDown = New System.Windows.Forms.Label()
        Me.myScrollUp = New System.Windows.Forms.Label()
        Me.webTestBox = New System.Windows.Forms.TextBox()
        Me.gridEditBox = New System.Windows.Forms.TextBox()
        Me.WebBrowserSource = New System.Windows.Forms.WebBrowser()
        Me.WebBrowserTarget = New System.Windows.Forms.WebBrowser()
        Me.tButton12 = New System.Windows.Forms.Label()
        Me.tButton13 = New System.Windows.Forms.Label()
        Me.tButton11 = New System.Windows.Forms.Label()
        Me.tButton10 = New System.Windows.Forms.Label()
        Me.tButton9 = New System.Windows.Forms.Label()
        Me.tButton14 = New System.Windows.Forms.Label()
        Me.tabBack = New System.Windows.Forms.Label()
        Me.catLabelTestSize = New System.Windows.Forms.Label()
        XColumnHeader5 = New System.Windows.Forms.ColumnHeader()
        CType(Me.TrackBar1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.MainGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridView2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridView3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'XColumnHeader5
        '
        XColumnHeader5.Text = "Column"
        XColumnHeader5.Width = 97
        '
        'iconBrowse
        '
        Me.iconBrowse.BackColor = System.Drawing.SystemColors.ControlLight
        Me.iconBrowse.Font = New System.Drawing.Font("Tahoma", 13.875!, System.Drawing.FontStyle.Regular)
        Me.iconBrowse.Location = New System.Drawing.Point(44, 105)
        Me.iconBrowse.Margin = New System.Windows.Forms.Padding(0)
        Me.iconBrowse.Name = "iconBrowse"
        Me.iconBrowse.Size = New System.Drawing.Size(27, 23)
        Me.iconBrowse.TabIndex = 7
        Me.iconBrowse.Text = "📂"
        Me.iconBrowse.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.iconBrowse, "(Ctrl+O) Browse your local disk to open a file")
        Me.iconBrowse.Visible = False
        '
        'searchIcon
        '
        Me.searchIcon.AutoSize = True
        Me.searchIcon.BackColor = System.Drawing.SystemColors.ControlLight
        Me.searchIcon.Font = New System.Drawing.Font("Tahoma", 13.875!, System.Drawing.FontStyle.Regular)
        Me.searchIcon.Location = New System.Drawing.Point(910, 109)
        Me.searchIcon.Name = "searchIcon"
        Me.searchIcon.Size = New System.Drawing.Size(24, 23)
        Me.searchIcon.TabIndex = 82
        Me.searchIcon.Text = "⇵"
        Me.searchIcon.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.searchIcon, "Find-replace (Ctrl+H)")
        Me.searchIcon.Visible = False
        '
        'searchBox
        '
        Me.searchBox.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.searchBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.searchBox.Font = New System.Drawing.Font("Arial Unicode MS", 9.75!, System.Drawing.FontStyle.Regular)
        Me.searchBox.Location = New System.Drawing.Point(514, 111)
        Me.searchBox.Margin = New System.Windows.Forms.Padding(0)
        Me.searchBox.MaxLength = 2000000
        Me.searchBox.MinimumSize = New System.Drawing.Size(58, 16)
        Me.searchBox.Name = "searchBox"
        Me.searchBox.Size = New System.Drawing.Size(297, 18)
        Me.searchBox.TabIndex = 9
        Me.searchBox.Text = "searchBox"
        Me.ToolTip1.SetToolTip(Me.searchBox, "Find (Ctrl+F)")
        Me.searchBox.Visible = False
        '
        'findNextIcon
        '
        Me.findNextIcon.AutoSize = True
        Me.findNextIcon.BackColor = System.Drawing.SystemColors.ControlLight
        Me.findNextIcon.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.findNextIcon.Location = New System.Drawing.Point(831, 112)
        Me.findNextIcon.Margin = New System.Windows.Forms.Padding(0)
        Me.findNextIcon.Name = "findNextIcon"
        Me.findNextIcon.Size = New System.Drawing.Size(16, 14)
        Me.findNextIcon.TabIndex = 165
        Me.findNextIcon.Text = "˅"
        Me.findNextIcon.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.findNextIcon, "Find next (Ctrl+Down, Ctrl+N)")
        Me.findNextIcon.Visible = False
        '
        'findPrevIcon
        '
        Me.findPrevIcon.AutoSize = True
        Me.findPrevIcon.BackColor = System.Drawing.SystemColors.ControlLight
        Me.findPrevIcon.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.findPrevIcon.Location = New System.Drawing.Point(847, 112)
        Me.findPrevIcon.Margin = New System.Windows.Forms.Padding(0)
        Me.findPrevIcon.Name = "findPrevIcon"
        Me.findPrevIcon.Size = New System.Drawing.Size(16, 14)
        Me.findPrevIcon.TabIndex = 166
        Me.findPrevIcon.Text = "˄"
        Me.findPrevIcon.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.findPrevIcon, "Find previous (Ctrl+Up, Ctrl+P)")
        Me.findPrevIcon.Visible = False
        '
        'findCaseIcon
        '
        Me.findCaseIcon.AutoSize = True
        Me.findCaseIcon.BackColor = System.Drawing.SystemColors.ControlLight
        Me.findCaseIcon.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.findCaseIcon.Location = New System.Drawing.Point(863, 112)
        Me.findCaseIcon.Margin = New System.Windows.Forms.Padding(0)
        Me.findCaseIcon.Name = "findCaseIcon"
        Me.findCaseIcon.Size = New System.Drawing.Size(21, 14)
        Me.findCaseIcon.TabIndex = 166
        Me.findCaseIcon.Text = "Aa"
        Me.findCaseIcon.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.findCaseIcon, "Match case")
        Me.findCaseIcon.Visible = False
        '
        'findWholeIcon
        '
        Me.findWholeIcon.AutoSize = True
        Me.findWholeIcon.BackColor = System.Drawing.SystemColors.ControlLight
        Me.findWholeIcon.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.findWholeIcon.Location = New System.Drawing.Point(884, 112)
        Me.findWholeIcon.Margin = New System.Windows.Forms.Padding(0)
        Me.findWholeIcon.Name = "findWholeIcon"
        Me.findWholeIcon.Size = New System.Drawing.Size(23, 14)
        Me.findWholeIcon.TabIndex = 166
        Me.findWholeIcon.Text = "|a|"
        Me.findWholeIcon.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.findWholeIcon, "Whole word")
        Me.findWholeIcon.Visible = False
        '
        'TrackBar1
        '
        Me.TrackBar1.AutoSize = False
        Me.TrackBar1.LargeChange = 1
        Me.TrackBar1.Location = New System.Drawing.Point(4, 475)
        Me.TrackBar1.Maximum = 3
        Me.TrackBar1.Name = "TrackBar1"
        Me.TrackBar1.Orientation = System.Windows.Forms.Orientation.Vertical
        Me.TrackBar1.Size = New System.Drawing.Size(45, 81)
        Me.TrackBar1.TabIndex = 208
        Me.ToolTip1.SetToolTip(Me.TrackBar1, "Font size")
        Me.TrackBar1.Value = 1
        Me.TrackBar1.Visible = False
        '
        'tButton1
        '
        Me.tButton1.Image = CType(resources.GetObject("tButton1.Image"), System.Drawing.Image)
        Me.tButton1.Location = New System.Drawing.Point(-5, 816)
        Me.tButton1.Name = "tButton1"
        Me.tButton1.Size = New System.Drawing.Size(24, 24)
        Me.tButton1.TabIndex = 209
        Me.tButton1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.tButton1, "Start translation / Next segment (Alt+Down)")
        '
        'tButton2
        '
        Me.tButton2.Image = CType(resources.GetObject("tButton2.Image"), System.Drawing.Image)
        Me.tButton2.Location = New System.Drawing.Point(26, 816)
        Me.tButton2.Name = "tButton2"
        Me.tButton2.Size = New System.Drawing.Size(24, 24)
        Me.tButton2.TabIndex = 210
        Me.tButton2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.tButton2, "Copy source (Ctrl+S)")
        '
        'tButton3
        '
        Me.tButton3.Image = CType(resources.GetObject("tButton3.Image"), System.Drawing.Image)
        Me.tButton3.Location = New System.Drawing.Point(57, 816)
        Me.tButton3.Name = "tButton3"
        Me.tButton3.Size = New System.Drawing.Size(24, 24)
        Me.tButton3.TabIndex = 211
        Me.tButton3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.tButton3, "Expand/Shrink re-segment (Alt+PgUp)")
        '
        'tButton4
        '
        Me.tButton4.Image = CType(resources.GetObject("tButton4.Image"), System.Drawing.Image)
        Me.tButton4.Location = New System.Drawing.Point(88, 816)
        Me.tButton4.Name = "tButton4"
        Me.tButton4.Size = New System.Drawing.Size(24, 24)
        Me.tButton4.TabIndex = 212
        Me.tButton4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.tButton4, "Delete target segment (Ctrl+Alt+X)")
        '
        'tButton5
        '
        Me.tButton5.Image = CType(resources.GetObject("tButton5.Image"), System.Drawing.Image)
        Me.tButton5.Location = New System.Drawing.Point(119, 816)
        Me.tButton5.Name = "tButton5"
        Me.tButton5.Size = New System.Drawing.Size(24, 24)
        Me.tButton5.TabIndex = 213
        Me.tButton5.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.tButton5, "End translation (Alt+End)")
        '
        'tButton8
        '
        Me.tButton8.Image = CType(resources.GetObject("tButton8.Image"), System.Drawing.Image)
        Me.tButton8.Location = New System.Drawing.Point(212, 816)
        Me.tButton8.Name = "tButton8"
        Me.tButton8.Size = New System.Drawing.Size(24, 24)
        Me.tButton8.TabIndex = 218
        Me.tButton8.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.tButton8, "Set up +Tools")
        '
        'tButton7
        '
        Me.tButton7.Image = CType(resources.GetObject("tButton7.Image"), System.Drawing.Image)
        Me.tButton7.Location = New System.Drawing.Point(181, 816)
        Me.tButton7.Name = "tButton7"
        Me.tButton7.Size = New System.Drawing.Size(24, 24)
        Me.tButton7.TabIndex = 217
        Me.tButton7.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.tButton7, "Automation and tools")
        '
        'tButton6
        '
        Me.tButton6.Image = CType(resources.GetObject("tButton6.Image"), System.Drawing.Image)
        Me.tButton6.Location = New System.Drawing.Point(150, 816)
        Me.tButton6.Name = "tButton6"
        Me.tButton6.Size = New System.Drawing.Size(24, 24)
        Me.tButton6.TabIndex = 216
        Me.tButton6.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.tButton6, "Concordance (Ctrl+Alt+C)")
        '
        'iconClose
        '
        Me.iconClose.BackColor = System.Drawing.Color.Transparent
        Me.iconClose.Font = New System.Drawing.Font("Tahoma", 11.25!, System.Drawing.FontStyle.Regular)
        Me.iconClose.ForeColor = System.Drawing.SystemColors.MenuText
        Me.iconClose.Location = New System.Drawing.Point(1151, 19)
        Me.iconClose.Name = "iconClose"
        Me.iconClose.Size = New System.Drawing.Size(37, 30)
        Me.iconClose.TabIndex = 60
        Me.iconClose.Text = "✕"
        Me.iconClose.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.iconClose, "Close application")
        '
        'iconMax
        '
        Me.iconMax.BackColor = System.Drawing.Color.Transparent
        Me.iconMax.Font = New System.Drawing.Font("Tahoma", 15.0!, System.Drawing.FontStyle.Bold)
        Me.iconMax.ForeColor = System.Drawing.SystemColors.MenuText
        Me.iconMax.Location = New System.Drawing.Point(1112, 15)
        Me.iconMax.Name = "iconMax"
        Me.iconMax.Padding = New System.Windows.Forms.Padding(2)
        Me.iconMax.Size = New System.Drawing.Size(37, 34)
        Me.iconMax.TabIndex = 61
        Me.iconMax.Text = "□"
        Me.iconMax.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.iconMax, "Maximize application")
        '
        'iconMin
        '
        Me.iconMin.BackColor = System.Drawing.Color.Transparent
        Me.iconMin.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Bold)
        Me.iconMin.ForeColor = System.Drawing.SystemColors.MenuText
        Me.iconMin.Location = New System.Drawing.Point(1067, 19)
        Me.iconMin.Name = "iconMin"
        Me.iconMin.Size = New System.Drawing.Size(37, 30)
        Me.iconMin.TabIndex = 62
        Me.iconMin.Text = "–"
        Me.iconMin.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolTip1.SetToolTip(Me.iconMin, "Minimize application")
        Me.iconMin.Visible = False
        '
        'LabelProgress
        '
        Me.LabelProgress.AutoSize = True
        Me.LabelProgress.BackColor = System.Drawing.Color.Transparent
        Me.LabelProgress.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular)
        Me.LabelProgress.Location = New System.Drawing.Point(746, 755)
        Me.LabelProgress.Margin = New System.Windows.Forms.Padding(0)
        Me.LabelProgress.Name = "LabelProgress"
        Me.LabelProgress.Size = New System.Drawing.Size(40, 14)
        Me.LabelProgress.TabIndex = 223
        Me.LabelProgress.Text = "100%"
        Me.ToolTip1.SetToolTip(Me.LabelProgress, "Translation progress. Click for more stats")
        Me.LabelProgress.Visible = False
        '
        'LabelQAtape
        '
        Me.LabelQAtape.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.LabelQAtape.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.LabelQAtape.Location = New System.Drawing.Point(511, 140)
        Me.LabelQAtape.Margin = New System.Windows.Forms.Padding(0)
        Me.LabelQAtape.Name = "LabelQAtape"
        Me.LabelQAtape.Size = New System.Drawing.Size(116, 23)
        Me.LabelQAtape.TabIndex = 224
        Me.LabelQAtape.Text = "LabelQAtape"
        Me.LabelQAtape.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolTip1.SetToolTip(Me.LabelQAtape, "QA notifications. Right-click to manage.")
        Me.LabelQAtape.Visible = False
        '
        'ToolStripStatusLabel2
        '
        Me.ToolStripStatusLabel2.AutoEllipsis = True
        Me.ToolStripStatusLabel2.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.ToolStripStatusLabel2.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.ToolStripStatusLabel2.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.ToolStripStatusLabel2.Location = New System.Drawing.Point(311, 650)
        Me.ToolStripStatusLabel2.Name = "ToolStripStatusLabel2"
        Me.ToolStripStatusLabel2.Size = New System.Drawing.Size(253, 28)
        Me.ToolStripStatusLabel2.TabIndex = 183
        Me.ToolStripStatusLabel2.Tag = "x"
        Me.ToolStripStatusLabel2.Text = "ToolStripStatusLabel2"
        Me.ToolStripStatusLabel2.TextAlign = System.Drawing.ContentAlignment.BottomRight
        Me.ToolStripStatusLabel2.Visible = False
        '
        'ToolStripStatusLabel3
        '
        Me.ToolStripStatusLabel3.AutoEllipsis = True
        Me.ToolStripStatusLabel3.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.ToolStripStatusLabel3.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.ToolStripStatusLabel3.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.ToolStripStatusLabel3.Location = New System.Drawing.Point(659, 650)
        Me.ToolStripStatusLabel3.Name = "ToolStripStatusLabel3"
        Me.ToolStripStatusLabel3.Size = New System.Drawing.Size(269, 28)
        Me.ToolStripStatusLabel3.TabIndex = 196
        Me.ToolStripStatusLabel3.Tag = "x"
        Me.ToolStripStatusLabel3.Text = "ToolStripStatusLabel3"
        Me.ToolStripStatusLabel3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ToolStripStatusLabel3.Visible = False
        '
        'addressBox
        '
        Me.addressBox.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.addressBox.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.addressBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.addressBox.Font = New System.Drawing.Font("Arial Unicode MS", 12.0!, System.Drawing.FontStyle.Regular)
        Me.addressBox.Location = New System.Drawing.Point(91, 107)
        Me.addressBox.Margin = New System.Windows.Forms.Padding(0)
        Me.addressBox.MaxLength = 2000000
        Me.addressBox.MinimumSize = New System.Drawing.Size(58, 16)
        Me.addressBox.Name = "addressBox"
        Me.addressBox.Size = New System.Drawing.Size(406, 22)
        Me.addressBox.TabIndex = 10
        Me.addressBox.Text = "addressBox"
        Me.addressBox.Visible = False
        '
        'Button1
        '
        Me.Button1.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Button1.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Button1.Location = New System.Drawing.Point(3, 187)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 28)
        Me.Button1.TabIndex = 4
        Me.Button1.Text = "Filter"
        Me.Button1.UseVisualStyleBackColor = True
        Me.Button1.Visible = False
        '
        'tabLabel0
        '
        Me.tabLabel0.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.tabLabel0.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.tabLabel0.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabLabel0.Location = New System.Drawing.Point(91, 22)
        Me.tabLabel0.Margin = New System.Windows.Forms.Padding(0)
        Me.tabLabel0.Name = "tabLabel0"
        Me.tabLabel0.Padding = New System.Windows.Forms.Padding(2, 2, 0, 0)
        Me.tabLabel0.Size = New System.Drawing.Size(68, 27)
        Me.tabLabel0.TabIndex = 5
        Me.tabLabel0.Text = "tabLabel0"
        Me.tabLabel0.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabLabel0.Visible = False
        '
        'tabLabel1
        '
        Me.tabLabel1.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.tabLabel1.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.tabLabel1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabLabel1.Location = New System.Drawing.Point(256, 22)
        Me.tabLabel1.Margin = New System.Windows.Forms.Padding(0)
        Me.tabLabel1.Name = "tabLabel1"
        Me.tabLabel1.Padding = New System.Windows.Forms.Padding(2, 2, 0, 0)
        Me.tabLabel1.Size = New System.Drawing.Size(68, 27)
        Me.tabLabel1.TabIndex = 131
        Me.tabLabel1.Text = "tabLabel1"
        Me.tabLabel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabLabel1.Visible = False
        '
        'tabLabel2
        '
        Me.tabLabel2.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.tabLabel2.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.tabLabel2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabLabel2.Location = New System.Drawing.Point(410, 22)
        Me.tabLabel2.Margin = New System.Windows.Forms.Padding(0)
        Me.tabLabel2.Name = "tabLabel2"
        Me.tabLabel2.Padding = New System.Windows.Forms.Padding(2, 2, 0, 0)
        Me.tabLabel2.Size = New System.Drawing.Size(68, 27)
        Me.tabLabel2.TabIndex = 132
        Me.tabLabel2.Text = "tabLabel2"
        Me.tabLabel2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabLabel2.Visible = False
        '
        'tabLabel3
        '
        Me.tabLabel3.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.tabLabel3.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.tabLabel3.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabLabel3.Location = New System.Drawing.Point(572, 22)
        Me.tabLabel3.Margin = New System.Windows.Forms.Padding(0)
        Me.tabLabel3.Name = "tabLabel3"
        Me.tabLabel3.Padding = New System.Windows.Forms.Padding(2, 2, 0, 0)
        Me.tabLabel3.Size = New System.Drawing.Size(68, 27)
        Me.tabLabel3.TabIndex = 133
        Me.tabLabel3.Text = "tabLabel3"
        Me.tabLabel3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabLabel3.Visible = False
        '
        'tabLabel4
        '
        Me.tabLabel4.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.tabLabel4.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.tabLabel4.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabLabel4.Location = New System.Drawing.Point(725, 22)
        Me.tabLabel4.Margin = New System.Windows.Forms.Padding(0)
        Me.tabLabel4.Name = "tabLabel4"
        Me.tabLabel4.Padding = New System.Windows.Forms.Padding(2, 2, 0, 0)
        Me.tabLabel4.Size = New System.Drawing.Size(68, 27)
        Me.tabLabel4.TabIndex = 134
        Me.tabLabel4.Text = "tabLabel4"
        Me.tabLabel4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabLabel4.Visible = False
        '
        'gridLabelTestSize
        '
        Me.gridLabelTestSize.AutoSize = True
        Me.gridLabelTestSize.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.gridLabelTestSize.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.gridLabelTestSize.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.gridLabelTestSize.Location = New System.Drawing.Point(8, 158)
        Me.gridLabelTestSize.Margin = New System.Windows.Forms.Padding(0)
        Me.gridLabelTestSize.Name = "gridLabelTestSize"
        Me.gridLabelTestSize.Padding = New System.Windows.Forms.Padding(2)
        Me.gridLabelTestSize.Size = New System.Drawing.Size(117, 23)
        Me.gridLabelTestSize.TabIndex = 77
        Me.gridLabelTestSize.Text = "gridLabelTestSize"
        Me.gridLabelTestSize.Visible = False
        '
        'iconHamburger
        '
        Me.iconHamburger.BackColor = System.Drawing.Color.Transparent
        Me.iconHamburger.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular)
        Me.iconHamburger.ForeColor = System.Drawing.SystemColors.MenuText
        Me.iconHamburger.Location = New System.Drawing.Point(934, 104)
        Me.iconHamburger.Name = "iconHamburger"
        Me.iconHamburger.Padding = New System.Windows.Forms.Padding(1, 0, 0, 0)
        Me.iconHamburger.Size = New System.Drawing.Size(22, 31)
        Me.iconHamburger.TabIndex = 79
        Me.iconHamburger.Text = "☰"
        Me.iconHamburger.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.iconHamburger.Visible = False
        '
        'myScrollCursor
        '
        Me.myScrollCursor.BackColor = System.Drawing.Color.Black
        Me.myScrollCursor.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.myScrollCursor.ForeColor = System.Drawing.Color.Black
        Me.myScrollCursor.Location = New System.Drawing.Point(959, 206)
        Me.myScrollCursor.Margin = New System.Windows.Forms.Padding(0)
        Me.myScrollCursor.Name = "myScrollCursor"
        Me.myScrollCursor.Size = New System.Drawing.Size(12, 27)
        Me.myScrollCursor.TabIndex = 3
        Me.myScrollCursor.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.myScrollCursor.Visible = False
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'iconFileProperties
        '
        Me.iconFileProperties.BackColor = System.Drawing.Color.Transparent
        Me.iconFileProperties.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Regular)
        Me.iconFileProperties.Location = New System.Drawing.Point(-5, 377)
        Me.iconFileProperties.Margin = New System.Windows.Forms.Padding(0)
        Me.iconFileProperties.Name = "iconFileProperties"
        Me.iconFileProperties.Size = New System.Drawing.Size(24, 24)
        Me.iconFileProperties.TabIndex = 11
        Me.iconFileProperties.Text = "📄"
        Me.iconFileProperties.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.iconFileProperties.Visible = False
        '
        'MainGrid
        '
        Me.MainGrid.AllowDrop = True
        Me.MainGrid.AllowUserToAddRows = False
        Me.MainGrid.AllowUserToDeleteRows = False
        Me.MainGrid.AllowUserToResizeRows = False
        Me.MainGrid.BackgroundColor = System.Drawing.SystemColors.ControlLight
        Me.MainGrid.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.MainGrid.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.Disable
        Me.MainGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.MainGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column1, Me.Column2, Me.Column3, Me.Column4, Me.Column5, Me.Column6, Me.Column7, Me.Column8, Me.Column9, Me.Column10, Me.Column11, Me.Column12})
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.TopLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle3.Padding = New System.Windows.Forms.Padding(2)
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.MainGrid.DefaultCellStyle = DataGridViewCellStyle3
        Me.MainGrid.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.MainGrid.ReadOnly = True
        Me.MainGrid.Location = New System.Drawing.Point(91, 176)
        Me.MainGrid.Margin = New System.Windows.Forms.Padding(0)
        Me.MainGrid.MultiSelect = False
        Me.MainGrid.Name = "DGV"
        Me.MainGrid.RowHeadersVisible = False
        Me.MainGrid.RowHeadersWidth = 82
        Me.MainGrid.RowTemplate.Height = 33
        Me.MainGrid.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.MainGrid.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.MainGrid.ShowCellToolTips = False
        Me.MainGrid.Size = New System.Drawing.Size(810, 409)
        Me.MainGrid.TabIndex = 4
        Me.MainGrid.Visible = False
        '
        'Column1
        '
        Me.Column1.HeaderText = "Column1"
        Me.Column1.MinimumWidth = 10
        Me.Column1.Name = "Column1"
        Me.Column1.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column1.Width = 200
        '
        'Column2
        '
        Me.Column2.HeaderText = "Column2"
        Me.Column2.MinimumWidth = 10
        Me.Column2.Name = "Column2"
        Me.Column2.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column2.Width = 200
        '
        'Column3
        '
        Me.Column3.HeaderText = "Column3"
        Me.Column3.MinimumWidth = 10
        Me.Column3.Name = "Column3"
        Me.Column3.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column3.Width = 200
        '
        'Column4
        '
        Me.Column4.MinimumWidth = 10
        Me.Column4.Name = "Column4"
        Me.Column4.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column4.Width = 200
        '
        'Column5
        '
        Me.Column5.MinimumWidth = 10
        Me.Column5.Name = "Column5"
        Me.Column5.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column5.Width = 200
        '
        'Column6
        '
        Me.Column6.HeaderText = "Column6"
        Me.Column6.MinimumWidth = 10
        Me.Column6.Name = "Column6"
        Me.Column6.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column6.Width = 200
        '
        'Column7
        '
        Me.Column7.HeaderText = "Column7"
        Me.Column7.MinimumWidth = 10
        Me.Column7.Name = "Column7"
        Me.Column7.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column7.Width = 200
        '
        'Column8
        '
        Me.Column8.HeaderText = "Column8"
        Me.Column8.MinimumWidth = 10
        Me.Column8.Name = "Column8"
        Me.Column8.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column8.Width = 200
        '
        'Column9
        '
        Me.Column9.HeaderText = "Column9"
        Me.Column9.MinimumWidth = 10
        Me.Column9.Name = "Column9"
        Me.Column9.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column9.Width = 200
        '
        'Column10
        '
        Me.Column10.HeaderText = "Column10"
        Me.Column10.MinimumWidth = 10
        Me.Column10.Name = "Column10"
        Me.Column10.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column10.Width = 200
        '
        'Column11
        '
        Me.Column11.HeaderText = "Column11"
        Me.Column11.MinimumWidth = 10
        Me.Column11.Name = "Column11"
        Me.Column11.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column11.Width = 200
        '
        'Column12
        '
        Me.Column12.HeaderText = "Column12"
        Me.Column12.MinimumWidth = 10
        Me.Column12.Name = "Column12"
        Me.Column12.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column12.Width = 200
        '
        'DataGridView2
        '
        Me.DataGridView2.AllowUserToAddRows = False
        Me.DataGridView2.AllowUserToDeleteRows = False
        Me.DataGridView2.AllowUserToResizeColumns = False
        Me.DataGridView2.AllowUserToResizeRows = False
        Me.DataGridView2.CausesValidation = False
        Me.DataGridView2.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.SingleHorizontal
        Me.DataGridView2.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        Me.DataGridView2.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView2.ColumnHeadersVisible = False
        Me.DataGridView2.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column21, Me.Column22, Me.Column23})
        Me.DataGridView2.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnF2
        Me.DataGridView2.Location = New System.Drawing.Point(717, 193)
        Me.DataGridView2.MultiSelect = False
        Me.DataGridView2.Name = "DataGridView2"
        Me.DataGridView2.ReadOnly = True
        Me.DataGridView2.RowHeadersVisible = False
        Me.DataGridView2.RowHeadersWidth = 82
        Me.DataGridView2.RowTemplate.Height = 33
        Me.DataGridView2.RowTemplate.ReadOnly = True
        Me.DataGridView2.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridView2.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.DataGridView2.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridView2.ShowCellErrors = False
        Me.DataGridView2.ShowEditingIcon = False
        Me.DataGridView2.ShowRowErrors = False
        Me.DataGridView2.Size = New System.Drawing.Size(239, 193)
        Me.DataGridView2.StandardTab = True
        Me.DataGridView2.TabIndex = 127
        Me.DataGridView2.TabStop = False
        Me.DataGridView2.Visible = False
        '
        'Column21
        '
        Me.Column21.HeaderText = "Column21"
        Me.Column21.MinimumWidth = 2
        Me.Column21.Name = "Column21"
        Me.Column21.ReadOnly = True
        Me.Column21.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Column21.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column21.Width = 200
        '
        'Column22
        '
        Me.Column22.HeaderText = "Column22"
        Me.Column22.MinimumWidth = 10
        Me.Column22.Name = "Column22"
        Me.Column22.ReadOnly = True
        Me.Column22.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Column22.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column22.Width = 200
        '
        'Column23
        '
        Me.Column23.HeaderText = "Column23"
        Me.Column23.MinimumWidth = 10
        Me.Column23.Name = "Column23"
        Me.Column23.ReadOnly = True
        Me.Column23.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Column23.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column23.Width = 200
        '
        'textBoxMeasure
        '
        Me.textBoxMeasure.BackColor = System.Drawing.SystemColors.Window
        Me.textBoxMeasure.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.textBoxMeasure.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.textBoxMeasure.Location = New System.Drawing.Point(205, 138)
        Me.textBoxMeasure.Margin = New System.Windows.Forms.Padding(0)
        Me.textBoxMeasure.MaxLength = 2000000
        Me.textBoxMeasure.Multiline = True
        Me.textBoxMeasure.Name = "textBoxMeasure"
        Me.textBoxMeasure.Size = New System.Drawing.Size(256, 23)
        Me.textBoxMeasure.TabIndex = 181
        Me.textBoxMeasure.Text = "textBoxMeasure"
        Me.textBoxMeasure.Visible = False
        '
        'Timer1
        '
        Me.Timer1.Interval = 150
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.AutoEllipsis = True
        Me.ToolStripStatusLabel1.BackColor = System.Drawing.SystemColors.ButtonFace
        Me.ToolStripStatusLabel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.ToolStripStatusLabel1.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.ToolStripStatusLabel1.ImageAlign = System.Drawing.ContentAlignment.BottomRight
        Me.ToolStripStatusLabel1.Location = New System.Drawing.Point(34, 650)
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(241, 28)
        Me.ToolStripStatusLabel1.TabIndex = 2
        Me.ToolStripStatusLabel1.Tag = "x"
        Me.ToolStripStatusLabel1.Text = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.ToolStripStatusLabel1.Visible = False
        '
        'tabX4
        '
        Me.tabX4.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.tabX4.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.tabX4.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabX4.Location = New System.Drawing.Point(809, 22)
        Me.tabX4.Margin = New System.Windows.Forms.Padding(0)
        Me.tabX4.Name = "tabX4"
        Me.tabX4.Padding = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.tabX4.Size = New System.Drawing.Size(20, 27)
        Me.tabX4.TabIndex = 191
        Me.tabX4.Text = "x"
        Me.tabX4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tabX4.Visible = False
        '
        'tabX3
        '
        Me.tabX3.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.tabX3.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.tabX3.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabX3.Location = New System.Drawing.Point(656, 22)
        Me.tabX3.Margin = New System.Windows.Forms.Padding(0)
        Me.tabX3.Name = "tabX3"
        Me.tabX3.Padding = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.tabX3.Size = New System.Drawing.Size(20, 27)
        Me.tabX3.TabIndex = 190
        Me.tabX3.Text = "x"
        Me.tabX3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tabX3.Visible = False
        '
        'tabX2
        '
        Me.tabX2.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.tabX2.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.tabX2.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabX2.Location = New System.Drawing.Point(494, 22)
        Me.tabX2.Margin = New System.Windows.Forms.Padding(0)
        Me.tabX2.Name = "tabX2"
        Me.tabX2.Padding = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.tabX2.Size = New System.Drawing.Size(20, 27)
        Me.tabX2.TabIndex = 189
        Me.tabX2.Text = "x"
        Me.tabX2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tabX2.Visible = False
        '
        'tabX1
        '
        Me.tabX1.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.tabX1.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.tabX1.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabX1.Location = New System.Drawing.Point(340, 22)
        Me.tabX1.Margin = New System.Windows.Forms.Padding(0)
        Me.tabX1.Name = "tabX1"
        Me.tabX1.Padding = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.tabX1.Size = New System.Drawing.Size(20, 27)
        Me.tabX1.TabIndex = 188
        Me.tabX1.Text = "x"
        Me.tabX1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tabX1.Visible = False
        '
        'tabX0
        '
        Me.tabX0.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.tabX0.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.tabX0.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabX0.Location = New System.Drawing.Point(171, 22)
        Me.tabX0.Margin = New System.Windows.Forms.Padding(0)
        Me.tabX0.Name = "tabX0"
        Me.tabX0.Padding = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.tabX0.Size = New System.Drawing.Size(20, 27)
        Me.tabX0.TabIndex = 6
        Me.tabX0.Text = "x"
        Me.tabX0.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tabX0.Visible = False
        '
        'DataGridView3
        '
        Me.DataGridView3.AllowUserToAddRows = False
        Me.DataGridView3.AllowUserToDeleteRows = False
        Me.DataGridView3.AllowUserToResizeColumns = False
        Me.DataGridView3.AllowUserToResizeRows = False
        Me.DataGridView3.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.DataGridView3.CausesValidation = False
        Me.DataGridView3.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.SingleHorizontal
        Me.DataGridView3.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        Me.DataGridView3.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView3.ColumnHeadersVisible = False
        Me.DataGridView3.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Column30})
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.TopLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle4.Padding = New System.Windows.Forms.Padding(2)
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridView3.DefaultCellStyle = DataGridViewCellStyle4
        Me.DataGridView3.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnF2
        Me.DataGridView3.Location = New System.Drawing.Point(34, 690)
        Me.DataGridView3.MultiSelect = False
        Me.DataGridView3.Name = "DataGridView3"
        Me.DataGridView3.ReadOnly = True
        Me.DataGridView3.RowHeadersVisible = False
        Me.DataGridView3.RowHeadersWidth = 82
        Me.DataGridView3.RowTemplate.Height = 33
        Me.DataGridView3.RowTemplate.ReadOnly = True
        Me.DataGridView3.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridView3.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.DataGridView3.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.DataGridView3.ShowCellErrors = False
        Me.DataGridView3.ShowEditingIcon = False
        Me.DataGridView3.ShowRowErrors = False
        Me.DataGridView3.Size = New System.Drawing.Size(900, 42)
        Me.DataGridView3.StandardTab = True
        Me.DataGridView3.TabIndex = 8
        Me.DataGridView3.TabStop = False
        Me.DataGridView3.Visible = False
        '
        'Column30
        '
        Me.Column30.HeaderText = "Column30"
        Me.Column30.MinimumWidth = 10
        Me.Column30.Name = "Column30"
        Me.Column30.ReadOnly = True
        Me.Column30.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Column30.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.Column30.Width = 200
        '
        'DataGridView1
        '
        Me.DataGridView1.AllowUserToAddRows = False
        Me.DataGridView1.AllowUserToDeleteRows = False
        Me.DataGridView1.AllowUserToResizeColumns = False
        Me.DataGridView1.AllowUserToResizeRows = False
        Me.DataGridView1.CausesValidation = False
        Me.DataGridView1.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.SingleHorizontal
        Me.DataGridView1.ClipboardCopyMode = System.Windows.Forms.DataGridViewClipboardCopyMode.EnableWithoutHeaderText
        Me.DataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DataGridView1.ColumnHeadersVisible = False
        Me.DataGridView1.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn4, Me.DataGridViewTextBoxColumn5})
        Me.DataGridView1.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnF2
        Me.DataGridView1.Location = New System.Drawing.Point(717, 403)
        Me.DataGridView1.MultiSelect = False
        Me.DataGridView1.Name = "DataGridView1"
        Me.DataGridView1.ReadOnly = True
        Me.DataGridView1.RowHeadersVisible = False
        Me.DataGridView1.RowHeadersWidth = 82
        Me.DataGridView1.RowTemplate.Height = 33
        Me.DataGridView1.RowTemplate.ReadOnly = True
        Me.DataGridView1.RowTemplate.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridView1.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.DataGridView1.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.DataGridView1.ShowCellErrors = False
        Me.DataGridView1.ShowEditingIcon = False
        Me.DataGridView1.ShowRowErrors = False
        Me.DataGridView1.Size = New System.Drawing.Size(239, 193)
        Me.DataGridView1.StandardTab = True
        Me.DataGridView1.TabIndex = 197
        Me.DataGridView1.TabStop = False
        Me.DataGridView1.Visible = False
        '
        'DataGridViewTextBoxColumn4
        '
        Me.DataGridViewTextBoxColumn4.HeaderText = "Column21"
        Me.DataGridViewTextBoxColumn4.MinimumWidth = 4
        Me.DataGridViewTextBoxColumn4.Name = "DataGridViewTextBoxColumn4"
        Me.DataGridViewTextBoxColumn4.ReadOnly = True
        Me.DataGridViewTextBoxColumn4.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewTextBoxColumn4.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.DataGridViewTextBoxColumn4.Width = 200
        '
        'DataGridViewTextBoxColumn5
        '
        Me.DataGridViewTextBoxColumn5.HeaderText = "Column22"
        Me.DataGridViewTextBoxColumn5.MinimumWidth = 10
        Me.DataGridViewTextBoxColumn5.Name = "DataGridViewTextBoxColumn5"
        Me.DataGridViewTextBoxColumn5.ReadOnly = True
        Me.DataGridViewTextBoxColumn5.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.DataGridViewTextBoxColumn5.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.DataGridViewTextBoxColumn5.Width = 200
        '
        'tabSeps
        '
        Me.tabSeps.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.tabSeps.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.tabSeps.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.tabSeps.Location = New System.Drawing.Point(0, 59)
        Me.tabSeps.Margin = New System.Windows.Forms.Padding(0)
        Me.tabSeps.Name = "tabSeps"
        Me.tabSeps.Padding = New System.Windows.Forms.Padding(4, 2, 0, 0)
        Me.tabSeps.Size = New System.Drawing.Size(80, 34)
        Me.tabSeps.TabIndex = 12
        Me.tabSeps.Text = "tabSeps"
        Me.tabSeps.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tabSeps.Visible = False
        '
        'ProgressBar1
        '
        Me.ProgressBar1.BackColor = System.Drawing.Color.Silver
        Me.ProgressBar1.ForeColor = System.Drawing.Color.PaleTurquoise
        Me.ProgressBar1.Location = New System.Drawing.Point(463, 81)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(177, 21)
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ProgressBar1.TabIndex = 201
        Me.ProgressBar1.Visible = False
        '
        'myScrollDown
        '
        Me.myScrollDown.BackColor = System.Drawing.Color.Transparent
        Me.myScrollDown.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.myScrollDown.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Bold)
        Me.myScrollDown.Location = New System.Drawing.Point(970, 558)
        Me.myScrollDown.Margin = New System.Windows.Forms.Padding(0)
        Me.myScrollDown.Name = "myScrollDown"
        Me.myScrollDown.Size = New System.Drawing.Size(14, 18)
        Me.myScrollDown.TabIndex = 202
        Me.myScrollDown.Text = "▼"
        Me.myScrollDown.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.myScrollDown.Visible = False
        '
        'myScrollUp
        '
        Me.myScrollUp.BackColor = System.Drawing.Color.Transparent
        Me.myScrollUp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.myScrollUp.Font = New System.Drawing.Font("Tahoma", 15.75!, System.Drawing.FontStyle.Regular)
        Me.myScrollUp.Location = New System.Drawing.Point(957, 153)
        Me.myScrollUp.Margin = New System.Windows.Forms.Padding(0)
        Me.myScrollUp.Name = "myScrollUp"
        Me.myScrollUp.Size = New System.Drawing.Size(14, 18)
        Me.myScrollUp.TabIndex = 203
        Me.myScrollUp.Text = "▲"
        Me.myScrollUp.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.myScrollUp.Visible = False
        '
        'webTestBox
        '
        Me.webTestBox.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.webTestBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.webTestBox.Font = New System.Drawing.Font("Arial Unicode MS", 14.25!, System.Drawing.FontStyle.Regular)
        Me.webTestBox.Location = New System.Drawing.Point(18, 248)
        Me.webTestBox.Margin = New System.Windows.Forms.Padding(0)
        Me.webTestBox.MaxLength = 2000000
        Me.webTestBox.MinimumSize = New System.Drawing.Size(58, 16)
        Me.webTestBox.Multiline = True
        Me.webTestBox.Name = "webTestBox"
        Me.webTestBox.Size = New System.Drawing.Size(443, 33)
        Me.webTestBox.TabIndex = 204
        Me.webTestBox.Text = "webTestBox"
        Me.webTestBox.Visible = False
        '
        'gridEditBox
        '
        Me.gridEditBox.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.gridEditBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.gridEditBox.Font = New System.Drawing.Font("Arial Unicode MS", 15.75!, System.Drawing.FontStyle.Regular)
        Me.gridEditBox.Location = New System.Drawing.Point(35, 301)
        Me.gridEditBox.Margin = New System.Windows.Forms.Padding(0)
        Me.gridEditBox.MaxLength = 2000000
        Me.gridEditBox.MinimumSize = New System.Drawing.Size(58, 16)
        Me.gridEditBox.Multiline = True
        Me.gridEditBox.Name = "gridEditBox"
        Me.gridEditBox.Size = New System.Drawing.Size(443, 38)
        Me.gridEditBox.TabIndex = 205
        Me.gridEditBox.Text = "gridEditBox"
        Me.gridEditBox.Visible = False
        '
        'WebBrowserSource
        '
        Me.WebBrowserSource.AllowNavigation = False
        Me.WebBrowserSource.IsWebBrowserContextMenuEnabled = False
        Me.WebBrowserSource.Location = New System.Drawing.Point(122, 403)
        Me.WebBrowserSource.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowserSource.Name = "WebBrowserSource"
        Me.WebBrowserSource.Size = New System.Drawing.Size(517, 52)
        Me.WebBrowserSource.TabIndex = 206
        Me.WebBrowserSource.WebBrowserShortcutsEnabled = False
        '
        'WebBrowserTarget
        '
        Me.WebBrowserTarget.AllowNavigation = False
        Me.WebBrowserTarget.IsWebBrowserContextMenuEnabled = False
        Me.WebBrowserTarget.Location = New System.Drawing.Point(122, 475)
        Me.WebBrowserTarget.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowserTarget.Name = "WebBrowserTarget"
        Me.WebBrowserTarget.ScriptErrorsSuppressed = True
        Me.WebBrowserTarget.Size = New System.Drawing.Size(518, 44)
        Me.WebBrowserTarget.TabIndex = 207
        '
        'tButton12
        '
        Me.tButton12.AutoSize = True
        Me.tButton12.BackColor = System.Drawing.Color.LightGray
        Me.tButton12.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular)
        Me.tButton12.Location = New System.Drawing.Point(367, 816)
        Me.tButton12.MinimumSize = New System.Drawing.Size(0, 25)
        Me.tButton12.Name = "tButton12"
        Me.tButton12.Size = New System.Drawing.Size(35, 25)
        Me.tButton12.TabIndex = 214
        Me.tButton12.Text = "Btn12"
        Me.tButton12.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tButton13
        '
        Me.tButton13.AutoSize = True
        Me.tButton13.BackColor = System.Drawing.Color.LightGray
        Me.tButton13.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular)
        Me.tButton13.Location = New System.Drawing.Point(408, 816)
        Me.tButton13.MinimumSize = New System.Drawing.Size(0, 25)
        Me.tButton13.Name = "tButton13"
        Me.tButton13.Size = New System.Drawing.Size(35, 25)
        Me.tButton13.TabIndex = 215
        Me.tButton13.Text = "Btn13"
        Me.tButton13.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tButton11
        '
        Me.tButton11.AutoSize = True
        Me.tButton11.BackColor = System.Drawing.Color.LightGray
        Me.tButton11.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular)
        Me.tButton11.Location = New System.Drawing.Point(285, 816)
        Me.tButton11.MinimumSize = New System.Drawing.Size(0, 25)
        Me.tButton11.Name = "tButton11"
        Me.tButton11.Size = New System.Drawing.Size(35, 25)
        Me.tButton11.TabIndex = 221
        Me.tButton11.Text = "Btn11"
        Me.tButton11.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tButton10
        '
        Me.tButton10.AutoSize = True
        Me.tButton10.BackColor = System.Drawing.Color.LightGray
        Me.tButton10.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular)
        Me.tButton10.Location = New System.Drawing.Point(326, 816)
        Me.tButton10.MinimumSize = New System.Drawing.Size(0, 25)
        Me.tButton10.Name = "tButton10"
        Me.tButton10.Size = New System.Drawing.Size(35, 25)
        Me.tButton10.TabIndex = 220
        Me.tButton10.Text = "Btn10"
        Me.tButton10.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tButton9
        '
        Me.tButton9.AutoSize = True
        Me.tButton9.BackColor = System.Drawing.Color.LightGray
        Me.tButton9.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular)
        Me.tButton9.Location = New System.Drawing.Point(250, 816)
        Me.tButton9.MinimumSize = New System.Drawing.Size(0, 25)
        Me.tButton9.Name = "tButton9"
        Me.tButton9.Size = New System.Drawing.Size(29, 25)
        Me.tButton9.TabIndex = 219
        Me.tButton9.Text = "Btn9"
        Me.tButton9.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tButton14
        '
        Me.tButton14.AutoSize = True
        Me.tButton14.BackColor = System.Drawing.Color.LightGray
        Me.tButton14.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular)
        Me.tButton14.Location = New System.Drawing.Point(449, 816)
        Me.tButton14.MinimumSize = New System.Drawing.Size(0, 25)
        Me.tButton14.Name = "tButton14"
        Me.tButton14.Size = New System.Drawing.Size(18, 25)
        Me.tButton14.TabIndex = 222
        Me.tButton14.Text = "All"
        Me.tButton14.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tabBack
        '
        Me.tabBack.BackColor = System.Drawing.SystemColors.ScrollBar
        Me.tabBack.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.tabBack.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.tabBack.Location = New System.Drawing.Point(0, 26)
        Me.tabBack.Margin = New System.Windows.Forms.Padding(0)
        Me.tabBack.Name = "tabBack"
        Me.tabBack.Padding = New System.Windows.Forms.Padding(4, 2, 0, 0)
        Me.tabBack.Size = New System.Drawing.Size(80, 33)
        Me.tabBack.TabIndex = 13
        Me.tabBack.Text = "tabBack"
        Me.tabBack.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.tabBack.Visible = False
        '
        'catLabelTestSize
        '
        Me.catLabelTestSize.AutoSize = True
        Me.catLabelTestSize.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.catLabelTestSize.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.catLabelTestSize.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.catLabelTestSize.Location = New System.Drawing.Point(32, 755)
        Me.catLabelTestSize.Margin = New System.Windows.Forms.Padding(0)
        Me.catLabelTestSize.Name = "catLabelTestSize"
        Me.catLabelTestSize.Padding = New System.Windows.Forms.Padding(2)
        Me.catLabelTestSize.Size = New System.Drawing.Size(113, 23)
        Me.catLabelTestSize.TabIndex = 225
        Me.catLabelTestSize.Text = "catLabelTestSize"
        Me.catLabelTestSize.Visible = False
        '
        'Solnorix
        '
        Me.AllowDrop = True
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ControlLightLight
        Me.ClientSize = New System.Drawing.Size(1846, 1084)
        Me.ControlBox = False
        Me.Controls.Add(Me.catLabelTestSize)
        Me.Controls.Add(Me.LabelQAtape)
        Me.Controls.Add(Me.LabelProgress)
        Me.Controls.Add(Me.tButton14)
        Me.Controls.Add(Me.tButton11)
        Me.Controls.Add(Me.tButton10)
        Me.Controls.Add(Me.tButton9)
        Me.Controls.Add(Me.tButton8)
        Me.Controls.Add(Me.tButton7)
        Me.Controls.Add(Me.tButton6)
        Me.Controls.Add(Me.tButton13)
        Me.Controls.Add(Me.tButton12)
        Me.Controls.Add(Me.tButton5)
        Me.Controls.Add(Me.tButton4)
        Me.Controls.Add(Me.tButton3)
        Me.Controls.Add(Me.tButton2)
        Me.Controls.Add(Me.tButton1)
        Me.Controls.Add(Me.TrackBar1)
        Me.Controls.Add(Me.WebBrowserTarget)
        Me.Controls.Add(Me.WebBrowserSource)
        Me.Controls.Add(Me.gridEditBox)
        Me.Controls.Add(Me.myScrollUp)
        Me.Controls.Add(Me.myScrollDown)
        Me.Controls.Add(Me.ProgressBar1)
        Me.Controls.Add(Me.tabSeps)
        Me.Controls.Add(Me.tabBack)
        Me.Controls.Add(Me.DataGridView1)
        Me.Controls.Add(Me.ToolStripStatusLabel3)
        Me.Controls.Add(Me.DataGridView2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.tabX4)
        Me.Controls.Add(Me.tabX3)
        Me.Controls.Add(Me.tabX2)
        Me.Controls.Add(Me.tabX1)
        Me.Controls.Add(Me.tabX0)
        Me.Controls.Add(Me.ToolStripStatusLabel2)
        Me.Controls.Add(Me.ToolStripStatusLabel1)
        Me.Controls.Add(Me.textBoxMeasure)
        Me.Controls.Add(Me.gridLabelTestSize)
        Me.Controls.Add(Me.MainGrid)
        Me.Controls.Add(Me.findPrevIcon)
        Me.Controls.Add(Me.findNextIcon)
        Me.Controls.Add(Me.findCaseIcon)
        Me.Controls.Add(Me.findWholeIcon)
        Me.Controls.Add(Me.tabLabel4)
        Me.Controls.Add(Me.tabLabel3)
        Me.Controls.Add(Me.tabLabel2)
        Me.Controls.Add(Me.tabLabel1)
        Me.Controls.Add(Me.tabLabel0)
        Me.Controls.Add(Me.iconFileProperties)
        Me.Controls.Add(Me.searchBox)
        Me.Controls.Add(Me.addressBox)
        Me.Controls.Add(Me.searchIcon)
        Me.Controls.Add(Me.iconHamburger)
        Me.Controls.Add(Me.iconBrowse)
        Me.Controls.Add(Me.iconMin)
        Me.Controls.Add(Me.iconMax)
        Me.Controls.Add(Me.iconClose)
        Me.Controls.Add(Me.myScrollCursor)
        Me.Controls.Add(Me.DataGridView3)
        Me.Controls.Add(Me.webTestBox)
        Me.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Regular)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(46, 499)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Solnorix"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        CType(Me.TrackBar1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.MainGrid, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridView2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridView3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.DataGridView1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
