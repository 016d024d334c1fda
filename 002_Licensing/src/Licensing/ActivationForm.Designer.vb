Namespace Licensing
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class ActivationForm
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    Private components As System.ComponentModel.IContainer
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents txtActivationID As System.Windows.Forms.TextBox
    Public WithEvents cmdLicense As System.Windows.Forms.Button
    Public WithEvents cmdActivateFullVersion As System.Windows.Forms.Button
    Public WithEvents cmdPurchase As System.Windows.Forms.Button
    Public WithEvents lblLicenseAgreement As System.Windows.Forms.Label
    Public WithEvents frInfo As System.Windows.Forms.GroupBox
    Public WithEvents pbLogo As System.Windows.Forms.PictureBox
    Public WithEvents pbporvai As System.Windows.Forms.PictureBox
    Public WithEvents cmdCancel As System.Windows.Forms.Button
    Public WithEvents cmdOK As System.Windows.Forms.Button
    Public WithEvents lblActivationID As System.Windows.Forms.Label
    Public WithEvents lblContents As System.Windows.Forms.Label
    Public WithEvents lblTitle1 As System.Windows.Forms.Label
    Public WithEvents lblCopyright As System.Windows.Forms.Label
    Public WithEvents lblTitle2 As System.Windows.Forms.Label
    Public WithEvents lblTitle3 As System.Windows.Forms.Label
    Public WithEvents shpBox As System.Windows.Forms.Label
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(ActivationForm))
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(components)
        Me.txtActivationID = New System.Windows.Forms.TextBox
        Me.frInfo = New System.Windows.Forms.GroupBox
        Me.cmdLicense = New System.Windows.Forms.Button
        Me.cmdActivateFullVersion = New System.Windows.Forms.Button
        Me.cmdPurchase = New System.Windows.Forms.Button
        Me.lblLicenseAgreement = New System.Windows.Forms.Label
        Me.pbLogo = New System.Windows.Forms.PictureBox
        Me.pbporvai = New System.Windows.Forms.PictureBox
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.lblActivationID = New System.Windows.Forms.Label
        Me.lblContents = New System.Windows.Forms.Label
        Me.lblTitle1 = New System.Windows.Forms.Label
        Me.lblCopyright = New System.Windows.Forms.Label
        Me.lblTitle2 = New System.Windows.Forms.Label
        Me.lblTitle3 = New System.Windows.Forms.Label
        Me.shpBox = New System.Windows.Forms.Label
        Me.frInfo.SuspendLayout()
        Me.SuspendLayout()
        '
        'ToolTip1
        '
        Me.ToolTip1.Active = True
        '
        'ActivationForm
        '
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Text = StringTable.Text012()
        Me.ClientSize = New System.Drawing.Size(427, 370)
        Me.Location = New System.Drawing.Point(3, 22)
        Me.ControlBox = False
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Font = New System.Drawing.Font(StringTable.Text006(), 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.Enabled = True
        Me.KeyPreview = False
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = True
        Me.HelpButton = False
        Me.WindowState = System.Windows.Forms.FormWindowState.Normal
        Me.Name = StringTable.Text013()
        '
        'txtActivationID
        '
        Me.txtActivationID.AutoSize = False
        Me.txtActivationID.BackColor = System.Drawing.SystemColors.Control
        Me.txtActivationID.Font = New System.Drawing.Font(StringTable.Text006(), 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtActivationID.Size = New System.Drawing.Size(97, 19)
        Me.txtActivationID.Location = New System.Drawing.Point(88, 78)
        Me.txtActivationID.ReadOnly = True
        Me.txtActivationID.TabIndex = 2
        Me.txtActivationID.AcceptsReturn = True
        Me.txtActivationID.TextAlign = System.Windows.Forms.HorizontalAlignment.Left
        Me.txtActivationID.CausesValidation = True
        Me.txtActivationID.Enabled = True
        Me.txtActivationID.ForeColor = System.Drawing.SystemColors.WindowText
        Me.txtActivationID.HideSelection = True
        Me.txtActivationID.MaxLength = 0
        Me.txtActivationID.Cursor = System.Windows.Forms.Cursors.IBeam
        Me.txtActivationID.Multiline = False
        Me.txtActivationID.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.txtActivationID.ScrollBars = System.Windows.Forms.ScrollBars.None
        Me.txtActivationID.TabStop = True
        Me.txtActivationID.Visible = True
        Me.txtActivationID.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.txtActivationID.Name = StringTable.Text014()
        '
        'frInfo
        '
        Me.frInfo.Size = New System.Drawing.Size(417, 193)
        Me.frInfo.Location = New System.Drawing.Point(6, 120)
        Me.frInfo.TabIndex = 14
        Me.frInfo.Font = New System.Drawing.Font(StringTable.Text006(), 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.frInfo.BackColor = System.Drawing.SystemColors.Control
        Me.frInfo.Enabled = True
        Me.frInfo.ForeColor = System.Drawing.SystemColors.ControlText
        Me.frInfo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.frInfo.Visible = True
        Me.frInfo.Name = StringTable.Text015()
        '
        'cmdLicense
        '
        Me.cmdLicense.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.cmdLicense.Text = StringTable.Text016()
        Me.cmdLicense.Size = New System.Drawing.Size(113, 24)
        Me.cmdLicense.Location = New System.Drawing.Point(8, 160)
        Me.cmdLicense.TabIndex = 3
        Me.cmdLicense.Font = New System.Drawing.Font(StringTable.Text006(), 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdLicense.BackColor = System.Drawing.SystemColors.Control
        Me.cmdLicense.CausesValidation = True
        Me.cmdLicense.Enabled = True
        Me.cmdLicense.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdLicense.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdLicense.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdLicense.TabStop = True
        Me.cmdLicense.Name = StringTable.Text017()
        '
        'cmdActivateFullVersion
        '
        Me.cmdActivateFullVersion.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.cmdActivateFullVersion.BackColor = System.Drawing.SystemColors.Control
        Me.cmdActivateFullVersion.Text = StringTable.Text018()
        Me.cmdActivateFullVersion.Size = New System.Drawing.Size(113, 24)
        Me.cmdActivateFullVersion.Location = New System.Drawing.Point(296, 160)
        Me.cmdActivateFullVersion.TabIndex = 5
        Me.cmdActivateFullVersion.Font = New System.Drawing.Font(StringTable.Text006(), 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdActivateFullVersion.CausesValidation = True
        Me.cmdActivateFullVersion.Enabled = True
        Me.cmdActivateFullVersion.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdActivateFullVersion.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdActivateFullVersion.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdActivateFullVersion.TabStop = True
        Me.cmdActivateFullVersion.Name = StringTable.Text019()
        '
        'cmdPurchase
        '
        Me.cmdPurchase.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.cmdPurchase.Text = StringTable.Text020()
        Me.cmdPurchase.Size = New System.Drawing.Size(113, 24)
        Me.cmdPurchase.Location = New System.Drawing.Point(152, 160)
        Me.cmdPurchase.TabIndex = 4
        Me.cmdPurchase.Font = New System.Drawing.Font(StringTable.Text006(), 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdPurchase.BackColor = System.Drawing.SystemColors.Control
        Me.cmdPurchase.CausesValidation = True
        Me.cmdPurchase.Enabled = True
        Me.cmdPurchase.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdPurchase.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdPurchase.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdPurchase.TabStop = True
        Me.cmdPurchase.Name = StringTable.Text021()
        '
        'lblLicenseAgreement
        '
        Me.lblLicenseAgreement.Text = StringTable.Text022()
        Me.lblLicenseAgreement.Size = New System.Drawing.Size(401, 137)
        Me.lblLicenseAgreement.Location = New System.Drawing.Point(8, 16)
        Me.lblLicenseAgreement.TabIndex = 15
        Me.lblLicenseAgreement.Font = New System.Drawing.Font(StringTable.Text006(), 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLicenseAgreement.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.lblLicenseAgreement.BackColor = System.Drawing.Color.Transparent
        Me.lblLicenseAgreement.Enabled = True
        Me.lblLicenseAgreement.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblLicenseAgreement.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblLicenseAgreement.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblLicenseAgreement.UseMnemonic = True
        Me.lblLicenseAgreement.Visible = True
        Me.lblLicenseAgreement.AutoSize = False
        Me.lblLicenseAgreement.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lblLicenseAgreement.Name = StringTable.Text022()
        '
        'pbLogo
        '
        Me.pbLogo.ForeColor = System.Drawing.SystemColors.WindowText
        Me.pbLogo.Size = New System.Drawing.Size(67, 67)
        Me.pbLogo.Location = New System.Drawing.Point(8, 8)
        Me.pbLogo.Image = CType(resources.GetObject(StringTable.Text023()), System.Drawing.Image)
        Me.pbLogo.TabIndex = 13
        Me.pbLogo.Font = New System.Drawing.Font(StringTable.Text006(), 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pbLogo.Dock = System.Windows.Forms.DockStyle.None
        Me.pbLogo.BackColor = System.Drawing.SystemColors.Control
        Me.pbLogo.CausesValidation = True
        Me.pbLogo.Enabled = True
        Me.pbLogo.Cursor = System.Windows.Forms.Cursors.Default
        Me.pbLogo.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.pbLogo.TabStop = True
        Me.pbLogo.Visible = True
        Me.pbLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Normal
        Me.pbLogo.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.pbLogo.Name = StringTable.Text024()
        '
        'pbporvai
        '
        Me.pbporvai.Size = New System.Drawing.Size(419, 249)
        Me.pbporvai.Location = New System.Drawing.Point(449, 273)
        Me.pbporvai.TabIndex = 10
        Me.pbporvai.Font = New System.Drawing.Font(StringTable.Text006(), 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pbporvai.Dock = System.Windows.Forms.DockStyle.None
        Me.pbporvai.BackColor = System.Drawing.SystemColors.Control
        Me.pbporvai.CausesValidation = True
        Me.pbporvai.Enabled = True
        Me.pbporvai.ForeColor = System.Drawing.SystemColors.ControlText
        Me.pbporvai.Cursor = System.Windows.Forms.Cursors.Default
        Me.pbporvai.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.pbporvai.TabStop = True
        Me.pbporvai.Visible = True
        Me.pbporvai.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Normal
        Me.pbporvai.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pbporvai.Name = StringTable.Text025()
        '
        'cmdCancel
        '
        Me.cmdCancel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.cmdCancel.BackColor = System.Drawing.SystemColors.Control
        Me.CancelButton = Me.cmdCancel
        Me.cmdCancel.Text = StringTable.Text026()
        Me.cmdCancel.Size = New System.Drawing.Size(100, 29)
        Me.cmdCancel.Location = New System.Drawing.Point(328, 336)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.Font = New System.Drawing.Font(StringTable.Text006(), 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.CausesValidation = True
        Me.cmdCancel.Enabled = True
        Me.cmdCancel.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdCancel.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdCancel.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdCancel.TabStop = True
        Me.cmdCancel.Name = StringTable.Text027()
        '
        'cmdOK
        '
        Me.cmdOK.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.cmdOK.BackColor = System.Drawing.SystemColors.Control
        Me.cmdOK.Text = StringTable.Text028()
        Me.cmdOK.Size = New System.Drawing.Size(52, 30)
        Me.cmdOK.Location = New System.Drawing.Point(272, 336)
        Me.cmdOK.TabIndex = 0
        Me.cmdOK.Font = New System.Drawing.Font(StringTable.Text006(), 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOK.CausesValidation = True
        Me.cmdOK.Enabled = True
        Me.cmdOK.ForeColor = System.Drawing.SystemColors.ControlText
        Me.cmdOK.Cursor = System.Windows.Forms.Cursors.Default
        Me.cmdOK.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.cmdOK.TabStop = True
        Me.cmdOK.Name = StringTable.OkButtonName()
        '
        'lblActivationID
        '
        Me.lblActivationID.Text = StringTable.ActivationIdText()
        Me.lblActivationID.Font = New System.Drawing.Font(StringTable.Text006(), 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblActivationID.Size = New System.Drawing.Size(83, 13)
        Me.lblActivationID.Location = New System.Drawing.Point(8, 80)
        Me.lblActivationID.TabIndex = 11
        Me.lblActivationID.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.lblActivationID.BackColor = System.Drawing.Color.Transparent
        Me.lblActivationID.Enabled = True
        Me.lblActivationID.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblActivationID.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblActivationID.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblActivationID.UseMnemonic = True
        Me.lblActivationID.Visible = True
        Me.lblActivationID.AutoSize = True
        Me.lblActivationID.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lblActivationID.Name = StringTable.ActivationIdLabelName()
        '
        'lblContents
        '
        Me.lblContents.Text = StringTable.ContentsText()
        Me.lblContents.Size = New System.Drawing.Size(413, 52)
        Me.lblContents.Location = New System.Drawing.Point(8, 128)
        Me.lblContents.TabIndex = 8
        Me.lblContents.Visible = False
        Me.lblContents.Font = New System.Drawing.Font(StringTable.Text006(), 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblContents.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.lblContents.BackColor = System.Drawing.Color.Transparent
        Me.lblContents.Enabled = True
        Me.lblContents.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblContents.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblContents.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblContents.UseMnemonic = True
        Me.lblContents.AutoSize = False
        Me.lblContents.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lblContents.Name = StringTable.ContentsLabelName()
        '
        'lblTitle1
        '
        Me.lblTitle1.Text = StringTable.TitleText()
        Me.lblTitle1.Font = New System.Drawing.Font(StringTable.Text006(), 11.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle1.ForeColor = System.Drawing.Color.Black
        Me.lblTitle1.Size = New System.Drawing.Size(39, 18)
        Me.lblTitle1.Location = New System.Drawing.Point(176, 32)
        Me.lblTitle1.TabIndex = 7
        Me.lblTitle1.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.lblTitle1.BackColor = System.Drawing.Color.Transparent
        Me.lblTitle1.Enabled = True
        Me.lblTitle1.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblTitle1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblTitle1.UseMnemonic = True
        Me.lblTitle1.Visible = True
        Me.lblTitle1.AutoSize = True
        Me.lblTitle1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lblTitle1.Name = StringTable.Title1LabelName()
        '
        'lblCopyright
        '
        Me.lblCopyright.Text = StringTable.CopyrightText()
        Me.lblCopyright.Size = New System.Drawing.Size(205, 13)
        Me.lblCopyright.Location = New System.Drawing.Point(16, 328)
        Me.lblCopyright.TabIndex = 6
        Me.lblCopyright.Font = New System.Drawing.Font(StringTable.Text006(), 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCopyright.TextAlign = System.Drawing.ContentAlignment.TopLeft
        Me.lblCopyright.BackColor = System.Drawing.Color.Transparent
        Me.lblCopyright.Enabled = True
        Me.lblCopyright.ForeColor = System.Drawing.SystemColors.ControlText
        Me.lblCopyright.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblCopyright.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCopyright.UseMnemonic = True
        Me.lblCopyright.Visible = True
        Me.lblCopyright.AutoSize = True
        Me.lblCopyright.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lblCopyright.Name = StringTable.CopyrightLabelName()
        '
        'lblTitle2
        '
        Me.lblTitle2.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblTitle2.Text = StringTable.TitleText()
        Me.lblTitle2.Font = New System.Drawing.Font(StringTable.TitleFontName(), 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle2.ForeColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.lblTitle2.Size = New System.Drawing.Size(67, 26)
        Me.lblTitle2.Location = New System.Drawing.Point(177, 47)
        Me.lblTitle2.TabIndex = 9
        Me.lblTitle2.Visible = False
        Me.lblTitle2.BackColor = System.Drawing.Color.Transparent
        Me.lblTitle2.Enabled = True
        Me.lblTitle2.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblTitle2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblTitle2.UseMnemonic = True
        Me.lblTitle2.AutoSize = True
        Me.lblTitle2.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lblTitle2.Name = StringTable.Title2LabelName()
        '
        'lblTitle3
        '
        Me.lblTitle3.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblTitle3.Text = StringTable.TitleText()
        Me.lblTitle3.Font = New System.Drawing.Font(StringTable.TitleFontName(), 18.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTitle3.ForeColor = System.Drawing.Color.White
        Me.lblTitle3.Size = New System.Drawing.Size(67, 26)
        Me.lblTitle3.Location = New System.Drawing.Point(181, 75)
        Me.lblTitle3.TabIndex = 12
        Me.lblTitle3.Visible = False
        Me.lblTitle3.BackColor = System.Drawing.Color.Transparent
        Me.lblTitle3.Enabled = True
        Me.lblTitle3.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblTitle3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblTitle3.UseMnemonic = True
        Me.lblTitle3.AutoSize = True
        Me.lblTitle3.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.lblTitle3.Name = StringTable.Title3LabelName()
        '
        'shpBox
        '
        Me.shpBox.Size = New System.Drawing.Size(346, 82)
        Me.shpBox.Location = New System.Drawing.Point(304, 24)
        Me.shpBox.Visible = False
        Me.shpBox.BackColor = System.Drawing.Color.Transparent
        Me.shpBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.shpBox.Name = StringTable.BoxLabelName()
        Me.Controls.Add(Me.txtActivationID)
        Me.Controls.Add(Me.frInfo)
        Me.Controls.Add(Me.pbLogo)
        Me.Controls.Add(Me.pbporvai)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.lblActivationID)
        Me.Controls.Add(Me.lblContents)
        Me.Controls.Add(Me.lblTitle1)
        Me.Controls.Add(Me.lblCopyright)
        Me.Controls.Add(Me.lblTitle2)
        Me.Controls.Add(Me.lblTitle3)
        Me.Controls.Add(Me.shpBox)
        Me.frInfo.Controls.Add(Me.cmdLicense)
        Me.frInfo.Controls.Add(Me.cmdActivateFullVersion)
        Me.frInfo.Controls.Add(Me.cmdPurchase)
        Me.frInfo.Controls.Add(Me.lblLicenseAgreement)
        Me.frInfo.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
End Namespace
