Namespace DMPresLinkPPT
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Friend Class fInsertShapeSetup
    Inherits EvtaTra.UIControls.VBCompatibleControls.CompatibleForm

    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
            QAelementHostSplitButtonSelectLocationWrapper?.Dispose()
            QAelementHostSplitButtonAddFilesWrapper?.Dispose()

            ' Dispose of our model (cascading dispose) and children objects
            If _viewModel IsNot Nothing Then
                _viewModel.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    Private components As System.ComponentModel.IContainer
    Public QAToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents QAbtnOpenFile As System.Windows.Forms.Button
    Public WithEvents QAbtnDeleteFile As System.Windows.Forms.Button
    Public WithEvents QAbtnClose As System.Windows.Forms.Button
    Public WithEvents QAbtnAdd As System.Windows.Forms.Button
    Public WithEvents QAbtnDelete As System.Windows.Forms.Button
    Public WithEvents QAbtnEdit As System.Windows.Forms.Button
    Public WithEvents QAlabelVirtualFolders As System.Windows.Forms.Label

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.QAToolTip1 = New System.Windows.Forms.ToolTip(components)
        Me.QAbtnOpenFile = New System.Windows.Forms.Button()
        Me.QAbtnDeleteFile = New System.Windows.Forms.Button()
        Me.QAbtnClose = New System.Windows.Forms.Button()
        Me.QAbtnAdd = New System.Windows.Forms.Button()
        Me.QAbtnDelete = New System.Windows.Forms.Button()
        Me.QAbtnEdit = New System.Windows.Forms.Button()
        Me.QAlabelVirtualFolders = New System.Windows.Forms.Label()
        Me.QAformImageList = New System.Windows.Forms.ImageList(components)
        Me.QAtreeControl = New System.Windows.Forms.TreeView()
        Me.QAcheckBoxImageFolder = New System.Windows.Forms.CheckBox()
        Me.QATableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.QATableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.QATableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.QATableLayoutPanel4 = New System.Windows.Forms.TableLayoutPanel()
        Me.QAtableLayoutPanelSplitButton = New System.Windows.Forms.TableLayoutPanel()
        Me.QATableLayoutPanel1.SuspendLayout()
        Me.QATableLayoutPanel3.SuspendLayout()
        Me.QATableLayoutPanel2.SuspendLayout()
        Me.QATableLayoutPanel4.SuspendLayout()
        Me.SuspendLayout()
        '
        'QAbtnOpenFile
        '
        Me.QAbtnOpenFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.QAbtnOpenFile.AutoSize = True
        Me.QAbtnOpenFile.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnOpenFile.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnOpenFile.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnOpenFile.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnOpenFile.Location = New System.Drawing.Point(0, 63)
        Me.QAbtnOpenFile.Margin = New System.Windows.Forms.Padding(0, 3, 0, 3)
        Me.QAbtnOpenFile.Name = "QAbtnOpenFile"
        Me.QAbtnOpenFile.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnOpenFile.Size = New System.Drawing.Size(109, 24)
        Me.QAbtnOpenFile.TabIndex = 7
        Me.QAbtnOpenFile.Text = "&Open File"
        Me.QAbtnOpenFile.UseVisualStyleBackColor = False
        '
        'QAbtnDeleteFile
        '
        Me.QAbtnDeleteFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.QAbtnDeleteFile.AutoSize = True
        Me.QAbtnDeleteFile.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnDeleteFile.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnDeleteFile.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnDeleteFile.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnDeleteFile.Location = New System.Drawing.Point(0, 33)
        Me.QAbtnDeleteFile.Margin = New System.Windows.Forms.Padding(0, 3, 0, 3)
        Me.QAbtnDeleteFile.Name = "QAbtnDeleteFile"
        Me.QAbtnDeleteFile.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnDeleteFile.Size = New System.Drawing.Size(109, 24)
        Me.QAbtnDeleteFile.TabIndex = 6
        Me.QAbtnDeleteFile.Text = "Dele&te File"
        Me.QAbtnDeleteFile.UseVisualStyleBackColor = False
        '
        'QAbtnClose
        '
        Me.QAbtnClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.QAbtnClose.AutoSize = True
        Me.QAbtnClose.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnClose.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.QAbtnClose.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnClose.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnClose.Location = New System.Drawing.Point(227, 258)
        Me.QAbtnClose.Margin = New System.Windows.Forms.Padding(6, 3, 6, 3)
        Me.QAbtnClose.Name = "QAbtnClose"
        Me.QAbtnClose.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnClose.Size = New System.Drawing.Size(109, 24)
        Me.QAbtnClose.TabIndex = 4
        Me.QAbtnClose.Text = "&Close"
        Me.QAbtnClose.UseVisualStyleBackColor = False
        '
        'QAbtnAdd
        '
        Me.QAbtnAdd.AutoSize = True
        Me.QAbtnAdd.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnAdd.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnAdd.Dock = System.Windows.Forms.DockStyle.Fill
        Me.QAbtnAdd.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnAdd.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnAdd.Location = New System.Drawing.Point(0, 0)
        Me.QAbtnAdd.Margin = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.QAbtnAdd.Name = "QAbtnAdd"
        Me.QAbtnAdd.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnAdd.Size = New System.Drawing.Size(109, 24)
        Me.QAbtnAdd.TabIndex = 3
        Me.QAbtnAdd.Text = "&Add Folder"
        Me.QAbtnAdd.UseVisualStyleBackColor = False
        '
        'QAbtnDelete
        '
        Me.QAbtnDelete.AutoSize = True
        Me.QAbtnDelete.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnDelete.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnDelete.Dock = System.Windows.Forms.DockStyle.Fill
        Me.QAbtnDelete.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnDelete.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnDelete.Location = New System.Drawing.Point(0, 30)
        Me.QAbtnDelete.Margin = New System.Windows.Forms.Padding(0, 3, 0, 3)
        Me.QAbtnDelete.Name = "QAbtnDelete"
        Me.QAbtnDelete.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnDelete.Size = New System.Drawing.Size(109, 24)
        Me.QAbtnDelete.TabIndex = 2
        Me.QAbtnDelete.Text = "&Delete Folder"
        Me.QAbtnDelete.UseVisualStyleBackColor = False
        '
        'QAbtnEdit
        '
        Me.QAbtnEdit.Anchor = CType((System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.QAbtnEdit.AutoSize = True
        Me.QAbtnEdit.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnEdit.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnEdit.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnEdit.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnEdit.Location = New System.Drawing.Point(0, 60)
        Me.QAbtnEdit.Margin = New System.Windows.Forms.Padding(0, 3, 0, 3)
        Me.QAbtnEdit.Name = "QAbtnEdit"
        Me.QAbtnEdit.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnEdit.Size = New System.Drawing.Size(109, 24)
        Me.QAbtnEdit.TabIndex = 1
        Me.QAbtnEdit.Text = "&Edit Folder"
        Me.QAbtnEdit.UseVisualStyleBackColor = False
        '
        'QAlabelVirtualFolders
        '
        Me.QAlabelVirtualFolders.AutoSize = True
        Me.QAlabelVirtualFolders.BackColor = System.Drawing.SystemColors.Control
        Me.QATableLayoutPanel1.SetColumnSpan(Me.QAlabelVirtualFolders, 2)
        Me.QAlabelVirtualFolders.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAlabelVirtualFolders.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAlabelVirtualFolders.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAlabelVirtualFolders.Location = New System.Drawing.Point(3, 0)
        Me.QAlabelVirtualFolders.Name = "QAlabelVirtualFolders"
        Me.QAlabelVirtualFolders.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAlabelVirtualFolders.Size = New System.Drawing.Size(118, 14)
        Me.QAlabelVirtualFolders.TabIndex = 0
        Me.QAlabelVirtualFolders.Text = "Virtual Folder/Category"
        '
        'QAformImageList
        '
        Me.QAformImageList.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.QAformImageList.ImageSize = New System.Drawing.Size(16, 16)
        Me.QAformImageList.TransparentColor = System.Drawing.Color.Transparent
        '
        'QAtreeControl
        '
        Me.QAtreeControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.QAtreeControl.Location = New System.Drawing.Point(3, 17)
        Me.QAtreeControl.Name = "QAtreeControl"
        Me.QAtreeControl.Size = New System.Drawing.Size(215, 235)
        Me.QAtreeControl.TabIndex = 8
        '
        'QAcheckBoxImageFolder
        '
        Me.QAcheckBoxImageFolder.AutoSize = True
        Me.QAcheckBoxImageFolder.Dock = System.Windows.Forms.DockStyle.Fill
        Me.QAcheckBoxImageFolder.Location = New System.Drawing.Point(3, 258)
        Me.QAcheckBoxImageFolder.Name = "QAcheckBoxImageFolder"
        Me.QAcheckBoxImageFolder.Size = New System.Drawing.Size(215, 24)
        Me.QAcheckBoxImageFolder.TabIndex = 11
        Me.QAcheckBoxImageFolder.Text = "Use images stored in specified file path"
        Me.QAcheckBoxImageFolder.UseVisualStyleBackColor = True
        '
        'QATableLayoutPanel1
        '
        Me.QATableLayoutPanel1.AutoSize = True
        Me.QATableLayoutPanel1.ColumnCount = 2
        Me.QATableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.QATableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.QATableLayoutPanel1.Controls.Add(Me.QATableLayoutPanel3, 1, 1)
        Me.QATableLayoutPanel1.Controls.Add(Me.QAcheckBoxImageFolder, 0, 2)
        Me.QATableLayoutPanel1.Controls.Add(Me.QAlabelVirtualFolders, 0, 0)
        Me.QATableLayoutPanel1.Controls.Add(Me.QAbtnClose, 1, 2)
        Me.QATableLayoutPanel1.Controls.Add(Me.QAtreeControl, 0, 1)
        Me.QATableLayoutPanel1.Location = New System.Drawing.Point(12, 12)
        Me.QATableLayoutPanel1.Name = "QATableLayoutPanel1"
        Me.QATableLayoutPanel1.RowCount = 3
        Me.QATableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.QATableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.QATableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.QATableLayoutPanel1.Size = New System.Drawing.Size(342, 285)
        Me.QATableLayoutPanel1.TabIndex = 12
        '
        'QATableLayoutPanel3
        '
        Me.QATableLayoutPanel3.AutoSize = True
        Me.QATableLayoutPanel3.ColumnCount = 1
        Me.QATableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.QATableLayoutPanel3.Controls.Add(Me.QATableLayoutPanel2, 0, 1)
        Me.QATableLayoutPanel3.Controls.Add(Me.QATableLayoutPanel4, 0, 0)
        Me.QATableLayoutPanel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.QATableLayoutPanel3.Location = New System.Drawing.Point(224, 17)
        Me.QATableLayoutPanel3.Name = "QATableLayoutPanel3"
        Me.QATableLayoutPanel3.RowCount = 2
        Me.QATableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.QATableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.QATableLayoutPanel3.Size = New System.Drawing.Size(115, 235)
        Me.QATableLayoutPanel3.TabIndex = 12
        '
        'QATableLayoutPanel2
        '
        Me.QATableLayoutPanel2.AutoSize = True
        Me.QATableLayoutPanel2.ColumnCount = 1
        Me.QATableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.QATableLayoutPanel2.Controls.Add(Me.QAtableLayoutPanelSplitButton, 0, 3)
        Me.QATableLayoutPanel2.Controls.Add(Me.QAbtnOpenFile, 0, 2)
        Me.QATableLayoutPanel2.Controls.Add(Me.QAbtnDeleteFile, 0, 1)
        Me.QATableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.QATableLayoutPanel2.Location = New System.Drawing.Point(3, 115)
        Me.QATableLayoutPanel2.Name = "QATableLayoutPanel2"
        Me.QATableLayoutPanel2.RowCount = 4
        Me.QATableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.QATableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.QATableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.QATableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.QATableLayoutPanel2.Size = New System.Drawing.Size(109, 117)
        Me.QATableLayoutPanel2.TabIndex = 1
        '
        'QATableLayoutPanel4
        '
        Me.QATableLayoutPanel4.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.QATableLayoutPanel4.AutoSize = True
        Me.QATableLayoutPanel4.ColumnCount = 1
        Me.QATableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.QATableLayoutPanel4.Controls.Add(Me.QAbtnDelete, 0, 1)
        Me.QATableLayoutPanel4.Controls.Add(Me.QAbtnEdit, 0, 2)
        Me.QATableLayoutPanel4.Controls.Add(Me.QAbtnAdd, 0, 0)
        Me.QATableLayoutPanel4.Location = New System.Drawing.Point(3, 3)
        Me.QATableLayoutPanel4.Name = "QATableLayoutPanel4"
        Me.QATableLayoutPanel4.RowCount = 3
        Me.QATableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.QATableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.QATableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.QATableLayoutPanel4.Size = New System.Drawing.Size(130, 95)
        Me.QATableLayoutPanel4.TabIndex = 0
        '
        'QAtableLayoutPanelSplitButton
        '
        Me.QAtableLayoutPanelSplitButton.AutoSize = True
        Me.QAtableLayoutPanelSplitButton.ColumnCount = 1
        Me.QAtableLayoutPanelSplitButton.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.QAtableLayoutPanelSplitButton.Dock = System.Windows.Forms.DockStyle.Fill
        Me.QAtableLayoutPanelSplitButton.Location = New System.Drawing.Point(0, 0)
        Me.QAtableLayoutPanelSplitButton.Margin = New System.Windows.Forms.Padding(0)
        Me.QAtableLayoutPanelSplitButton.Name = "QAtableLayoutPanelSplitButton"
        Me.QAtableLayoutPanelSplitButton.RowCount = 1
        Me.QAtableLayoutPanelSplitButton.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.QAtableLayoutPanelSplitButton.Size = New System.Drawing.Size(109, 1)
        Me.QAtableLayoutPanelSplitButton.TabIndex = 8
        '
        'fInsertShapeSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoScroll = True
        Me.AutoSize = True
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.QAbtnClose
        Me.ClientSize = New System.Drawing.Size(356, 302)
        Me.Controls.Add(Me.QATableLayoutPanel1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "fInsertShapeSetup"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Setup Shape Categories"
        Me.QATableLayoutPanel1.ResumeLayout(False)
        Me.QATableLayoutPanel1.PerformLayout()
        Me.QATableLayoutPanel3.ResumeLayout(False)
        Me.QATableLayoutPanel3.PerformLayout()
        Me.QATableLayoutPanel2.ResumeLayout(False)
        Me.QATableLayoutPanel2.PerformLayout()
        Me.QATableLayoutPanel4.ResumeLayout(False)
        Me.QATableLayoutPanel4.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents QAformImageList As System.Windows.Forms.ImageList
    Friend WithEvents QAtreeControl As System.Windows.Forms.TreeView
    Friend WithEvents QAcheckBoxImageFolder As System.Windows.Forms.CheckBox
    Friend WithEvents QATableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents QATableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents QATableLayoutPanel3 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents QATableLayoutPanel4 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents QAtableLayoutPanelSplitButton As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents QAsplitButtonSelectLocation As BrataRex.SplitButton.SplitButtonControl
    Friend WithEvents QAelementHostSplitButtonSelectLocationWrapper As System.Windows.Forms.Integration.ElementHost
    Friend WithEvents QAsplitButtonAddFiles As BrataRex.SplitButton.SplitButtonControl
    Friend WithEvents QAelementHostSplitButtonAddFilesWrapper As System.Windows.Forms.Integration.ElementHost

End Class
End Namespace
