<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UcLayer
    Inherits System.Windows.Forms.UserControl

    'UserControl はコンポーネント一覧をクリーンアップするために dispose をオーバーライドします。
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

    'Windows フォーム デザイナで必要です。
    Private components As System.ComponentModel.IContainer

    'メモ: 以下のプロシージャは Windows フォーム デザイナで必要です。
    'Windows フォーム デザイナを使用して変更できます。  
    'コード エディタを使って変更しないでください。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UcLayer))
        LAY_IC1 = New PictureBox()
        LAY_IC2 = New PictureBox()
        LAY_LA1 = New Label()
        CType(LAY_IC1, ComponentModel.ISupportInitialize).BeginInit()
        CType(LAY_IC2, ComponentModel.ISupportInitialize).BeginInit()
        SuspendLayout()
        ' 
        ' LAY_IC1
        ' 
        LAY_IC1.Image = CType(resources.GetObject("LAY_IC1.Image"), Image)
        LAY_IC1.Location = New Point(5, 3)
        LAY_IC1.Name = "LAY_IC1"
        LAY_IC1.Size = New Size(16, 16)
        LAY_IC1.TabIndex = 0
        LAY_IC1.TabStop = False
        ' 
        ' LAY_IC2
        ' 
        LAY_IC2.Image = CType(resources.GetObject("LAY_IC2.Image"), Image)
        LAY_IC2.Location = New Point(30, 3)
        LAY_IC2.Name = "LAY_IC2"
        LAY_IC2.Size = New Size(16, 16)
        LAY_IC2.TabIndex = 1
        LAY_IC2.TabStop = False
        ' 
        ' LAY_LA1
        ' 
        LAY_LA1.Location = New Point(51, 3)
        LAY_LA1.Name = "LAY_LA1"
        LAY_LA1.Size = New Size(176, 19)
        LAY_LA1.TabIndex = 2
        LAY_LA1.Text = "Label1"
        ' 
        ' UcLayer
        ' 
        AutoScaleDimensions = New SizeF(7F, 15F)
        AutoScaleMode = AutoScaleMode.Font
        BackColor = Color.White
        Controls.Add(LAY_LA1)
        Controls.Add(LAY_IC2)
        Controls.Add(LAY_IC1)
        Name = "UcLayer"
        Size = New Size(214, 23)
        CType(LAY_IC1, ComponentModel.ISupportInitialize).EndInit()
        CType(LAY_IC2, ComponentModel.ISupportInitialize).EndInit()
        ResumeLayout(False)
    End Sub
    Friend WithEvents LAY_IC1 As PictureBox
    Friend WithEvents LAY_IC2 As PictureBox
    Friend WithEvents LAY_LA1 As Label

End Class
