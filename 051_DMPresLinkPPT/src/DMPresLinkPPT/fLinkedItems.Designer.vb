Namespace DMPresLinkPPT
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fLinkedItems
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
    Public WithEvents QAbtnHelp As System.Windows.Forms.Button
    Public WithEvents QAbtnUpdate As System.Windows.Forms.Button
    Public WithEvents QAbtnClose As System.Windows.Forms.Button
    Public WithEvents QAbtnUnlink As System.Windows.Forms.Button
    Public WithEvents QAbtnView As System.Windows.Forms.Button
    Public WithEvents QAbtnEdit As System.Windows.Forms.Button
    Public WithEvents QAbtnLoad As System.Windows.Forms.Button
    Public WithEvents QAbtnSelectAll As System.Windows.Forms.Button
    Public WithEvents lblStartTime As System.Windows.Forms.Label
    Public WithEvents lblFileFullName As System.Windows.Forms.Label
    <Global.System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.lblStartTime = New System.Windows.Forms.Label()
        Me.QAbtnHelp = New System.Windows.Forms.Button()
        Me.QAbtnUpdate = New System.Windows.Forms.Button()
        Me.QAbtnClose = New System.Windows.Forms.Button()
        Me.QAbtnUnlink = New System.Windows.Forms.Button()
        Me.QAbtnView = New System.Windows.Forms.Button()
        Me.QAbtnEdit = New System.Windows.Forms.Button()
        Me.QAbtnLoad = New System.Windows.Forms.Button()
        Me.QAbtnSelectAll = New System.Windows.Forms.Button()
        Me.lblFileFullName = New System.Windows.Forms.Label()
        Me.QAlstMain = New System.Windows.Forms.ListView()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblStartTime
        '
        Me.lblStartTime.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblStartTime.AutoSize = True
        Me.lblStartTime.BackColor = System.Drawing.SystemColors.Control
        Me.lblStartTime.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblStartTime.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblStartTime.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStartTime.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblStartTime.Location = New System.Drawing.Point(629, 147)
        Me.lblStartTime.Name = "lblStartTime"
        Me.lblStartTime.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblStartTime.Size = New System.Drawing.Size(230, 29)
        Me.lblStartTime.TabIndex = 10
        Me.lblStartTime.Text = "  Session start time:   "
        Me.lblStartTime.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ToolTip1.SetToolTip(Me.lblStartTime, "mm/dd/yyyy")
        '
        'QAbtnHelp
        '
        Me.QAbtnHelp.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.QAbtnHelp.AutoSize = True
        Me.QAbtnHelp.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.QAbtnHelp.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnHelp.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnHelp.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnHelp.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnHelp.Location = New System.Drawing.Point(3, 3)
        Me.QAbtnHelp.Name = "btnHelp"
        Me.QAbtnHelp.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnHelp.Size = New System.Drawing.Size(39, 41)
        Me.QAbtnHelp.TabIndex = 8
        Me.QAbtnHelp.Text = "?"
        Me.QAbtnHelp.UseVisualStyleBackColor = False
        '
        'QAbtnUpdate
        '
        Me.QAbtnUpdate.AutoSize = True
        Me.QAbtnUpdate.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.QAbtnUpdate.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnUpdate.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnUpdate.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnUpdate.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnUpdate.Location = New System.Drawing.Point(531, 3)
        Me.QAbtnUpdate.Name = "btnUpdate"
        Me.QAbtnUpdate.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnUpdate.Size = New System.Drawing.Size(91, 37)
        Me.QAbtnUpdate.TabIndex = 6
        Me.QAbtnUpdate.Text = "&Update"
        Me.QAbtnUpdate.UseVisualStyleBackColor = False
        '
        'QAbtnClose
        '
        Me.QAbtnClose.AutoSize = True
        Me.QAbtnClose.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.QAbtnClose.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnClose.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.QAbtnClose.Dock = System.Windows.Forms.DockStyle.Right
        Me.QAbtnClose.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnClose.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnClose.Location = New System.Drawing.Point(48, 3)
        Me.QAbtnClose.Name = "btnClose"
        Me.QAbtnClose.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnClose.Size = New System.Drawing.Size(74, 41)
        Me.QAbtnClose.TabIndex = 9
        Me.QAbtnClose.Text = "Close"
        Me.QAbtnClose.UseVisualStyleBackColor = False
        '
        'QAbtnUnlink
        '
        Me.QAbtnUnlink.AutoSize = True
        Me.QAbtnUnlink.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.QAbtnUnlink.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnUnlink.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnUnlink.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnUnlink.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnUnlink.Location = New System.Drawing.Point(628, 3)
        Me.QAbtnUnlink.Name = "btnUnlink"
        Me.QAbtnUnlink.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnUnlink.Size = New System.Drawing.Size(154, 37)
        Me.QAbtnUnlink.TabIndex = 7
        Me.QAbtnUnlink.Text = " Remove Lin&k"
        Me.QAbtnUnlink.UseVisualStyleBackColor = False
        '
        'QAbtnView
        '
        Me.QAbtnView.AutoSize = True
        Me.QAbtnView.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.QAbtnView.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnView.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnView.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnView.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnView.Location = New System.Drawing.Point(384, 3)
        Me.QAbtnView.Name = "btnView"
        Me.QAbtnView.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnView.Size = New System.Drawing.Size(141, 37)
        Me.QAbtnView.TabIndex = 5
        Me.QAbtnView.Text = "&View Source"
        Me.QAbtnView.UseVisualStyleBackColor = False
        '
        'QAbtnEdit
        '
        Me.QAbtnEdit.AutoSize = True
        Me.QAbtnEdit.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.QAbtnEdit.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnEdit.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnEdit.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnEdit.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnEdit.Location = New System.Drawing.Point(247, 3)
        Me.QAbtnEdit.Name = "btnEdit"
        Me.QAbtnEdit.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnEdit.Size = New System.Drawing.Size(131, 37)
        Me.QAbtnEdit.TabIndex = 4
        Me.QAbtnEdit.Text = "&Edit Source"
        Me.QAbtnEdit.UseVisualStyleBackColor = False
        '
        'QAbtnLoad
        '
        Me.QAbtnLoad.AutoSize = True
        Me.QAbtnLoad.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.QAbtnLoad.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnLoad.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnLoad.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnLoad.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnLoad.Location = New System.Drawing.Point(119, 3)
        Me.QAbtnLoad.Name = "btnLoad"
        Me.QAbtnLoad.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnLoad.Size = New System.Drawing.Size(122, 37)
        Me.QAbtnLoad.TabIndex = 3
        Me.QAbtnLoad.Text = "&Load Data"
        Me.QAbtnLoad.UseVisualStyleBackColor = False
        '
        'QAbtnSelectAll
        '
        Me.QAbtnSelectAll.AutoSize = True
        Me.QAbtnSelectAll.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.QAbtnSelectAll.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnSelectAll.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnSelectAll.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnSelectAll.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnSelectAll.Location = New System.Drawing.Point(3, 3)
        Me.QAbtnSelectAll.Name = "btnSelectAll"
        Me.QAbtnSelectAll.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnSelectAll.Size = New System.Drawing.Size(110, 37)
        Me.QAbtnSelectAll.TabIndex = 2
        Me.QAbtnSelectAll.Text = "&Select All"
        Me.QAbtnSelectAll.UseVisualStyleBackColor = False
        '
        'lblFileFullName
        '
        Me.lblFileFullName.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblFileFullName.AutoEllipsis = True
        Me.lblFileFullName.BackColor = System.Drawing.SystemColors.Control
        Me.lblFileFullName.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.lblFileFullName.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblFileFullName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFileFullName.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblFileFullName.Location = New System.Drawing.Point(3, 154)
        Me.lblFileFullName.Name = "lblFileFullName"
        Me.lblFileFullName.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblFileFullName.Size = New System.Drawing.Size(620, 15)
        Me.lblFileFullName.TabIndex = 0
        Me.lblFileFullName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'QAlstMain
        '
        Me.QAlstMain.Activation = System.Windows.Forms.ItemActivation.TwoClick
        Me.QAlstMain.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel1.SetColumnSpan(Me.QAlstMain, 2)
        Me.QAlstMain.HideSelection = False
        Me.QAlstMain.Location = New System.Drawing.Point(3, 3)
        Me.QAlstMain.Name = "lstMain"
        Me.QAlstMain.Size = New System.Drawing.Size(856, 141)
        Me.QAlstMain.TabIndex = 11
        Me.QAlstMain.UseCompatibleStateImageBehavior = False
        Me.QAlstMain.View = System.Windows.Forms.View.Details
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel1.Controls.Add(Me.TableLayoutPanel2, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.QAlstMain, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.lblFileFullName, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.lblStartTime, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.TableLayoutPanel3, 1, 2)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 3
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(862, 229)
        Me.TableLayoutPanel1.TabIndex = 12
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel2.AutoSize = True
        Me.TableLayoutPanel2.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel2.ColumnCount = 6
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel2.Controls.Add(Me.QAbtnSelectAll, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.QAbtnLoad, 1, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.QAbtnUpdate, 4, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.QAbtnUnlink, 5, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.QAbtnEdit, 2, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.QAbtnView, 3, 0)
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(3, 179)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 1
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(620, 43)
        Me.TableLayoutPanel2.TabIndex = 13
        '
        'TableLayoutPanel3
        '
        Me.TableLayoutPanel3.AutoSize = True
        Me.TableLayoutPanel3.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.TableLayoutPanel3.ColumnCount = 2
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel3.Controls.Add(Me.QAbtnHelp, 0, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.QAbtnClose, 1, 0)
        Me.TableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Right
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(734, 179)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 1
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(125, 47)
        Me.TableLayoutPanel3.TabIndex = 14
        '
        'fLinkedItems
        '
        Me.AcceptButton = Me.QAbtnClose
        Me.AutoScaleDimensions = New System.Drawing.SizeF(12.0!, 24.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.QAbtnClose
        Me.ClientSize = New System.Drawing.Size(862, 229)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Location = New System.Drawing.Point(-16, 3)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "QAwndLinkedItemsWizard"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Linked Items Wizard"
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel2.PerformLayout()
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.TableLayoutPanel3.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents QAlstMain As System.Windows.Forms.ListView
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents TableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents TableLayoutPanel3 As System.Windows.Forms.TableLayoutPanel
#End Region
End Class
End Namespace
