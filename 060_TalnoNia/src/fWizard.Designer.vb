<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fWizard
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
        Me.components = New System.ComponentModel.Container()
        Me.QAcmbErrorMessage = New System.Windows.Forms.ComboBox()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.QAbtnWrapErrorCells = New System.Windows.Forms.Button()
        Me.lblFinish = New System.Windows.Forms.Label()
        Me.lblExplanation6 = New System.Windows.Forms.Label()
        Me.QAchkboxWrapErrorCells = New System.Windows.Forms.CheckBox()
        Me.fm5 = New System.Windows.Forms.Panel()
        Me.picProgressBar = New System.Windows.Forms.PictureBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.lblProgressBar = New System.Windows.Forms.Label()
        Me.lblExplanation4 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.QAlstErrors = New System.Windows.Forms.CheckedListBox()
        Me.fm7 = New System.Windows.Forms.Panel()
        Me.QAcmbPopulateValues = New System.Windows.Forms.ComboBox()
        Me.lblExplanation5 = New System.Windows.Forms.Label()
        Me.fm6 = New System.Windows.Forms.Panel()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.fm4 = New System.Windows.Forms.Panel()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.lblSubtitle = New System.Windows.Forms.Label()
        Me.lblTitle = New System.Windows.Forms.Label()
        Me.QAbtnBack = New System.Windows.Forms.Button()
        Me.fmWizard = New System.Windows.Forms.GroupBox()
        Me.QAbtnNext = New System.Windows.Forms.Button()
        Me.QAlstOptions = New System.Windows.Forms.CheckedListBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.QAbtnRemoveNumberFormatAfter = New System.Windows.Forms.Button()
        Me.QAlstNumberFormatsAfter = New System.Windows.Forms.ListBox()
        Me.lblPopulateValues = New System.Windows.Forms.Label()
        Me.QAtxtAddNumberFormatAfter = New System.Windows.Forms.TextBox()
        Me.QAbtnAddNumberFormatAfter = New System.Windows.Forms.Button()
        Me.QAbtnAddNumberFormatBefore = New System.Windows.Forms.Button()
        Me.QAtxtAddNumberFormatBefore = New System.Windows.Forms.TextBox()
        Me.fm3 = New System.Windows.Forms.Panel()
        Me.QAlstNumberFormatsBefore = New System.Windows.Forms.ListBox()
        Me.QAbtnRemoveNumberFormatBefore = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.lblNumberFormatsAfter = New System.Windows.Forms.Label()
        Me.lblExplanation3 = New System.Windows.Forms.Label()
        Me.lblNumberFormatsBefore = New System.Windows.Forms.Label()
        Me.fm2 = New System.Windows.Forms.Panel()
        Me.QAbtnRemovePreposition = New System.Windows.Forms.Button()
        Me.QAlstPrepositions = New System.Windows.Forms.ListBox()
        Me.QAbtnRemoveCompany = New System.Windows.Forms.Button()
        Me.QAlstCompanies = New System.Windows.Forms.ListBox()
        Me.QAtxtAddPreposition = New System.Windows.Forms.TextBox()
        Me.QAbtnAddPreposition = New System.Windows.Forms.Button()
        Me.QAtxtAddCompany = New System.Windows.Forms.TextBox()
        Me.QAbtnAddCompany = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblPrepositions = New System.Windows.Forms.Label()
        Me.lblCompanies = New System.Windows.Forms.Label()
        Me.lblExplanation2 = New System.Windows.Forms.Label()
        Me.lblExplanation1 = New System.Windows.Forms.Label()
        Me.fm1 = New System.Windows.Forms.Panel()
        Me.QAbtnCancel = New System.Windows.Forms.Button()
        Me.fmPicture = New System.Windows.Forms.Panel()
        Me.fm5.SuspendLayout()
        CType(Me.picProgressBar, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.fm7.SuspendLayout()
        Me.fm6.SuspendLayout()
        Me.fm4.SuspendLayout()
        Me.fmWizard.SuspendLayout()
        Me.fm3.SuspendLayout()
        Me.fm2.SuspendLayout()
        Me.fm1.SuspendLayout()
        Me.SuspendLayout()
        '
        'QAcmbErrorMessage
        '
        Me.QAcmbErrorMessage.BackColor = System.Drawing.SystemColors.Window
        Me.QAcmbErrorMessage.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAcmbErrorMessage.Enabled = False
        Me.QAcmbErrorMessage.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAcmbErrorMessage.ForeColor = System.Drawing.SystemColors.WindowText
        Me.QAcmbErrorMessage.Location = New System.Drawing.Point(48, 240)
        Me.QAcmbErrorMessage.Name = "QAcmbErrorMessage"
        Me.QAcmbErrorMessage.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAcmbErrorMessage.Size = New System.Drawing.Size(145, 22)
        Me.QAcmbErrorMessage.TabIndex = 48
        '
        'QAbtnWrapErrorCells
        '
        Me.QAbtnWrapErrorCells.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnWrapErrorCells.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnWrapErrorCells.Enabled = False
        Me.QAbtnWrapErrorCells.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnWrapErrorCells.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnWrapErrorCells.Location = New System.Drawing.Point(200, 237)
        Me.QAbtnWrapErrorCells.Name = "QAbtnWrapErrorCells"
        Me.QAbtnWrapErrorCells.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnWrapErrorCells.Size = New System.Drawing.Size(45, 24)
        Me.QAbtnWrapErrorCells.TabIndex = 49
        Me.QAbtnWrapErrorCells.Text = "Apply"
        Me.QAbtnWrapErrorCells.UseVisualStyleBackColor = False
        '
        'lblFinish
        '
        Me.lblFinish.BackColor = System.Drawing.Color.Transparent
        Me.lblFinish.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblFinish.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFinish.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblFinish.Location = New System.Drawing.Point(8, 88)
        Me.lblFinish.Name = "lblFinish"
        Me.lblFinish.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblFinish.Size = New System.Drawing.Size(289, 41)
        Me.lblFinish.TabIndex = 46
        Me.lblFinish.Text = "Click the 'Finish' button below to exit the wizard.  To exit without storing any " & _
    "values you entered, click 'Cancel'."
        '
        'lblExplanation6
        '
        Me.lblExplanation6.BackColor = System.Drawing.Color.Transparent
        Me.lblExplanation6.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblExplanation6.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblExplanation6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblExplanation6.Location = New System.Drawing.Point(8, 48)
        Me.lblExplanation6.Name = "lblExplanation6"
        Me.lblExplanation6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblExplanation6.Size = New System.Drawing.Size(289, 81)
        Me.lblExplanation6.TabIndex = 45
        Me.lblExplanation6.Text = "The wizard has successfully completed its data validation and formatting operation" & _
    "s."
        '
        'QAchkboxWrapErrorCells
        '
        Me.QAchkboxWrapErrorCells.BackColor = System.Drawing.Color.White
        Me.QAchkboxWrapErrorCells.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAchkboxWrapErrorCells.Enabled = False
        Me.QAchkboxWrapErrorCells.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAchkboxWrapErrorCells.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAchkboxWrapErrorCells.Location = New System.Drawing.Point(8, 216)
        Me.QAchkboxWrapErrorCells.Name = "QAchkboxWrapErrorCells"
        Me.QAchkboxWrapErrorCells.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAchkboxWrapErrorCells.Size = New System.Drawing.Size(289, 25)
        Me.QAchkboxWrapErrorCells.TabIndex = 47
        Me.QAchkboxWrapErrorCells.Text = "Wrap selected error cells with the following message:"
        Me.QAchkboxWrapErrorCells.UseVisualStyleBackColor = False
        '
        'fm5
        '
        Me.fm5.BackColor = System.Drawing.Color.White
        Me.fm5.Controls.Add(Me.picProgressBar)
        Me.fm5.Controls.Add(Me.Label7)
        Me.fm5.Controls.Add(Me.lblProgressBar)
        Me.fm5.Controls.Add(Me.lblExplanation4)
        Me.fm5.Cursor = System.Windows.Forms.Cursors.Default
        Me.fm5.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fm5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fm5.Location = New System.Drawing.Point(138, 50)
        Me.fm5.Name = "fm5"
        Me.fm5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fm5.Size = New System.Drawing.Size(305, 281)
        Me.fm5.TabIndex = 58
        Me.fm5.Visible = False
        '
        'picProgressBar
        '
        Me.picProgressBar.BackColor = System.Drawing.Color.White
        Me.picProgressBar.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.picProgressBar.Cursor = System.Windows.Forms.Cursors.Default
        Me.picProgressBar.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.picProgressBar.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.picProgressBar.Location = New System.Drawing.Point(8, 216)
        Me.picProgressBar.Name = "picProgressBar"
        Me.picProgressBar.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.picProgressBar.Size = New System.Drawing.Size(289, 23)
        Me.picProgressBar.TabIndex = 35
        Me.picProgressBar.TabStop = False
        '
        'Label7
        '
        Me.Label7.BackColor = System.Drawing.Color.Transparent
        Me.Label7.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label7.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label7.Location = New System.Drawing.Point(8, 24)
        Me.Label7.Name = "Label7"
        Me.Label7.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label7.Size = New System.Drawing.Size(289, 25)
        Me.Label7.TabIndex = 57
        Me.Label7.Text = "Apply Formatting Rules"
        '
        'lblProgressBar
        '
        Me.lblProgressBar.BackColor = System.Drawing.Color.White
        Me.lblProgressBar.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblProgressBar.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProgressBar.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblProgressBar.Location = New System.Drawing.Point(8, 200)
        Me.lblProgressBar.Name = "lblProgressBar"
        Me.lblProgressBar.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblProgressBar.Size = New System.Drawing.Size(289, 17)
        Me.lblProgressBar.TabIndex = 34
        '
        'lblExplanation4
        '
        Me.lblExplanation4.BackColor = System.Drawing.Color.Transparent
        Me.lblExplanation4.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblExplanation4.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblExplanation4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblExplanation4.Location = New System.Drawing.Point(8, 48)
        Me.lblExplanation4.Name = "lblExplanation4"
        Me.lblExplanation4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblExplanation4.Size = New System.Drawing.Size(289, 25)
        Me.lblExplanation4.TabIndex = 33
        Me.lblExplanation4.Text = "Performing requested operations..."
        '
        'Label9
        '
        Me.Label9.BackColor = System.Drawing.Color.Transparent
        Me.Label9.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label9.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label9.Location = New System.Drawing.Point(8, 24)
        Me.Label9.Name = "Label9"
        Me.Label9.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label9.Size = New System.Drawing.Size(289, 25)
        Me.Label9.TabIndex = 59
        Me.Label9.Text = "Finish"
        '
        'QAlstErrors
        '
        Me.QAlstErrors.BackColor = System.Drawing.SystemColors.Window
        Me.QAlstErrors.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAlstErrors.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAlstErrors.ForeColor = System.Drawing.SystemColors.WindowText
        Me.QAlstErrors.Location = New System.Drawing.Point(8, 88)
        Me.QAlstErrors.Name = "QAlstErrors"
        Me.QAlstErrors.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAlstErrors.Size = New System.Drawing.Size(289, 109)
        Me.QAlstErrors.TabIndex = 38
        '
        'fm7
        '
        Me.fm7.BackColor = System.Drawing.Color.White
        Me.fm7.Controls.Add(Me.Label9)
        Me.fm7.Controls.Add(Me.lblFinish)
        Me.fm7.Controls.Add(Me.lblExplanation6)
        Me.fm7.Cursor = System.Windows.Forms.Cursors.Default
        Me.fm7.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fm7.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fm7.Location = New System.Drawing.Point(138, 50)
        Me.fm7.Name = "fm7"
        Me.fm7.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fm7.Size = New System.Drawing.Size(305, 281)
        Me.fm7.TabIndex = 64
        Me.fm7.Visible = False
        '
        'QAcmbPopulateValues
        '
        Me.QAcmbPopulateValues.BackColor = System.Drawing.SystemColors.Window
        Me.QAcmbPopulateValues.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAcmbPopulateValues.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.QAcmbPopulateValues.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAcmbPopulateValues.ForeColor = System.Drawing.SystemColors.WindowText
        Me.QAcmbPopulateValues.Items.AddRange(New Object() {"Defaults", "Values entered last time this wizard was run"})
        Me.QAcmbPopulateValues.Location = New System.Drawing.Point(8, 232)
        Me.QAcmbPopulateValues.Name = "QAcmbPopulateValues"
        Me.QAcmbPopulateValues.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAcmbPopulateValues.Size = New System.Drawing.Size(289, 22)
        Me.QAcmbPopulateValues.TabIndex = 7
        '
        'lblExplanation5
        '
        Me.lblExplanation5.BackColor = System.Drawing.Color.Transparent
        Me.lblExplanation5.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblExplanation5.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblExplanation5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblExplanation5.Location = New System.Drawing.Point(8, 48)
        Me.lblExplanation5.Name = "lblExplanation5"
        Me.lblExplanation5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblExplanation5.Size = New System.Drawing.Size(289, 41)
        Me.lblExplanation5.TabIndex = 37
        Me.lblExplanation5.Text = "The selected Excel data has been validated.  Cells whose formulas contain errors " & _
    "are shown below:"
        '
        'fm6
        '
        Me.fm6.BackColor = System.Drawing.Color.White
        Me.fm6.Controls.Add(Me.QAbtnWrapErrorCells)
        Me.fm6.Controls.Add(Me.QAcmbErrorMessage)
        Me.fm6.Controls.Add(Me.QAchkboxWrapErrorCells)
        Me.fm6.Controls.Add(Me.QAlstErrors)
        Me.fm6.Controls.Add(Me.Label8)
        Me.fm6.Controls.Add(Me.lblExplanation5)
        Me.fm6.Cursor = System.Windows.Forms.Cursors.Default
        Me.fm6.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fm6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fm6.Location = New System.Drawing.Point(138, 50)
        Me.fm6.Name = "fm6"
        Me.fm6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fm6.Size = New System.Drawing.Size(305, 281)
        Me.fm6.TabIndex = 59
        Me.fm6.Visible = False
        '
        'Label8
        '
        Me.Label8.BackColor = System.Drawing.Color.Transparent
        Me.Label8.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label8.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label8.Location = New System.Drawing.Point(8, 24)
        Me.Label8.Name = "Label8"
        Me.Label8.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label8.Size = New System.Drawing.Size(289, 25)
        Me.Label8.TabIndex = 58
        Me.Label8.Text = "Rule 4: Warn About Cell Formula Errors"
        '
        'fm4
        '
        Me.fm4.BackColor = System.Drawing.Color.White
        Me.fm4.Controls.Add(Me.Label6)
        Me.fm4.Controls.Add(Me.Label4)
        Me.fm4.Controls.Add(Me.Label5)
        Me.fm4.Cursor = System.Windows.Forms.Cursors.Default
        Me.fm4.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fm4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fm4.Location = New System.Drawing.Point(138, 50)
        Me.fm4.Name = "fm4"
        Me.fm4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fm4.Size = New System.Drawing.Size(305, 281)
        Me.fm4.TabIndex = 65
        Me.fm4.Visible = False
        '
        'Label6
        '
        Me.Label6.BackColor = System.Drawing.Color.Transparent
        Me.Label6.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label6.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label6.Location = New System.Drawing.Point(8, 88)
        Me.Label6.Name = "Label6"
        Me.Label6.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label6.Size = New System.Drawing.Size(289, 41)
        Me.Label6.TabIndex = 56
        Me.Label6.Text = "Please note that cells formatted as percentages will be excluded from this operat" & _
    "ion."
        '
        'Label4
        '
        Me.Label4.BackColor = System.Drawing.Color.Transparent
        Me.Label4.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label4.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label4.Location = New System.Drawing.Point(8, 24)
        Me.Label4.Name = "Label4"
        Me.Label4.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label4.Size = New System.Drawing.Size(289, 25)
        Me.Label4.TabIndex = 55
        Me.Label4.Text = "Rule 3: Reformat Negative Numbers"
        '
        'Label5
        '
        Me.Label5.BackColor = System.Drawing.Color.Transparent
        Me.Label5.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label5.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label5.Location = New System.Drawing.Point(8, 48)
        Me.Label5.Name = "Label5"
        Me.Label5.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label5.Size = New System.Drawing.Size(289, 41)
        Me.Label5.TabIndex = 54
        Me.Label5.Text = "The wizard will update the number formats of all cells in the selected range cont" & _
    "aining negative values.  "
        '
        'lblSubtitle
        '
        Me.lblSubtitle.BackColor = System.Drawing.Color.White
        Me.lblSubtitle.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblSubtitle.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblSubtitle.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblSubtitle.Location = New System.Drawing.Point(16, 36)
        Me.lblSubtitle.Name = "lblSubtitle"
        Me.lblSubtitle.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblSubtitle.Size = New System.Drawing.Size(289, 25)
        Me.lblSubtitle.TabIndex = 2
        Me.lblSubtitle.Text = "Table Formatting Rules Wizard"
        '
        'lblTitle
        '
        Me.lblTitle.BackColor = System.Drawing.Color.White
        Me.lblTitle.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblTitle.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblTitle.Location = New System.Drawing.Point(16, 16)
        Me.lblTitle.Name = "lblTitle"
        Me.lblTitle.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblTitle.Size = New System.Drawing.Size(169, 17)
        Me.lblTitle.TabIndex = 1
        Me.lblTitle.Text = "Northwind Analytics"
        '
        'QAbtnBack
        '
        Me.QAbtnBack.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnBack.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnBack.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnBack.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnBack.Location = New System.Drawing.Point(171, 344)
        Me.QAbtnBack.Name = "QAbtnBack"
        Me.QAbtnBack.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnBack.Size = New System.Drawing.Size(77, 24)
        Me.QAbtnBack.TabIndex = 60
        Me.QAbtnBack.Text = "<-- Back"
        Me.QAbtnBack.UseVisualStyleBackColor = False
        '
        'fmWizard
        '
        Me.fmWizard.BackColor = System.Drawing.Color.White
        Me.fmWizard.Controls.Add(Me.lblSubtitle)
        Me.fmWizard.Controls.Add(Me.lblTitle)
        Me.fmWizard.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fmWizard.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fmWizard.Location = New System.Drawing.Point(128, -8)
        Me.fmWizard.Name = "fmWizard"
        Me.fmWizard.Padding = New System.Windows.Forms.Padding(0)
        Me.fmWizard.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fmWizard.Size = New System.Drawing.Size(321, 346)
        Me.fmWizard.TabIndex = 54
        Me.fmWizard.TabStop = False
        '
        'QAbtnNext
        '
        Me.QAbtnNext.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnNext.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnNext.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnNext.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnNext.Location = New System.Drawing.Point(254, 344)
        Me.QAbtnNext.Name = "QAbtnNext"
        Me.QAbtnNext.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnNext.Size = New System.Drawing.Size(77, 24)
        Me.QAbtnNext.TabIndex = 61
        Me.QAbtnNext.Text = "Next -->"
        Me.QAbtnNext.UseVisualStyleBackColor = False
        '
        'QAlstOptions
        '
        Me.QAlstOptions.BackColor = System.Drawing.SystemColors.Window
        Me.QAlstOptions.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAlstOptions.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAlstOptions.ForeColor = System.Drawing.SystemColors.WindowText
        Me.QAlstOptions.Items.AddRange(New Object() {"Rule 1: Capitalize row/column headers", "Rule 2: Place currency in row header where appropriate", "Rule 3: Reformat negative numbers with parentheses", "Rule 4: Warn about cell formula errors (#REF, #DIV/0, etc.)", "Rule 5: Check spelling"})
        Me.QAlstOptions.Location = New System.Drawing.Point(8, 88)
        Me.QAlstOptions.Name = "QAlstOptions"
        Me.QAlstOptions.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAlstOptions.Size = New System.Drawing.Size(289, 94)
        Me.QAlstOptions.TabIndex = 5
        '
        'Label1
        '
        Me.Label1.BackColor = System.Drawing.Color.Transparent
        Me.Label1.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label1.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label1.Location = New System.Drawing.Point(8, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label1.Size = New System.Drawing.Size(289, 25)
        Me.Label1.TabIndex = 50
        Me.Label1.Text = "Rules to Apply"
        '
        'QAbtnRemoveNumberFormatAfter
        '
        Me.QAbtnRemoveNumberFormatAfter.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnRemoveNumberFormatAfter.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnRemoveNumberFormatAfter.Enabled = False
        Me.QAbtnRemoveNumberFormatAfter.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnRemoveNumberFormatAfter.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnRemoveNumberFormatAfter.Location = New System.Drawing.Point(184, 240)
        Me.QAbtnRemoveNumberFormatAfter.Name = "QAbtnRemoveNumberFormatAfter"
        Me.QAbtnRemoveNumberFormatAfter.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnRemoveNumberFormatAfter.Size = New System.Drawing.Size(85, 24)
        Me.QAbtnRemoveNumberFormatAfter.TabIndex = 31
        Me.QAbtnRemoveNumberFormatAfter.Text = "Remove"
        Me.QAbtnRemoveNumberFormatAfter.UseVisualStyleBackColor = False
        Me.QAbtnRemoveNumberFormatAfter.Visible = False
        '
        'QAlstNumberFormatsAfter
        '
        Me.QAlstNumberFormatsAfter.BackColor = System.Drawing.SystemColors.Window
        Me.QAlstNumberFormatsAfter.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAlstNumberFormatsAfter.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAlstNumberFormatsAfter.ForeColor = System.Drawing.SystemColors.WindowText
        Me.QAlstNumberFormatsAfter.ItemHeight = 14
        Me.QAlstNumberFormatsAfter.Location = New System.Drawing.Point(160, 128)
        Me.QAlstNumberFormatsAfter.Name = "QAlstNumberFormatsAfter"
        Me.QAlstNumberFormatsAfter.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAlstNumberFormatsAfter.Size = New System.Drawing.Size(137, 102)
        Me.QAlstNumberFormatsAfter.TabIndex = 30
        Me.QAlstNumberFormatsAfter.Visible = False
        '
        'lblPopulateValues
        '
        Me.lblPopulateValues.BackColor = System.Drawing.Color.Transparent
        Me.lblPopulateValues.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblPopulateValues.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPopulateValues.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblPopulateValues.Location = New System.Drawing.Point(8, 216)
        Me.lblPopulateValues.Name = "lblPopulateValues"
        Me.lblPopulateValues.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblPopulateValues.Size = New System.Drawing.Size(289, 17)
        Me.lblPopulateValues.TabIndex = 6
        Me.lblPopulateValues.Text = "Populate wizard options with..."
        '
        'QAtxtAddNumberFormatAfter
        '
        Me.QAtxtAddNumberFormatAfter.AcceptsReturn = True
        Me.QAtxtAddNumberFormatAfter.BackColor = System.Drawing.SystemColors.Window
        Me.QAtxtAddNumberFormatAfter.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.QAtxtAddNumberFormatAfter.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAtxtAddNumberFormatAfter.ForeColor = System.Drawing.SystemColors.WindowText
        Me.QAtxtAddNumberFormatAfter.Location = New System.Drawing.Point(160, 104)
        Me.QAtxtAddNumberFormatAfter.MaxLength = 0
        Me.QAtxtAddNumberFormatAfter.Name = "QAtxtAddNumberFormatAfter"
        Me.QAtxtAddNumberFormatAfter.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAtxtAddNumberFormatAfter.Size = New System.Drawing.Size(81, 20)
        Me.QAtxtAddNumberFormatAfter.TabIndex = 28
        Me.QAtxtAddNumberFormatAfter.Visible = False
        '
        'QAbtnAddNumberFormatAfter
        '
        Me.QAbtnAddNumberFormatAfter.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnAddNumberFormatAfter.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnAddNumberFormatAfter.Enabled = False
        Me.QAbtnAddNumberFormatAfter.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnAddNumberFormatAfter.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnAddNumberFormatAfter.Location = New System.Drawing.Point(248, 101)
        Me.QAbtnAddNumberFormatAfter.Name = "QAbtnAddNumberFormatAfter"
        Me.QAbtnAddNumberFormatAfter.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnAddNumberFormatAfter.Size = New System.Drawing.Size(45, 24)
        Me.QAbtnAddNumberFormatAfter.TabIndex = 29
        Me.QAbtnAddNumberFormatAfter.Text = "Add"
        Me.QAbtnAddNumberFormatAfter.UseVisualStyleBackColor = False
        Me.QAbtnAddNumberFormatAfter.Visible = False
        '
        'QAbtnAddNumberFormatBefore
        '
        Me.QAbtnAddNumberFormatBefore.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnAddNumberFormatBefore.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnAddNumberFormatBefore.Enabled = False
        Me.QAbtnAddNumberFormatBefore.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnAddNumberFormatBefore.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnAddNumberFormatBefore.Location = New System.Drawing.Point(96, 101)
        Me.QAbtnAddNumberFormatBefore.Name = "QAbtnAddNumberFormatBefore"
        Me.QAbtnAddNumberFormatBefore.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnAddNumberFormatBefore.Size = New System.Drawing.Size(45, 24)
        Me.QAbtnAddNumberFormatBefore.TabIndex = 24
        Me.QAbtnAddNumberFormatBefore.Text = "Add"
        Me.QAbtnAddNumberFormatBefore.UseVisualStyleBackColor = False
        '
        'QAtxtAddNumberFormatBefore
        '
        Me.QAtxtAddNumberFormatBefore.AcceptsReturn = True
        Me.QAtxtAddNumberFormatBefore.BackColor = System.Drawing.SystemColors.Window
        Me.QAtxtAddNumberFormatBefore.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.QAtxtAddNumberFormatBefore.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAtxtAddNumberFormatBefore.ForeColor = System.Drawing.SystemColors.WindowText
        Me.QAtxtAddNumberFormatBefore.Location = New System.Drawing.Point(8, 104)
        Me.QAtxtAddNumberFormatBefore.MaxLength = 0
        Me.QAtxtAddNumberFormatBefore.Name = "QAtxtAddNumberFormatBefore"
        Me.QAtxtAddNumberFormatBefore.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAtxtAddNumberFormatBefore.Size = New System.Drawing.Size(81, 20)
        Me.QAtxtAddNumberFormatBefore.TabIndex = 23
        '
        'fm3
        '
        Me.fm3.BackColor = System.Drawing.Color.White
        Me.fm3.Controls.Add(Me.QAbtnRemoveNumberFormatAfter)
        Me.fm3.Controls.Add(Me.QAlstNumberFormatsAfter)
        Me.fm3.Controls.Add(Me.QAtxtAddNumberFormatAfter)
        Me.fm3.Controls.Add(Me.QAbtnAddNumberFormatAfter)
        Me.fm3.Controls.Add(Me.QAbtnAddNumberFormatBefore)
        Me.fm3.Controls.Add(Me.QAtxtAddNumberFormatBefore)
        Me.fm3.Controls.Add(Me.QAlstNumberFormatsBefore)
        Me.fm3.Controls.Add(Me.QAbtnRemoveNumberFormatBefore)
        Me.fm3.Controls.Add(Me.Label3)
        Me.fm3.Controls.Add(Me.lblNumberFormatsAfter)
        Me.fm3.Controls.Add(Me.lblExplanation3)
        Me.fm3.Controls.Add(Me.lblNumberFormatsBefore)
        Me.fm3.Cursor = System.Windows.Forms.Cursors.Default
        Me.fm3.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fm3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fm3.Location = New System.Drawing.Point(138, 50)
        Me.fm3.Name = "fm3"
        Me.fm3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fm3.Size = New System.Drawing.Size(305, 281)
        Me.fm3.TabIndex = 57
        Me.fm3.Visible = False
        '
        'QAlstNumberFormatsBefore
        '
        Me.QAlstNumberFormatsBefore.BackColor = System.Drawing.SystemColors.Window
        Me.QAlstNumberFormatsBefore.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAlstNumberFormatsBefore.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAlstNumberFormatsBefore.ForeColor = System.Drawing.SystemColors.WindowText
        Me.QAlstNumberFormatsBefore.ItemHeight = 14
        Me.QAlstNumberFormatsBefore.Location = New System.Drawing.Point(8, 128)
        Me.QAlstNumberFormatsBefore.Name = "QAlstNumberFormatsBefore"
        Me.QAlstNumberFormatsBefore.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAlstNumberFormatsBefore.Size = New System.Drawing.Size(137, 102)
        Me.QAlstNumberFormatsBefore.TabIndex = 25
        '
        'QAbtnRemoveNumberFormatBefore
        '
        Me.QAbtnRemoveNumberFormatBefore.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnRemoveNumberFormatBefore.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnRemoveNumberFormatBefore.Enabled = False
        Me.QAbtnRemoveNumberFormatBefore.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnRemoveNumberFormatBefore.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnRemoveNumberFormatBefore.Location = New System.Drawing.Point(32, 240)
        Me.QAbtnRemoveNumberFormatBefore.Name = "QAbtnRemoveNumberFormatBefore"
        Me.QAbtnRemoveNumberFormatBefore.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnRemoveNumberFormatBefore.Size = New System.Drawing.Size(85, 24)
        Me.QAbtnRemoveNumberFormatBefore.TabIndex = 26
        Me.QAbtnRemoveNumberFormatBefore.Text = "Remove"
        Me.QAbtnRemoveNumberFormatBefore.UseVisualStyleBackColor = False
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.Transparent
        Me.Label3.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label3.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(8, 24)
        Me.Label3.Name = "Label3"
        Me.Label3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label3.Size = New System.Drawing.Size(289, 25)
        Me.Label3.TabIndex = 52
        Me.Label3.Text = "Rule 2: Place Currencies in Row Headers"
        '
        'lblNumberFormatsAfter
        '
        Me.lblNumberFormatsAfter.BackColor = System.Drawing.Color.Transparent
        Me.lblNumberFormatsAfter.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblNumberFormatsAfter.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNumberFormatsAfter.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblNumberFormatsAfter.Location = New System.Drawing.Point(160, 88)
        Me.lblNumberFormatsAfter.Name = "lblNumberFormatsAfter"
        Me.lblNumberFormatsAfter.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblNumberFormatsAfter.Size = New System.Drawing.Size(137, 17)
        Me.lblNumberFormatsAfter.TabIndex = 27
        Me.lblNumberFormatsAfter.Text = "Number formats after:"
        Me.lblNumberFormatsAfter.Visible = False
        '
        'lblExplanation3
        '
        Me.lblExplanation3.BackColor = System.Drawing.Color.Transparent
        Me.lblExplanation3.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblExplanation3.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblExplanation3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblExplanation3.Location = New System.Drawing.Point(8, 48)
        Me.lblExplanation3.Name = "lblExplanation3"
        Me.lblExplanation3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblExplanation3.Size = New System.Drawing.Size(289, 41)
        Me.lblExplanation3.TabIndex = 21
        Me.lblExplanation3.Text = "Input currencies to be placed in row headers in the boxes below:"
        '
        'lblNumberFormatsBefore
        '
        Me.lblNumberFormatsBefore.BackColor = System.Drawing.Color.Transparent
        Me.lblNumberFormatsBefore.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblNumberFormatsBefore.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblNumberFormatsBefore.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblNumberFormatsBefore.Location = New System.Drawing.Point(8, 88)
        Me.lblNumberFormatsBefore.Name = "lblNumberFormatsBefore"
        Me.lblNumberFormatsBefore.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblNumberFormatsBefore.Size = New System.Drawing.Size(137, 17)
        Me.lblNumberFormatsBefore.TabIndex = 22
        Me.lblNumberFormatsBefore.Text = "Currencies:"
        '
        'fm2
        '
        Me.fm2.BackColor = System.Drawing.Color.White
        Me.fm2.Controls.Add(Me.QAbtnRemovePreposition)
        Me.fm2.Controls.Add(Me.QAlstPrepositions)
        Me.fm2.Controls.Add(Me.QAbtnRemoveCompany)
        Me.fm2.Controls.Add(Me.QAlstCompanies)
        Me.fm2.Controls.Add(Me.QAtxtAddPreposition)
        Me.fm2.Controls.Add(Me.QAbtnAddPreposition)
        Me.fm2.Controls.Add(Me.QAtxtAddCompany)
        Me.fm2.Controls.Add(Me.QAbtnAddCompany)
        Me.fm2.Controls.Add(Me.Label2)
        Me.fm2.Controls.Add(Me.lblPrepositions)
        Me.fm2.Controls.Add(Me.lblCompanies)
        Me.fm2.Controls.Add(Me.lblExplanation2)
        Me.fm2.Cursor = System.Windows.Forms.Cursors.Default
        Me.fm2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fm2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fm2.Location = New System.Drawing.Point(138, 50)
        Me.fm2.Name = "fm2"
        Me.fm2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fm2.Size = New System.Drawing.Size(305, 281)
        Me.fm2.TabIndex = 56
        Me.fm2.Visible = False
        '
        'QAbtnRemovePreposition
        '
        Me.QAbtnRemovePreposition.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnRemovePreposition.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnRemovePreposition.Enabled = False
        Me.QAbtnRemovePreposition.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnRemovePreposition.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnRemovePreposition.Location = New System.Drawing.Point(184, 240)
        Me.QAbtnRemovePreposition.Name = "QAbtnRemovePreposition"
        Me.QAbtnRemovePreposition.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnRemovePreposition.Size = New System.Drawing.Size(85, 24)
        Me.QAbtnRemovePreposition.TabIndex = 19
        Me.QAbtnRemovePreposition.Text = "Remove"
        Me.QAbtnRemovePreposition.UseVisualStyleBackColor = False
        '
        'QAlstPrepositions
        '
        Me.QAlstPrepositions.BackColor = System.Drawing.SystemColors.Window
        Me.QAlstPrepositions.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAlstPrepositions.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAlstPrepositions.ForeColor = System.Drawing.SystemColors.WindowText
        Me.QAlstPrepositions.ItemHeight = 14
        Me.QAlstPrepositions.Location = New System.Drawing.Point(160, 128)
        Me.QAlstPrepositions.Name = "QAlstPrepositions"
        Me.QAlstPrepositions.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAlstPrepositions.Size = New System.Drawing.Size(137, 102)
        Me.QAlstPrepositions.TabIndex = 18
        '
        'QAbtnRemoveCompany
        '
        Me.QAbtnRemoveCompany.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnRemoveCompany.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnRemoveCompany.Enabled = False
        Me.QAbtnRemoveCompany.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnRemoveCompany.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnRemoveCompany.Location = New System.Drawing.Point(32, 240)
        Me.QAbtnRemoveCompany.Name = "QAbtnRemoveCompany"
        Me.QAbtnRemoveCompany.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnRemoveCompany.Size = New System.Drawing.Size(85, 24)
        Me.QAbtnRemoveCompany.TabIndex = 14
        Me.QAbtnRemoveCompany.Text = "Remove"
        Me.QAbtnRemoveCompany.UseVisualStyleBackColor = False
        '
        'QAlstCompanies
        '
        Me.QAlstCompanies.BackColor = System.Drawing.SystemColors.Window
        Me.QAlstCompanies.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAlstCompanies.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAlstCompanies.ForeColor = System.Drawing.SystemColors.WindowText
        Me.QAlstCompanies.ItemHeight = 14
        Me.QAlstCompanies.Location = New System.Drawing.Point(8, 128)
        Me.QAlstCompanies.Name = "QAlstCompanies"
        Me.QAlstCompanies.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAlstCompanies.Size = New System.Drawing.Size(137, 102)
        Me.QAlstCompanies.TabIndex = 13
        '
        'QAtxtAddPreposition
        '
        Me.QAtxtAddPreposition.AcceptsReturn = True
        Me.QAtxtAddPreposition.BackColor = System.Drawing.SystemColors.Window
        Me.QAtxtAddPreposition.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.QAtxtAddPreposition.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAtxtAddPreposition.ForeColor = System.Drawing.SystemColors.WindowText
        Me.QAtxtAddPreposition.Location = New System.Drawing.Point(160, 104)
        Me.QAtxtAddPreposition.MaxLength = 0
        Me.QAtxtAddPreposition.Name = "QAtxtAddPreposition"
        Me.QAtxtAddPreposition.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAtxtAddPreposition.Size = New System.Drawing.Size(81, 20)
        Me.QAtxtAddPreposition.TabIndex = 16
        '
        'QAbtnAddPreposition
        '
        Me.QAbtnAddPreposition.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnAddPreposition.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnAddPreposition.Enabled = False
        Me.QAbtnAddPreposition.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnAddPreposition.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnAddPreposition.Location = New System.Drawing.Point(248, 101)
        Me.QAbtnAddPreposition.Name = "QAbtnAddPreposition"
        Me.QAbtnAddPreposition.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnAddPreposition.Size = New System.Drawing.Size(45, 24)
        Me.QAbtnAddPreposition.TabIndex = 17
        Me.QAbtnAddPreposition.Text = "Add"
        Me.QAbtnAddPreposition.UseVisualStyleBackColor = False
        '
        'QAtxtAddCompany
        '
        Me.QAtxtAddCompany.AcceptsReturn = True
        Me.QAtxtAddCompany.BackColor = System.Drawing.SystemColors.Window
        Me.QAtxtAddCompany.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.QAtxtAddCompany.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAtxtAddCompany.ForeColor = System.Drawing.SystemColors.WindowText
        Me.QAtxtAddCompany.Location = New System.Drawing.Point(8, 104)
        Me.QAtxtAddCompany.MaxLength = 0
        Me.QAtxtAddCompany.Name = "QAtxtAddCompany"
        Me.QAtxtAddCompany.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAtxtAddCompany.Size = New System.Drawing.Size(81, 20)
        Me.QAtxtAddCompany.TabIndex = 11
        '
        'QAbtnAddCompany
        '
        Me.QAbtnAddCompany.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnAddCompany.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnAddCompany.Enabled = False
        Me.QAbtnAddCompany.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnAddCompany.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnAddCompany.Location = New System.Drawing.Point(96, 101)
        Me.QAbtnAddCompany.Name = "QAbtnAddCompany"
        Me.QAbtnAddCompany.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnAddCompany.Size = New System.Drawing.Size(45, 24)
        Me.QAbtnAddCompany.TabIndex = 12
        Me.QAbtnAddCompany.Text = "Add"
        Me.QAbtnAddCompany.UseVisualStyleBackColor = False
        '
        'Label2
        '
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Cursor = System.Windows.Forms.Cursors.Default
        Me.Label2.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label2.Location = New System.Drawing.Point(8, 24)
        Me.Label2.Name = "Label2"
        Me.Label2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.Label2.Size = New System.Drawing.Size(289, 25)
        Me.Label2.TabIndex = 51
        Me.Label2.Text = "Rule 1: Capitalize Row/Column Headers"
        '
        'lblPrepositions
        '
        Me.lblPrepositions.BackColor = System.Drawing.Color.Transparent
        Me.lblPrepositions.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblPrepositions.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPrepositions.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblPrepositions.Location = New System.Drawing.Point(160, 88)
        Me.lblPrepositions.Name = "lblPrepositions"
        Me.lblPrepositions.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblPrepositions.Size = New System.Drawing.Size(137, 17)
        Me.lblPrepositions.TabIndex = 15
        Me.lblPrepositions.Text = "Prepositions:"
        '
        'lblCompanies
        '
        Me.lblCompanies.BackColor = System.Drawing.Color.Transparent
        Me.lblCompanies.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblCompanies.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCompanies.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblCompanies.Location = New System.Drawing.Point(8, 88)
        Me.lblCompanies.Name = "lblCompanies"
        Me.lblCompanies.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCompanies.Size = New System.Drawing.Size(137, 17)
        Me.lblCompanies.TabIndex = 10
        Me.lblCompanies.Text = "Company names:"
        '
        'lblExplanation2
        '
        Me.lblExplanation2.BackColor = System.Drawing.Color.Transparent
        Me.lblExplanation2.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblExplanation2.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblExplanation2.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblExplanation2.Location = New System.Drawing.Point(8, 48)
        Me.lblExplanation2.Name = "lblExplanation2"
        Me.lblExplanation2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblExplanation2.Size = New System.Drawing.Size(289, 41)
        Me.lblExplanation2.TabIndex = 9
        Me.lblExplanation2.Text = "Enter row/column header capitalization exceptions in the boxes below:"
        '
        'lblExplanation1
        '
        Me.lblExplanation1.BackColor = System.Drawing.Color.Transparent
        Me.lblExplanation1.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblExplanation1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblExplanation1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblExplanation1.Location = New System.Drawing.Point(8, 48)
        Me.lblExplanation1.Name = "lblExplanation1"
        Me.lblExplanation1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblExplanation1.Size = New System.Drawing.Size(289, 33)
        Me.lblExplanation1.TabIndex = 4
        Me.lblExplanation1.Text = "Please select any combination of table formatting options from the list below:"
        '
        'fm1
        '
        Me.fm1.BackColor = System.Drawing.Color.White
        Me.fm1.Controls.Add(Me.QAcmbPopulateValues)
        Me.fm1.Controls.Add(Me.QAlstOptions)
        Me.fm1.Controls.Add(Me.Label1)
        Me.fm1.Controls.Add(Me.lblPopulateValues)
        Me.fm1.Controls.Add(Me.lblExplanation1)
        Me.fm1.Cursor = System.Windows.Forms.Cursors.Default
        Me.fm1.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.fm1.ForeColor = System.Drawing.SystemColors.ControlText
        Me.fm1.Location = New System.Drawing.Point(138, 50)
        Me.fm1.Name = "fm1"
        Me.fm1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.fm1.Size = New System.Drawing.Size(305, 281)
        Me.fm1.TabIndex = 55
        '
        'QAbtnCancel
        '
        Me.QAbtnCancel.BackColor = System.Drawing.SystemColors.Control
        Me.QAbtnCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.QAbtnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.QAbtnCancel.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.QAbtnCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.QAbtnCancel.Location = New System.Drawing.Point(358, 344)
        Me.QAbtnCancel.Name = "QAbtnCancel"
        Me.QAbtnCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.QAbtnCancel.Size = New System.Drawing.Size(77, 24)
        Me.QAbtnCancel.TabIndex = 62
        Me.QAbtnCancel.Text = "Cancel"
        Me.QAbtnCancel.UseVisualStyleBackColor = False
        '
        'fmPicture
        '
        Me.fmPicture.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(51, Byte), Integer), CType(CType(102, Byte), Integer))
        Me.fmPicture.Location = New System.Drawing.Point(-3, -16)
        Me.fmPicture.Name = "fmPicture"
        Me.fmPicture.Size = New System.Drawing.Size(137, 353)
        Me.fmPicture.TabIndex = 63
        '
        'fWizard
        '
        Me.AcceptButton = Me.QAbtnNext
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.QAbtnCancel
        Me.ClientSize = New System.Drawing.Size(444, 378)
        Me.Controls.Add(Me.fmPicture)
        Me.Controls.Add(Me.fm5)
        Me.Controls.Add(Me.fm2)
        Me.Controls.Add(Me.fm7)
        Me.Controls.Add(Me.fm1)
        Me.Controls.Add(Me.fm3)
        Me.Controls.Add(Me.fm6)
        Me.Controls.Add(Me.fm4)
        Me.Controls.Add(Me.QAbtnBack)
        Me.Controls.Add(Me.fmWizard)
        Me.Controls.Add(Me.QAbtnNext)
        Me.Controls.Add(Me.QAbtnCancel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "QAwndTableFormattingRulesWizard"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Table Formatting Rules Wizard"
        Me.fm5.ResumeLayout(False)
        CType(Me.picProgressBar, System.ComponentModel.ISupportInitialize).EndInit()
        Me.fm7.ResumeLayout(False)
        Me.fm6.ResumeLayout(False)
        Me.fm4.ResumeLayout(False)
        Me.fmWizard.ResumeLayout(False)
        Me.fm3.ResumeLayout(False)
        Me.fm3.PerformLayout()
        Me.fm2.ResumeLayout(False)
        Me.fm2.PerformLayout()
        Me.fm1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Public WithEvents QAcmbErrorMessage As System.Windows.Forms.ComboBox
    Public WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents QAbtnWrapErrorCells As System.Windows.Forms.Button
    Public WithEvents lblFinish As System.Windows.Forms.Label
    Public WithEvents lblExplanation6 As System.Windows.Forms.Label
    Public WithEvents QAchkboxWrapErrorCells As System.Windows.Forms.CheckBox
    Public WithEvents fm5 As System.Windows.Forms.Panel
    Public WithEvents picProgressBar As System.Windows.Forms.PictureBox
    Public WithEvents Label7 As System.Windows.Forms.Label
    Public WithEvents lblProgressBar As System.Windows.Forms.Label
    Public WithEvents lblExplanation4 As System.Windows.Forms.Label
    Public WithEvents Label9 As System.Windows.Forms.Label
    Public WithEvents QAlstErrors As System.Windows.Forms.CheckedListBox
    Public WithEvents fm7 As System.Windows.Forms.Panel
    Public WithEvents QAcmbPopulateValues As System.Windows.Forms.ComboBox
    Public WithEvents lblExplanation5 As System.Windows.Forms.Label
    Public WithEvents fm6 As System.Windows.Forms.Panel
    Public WithEvents Label8 As System.Windows.Forms.Label
    Public WithEvents fm4 As System.Windows.Forms.Panel
    Public WithEvents Label6 As System.Windows.Forms.Label
    Public WithEvents Label4 As System.Windows.Forms.Label
    Public WithEvents Label5 As System.Windows.Forms.Label
    Public WithEvents lblSubtitle As System.Windows.Forms.Label
    Public WithEvents lblTitle As System.Windows.Forms.Label
    Public WithEvents QAbtnBack As System.Windows.Forms.Button
    Public WithEvents fmWizard As System.Windows.Forms.GroupBox
    Public WithEvents QAbtnNext As System.Windows.Forms.Button
    Public WithEvents QAlstOptions As System.Windows.Forms.CheckedListBox
    Public WithEvents Label1 As System.Windows.Forms.Label
    Public WithEvents QAbtnRemoveNumberFormatAfter As System.Windows.Forms.Button
    Public WithEvents QAlstNumberFormatsAfter As System.Windows.Forms.ListBox
    Public WithEvents lblPopulateValues As System.Windows.Forms.Label
    Public WithEvents QAtxtAddNumberFormatAfter As System.Windows.Forms.TextBox
    Public WithEvents QAbtnAddNumberFormatAfter As System.Windows.Forms.Button
    Public WithEvents QAbtnAddNumberFormatBefore As System.Windows.Forms.Button
    Public WithEvents QAtxtAddNumberFormatBefore As System.Windows.Forms.TextBox
    Public WithEvents fm3 As System.Windows.Forms.Panel
    Public WithEvents QAlstNumberFormatsBefore As System.Windows.Forms.ListBox
    Public WithEvents QAbtnRemoveNumberFormatBefore As System.Windows.Forms.Button
    Public WithEvents Label3 As System.Windows.Forms.Label
    Public WithEvents lblNumberFormatsAfter As System.Windows.Forms.Label
    Public WithEvents lblExplanation3 As System.Windows.Forms.Label
    Public WithEvents lblNumberFormatsBefore As System.Windows.Forms.Label
    Public WithEvents fm2 As System.Windows.Forms.Panel
    Public WithEvents QAbtnRemovePreposition As System.Windows.Forms.Button
    Public WithEvents QAlstPrepositions As System.Windows.Forms.ListBox
    Public WithEvents QAbtnRemoveCompany As System.Windows.Forms.Button
    Public WithEvents QAlstCompanies As System.Windows.Forms.ListBox
    Public WithEvents QAtxtAddPreposition As System.Windows.Forms.TextBox
    Public WithEvents QAbtnAddPreposition As System.Windows.Forms.Button
    Public WithEvents QAtxtAddCompany As System.Windows.Forms.TextBox
    Public WithEvents QAbtnAddCompany As System.Windows.Forms.Button
    Public WithEvents Label2 As System.Windows.Forms.Label
    Public WithEvents lblPrepositions As System.Windows.Forms.Label
    Public WithEvents lblCompanies As System.Windows.Forms.Label
    Public WithEvents lblExplanation2 As System.Windows.Forms.Label
    Public WithEvents lblExplanation1 As System.Windows.Forms.Label
    Public WithEvents fm1 As System.Windows.Forms.Panel
    Public WithEvents QAbtnCancel As System.Windows.Forms.Button
    Private WithEvents fmPicture As System.Windows.Forms.Panel
End Class
