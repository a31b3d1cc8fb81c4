<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.picMaint = New System.Windows.Forms.PictureBox()
        Me.cmdRules = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmdRefileIncoming = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.chkToCC = New System.Windows.Forms.CheckBox()
        Me.chkLODiag = New System.Windows.Forms.CheckBox()
        Me.chkRunOnStartup = New System.Windows.Forms.CheckBox()
        Me.chkIn = New System.Windows.Forms.CheckBox()
        Me.chkOut = New System.Windows.Forms.CheckBox()
        Me.chkMin = New System.Windows.Forms.CheckBox()
        Me.chkFull = New System.Windows.Forms.CheckBox()
        Me.chkTest = New System.Windows.Forms.CheckBox()
        Me.cmdRefileOutgoing = New System.Windows.Forms.Button()
        Me.chkAction = New System.Windows.Forms.CheckBox()
        Me.cmdSettings = New System.Windows.Forms.Button()
        Me.tcAutofiler = New System.Windows.Forms.TabControl()
        Me.tbProgress = New System.Windows.Forms.TabPage()
        Me.fgLog = New C1.Win.C1FlexGrid.C1FlexGrid()
        Me.tbControl = New System.Windows.Forms.TabPage()
        Me.fgControl = New C1.Win.C1FlexGrid.C1FlexGrid()
        Me.chkRefOnly = New System.Windows.Forms.CheckBox()
        Me.chkMoveFiledSent = New System.Windows.Forms.CheckBox()
        CType(Me.picMaint, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.tcAutofiler.SuspendLayout()
        Me.tbProgress.SuspendLayout()
        CType(Me.fgLog, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tbControl.SuspendLayout()
        CType(Me.fgControl, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'picMaint
        '
        Me.picMaint.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picMaint.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.picMaint.ErrorImage = CType(resources.GetObject("picMaint.ErrorImage"), System.Drawing.Image)
        Me.picMaint.Image = CType(resources.GetObject("picMaint.Image"), System.Drawing.Image)
        Me.picMaint.InitialImage = CType(resources.GetObject("picMaint.InitialImage"), System.Drawing.Image)
        Me.picMaint.Location = New System.Drawing.Point(1340, 3)
        Me.picMaint.Name = "picMaint"
        Me.TableLayoutPanel1.SetRowSpan(Me.picMaint, 2)
        Me.picMaint.Size = New System.Drawing.Size(38, 36)
        Me.picMaint.TabIndex = 74
        Me.picMaint.TabStop = False
        '
        'cmdRules
        '
        Me.cmdRules.Location = New System.Drawing.Point(1090, 578)
        Me.cmdRules.Name = "cmdRules"
        Me.cmdRules.Size = New System.Drawing.Size(69, 24)
        Me.cmdRules.TabIndex = 75
        Me.cmdRules.Text = "Rules"
        Me.cmdRules.UseVisualStyleBackColor = True
        Me.cmdRules.Visible = False
        '
        'Label1
        '
        Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.Label1.AutoSize = True
        Me.TableLayoutPanel1.SetColumnSpan(Me.Label1, 4)
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(540, 6)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(408, 20)
        Me.Label1.TabIndex = 76
        Me.Label1.Text = "Logical Office Evolution - Outlook Autofiler - v2.05"
        '
        'cmdRefileIncoming
        '
        Me.cmdRefileIncoming.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cmdRefileIncoming.Location = New System.Drawing.Point(1285, 578)
        Me.cmdRefileIncoming.Name = "cmdRefileIncoming"
        Me.cmdRefileIncoming.Size = New System.Drawing.Size(93, 24)
        Me.cmdRefileIncoming.TabIndex = 77
        Me.cmdRefileIncoming.Text = "Refile Inbox"
        Me.cmdRefileIncoming.UseVisualStyleBackColor = True
        Me.cmdRefileIncoming.Visible = False
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 10
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 180.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 178.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 179.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 182.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 195.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 155.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 75.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 120.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 99.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.chkToCC, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.chkLODiag, 3, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.chkRunOnStartup, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdRefileIncoming, 9, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.chkIn, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.chkOut, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.chkMin, 2, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.Label1, 3, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.chkFull, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.chkTest, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdRefileOutgoing, 8, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.chkAction, 4, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.picMaint, 9, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdSettings, 8, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.cmdRules, 7, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.tcAutofiler, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.chkRefOnly, 5, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.chkMoveFiledSent, 4, 3)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 4
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 31.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(1381, 605)
        Me.TableLayoutPanel1.TabIndex = 80
        '
        'chkToCC
        '
        Me.chkToCC.AutoSize = True
        Me.chkToCC.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkToCC.Location = New System.Drawing.Point(3, 578)
        Me.chkToCC.Name = "chkToCC"
        Me.chkToCC.Size = New System.Drawing.Size(174, 24)
        Me.chkToCC.TabIndex = 149
        Me.chkToCC.Text = "Check To/CC on incoming"
        Me.chkToCC.UseVisualStyleBackColor = True
        '
        'chkLODiag
        '
        Me.chkLODiag.AutoSize = True
        Me.chkLODiag.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkLODiag.Location = New System.Drawing.Point(540, 35)
        Me.chkLODiag.Name = "chkLODiag"
        Me.chkLODiag.Size = New System.Drawing.Size(176, 25)
        Me.chkLODiag.TabIndex = 90
        Me.chkLODiag.Text = "LO Support Diagnostics Only"
        Me.chkLODiag.UseVisualStyleBackColor = True
        '
        'chkRunOnStartup
        '
        Me.chkRunOnStartup.AutoSize = True
        Me.chkRunOnStartup.Checked = My.MySettings.Default.chkRunOnStartup
        Me.chkRunOnStartup.DataBindings.Add(New System.Windows.Forms.Binding("Checked", My.MySettings.Default, "chkRunOnStartup", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.chkRunOnStartup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkRunOnStartup.Location = New System.Drawing.Point(183, 578)
        Me.chkRunOnStartup.Name = "chkRunOnStartup"
        Me.chkRunOnStartup.Size = New System.Drawing.Size(172, 24)
        Me.chkRunOnStartup.TabIndex = 82
        Me.chkRunOnStartup.Text = "Run on Startup"
        Me.chkRunOnStartup.UseVisualStyleBackColor = True
        '
        'chkIn
        '
        Me.chkIn.AutoSize = True
        Me.chkIn.Checked = My.MySettings.Default.chkAutofileIn
        Me.chkIn.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkIn.DataBindings.Add(New System.Windows.Forms.Binding("Checked", My.MySettings.Default, "chkAutofileIn", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.chkIn.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkIn.Location = New System.Drawing.Point(3, 35)
        Me.chkIn.Name = "chkIn"
        Me.chkIn.Size = New System.Drawing.Size(174, 25)
        Me.chkIn.TabIndex = 1
        Me.chkIn.Text = "Autofile Incoming Mail"
        Me.chkIn.UseVisualStyleBackColor = True
        '
        'chkOut
        '
        Me.chkOut.AutoSize = True
        Me.chkOut.Checked = My.MySettings.Default.chkAutofileOut
        Me.chkOut.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkOut.DataBindings.Add(New System.Windows.Forms.Binding("Checked", My.MySettings.Default, "chkAutofileOut", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.chkOut.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkOut.Location = New System.Drawing.Point(183, 35)
        Me.chkOut.Name = "chkOut"
        Me.chkOut.Size = New System.Drawing.Size(172, 25)
        Me.chkOut.TabIndex = 2
        Me.chkOut.Text = "Autofile Outgoing Mail"
        Me.chkOut.UseVisualStyleBackColor = True
        '
        'chkMin
        '
        Me.chkMin.AutoSize = True
        Me.chkMin.Checked = My.MySettings.Default.chkAutofileMin
        Me.chkMin.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkMin.DataBindings.Add(New System.Windows.Forms.Binding("Checked", My.MySettings.Default, "chkAutofileMin", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.chkMin.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkMin.Location = New System.Drawing.Point(361, 35)
        Me.chkMin.Name = "chkMin"
        Me.chkMin.Size = New System.Drawing.Size(173, 25)
        Me.chkMin.TabIndex = 3
        Me.chkMin.Text = "Minimise on startup"
        Me.chkMin.UseVisualStyleBackColor = True
        '
        'chkFull
        '
        Me.chkFull.Checked = My.MySettings.Default.chkAutofileFull
        Me.chkFull.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkFull.DataBindings.Add(New System.Windows.Forms.Binding("Checked", My.MySettings.Default, "chkAutofileFull", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.chkFull.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkFull.Location = New System.Drawing.Point(540, 578)
        Me.chkFull.Name = "chkFull"
        Me.chkFull.Size = New System.Drawing.Size(176, 24)
        Me.chkFull.TabIndex = 79
        Me.chkFull.Text = "Show Full Progress"
        Me.chkFull.UseVisualStyleBackColor = True
        '
        'chkTest
        '
        Me.chkTest.Checked = My.MySettings.Default.chkAutofileTest
        Me.chkTest.DataBindings.Add(New System.Windows.Forms.Binding("Checked", My.MySettings.Default, "chkAutofileTest", True, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged))
        Me.chkTest.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkTest.Location = New System.Drawing.Point(361, 578)
        Me.chkTest.Name = "chkTest"
        Me.chkTest.Size = New System.Drawing.Size(173, 24)
        Me.chkTest.TabIndex = 78
        Me.chkTest.Text = "Test (No Updates)"
        Me.chkTest.UseVisualStyleBackColor = True
        '
        'cmdRefileOutgoing
        '
        Me.cmdRefileOutgoing.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cmdRefileOutgoing.Location = New System.Drawing.Point(1165, 578)
        Me.cmdRefileOutgoing.Name = "cmdRefileOutgoing"
        Me.cmdRefileOutgoing.Size = New System.Drawing.Size(114, 24)
        Me.cmdRefileOutgoing.TabIndex = 80
        Me.cmdRefileOutgoing.Text = "Refile Sent Items"
        Me.cmdRefileOutgoing.UseVisualStyleBackColor = True
        Me.cmdRefileOutgoing.Visible = False
        '
        'chkAction
        '
        Me.chkAction.AutoSize = True
        Me.chkAction.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkAction.Location = New System.Drawing.Point(722, 35)
        Me.chkAction.Name = "chkAction"
        Me.chkAction.Size = New System.Drawing.Size(189, 25)
        Me.chkAction.TabIndex = 89
        Me.chkAction.Text = "Create User Action"
        Me.chkAction.UseVisualStyleBackColor = True
        '
        'cmdSettings
        '
        Me.cmdSettings.Location = New System.Drawing.Point(1165, 35)
        Me.cmdSettings.Name = "cmdSettings"
        Me.cmdSettings.Size = New System.Drawing.Size(110, 23)
        Me.cmdSettings.TabIndex = 81
        Me.cmdSettings.Text = "Save Settings"
        Me.cmdSettings.UseVisualStyleBackColor = True
        '
        'tcAutofiler
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.tcAutofiler, 10)
        Me.tcAutofiler.Controls.Add(Me.tbProgress)
        Me.tcAutofiler.Controls.Add(Me.tbControl)
        Me.tcAutofiler.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tcAutofiler.Location = New System.Drawing.Point(3, 66)
        Me.tcAutofiler.Name = "tcAutofiler"
        Me.tcAutofiler.SelectedIndex = 0
        Me.tcAutofiler.Size = New System.Drawing.Size(1375, 506)
        Me.tcAutofiler.TabIndex = 148
        '
        'tbProgress
        '
        Me.tbProgress.BackColor = System.Drawing.Color.WhiteSmoke
        Me.tbProgress.Controls.Add(Me.fgLog)
        Me.tbProgress.Location = New System.Drawing.Point(4, 22)
        Me.tbProgress.Name = "tbProgress"
        Me.tbProgress.Padding = New System.Windows.Forms.Padding(3)
        Me.tbProgress.Size = New System.Drawing.Size(1367, 480)
        Me.tbProgress.TabIndex = 0
        Me.tbProgress.Text = "Progress"
        '
        'fgLog
        '
        Me.fgLog.ColumnInfo = "1,0,0,0,0,95,Columns:"
        Me.fgLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.fgLog.ExtendLastCol = True
        Me.fgLog.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.fgLog.ForeColor = System.Drawing.Color.Black
        Me.fgLog.Location = New System.Drawing.Point(3, 3)
        Me.fgLog.Name = "fgLog"
        Me.fgLog.Rows.Count = 0
        Me.fgLog.Rows.DefaultSize = 19
        Me.fgLog.Rows.Fixed = 0
        Me.fgLog.Size = New System.Drawing.Size(1361, 474)
        Me.fgLog.StyleInfo = resources.GetString("fgLog.StyleInfo")
        Me.fgLog.TabIndex = 1
        '
        'tbControl
        '
        Me.tbControl.BackColor = System.Drawing.Color.WhiteSmoke
        Me.tbControl.Controls.Add(Me.fgControl)
        Me.tbControl.Location = New System.Drawing.Point(4, 22)
        Me.tbControl.Name = "tbControl"
        Me.tbControl.Padding = New System.Windows.Forms.Padding(3)
        Me.tbControl.Size = New System.Drawing.Size(1367, 480)
        Me.tbControl.TabIndex = 1
        Me.tbControl.Text = "Settings"
        '
        'fgControl
        '
        Me.fgControl.AllowEditing = False
        Me.fgControl.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None
        Me.fgControl.AutoGenerateColumns = False
        Me.fgControl.AutoResize = True
        Me.fgControl.ColumnInfo = resources.GetString("fgControl.ColumnInfo")
        Me.fgControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.fgControl.ExtendLastCol = True
        Me.fgControl.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.None
        Me.fgControl.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fgControl.Location = New System.Drawing.Point(3, 3)
        Me.fgControl.Name = "fgControl"
        Me.fgControl.Rows.Count = 1
        Me.fgControl.Rows.DefaultSize = 20
        Me.fgControl.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.ListBox
        Me.fgControl.Size = New System.Drawing.Size(1361, 474)
        Me.fgControl.TabIndex = 57
        '
        'chkRefOnly
        '
        Me.chkRefOnly.AutoSize = True
        Me.chkRefOnly.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkRefOnly.Location = New System.Drawing.Point(917, 35)
        Me.chkRefOnly.Name = "chkRefOnly"
        Me.chkRefOnly.Size = New System.Drawing.Size(149, 25)
        Me.chkRefOnly.TabIndex = 150
        Me.chkRefOnly.Text = "File on Reference Only"
        Me.chkRefOnly.UseVisualStyleBackColor = True
        '
        'chkMoveFiledSent
        '
        Me.chkMoveFiledSent.AutoSize = True
        Me.chkMoveFiledSent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkMoveFiledSent.Location = New System.Drawing.Point(722, 578)
        Me.chkMoveFiledSent.Name = "chkMoveFiledSent"
        Me.chkMoveFiledSent.Size = New System.Drawing.Size(189, 24)
        Me.chkMoveFiledSent.TabIndex = 151
        Me.chkMoveFiledSent.Text = "Move Filed Sent Items"
        Me.chkMoveFiledSent.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1381, 605)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmMain"
        Me.Text = "LO Autofiler"
        CType(Me.picMaint, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.tcAutofiler.ResumeLayout(False)
        Me.tbProgress.ResumeLayout(False)
        CType(Me.fgLog, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tbControl.ResumeLayout(False)
        CType(Me.fgControl, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents chkMin As System.Windows.Forms.CheckBox
    Friend WithEvents picMaint As System.Windows.Forms.PictureBox
    Friend WithEvents cmdRules As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmdRefileIncoming As System.Windows.Forms.Button
    Friend WithEvents chkTest As System.Windows.Forms.CheckBox
    Friend WithEvents chkFull As System.Windows.Forms.CheckBox
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents fgLog As C1.Win.C1FlexGrid.C1FlexGrid
    Friend WithEvents cmdRefileOutgoing As System.Windows.Forms.Button
    Friend WithEvents cmdSettings As System.Windows.Forms.Button
    Friend WithEvents chkIn As System.Windows.Forms.CheckBox
    Friend WithEvents chkOut As System.Windows.Forms.CheckBox
    Friend WithEvents chkRunOnStartup As System.Windows.Forms.CheckBox
    Friend WithEvents chkAction As System.Windows.Forms.CheckBox
    Friend WithEvents chkLODiag As System.Windows.Forms.CheckBox
    Friend WithEvents tcAutofiler As System.Windows.Forms.TabControl
    Friend WithEvents tbProgress As System.Windows.Forms.TabPage
    Friend WithEvents tbControl As System.Windows.Forms.TabPage
    Friend WithEvents fgControl As C1.Win.C1FlexGrid.C1FlexGrid
    Friend WithEvents chkToCC As System.Windows.Forms.CheckBox
    Friend WithEvents chkRefOnly As System.Windows.Forms.CheckBox
    Friend WithEvents chkMoveFiledSent As CheckBox
End Class
