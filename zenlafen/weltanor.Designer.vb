<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class weltanor
    Inherits System.Windows.Forms.Form

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(weltanor))
        Me.NIF = New System.Windows.Forms.CheckBox
        Me.mainStatusBar = New System.Windows.Forms.StatusStrip
        Me.status = New System.Windows.Forms.ToolStripStatusLabel
        Me.ToolStripProgressBar1 = New System.Windows.Forms.ToolStripProgressBar
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.toolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator
        Me.ExitToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CollectLogsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.DownloadLatestDebugBinsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.UpdateBinsLocal = New System.Windows.Forms.ToolStripMenuItem
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ContentsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ShowLogfile = New System.Windows.Forms.ToolStripMenuItem
        Me.toolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SMGK = New System.Windows.Forms.CheckBox
        Me.GKD = New System.Windows.Forms.CheckBox
        Me.AVH = New System.Windows.Forms.CheckBox
        Me.USS = New System.Windows.Forms.CheckBox
        Me.CCF = New System.Windows.Forms.CheckBox
        Me.Apply = New System.Windows.Forms.Button
        Me.active = New System.Windows.Forms.Button
        Me.updatebtn = New System.Windows.Forms.Button
        Me.collect = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.updateLocalBtn = New System.Windows.Forms.Button
        Me.AUA = New System.Windows.Forms.CheckBox
        Me.ResetAUA = New System.Windows.Forms.Button
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.mainStatusBar.SuspendLayout()
        Me.MenuStrip1.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'NIF
        '
        Me.NIF.AutoSize = True
        Me.NIF.BackColor = System.Drawing.Color.Transparent
        Me.NIF.Location = New System.Drawing.Point(12, 41)
        Me.NIF.Name = "NIF"
        Me.NIF.Size = New System.Drawing.Size(166, 17)
        Me.NIF.TabIndex = 0
        Me.NIF.Text = "Network Interface Framework"
        Me.NIF.UseVisualStyleBackColor = False
        '
        'mainStatusBar
        '
        Me.mainStatusBar.BackColor = System.Drawing.Color.Transparent
        Me.mainStatusBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.status, Me.ToolStripProgressBar1})
        Me.mainStatusBar.Location = New System.Drawing.Point(0, 245)
        Me.mainStatusBar.Margin = New System.Windows.Forms.Padding(0, 0, 0, 5)
        Me.mainStatusBar.Name = "mainStatusBar"
        Me.mainStatusBar.Size = New System.Drawing.Size(379, 29)
        Me.mainStatusBar.SizingGrip = False
        Me.mainStatusBar.TabIndex = 1
        Me.mainStatusBar.Text = "mainStatusBar"
        '
        'status
        '
        Me.status.Margin = New System.Windows.Forms.Padding(3, 3, 0, 10)
        Me.status.Name = "status"
        Me.status.Size = New System.Drawing.Size(39, 16)
        Me.status.Text = "Status"
        '
        'ToolStripProgressBar1
        '
        Me.ToolStripProgressBar1.Margin = New System.Windows.Forms.Padding(1, 3, 1, 10)
        Me.ToolStripProgressBar1.Name = "ToolStripProgressBar1"
        Me.ToolStripProgressBar1.Size = New System.Drawing.Size(100, 16)
        Me.ToolStripProgressBar1.Step = 8
        Me.ToolStripProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ToolStripProgressBar1.ToolTipText = "In Progress"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.BackColor = System.Drawing.Color.Transparent
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.ToolsToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(379, 24)
        Me.MenuStrip1.TabIndex = 2
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.toolStripSeparator3, Me.ExitToolStripMenuItem1})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.F), System.Windows.Forms.Keys)
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "&File"
        '
        'toolStripSeparator3
        '
        Me.toolStripSeparator3.Name = "toolStripSeparator3"
        Me.toolStripSeparator3.Size = New System.Drawing.Size(130, 6)
        '
        'ExitToolStripMenuItem1
        '
        Me.ExitToolStripMenuItem1.Name = "ExitToolStripMenuItem1"
        Me.ExitToolStripMenuItem1.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.X), System.Windows.Forms.Keys)
        Me.ExitToolStripMenuItem1.Size = New System.Drawing.Size(133, 22)
        Me.ExitToolStripMenuItem1.Text = "E&xit"
        '
        'ToolsToolStripMenuItem
        '
        Me.ToolsToolStripMenuItem.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ToolsToolStripMenuItem.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.ToolsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CollectLogsToolStripMenuItem, Me.DownloadLatestDebugBinsToolStripMenuItem, Me.UpdateBinsLocal})
        Me.ToolsToolStripMenuItem.Name = "ToolsToolStripMenuItem"
        Me.ToolsToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.T), System.Windows.Forms.Keys)
        Me.ToolsToolStripMenuItem.Size = New System.Drawing.Size(48, 20)
        Me.ToolsToolStripMenuItem.Text = "&Tools"
        '
        'CollectLogsToolStripMenuItem
        '
        Me.CollectLogsToolStripMenuItem.Name = "CollectLogsToolStripMenuItem"
        Me.CollectLogsToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.L), System.Windows.Forms.Keys)
        Me.CollectLogsToolStripMenuItem.Size = New System.Drawing.Size(275, 22)
        Me.CollectLogsToolStripMenuItem.Text = "Collect &Logs"
        '
        'DownloadLatestDebugBinsToolStripMenuItem
        '
        Me.DownloadLatestDebugBinsToolStripMenuItem.Name = "DownloadLatestDebugBinsToolStripMenuItem"
        Me.DownloadLatestDebugBinsToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.U), System.Windows.Forms.Keys)
        Me.DownloadLatestDebugBinsToolStripMenuItem.Size = New System.Drawing.Size(275, 22)
        Me.DownloadLatestDebugBinsToolStripMenuItem.Text = "&Update Debug Binaries Online"
        '
        'UpdateBinsLocal
        '
        Me.UpdateBinsLocal.Name = "UpdateBinsLocal"
        Me.UpdateBinsLocal.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.B), System.Windows.Forms.Keys)
        Me.UpdateBinsLocal.Size = New System.Drawing.Size(275, 22)
        Me.UpdateBinsLocal.Text = "Update Debug &Binaries Locally"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ContentsToolStripMenuItem, Me.ShowLogfile, Me.toolStripSeparator6, Me.AboutToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.H), System.Windows.Forms.Keys)
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.HelpToolStripMenuItem.Text = "&Help"
        '
        'ContentsToolStripMenuItem
        '
        Me.ContentsToolStripMenuItem.Name = "ContentsToolStripMenuItem"
        Me.ContentsToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.M), System.Windows.Forms.Keys)
        Me.ContentsToolStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.ContentsToolStripMenuItem.Text = "Show Read&Me"
        '
        'ShowLogfile
        '
        Me.ShowLogfile.Name = "ShowLogfile"
        Me.ShowLogfile.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
        Me.ShowLogfile.Size = New System.Drawing.Size(194, 22)
        Me.ShowLogfile.Text = "Show L&ogfile"
        '
        'toolStripSeparator6
        '
        Me.toolStripSeparator6.Name = "toolStripSeparator6"
        Me.toolStripSeparator6.Size = New System.Drawing.Size(191, 6)
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.A), System.Windows.Forms.Keys)
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(194, 22)
        Me.AboutToolStripMenuItem.Text = "&About..."
        '
        'SMGK
        '
        Me.SMGK.AutoSize = True
        Me.SMGK.BackColor = System.Drawing.Color.Transparent
        Me.SMGK.Location = New System.Drawing.Point(12, 64)
        Me.SMGK.Name = "SMGK"
        Me.SMGK.Size = New System.Drawing.Size(178, 17)
        Me.SMGK.TabIndex = 3
        Me.SMGK.Text = "Scanner Manager / Gatekeeper"
        Me.SMGK.UseVisualStyleBackColor = False
        '
        'GKD
        '
        Me.GKD.AutoSize = True
        Me.GKD.BackColor = System.Drawing.Color.Transparent
        Me.GKD.Location = New System.Drawing.Point(12, 87)
        Me.GKD.Name = "GKD"
        Me.GKD.Size = New System.Drawing.Size(113, 17)
        Me.GKD.TabIndex = 4
        Me.GKD.Text = "Gatekeeper Driver"
        Me.GKD.UseVisualStyleBackColor = False
        '
        'AVH
        '
        Me.AVH.AutoSize = True
        Me.AVH.BackColor = System.Drawing.Color.Transparent
        Me.AVH.Location = New System.Drawing.Point(12, 133)
        Me.AVH.Name = "AVH"
        Me.AVH.Size = New System.Drawing.Size(80, 17)
        Me.AVH.TabIndex = 5
        Me.AVH.Text = "AV Handler"
        Me.AVH.UseVisualStyleBackColor = False
        '
        'USS
        '
        Me.USS.AutoSize = True
        Me.USS.BackColor = System.Drawing.Color.Transparent
        Me.USS.Location = New System.Drawing.Point(12, 110)
        Me.USS.Name = "USS"
        Me.USS.Size = New System.Drawing.Size(48, 17)
        Me.USS.TabIndex = 6
        Me.USS.Text = "USS"
        Me.USS.UseVisualStyleBackColor = False
        '
        'CCF
        '
        Me.CCF.AutoSize = True
        Me.CCF.BackColor = System.Drawing.Color.Transparent
        Me.CCF.Location = New System.Drawing.Point(12, 156)
        Me.CCF.Name = "CCF"
        Me.CCF.Size = New System.Drawing.Size(87, 17)
        Me.CCF.TabIndex = 7
        Me.CCF.Text = "CCF Logging"
        Me.CCF.UseVisualStyleBackColor = False
        '
        'Apply
        '
        Me.Apply.Location = New System.Drawing.Point(12, 202)
        Me.Apply.Name = "Apply"
        Me.Apply.Size = New System.Drawing.Size(178, 37)
        Me.Apply.TabIndex = 8
        Me.Apply.Text = "Apply Changes"
        Me.Apply.UseVisualStyleBackColor = True
        '
        'active
        '
        Me.active.Location = New System.Drawing.Point(7, 9)
        Me.active.Name = "active"
        Me.active.Size = New System.Drawing.Size(149, 23)
        Me.active.TabIndex = 9
        Me.active.Text = "Show Active Debug's"
        Me.active.UseVisualStyleBackColor = True
        '
        'updatebtn
        '
        Me.updatebtn.Location = New System.Drawing.Point(219, 111)
        Me.updatebtn.Name = "updatebtn"
        Me.updatebtn.Size = New System.Drawing.Size(149, 23)
        Me.updatebtn.TabIndex = 10
        Me.updatebtn.Text = "Update Debug Files Online"
        Me.updatebtn.UseVisualStyleBackColor = True
        '
        'collect
        '
        Me.collect.Location = New System.Drawing.Point(219, 183)
        Me.collect.Name = "collect"
        Me.collect.Size = New System.Drawing.Size(149, 23)
        Me.collect.TabIndex = 11
        Me.collect.Text = "Collect Logs"
        Me.collect.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 6.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(153, 250)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(215, 12)
        Me.Label1.TabIndex = 12
        Me.Label1.Text = "© 2014 JalviBex Corporation. All Rights Reserved."
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox1.BackgroundImage = Global.zenlafen.My.Resources.Resources.logo
        Me.PictureBox1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.PictureBox1.Location = New System.Drawing.Point(208, -3)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(158, 64)
        Me.PictureBox1.TabIndex = 13
        Me.PictureBox1.TabStop = False
        '
        'updateLocalBtn
        '
        Me.updateLocalBtn.Location = New System.Drawing.Point(219, 140)
        Me.updateLocalBtn.Name = "updateLocalBtn"
        Me.updateLocalBtn.Size = New System.Drawing.Size(149, 23)
        Me.updateLocalBtn.TabIndex = 14
        Me.updateLocalBtn.Text = "Update Debug Files Locally"
        Me.updateLocalBtn.UseVisualStyleBackColor = True
        '
        'AUA
        '
        Me.AUA.AutoSize = True
        Me.AUA.BackColor = System.Drawing.Color.Transparent
        Me.AUA.Location = New System.Drawing.Point(11, 179)
        Me.AUA.Name = "AUA"
        Me.AUA.Size = New System.Drawing.Size(142, 17)
        Me.AUA.TabIndex = 15
        Me.AUA.Text = "Automatic Update Agent"
        Me.AUA.UseVisualStyleBackColor = False
        '
        'ResetAUA
        '
        Me.ResetAUA.Location = New System.Drawing.Point(219, 217)
        Me.ResetAUA.Name = "ResetAUA"
        Me.ResetAUA.Size = New System.Drawing.Size(149, 23)
        Me.ResetAUA.TabIndex = 16
        Me.ResetAUA.Text = "Reset AUA / AUS"
        Me.ResetAUA.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.active)
        Me.Panel1.Location = New System.Drawing.Point(211, 72)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(164, 101)
        Me.Panel1.TabIndex = 17
        '
        'weltanor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.ClientSize = New System.Drawing.Size(379, 274)
        Me.Controls.Add(Me.ResetAUA)
        Me.Controls.Add(Me.AUA)
        Me.Controls.Add(Me.updateLocalBtn)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Controls.Add(Me.collect)
        Me.Controls.Add(Me.updatebtn)
        Me.Controls.Add(Me.Apply)
        Me.Controls.Add(Me.CCF)
        Me.Controls.Add(Me.USS)
        Me.Controls.Add(Me.AVH)
        Me.Controls.Add(Me.GKD)
        Me.Controls.Add(Me.SMGK)
        Me.Controls.Add(Me.mainStatusBar)
        Me.Controls.Add(Me.NIF)
        Me.Controls.Add(Me.Panel1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "weltanor"
        Me.Text = "JalviBex Debugging Tools"
        Me.mainStatusBar.ResumeLayout(False)
        Me.mainStatusBar.PerformLayout()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents NIF As System.Windows.Forms.CheckBox
    Friend WithEvents mainStatusBar As System.Windows.Forms.StatusStrip
    Friend WithEvents status As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents SMGK As System.Windows.Forms.CheckBox
    Friend WithEvents GKD As System.Windows.Forms.CheckBox
    Friend WithEvents AVH As System.Windows.Forms.CheckBox
    Friend WithEvents ToolStripProgressBar1 As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ExitToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ContentsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents toolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CollectLogsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DownloadLatestDebugBinsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents USS As System.Windows.Forms.CheckBox
    Friend WithEvents CCF As System.Windows.Forms.CheckBox
    Friend WithEvents Apply As System.Windows.Forms.Button
    Friend WithEvents active As System.Windows.Forms.Button
    Friend WithEvents updatebtn As System.Windows.Forms.Button
    Friend WithEvents collect As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents updateLocalBtn As System.Windows.Forms.Button
    Friend WithEvents ShowLogfile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents UpdateBinsLocal As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AUA As System.Windows.Forms.CheckBox
    Friend WithEvents ResetAUA As System.Windows.Forms.Button
    Friend WithEvents Panel1 As System.Windows.Forms.Panel

End Class
