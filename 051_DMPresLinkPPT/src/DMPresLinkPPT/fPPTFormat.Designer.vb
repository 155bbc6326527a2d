Namespace DMPresLinkPPT
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class fPPTFormat
    Inherits EvtaTra.UIControls.VBCompatibleControls.CompatibleForm

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.ctlPPTFormat = New System.Windows.Forms.Integration.ElementHost()
        Me.PptFormatControl1 = New DMPresLinkPPT.PPTFormatControl()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'ctlPPTFormat
        '
        Me.ctlPPTFormat.AutoSize = True
        Me.ctlPPTFormat.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ctlPPTFormat.Location = New System.Drawing.Point(0, 0)
        Me.ctlPPTFormat.Margin = New System.Windows.Forms.Padding(0)
        Me.ctlPPTFormat.Name = "ctlPPTFormat"
        Me.ctlPPTFormat.Size = New System.Drawing.Size(381, 344)
        Me.ctlPPTFormat.TabIndex = 0
        Me.ctlPPTFormat.Text = "ElementHost1"
        Me.ctlPPTFormat.Child = Me.PptFormatControl1
        '
        'btnClose
        '
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnClose.Location = New System.Drawing.Point(298, 313)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(75, 23)
        Me.btnClose.TabIndex = 1
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'fPPTFormat
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btnClose
        Me.ClientSize = New System.Drawing.Size(381, 344)
        Me.Controls.Add(Me.btnClose)
        Me.Controls.Add(Me.ctlPPTFormat)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "fPPTFormat"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Shape Properties"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents ctlPPTFormat As Windows.Forms.Integration.ElementHost
    Friend PptFormatControl1 As PPTFormatControl
    Friend WithEvents btnClose As Button
End Class
End Namespace
