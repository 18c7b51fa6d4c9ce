<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmRandomLandscape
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmRandomLandscape))
        Me.FBD = New System.Windows.Forms.FolderBrowserDialog()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.tbxMsg = New System.Windows.Forms.TextBox()
        Me.tpLog = New System.Windows.Forms.TabPage()
        Me.cboRasterZoneField = New System.Windows.Forms.ComboBox()
        Me.cboRaster = New System.Windows.Forms.ComboBox()
        Me.lblRasterZoneField = New System.Windows.Forms.Label()
        Me.lblRasterMaskZone = New System.Windows.Forms.Label()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.PB1 = New System.Windows.Forms.ProgressBar()
        Me.cboTableWeightField = New System.Windows.Forms.ComboBox()
        Me.cboTableClassField = New System.Windows.Forms.ComboBox()
        Me.cboTableZoneField = New System.Windows.Forms.ComboBox()
        Me.cboTable = New System.Windows.Forms.ComboBox()
        Me.lblTableWeight = New System.Windows.Forms.Label()
        Me.lblTableClassificationField = New System.Windows.Forms.Label()
        Me.lblTableZoneField = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.NumericUpDown1 = New System.Windows.Forms.NumericUpDown()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.btnBrowse = New System.Windows.Forms.Button()
        Me.tbxDir = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.tpParms = New System.Windows.Forms.TabPage()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.TC = New System.Windows.Forms.TabControl()
        Me.tpLog.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.tpParms.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.TC.SuspendLayout()
        Me.SuspendLayout()
        '
        'FBD
        '
        Me.FBD.Description = "Select output directory.  A unique directory prefixed ""RandomLandscape-"" will be" & _
            " created within the selected directory.  "
        '
        'btnOK
        '
        Me.btnOK.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.btnOK.Enabled = False
        Me.btnOK.Location = New System.Drawing.Point(0, 586)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(300, 23)
        Me.btnOK.TabIndex = 4
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'tbxMsg
        '
        Me.tbxMsg.BackColor = System.Drawing.SystemColors.Window
        Me.tbxMsg.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbxMsg.Location = New System.Drawing.Point(3, 3)
        Me.tbxMsg.Multiline = True
        Me.tbxMsg.Name = "tbxMsg"
        Me.tbxMsg.ReadOnly = True
        Me.tbxMsg.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.tbxMsg.Size = New System.Drawing.Size(286, 548)
        Me.tbxMsg.TabIndex = 0
        Me.tbxMsg.WordWrap = False
        '
        'tpLog
        '
        Me.tpLog.BackColor = System.Drawing.SystemColors.Control
        Me.tpLog.Controls.Add(Me.tbxMsg)
        Me.tpLog.Location = New System.Drawing.Point(4, 22)
        Me.tpLog.Name = "tpLog"
        Me.tpLog.Padding = New System.Windows.Forms.Padding(3)
        Me.tpLog.Size = New System.Drawing.Size(292, 554)
        Me.tpLog.TabIndex = 1
        Me.tpLog.Text = "Log"
        '
        'cboRasterZoneField
        '
        Me.cboRasterZoneField.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboRasterZoneField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboRasterZoneField.FormattingEnabled = True
        Me.cboRasterZoneField.Location = New System.Drawing.Point(19, 87)
        Me.cboRasterZoneField.Name = "cboRasterZoneField"
        Me.cboRasterZoneField.Size = New System.Drawing.Size(242, 21)
        Me.cboRasterZoneField.TabIndex = 3
        '
        'cboRaster
        '
        Me.cboRaster.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboRaster.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboRaster.FormattingEnabled = True
        Me.cboRaster.Location = New System.Drawing.Point(19, 40)
        Me.cboRaster.Name = "cboRaster"
        Me.cboRaster.Size = New System.Drawing.Size(242, 21)
        Me.cboRaster.TabIndex = 1
        '
        'lblRasterZoneField
        '
        Me.lblRasterZoneField.AutoSize = True
        Me.lblRasterZoneField.Location = New System.Drawing.Point(16, 70)
        Me.lblRasterZoneField.Name = "lblRasterZoneField"
        Me.lblRasterZoneField.Size = New System.Drawing.Size(103, 13)
        Me.lblRasterZoneField.TabIndex = 2
        Me.lblRasterZoneField.Text = "Zone Field (optional)"
        '
        'lblRasterMaskZone
        '
        Me.lblRasterMaskZone.AutoSize = True
        Me.lblRasterMaskZone.Location = New System.Drawing.Point(16, 23)
        Me.lblRasterMaskZone.Name = "lblRasterMaskZone"
        Me.lblRasterMaskZone.Size = New System.Drawing.Size(142, 13)
        Me.lblRasterMaskZone.TabIndex = 0
        Me.lblRasterMaskZone.Text = "Raster Layer (integer values)"
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.cboRasterZoneField)
        Me.GroupBox1.Controls.Add(Me.cboRaster)
        Me.GroupBox1.Controls.Add(Me.lblRasterZoneField)
        Me.GroupBox1.Controls.Add(Me.lblRasterMaskZone)
        Me.GroupBox1.Location = New System.Drawing.Point(8, 6)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(274, 120)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Mask/Zone Raster Layer"
        '
        'PB1
        '
        Me.PB1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PB1.Location = New System.Drawing.Point(0, 609)
        Me.PB1.Name = "PB1"
        Me.PB1.Size = New System.Drawing.Size(300, 12)
        Me.PB1.TabIndex = 5
        '
        'cboTableWeightField
        '
        Me.cboTableWeightField.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboTableWeightField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTableWeightField.FormattingEnabled = True
        Me.cboTableWeightField.Location = New System.Drawing.Point(19, 183)
        Me.cboTableWeightField.Name = "cboTableWeightField"
        Me.cboTableWeightField.Size = New System.Drawing.Size(242, 21)
        Me.cboTableWeightField.TabIndex = 11
        '
        'cboTableClassField
        '
        Me.cboTableClassField.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboTableClassField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTableClassField.FormattingEnabled = True
        Me.cboTableClassField.Location = New System.Drawing.Point(19, 136)
        Me.cboTableClassField.Name = "cboTableClassField"
        Me.cboTableClassField.Size = New System.Drawing.Size(242, 21)
        Me.cboTableClassField.TabIndex = 9
        '
        'cboTableZoneField
        '
        Me.cboTableZoneField.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboTableZoneField.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTableZoneField.Enabled = False
        Me.cboTableZoneField.FormattingEnabled = True
        Me.cboTableZoneField.Location = New System.Drawing.Point(19, 89)
        Me.cboTableZoneField.Name = "cboTableZoneField"
        Me.cboTableZoneField.Size = New System.Drawing.Size(242, 21)
        Me.cboTableZoneField.TabIndex = 7
        '
        'cboTable
        '
        Me.cboTable.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cboTable.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTable.FormattingEnabled = True
        Me.cboTable.Location = New System.Drawing.Point(19, 42)
        Me.cboTable.Name = "cboTable"
        Me.cboTable.Size = New System.Drawing.Size(242, 21)
        Me.cboTable.TabIndex = 5
        '
        'lblTableWeight
        '
        Me.lblTableWeight.AutoSize = True
        Me.lblTableWeight.Location = New System.Drawing.Point(16, 166)
        Me.lblTableWeight.Name = "lblTableWeight"
        Me.lblTableWeight.Size = New System.Drawing.Size(112, 13)
        Me.lblTableWeight.TabIndex = 10
        Me.lblTableWeight.Text = "Weight Field (optional)"
        '
        'lblTableClassificationField
        '
        Me.lblTableClassificationField.AutoSize = True
        Me.lblTableClassificationField.Location = New System.Drawing.Point(16, 119)
        Me.lblTableClassificationField.Name = "lblTableClassificationField"
        Me.lblTableClassificationField.Size = New System.Drawing.Size(57, 13)
        Me.lblTableClassificationField.TabIndex = 8
        Me.lblTableClassificationField.Text = "Class Field"
        '
        'lblTableZoneField
        '
        Me.lblTableZoneField.AutoSize = True
        Me.lblTableZoneField.Enabled = False
        Me.lblTableZoneField.ForeColor = System.Drawing.SystemColors.InactiveCaptionText
        Me.lblTableZoneField.Location = New System.Drawing.Point(16, 72)
        Me.lblTableZoneField.Name = "lblTableZoneField"
        Me.lblTableZoneField.Size = New System.Drawing.Size(103, 13)
        Me.lblTableZoneField.TabIndex = 6
        Me.lblTableZoneField.Text = "Zone Field (optional)"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(16, 25)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(34, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Table"
        '
        'NumericUpDown1
        '
        Me.NumericUpDown1.Location = New System.Drawing.Point(72, 26)
        Me.NumericUpDown1.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.NumericUpDown1.Name = "NumericUpDown1"
        Me.NumericUpDown1.Size = New System.Drawing.Size(66, 20)
        Me.NumericUpDown1.TabIndex = 0
        Me.NumericUpDown1.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(16, 28)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(50, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Iterations"
        '
        'GroupBox5
        '
        Me.GroupBox5.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox5.Controls.Add(Me.NumericUpDown1)
        Me.GroupBox5.Controls.Add(Me.Label1)
        Me.GroupBox5.Location = New System.Drawing.Point(8, 354)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(274, 69)
        Me.GroupBox5.TabIndex = 2
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Number of Random Landscapes"
        '
        'btnBrowse
        '
        Me.btnBrowse.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnBrowse.Location = New System.Drawing.Point(193, 65)
        Me.btnBrowse.Name = "btnBrowse"
        Me.btnBrowse.Size = New System.Drawing.Size(68, 24)
        Me.btnBrowse.TabIndex = 10
        Me.btnBrowse.Text = "Browse"
        Me.btnBrowse.UseVisualStyleBackColor = True
        '
        'tbxDir
        '
        Me.tbxDir.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbxDir.BackColor = System.Drawing.SystemColors.Window
        Me.tbxDir.Location = New System.Drawing.Point(19, 39)
        Me.tbxDir.Name = "tbxDir"
        Me.tbxDir.ReadOnly = True
        Me.tbxDir.Size = New System.Drawing.Size(242, 20)
        Me.tbxDir.TabIndex = 0
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(16, 20)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(84, 13)
        Me.Label3.TabIndex = 9
        Me.Label3.Text = "Output Directory"
        '
        'GroupBox3
        '
        Me.GroupBox3.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox3.Controls.Add(Me.btnBrowse)
        Me.GroupBox3.Controls.Add(Me.tbxDir)
        Me.GroupBox3.Controls.Add(Me.Label3)
        Me.GroupBox3.Location = New System.Drawing.Point(8, 429)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(274, 111)
        Me.GroupBox3.TabIndex = 3
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Output Location"
        '
        'tpParms
        '
        Me.tpParms.BackColor = System.Drawing.SystemColors.Control
        Me.tpParms.Controls.Add(Me.GroupBox3)
        Me.tpParms.Controls.Add(Me.GroupBox5)
        Me.tpParms.Controls.Add(Me.GroupBox2)
        Me.tpParms.Controls.Add(Me.GroupBox1)
        Me.tpParms.Location = New System.Drawing.Point(4, 22)
        Me.tpParms.Name = "tpParms"
        Me.tpParms.Padding = New System.Windows.Forms.Padding(3)
        Me.tpParms.Size = New System.Drawing.Size(292, 554)
        Me.tpParms.TabIndex = 0
        Me.tpParms.Text = "Parameters"
        '
        'GroupBox2
        '
        Me.GroupBox2.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox2.Controls.Add(Me.cboTableWeightField)
        Me.GroupBox2.Controls.Add(Me.cboTableClassField)
        Me.GroupBox2.Controls.Add(Me.cboTableZoneField)
        Me.GroupBox2.Controls.Add(Me.cboTable)
        Me.GroupBox2.Controls.Add(Me.lblTableWeight)
        Me.GroupBox2.Controls.Add(Me.lblTableClassificationField)
        Me.GroupBox2.Controls.Add(Me.lblTableZoneField)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Location = New System.Drawing.Point(8, 132)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(274, 216)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Random Class Table"
        '
        'TC
        '
        Me.TC.Controls.Add(Me.tpParms)
        Me.TC.Controls.Add(Me.tpLog)
        Me.TC.Dock = System.Windows.Forms.DockStyle.Top
        Me.TC.Location = New System.Drawing.Point(0, 0)
        Me.TC.Name = "TC"
        Me.TC.SelectedIndex = 0
        Me.TC.Size = New System.Drawing.Size(300, 580)
        Me.TC.TabIndex = 3
        '
        'frmRandomLandscape
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(300, 621)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.PB1)
        Me.Controls.Add(Me.TC)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(223, 659)
        Me.Name = "frmRandomLandscape"
        Me.Text = "Random Landscape"
        Me.tpLog.ResumeLayout(False)
        Me.tpLog.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        CType(Me.NumericUpDown1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.tpParms.ResumeLayout(False)
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.TC.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents FBD As System.Windows.Forms.FolderBrowserDialog
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents tbxMsg As System.Windows.Forms.TextBox
    Friend WithEvents tpLog As System.Windows.Forms.TabPage
    Friend WithEvents cboRasterZoneField As System.Windows.Forms.ComboBox
    Friend WithEvents cboRaster As System.Windows.Forms.ComboBox
    Friend WithEvents lblRasterZoneField As System.Windows.Forms.Label
    Friend WithEvents lblRasterMaskZone As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents PB1 As System.Windows.Forms.ProgressBar
    Friend WithEvents cboTableWeightField As System.Windows.Forms.ComboBox
    Friend WithEvents cboTableClassField As System.Windows.Forms.ComboBox
    Friend WithEvents cboTableZoneField As System.Windows.Forms.ComboBox
    Friend WithEvents cboTable As System.Windows.Forms.ComboBox
    Friend WithEvents lblTableWeight As System.Windows.Forms.Label
    Friend WithEvents lblTableClassificationField As System.Windows.Forms.Label
    Friend WithEvents lblTableZoneField As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents NumericUpDown1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents btnBrowse As System.Windows.Forms.Button
    Friend WithEvents tbxDir As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents tpParms As System.Windows.Forms.TabPage
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents TC As TabControl
End Class
