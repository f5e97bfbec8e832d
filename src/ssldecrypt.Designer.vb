<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ssldecrypt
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ssldecrypt))
        Me.Button2 = New System.Windows.Forms.Button()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.TextBox2 = New System.Windows.Forms.TextBox()
        Me.SMSbutton = New System.Windows.Forms.Button()
        Me.TFAbutton = New System.Windows.Forms.Button()
        Me.AgsesButton = New System.Windows.Forms.Button()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Button2
        '
        Me.Button2.BackColor = System.Drawing.Color.White
        Me.Button2.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.Button2.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Button2.ForeColor = System.Drawing.Color.Navy
        Me.Button2.Location = New System.Drawing.Point(18, 384)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(169, 28)
        Me.Button2.TabIndex = 6
        Me.Button2.Text = "Decrypt"
        Me.Button2.UseVisualStyleBackColor = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(6, 40)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(195, 150)
        Me.PictureBox1.TabIndex = 7
        Me.PictureBox1.TabStop = False
        '
        'TextBox1
        '
        Me.TextBox1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextBox1.Enabled = False
        Me.TextBox1.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBox1.Location = New System.Drawing.Point(6, 216)
        Me.TextBox1.Multiline = True
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New System.Drawing.Size(195, 160)
        Me.TextBox1.TabIndex = 8
        Me.TextBox1.Text = "You Have received AlroRia Encrypted Email, Please click on the button below to c" &
    "onnect to KDM server, get the password using secure SSL connection and Decrypt y" &
    "our message."
        '
        'TextBox2
        '
        Me.TextBox2.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextBox2.Location = New System.Drawing.Point(18, 429)
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New System.Drawing.Size(169, 27)
        Me.TextBox2.TabIndex = 9
        Me.TextBox2.Visible = False
        '
        'SMSbutton
        '
        Me.SMSbutton.BackColor = System.Drawing.Color.White
        Me.SMSbutton.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.SMSbutton.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.SMSbutton.ForeColor = System.Drawing.Color.Green
        Me.SMSbutton.Location = New System.Drawing.Point(18, 462)
        Me.SMSbutton.Name = "SMSbutton"
        Me.SMSbutton.Size = New System.Drawing.Size(169, 28)
        Me.SMSbutton.TabIndex = 10
        Me.SMSbutton.Text = "SMS Decrypt"
        Me.SMSbutton.UseVisualStyleBackColor = False
        Me.SMSbutton.Visible = False
        '
        'TFAbutton
        '
        Me.TFAbutton.BackColor = System.Drawing.Color.White
        Me.TFAbutton.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.TFAbutton.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TFAbutton.ForeColor = System.Drawing.Color.Green
        Me.TFAbutton.Location = New System.Drawing.Point(18, 463)
        Me.TFAbutton.Name = "TFAbutton"
        Me.TFAbutton.Size = New System.Drawing.Size(169, 28)
        Me.TFAbutton.TabIndex = 11
        Me.TFAbutton.Text = "TFA Decrypt"
        Me.TFAbutton.UseVisualStyleBackColor = False
        Me.TFAbutton.Visible = False
        '
        'AgsesButton
        '
        Me.AgsesButton.BackColor = System.Drawing.Color.White
        Me.AgsesButton.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.AgsesButton.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AgsesButton.ForeColor = System.Drawing.Color.Navy
        Me.AgsesButton.Location = New System.Drawing.Point(18, 464)
        Me.AgsesButton.Name = "AgsesButton"
        Me.AgsesButton.Size = New System.Drawing.Size(169, 28)
        Me.AgsesButton.TabIndex = 12
        Me.AgsesButton.Text = "Agses Decrypt"
        Me.AgsesButton.UseVisualStyleBackColor = False
        Me.AgsesButton.Visible = False
        '
        'ssldecrypt
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.Controls.Add(Me.AgsesButton)
        Me.Controls.Add(Me.TFAbutton)
        Me.Controls.Add(Me.SMSbutton)
        Me.Controls.Add(Me.TextBox2)
        Me.Controls.Add(Me.TextBox1)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.Button2)
        Me.Margin = New System.Windows.Forms.Padding(1)
        Me.Name = "ssldecrypt"
        Me.Size = New System.Drawing.Size(210, 700)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents SMSbutton As System.Windows.Forms.Button
    Friend WithEvents TFAbutton As System.Windows.Forms.Button
    Friend WithEvents AgsesButton As System.Windows.Forms.Button
End Class
