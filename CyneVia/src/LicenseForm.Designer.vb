<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LicenseForm
    Inherits System.Windows.Forms.Form

    'フォームがコンポーネントの一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナーで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナーで必要です。
    'Windows フォーム デザイナーを使用して変更できます。  
    'コード エディターを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LicenseForm))
        lblCurrentPlan = New Label()
        lblExpiry = New Label()
        btnDeactivate = New Button()
        btnActivate = New Button()
        txtLicenseKey = New TextBox()
        btn_close = New Button()
        Label1 = New Label()
        PictureBox1 = New PictureBox()
        CType(PictureBox1, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' lblCurrentPlan
        ' 
        lblCurrentPlan.AutoSize = True
        lblCurrentPlan.Location = New Point(113, 27)
        lblCurrentPlan.Name = "lblCurrentPlan"
        lblCurrentPlan.Size = New Size(41, 15)
        lblCurrentPlan.TabIndex = 0
        lblCurrentPlan.Text = "Label1"
        ' 
        ' lblExpiry
        ' 
        lblExpiry.AutoSize = True
        lblExpiry.Location = New Point(113, 76)
        lblExpiry.Name = "lblExpiry"
        lblExpiry.Size = New Size(41, 15)
        lblExpiry.TabIndex = 1
        lblExpiry.Text = "Label1"
        ' 
        ' btnDeactivate
        ' 
        btnDeactivate.ForeColor = Color.FromArgb(CByte(192), CByte(0), CByte(0))
        btnDeactivate.Location = New Point(232, 181)
        btnDeactivate.Name = "btnDeactivate"
        btnDeactivate.Size = New Size(108, 42)
        btnDeactivate.TabIndex = 2
        btnDeactivate.Text = resources.GetString("btnDeactivate.Text")
        btnDeactivate.UseVisualStyleBackColor = True
        ' 
        ' btnActivate
        ' 
        btnActivate.ForeColor = Color.Blue
        btnActivate.Location = New Point(56, 181)
        btnActivate.Name = "btnActivate"
        btnActivate.Size = New Size(108, 42)
        btnActivate.TabIndex = 3
        btnActivate.Text = resources.GetString("btnActivate.Text")
        btnActivate.UseVisualStyleBackColor = True
        ' 
        ' txtLicenseKey
        ' 
        txtLicenseKey.BorderStyle = BorderStyle.FixedSingle
        txtLicenseKey.Location = New Point(128, 126)
        txtLicenseKey.Name = "txtLicenseKey"
        txtLicenseKey.Size = New Size(242, 23)
        txtLicenseKey.TabIndex = 4
        ' 
        ' btn_close
        ' 
        btn_close.FlatStyle = FlatStyle.Flat
        btn_close.Location = New Point(146, 269)
        btn_close.Name = "btn_close"
        btn_close.Size = New Size(104, 31)
        btn_close.TabIndex = 5
        btn_close.Text = resources.GetString("btn_close.Text")
        btn_close.UseVisualStyleBackColor = True
        ' 
        ' Label1
        ' 
        Label1.AutoSize = True
        Label1.Location = New Point(29, 129)
        Label1.Name = "Label1"
        Label1.Size = New Size(93, 15)
        Label1.TabIndex = 6
        Label1.Text = resources.GetString("Label1.Text")
        ' 
        ' PictureBox1
        ' 
        PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), Image)
        PictureBox1.Location = New Point(15, 27)
        PictureBox1.Name = "PictureBox1"
        PictureBox1.Size = New Size(80, 80)
        PictureBox1.TabIndex = 7
        PictureBox1.TabStop = False
        ' 
        ' LicenseForm
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.White
        ClientSize = New Size(396, 311)
        Controls.Add(PictureBox1)
        Controls.Add(Label1)
        Controls.Add(btn_close)
        Controls.Add(txtLicenseKey)
        Controls.Add(btnActivate)
        Controls.Add(btnDeactivate)
        Controls.Add(lblExpiry)
        Controls.Add(lblCurrentPlan)
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        Name = "LicenseForm"
        ShowInTaskbar = False
        StartPosition = FormStartPosition.CenterParent
        Text = resources.GetString("$this.Text")
        CType(PictureBox1, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
        PerformLayout()
    End Sub

    Friend WithEvents lblCurrentPlan As Label
    Friend WithEvents lblExpiry As Label
    Friend WithEvents btnDeactivate As Button
    Friend WithEvents btnActivate As Button
    Friend WithEvents txtLicenseKey As TextBox
    Friend WithEvents btn_close As Button
    Friend WithEvents Label1 As Label
    Friend WithEvents PictureBox1 As PictureBox
End Class
