Namespace DMPresLinkPPT
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fManageNames
    Inherits EvtaTra.UIControls.VBCompatibleControls.CompatibleForm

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
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.QAcmbDetails = New System.Windows.Forms.ComboBox()
        Me.lblPrimary = New System.Windows.Forms.Label()
        Me.QAcmbPrimary = New System.Windows.Forms.ComboBox()
        Me.lblDetails = New System.Windows.Forms.Label()
        Me.QAlstMain = New System.Windows.Forms.ListView()
        Me.ColumnHeaderID = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.ColumnHeader2 = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.QAbtnEdit = New System.Windows.Forms.Button()
        Me.QAbtnOK = New System.Windows.Forms.Button()
        Me.QAbtnCancel = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.GroupBox1.SuspendLayout()
        Me.TableLayoutPanel3.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.AutoSize = True
        Me.GroupBox1.Controls.Add(Me.TableLayoutPanel3)
        Me.GroupBox1.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GroupBox1.Location = New System.Drawing.Point(3, 3)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(304, 80)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Filters"
        '
        'TableLayoutPanel3
        '
        Me.TableLayoutPanel3.AutoSize = True
        Me.TableLayoutPanel3.ColumnCount = 2
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayoutPanel3.Controls.Add(Me.QAcmbDetails, 1, 1)
        Me.TableLayoutPanel3.Controls.Add(Me.lblPrimary, 0, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.QAcmbPrimary, 1, 0)
        Me.TableLayoutPanel3.Controls.Add(Me.lblDetails, 0, 1)
        Me.TableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Top
        Me.TableLayoutPanel3.Location = New System.Drawing.Point(3, 19)
        Me.TableLayoutPanel3.Name = "TableLayoutPanel3"
        Me.TableLayoutPanel3.RowCount = 2
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel3.Size = New System.Drawing.Size(298, 58)
        Me.TableLayoutPanel3.TabIndex = 0
        '
        'QAcmbDetails
        '
        Me.QAcmbDetails.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.QAcmbDetails.FormattingEnabled = True
        Me.QAcmbDetails.Location = New System.Drawing.Point(74, 32)
        Me.QAcmbDetails.Name = "QAcmbDetails"
        Me.QAcmbDetails.Size = New System.Drawing.Size(221, 23)
        Me.QAcmbDetails.TabIndex = 3
        '
        'lblPrimary
        '
        Me.lblPrimary.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom), System.Windows.Forms.AnchorStyles)
        Me.lblPrimary.AutoSize = True
        Me.lblPrimary.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPrimary.Location = New System.Drawing.Point(3, 0)
        Me.lblPrimary.Name = "lblPrimary"
        Me.lblPrimary.Size = New System.Drawing.Size(65, 29)
        Me.lblPrimary.TabIndex = 0
        Me.lblPrimary.Text = "First name:"
        Me.lblPrimary.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'QAcmbPrimary
        '
        Me.QAcmbPrimary.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.QAcmbPrimary.FormattingEnabled = True
        Me.QAcmbPrimary.Location = New System.Drawing.Point(74, 3)
        Me.QAcmbPrimary.Name = "QAcmbPrimary"
        Me.QAcmbPrimary.Size = New System.Drawing.Size(221, 23)
        Me.QAcmbPrimary.TabIndex = 2
        '
        'lblDetails
        '
        Me.lblDetails.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom), System.Windows.Forms.AnchorStyles)
        Me.lblDetails.AutoSize = True
        Me.lblDetails.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDetails.Location = New System.Drawing.Point(3, 29)
        Me.lblDetails.Name = "lblDetails"
        Me.lblDetails.Size = New System.Drawing.Size(64, 29)
        Me.lblDetails.TabIndex = 1
        Me.lblDetails.Text = "Last name:"
        Me.lblDetails.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'QAlstMain
        '
        Me.QAlstMain.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.QAlstMain.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeaderID, Me.ColumnHeader2})
        Me.QAlstMain.FullRowSelect = True
        Me.QAlstMain.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.None
        Me.QAlstMain.Location = New System.Drawing.Point(3, 89)
        Me.QAlstMain.Name = "QAlstMain"
        Me.QAlstMain.Size = New System.Drawing.Size(304, 192)
        Me.QAlstMain.TabIndex = 0
        Me.QAlstMain.UseCompatibleStateImageBehavior = False
        Me.QAlstMain.View = System.Windows.Forms.View.Details
        '
        'ColumnHeaderID
        '
        Me.ColumnHeaderID.Text = "ID"
        '
        'ColumnHeader2
        '
        Me.ColumnHeader2.Text = "Shape Name"
        Me.ColumnHeader2.Width = 224
        '
        'QAbtnEdit
        '
        Me.QAbtnEdit.AutoSize = True
        Me.QAbtnEdit.Location = New System.Drawing.Point(3, 3)
        Me.QAbtnEdit.Name = "QAbtnEdit"
        Me.QAbtnEdit.Padding = New System.Windows.Forms.Padding(20, 0, 20, 0)
        Me.QAbtnEdit.Size = New System.Drawing.Size(100, 25)
        Me.QAbtnEdit.TabIndex = 2
        Me.QAbtnEdit.Text = "Rename"
        Me.QAbtnEdit.UseVisualStyleBackColor = True
        '
        'QAbtnOK
        '
        Me.QAbtnOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.QAbtnOK.AutoSize = True
        Me.QAbtnOK.Location = New System.Drawing.Point(149, 3)
        Me.QAbtnOK.Name = "QAbtnOK"
        Me.QAbtnOK.Padding = New System.Windows.Forms.Padding(17, 0, 17, 0)
        Me.QAbtnOK.Size = New System.Drawing.Size(67, 25)
        Me.QAbtnOK.TabIndex = 3
        Me.QAbtnOK.Text = "OK"
        Me.QAbtnOK.UseVisualStyleBackColor = True
        '
        'QAbtnCancel
        '
        Me.QAbtnCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.QAbtnCancel.AutoSize = True
        Me.QAbtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.QAbtnCancel.Location = New System.Drawing.Point(234, 3)
        Me.QAbtnCancel.Name = "QAbtnCancel"
        Me.QAbtnCancel.Padding = New System.Windows.Forms.Padding(7, 0, 7, 0)
        Me.QAbtnCancel.Size = New System.Drawing.Size(67, 25)
        Me.QAbtnCancel.TabIndex = 4
        Me.QAbtnCancel.Text = "Cancel"
        Me.QAbtnCancel.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.AutoSize = True
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.QAlstMain, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.GroupBox1, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.TableLayoutPanel2, 0, 2)
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(5, 4)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 3
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(310, 321)
        Me.TableLayoutPanel1.TabIndex = 5
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.TableLayoutPanel2.AutoSize = True
        Me.TableLayoutPanel2.ColumnCount = 3
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 45.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.5!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 27.5!))
        Me.TableLayoutPanel2.Controls.Add(Me.QAbtnCancel, 2, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.QAbtnOK, 1, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.QAbtnEdit, 0, 0)
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(3, 287)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 1
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(304, 31)
        Me.TableLayoutPanel2.TabIndex = 1
        '
        'fManageNames
        '
        Me.AcceptButton = Me.QAbtnOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.CancelButton = Me.QAbtnCancel
        Me.ClientSize = New System.Drawing.Size(318, 330)
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "QAwndManageNames"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "fManageNames"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.TableLayoutPanel3.ResumeLayout(False)
        Me.TableLayoutPanel3.PerformLayout()
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.TableLayoutPanel2.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents QAcmbDetails As ComboBox
    Friend WithEvents QAcmbPrimary As ComboBox
    Friend WithEvents lblDetails As Label
    Friend WithEvents lblPrimary As Label
    Friend WithEvents QAlstMain As ListView
    Friend WithEvents QAbtnEdit As Button
    Friend WithEvents QAbtnOK As Button
    Friend WithEvents QAbtnCancel As Button
    Friend WithEvents ColumnHeaderID As ColumnHeader
    Friend WithEvents ColumnHeader2 As ColumnHeader
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents TableLayoutPanel2 As TableLayoutPanel
    Friend WithEvents TableLayoutPanel3 As TableLayoutPanel
End Class
End Namespace
