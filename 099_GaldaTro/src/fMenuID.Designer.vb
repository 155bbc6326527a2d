Imports EvtaTra.UIControls.VBCompatibleControls

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fMenuID
    Inherits CompatibleForm

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()
        InitializeComponent()
        AddHandler Load, AddressOf fMenuID_Load
        AddHandler btnCancel.Click, AddressOf btnCancel_Click
        AddHandler btnOK.Click, AddressOf btnOK_Click
        AddHandler btnLoadOtherToolbars.Click, AddressOf btnLoadOtherToolbars_Click
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents btnCancel As System.Windows.Forms.Button
    Public WithEvents btnOK As System.Windows.Forms.Button
    Public WithEvents btnLoadOtherToolbars As System.Windows.Forms.Button
    Public WithEvents lblNote As System.Windows.Forms.Label
    Public WithEvents lblButtonID As System.Windows.Forms.Label
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(fMenuID))
        Me.components = New System.ComponentModel.Container
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnLoadOtherToolbars = New System.Windows.Forms.Button
        Me.lblNote = New System.Windows.Forms.Label
        Me.lblButtonID = New System.Windows.Forms.Label
        Me.SuspendLayout()
        '
        'ToolTip1
        '
        Me.ToolTip1.Active = True
        '
        'fMenuID
        '
        Me.Text = "Select Menu/Toolbar Command"
        Me.ClientSize = New System.Drawing.Size(440, 440)
        Me.Location = New System.Drawing.Point(4, 23)
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Font = New System.Drawing.Font("Arial", 8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
        Me.ControlBox = True
        Me.Enabled = True
        Me.KeyPreview = False
        Me.MaximizeBox = True
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = True
        Me.HelpButton = False
        Me.WindowState = System.Windows.Forms.FormWindowState.Normal
        Me.Name = "fMenuID"
        '
        'btnCancel
        '
        Me.btnCancel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.CancelButton = Me.btnCancel
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnCancel.Size = New System.Drawing.Size(89, 25)
        Me.btnCancel.Location = New System.Drawing.Point(344, 408)
        Me.btnCancel.TabIndex = 4
        Me.btnCancel.BackColor = System.Drawing.SystemColors.Control
        Me.btnCancel.CausesValidation = True
        Me.btnCancel.Enabled = True
        Me.btnCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnCancel.TabStop = True
        Me.btnCancel.Name = "btnCancel"
        '
        'btnOK
        '
        Me.btnOK.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnOK.Text = "OK"
        Me.AcceptButton = Me.btnOK
        Me.btnOK.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnOK.Size = New System.Drawing.Size(89, 25)
        Me.btnOK.Location = New System.Drawing.Point(248, 408)
        Me.btnOK.TabIndex = 3
        Me.btnOK.BackColor = System.Drawing.SystemColors.Control
        Me.btnOK.CausesValidation = True
        Me.btnOK.Enabled = True
        Me.btnOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnOK.TabStop = True
        Me.btnOK.Name = "btnOK"
        '
        'btnLoadOtherToolbars
        '
        Me.btnLoadOtherToolbars.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.btnLoadOtherToolbars.Text = "&Load Other Toolbars"
        Me.btnLoadOtherToolbars.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnLoadOtherToolbars.Size = New System.Drawing.Size(153, 25)
        Me.btnLoadOtherToolbars.Location = New System.Drawing.Point(8, 408)
        Me.btnLoadOtherToolbars.TabIndex = 2
        Me.btnLoadOtherToolbars.Visible = False
        Me.btnLoadOtherToolbars.BackColor = System.Drawing.SystemColors.Control
        Me.btnLoadOtherToolbars.CausesValidation = True
        Me.btnLoadOtherToolbars.Enabled = True
        Me.btnLoadOtherToolbars.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btnLoadOtherToolbars.Cursor = System.Windows.Forms.Cursors.Default
        Me.btnLoadOtherToolbars.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.btnLoadOtherToolbars.TabStop = True
        Me.btnLoadOtherToolbars.Name = "btnLoadOtherToolbars"
        '
        'lblNote
        '
        Me.lblNote.Text = "Note: Since menu/toolbar commands are run using a menu ID number, only those men" & _
            "u buttons with an ID property appear in the tree above"
        Me.lblNote.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNote.Size = New System.Drawing.Size(425, 25)
        Me.lblNote.Location = New System.Drawing.Point(8, 360)
        Me.lblNote.TabIndex = 1
        Me.lblNote.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.lblNote.BackColor = System.Drawing.SystemColors.Control
        Me.lblNote.Enabled = True
        Me.lblNote.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblNote.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblNote.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblNote.UseMnemonic = True
        Me.lblNote.Visible = True
        Me.lblNote.AutoSize = False
        Me.lblNote.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lblNote.Name = "lblNote"
        '
        'lblButtonID
        '
        Me.lblButtonID.Text = "Browse the tree below to locate the menu or toolbar command of your choosing:"
        Me.lblButtonID.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblButtonID.Size = New System.Drawing.Size(425, 17)
        Me.lblButtonID.Location = New System.Drawing.Point(8, 8)
        Me.lblButtonID.TabIndex = 0
        Me.lblButtonID.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.lblButtonID.BackColor = System.Drawing.SystemColors.Control
        Me.lblButtonID.Enabled = True
        Me.lblButtonID.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblButtonID.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblButtonID.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblButtonID.UseMnemonic = True
        Me.lblButtonID.Visible = True
        Me.lblButtonID.AutoSize = False
        Me.lblButtonID.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lblButtonID.Name = "lblButtonID"
        '
        'fMenuID
        '
        Me.Controls.Add(btnCancel)
        Me.Controls.Add(btnOK)
        Me.Controls.Add(btnLoadOtherToolbars)
        Me.Controls.Add(lblNote)
        Me.Controls.Add(lblButtonID)
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub
    Public WithEvents gTreeview As System.Windows.Forms.TreeView
End Class
