<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class splitjoin
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(splitjoin))
        Me.Button2 = New System.Windows.Forms.Button()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.AgsesButton = New System.Windows.Forms.Button()
        Me.TFAbutton = New System.Windows.Forms.Button()
        Me.SMSbutton = New System.Windows.Forms.Button()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Button2
        '
        Me.Button2.BackColor = System.Drawing.Color.White
        Me.Button2.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button2.ForeColor = System.Drawing.Color.Green
        Me.Button2.Location = New System.Drawing.Point(27, 370)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(169, 28)
        Me.Button2.TabIndex = 6
        Me.Button2.Text = "Join and Decrypt"
        Me.Button2.UseVisualStyleBackColor = False
        '
        'TextBox2
        '
        Me.TextBox2.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBox2.Enabled = False
        Me.TextBox2.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBox2.Location = New System.Drawing.Point(19, 179)
        Me.TextBox2.Multiline = True
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(223, 185)
        Me.TextBox2.TabIndex = 13
        Me.TextBox2.Text = resources.GetString("TextBox2.Text")
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(25, 18)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(195, 150)
        Me.PictureBox1.TabIndex = 12
        Me.PictureBox1.TabStop = False
        '
        'AgsesButton
        '
        Me.AgsesButton.BackColor = System.Drawing.Color.White
        Me.AgsesButton.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.AgsesButton.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AgsesButton.ForeColor = System.Drawing.Color.Green
        Me.AgsesButton.Location = New System.Drawing.Point(27, 437)
        Me.AgsesButton.Name = "AgsesButton"
        Me.AgsesButton.Size = New System.Drawing.Size(169, 28)
        Me.AgsesButton.TabIndex = 17
        Me.AgsesButton.Text = "Agses Decrypt"
        Me.AgsesButton.UseVisualStyleBackColor = False
        Me.AgsesButton.Visible = False
        '
        'TFAbutton
        '
        Me.TFAbutton.BackColor = System.Drawing.Color.White
        Me.TFAbutton.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.TFAbutton.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TFAbutton.ForeColor = System.Drawing.Color.Green
        Me.TFAbutton.Location = New System.Drawing.Point(27, 436)
        Me.TFAbutton.Name = "TFAbutton"
        Me.TFAbutton.Size = New System.Drawing.Size(169, 28)
        Me.TFAbutton.TabIndex = 16
        Me.TFAbutton.Text = "TFA Decrypt"
        Me.TFAbutton.UseVisualStyleBackColor = False
        Me.TFAbutton.Visible = False
        '
        'SMSbutton
        '
        Me.SMSbutton.BackColor = System.Drawing.Color.White
        Me.SMSbutton.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.SMSbutton.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SMSbutton.ForeColor = System.Drawing.Color.Green
        Me.SMSbutton.Location = New System.Drawing.Point(27, 435)
        Me.SMSbutton.Name = "SMSbutton"
        Me.SMSbutton.Size = New System.Drawing.Size(169, 28)
        Me.SMSbutton.TabIndex = 15
        Me.SMSbutton.Text = "SMS Decrypt"
        Me.SMSbutton.UseVisualStyleBackColor = False
        Me.SMSbutton.Visible = False
        '
        'TextBox1
        '
        Me.TextBox1.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBox1.Location = New System.Drawing.Point(27, 404)
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(169, 27)
        Me.TextBox1.TabIndex = 14
        Me.TextBox1.Visible = False
        '
        'splitjoin
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.AgsesButton)
        Me.Controls.Add(Me.TFAbutton)
        Me.Controls.Add(Me.SMSbutton)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.TextBox2)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.Button2)
        Me.Name = "splitjoin"
        Me.Size = New System.Drawing.Size(254, 576)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents AgsesButton As System.Windows.Forms.Button
    Friend WithEvents TFAbutton As System.Windows.Forms.Button
    Friend WithEvents SMSbutton As System.Windows.Forms.Button
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox

End Class
