<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmAbout
    Inherits System.Windows.Forms.Form

    'Form 覆寫 Dispose 以清除元件清單。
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

    '為 Windows Form 設計工具的必要項
    Private components As System.ComponentModel.IContainer

    '注意: 以下為 Windows Form 設計工具所需的程序
    '可以使用 Windows Form 設計工具進行修改。
    '請不要使用程式碼編輯器進行修改。
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmAbout))
        Me.PicIco = New System.Windows.Forms.PictureBox
        Me.LabProduct = New System.Windows.Forms.Label
        Me.LabVersion = New System.Windows.Forms.Label
        Me.ButOK = New System.Windows.Forms.Button
        Me.LabMessage = New System.Windows.Forms.Label
        Me.LabMail = New System.Windows.Forms.Label
        Me.LabWeb = New System.Windows.Forms.Label
        CType(Me.PicIco, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'PicIco
        '
        Me.PicIco.Image = CType(resources.GetObject("PicIco.Image"), System.Drawing.Image)
        Me.PicIco.Location = New System.Drawing.Point(12, 9)
        Me.PicIco.Name = "PicIco"
        Me.PicIco.Size = New System.Drawing.Size(32, 32)
        Me.PicIco.TabIndex = 0
        Me.PicIco.TabStop = False
        '
        'LabProduct
        '
        Me.LabProduct.AutoSize = True
        Me.LabProduct.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold)
        Me.LabProduct.Location = New System.Drawing.Point(53, 9)
        Me.LabProduct.Name = "LabProduct"
        Me.LabProduct.Size = New System.Drawing.Size(152, 13)
        Me.LabProduct.TabIndex = 1
        Me.LabProduct.Text = "Threads Report Builder"
        '
        'LabVersion
        '
        Me.LabVersion.AutoSize = True
        Me.LabVersion.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.LabVersion.Location = New System.Drawing.Point(53, 75)
        Me.LabVersion.Name = "LabVersion"
        Me.LabVersion.Size = New System.Drawing.Size(116, 13)
        Me.LabVersion.TabIndex = 2
        Me.LabVersion.Text = "Version : 1.00.00"
        '
        'ButOK
        '
        Me.ButOK.Location = New System.Drawing.Point(156, 125)
        Me.ButOK.Name = "ButOK"
        Me.ButOK.Size = New System.Drawing.Size(96, 24)
        Me.ButOK.TabIndex = 0
        Me.ButOK.Text = "確定"
        Me.ButOK.UseVisualStyleBackColor = True
        '
        'LabMessage
        '
        Me.LabMessage.AutoSize = True
        Me.LabMessage.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.LabMessage.Location = New System.Drawing.Point(53, 97)
        Me.LabMessage.Name = "LabMessage"
        Me.LabMessage.Size = New System.Drawing.Size(170, 13)
        Me.LabMessage.TabIndex = 4
        Me.LabMessage.Text = "Register to : Test Version。"
        '
        'LabMail
        '
        Me.LabMail.AutoSize = True
        Me.LabMail.Cursor = System.Windows.Forms.Cursors.Hand
        Me.LabMail.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline)
        Me.LabMail.ForeColor = System.Drawing.Color.Blue
        Me.LabMail.Location = New System.Drawing.Point(54, 53)
        Me.LabMail.Name = "LabMail"
        Me.LabMail.Size = New System.Drawing.Size(115, 13)
        Me.LabMail.TabIndex = 9
        Me.LabMail.Text = "mail:info@vendor.example"
        '
        'LabWeb
        '
        Me.LabWeb.AutoSize = True
        Me.LabWeb.Cursor = System.Windows.Forms.Cursors.Hand
        Me.LabWeb.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Underline)
        Me.LabWeb.ForeColor = System.Drawing.Color.Blue
        Me.LabWeb.Location = New System.Drawing.Point(54, 31)
        Me.LabWeb.Name = "LabWeb"
        Me.LabWeb.Size = New System.Drawing.Size(169, 13)
        Me.LabWeb.TabIndex = 8
        Me.LabWeb.Text = "WebSite : http://www.vendor.example"
        '
        'frmAbout
        '
        Me.AcceptButton = Me.ButOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(264, 159)
        Me.ControlBox = False
        Me.Controls.Add(Me.LabMail)
        Me.Controls.Add(Me.LabWeb)
        Me.Controls.Add(Me.LabMessage)
        Me.Controls.Add(Me.ButOK)
        Me.Controls.Add(Me.LabVersion)
        Me.Controls.Add(Me.LabProduct)
        Me.Controls.Add(Me.PicIco)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmAbout"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Threads Report Builder"
        Me.TopMost = True
        CType(Me.PicIco, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PicIco As System.Windows.Forms.PictureBox
    Friend WithEvents LabProduct As System.Windows.Forms.Label
    Friend WithEvents LabVersion As System.Windows.Forms.Label
    Friend WithEvents ButOK As System.Windows.Forms.Button
    Friend WithEvents LabMessage As System.Windows.Forms.Label
    Friend WithEvents LabMail As System.Windows.Forms.Label
    Friend WithEvents LabWeb As System.Windows.Forms.Label
End Class
