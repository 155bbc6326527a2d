Namespace DMPresLinkPPT
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fApplyMaster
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
	Public WithEvents frmPlaceholder As System.Windows.Forms.GroupBox
	Public WithEvents optScaleBW As System.Windows.Forms.RadioButton
	Public WithEvents OptScaleGray As System.Windows.Forms.RadioButton
	Public WithEvents optScaleColor As System.Windows.Forms.RadioButton
	Public WithEvents Label1 As System.Windows.Forms.Label
	Public WithEvents _frmStep_3 As System.Windows.Forms.GroupBox
	Public WithEvents btnXLPicDark As System.Windows.Forms.Button
	Public WithEvents chkRememberFontColor As System.Windows.Forms.CheckBox
	Public WithEvents chkTableFill As System.Windows.Forms.CheckBox
	Public WithEvents chkChartFont As System.Windows.Forms.CheckBox
	Public WithEvents chkXLRangeFont As System.Windows.Forms.CheckBox
	Public WithEvents btnXLPicPrint As System.Windows.Forms.Button
	Public WithEvents chkUpdateXLPicsNow As System.Windows.Forms.CheckBox
	Public WithEvents lblTableFill As System.Windows.Forms.Label
	Public WithEvents lblChartFont As System.Windows.Forms.Label
	Public WithEvents lblXLRangeFont As System.Windows.Forms.Label
	Public WithEvents lblUpdatePicsNow As System.Windows.Forms.Label
	Public WithEvents _frmStep_4 As System.Windows.Forms.GroupBox
	Public WithEvents btnBack As System.Windows.Forms.Button
	Public WithEvents chkControlPLFontSizes As System.Windows.Forms.CheckBox
	Public WithEvents chkRemovePlaceholders As System.Windows.Forms.CheckBox
	Public WithEvents chkApplyMaster As System.Windows.Forms.CheckBox
	Public WithEvents _frmStep_1 As System.Windows.Forms.GroupBox
	Public WithEvents btnGo As System.Windows.Forms.Button
	Public WithEvents btnNext As System.Windows.Forms.Button
	Public WithEvents btnTransparentDark As System.Windows.Forms.Button
	Public WithEvents btnTransparentPrint As System.Windows.Forms.Button
	Public WithEvents chkAlterOtherPics As System.Windows.Forms.CheckBox
	Public WithEvents chkAlterLinkedPics As System.Windows.Forms.CheckBox
	Public WithEvents chkRememberTransparency As System.Windows.Forms.CheckBox
	Public WithEvents chkBackColor As System.Windows.Forms.CheckBox
	Public WithEvents chkBorderColor As System.Windows.Forms.CheckBox
	Public WithEvents chkAlterPics As System.Windows.Forms.CheckBox
	Public WithEvents lblBackColor As System.Windows.Forms.Label
	Public WithEvents lblBorderColor As System.Windows.Forms.Label
	Public WithEvents _frmTransparency_4 As System.Windows.Forms.GroupBox
	Public WithEvents chkPosition As System.Windows.Forms.CheckBox
	Public WithEvents chkSize As System.Windows.Forms.CheckBox
	Public WithEvents chkFormat As System.Windows.Forms.CheckBox
	Public WithEvents lblProps As System.Windows.Forms.Label
	Public WithEvents _frmStep_2 As System.Windows.Forms.GroupBox
	Public WithEvents chkRememberTemplate As System.Windows.Forms.CheckBox
	Public WithEvents cmbTemplate As System.Windows.Forms.ComboBox
	Public WithEvents _frmStep_0 As System.Windows.Forms.GroupBox
	Public WithEvents lblStep As System.Windows.Forms.Label
	Public WithEvents lblInstruct As System.Windows.Forms.Label
	Public WithEvents frmStep As BrataRex.ControlArrayBase(Of System.Windows.Forms.GroupBox)
	Public WithEvents frmTransparency As BrataRex.ControlArrayBase(Of System.Windows.Forms.GroupBox)
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
		Me.components = New System.ComponentModel.Container()
		Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
		Me.lblTableFill = New System.Windows.Forms.Label()
		Me.lblChartFont = New System.Windows.Forms.Label()
		Me.lblXLRangeFont = New System.Windows.Forms.Label()
		Me.chkAlterOtherPics = New System.Windows.Forms.CheckBox()
		Me.chkAlterLinkedPics = New System.Windows.Forms.CheckBox()
		Me.lblBackColor = New System.Windows.Forms.Label()
		Me.lblBorderColor = New System.Windows.Forms.Label()
		Me.btnCancel = New System.Windows.Forms.Button()
		Me.frmPlaceholder = New System.Windows.Forms.GroupBox()
		Me._frmStep_3 = New System.Windows.Forms.GroupBox()
		Me.optScaleBW = New System.Windows.Forms.RadioButton()
		Me.OptScaleGray = New System.Windows.Forms.RadioButton()
		Me.optScaleColor = New System.Windows.Forms.RadioButton()
		Me.Label1 = New System.Windows.Forms.Label()
		Me._frmStep_4 = New System.Windows.Forms.GroupBox()
		Me.btnXLPicDark = New System.Windows.Forms.Button()
		Me.chkRememberFontColor = New System.Windows.Forms.CheckBox()
		Me.chkTableFill = New System.Windows.Forms.CheckBox()
		Me.chkChartFont = New System.Windows.Forms.CheckBox()
		Me.chkXLRangeFont = New System.Windows.Forms.CheckBox()
		Me.btnXLPicPrint = New System.Windows.Forms.Button()
		Me.chkUpdateXLPicsNow = New System.Windows.Forms.CheckBox()
		Me.lblUpdatePicsNow = New System.Windows.Forms.Label()
		Me.btnBack = New System.Windows.Forms.Button()
		Me._frmStep_1 = New System.Windows.Forms.GroupBox()
		Me.chkControlPLFontSizes = New System.Windows.Forms.CheckBox()
		Me.chkRemovePlaceholders = New System.Windows.Forms.CheckBox()
		Me.chkApplyMaster = New System.Windows.Forms.CheckBox()
		Me.btnGo = New System.Windows.Forms.Button()
		Me.btnNext = New System.Windows.Forms.Button()
		Me._frmTransparency_4 = New System.Windows.Forms.GroupBox()
		Me.btnTransparentDark = New System.Windows.Forms.Button()
		Me.btnTransparentPrint = New System.Windows.Forms.Button()
		Me.chkRememberTransparency = New System.Windows.Forms.CheckBox()
		Me.chkBackColor = New System.Windows.Forms.CheckBox()
		Me.chkBorderColor = New System.Windows.Forms.CheckBox()
		Me.chkAlterPics = New System.Windows.Forms.CheckBox()
		Me._frmStep_2 = New System.Windows.Forms.GroupBox()
		Me.chkPosition = New System.Windows.Forms.CheckBox()
		Me.chkSize = New System.Windows.Forms.CheckBox()
		Me.chkFormat = New System.Windows.Forms.CheckBox()
		Me.lblProps = New System.Windows.Forms.Label()
		Me._frmStep_0 = New System.Windows.Forms.GroupBox()
		Me.chkRememberTemplate = New System.Windows.Forms.CheckBox()
		Me.cmbTemplate = New System.Windows.Forms.ComboBox()
		Me.lblStep = New System.Windows.Forms.Label()
		Me.lblInstruct = New System.Windows.Forms.Label()
		Me.frmStep = New BrataRex.ControlArrayBase(Of System.Windows.Forms.GroupBox)()
		Me.frmTransparency = New BrataRex.ControlArrayBase(Of System.Windows.Forms.GroupBox)()
		Me._frmStep_3.SuspendLayout()
		Me._frmStep_4.SuspendLayout()
		Me._frmStep_1.SuspendLayout()
		Me._frmTransparency_4.SuspendLayout()
		Me._frmStep_2.SuspendLayout()
		Me._frmStep_0.SuspendLayout()
		Me.SuspendLayout()
		'
		'lblTableFill
		'
		Me.lblTableFill.BackColor = System.Drawing.SystemColors.Control
		Me.lblTableFill.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.lblTableFill.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblTableFill.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblTableFill.ForeColor = System.Drawing.SystemColors.WindowText
		Me.lblTableFill.Location = New System.Drawing.Point(248, 68)
		Me.lblTableFill.Name = "lblTableFill"
		Me.lblTableFill.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblTableFill.Size = New System.Drawing.Size(33, 17)
		Me.lblTableFill.TabIndex = 40
		Me.ToolTip1.SetToolTip(Me.lblTableFill, "Double click to edit color")
		'
		'lblChartFont
		'
		Me.lblChartFont.BackColor = System.Drawing.SystemColors.Control
		Me.lblChartFont.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.lblChartFont.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblChartFont.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblChartFont.ForeColor = System.Drawing.SystemColors.WindowText
		Me.lblChartFont.Location = New System.Drawing.Point(248, 44)
		Me.lblChartFont.Name = "lblChartFont"
		Me.lblChartFont.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblChartFont.Size = New System.Drawing.Size(33, 17)
		Me.lblChartFont.TabIndex = 38
		Me.ToolTip1.SetToolTip(Me.lblChartFont, "Double click to edit color")
		'
		'lblXLRangeFont
		'
		Me.lblXLRangeFont.BackColor = System.Drawing.SystemColors.Control
		Me.lblXLRangeFont.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.lblXLRangeFont.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblXLRangeFont.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblXLRangeFont.ForeColor = System.Drawing.SystemColors.WindowText
		Me.lblXLRangeFont.Location = New System.Drawing.Point(248, 20)
		Me.lblXLRangeFont.Name = "lblXLRangeFont"
		Me.lblXLRangeFont.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblXLRangeFont.Size = New System.Drawing.Size(33, 17)
		Me.lblXLRangeFont.TabIndex = 36
		Me.ToolTip1.SetToolTip(Me.lblXLRangeFont, "Double click to edit color")
		'
		'chkAlterOtherPics
		'
		Me.chkAlterOtherPics.BackColor = System.Drawing.SystemColors.Control
		Me.chkAlterOtherPics.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkAlterOtherPics.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkAlterOtherPics.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkAlterOtherPics.Location = New System.Drawing.Point(175, 36)
		Me.chkAlterOtherPics.Name = "chkAlterOtherPics"
		Me.chkAlterOtherPics.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkAlterOtherPics.Size = New System.Drawing.Size(122, 21)
		Me.chkAlterOtherPics.TabIndex = 26
		Me.chkAlterOtherPics.Text = "Other pictures"
		Me.ToolTip1.SetToolTip(Me.chkAlterOtherPics, "In general, white works well against a dark slide background; transparent (unchecked) against a light background")
		Me.chkAlterOtherPics.UseVisualStyleBackColor = False
		'
		'chkAlterLinkedPics
		'
		Me.chkAlterLinkedPics.BackColor = System.Drawing.SystemColors.Control
		Me.chkAlterLinkedPics.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkAlterLinkedPics.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkAlterLinkedPics.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkAlterLinkedPics.Location = New System.Drawing.Point(36, 36)
		Me.chkAlterLinkedPics.Name = "chkAlterLinkedPics"
		Me.chkAlterLinkedPics.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkAlterLinkedPics.Size = New System.Drawing.Size(141, 21)
		Me.chkAlterLinkedPics.TabIndex = 25
		Me.chkAlterLinkedPics.Text = "Linked Excel pictures"
		Me.ToolTip1.SetToolTip(Me.chkAlterLinkedPics, "In general, white works well against a dark slide background; transparent (unchecked) against a light background")
		Me.chkAlterLinkedPics.UseVisualStyleBackColor = False
		'
		'lblBackColor
		'
		Me.lblBackColor.BackColor = System.Drawing.SystemColors.Control
		Me.lblBackColor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.lblBackColor.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblBackColor.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblBackColor.ForeColor = System.Drawing.SystemColors.WindowText
		Me.lblBackColor.Location = New System.Drawing.Point(248, 64)
		Me.lblBackColor.Name = "lblBackColor"
		Me.lblBackColor.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblBackColor.Size = New System.Drawing.Size(33, 17)
		Me.lblBackColor.TabIndex = 28
		Me.ToolTip1.SetToolTip(Me.lblBackColor, "Double click to edit color")
		'
		'lblBorderColor
		'
		Me.lblBorderColor.BackColor = System.Drawing.SystemColors.Control
		Me.lblBorderColor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
		Me.lblBorderColor.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblBorderColor.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblBorderColor.ForeColor = System.Drawing.SystemColors.WindowText
		Me.lblBorderColor.Location = New System.Drawing.Point(248, 88)
		Me.lblBorderColor.Name = "lblBorderColor"
		Me.lblBorderColor.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblBorderColor.Size = New System.Drawing.Size(33, 17)
		Me.lblBorderColor.TabIndex = 30
		Me.ToolTip1.SetToolTip(Me.lblBorderColor, "Double click to edit color")
		'
		'btnCancel
		'
		Me.btnCancel.BackColor = System.Drawing.SystemColors.Control
		Me.btnCancel.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.btnCancel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnCancel.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnCancel.Location = New System.Drawing.Point(248, 252)
		Me.btnCancel.Name = "btnCancel"
		Me.btnCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnCancel.Size = New System.Drawing.Size(57, 25)
		Me.btnCancel.TabIndex = 2
		Me.btnCancel.Text = "Cance&l"
		Me.btnCancel.UseVisualStyleBackColor = False
		'
		'frmPlaceholder
		'
		Me.frmPlaceholder.BackColor = System.Drawing.SystemColors.Control
		Me.frmPlaceholder.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.frmPlaceholder.ForeColor = System.Drawing.SystemColors.ControlText
		Me.frmPlaceholder.Location = New System.Drawing.Point(8, 32)
		Me.frmPlaceholder.Name = "frmPlaceholder"
		Me.frmPlaceholder.Padding = New System.Windows.Forms.Padding(0)
		Me.frmPlaceholder.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.frmPlaceholder.Size = New System.Drawing.Size(297, 209)
		Me.frmPlaceholder.TabIndex = 6
		Me.frmPlaceholder.TabStop = False
		Me.frmPlaceholder.Text = "Placeholder..."
		Me.frmPlaceholder.Visible = False
		'
		'_frmStep_3
		'
		Me._frmStep_3.BackColor = System.Drawing.SystemColors.Control
		Me._frmStep_3.Controls.Add(Me.optScaleBW)
		Me._frmStep_3.Controls.Add(Me.OptScaleGray)
		Me._frmStep_3.Controls.Add(Me.optScaleColor)
		Me._frmStep_3.Controls.Add(Me.Label1)
		Me._frmStep_3.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me._frmStep_3.ForeColor = System.Drawing.SystemColors.ControlText
		Me.frmStep.SetIndex(Me._frmStep_3, CType(3, Short))
		Me._frmStep_3.Location = New System.Drawing.Point(320, 16)
		Me._frmStep_3.Name = "_frmStep_3"
		Me._frmStep_3.Padding = New System.Windows.Forms.Padding(0)
		Me._frmStep_3.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._frmStep_3.Size = New System.Drawing.Size(297, 133)
		Me._frmStep_3.TabIndex = 19
		Me._frmStep_3.TabStop = False
		Me._frmStep_3.Text = "4. Color / grayscale view*"
		'
		'optScaleBW
		'
		Me.optScaleBW.BackColor = System.Drawing.SystemColors.Control
		Me.optScaleBW.Cursor = System.Windows.Forms.Cursors.Default
		Me.optScaleBW.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.optScaleBW.ForeColor = System.Drawing.SystemColors.ControlText
		Me.optScaleBW.Location = New System.Drawing.Point(20, 60)
		Me.optScaleBW.Name = "optScaleBW"
		Me.optScaleBW.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.optScaleBW.Size = New System.Drawing.Size(145, 17)
		Me.optScaleBW.TabIndex = 22
		Me.optScaleBW.TabStop = True
		Me.optScaleBW.Text = "Pure black && white"
		Me.optScaleBW.UseVisualStyleBackColor = False
		'
		'OptScaleGray
		'
		Me.OptScaleGray.BackColor = System.Drawing.SystemColors.Control
		Me.OptScaleGray.Cursor = System.Windows.Forms.Cursors.Default
		Me.OptScaleGray.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.OptScaleGray.ForeColor = System.Drawing.SystemColors.ControlText
		Me.OptScaleGray.Location = New System.Drawing.Point(20, 40)
		Me.OptScaleGray.Name = "OptScaleGray"
		Me.OptScaleGray.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.OptScaleGray.Size = New System.Drawing.Size(81, 17)
		Me.OptScaleGray.TabIndex = 21
		Me.OptScaleGray.TabStop = True
		Me.OptScaleGray.Text = "Grayscale"
		Me.OptScaleGray.UseVisualStyleBackColor = False
		'
		'optScaleColor
		'
		Me.optScaleColor.BackColor = System.Drawing.SystemColors.Control
		Me.optScaleColor.Cursor = System.Windows.Forms.Cursors.Default
		Me.optScaleColor.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.optScaleColor.ForeColor = System.Drawing.SystemColors.ControlText
		Me.optScaleColor.Location = New System.Drawing.Point(20, 20)
		Me.optScaleColor.Name = "optScaleColor"
		Me.optScaleColor.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.optScaleColor.Size = New System.Drawing.Size(81, 17)
		Me.optScaleColor.TabIndex = 20
		Me.optScaleColor.TabStop = True
		Me.optScaleColor.Text = "Color"
		Me.optScaleColor.UseVisualStyleBackColor = False
		'
		'Label1
		'
		Me.Label1.BackColor = System.Drawing.SystemColors.Control
		Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
		Me.Label1.Font = New System.Drawing.Font("Tahoma", 6.75!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.Label1.Location = New System.Drawing.Point(12, 81)
		Me.Label1.Name = "Label1"
		Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.Label1.Size = New System.Drawing.Size(277, 41)
		Me.Label1.TabIndex = 46
		Me.Label1.Text = "* Corresponds to View--> Color (or B&&W) in PowerPoint. Also see related File--> Print settings.  Dark (slideshow) files might be best printed with grayscale or B&&W."
		'
		'_frmStep_4
		'
		Me._frmStep_4.BackColor = System.Drawing.SystemColors.Control
		Me._frmStep_4.Controls.Add(Me.btnXLPicDark)
		Me._frmStep_4.Controls.Add(Me.chkRememberFontColor)
		Me._frmStep_4.Controls.Add(Me.chkTableFill)
		Me._frmStep_4.Controls.Add(Me.chkChartFont)
		Me._frmStep_4.Controls.Add(Me.chkXLRangeFont)
		Me._frmStep_4.Controls.Add(Me.btnXLPicPrint)
		Me._frmStep_4.Controls.Add(Me.chkUpdateXLPicsNow)
		Me._frmStep_4.Controls.Add(Me.lblTableFill)
		Me._frmStep_4.Controls.Add(Me.lblChartFont)
		Me._frmStep_4.Controls.Add(Me.lblXLRangeFont)
		Me._frmStep_4.Controls.Add(Me.lblUpdatePicsNow)
		Me._frmStep_4.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me._frmStep_4.ForeColor = System.Drawing.SystemColors.ControlText
		Me.frmStep.SetIndex(Me._frmStep_4, CType(4, Short))
		Me._frmStep_4.Location = New System.Drawing.Point(320, 164)
		Me._frmStep_4.Name = "_frmStep_4"
		Me._frmStep_4.Padding = New System.Windows.Forms.Padding(0)
		Me._frmStep_4.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._frmStep_4.Size = New System.Drawing.Size(297, 205)
		Me._frmStep_4.TabIndex = 34
		Me._frmStep_4.TabStop = False
		Me._frmStep_4.Text = "5. Adjust Excel picture font && fill colors"
		'
		'btnXLPicDark
		'
		Me.btnXLPicDark.BackColor = System.Drawing.SystemColors.Control
		Me.btnXLPicDark.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnXLPicDark.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnXLPicDark.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnXLPicDark.Location = New System.Drawing.Point(152, 176)
		Me.btnXLPicDark.Name = "btnXLPicDark"
		Me.btnXLPicDark.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnXLPicDark.Size = New System.Drawing.Size(137, 21)
		Me.btnXLPicDark.TabIndex = 45
		Me.btnXLPicDark.Text = "Dark Background Defaults"
		Me.btnXLPicDark.UseVisualStyleBackColor = False
		'
		'chkRememberFontColor
		'
		Me.chkRememberFontColor.BackColor = System.Drawing.SystemColors.Control
		Me.chkRememberFontColor.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkRememberFontColor.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkRememberFontColor.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkRememberFontColor.Location = New System.Drawing.Point(12, 92)
		Me.chkRememberFontColor.Name = "chkRememberFontColor"
		Me.chkRememberFontColor.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkRememberFontColor.Size = New System.Drawing.Size(249, 21)
		Me.chkRememberFontColor.TabIndex = 41
		Me.chkRememberFontColor.Text = "Store color choices in Contoso's User Settings"
		Me.chkRememberFontColor.UseVisualStyleBackColor = False
		'
		'chkTableFill
		'
		Me.chkTableFill.BackColor = System.Drawing.SystemColors.Control
		Me.chkTableFill.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkTableFill.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkTableFill.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkTableFill.Location = New System.Drawing.Point(12, 68)
		Me.chkTableFill.Name = "chkTableFill"
		Me.chkTableFill.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkTableFill.Size = New System.Drawing.Size(215, 21)
		Me.chkTableFill.TabIndex = 39
		Me.chkTableFill.Text = "Change Excel fill color (as applicable)"
		Me.chkTableFill.UseVisualStyleBackColor = False
		'
		'chkChartFont
		'
		Me.chkChartFont.BackColor = System.Drawing.SystemColors.Control
		Me.chkChartFont.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkChartFont.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkChartFont.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkChartFont.Location = New System.Drawing.Point(12, 44)
		Me.chkChartFont.Name = "chkChartFont"
		Me.chkChartFont.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkChartFont.Size = New System.Drawing.Size(215, 21)
		Me.chkChartFont.TabIndex = 37
		Me.chkChartFont.Text = "Change Excel chart font && axis color"
		Me.chkChartFont.UseVisualStyleBackColor = False
		'
		'chkXLRangeFont
		'
		Me.chkXLRangeFont.BackColor = System.Drawing.SystemColors.Control
		Me.chkXLRangeFont.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkXLRangeFont.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkXLRangeFont.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkXLRangeFont.Location = New System.Drawing.Point(12, 20)
		Me.chkXLRangeFont.Name = "chkXLRangeFont"
		Me.chkXLRangeFont.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkXLRangeFont.Size = New System.Drawing.Size(215, 21)
		Me.chkXLRangeFont.TabIndex = 35
		Me.chkXLRangeFont.Text = "Change Excel cell font color"
		Me.chkXLRangeFont.UseVisualStyleBackColor = False
		'
		'btnXLPicPrint
		'
		Me.btnXLPicPrint.BackColor = System.Drawing.SystemColors.Control
		Me.btnXLPicPrint.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnXLPicPrint.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnXLPicPrint.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnXLPicPrint.Location = New System.Drawing.Point(8, 176)
		Me.btnXLPicPrint.Name = "btnXLPicPrint"
		Me.btnXLPicPrint.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnXLPicPrint.Size = New System.Drawing.Size(137, 21)
		Me.btnXLPicPrint.TabIndex = 44
		Me.btnXLPicPrint.Text = "Light Background Defaults"
		Me.btnXLPicPrint.UseVisualStyleBackColor = False
		'
		'chkUpdateXLPicsNow
		'
		Me.chkUpdateXLPicsNow.BackColor = System.Drawing.SystemColors.Control
		Me.chkUpdateXLPicsNow.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkUpdateXLPicsNow.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkUpdateXLPicsNow.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkUpdateXLPicsNow.Location = New System.Drawing.Point(12, 116)
		Me.chkUpdateXLPicsNow.Name = "chkUpdateXLPicsNow"
		Me.chkUpdateXLPicsNow.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkUpdateXLPicsNow.Size = New System.Drawing.Size(277, 21)
		Me.chkUpdateXLPicsNow.TabIndex = 42
		Me.chkUpdateXLPicsNow.Text = "Update (re-import) linked Excel pictures now *"
		Me.chkUpdateXLPicsNow.UseVisualStyleBackColor = False
		'
		'lblUpdatePicsNow
		'
		Me.lblUpdatePicsNow.BackColor = System.Drawing.SystemColors.Control
		Me.lblUpdatePicsNow.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblUpdatePicsNow.Font = New System.Drawing.Font("Tahoma", 6.75!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblUpdatePicsNow.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblUpdatePicsNow.Location = New System.Drawing.Point(8, 143)
		Me.lblUpdatePicsNow.Name = "lblUpdatePicsNow"
		Me.lblUpdatePicsNow.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblUpdatePicsNow.Size = New System.Drawing.Size(261, 29)
		Me.lblUpdatePicsNow.TabIndex = 43
		Me.lblUpdatePicsNow.Text = "* Changes to font && fill colors requires re-importing.  Note that the data may be changed since the prior import."
		'
		'btnBack
		'
		Me.btnBack.BackColor = System.Drawing.SystemColors.Control
		Me.btnBack.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnBack.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnBack.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnBack.Location = New System.Drawing.Point(52, 253)
		Me.btnBack.Name = "btnBack"
		Me.btnBack.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnBack.Size = New System.Drawing.Size(57, 25)
		Me.btnBack.TabIndex = 3
		Me.btnBack.Text = "<-- &Back"
		Me.btnBack.UseVisualStyleBackColor = False
		'
		'_frmStep_1
		'
		Me._frmStep_1.BackColor = System.Drawing.SystemColors.Control
		Me._frmStep_1.Controls.Add(Me.chkControlPLFontSizes)
		Me._frmStep_1.Controls.Add(Me.chkRemovePlaceholders)
		Me._frmStep_1.Controls.Add(Me.chkApplyMaster)
		Me._frmStep_1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me._frmStep_1.ForeColor = System.Drawing.SystemColors.ControlText
		Me.frmStep.SetIndex(Me._frmStep_1, CType(1, Short))
		Me._frmStep_1.Location = New System.Drawing.Point(8, 376)
		Me._frmStep_1.Name = "_frmStep_1"
		Me._frmStep_1.Padding = New System.Windows.Forms.Padding(0)
		Me._frmStep_1.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._frmStep_1.Size = New System.Drawing.Size(297, 85)
		Me._frmStep_1.TabIndex = 10
		Me._frmStep_1.TabStop = False
		Me._frmStep_1.Text = "2. Apply slide master"
		'
		'chkControlPLFontSizes
		'
		Me.chkControlPLFontSizes.BackColor = System.Drawing.SystemColors.Control
		Me.chkControlPLFontSizes.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkControlPLFontSizes.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkControlPLFontSizes.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkControlPLFontSizes.Location = New System.Drawing.Point(36, 36)
		Me.chkControlPLFontSizes.Name = "chkControlPLFontSizes"
		Me.chkControlPLFontSizes.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkControlPLFontSizes.Size = New System.Drawing.Size(258, 21)
		Me.chkControlPLFontSizes.TabIndex = 12
		Me.chkControlPLFontSizes.Text = "Minimize font size changes to placeholders"
		Me.chkControlPLFontSizes.UseVisualStyleBackColor = False
		'
		'chkRemovePlaceholders
		'
		Me.chkRemovePlaceholders.BackColor = System.Drawing.SystemColors.Control
		Me.chkRemovePlaceholders.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkRemovePlaceholders.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkRemovePlaceholders.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkRemovePlaceholders.Location = New System.Drawing.Point(36, 56)
		Me.chkRemovePlaceholders.Name = "chkRemovePlaceholders"
		Me.chkRemovePlaceholders.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkRemovePlaceholders.Size = New System.Drawing.Size(258, 21)
		Me.chkRemovePlaceholders.TabIndex = 13
		Me.chkRemovePlaceholders.Text = "Permanently remove placeholders from shapes"
		Me.chkRemovePlaceholders.UseVisualStyleBackColor = False
		'
		'chkApplyMaster
		'
		Me.chkApplyMaster.BackColor = System.Drawing.SystemColors.Control
		Me.chkApplyMaster.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkApplyMaster.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkApplyMaster.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkApplyMaster.Location = New System.Drawing.Point(16, 16)
		Me.chkApplyMaster.Name = "chkApplyMaster"
		Me.chkApplyMaster.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkApplyMaster.Size = New System.Drawing.Size(265, 21)
		Me.chkApplyMaster.TabIndex = 11
		Me.chkApplyMaster.Text = "Apply slide master of selected template"
		Me.chkApplyMaster.UseVisualStyleBackColor = False
		'
		'btnGo
		'
		Me.btnGo.BackColor = System.Drawing.SystemColors.Control
		Me.btnGo.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnGo.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnGo.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnGo.Location = New System.Drawing.Point(184, 253)
		Me.btnGo.Name = "btnGo"
		Me.btnGo.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnGo.Size = New System.Drawing.Size(57, 25)
		Me.btnGo.TabIndex = 1
		Me.btnGo.Text = "&GO"
		Me.btnGo.UseVisualStyleBackColor = False
		'
		'btnNext
		'
		Me.btnNext.BackColor = System.Drawing.SystemColors.Control
		Me.btnNext.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnNext.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnNext.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnNext.Location = New System.Drawing.Point(116, 253)
		Me.btnNext.Name = "btnNext"
		Me.btnNext.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnNext.Size = New System.Drawing.Size(57, 25)
		Me.btnNext.TabIndex = 0
		Me.btnNext.Text = "&Next -->"
		Me.btnNext.UseVisualStyleBackColor = False
		'
		'_frmTransparency_4
		'
		Me._frmTransparency_4.BackColor = System.Drawing.SystemColors.Control
		Me._frmTransparency_4.Controls.Add(Me.btnTransparentDark)
		Me._frmTransparency_4.Controls.Add(Me.btnTransparentPrint)
		Me._frmTransparency_4.Controls.Add(Me.chkAlterOtherPics)
		Me._frmTransparency_4.Controls.Add(Me.chkAlterLinkedPics)
		Me._frmTransparency_4.Controls.Add(Me.chkRememberTransparency)
		Me._frmTransparency_4.Controls.Add(Me.chkBackColor)
		Me._frmTransparency_4.Controls.Add(Me.chkBorderColor)
		Me._frmTransparency_4.Controls.Add(Me.chkAlterPics)
		Me._frmTransparency_4.Controls.Add(Me.lblBackColor)
		Me._frmTransparency_4.Controls.Add(Me.lblBorderColor)
		Me._frmTransparency_4.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me._frmTransparency_4.ForeColor = System.Drawing.SystemColors.ControlText
		Me.frmTransparency.SetIndex(Me._frmTransparency_4, CType(4, Short))
		Me._frmTransparency_4.Location = New System.Drawing.Point(324, 424)
		Me._frmTransparency_4.Name = "_frmTransparency_4"
		Me._frmTransparency_4.Padding = New System.Windows.Forms.Padding(0)
		Me._frmTransparency_4.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._frmTransparency_4.Size = New System.Drawing.Size(297, 161)
		Me._frmTransparency_4.TabIndex = 23
		Me._frmTransparency_4.TabStop = False
		Me._frmTransparency_4.Text = "later.... Adjust picture background && border transparency"
		Me._frmTransparency_4.Visible = False
		'
		'btnTransparentDark
		'
		Me.btnTransparentDark.BackColor = System.Drawing.SystemColors.Control
		Me.btnTransparentDark.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnTransparentDark.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnTransparentDark.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnTransparentDark.Location = New System.Drawing.Point(152, 132)
		Me.btnTransparentDark.Name = "btnTransparentDark"
		Me.btnTransparentDark.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnTransparentDark.Size = New System.Drawing.Size(137, 21)
		Me.btnTransparentDark.TabIndex = 33
		Me.btnTransparentDark.Text = "Dark Slideshow Defaults"
		Me.btnTransparentDark.UseVisualStyleBackColor = False
		'
		'btnTransparentPrint
		'
		Me.btnTransparentPrint.BackColor = System.Drawing.SystemColors.Control
		Me.btnTransparentPrint.Cursor = System.Windows.Forms.Cursors.Default
		Me.btnTransparentPrint.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.btnTransparentPrint.ForeColor = System.Drawing.SystemColors.ControlText
		Me.btnTransparentPrint.Location = New System.Drawing.Point(8, 132)
		Me.btnTransparentPrint.Name = "btnTransparentPrint"
		Me.btnTransparentPrint.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.btnTransparentPrint.Size = New System.Drawing.Size(137, 21)
		Me.btnTransparentPrint.TabIndex = 32
		Me.btnTransparentPrint.Text = "Light / Print Defaults"
		Me.btnTransparentPrint.UseVisualStyleBackColor = False
		'
		'chkRememberTransparency
		'
		Me.chkRememberTransparency.BackColor = System.Drawing.SystemColors.Control
		Me.chkRememberTransparency.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkRememberTransparency.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkRememberTransparency.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkRememberTransparency.Location = New System.Drawing.Point(16, 108)
		Me.chkRememberTransparency.Name = "chkRememberTransparency"
		Me.chkRememberTransparency.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkRememberTransparency.Size = New System.Drawing.Size(249, 21)
		Me.chkRememberTransparency.TabIndex = 31
		Me.chkRememberTransparency.Text = "Store color choices in Contoso's User Settings"
		Me.chkRememberTransparency.UseVisualStyleBackColor = False
		'
		'chkBackColor
		'
		Me.chkBackColor.BackColor = System.Drawing.SystemColors.Control
		Me.chkBackColor.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkBackColor.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkBackColor.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkBackColor.Location = New System.Drawing.Point(36, 60)
		Me.chkBackColor.Name = "chkBackColor"
		Me.chkBackColor.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkBackColor.Size = New System.Drawing.Size(206, 21)
		Me.chkBackColor.TabIndex = 27
		Me.chkBackColor.Text = "Non-transparent background"
		Me.chkBackColor.UseVisualStyleBackColor = False
		'
		'chkBorderColor
		'
		Me.chkBorderColor.BackColor = System.Drawing.SystemColors.Control
		Me.chkBorderColor.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkBorderColor.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkBorderColor.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkBorderColor.Location = New System.Drawing.Point(36, 84)
		Me.chkBorderColor.Name = "chkBorderColor"
		Me.chkBorderColor.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkBorderColor.Size = New System.Drawing.Size(187, 21)
		Me.chkBorderColor.TabIndex = 29
		Me.chkBorderColor.Text = "Non-transparent borders"
		Me.chkBorderColor.UseVisualStyleBackColor = False
		'
		'chkAlterPics
		'
		Me.chkAlterPics.BackColor = System.Drawing.SystemColors.Control
		Me.chkAlterPics.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkAlterPics.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkAlterPics.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkAlterPics.Location = New System.Drawing.Point(16, 16)
		Me.chkAlterPics.Name = "chkAlterPics"
		Me.chkAlterPics.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkAlterPics.Size = New System.Drawing.Size(169, 21)
		Me.chkAlterPics.TabIndex = 24
		Me.chkAlterPics.Text = "Modify picture transparency for:"
		Me.chkAlterPics.UseVisualStyleBackColor = False
		'
		'_frmStep_2
		'
		Me._frmStep_2.BackColor = System.Drawing.SystemColors.Control
		Me._frmStep_2.Controls.Add(Me.chkPosition)
		Me._frmStep_2.Controls.Add(Me.chkSize)
		Me._frmStep_2.Controls.Add(Me.chkFormat)
		Me._frmStep_2.Controls.Add(Me.lblProps)
		Me._frmStep_2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me._frmStep_2.ForeColor = System.Drawing.SystemColors.ControlText
		Me.frmStep.SetIndex(Me._frmStep_2, CType(2, Short))
		Me._frmStep_2.Location = New System.Drawing.Point(8, 468)
		Me._frmStep_2.Name = "_frmStep_2"
		Me._frmStep_2.Padding = New System.Windows.Forms.Padding(0)
		Me._frmStep_2.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._frmStep_2.Size = New System.Drawing.Size(297, 121)
		Me._frmStep_2.TabIndex = 14
		Me._frmStep_2.TabStop = False
		Me._frmStep_2.Text = "3. Adjust shapes recognized by the template*"
		'
		'chkPosition
		'
		Me.chkPosition.BackColor = System.Drawing.SystemColors.Control
		Me.chkPosition.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkPosition.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkPosition.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkPosition.Location = New System.Drawing.Point(16, 20)
		Me.chkPosition.Name = "chkPosition"
		Me.chkPosition.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkPosition.Size = New System.Drawing.Size(81, 21)
		Me.chkPosition.TabIndex = 15
		Me.chkPosition.Text = "Positioning"
		Me.chkPosition.UseVisualStyleBackColor = False
		'
		'chkSize
		'
		Me.chkSize.BackColor = System.Drawing.SystemColors.Control
		Me.chkSize.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkSize.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkSize.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkSize.Location = New System.Drawing.Point(16, 44)
		Me.chkSize.Name = "chkSize"
		Me.chkSize.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkSize.Size = New System.Drawing.Size(81, 21)
		Me.chkSize.TabIndex = 16
		Me.chkSize.Text = "Sizing"
		Me.chkSize.UseVisualStyleBackColor = False
		'
		'chkFormat
		'
		Me.chkFormat.BackColor = System.Drawing.SystemColors.Control
		Me.chkFormat.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkFormat.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkFormat.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkFormat.Location = New System.Drawing.Point(16, 68)
		Me.chkFormat.Name = "chkFormat"
		Me.chkFormat.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkFormat.Size = New System.Drawing.Size(81, 21)
		Me.chkFormat.TabIndex = 17
		Me.chkFormat.Text = "Formats"
		Me.chkFormat.UseVisualStyleBackColor = False
		'
		'lblProps
		'
		Me.lblProps.BackColor = System.Drawing.SystemColors.Control
		Me.lblProps.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblProps.Font = New System.Drawing.Font("Tahoma", 6.75!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblProps.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblProps.Location = New System.Drawing.Point(11, 91)
		Me.lblProps.Name = "lblProps"
		Me.lblProps.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblProps.Size = New System.Drawing.Size(277, 17)
		Me.lblProps.TabIndex = 18
		Me.lblProps.Text = "* In addition to changes caused by 'Apply slide master'"
		'
		'_frmStep_0
		'
		Me._frmStep_0.BackColor = System.Drawing.SystemColors.Control
		Me._frmStep_0.Controls.Add(Me.chkRememberTemplate)
		Me._frmStep_0.Controls.Add(Me.cmbTemplate)
		Me._frmStep_0.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me._frmStep_0.ForeColor = System.Drawing.SystemColors.ControlText
		Me.frmStep.SetIndex(Me._frmStep_0, CType(0, Short))
		Me._frmStep_0.Location = New System.Drawing.Point(8, 292)
		Me._frmStep_0.Name = "_frmStep_0"
		Me._frmStep_0.Padding = New System.Windows.Forms.Padding(0)
		Me._frmStep_0.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me._frmStep_0.Size = New System.Drawing.Size(297, 73)
		Me._frmStep_0.TabIndex = 7
		Me._frmStep_0.TabStop = False
		Me._frmStep_0.Text = "1. Template to use"
		'
		'chkRememberTemplate
		'
		Me.chkRememberTemplate.BackColor = System.Drawing.SystemColors.Control
		Me.chkRememberTemplate.Cursor = System.Windows.Forms.Cursors.Default
		Me.chkRememberTemplate.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.chkRememberTemplate.ForeColor = System.Drawing.SystemColors.ControlText
		Me.chkRememberTemplate.Location = New System.Drawing.Point(16, 48)
		Me.chkRememberTemplate.Name = "chkRememberTemplate"
		Me.chkRememberTemplate.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.chkRememberTemplate.Size = New System.Drawing.Size(265, 21)
		Me.chkRememberTemplate.TabIndex = 9
		Me.chkRememberTemplate.Text = "Store as Contoso active template"
		Me.chkRememberTemplate.UseVisualStyleBackColor = False
		'
		'cmbTemplate
		'
		Me.cmbTemplate.BackColor = System.Drawing.SystemColors.Window
		Me.cmbTemplate.Cursor = System.Windows.Forms.Cursors.Default
		Me.cmbTemplate.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
		Me.cmbTemplate.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmbTemplate.ForeColor = System.Drawing.SystemColors.WindowText
		Me.cmbTemplate.Location = New System.Drawing.Point(16, 20)
		Me.cmbTemplate.Name = "cmbTemplate"
		Me.cmbTemplate.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.cmbTemplate.Size = New System.Drawing.Size(181, 22)
		Me.cmbTemplate.TabIndex = 8
		'
		'lblStep
		'
		Me.lblStep.BackColor = System.Drawing.SystemColors.Control
		Me.lblStep.Cursor = System.Windows.Forms.Cursors.Default
		Me.lblStep.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblStep.ForeColor = System.Drawing.SystemColors.ControlText
		Me.lblStep.Location = New System.Drawing.Point(12, 8)
		Me.lblStep.Name = "lblStep"
		Me.lblStep.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblStep.Size = New System.Drawing.Size(77, 17)
		Me.lblStep.TabIndex = 4
		Me.lblStep.Text = "Step 1 of 5:"
		'
		'lblInstruct
		'
		Me.lblInstruct.BackColor = System.Drawing.SystemColors.Control
		Me.lblInstruct.Cursor = System.Windows.Forms.Cursors.Help
		Me.lblInstruct.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.lblInstruct.ForeColor = System.Drawing.Color.Blue
		Me.lblInstruct.Location = New System.Drawing.Point(92, 8)
		Me.lblInstruct.Name = "lblInstruct"
		Me.lblInstruct.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.lblInstruct.Size = New System.Drawing.Size(149, 17)
		Me.lblInstruct.TabIndex = 5
		Me.lblInstruct.Text = "Click here for help on this step."
		'
		'fApplyMaster
		'
		Me.AcceptButton = Me.btnNext
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.BackColor = System.Drawing.SystemColors.Control
		Me.CancelButton = Me.btnCancel
		Me.ClientSize = New System.Drawing.Size(630, 594)
		Me.Controls.Add(Me.btnCancel)
		Me.Controls.Add(Me.frmPlaceholder)
		Me.Controls.Add(Me._frmStep_3)
		Me.Controls.Add(Me._frmStep_4)
		Me.Controls.Add(Me.btnBack)
		Me.Controls.Add(Me._frmStep_1)
		Me.Controls.Add(Me.btnGo)
		Me.Controls.Add(Me.btnNext)
		Me.Controls.Add(Me._frmTransparency_4)
		Me.Controls.Add(Me._frmStep_2)
		Me.Controls.Add(Me._frmStep_0)
		Me.Controls.Add(Me.lblStep)
		Me.Controls.Add(Me.lblInstruct)
		Me.Cursor = System.Windows.Forms.Cursors.Default
		Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
		Me.Location = New System.Drawing.Point(3, 22)
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.Name = "fApplyMaster"
		Me.RightToLeft = System.Windows.Forms.RightToLeft.No
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = "(Re)Apply Template"
		Me._frmStep_3.ResumeLayout(False)
		Me._frmStep_4.ResumeLayout(False)
		Me._frmStep_1.ResumeLayout(False)
		Me._frmTransparency_4.ResumeLayout(False)
		Me._frmStep_2.ResumeLayout(False)
		Me._frmStep_0.ResumeLayout(False)
		Me.ResumeLayout(False)
	End Sub
#End Region 
End Class
End Namespace
