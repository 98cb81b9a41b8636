<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        Dim DataGridViewCellStyle1 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim resources As ComponentModel.ComponentResourceManager = New ComponentModel.ComponentResourceManager(GetType(frmMain))
        Dim DataGridViewCellStyle2 As DataGridViewCellStyle = New DataGridViewCellStyle()
        MenuStrip1 = New MenuStrip()
        FileToolStripMenuItem = New ToolStripMenuItem()
        mnuSettings = New ToolStripMenuItem()
        mnuExit = New ToolStripMenuItem()
        HelpToolStripMenuItem = New ToolStripMenuItem()
        mnuAbout = New ToolStripMenuItem()
        mnuDebug = New ToolStripMenuItem()
        StatusStrip1 = New StatusStrip()
        ToolStripStatusLabel1 = New ToolStripStatusLabel()
        ToolStripProgressBar1 = New ToolStripProgressBar()
        tab_Global = New DataGridView()
        tab_Zone = New DataGridView()
        ToolStrip1 = New ToolStrip()
        btnView = New ToolStripDropDownButton()
        dispZonePar = New ToolStripMenuItem()
        dispDevicePar = New ToolStripMenuItem()
        dispProcessValues = New ToolStripMenuItem()
        ToolStripSeparator1 = New ToolStripSeparator()
        btnReceive = New ToolStripButton()
        btnSend = New ToolStripButton()
        ToolStripSeparator2 = New ToolStripSeparator()
        btnSave = New ToolStripButton()
        btnOpen = New ToolStripButton()
        ToolStripSeparator3 = New ToolStripSeparator()
        btnStandardPar = New ToolStripButton()
        tab_Process = New DataGridView()
        timUpdateProcess = New Timer(components)
        lblToast = New Label()
        MenuStrip1.SuspendLayout()
        StatusStrip1.SuspendLayout()
        CType(tab_Global, ComponentModel.ISupportInitialize).BeginInit()
        CType(tab_Zone, ComponentModel.ISupportInitialize).BeginInit()
        ToolStrip1.SuspendLayout()
        CType(tab_Process, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' MenuStrip1
        ' 
        MenuStrip1.Items.AddRange(New ToolStripItem() {FileToolStripMenuItem, HelpToolStripMenuItem})
        MenuStrip1.Location = New Point(0, 0)
        MenuStrip1.Name = "MenuStrip1"
        MenuStrip1.Size = New Size(983, 24)
        MenuStrip1.TabIndex = 0
        MenuStrip1.Text = "MenuStrip1"
        ' 
        ' FileToolStripMenuItem
        ' 
        FileToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {mnuSettings, mnuExit})
        FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        FileToolStripMenuItem.Size = New Size(37, 20)
        FileToolStripMenuItem.Text = "File"
        ' 
        ' mnuSettings
        ' 
        mnuSettings.Name = "mnuSettings"
        mnuSettings.Size = New Size(116, 22)
        mnuSettings.Text = "Settings"
        ' 
        ' mnuExit
        ' 
        mnuExit.Name = "mnuExit"
        mnuExit.Size = New Size(116, 22)
        mnuExit.Text = "Exit"
        ' 
        ' HelpToolStripMenuItem
        ' 
        HelpToolStripMenuItem.DropDownItems.AddRange(New ToolStripItem() {mnuAbout, mnuDebug})
        HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        HelpToolStripMenuItem.Size = New Size(44, 20)
        HelpToolStripMenuItem.Text = "Help"
        ' 
        ' mnuAbout
        ' 
        mnuAbout.Name = "mnuAbout"
        mnuAbout.Size = New Size(109, 22)
        mnuAbout.Text = "About"
        ' 
        ' mnuDebug
        ' 
        mnuDebug.Name = "mnuDebug"
        mnuDebug.Size = New Size(109, 22)
        mnuDebug.Text = "Debug"
        ' 
        ' StatusStrip1
        ' 
        StatusStrip1.Items.AddRange(New ToolStripItem() {ToolStripStatusLabel1, ToolStripProgressBar1})
        StatusStrip1.Location = New Point(0, 527)
        StatusStrip1.Name = "StatusStrip1"
        StatusStrip1.Size = New Size(983, 22)
        StatusStrip1.TabIndex = 1
        StatusStrip1.Text = "StatusStrip1"
        ' 
        ' ToolStripStatusLabel1
        ' 
        ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        ToolStripStatusLabel1.Size = New Size(119, 17)
        ToolStripStatusLabel1.Text = "ToolStripStatusLabel1"
        ' 
        ' ToolStripProgressBar1
        ' 
        ToolStripProgressBar1.Name = "ToolStripProgressBar1"
        ToolStripProgressBar1.Size = New Size(100, 16)
        ' 
        ' tab_Global
        ' 
        tab_Global.AllowUserToAddRows = False
        tab_Global.AllowUserToDeleteRows = False
        DataGridViewCellStyle1.BackColor = Color.LightGray
        tab_Global.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        tab_Global.Anchor = CType(((AnchorStyles.Top Or AnchorStyles.Bottom) Or AnchorStyles.Left) Or AnchorStyles.Right, AnchorStyles)
        tab_Global.BackgroundColor = Color.White
        tab_Global.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        tab_Global.Location = New Point(0, 64)
        tab_Global.MultiSelect = False
        tab_Global.Name = "tab_Global"
        tab_Global.RowTemplate.Height = 25
        tab_Global.SelectionMode = DataGridViewSelectionMode.CellSelect
        tab_Global.Size = New Size(983, 461)
        tab_Global.TabIndex = 3
        ' 
        ' tab_Zone
        ' 
        tab_Zone.AllowUserToAddRows = False
        tab_Zone.AllowUserToDeleteRows = False
        DataGridViewCellStyle3.BackColor = Color.LightGray
        tab_Zone.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle3
        tab_Zone.Anchor = CType(((AnchorStyles.Top Or AnchorStyles.Bottom) Or AnchorStyles.Left) Or AnchorStyles.Right, AnchorStyles)
        tab_Zone.BackgroundColor = Color.White
        tab_Zone.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        tab_Zone.Location = New Point(0, 64)
        tab_Zone.MultiSelect = False
        tab_Zone.Name = "tab_Zone"
        tab_Zone.RowTemplate.Height = 25
        tab_Zone.SelectionMode = DataGridViewSelectionMode.CellSelect
        tab_Zone.Size = New Size(983, 461)
        tab_Zone.TabIndex = 3
        ' 
        ' ToolStrip1
        ' 
        ToolStrip1.Items.AddRange(New ToolStripItem() {btnView, ToolStripSeparator1, btnReceive, btnSend, ToolStripSeparator2, btnSave, btnOpen, ToolStripSeparator3, btnStandardPar})
        ToolStrip1.Location = New Point(0, 24)
        ToolStrip1.Name = "ToolStrip1"
        ToolStrip1.Size = New Size(983, 39)
        ToolStrip1.TabIndex = 4
        ToolStrip1.Text = "ToolStrip1"
        ' 
        ' btnView
        ' 
        btnView.DropDownItems.AddRange(New ToolStripItem() {dispZonePar, dispDevicePar, dispProcessValues})
        btnView.Image = CType(resources.GetObject("btnView.Image"), Image)
        btnView.ImageAlign = ContentAlignment.TopCenter
        btnView.ImageScaling = ToolStripItemImageScaling.None
        btnView.ImageTransparentColor = Color.Magenta
        btnView.Name = "btnView"
        btnView.Size = New Size(77, 36)
        btnView.Text = "View"
        ' 
        ' dispZonePar
        ' 
        dispZonePar.Checked = True
        dispZonePar.CheckState = CheckState.Checked
        dispZonePar.Name = "dispZonePar"
        dispZonePar.Size = New Size(166, 22)
        dispZonePar.Text = "Zone Parameter"
        ' 
        ' dispDevicePar
        ' 
        dispDevicePar.Name = "dispDevicePar"
        dispDevicePar.Size = New Size(166, 22)
        dispDevicePar.Text = "Device Parameter"
        ' 
        ' dispProcessValues
        ' 
        dispProcessValues.Name = "dispProcessValues"
        dispProcessValues.Size = New Size(166, 22)
        dispProcessValues.Text = "Process Values"
        ' 
        ' ToolStripSeparator1
        ' 
        ToolStripSeparator1.Name = "ToolStripSeparator1"
        ToolStripSeparator1.Size = New Size(6, 39)
        ' 
        ' btnReceive
        ' 
        btnReceive.Enabled = False
        btnReceive.Image = CType(resources.GetObject("btnReceive.Image"), Image)
        btnReceive.ImageAlign = ContentAlignment.TopCenter
        btnReceive.ImageScaling = ToolStripItemImageScaling.None
        btnReceive.ImageTransparentColor = Color.Magenta
        btnReceive.Name = "btnReceive"
        btnReceive.Size = New Size(83, 36)
        btnReceive.Text = "Receive"
        ' 
        ' btnSend
        ' 
        btnSend.Enabled = False
        btnSend.Image = CType(resources.GetObject("btnSend.Image"), Image)
        btnSend.ImageScaling = ToolStripItemImageScaling.None
        btnSend.ImageTransparentColor = Color.Magenta
        btnSend.Name = "btnSend"
        btnSend.Size = New Size(69, 36)
        btnSend.Text = "Send"
        ' 
        ' ToolStripSeparator2
        ' 
        ToolStripSeparator2.Name = "ToolStripSeparator2"
        ToolStripSeparator2.Size = New Size(6, 39)
        ' 
        ' btnSave
        ' 
        btnSave.Image = CType(resources.GetObject("btnSave.Image"), Image)
        btnSave.ImageAlign = ContentAlignment.TopCenter
        btnSave.ImageScaling = ToolStripItemImageScaling.None
        btnSave.ImageTransparentColor = Color.Magenta
        btnSave.Name = "btnSave"
        btnSave.Size = New Size(75, 36)
        btnSave.Text = "save..."
        ' 
        ' btnOpen
        ' 
        btnOpen.Image = CType(resources.GetObject("btnOpen.Image"), Image)
        btnOpen.ImageScaling = ToolStripItemImageScaling.None
        btnOpen.ImageTransparentColor = Color.Magenta
        btnOpen.Name = "btnOpen"
        btnOpen.Size = New Size(79, 36)
        btnOpen.Text = "open..."
        ' 
        ' ToolStripSeparator3
        ' 
        ToolStripSeparator3.Name = "ToolStripSeparator3"
        ToolStripSeparator3.Size = New Size(6, 39)
        ' 
        ' btnStandardPar
        ' 
        btnStandardPar.Enabled = False
        btnStandardPar.Image = CType(resources.GetObject("btnStandardPar.Image"), Image)
        btnStandardPar.ImageAlign = ContentAlignment.TopCenter
        btnStandardPar.ImageScaling = ToolStripItemImageScaling.None
        btnStandardPar.ImageTransparentColor = Color.Maroon
        btnStandardPar.Name = "btnStandardPar"
        btnStandardPar.Size = New Size(124, 36)
        btnStandardPar.Text = "factory settings"
        ' 
        ' tab_Process
        ' 
        tab_Process.AllowUserToAddRows = False
        tab_Process.AllowUserToDeleteRows = False
        tab_Process.AllowUserToResizeRows = False
        DataGridViewCellStyle2.BackColor = Color.LightGray
        tab_Process.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle2
        tab_Process.Anchor = CType(((AnchorStyles.Top Or AnchorStyles.Bottom) Or AnchorStyles.Left) Or AnchorStyles.Right, AnchorStyles)
        tab_Process.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.ColumnHeader
        tab_Process.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCells
        tab_Process.BackgroundColor = Color.White
        tab_Process.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
        tab_Process.Location = New Point(0, 64)
        tab_Process.MultiSelect = False
        tab_Process.Name = "tab_Process"
        tab_Process.ReadOnly = True
        tab_Process.RowTemplate.Height = 25
        tab_Process.SelectionMode = DataGridViewSelectionMode.CellSelect
        tab_Process.Size = New Size(983, 461)
        tab_Process.TabIndex = 3
        ' 
        ' timUpdateProcess
        ' 
        timUpdateProcess.Interval = 500
        ' 
        ' lblToast
        ' 
        lblToast.AutoSize = True
        lblToast.BackColor = Color.Red
        lblToast.BorderStyle = BorderStyle.FixedSingle
        lblToast.Location = New Point(662, 135)
        lblToast.Name = "lblToast"
        lblToast.Size = New Size(49, 17)
        lblToast.TabIndex = 5
        lblToast.Text = "lblToast"
        lblToast.Visible = False
        ' 
        ' frmMain
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(983, 549)
        Controls.Add(lblToast)
        Controls.Add(ToolStrip1)
        Controls.Add(StatusStrip1)
        Controls.Add(MenuStrip1)
        Controls.Add(tab_Process)
        Controls.Add(tab_Zone)
        Controls.Add(tab_Global)
        MainMenuStrip = MenuStrip1
        Name = "frmMain"
        Text = "PARACON 3"
        MenuStrip1.ResumeLayout(False)
        MenuStrip1.PerformLayout()
        StatusStrip1.ResumeLayout(False)
        StatusStrip1.PerformLayout()
        CType(tab_Global, ComponentModel.ISupportInitialize).EndInit()
        CType(tab_Zone, ComponentModel.ISupportInitialize).EndInit()
        ToolStrip1.ResumeLayout(False)
        ToolStrip1.PerformLayout()
        CType(tab_Process, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents MenuStrip1 As MenuStrip
    Friend WithEvents StatusStrip1 As StatusStrip
    Friend WithEvents tab_Global As DataGridView
    Friend WithEvents tab_Zone As DataGridView
    Friend WithEvents FileToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ToolStrip1 As ToolStrip
    Friend WithEvents btnReceive As ToolStripButton
    Friend WithEvents btnSend As ToolStripButton
    Friend WithEvents ToolStripSeparator1 As ToolStripSeparator
    Friend WithEvents btnView As ToolStripDropDownButton
    Friend WithEvents dispZonePar As ToolStripMenuItem
    Friend WithEvents dispDevicePar As ToolStripMenuItem
    Friend WithEvents dispProcessValues As ToolStripMenuItem
    Friend WithEvents tab_Process As DataGridView
    Friend WithEvents ToolStripStatusLabel1 As ToolStripStatusLabel
    Friend WithEvents ToolStripProgressBar1 As ToolStripProgressBar
    Friend WithEvents ToolStripSeparator2 As ToolStripSeparator
    Friend WithEvents btnSave As ToolStripButton
    Friend WithEvents btnOpen As ToolStripButton
    Friend WithEvents HelpToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents mnuAbout As ToolStripMenuItem
    Friend WithEvents mnuSettings As ToolStripMenuItem
    Friend WithEvents mnuExit As ToolStripMenuItem
    Friend WithEvents timUpdateProcess As Timer
    Friend WithEvents ToolStripSeparator3 As ToolStripSeparator
    Friend WithEvents btnStandardPar As ToolStripButton
    Friend WithEvents mnuDebug As ToolStripMenuItem
    Friend WithEvents lblToast As Label
End Class
