<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRules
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRules))
        Me.fgRules = New C1.Win.C1FlexGrid.C1FlexGrid()
        Me.cmdDel = New System.Windows.Forms.Button()
        Me.cmdNew = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.chkSubject = New System.Windows.Forms.CheckBox()
        Me.chkBody = New System.Windows.Forms.CheckBox()
        Me.chkWild = New System.Windows.Forms.CheckBox()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.optNothing = New System.Windows.Forms.RadioButton()
        Me.chkAutofile = New System.Windows.Forms.CheckBox()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.optMove = New System.Windows.Forms.RadioButton()
        Me.optDelete = New System.Windows.Forms.RadioButton()
        CType(Me.fgRules, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'fgRules
        '
        Me.fgRules.ColumnInfo = "1,0,0,0,0,95,Columns:0{Caption:""Rule name"";}" & Global.Microsoft.VisualBasic.ChrW(9)
        Me.fgRules.ExtendLastCol = True
        Me.fgRules.ForeColor = System.Drawing.Color.Black
        Me.fgRules.Location = New System.Drawing.Point(12, 34)
        Me.fgRules.Name = "fgRules"
        Me.fgRules.Rows.Count = 1
        Me.fgRules.Rows.DefaultSize = 19
        Me.fgRules.Size = New System.Drawing.Size(839, 197)
        Me.fgRules.StyleInfo = resources.GetString("fgRules.StyleInfo")
        Me.fgRules.TabIndex = 1
        '
        'cmdDel
        '
        Me.cmdDel.Enabled = False
        Me.cmdDel.Image = CType(resources.GetObject("cmdDel.Image"), System.Drawing.Image)
        Me.cmdDel.Location = New System.Drawing.Point(32, 4)
        Me.cmdDel.Name = "cmdDel"
        Me.cmdDel.Size = New System.Drawing.Size(29, 24)
        Me.cmdDel.TabIndex = 25
        Me.cmdDel.UseVisualStyleBackColor = True
        '
        'cmdNew
        '
        Me.cmdNew.Image = CType(resources.GetObject("cmdNew.Image"), System.Drawing.Image)
        Me.cmdNew.Location = New System.Drawing.Point(1, 4)
        Me.cmdNew.Name = "cmdNew"
        Me.cmdNew.Size = New System.Drawing.Size(29, 24)
        Me.cmdNew.TabIndex = 24
        Me.cmdNew.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 252)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(65, 13)
        Me.Label1.TabIndex = 26
        Me.Label1.Text = "Search Text"
        '
        'TextBox1
        '
        Me.TextBox1.Location = New System.Drawing.Point(92, 252)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(759, 20)
        Me.TextBox1.TabIndex = 27
        '
        'chkSubject
        '
        Me.chkSubject.AutoSize = True
        Me.chkSubject.Checked = True
        Me.chkSubject.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSubject.Location = New System.Drawing.Point(15, 289)
        Me.chkSubject.Name = "chkSubject"
        Me.chkSubject.Size = New System.Drawing.Size(74, 17)
        Me.chkSubject.TabIndex = 28
        Me.chkSubject.Text = "In Subject"
        Me.chkSubject.UseVisualStyleBackColor = True
        '
        'chkBody
        '
        Me.chkBody.AutoSize = True
        Me.chkBody.Location = New System.Drawing.Point(92, 289)
        Me.chkBody.Name = "chkBody"
        Me.chkBody.Size = New System.Drawing.Size(62, 17)
        Me.chkBody.TabIndex = 29
        Me.chkBody.Text = "In Body"
        Me.chkBody.UseVisualStyleBackColor = True
        '
        'chkWild
        '
        Me.chkWild.AutoSize = True
        Me.chkWild.Checked = True
        Me.chkWild.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkWild.Location = New System.Drawing.Point(160, 289)
        Me.chkWild.Name = "chkWild"
        Me.chkWild.Size = New System.Drawing.Size(47, 17)
        Me.chkWild.TabIndex = 35
        Me.chkWild.Text = "Wild"
        Me.chkWild.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.optNothing)
        Me.GroupBox1.Controls.Add(Me.chkAutofile)
        Me.GroupBox1.Controls.Add(Me.TextBox2)
        Me.GroupBox1.Controls.Add(Me.optMove)
        Me.GroupBox1.Controls.Add(Me.optDelete)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 322)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(839, 181)
        Me.GroupBox1.TabIndex = 36
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Action"
        '
        'optNothing
        '
        Me.optNothing.AutoSize = True
        Me.optNothing.Checked = True
        Me.optNothing.Location = New System.Drawing.Point(12, 28)
        Me.optNothing.Name = "optNothing"
        Me.optNothing.Size = New System.Drawing.Size(62, 17)
        Me.optNothing.TabIndex = 39
        Me.optNothing.TabStop = True
        Me.optNothing.Text = "Nothing"
        Me.optNothing.UseVisualStyleBackColor = True
        '
        'chkAutofile
        '
        Me.chkAutofile.AutoSize = True
        Me.chkAutofile.Checked = True
        Me.chkAutofile.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkAutofile.Location = New System.Drawing.Point(12, 138)
        Me.chkAutofile.Name = "chkAutofile"
        Me.chkAutofile.Size = New System.Drawing.Size(61, 17)
        Me.chkAutofile.TabIndex = 38
        Me.chkAutofile.Text = "Autofile"
        Me.chkAutofile.UseVisualStyleBackColor = True
        '
        'TextBox2
        '
        Me.TextBox2.Location = New System.Drawing.Point(92, 99)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(380, 20)
        Me.TextBox2.TabIndex = 37
        '
        'optMove
        '
        Me.optMove.AutoSize = True
        Me.optMove.Location = New System.Drawing.Point(12, 99)
        Me.optMove.Name = "optMove"
        Me.optMove.Size = New System.Drawing.Size(79, 17)
        Me.optMove.TabIndex = 36
        Me.optMove.TabStop = True
        Me.optMove.Text = "Move to ...."
        Me.optMove.UseVisualStyleBackColor = True
        '
        'optDelete
        '
        Me.optDelete.AutoSize = True
        Me.optDelete.Location = New System.Drawing.Point(12, 63)
        Me.optDelete.Name = "optDelete"
        Me.optDelete.Size = New System.Drawing.Size(56, 17)
        Me.optDelete.TabIndex = 35
        Me.optDelete.TabStop = True
        Me.optDelete.Text = "Delete"
        Me.optDelete.UseVisualStyleBackColor = True
        '
        'frmRules
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(863, 515)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.chkWild)
        Me.Controls.Add(Me.chkBody)
        Me.Controls.Add(Me.chkSubject)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmdDel)
        Me.Controls.Add(Me.cmdNew)
        Me.Controls.Add(Me.fgRules)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmRules"
        Me.Text = "Rules"
        CType(Me.fgRules, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents fgRules As C1.Win.C1FlexGrid.C1FlexGrid
    Friend WithEvents cmdDel As System.Windows.Forms.Button
    Friend WithEvents cmdNew As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents chkSubject As System.Windows.Forms.CheckBox
    Friend WithEvents chkBody As System.Windows.Forms.CheckBox
    Friend WithEvents chkWild As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents optNothing As System.Windows.Forms.RadioButton
    Friend WithEvents chkAutofile As System.Windows.Forms.CheckBox
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents optMove As System.Windows.Forms.RadioButton
    Friend WithEvents optDelete As System.Windows.Forms.RadioButton
End Class
