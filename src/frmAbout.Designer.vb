<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAbout
    Inherits System.Windows.Forms.Form

    'Form reemplaza a Dispose para limpiar la lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal Disposing As Boolean)
        If Disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(Disposing)
    End Sub

    'Requerido por el Diseñador de Windows Forms
    Private components As System.ComponentModel.IContainer
    Public ToolTip1 As System.Windows.Forms.ToolTip
    Public WithEvents lblAppPackageVersion As System.Windows.Forms.Label
    Public WithEvents lblAppVersion As System.Windows.Forms.Label
    Public WithEvents lblDisclaimer3 As System.Windows.Forms.Label
    Public WithEvents lblDisclaimer1 As System.Windows.Forms.Label
    Public WithEvents imgAbout As System.Windows.Forms.PictureBox
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAbout))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.imgAbout = New System.Windows.Forms.PictureBox()
        Me.pnlMain = New System.Windows.Forms.Panel()
        Me.tlpMain = New System.Windows.Forms.TableLayoutPanel()
        Me.lblDisclaimer1 = New System.Windows.Forms.Label()
        Me.lblDisclaimer2 = New System.Windows.Forms.Label()
        Me.lblDisclaimer3 = New System.Windows.Forms.Label()
        Me.lblAppPackageVersion = New System.Windows.Forms.Label()
        Me.lblSupportURL = New System.Windows.Forms.LinkLabel()
        Me.lblProductInfo = New System.Windows.Forms.LinkLabel()
        Me.lblCopyRight = New System.Windows.Forms.Label()
        Me.lblFramework = New System.Windows.Forms.Label()
        Me.lblAppPackage = New System.Windows.Forms.Label()
        Me.lblURL = New System.Windows.Forms.LinkLabel()
        Me.lblAppVersion = New System.Windows.Forms.Label()
        CType(Me.imgAbout, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.imgAbout.SuspendLayout()
        Me.pnlMain.SuspendLayout()
        Me.tlpMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'imgAbout
        '
        Me.imgAbout.Controls.Add(Me.pnlMain)
        Me.imgAbout.Cursor = System.Windows.Forms.Cursors.Default
        Me.imgAbout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.imgAbout.Image = Global.Calrevel.Common.My.Resources.Resources.SplashScreen_WithBox_650x340
        Me.imgAbout.Location = New System.Drawing.Point(0, 0)
        Me.imgAbout.Name = "imgAbout"
        Me.imgAbout.Size = New System.Drawing.Size(652, 342)
        Me.imgAbout.SizeMode = System.Windows.Forms.PictureBoxSizeMode.CenterImage
        Me.imgAbout.TabIndex = 15
        Me.imgAbout.TabStop = False
        '
        'pnlMain
        '
        Me.pnlMain.BackColor = System.Drawing.Color.Transparent
        Me.pnlMain.Controls.Add(Me.tlpMain)
        Me.pnlMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMain.Location = New System.Drawing.Point(0, 0)
        Me.pnlMain.Name = "pnlMain"
        Me.pnlMain.Size = New System.Drawing.Size(652, 342)
        Me.pnlMain.TabIndex = 16
        '
        'tlpMain
        '
        Me.tlpMain.ColumnCount = 5
        Me.tlpMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlpMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.tlpMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tlpMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 144.0!))
        Me.tlpMain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlpMain.Controls.Add(Me.lblDisclaimer1, 1, 6)
        Me.tlpMain.Controls.Add(Me.lblDisclaimer2, 1, 8)
        Me.tlpMain.Controls.Add(Me.lblDisclaimer3, 1, 10)
        Me.tlpMain.Controls.Add(Me.lblAppPackageVersion, 2, 1)
        Me.tlpMain.Controls.Add(Me.lblSupportURL, 1, 3)
        Me.tlpMain.Controls.Add(Me.lblProductInfo, 1, 4)
        Me.tlpMain.Controls.Add(Me.lblCopyRight, 1, 14)
        Me.tlpMain.Controls.Add(Me.lblFramework, 1, 2)
        Me.tlpMain.Controls.Add(Me.lblAppPackage, 1, 1)
        Me.tlpMain.Controls.Add(Me.lblURL, 3, 14)
        Me.tlpMain.Controls.Add(Me.lblAppVersion, 2, 2)
        Me.tlpMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tlpMain.Location = New System.Drawing.Point(0, 0)
        Me.tlpMain.Name = "tlpMain"
        Me.tlpMain.RowCount = 15
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 14.0!))
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 23.0!))
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 17.0!))
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 25.0!))
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.tlpMain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 13.0!))
        Me.tlpMain.Size = New System.Drawing.Size(652, 342)
        Me.tlpMain.TabIndex = 15
        '
        'lblDisclaimer1
        '
        Me.lblDisclaimer1.AutoSize = True
        Me.lblDisclaimer1.BackColor = System.Drawing.Color.Transparent
        Me.tlpMain.SetColumnSpan(Me.lblDisclaimer1, 3)
        Me.lblDisclaimer1.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDisclaimer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblDisclaimer1.ForeColor = System.Drawing.Color.White
        Me.lblDisclaimer1.Location = New System.Drawing.Point(25, 131)
        Me.lblDisclaimer1.Margin = New System.Windows.Forms.Padding(5)
        Me.lblDisclaimer1.Name = "lblDisclaimer1"
        Me.lblDisclaimer1.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tlpMain.SetRowSpan(Me.lblDisclaimer1, 2)
        Me.lblDisclaimer1.Size = New System.Drawing.Size(602, 13)
        Me.lblDisclaimer1.TabIndex = 9
        Me.lblDisclaimer1.Text = "Disclaimer 1"
        '
        'lblDisclaimer2
        '
        Me.lblDisclaimer2.AutoSize = True
        Me.lblDisclaimer2.BackColor = System.Drawing.Color.Transparent
        Me.tlpMain.SetColumnSpan(Me.lblDisclaimer2, 3)
        Me.lblDisclaimer2.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDisclaimer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblDisclaimer2.ForeColor = System.Drawing.Color.White
        Me.lblDisclaimer2.Location = New System.Drawing.Point(25, 154)
        Me.lblDisclaimer2.Margin = New System.Windows.Forms.Padding(5)
        Me.lblDisclaimer2.Name = "lblDisclaimer2"
        Me.lblDisclaimer2.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tlpMain.SetRowSpan(Me.lblDisclaimer2, 2)
        Me.lblDisclaimer2.Size = New System.Drawing.Size(602, 13)
        Me.lblDisclaimer2.TabIndex = 10
        Me.lblDisclaimer2.Text = "Disclaimer 2"
        '
        'lblDisclaimer3
        '
        Me.lblDisclaimer3.AutoSize = True
        Me.lblDisclaimer3.BackColor = System.Drawing.Color.Transparent
        Me.tlpMain.SetColumnSpan(Me.lblDisclaimer3, 3)
        Me.lblDisclaimer3.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblDisclaimer3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblDisclaimer3.ForeColor = System.Drawing.Color.White
        Me.lblDisclaimer3.Location = New System.Drawing.Point(25, 177)
        Me.lblDisclaimer3.Margin = New System.Windows.Forms.Padding(5)
        Me.lblDisclaimer3.Name = "lblDisclaimer3"
        Me.lblDisclaimer3.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.tlpMain.SetRowSpan(Me.lblDisclaimer3, 3)
        Me.lblDisclaimer3.Size = New System.Drawing.Size(602, 55)
        Me.lblDisclaimer3.TabIndex = 11
        Me.lblDisclaimer3.Text = "Disclaimer 3"
        '
        'lblAppPackageVersion
        '
        Me.lblAppPackageVersion.AutoSize = True
        Me.lblAppPackageVersion.BackColor = System.Drawing.Color.Transparent
        Me.lblAppPackageVersion.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblAppPackageVersion.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblAppPackageVersion.Font = New System.Drawing.Font("Segoe UI", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAppPackageVersion.ForeColor = System.Drawing.Color.OrangeRed
        Me.lblAppPackageVersion.Location = New System.Drawing.Point(154, 20)
        Me.lblAppPackageVersion.Margin = New System.Windows.Forms.Padding(0)
        Me.lblAppPackageVersion.Name = "lblAppPackageVersion"
        Me.lblAppPackageVersion.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblAppPackageVersion.Size = New System.Drawing.Size(334, 30)
        Me.lblAppPackageVersion.TabIndex = 1
        Me.lblAppPackageVersion.Text = "X.XX"
        '
        'lblSupportURL
        '
        Me.lblSupportURL.ActiveLinkColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(167, Byte), Integer))
        Me.lblSupportURL.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblSupportURL.AutoSize = True
        Me.lblSupportURL.BackColor = System.Drawing.Color.Transparent
        Me.lblSupportURL.DisabledLinkColor = System.Drawing.Color.Gray
        Me.lblSupportURL.LinkColor = System.Drawing.Color.White
        Me.lblSupportURL.Location = New System.Drawing.Point(23, 73)
        Me.lblSupportURL.Margin = New System.Windows.Forms.Padding(3, 10, 0, 0)
        Me.lblSupportURL.Name = "lblSupportURL"
        Me.lblSupportURL.Size = New System.Drawing.Size(99, 13)
        Me.lblSupportURL.TabIndex = 8
        Me.lblSupportURL.TabStop = True
        Me.lblSupportURL.Text = "Calrevel Support Site"
        '
        'lblProductInfo
        '
        Me.lblProductInfo.ActiveLinkColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(167, Byte), Integer))
        Me.lblProductInfo.Anchor = System.Windows.Forms.AnchorStyles.Left
        Me.lblProductInfo.AutoSize = True
        Me.lblProductInfo.BackColor = System.Drawing.Color.Transparent
        Me.lblProductInfo.DisabledLinkColor = System.Drawing.Color.Gray
        Me.lblProductInfo.LinkColor = System.Drawing.Color.White
        Me.lblProductInfo.Location = New System.Drawing.Point(23, 92)
        Me.lblProductInfo.Margin = New System.Windows.Forms.Padding(3, 5, 0, 5)
        Me.lblProductInfo.Name = "lblProductInfo"
        Me.lblProductInfo.Size = New System.Drawing.Size(111, 13)
        Me.lblProductInfo.TabIndex = 0
        Me.lblProductInfo.TabStop = True
        Me.lblProductInfo.Text = "Product Information"
        '
        'lblCopyRight
        '
        Me.lblCopyRight.AutoSize = True
        Me.lblCopyRight.BackColor = System.Drawing.Color.Transparent
        Me.tlpMain.SetColumnSpan(Me.lblCopyRight, 2)
        Me.lblCopyRight.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblCopyRight.ForeColor = System.Drawing.Color.White
        Me.lblCopyRight.Location = New System.Drawing.Point(25, 264)
        Me.lblCopyRight.Margin = New System.Windows.Forms.Padding(5)
        Me.lblCopyRight.Name = "lblCopyRight"
        Me.lblCopyRight.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblCopyRight.Size = New System.Drawing.Size(81, 13)
        Me.lblCopyRight.TabIndex = 4
        Me.lblCopyRight.Text = "Copyright Text"
        '
        'lblFramework
        '
        Me.lblFramework.AutoSize = True
        Me.lblFramework.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblFramework.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFramework.ForeColor = System.Drawing.Color.White
        Me.lblFramework.Location = New System.Drawing.Point(23, 50)
        Me.lblFramework.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.lblFramework.Name = "lblFramework"
        Me.lblFramework.Size = New System.Drawing.Size(131, 13)
        Me.lblFramework.TabIndex = 12
        Me.lblFramework.Text = "Framework"
        '
        'lblAppPackage
        '
        Me.lblAppPackage.AutoSize = True
        Me.lblAppPackage.Font = New System.Drawing.Font("Segoe UI", 15.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAppPackage.ForeColor = System.Drawing.Color.White
        Me.lblAppPackage.Location = New System.Drawing.Point(20, 20)
        Me.lblAppPackage.Margin = New System.Windows.Forms.Padding(0)
        Me.lblAppPackage.Name = "lblAppPackage"
        Me.lblAppPackage.Size = New System.Drawing.Size(134, 30)
        Me.lblAppPackage.TabIndex = 4
        Me.lblAppPackage.Text = "AppPackage"
        '
        'lblURL
        '
        Me.lblURL.ActiveLinkColor = System.Drawing.Color.FromArgb(CType(CType(26, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(167, Byte), Integer))
        Me.lblURL.AutoSize = True
        Me.lblURL.BackColor = System.Drawing.Color.Transparent
        Me.lblURL.DisabledLinkColor = System.Drawing.Color.Gray
        Me.lblURL.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblURL.LinkColor = System.Drawing.Color.White
        Me.lblURL.Location = New System.Drawing.Point(493, 264)
        Me.lblURL.Margin = New System.Windows.Forms.Padding(5)
        Me.lblURL.Name = "lblURL"
        Me.lblURL.Size = New System.Drawing.Size(134, 13)
        Me.lblURL.TabIndex = 6
        Me.lblURL.TabStop = True
        Me.lblURL.Text = "www.supplier.example"
        Me.lblURL.TextAlign = System.Drawing.ContentAlignment.TopRight
        '
        'lblAppVersion
        '
        Me.lblAppVersion.AutoSize = True
        Me.lblAppVersion.BackColor = System.Drawing.Color.Transparent
        Me.lblAppVersion.Cursor = System.Windows.Forms.Cursors.Default
        Me.lblAppVersion.Font = New System.Drawing.Font("Segoe UI", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblAppVersion.ForeColor = System.Drawing.Color.OrangeRed
        Me.lblAppVersion.Location = New System.Drawing.Point(154, 50)
        Me.lblAppVersion.Margin = New System.Windows.Forms.Padding(0)
        Me.lblAppVersion.Name = "lblAppVersion"
        Me.lblAppVersion.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.lblAppVersion.Size = New System.Drawing.Size(55, 13)
        Me.lblAppVersion.TabIndex = 3
        Me.lblAppVersion.Text = "XX.X.XXXX"
        '
        'frmAbout
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(652, 342)
        Me.Controls.Add(Me.imgAbout)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Segoe UI", 8.25!)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Location = New System.Drawing.Point(156, 129)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAbout"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "About Calrevel"
        CType(Me.imgAbout, System.ComponentModel.ISupportInitialize).EndInit()
        Me.imgAbout.ResumeLayout(False)
        Me.pnlMain.ResumeLayout(False)
        Me.tlpMain.ResumeLayout(False)
        Me.tlpMain.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlMain As System.Windows.Forms.Panel
    Friend WithEvents lblAppPackage As System.Windows.Forms.Label
    Friend WithEvents tlpMain As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblProductInfo As System.Windows.Forms.LinkLabel
    Friend WithEvents lblSupportURL As System.Windows.Forms.LinkLabel
    Friend WithEvents lblFramework As System.Windows.Forms.Label
    Friend WithEvents lblURL As System.Windows.Forms.LinkLabel
    Public WithEvents lblCopyRight As System.Windows.Forms.Label
    Public WithEvents lblDisclaimer2 As System.Windows.Forms.Label
End Class
