<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAutofilerCombo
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAutofilerCombo))
        Me.cboUser = New C1.Win.C1List.C1Combo()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cboDocControl = New C1.Win.C1List.C1Combo()
        Me.Label30 = New System.Windows.Forms.Label()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.chkFileAll = New System.Windows.Forms.CheckBox()
        CType(Me.cboUser, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.cboDocControl, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cboUser
        '
        Me.cboUser.AddItemSeparator = Global.Microsoft.VisualBasic.ChrW(59)
        Me.cboUser.AllowColSelect = True
        Me.cboUser.Caption = ""
        Me.cboUser.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.cboUser.ColumnHeaders = False
        Me.cboUser.ComboStyle = C1.Win.C1List.ComboStyleEnum.DropdownList
        Me.cboUser.DeadAreaBackColor = System.Drawing.Color.Empty
        Me.cboUser.EditorFont = New System.Drawing.Font("Verdana", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cboUser.ExtendRightColumn = True
        Me.cboUser.Images.Add(CType(resources.GetObject("cboUser.Images"), System.Drawing.Image))
        Me.cboUser.LimitToList = True
        Me.cboUser.Location = New System.Drawing.Point(126, 14)
        Me.cboUser.MatchEntryTimeout = CType(2000, Long)
        Me.cboUser.MaxDropDownItems = CType(5, Short)
        Me.cboUser.MaxLength = 32767
        Me.cboUser.MouseCursor = System.Windows.Forms.Cursors.Default
        Me.cboUser.Name = "cboUser"
        Me.cboUser.RowSubDividerColor = System.Drawing.Color.DarkGray
        Me.cboUser.Size = New System.Drawing.Size(255, 22)
        Me.cboUser.TabIndex = 154
        Me.cboUser.PropBag = resources.GetString("cboUser.PropBag")
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(12, 14)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(29, 13)
        Me.Label7.TabIndex = 153
        Me.Label7.Text = "User"
        '
        'cboDocControl
        '
        Me.cboDocControl.AddItemSeparator = Global.Microsoft.VisualBasic.ChrW(59)
        Me.cboDocControl.AllowColSelect = True
        Me.cboDocControl.Caption = ""
        Me.cboDocControl.CausesValidation = False
        Me.cboDocControl.CharacterCasing = System.Windows.Forms.CharacterCasing.Normal
        Me.cboDocControl.ColumnHeaders = False
        Me.cboDocControl.ComboStyle = C1.Win.C1List.ComboStyleEnum.DropdownList
        Me.cboDocControl.DeadAreaBackColor = System.Drawing.Color.Empty
        Me.cboDocControl.ExtendRightColumn = True
        Me.cboDocControl.Images.Add(CType(resources.GetObject("cboDocControl.Images"), System.Drawing.Image))
        Me.cboDocControl.LimitToList = True
        Me.cboDocControl.Location = New System.Drawing.Point(126, 64)
        Me.cboDocControl.MatchEntryTimeout = CType(2000, Long)
        Me.cboDocControl.MaxDropDownItems = CType(5, Short)
        Me.cboDocControl.MaxLength = 32767
        Me.cboDocControl.MouseCursor = System.Windows.Forms.Cursors.Default
        Me.cboDocControl.Name = "cboDocControl"
        Me.cboDocControl.RowSubDividerColor = System.Drawing.Color.DarkGray
        Me.cboDocControl.Size = New System.Drawing.Size(255, 21)
        Me.cboDocControl.TabIndex = 152
        Me.cboDocControl.PropBag = resources.GetString("cboDocControl.PropBag")
        '
        'Label30
        '
        Me.Label30.AutoSize = True
        Me.Label30.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label30.Location = New System.Drawing.Point(12, 64)
        Me.Label30.Name = "Label30"
        Me.Label30.Size = New System.Drawing.Size(92, 13)
        Me.Label30.TabIndex = 151
        Me.Label30.Text = "Document Control"
        '
        'btnOK
        '
        Me.btnOK.AutoSize = True
        Me.btnOK.Location = New System.Drawing.Point(306, 151)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 23)
        Me.btnOK.TabIndex = 149
        Me.btnOK.Text = "Save"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(225, 151)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 23)
        Me.btnCancel.TabIndex = 150
        Me.btnCancel.Text = "Close"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'chkFileAll
        '
        Me.chkFileAll.AutoSize = True
        Me.chkFileAll.Location = New System.Drawing.Point(126, 108)
        Me.chkFileAll.Name = "chkFileAll"
        Me.chkFileAll.Size = New System.Drawing.Size(183, 17)
        Me.chkFileAll.TabIndex = 155
        Me.chkFileAll.Text = "Unfiled Emails to Email Manager?"
        Me.chkFileAll.UseVisualStyleBackColor = True
        '
        'frmAutofilerCombo
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(403, 207)
        Me.Controls.Add(Me.chkFileAll)
        Me.Controls.Add(Me.cboUser)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.cboDocControl)
        Me.Controls.Add(Me.Label30)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "frmAutofilerCombo"
        Me.Text = "Select New Value"
        CType(Me.cboUser, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.cboDocControl, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents cboUser As C1.Win.C1List.C1Combo
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cboDocControl As C1.Win.C1List.C1Combo
    Friend WithEvents Label30 As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents chkFileAll As System.Windows.Forms.CheckBox
End Class
