<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class fConfirmHeaders
#Region "Windows Form Designer generated code "
	<System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
		MyBase.New()
		'This call is required by the Windows Form Designer.
		InitializeComponent()
	End Sub
	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> Protected Overloads Overrides Sub Dispose(ByVal Disposing As Boolean)
		If Disposing Then
			If Not components Is Nothing Then
				components.Dispose()
			End If
		End If
		MyBase.Dispose(Disposing)
	End Sub
	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer
	Public ToolTip1 As System.Windows.Forms.ToolTip
	Public WithEvents btnCancel As System.Windows.Forms.Button
	Public WithEvents btnColHeaderRows As System.Windows.Forms.Button
	Public WithEvents btnRowLabelCols As System.Windows.Forms.Button
	Public WithEvents cmbColHeaderRows As System.Windows.Forms.ComboBox
	Public WithEvents cmbRowLabelCols As System.Windows.Forms.ComboBox
	Public WithEvents btnOK As System.Windows.Forms.Button
	Public WithEvents lblInstruct As System.Windows.Forms.Label
	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(fConfirmHeaders))
		Me.components = New System.ComponentModel.Container
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
		Me.btnCancel = New System.Windows.Forms.Button
		Me.btnColHeaderRows = New System.Windows.Forms.Button
		Me.btnRowLabelCols = New System.Windows.Forms.Button
		Me.cmbColHeaderRows = New System.Windows.Forms.ComboBox
		Me.cmbRowLabelCols = New System.Windows.Forms.ComboBox
		Me.btnOK = New System.Windows.Forms.Button
		Me.lblInstruct = New System.Windows.Forms.Label
		Me.SuspendLayout()
		Me.ToolTip1.Active = True
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.Text = "Confirm Labels & Headers"
		Me.ClientSize = New System.Drawing.Size(293, 153)
		Me.Location = New System.Drawing.Point(3, 22)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.ControlBox = True
		Me.Enabled = True
		Me.KeyPreview = False
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.ShowInTaskbar = True
		Me.HelpButton = False
		Me.WindowState = System.Windows.Forms.FormWindowState.Normal
		Me.Name = "fConfirmHeaders"
		Me.btnCancel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		Me.CancelButton = Me.btnCancel
		Me.btnCancel.Text = "Cancel"
		Me.btnCancel.Size = New System.Drawing.Size(61, 25)
		Me.btnCancel.Location = New System.Drawing.Point(224, 124)
		Me.btnCancel.TabIndex = 6
		Me.btnCancel.BackColor = System.Drawing.SystemColors.Control
		Me.btnCancel.CausesValidation = True
		Me.btnCancel.Enabled = True
		Me.btnCancel.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnCancel.TabStop = True
		Me.btnCancel.Name = "btnCancel"
		Me.btnColHeaderRows.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		Me.btnColHeaderRows.Text = "Rows at top containing column headers"
		Me.btnColHeaderRows.Size = New System.Drawing.Size(201, 21)
		Me.btnColHeaderRows.Location = New System.Drawing.Point(8, 92)
		Me.btnColHeaderRows.TabIndex = 4
		Me.btnColHeaderRows.BackColor = System.Drawing.SystemColors.Control
		Me.btnColHeaderRows.CausesValidation = True
		Me.btnColHeaderRows.Enabled = True
		Me.btnColHeaderRows.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnColHeaderRows.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnColHeaderRows.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnColHeaderRows.TabStop = True
		Me.btnColHeaderRows.Name = "btnColHeaderRows"
		Me.btnRowLabelCols.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		Me.btnRowLabelCols.Text = "Columns at left containing row labels"
		Me.btnRowLabelCols.Size = New System.Drawing.Size(201, 21)
		Me.btnRowLabelCols.Location = New System.Drawing.Point(8, 56)
		Me.btnRowLabelCols.TabIndex = 2
		Me.btnRowLabelCols.BackColor = System.Drawing.SystemColors.Control
		Me.btnRowLabelCols.CausesValidation = True
		Me.btnRowLabelCols.Enabled = True
		Me.btnRowLabelCols.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnRowLabelCols.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnRowLabelCols.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnRowLabelCols.TabStop = True
		Me.btnRowLabelCols.Name = "btnRowLabelCols"
		Me.cmbColHeaderRows.Size = New System.Drawing.Size(69, 21)
		Me.cmbColHeaderRows.Location = New System.Drawing.Point(216, 88)
		Me.cmbColHeaderRows.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cmbColHeaderRows.TabIndex = 5
		Me.cmbColHeaderRows.BackColor = System.Drawing.SystemColors.Window
		Me.cmbColHeaderRows.CausesValidation = True
		Me.cmbColHeaderRows.Enabled = True
		Me.cmbColHeaderRows.ForeColor = System.Drawing.SystemColors.WindowText
		Me.cmbColHeaderRows.IntegralHeight = True
		Me.cmbColHeaderRows.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmbColHeaderRows.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmbColHeaderRows.Sorted = False
		Me.cmbColHeaderRows.TabStop = True
		Me.cmbColHeaderRows.Visible = True
		Me.cmbColHeaderRows.Name = "cmbColHeaderRows"
		Me.cmbRowLabelCols.Size = New System.Drawing.Size(69, 21)
		Me.cmbRowLabelCols.Location = New System.Drawing.Point(216, 56)
		Me.cmbRowLabelCols.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cmbRowLabelCols.TabIndex = 3
		Me.cmbRowLabelCols.BackColor = System.Drawing.SystemColors.Window
		Me.cmbRowLabelCols.CausesValidation = True
		Me.cmbRowLabelCols.Enabled = True
		Me.cmbRowLabelCols.ForeColor = System.Drawing.SystemColors.WindowText
		Me.cmbRowLabelCols.IntegralHeight = True
		Me.cmbRowLabelCols.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmbRowLabelCols.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmbRowLabelCols.Sorted = False
		Me.cmbRowLabelCols.TabStop = True
		Me.cmbRowLabelCols.Visible = True
		Me.cmbRowLabelCols.Name = "cmbRowLabelCols"
		Me.btnOK.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
		Me.btnOK.Text = "OK"
		Me.AcceptButton = Me.btnOK
		Me.btnOK.Size = New System.Drawing.Size(61, 25)
		Me.btnOK.Location = New System.Drawing.Point(152, 124)
		Me.btnOK.TabIndex = 0
		Me.btnOK.BackColor = System.Drawing.SystemColors.Control
		Me.btnOK.CausesValidation = True
		Me.btnOK.Enabled = True
		Me.btnOK.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnOK.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnOK.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnOK.TabStop = True
		Me.btnOK.Name = "btnOK"
		Me.lblInstruct.Text = "Hold down the buttons below to preview the guesses made. Use the dropdown boxes " & _
			"to confirm."
		Me.lblInstruct.Size = New System.Drawing.Size(273, 29)
		Me.lblInstruct.Location = New System.Drawing.Point(12, 8)
		Me.lblInstruct.TabIndex = 1
		Me.lblInstruct.TextAlign = System.Drawing.ContentAlignment.TopLeft
		Me.lblInstruct.BackColor = System.Drawing.SystemColors.Control
		Me.lblInstruct.Enabled = True
		Me.lblInstruct.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblInstruct.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblInstruct.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblInstruct.UseMnemonic = True
		Me.lblInstruct.Visible = True
		Me.lblInstruct.AutoSize = False
		Me.lblInstruct.BorderStyle = System.Windows.Forms.BorderStyle.None
		Me.lblInstruct.Name = "lblInstruct"
		Me.Controls.Add(btnCancel)
		Me.Controls.Add(btnColHeaderRows)
		Me.Controls.Add(btnRowLabelCols)
		Me.Controls.Add(cmbColHeaderRows)
		Me.Controls.Add(cmbRowLabelCols)
		Me.Controls.Add(btnOK)
		Me.Controls.Add(lblInstruct)
		Me.ResumeLayout(False)
		Me.PerformLayout()
	End Sub
#End Region 
End Class
