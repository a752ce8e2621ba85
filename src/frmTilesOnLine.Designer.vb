Partial Friend Class frmTilesOnLine
  Inherits System.Windows.Forms.Form

  'Примечание. Следующая процедура является обязательной для конструктора форм Windows Forms
  'Для ее изменения используйте конструктор форм Windows Form.  
  'Не изменяйте ее в редакторе исходного кода.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmTilesOnLine))
    Me.MainMenu1 = New System.Windows.Forms.MenuStrip()
    Me.mnuSet = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuZoomToLayer = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuZoomToStart = New System.Windows.Forms.ToolStripMenuItem()
    Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
    Me.mnuPinWindow = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuHide = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuSep0 = New System.Windows.Forms.ToolStripSeparator()
    Me.mnuMercatorAuxilarySphere = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuMercatorWGS84 = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuMercatorSphereEsri = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuMercatorSphereWeb = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuSep = New System.Windows.Forms.ToolStripSeparator()
    Me.mnuEditIni = New System.Windows.Forms.ToolStripMenuItem()
    Me.mnuSep2 = New System.Windows.Forms.ToolStripSeparator()
    Me.mnuAbout = New System.Windows.Forms.ToolStripMenuItem()
    Me.ContextMenuLayer = New System.Windows.Forms.ContextMenuStrip(Me.components)
    Me.cmnuZoomToLayer = New System.Windows.Forms.ToolStripMenuItem()
    Me.cmnuZoomToStart = New System.Windows.Forms.ToolStripMenuItem()
    Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
    Me.SliderZoom = New System.Windows.Forms.TrackBar()
    Me.chkCombine = New System.Windows.Forms.CheckBox()
    Me.chkClip = New System.Windows.Forms.CheckBox()
    Me.Panel1 = New System.Windows.Forms.Panel()
    Me.lstLayers = New System.Windows.Forms.CheckedListBox()
    Me.Panel2 = New System.Windows.Forms.Panel()
    Me.lblZoom = New System.Windows.Forms.Label()
    Me.Panel3 = New System.Windows.Forms.Panel()
    Me.cmdDownloaderStop = New System.Windows.Forms.Button()
    Me.cmdStopDownload = New System.Windows.Forms.Button()
    Me.chkFixedZoom = New System.Windows.Forms.CheckBox()
    Me.cmdStopKachalka = New System.Windows.Forms.Button()
    Me.chkDiscreteZoom = New System.Windows.Forms.CheckBox()
    Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
    Me.TabControl1 = New System.Windows.Forms.TabControl()
    Me.TabPage1 = New System.Windows.Forms.TabPage()
    Me.TabPage2 = New System.Windows.Forms.TabPage()
    Me.TabControl2 = New System.Windows.Forms.TabControl()
    Me.TabPage5 = New System.Windows.Forms.TabPage()
    Me.chkJustUpload = New System.Windows.Forms.CheckBox()
    Me.chkMosaicOnLayers = New System.Windows.Forms.CheckBox()
    Me.chkShowBBox = New System.Windows.Forms.CheckBox()
    Me.chkSelected = New System.Windows.Forms.CheckBox()
    Me.txtYmax = New System.Windows.Forms.TextBox()
    Me.Label4 = New System.Windows.Forms.Label()
    Me.txtXmax = New System.Windows.Forms.TextBox()
    Me.UpDownLevel = New System.Windows.Forms.NumericUpDown()
    Me.cmdGetEnvelope = New System.Windows.Forms.Button()
    Me.Label3 = New System.Windows.Forms.Label()
    Me.Label1 = New System.Windows.Forms.Label()
    Me.lblLevel = New System.Windows.Forms.Label()
    Me.txtYmin = New System.Windows.Forms.TextBox()
    Me.txtXmin = New System.Windows.Forms.TextBox()
    Me.Label2 = New System.Windows.Forms.Label()
    Me.TabPage3 = New System.Windows.Forms.TabPage()
    Me.txtOutRaster = New System.Windows.Forms.TextBox()
    Me.cmdMosaicFile = New System.Windows.Forms.Button()
    Me.lblOutputMosaic = New System.Windows.Forms.Label()
    Me.chkAddToTOC = New System.Windows.Forms.CheckBox()
    Me.TabPage4 = New System.Windows.Forms.TabPage()
    Me.cmdMosaicStopDownload = New System.Windows.Forms.Button()
    Me.lblMosaicMsg = New System.Windows.Forms.Label()
    Me.MosaicProgressBar = New System.Windows.Forms.ProgressBar()
    Me.cmdMosaic = New System.Windows.Forms.Button()
    Me.TabPage6 = New System.Windows.Forms.TabPage()
    Me.grpProxy = New System.Windows.Forms.GroupBox()
    Me.chkSavePassword = New System.Windows.Forms.CheckBox()
    Me.cmdSaveProxySettings = New System.Windows.Forms.Button()
    Me.txtDomain = New System.Windows.Forms.TextBox()
    Me.lblDomain = New System.Windows.Forms.Label()
    Me.lblPort = New System.Windows.Forms.Label()
    Me.txtPassword = New System.Windows.Forms.TextBox()
    Me.txtLogin = New System.Windows.Forms.TextBox()
    Me.txtPort = New System.Windows.Forms.TextBox()
    Me.txtProxyHost = New System.Windows.Forms.TextBox()
    Me.lblProxyHost = New System.Windows.Forms.Label()
    Me.lblPassword = New System.Windows.Forms.Label()
    Me.lblLogin = New System.Windows.Forms.Label()
    Me.chkProxy = New System.Windows.Forms.CheckBox()
    Me.GroupCash = New System.Windows.Forms.GroupBox()
    Me.RadioInet = New System.Windows.Forms.RadioButton()
    Me.RadioCash = New System.Windows.Forms.RadioButton()
    Me.RadioCashInet = New System.Windows.Forms.RadioButton()
    Me.MainMenu1.SuspendLayout()
    Me.ContextMenuLayer.SuspendLayout()
    CType(Me.SliderZoom, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.Panel1.SuspendLayout()
    Me.Panel2.SuspendLayout()
    Me.Panel3.SuspendLayout()
    Me.TabControl1.SuspendLayout()
    Me.TabPage1.SuspendLayout()
    Me.TabPage2.SuspendLayout()
    Me.TabControl2.SuspendLayout()
    Me.TabPage5.SuspendLayout()
    CType(Me.UpDownLevel, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.TabPage3.SuspendLayout()
    Me.TabPage6.SuspendLayout()
    Me.grpProxy.SuspendLayout()
    Me.GroupCash.SuspendLayout()
    Me.SuspendLayout()
    '
    'MainMenu1
    '
    Me.MainMenu1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuSet})
    Me.MainMenu1.Location = New System.Drawing.Point(0, 0)
    Me.MainMenu1.Name = "MainMenu1"
    Me.MainMenu1.Size = New System.Drawing.Size(257, 24)
    Me.MainMenu1.TabIndex = 8
    '
    'mnuSet
    '
    Me.mnuSet.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuZoomToLayer, Me.mnuZoomToStart, Me.ToolStripSeparator1, Me.mnuPinWindow, Me.mnuHide, Me.mnuSep0, Me.mnuMercatorAuxilarySphere, Me.mnuMercatorWGS84, Me.mnuMercatorSphereEsri, Me.mnuMercatorSphereWeb, Me.mnuSep, Me.mnuEditIni, Me.mnuSep2, Me.mnuAbout})
    Me.mnuSet.Name = "mnuSet"
    Me.mnuSet.Size = New System.Drawing.Size(73, 20)
    Me.mnuSet.Text = "Настройки"
    '
    'mnuZoomToLayer
    '
    Me.mnuZoomToLayer.Name = "mnuZoomToLayer"
    Me.mnuZoomToLayer.Size = New System.Drawing.Size(361, 22)
    Me.mnuZoomToLayer.Text = "Показать весь слой"
    '
    'mnuZoomToStart
    '
    Me.mnuZoomToStart.Name = "mnuZoomToStart"
    Me.mnuZoomToStart.Size = New System.Drawing.Size(361, 22)
    Me.mnuZoomToStart.Text = "Показать начальное положение слоя"
    '
    'ToolStripSeparator1
    '
    Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
    Me.ToolStripSeparator1.Size = New System.Drawing.Size(358, 6)
    '
    'mnuPinWindow
    '
    Me.mnuPinWindow.Name = "mnuPinWindow"
    Me.mnuPinWindow.Size = New System.Drawing.Size(361, 22)
    Me.mnuPinWindow.Text = "Окно сверху"
    '
    'mnuHide
    '
    Me.mnuHide.Name = "mnuHide"
    Me.mnuHide.Size = New System.Drawing.Size(361, 22)
    Me.mnuHide.Text = "Скрыть окно"
    '
    'mnuSep0
    '
    Me.mnuSep0.Name = "mnuSep0"
    Me.mnuSep0.Size = New System.Drawing.Size(358, 6)
    '
    'mnuMercatorAuxilarySphere
    '
    Me.mnuMercatorAuxilarySphere.Name = "mnuMercatorAuxilarySphere"
    Me.mnuMercatorAuxilarySphere.Size = New System.Drawing.Size(361, 22)
    Me.mnuMercatorAuxilarySphere.Text = "Проекция Меркатор Auxilary Sphere (Google projection)"
    '
    'mnuMercatorWGS84
    '
    Me.mnuMercatorWGS84.Name = "mnuMercatorWGS84"
    Me.mnuMercatorWGS84.Size = New System.Drawing.Size(361, 22)
    Me.mnuMercatorWGS84.Text = "Проекция Меркатор на WGS84"
    '
    'mnuMercatorSphereEsri
    '
    Me.mnuMercatorSphereEsri.Name = "mnuMercatorSphereEsri"
    Me.mnuMercatorSphereEsri.Size = New System.Drawing.Size(361, 22)
    Me.mnuMercatorSphereEsri.Text = "Проекция Меркатор на сфере (ESRI)"
    '
    'mnuMercatorSphereWeb
    '
    Me.mnuMercatorSphereWeb.Name = "mnuMercatorSphereWeb"
    Me.mnuMercatorSphereWeb.Size = New System.Drawing.Size(361, 22)
    Me.mnuMercatorSphereWeb.Text = "Проекция Меркатор на сфере (WEB)"
    '
    'mnuSep
    '
    Me.mnuSep.Name = "mnuSep"
    Me.mnuSep.Size = New System.Drawing.Size(358, 6)
    '
    'mnuEditIni
    '
    Me.mnuEditIni.Name = "mnuEditIni"
    Me.mnuEditIni.Size = New System.Drawing.Size(361, 22)
    Me.mnuEditIni.Text = "Редактор INI"
    '
    'mnuSep2
    '
    Me.mnuSep2.Name = "mnuSep2"
    Me.mnuSep2.Size = New System.Drawing.Size(358, 6)
    '
    'mnuAbout
    '
    Me.mnuAbout.Name = "mnuAbout"
    Me.mnuAbout.Size = New System.Drawing.Size(361, 22)
    Me.mnuAbout.Text = "О программе..."
    '
    'ContextMenuLayer
    '
    Me.ContextMenuLayer.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.cmnuZoomToLayer, Me.cmnuZoomToStart})
    Me.ContextMenuLayer.Name = "ContextMenuLayer"
    Me.ContextMenuLayer.Size = New System.Drawing.Size(294, 48)
    '
    'cmnuZoomToLayer
    '
    Me.cmnuZoomToLayer.Name = "cmnuZoomToLayer"
    Me.cmnuZoomToLayer.Size = New System.Drawing.Size(293, 22)
    Me.cmnuZoomToLayer.Text = "Показать весь слой"
    '
    'cmnuZoomToStart
    '
    Me.cmnuZoomToStart.Name = "cmnuZoomToStart"
    Me.cmnuZoomToStart.Size = New System.Drawing.Size(293, 22)
    Me.cmnuZoomToStart.Text = " Показать начальное положение слоя"
    '
    'SliderZoom
    '
    Me.SliderZoom.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.SliderZoom.Location = New System.Drawing.Point(4, 3)
    Me.SliderZoom.Maximum = -1
    Me.SliderZoom.Minimum = -17
    Me.SliderZoom.Name = "SliderZoom"
    Me.SliderZoom.Orientation = System.Windows.Forms.Orientation.Vertical
    Me.SliderZoom.Size = New System.Drawing.Size(45, 229)
    Me.SliderZoom.TabIndex = 12
    Me.SliderZoom.TickStyle = System.Windows.Forms.TickStyle.TopLeft
    Me.ToolTip1.SetToolTip(Me.SliderZoom, "level")
    Me.SliderZoom.Value = -1
    '
    'chkCombine
    '
    Me.chkCombine.AutoSize = True
    Me.chkCombine.Location = New System.Drawing.Point(6, 47)
    Me.chkCombine.Name = "chkCombine"
    Me.chkCombine.Size = New System.Drawing.Size(86, 17)
    Me.chkCombine.TabIndex = 9
    Me.chkCombine.Text = "объединить"
    Me.ToolTip1.SetToolTip(Me.chkCombine, "добавить к существующему")
    Me.chkCombine.UseVisualStyleBackColor = True
    '
    'chkClip
    '
    Me.chkClip.AutoSize = True
    Me.chkClip.Location = New System.Drawing.Point(98, 47)
    Me.chkClip.Name = "chkClip"
    Me.chkClip.Size = New System.Drawing.Size(73, 17)
    Me.chkClip.TabIndex = 13
    Me.chkClip.Text = "обрезать"
    Me.ToolTip1.SetToolTip(Me.chkClip, "обрезать мозаику по рамке")
    Me.chkClip.UseVisualStyleBackColor = True
    '
    'Panel1
    '
    Me.Panel1.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                Or System.Windows.Forms.AnchorStyles.Left) _
                Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.Panel1.Controls.Add(Me.lstLayers)
    Me.Panel1.Location = New System.Drawing.Point(6, 6)
    Me.Panel1.MinimumSize = New System.Drawing.Size(156, 263)
    Me.Panel1.Name = "Panel1"
    Me.Panel1.Size = New System.Drawing.Size(176, 319)
    Me.Panel1.TabIndex = 12
    '
    'lstLayers
    '
    Me.lstLayers.BackColor = System.Drawing.SystemColors.Window
    Me.lstLayers.ContextMenuStrip = Me.ContextMenuLayer
    Me.lstLayers.Cursor = System.Windows.Forms.Cursors.Default
    Me.lstLayers.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lstLayers.ForeColor = System.Drawing.SystemColors.WindowText
    Me.lstLayers.Location = New System.Drawing.Point(0, 0)
    Me.lstLayers.Margin = New System.Windows.Forms.Padding(1)
    Me.lstLayers.MinimumSize = New System.Drawing.Size(155, 259)
    Me.lstLayers.Name = "lstLayers"
    Me.lstLayers.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.lstLayers.Size = New System.Drawing.Size(176, 319)
    Me.lstLayers.TabIndex = 1
    Me.lstLayers.ThreeDCheckBoxes = True
    '
    'Panel2
    '
    Me.Panel2.Controls.Add(Me.SliderZoom)
    Me.Panel2.Controls.Add(Me.lblZoom)
    Me.Panel2.Dock = System.Windows.Forms.DockStyle.Right
    Me.Panel2.Location = New System.Drawing.Point(194, 3)
    Me.Panel2.Name = "Panel2"
    Me.Panel2.Size = New System.Drawing.Size(52, 322)
    Me.Panel2.TabIndex = 13
    '
    'lblZoom
    '
    Me.lblZoom.AutoSize = True
    Me.lblZoom.BackColor = System.Drawing.SystemColors.Control
    Me.lblZoom.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
    Me.lblZoom.Cursor = System.Windows.Forms.Cursors.Default
    Me.lblZoom.ForeColor = System.Drawing.SystemColors.ControlText
    Me.lblZoom.Location = New System.Drawing.Point(18, 242)
    Me.lblZoom.Name = "lblZoom"
    Me.lblZoom.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.lblZoom.Size = New System.Drawing.Size(18, 15)
    Me.lblZoom.TabIndex = 11
    Me.lblZoom.Text = "   "
    Me.lblZoom.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'Panel3
    '
    Me.Panel3.Controls.Add(Me.cmdDownloaderStop)
    Me.Panel3.Controls.Add(Me.cmdStopDownload)
    Me.Panel3.Controls.Add(Me.chkFixedZoom)
    Me.Panel3.Controls.Add(Me.cmdStopKachalka)
    Me.Panel3.Controls.Add(Me.chkDiscreteZoom)
    Me.Panel3.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.Panel3.Location = New System.Drawing.Point(3, 325)
    Me.Panel3.Name = "Panel3"
    Me.Panel3.Size = New System.Drawing.Size(243, 48)
    Me.Panel3.TabIndex = 14
    '
    'cmdDownloaderStop
    '
    Me.cmdDownloaderStop.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
    Me.cmdDownloaderStop.Location = New System.Drawing.Point(180, 18)
    Me.cmdDownloaderStop.Name = "cmdDownloaderStop"
    Me.cmdDownloaderStop.Size = New System.Drawing.Size(50, 25)
    Me.cmdDownloaderStop.TabIndex = 16
    Me.cmdDownloaderStop.Text = "Стоп"
    Me.cmdDownloaderStop.UseVisualStyleBackColor = False
    Me.cmdDownloaderStop.Visible = False
    '
    'cmdStopDownload
    '
    Me.cmdStopDownload.BackColor = System.Drawing.Color.LightSalmon
    Me.cmdStopDownload.Font = New System.Drawing.Font("Wingdings", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(2, Byte))
    Me.cmdStopDownload.Location = New System.Drawing.Point(343, 40)
    Me.cmdStopDownload.Name = "cmdStopDownload"
    Me.cmdStopDownload.Size = New System.Drawing.Size(28, 22)
    Me.cmdStopDownload.TabIndex = 15
    Me.cmdStopDownload.Text = "n"
    Me.cmdStopDownload.UseVisualStyleBackColor = False
    Me.cmdStopDownload.Visible = False
    '
    'chkFixedZoom
    '
    Me.chkFixedZoom.BackColor = System.Drawing.SystemColors.Control
    Me.chkFixedZoom.Cursor = System.Windows.Forms.Cursors.Default
    Me.chkFixedZoom.ForeColor = System.Drawing.SystemColors.ControlText
    Me.chkFixedZoom.Location = New System.Drawing.Point(12, 26)
    Me.chkFixedZoom.Name = "chkFixedZoom"
    Me.chkFixedZoom.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.chkFixedZoom.Size = New System.Drawing.Size(145, 17)
    Me.chkFixedZoom.TabIndex = 14
    Me.chkFixedZoom.Text = "зафиксировать уровень"
    Me.chkFixedZoom.UseVisualStyleBackColor = False
    '
    'cmdStopKachalka
    '
    Me.cmdStopKachalka.BackColor = System.Drawing.SystemColors.Control
    Me.cmdStopKachalka.Cursor = System.Windows.Forms.Cursors.Default
    Me.cmdStopKachalka.ForeColor = System.Drawing.SystemColors.ControlText
    Me.cmdStopKachalka.Image = CType(resources.GetObject("cmdStopKachalka.Image"), System.Drawing.Image)
    Me.cmdStopKachalka.Location = New System.Drawing.Point(343, 68)
    Me.cmdStopKachalka.Name = "cmdStopKachalka"
    Me.cmdStopKachalka.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.cmdStopKachalka.Size = New System.Drawing.Size(33, 25)
    Me.cmdStopKachalka.TabIndex = 13
    Me.cmdStopKachalka.TextAlign = System.Drawing.ContentAlignment.BottomCenter
    Me.cmdStopKachalka.UseVisualStyleBackColor = False
    Me.cmdStopKachalka.Visible = False
    '
    'chkDiscreteZoom
    '
    Me.chkDiscreteZoom.BackColor = System.Drawing.SystemColors.Control
    Me.chkDiscreteZoom.Checked = True
    Me.chkDiscreteZoom.CheckState = System.Windows.Forms.CheckState.Checked
    Me.chkDiscreteZoom.Cursor = System.Windows.Forms.Cursors.Default
    Me.chkDiscreteZoom.ForeColor = System.Drawing.SystemColors.ControlText
    Me.chkDiscreteZoom.Location = New System.Drawing.Point(12, 3)
    Me.chkDiscreteZoom.Name = "chkDiscreteZoom"
    Me.chkDiscreteZoom.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.chkDiscreteZoom.Size = New System.Drawing.Size(147, 17)
    Me.chkDiscreteZoom.TabIndex = 12
    Me.chkDiscreteZoom.Text = "дискретный масштаб"
    Me.chkDiscreteZoom.UseVisualStyleBackColor = False
    '
    'OpenFileDialog1
    '
    Me.OpenFileDialog1.FileName = "OpenFileDialog1"
    '
    'TabControl1
    '
    Me.TabControl1.Controls.Add(Me.TabPage1)
    Me.TabControl1.Controls.Add(Me.TabPage2)
    Me.TabControl1.Controls.Add(Me.TabPage6)
    Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TabControl1.Location = New System.Drawing.Point(0, 24)
    Me.TabControl1.MinimumSize = New System.Drawing.Size(243, 370)
    Me.TabControl1.Name = "TabControl1"
    Me.TabControl1.SelectedIndex = 0
    Me.TabControl1.Size = New System.Drawing.Size(257, 402)
    Me.TabControl1.TabIndex = 15
    '
    'TabPage1
    '
    Me.TabPage1.Controls.Add(Me.Panel2)
    Me.TabPage1.Controls.Add(Me.Panel1)
    Me.TabPage1.Controls.Add(Me.Panel3)
    Me.TabPage1.Location = New System.Drawing.Point(4, 22)
    Me.TabPage1.Name = "TabPage1"
    Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
    Me.TabPage1.Size = New System.Drawing.Size(249, 376)
    Me.TabPage1.TabIndex = 0
    Me.TabPage1.Text = "слои"
    Me.TabPage1.UseVisualStyleBackColor = True
    '
    'TabPage2
    '
    Me.TabPage2.Controls.Add(Me.TabControl2)
    Me.TabPage2.Controls.Add(Me.cmdMosaicStopDownload)
    Me.TabPage2.Controls.Add(Me.lblMosaicMsg)
    Me.TabPage2.Controls.Add(Me.MosaicProgressBar)
    Me.TabPage2.Controls.Add(Me.cmdMosaic)
    Me.TabPage2.Location = New System.Drawing.Point(4, 22)
    Me.TabPage2.Name = "TabPage2"
    Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
    Me.TabPage2.Size = New System.Drawing.Size(241, 374)
    Me.TabPage2.TabIndex = 1
    Me.TabPage2.Text = "мозаика"
    Me.TabPage2.UseVisualStyleBackColor = True
    '
    'TabControl2
    '
    Me.TabControl2.Controls.Add(Me.TabPage5)
    Me.TabControl2.Controls.Add(Me.TabPage3)
    Me.TabControl2.Controls.Add(Me.TabPage4)
    Me.TabControl2.Location = New System.Drawing.Point(3, 6)
    Me.TabControl2.Name = "TabControl2"
    Me.TabControl2.SelectedIndex = 0
    Me.TabControl2.Size = New System.Drawing.Size(235, 236)
    Me.TabControl2.TabIndex = 13
    '
    'TabPage5
    '
    Me.TabPage5.Controls.Add(Me.chkJustUpload)
    Me.TabPage5.Controls.Add(Me.chkMosaicOnLayers)
    Me.TabPage5.Controls.Add(Me.chkShowBBox)
    Me.TabPage5.Controls.Add(Me.chkSelected)
    Me.TabPage5.Controls.Add(Me.txtYmax)
    Me.TabPage5.Controls.Add(Me.Label4)
    Me.TabPage5.Controls.Add(Me.txtXmax)
    Me.TabPage5.Controls.Add(Me.UpDownLevel)
    Me.TabPage5.Controls.Add(Me.cmdGetEnvelope)
    Me.TabPage5.Controls.Add(Me.Label3)
    Me.TabPage5.Controls.Add(Me.Label1)
    Me.TabPage5.Controls.Add(Me.lblLevel)
    Me.TabPage5.Controls.Add(Me.txtYmin)
    Me.TabPage5.Controls.Add(Me.txtXmin)
    Me.TabPage5.Controls.Add(Me.Label2)
    Me.TabPage5.Location = New System.Drawing.Point(4, 22)
    Me.TabPage5.Name = "TabPage5"
    Me.TabPage5.Size = New System.Drawing.Size(227, 210)
    Me.TabPage5.TabIndex = 2
    Me.TabPage5.Text = "рамка"
    Me.TabPage5.UseVisualStyleBackColor = True
    '
    'chkJustUpload
    '
    Me.chkJustUpload.AutoSize = True
    Me.chkJustUpload.Location = New System.Drawing.Point(11, 162)
    Me.chkJustUpload.Name = "chkJustUpload"
    Me.chkJustUpload.Size = New System.Drawing.Size(104, 17)
    Me.chkJustUpload.TabIndex = 3
    Me.chkJustUpload.Text = "только скачать"
    Me.chkJustUpload.UseVisualStyleBackColor = True
    '
    'chkMosaicOnLayers
    '
    Me.chkMosaicOnLayers.AutoSize = True
    Me.chkMosaicOnLayers.Enabled = False
    Me.chkMosaicOnLayers.Location = New System.Drawing.Point(11, 139)
    Me.chkMosaicOnLayers.Name = "chkMosaicOnLayers"
    Me.chkMosaicOnLayers.Size = New System.Drawing.Size(116, 17)
    Me.chkMosaicOnLayers.TabIndex = 2
    Me.chkMosaicOnLayers.Text = "включенные слои"
    Me.chkMosaicOnLayers.UseVisualStyleBackColor = True
    '
    'chkShowBBox
    '
    Me.chkShowBBox.AutoSize = True
    Me.chkShowBBox.Location = New System.Drawing.Point(135, 95)
    Me.chkShowBBox.Name = "chkShowBBox"
    Me.chkShowBBox.Size = New System.Drawing.Size(58, 17)
    Me.chkShowBBox.TabIndex = 2
    Me.chkShowBBox.Text = "рамка"
    Me.chkShowBBox.UseVisualStyleBackColor = True
    '
    'chkSelected
    '
    Me.chkSelected.AutoSize = True
    Me.chkSelected.Location = New System.Drawing.Point(11, 118)
    Me.chkSelected.Name = "chkSelected"
    Me.chkSelected.Size = New System.Drawing.Size(143, 17)
    Me.chkSelected.TabIndex = 2
    Me.chkSelected.Text = "учитывать выделенное"
    Me.chkSelected.UseVisualStyleBackColor = True
    '
    'txtYmax
    '
    Me.txtYmax.Enabled = False
    Me.txtYmax.Location = New System.Drawing.Point(43, 90)
    Me.txtYmax.Name = "txtYmax"
    Me.txtYmax.Size = New System.Drawing.Size(81, 20)
    Me.txtYmax.TabIndex = 1
    Me.txtYmax.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
    '
    'Label4
    '
    Me.Label4.AutoSize = True
    Me.Label4.Location = New System.Drawing.Point(7, 93)
    Me.Label4.Name = "Label4"
    Me.Label4.Size = New System.Drawing.Size(33, 13)
    Me.Label4.TabIndex = 0
    Me.Label4.Text = "Ymax"
    '
    'txtXmax
    '
    Me.txtXmax.Enabled = False
    Me.txtXmax.Location = New System.Drawing.Point(43, 68)
    Me.txtXmax.Name = "txtXmax"
    Me.txtXmax.Size = New System.Drawing.Size(81, 20)
    Me.txtXmax.TabIndex = 1
    Me.txtXmax.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
    '
    'UpDownLevel
    '
    Me.UpDownLevel.Location = New System.Drawing.Point(148, 69)
    Me.UpDownLevel.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
    Me.UpDownLevel.Name = "UpDownLevel"
    Me.UpDownLevel.Size = New System.Drawing.Size(39, 20)
    Me.UpDownLevel.TabIndex = 0
    Me.UpDownLevel.Value = New Decimal(New Integer() {1, 0, 0, 0})
    '
    'cmdGetEnvelope
    '
    Me.cmdGetEnvelope.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
    Me.cmdGetEnvelope.Image = My.Resources.Resources.select_by_polygon
    Me.cmdGetEnvelope.Location = New System.Drawing.Point(130, 20)
    Me.cmdGetEnvelope.Name = "cmdGetEnvelope"
    Me.cmdGetEnvelope.Size = New System.Drawing.Size(88, 27)
    Me.cmdGetEnvelope.TabIndex = 0
    Me.cmdGetEnvelope.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
    Me.cmdGetEnvelope.UseVisualStyleBackColor = True
    '
    'Label3
    '
    Me.Label3.AutoSize = True
    Me.Label3.Location = New System.Drawing.Point(7, 71)
    Me.Label3.Name = "Label3"
    Me.Label3.Size = New System.Drawing.Size(33, 13)
    Me.Label3.TabIndex = 0
    Me.Label3.Text = "Xmax"
    '
    'Label1
    '
    Me.Label1.AutoSize = True
    Me.Label1.Location = New System.Drawing.Point(8, 20)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(30, 13)
    Me.Label1.TabIndex = 0
    Me.Label1.Text = "Xmin"
    '
    'lblLevel
    '
    Me.lblLevel.AutoSize = True
    Me.lblLevel.Location = New System.Drawing.Point(145, 53)
    Me.lblLevel.Name = "lblLevel"
    Me.lblLevel.Size = New System.Drawing.Size(48, 13)
    Me.lblLevel.TabIndex = 1
    Me.lblLevel.Text = "уровень"
    '
    'txtYmin
    '
    Me.txtYmin.Enabled = False
    Me.txtYmin.Location = New System.Drawing.Point(43, 44)
    Me.txtYmin.Name = "txtYmin"
    Me.txtYmin.Size = New System.Drawing.Size(81, 20)
    Me.txtYmin.TabIndex = 1
    Me.txtYmin.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
    '
    'txtXmin
    '
    Me.txtXmin.Enabled = False
    Me.txtXmin.Location = New System.Drawing.Point(43, 20)
    Me.txtXmin.Name = "txtXmin"
    Me.txtXmin.Size = New System.Drawing.Size(81, 20)
    Me.txtXmin.TabIndex = 1
    Me.txtXmin.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
    '
    'Label2
    '
    Me.Label2.AutoSize = True
    Me.Label2.Location = New System.Drawing.Point(7, 47)
    Me.Label2.Name = "Label2"
    Me.Label2.Size = New System.Drawing.Size(30, 13)
    Me.Label2.TabIndex = 0
    Me.Label2.Text = "Ymin"
    '
    'TabPage3
    '
    Me.TabPage3.Controls.Add(Me.chkClip)
    Me.TabPage3.Controls.Add(Me.txtOutRaster)
    Me.TabPage3.Controls.Add(Me.cmdMosaicFile)
    Me.TabPage3.Controls.Add(Me.chkCombine)
    Me.TabPage3.Controls.Add(Me.lblOutputMosaic)
    Me.TabPage3.Controls.Add(Me.chkAddToTOC)
    Me.TabPage3.Location = New System.Drawing.Point(4, 22)
    Me.TabPage3.Name = "TabPage3"
    Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
    Me.TabPage3.Size = New System.Drawing.Size(227, 210)
    Me.TabPage3.TabIndex = 0
    Me.TabPage3.Text = "растр"
    Me.TabPage3.UseVisualStyleBackColor = True
    '
    'txtOutRaster
    '
    Me.txtOutRaster.Enabled = False
    Me.txtOutRaster.Location = New System.Drawing.Point(3, 21)
    Me.txtOutRaster.Name = "txtOutRaster"
    Me.txtOutRaster.Size = New System.Drawing.Size(188, 20)
    Me.txtOutRaster.TabIndex = 5
    '
    'cmdMosaicFile
    '
    Me.cmdMosaicFile.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
    Me.cmdMosaicFile.Location = New System.Drawing.Point(193, 21)
    Me.cmdMosaicFile.Name = "cmdMosaicFile"
    Me.cmdMosaicFile.Size = New System.Drawing.Size(28, 21)
    Me.cmdMosaicFile.TabIndex = 6
    Me.cmdMosaicFile.Text = "..."
    Me.cmdMosaicFile.TextAlign = System.Drawing.ContentAlignment.TopCenter
    Me.cmdMosaicFile.UseVisualStyleBackColor = True
    '
    'lblOutputMosaic
    '
    Me.lblOutputMosaic.AutoSize = True
    Me.lblOutputMosaic.Location = New System.Drawing.Point(6, 3)
    Me.lblOutputMosaic.Name = "lblOutputMosaic"
    Me.lblOutputMosaic.Size = New System.Drawing.Size(103, 13)
    Me.lblOutputMosaic.TabIndex = 7
    Me.lblOutputMosaic.Text = "выходная мозаика"
    '
    'chkAddToTOC
    '
    Me.chkAddToTOC.AutoSize = True
    Me.chkAddToTOC.Location = New System.Drawing.Point(6, 70)
    Me.chkAddToTOC.Name = "chkAddToTOC"
    Me.chkAddToTOC.Size = New System.Drawing.Size(69, 17)
    Me.chkAddToTOC.TabIndex = 3
    Me.chkAddToTOC.Text = "на карту"
    Me.chkAddToTOC.UseVisualStyleBackColor = True
    '
    'TabPage4
    '
    Me.TabPage4.Location = New System.Drawing.Point(4, 22)
    Me.TabPage4.Name = "TabPage4"
    Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
    Me.TabPage4.Size = New System.Drawing.Size(227, 210)
    Me.TabPage4.TabIndex = 1
    Me.TabPage4.Text = "дополнительно"
    Me.TabPage4.UseVisualStyleBackColor = True
    '
    'cmdMosaicStopDownload
    '
    Me.cmdMosaicStopDownload.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
    Me.cmdMosaicStopDownload.Location = New System.Drawing.Point(94, 341)
    Me.cmdMosaicStopDownload.Name = "cmdMosaicStopDownload"
    Me.cmdMosaicStopDownload.Size = New System.Drawing.Size(50, 25)
    Me.cmdMosaicStopDownload.TabIndex = 11
    Me.cmdMosaicStopDownload.Text = "Стоп"
    Me.cmdMosaicStopDownload.UseVisualStyleBackColor = False
    Me.cmdMosaicStopDownload.Visible = False
    '
    'lblMosaicMsg
    '
    Me.lblMosaicMsg.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
    Me.lblMosaicMsg.Location = New System.Drawing.Point(6, 245)
    Me.lblMosaicMsg.Name = "lblMosaicMsg"
    Me.lblMosaicMsg.Size = New System.Drawing.Size(227, 64)
    Me.lblMosaicMsg.TabIndex = 8
    '
    'MosaicProgressBar
    '
    Me.MosaicProgressBar.Location = New System.Drawing.Point(6, 325)
    Me.MosaicProgressBar.Name = "MosaicProgressBar"
    Me.MosaicProgressBar.Size = New System.Drawing.Size(227, 12)
    Me.MosaicProgressBar.TabIndex = 4
    '
    'cmdMosaic
    '
    Me.cmdMosaic.Location = New System.Drawing.Point(164, 341)
    Me.cmdMosaic.Name = "cmdMosaic"
    Me.cmdMosaic.Size = New System.Drawing.Size(69, 25)
    Me.cmdMosaic.TabIndex = 0
    Me.cmdMosaic.Text = "мозаика"
    Me.cmdMosaic.UseVisualStyleBackColor = True
    '
    'TabPage6
    '
    Me.TabPage6.Controls.Add(Me.grpProxy)
    Me.TabPage6.Controls.Add(Me.GroupCash)
    Me.TabPage6.Location = New System.Drawing.Point(4, 22)
    Me.TabPage6.Name = "TabPage6"
    Me.TabPage6.Size = New System.Drawing.Size(249, 376)
    Me.TabPage6.TabIndex = 2
    Me.TabPage6.Text = "параметры"
    Me.TabPage6.UseVisualStyleBackColor = True
    '
    'grpProxy
    '
    Me.grpProxy.Controls.Add(Me.chkSavePassword)
    Me.grpProxy.Controls.Add(Me.cmdSaveProxySettings)
    Me.grpProxy.Controls.Add(Me.txtDomain)
    Me.grpProxy.Controls.Add(Me.lblDomain)
    Me.grpProxy.Controls.Add(Me.lblPort)
    Me.grpProxy.Controls.Add(Me.txtPassword)
    Me.grpProxy.Controls.Add(Me.txtLogin)
    Me.grpProxy.Controls.Add(Me.txtPort)
    Me.grpProxy.Controls.Add(Me.txtProxyHost)
    Me.grpProxy.Controls.Add(Me.lblProxyHost)
    Me.grpProxy.Controls.Add(Me.lblPassword)
    Me.grpProxy.Controls.Add(Me.lblLogin)
    Me.grpProxy.Controls.Add(Me.chkProxy)
    Me.grpProxy.Location = New System.Drawing.Point(12, 112)
    Me.grpProxy.Name = "grpProxy"
    Me.grpProxy.Size = New System.Drawing.Size(219, 239)
    Me.grpProxy.TabIndex = 2
    Me.grpProxy.TabStop = False
    '
    'chkSavePassword
    '
    Me.chkSavePassword.AutoSize = True
    Me.chkSavePassword.Location = New System.Drawing.Point(74, 160)
    Me.chkSavePassword.Name = "chkSavePassword"
    Me.chkSavePassword.Size = New System.Drawing.Size(118, 17)
    Me.chkSavePassword.TabIndex = 10
    Me.chkSavePassword.Text = "Сохранять пароль"
    Me.chkSavePassword.UseVisualStyleBackColor = True
    '
    'cmdSaveProxySettings
    '
    Me.cmdSaveProxySettings.Location = New System.Drawing.Point(77, 206)
    Me.cmdSaveProxySettings.Name = "cmdSaveProxySettings"
    Me.cmdSaveProxySettings.Size = New System.Drawing.Size(136, 27)
    Me.cmdSaveProxySettings.TabIndex = 9
    Me.cmdSaveProxySettings.Text = "Сохранить установки"
    Me.cmdSaveProxySettings.UseVisualStyleBackColor = True
    '
    'txtDomain
    '
    Me.txtDomain.Location = New System.Drawing.Point(72, 74)
    Me.txtDomain.Name = "txtDomain"
    Me.txtDomain.Size = New System.Drawing.Size(137, 20)
    Me.txtDomain.TabIndex = 6
    '
    'lblDomain
    '
    Me.lblDomain.AutoSize = True
    Me.lblDomain.Location = New System.Drawing.Point(16, 77)
    Me.lblDomain.Name = "lblDomain"
    Me.lblDomain.Size = New System.Drawing.Size(43, 13)
    Me.lblDomain.TabIndex = 9
    Me.lblDomain.Text = "Domain"
    '
    'lblPort
    '
    Me.lblPort.AutoSize = True
    Me.lblPort.Location = New System.Drawing.Point(16, 51)
    Me.lblPort.Name = "lblPort"
    Me.lblPort.Size = New System.Drawing.Size(26, 13)
    Me.lblPort.TabIndex = 7
    Me.lblPort.Text = "Port"
    '
    'txtPassword
    '
    Me.txtPassword.Location = New System.Drawing.Point(72, 131)
    Me.txtPassword.Name = "txtPassword"
    Me.txtPassword.Size = New System.Drawing.Size(137, 20)
    Me.txtPassword.TabIndex = 8
    '
    'txtLogin
    '
    Me.txtLogin.Location = New System.Drawing.Point(72, 100)
    Me.txtLogin.Name = "txtLogin"
    Me.txtLogin.Size = New System.Drawing.Size(137, 20)
    Me.txtLogin.TabIndex = 7
    '
    'txtPort
    '
    Me.txtPort.Location = New System.Drawing.Point(72, 48)
    Me.txtPort.Name = "txtPort"
    Me.txtPort.Size = New System.Drawing.Size(137, 20)
    Me.txtPort.TabIndex = 5
    Me.txtPort.Text = "80"
    '
    'txtProxyHost
    '
    Me.txtProxyHost.Location = New System.Drawing.Point(72, 22)
    Me.txtProxyHost.Name = "txtProxyHost"
    Me.txtProxyHost.Size = New System.Drawing.Size(137, 20)
    Me.txtProxyHost.TabIndex = 4
    '
    'lblProxyHost
    '
    Me.lblProxyHost.AutoSize = True
    Me.lblProxyHost.Location = New System.Drawing.Point(16, 25)
    Me.lblProxyHost.Name = "lblProxyHost"
    Me.lblProxyHost.Size = New System.Drawing.Size(33, 13)
    Me.lblProxyHost.TabIndex = 3
    Me.lblProxyHost.Text = "Proxy"
    '
    'lblPassword
    '
    Me.lblPassword.AutoSize = True
    Me.lblPassword.Location = New System.Drawing.Point(16, 134)
    Me.lblPassword.Name = "lblPassword"
    Me.lblPassword.Size = New System.Drawing.Size(53, 13)
    Me.lblPassword.TabIndex = 2
    Me.lblPassword.Text = "Password"
    '
    'lblLogin
    '
    Me.lblLogin.AutoSize = True
    Me.lblLogin.Location = New System.Drawing.Point(16, 103)
    Me.lblLogin.Name = "lblLogin"
    Me.lblLogin.Size = New System.Drawing.Size(33, 13)
    Me.lblLogin.TabIndex = 1
    Me.lblLogin.Text = "Login"
    '
    'chkProxy
    '
    Me.chkProxy.AutoSize = True
    Me.chkProxy.Location = New System.Drawing.Point(6, 0)
    Me.chkProxy.Name = "chkProxy"
    Me.chkProxy.Size = New System.Drawing.Size(138, 17)
    Me.chkProxy.TabIndex = 0
    Me.chkProxy.Text = "Использовать прокси"
    Me.chkProxy.UseVisualStyleBackColor = True
    '
    'GroupCash
    '
    Me.GroupCash.Controls.Add(Me.RadioInet)
    Me.GroupCash.Controls.Add(Me.RadioCash)
    Me.GroupCash.Controls.Add(Me.RadioCashInet)
    Me.GroupCash.Location = New System.Drawing.Point(8, 12)
    Me.GroupCash.Name = "GroupCash"
    Me.GroupCash.Size = New System.Drawing.Size(156, 93)
    Me.GroupCash.TabIndex = 1
    Me.GroupCash.TabStop = False
    Me.GroupCash.Text = "источник"
    '
    'RadioInet
    '
    Me.RadioInet.AutoSize = True
    Me.RadioInet.Location = New System.Drawing.Point(6, 64)
    Me.RadioInet.Name = "RadioInet"
    Me.RadioInet.Size = New System.Drawing.Size(140, 17)
    Me.RadioInet.TabIndex = 2
    Me.RadioInet.Text = "интернет (обновление)"
    Me.RadioInet.UseVisualStyleBackColor = True
    '
    'RadioCash
    '
    Me.RadioCash.AutoSize = True
    Me.RadioCash.Location = New System.Drawing.Point(6, 41)
    Me.RadioCash.Name = "RadioCash"
    Me.RadioCash.Size = New System.Drawing.Size(85, 17)
    Me.RadioCash.TabIndex = 1
    Me.RadioCash.Text = "кэш (off-line)"
    Me.RadioCash.UseVisualStyleBackColor = True
    '
    'RadioCashInet
    '
    Me.RadioCashInet.AutoSize = True
    Me.RadioCashInet.Checked = True
    Me.RadioCashInet.Location = New System.Drawing.Point(6, 18)
    Me.RadioCashInet.Name = "RadioCashInet"
    Me.RadioCashInet.Size = New System.Drawing.Size(103, 17)
    Me.RadioCashInet.TabIndex = 0
    Me.RadioCashInet.TabStop = True
    Me.RadioCashInet.Tag = "1"
    Me.RadioCashInet.Text = "кэш и интернет"
    Me.RadioCashInet.UseVisualStyleBackColor = True
    '
    'frmTilesOnLine
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.BackColor = System.Drawing.SystemColors.Control
    Me.ClientSize = New System.Drawing.Size(257, 426)
    Me.Controls.Add(Me.TabControl1)
    Me.Controls.Add(Me.MainMenu1)
    Me.Cursor = System.Windows.Forms.Cursors.Default
    Me.Location = New System.Drawing.Point(10, 49)
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.MinimumSize = New System.Drawing.Size(265, 460)
    Me.Name = "frmTilesOnLine"
    Me.RightToLeft = System.Windows.Forms.RightToLeft.No
    Me.Text = "TilesOnLine"
    Me.MainMenu1.ResumeLayout(False)
    Me.MainMenu1.PerformLayout()
    Me.ContextMenuLayer.ResumeLayout(False)
    CType(Me.SliderZoom, System.ComponentModel.ISupportInitialize).EndInit()
    Me.Panel1.ResumeLayout(False)
    Me.Panel2.ResumeLayout(False)
    Me.Panel2.PerformLayout()
    Me.Panel3.ResumeLayout(False)
    Me.TabControl1.ResumeLayout(False)
    Me.TabPage1.ResumeLayout(False)
    Me.TabPage2.ResumeLayout(False)
    Me.TabControl2.ResumeLayout(False)
    Me.TabPage5.ResumeLayout(False)
    Me.TabPage5.PerformLayout()
    CType(Me.UpDownLevel, System.ComponentModel.ISupportInitialize).EndInit()
    Me.TabPage3.ResumeLayout(False)
    Me.TabPage3.PerformLayout()
    Me.TabPage6.ResumeLayout(False)
    Me.grpProxy.ResumeLayout(False)
    Me.grpProxy.PerformLayout()
    Me.GroupCash.ResumeLayout(False)
    Me.GroupCash.PerformLayout()
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
End Class
