Namespace DMPresLinkPPT
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fInsertSlideSetup
#Region "Windows Form Designer generated code "
    <System.Diagnostics.DebuggerNonUserCode()> Public Sub New()
        MyBase.New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        AddHandler QAchkboxLinkByDefault.CheckStateChanged, AddressOf QAchkboxLinkByDefault_CheckStateChanged
        AddHandler QAbtnOpenFile.Click, AddressOf QAbtnOpenFile_Click
        AddHandler QAbtnDeleteFile.Click, AddressOf QAbtnDeleteFile_Click
        AddHandler QAbtnClose.Click, AddressOf QAbtnClose_Click
        AddHandler QAbtnAddFolder.Click, AddressOf QAbtnAddFolder_Click
        AddHandler QAbtnDeleteFolder.Click, AddressOf QAbtnDeleteFolder_Click
        AddHandler QAbtnEditFolder.Click, AddressOf QAbtnEditFolder_Click
        AddHandler QAtreeControl.AfterSelect, AddressOf QAtreeControl_Click
        AddHandler QAtreeControl.AfterExpand, AddressOf QAtreeControl_Expand
        AddHandler QAtreeControl.KeyPress, AddressOf QAtreeControl_KeyPress
        AddHandler QAtreeControl.KeyUp, AddressOf QAtreeControl_KeyUp
    End Sub
    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If (Not components Is Nothing) Then
                components.Dispose()
            End If
            QAelementHostSplitButtonWrapper?.Dispose()
            _viewModel?.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Public QAtoolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents QAchkboxLinkByDefault As System.Windows.Forms.CheckBox
    Public WithEvents QAbtnOpenFile As System.Windows.Forms.Button
    Public WithEvents QAbtnDeleteFile As System.Windows.Forms.Button
    Public WithEvents QAbtnClose As System.Windows.Forms.Button
    Public WithEvents QAbtnAddFolder As System.Windows.Forms.Button
    Public WithEvents QAbtnDeleteFolder As System.Windows.Forms.Button
    Public WithEvents QAbtnEditFolder As System.Windows.Forms.Button
    Public WithEvents QAlabelVirtualFolders As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.QAtoolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.QAchkboxLinkByDefault = New System.Windows.Forms.CheckBox()
        Me.QAbtnOpenFile = New System.Windows.Forms.Button()
        Me.QAbtnDeleteFile = New System.Windows.Forms.Button()
        Me.QAbtnClose = New System.Windows.Forms.Button()
        Me.QAbtnAddFolder = New System.Windows.Forms.Button()
        Me.QAbtnDeleteFolder = New System.Windows.Forms.Button()
        Me.QAbtnEditFolder = New System.Windows.Forms.Button()
        Me.QAlabelVirtualFolders = New System.Windows.Forms.Label()
        Me.QAtreeControl = New System.Windows.Forms.TreeView()
        Me.QAformImageList = New System.Windows.Forms.ImageList(Me.components)
        Me.QAtableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.QAtableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.QAtableLayoutPanel4 = New System.Windows.Forms.TableLayoutPanel()
        Me.QAtableLayoutPanelSplitButton = New System.Windows.Forms.TableLayoutPanel()
        Me.QAtableLayoutPanel3 = New System.Windows.Forms.TableLayoutPanel()
        Me.QAtableLayoutPanel1.SuspendLayout()
        Me.QAtableLayoutPanel2.SuspendLayout()
        Me.QAtableLayoutPanel4.SuspendLayout()
        Me.QAtableLayoutPanel3.SuspendLayout()
        Me.SuspendLayout()
        '
        'QAchkboxLinkByDefault
        '
        Me.QAchkboxLinkByDefault.AutoSize = True
        Me.QAchkboxLinkByDefault.BackColor = System.Drawing.SystemColors.Control
        Me.QAchkboxLinkByDefault.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAchkboxLinkByDefault.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAchkboxLinkByDefault.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAchkboxLinkByDefault.Location = New System.Drawing.Point(3, 223)
        Me.QAchkboxLinkByDefault.Name = "QAchkboxLinkByDefault"
        Me.QAchkboxLinkByDefault.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAchkboxLinkByDefault.Size = New System.Drawing.Size(127, 18)
        Me.QAchkboxLinkByDefault.TabIndex = 9
        Me.QAchkboxLinkByDefault.Text = "&Link slides by default"
        Me.QAchkboxLinkByDefault.UseVisualStyleBackColor = False
        '
        'QAbtnOpenFile
        '
        Me.QAbtnOpenFile.AutoSize = True
        Me.QAbtnOpenFile.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnOpenFile.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnOpenFile.Dock = System.Windows.Forms.DockStyle.Fill
        Me.QAbtnOpenFile.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnOpenFile.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnOpenFile.Location = New System.Drawing.Point(3, 63)
        Me.QAbtnOpenFile.Name = "QAbtnOpenFile"
        Me.QAbtnOpenFile.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnOpenFile.Size = New System.Drawing.Size(80, 24)
        Me.QAbtnOpenFile.TabIndex = 7
        Me.QAbtnOpenFile.Text = "&Open File"
        Me.QAbtnOpenFile.UseVisualStyleBackColor = False
        '
        'QAbtnDeleteFile
        '
        Me.QAbtnDeleteFile.AutoSize = True
        Me.QAbtnDeleteFile.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnDeleteFile.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnDeleteFile.Dock = System.Windows.Forms.DockStyle.Fill
        Me.QAbtnDeleteFile.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnDeleteFile.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnDeleteFile.Location = New System.Drawing.Point(3, 33)
        Me.QAbtnDeleteFile.Name = "QAbtnDeleteFile"
        Me.QAbtnDeleteFile.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnDeleteFile.Size = New System.Drawing.Size(80, 24)
        Me.QAbtnDeleteFile.TabIndex = 6
        Me.QAbtnDeleteFile.Text = "Dele&te File"
        Me.QAbtnDeleteFile.UseVisualStyleBackColor = False
        '
        'QAbtnClose
        '
        Me.QAbtnClose.AutoSize = True
        Me.QAbtnClose.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnClose.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.QAbtnClose.Dock = System.Windows.Forms.DockStyle.Fill
        Me.QAbtnClose.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnClose.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnClose.Location = New System.Drawing.Point(237, 223)
        Me.QAbtnClose.Margin = New System.Windows.Forms.Padding(9, 0, 9, 3)
        Me.QAbtnClose.Name = "QAbtnClose"
        Me.QAbtnClose.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnClose.Size = New System.Drawing.Size(92, 24)
        Me.QAbtnClose.TabIndex = 4
        Me.QAbtnClose.Text = "&Close"
        Me.QAbtnClose.UseVisualStyleBackColor = False
        '
        'QAbtnAddFolder
        '
        Me.QAbtnAddFolder.AutoSize = True
        Me.QAbtnAddFolder.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnAddFolder.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnAddFolder.Dock = System.Windows.Forms.DockStyle.Fill
        Me.QAbtnAddFolder.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnAddFolder.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnAddFolder.Location = New System.Drawing.Point(3, 3)
        Me.QAbtnAddFolder.Name = "QAbtnAddFolder"
        Me.QAbtnAddFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnAddFolder.Size = New System.Drawing.Size(80, 24)
        Me.QAbtnAddFolder.TabIndex = 3
        Me.QAbtnAddFolder.Text = "&Add Folder"
        Me.QAbtnAddFolder.UseVisualStyleBackColor = False
        '
        'QAbtnDeleteFolder
        '
        Me.QAbtnDeleteFolder.AutoSize = True
        Me.QAbtnDeleteFolder.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnDeleteFolder.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnDeleteFolder.Dock = System.Windows.Forms.DockStyle.Fill
        Me.QAbtnDeleteFolder.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnDeleteFolder.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnDeleteFolder.Location = New System.Drawing.Point(3, 33)
        Me.QAbtnDeleteFolder.Name = "QAbtnDeleteFolder"
        Me.QAbtnDeleteFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnDeleteFolder.Size = New System.Drawing.Size(80, 24)
        Me.QAbtnDeleteFolder.TabIndex = 2
        Me.QAbtnDeleteFolder.Text = "&Delete Folder"
        Me.QAbtnDeleteFolder.UseVisualStyleBackColor = False
        '
        'QAbtnEditFolder
        '
        Me.QAbtnEditFolder.AutoSize = True
        Me.QAbtnEditFolder.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnEditFolder.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnEditFolder.Dock = System.Windows.Forms.DockStyle.Fill
        Me.QAbtnEditFolder.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnEditFolder.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnEditFolder.Location = New System.Drawing.Point(3, 63)
        Me.QAbtnEditFolder.Name = "QAbtnEditFolder"
        Me.QAbtnEditFolder.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnEditFolder.Size = New System.Drawing.Size(80, 24)
        Me.QAbtnEditFolder.TabIndex = 1
        Me.QAbtnEditFolder.Text = "&Edit Folder"
        Me.QAbtnEditFolder.UseVisualStyleBackColor = False
        '
        'QAlabelVirtualFolders
        '
        Me.QAlabelVirtualFolders.AutoSize = True
        Me.QAlabelVirtualFolders.BackColor = System.Drawing.SystemColors.Control
        Me.QAtableLayoutPanel1.SetColumnSpan(Me.QAlabelVirtualFolders, 2)
        Me.QAlabelVirtualFolders.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAlabelVirtualFolders.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAlabelVirtualFolders.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAlabelVirtualFolders.Location = New System.Drawing.Point(3, 0)
        Me.QAlabelVirtualFolders.Name = "QAlabelVirtualFolders"
        Me.QAlabelVirtualFolders.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAlabelVirtualFolders.Size = New System.Drawing.Size(77, 14)
        Me.QAlabelVirtualFolders.TabIndex = 0
        Me.QAlabelVirtualFolders.Text = "Virtual Folders"
        '
        'QAtreeControl
        '
        Me.QAtreeControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.QAtreeControl.Location = New System.Drawing.Point(3, 17)
        Me.QAtreeControl.Name = "QAtreeControl"
        Me.QAtreeControl.Size = New System.Drawing.Size(228, 200)
        Me.QAtreeControl.TabIndex = 10
        '
        'QAformImageList
        '
        Me.QAformImageList.ColorDepth = System.Windows.Forms.ColorDepth.Depth8Bit
        Me.QAformImageList.ImageSize = New System.Drawing.Size(16, 16)
        Me.QAformImageList.TransparentColor = System.Drawing.Color.Transparent
        '
        'QAtableLayoutPanel1
        '
        Me.QAtableLayoutPanel1.AutoSize = True
        Me.QAtableLayoutPanel1.ColumnCount = 2
        Me.QAtableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.QAtableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.QAtableLayoutPanel1.Controls.Add(Me.QAbtnClose, 1, 2)
        Me.QAtableLayoutPanel1.Controls.Add(Me.QAtableLayoutPanel2, 1, 1)
        Me.QAtableLayoutPanel1.Controls.Add(Me.QAchkboxLinkByDefault, 0, 2)
        Me.QAtableLayoutPanel1.Controls.Add(Me.QAlabelVirtualFolders, 0, 0)
        Me.QAtableLayoutPanel1.Controls.Add(Me.QAtreeControl, 0, 1)
        Me.QAtableLayoutPanel1.Location = New System.Drawing.Point(12, 12)
        Me.QAtableLayoutPanel1.Name = "QAtableLayoutPanel1"
        Me.QAtableLayoutPanel1.RowCount = 2
        Me.QAtableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.QAtableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.QAtableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.QAtableLayoutPanel1.Size = New System.Drawing.Size(332, 250)
        Me.QAtableLayoutPanel1.TabIndex = 11
        '
        'QAtableLayoutPanel2
        '
        Me.QAtableLayoutPanel2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.QAtableLayoutPanel2.AutoSize = True
        Me.QAtableLayoutPanel2.ColumnCount = 1
        Me.QAtableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.QAtableLayoutPanel2.Controls.Add(Me.QAtableLayoutPanel4, 0, 1)
        Me.QAtableLayoutPanel2.Controls.Add(Me.QAtableLayoutPanel3, 0, 0)
        Me.QAtableLayoutPanel2.Location = New System.Drawing.Point(237, 17)
        Me.QAtableLayoutPanel2.Name = "QAtableLayoutPanel2"
        Me.QAtableLayoutPanel2.RowCount = 2
        Me.QAtableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.QAtableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.QAtableLayoutPanel2.Size = New System.Drawing.Size(92, 192)
        Me.QAtableLayoutPanel2.TabIndex = 11
        '
        'QAtableLayoutPanel4
        '
        Me.QAtableLayoutPanel4.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.QAtableLayoutPanel4.AutoSize = True
        Me.QAtableLayoutPanel4.ColumnCount = 1
        Me.QAtableLayoutPanel4.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.QAtableLayoutPanel4.Controls.Add(Me.QAtableLayoutPanelSplitButton, 0, 0)
        Me.QAtableLayoutPanel4.Controls.Add(Me.QAbtnDeleteFile, 0, 1)
        Me.QAtableLayoutPanel4.Controls.Add(Me.QAbtnOpenFile, 0, 2)
        Me.QAtableLayoutPanel4.Location = New System.Drawing.Point(3, 99)
        Me.QAtableLayoutPanel4.Name = "QAtableLayoutPanel4"
        Me.QAtableLayoutPanel4.RowCount = 3
        Me.QAtableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.QAtableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.QAtableLayoutPanel4.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.QAtableLayoutPanel4.Size = New System.Drawing.Size(92, 90)
        Me.QAtableLayoutPanel4.TabIndex = 13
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
        'QAtableLayoutPanel3
        '
        Me.QAtableLayoutPanel3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.QAtableLayoutPanel3.AutoSize = True
        Me.QAtableLayoutPanel3.ColumnCount = 1
        Me.QAtableLayoutPanel3.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.QAtableLayoutPanel3.Controls.Add(Me.QAbtnAddFolder, 0, 0)
        Me.QAtableLayoutPanel3.Controls.Add(Me.QAbtnDeleteFolder, 0, 1)
        Me.QAtableLayoutPanel3.Controls.Add(Me.QAbtnEditFolder, 0, 2)
        Me.QAtableLayoutPanel3.Location = New System.Drawing.Point(3, 3)
        Me.QAtableLayoutPanel3.Name = "QAtableLayoutPanel3"
        Me.QAtableLayoutPanel3.RowCount = 3
        Me.QAtableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.QAtableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.QAtableLayoutPanel3.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.QAtableLayoutPanel3.Size = New System.Drawing.Size(92, 90)
        Me.QAtableLayoutPanel3.TabIndex = 12
        '
        'fInsertSlideSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.QAbtnClose
        Me.ClientSize = New System.Drawing.Size(344, 268)
        Me.Controls.Add(Me.QAtableLayoutPanel1)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Location = New System.Drawing.Point(3, 22)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "fInsertSlideSetup"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Standard Slides -- Virtual Folders"
        Me.QAtableLayoutPanel1.ResumeLayout(False)
        Me.QAtableLayoutPanel1.PerformLayout()
        Me.QAtableLayoutPanel2.ResumeLayout(False)
        Me.QAtableLayoutPanel2.PerformLayout()
        Me.QAtableLayoutPanel4.ResumeLayout(False)
        Me.QAtableLayoutPanel4.PerformLayout()
        Me.QAtableLayoutPanel3.ResumeLayout(False)
        Me.QAtableLayoutPanel3.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents QAtreeControl As System.Windows.Forms.TreeView
    Friend WithEvents QAformImageList As System.Windows.Forms.ImageList
    Friend WithEvents QAtableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents QAtableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents QAtableLayoutPanel4 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents QAtableLayoutPanel3 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents QAtableLayoutPanelSplitButton As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents QAsplitButton As BrataRex.SplitButton.SplitButtonControl
    Friend WithEvents QAelementHostSplitButtonWrapper As System.Windows.Forms.Integration.ElementHost

#End Region
End Class
End Namespace
