<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LoginFormNew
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(LoginFormNew))
        Me.TextUName = New System.Windows.Forms.TextBox()
        Me.TextUpass = New System.Windows.Forms.TextBox()
        Me.SignInBtn = New System.Windows.Forms.PictureBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.uLine = New System.Windows.Forms.PictureBox()
        Me.pLine = New System.Windows.Forms.PictureBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.ErrLable = New System.Windows.Forms.Label()
        Me.outlookTimer = New System.Windows.Forms.Timer(Me.components)
        CType(Me.SignInBtn, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.uLine, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pLine, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TextUName
        '
        Me.TextUName.AcceptsTab = True
        Me.TextUName.BackColor = System.Drawing.Color.FromArgb(CType(CType(247, Byte), Integer), CType(CType(247, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.TextUName.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextUName.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextUName.ForeColor = System.Drawing.Color.FromArgb(CType(CType(174, Byte), Integer), CType(CType(174, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.TextUName.Location = New System.Drawing.Point(15, 46)
        Me.TextUName.Name = "TextUName"
        Me.TextUName.Size = New System.Drawing.Size(290, 18)
        Me.TextUName.TabIndex = 0
        Me.TextUName.Text = "Email Id"
        '
        'TextUpass
        '
        Me.TextUpass.AcceptsTab = True
        Me.TextUpass.BackColor = System.Drawing.Color.FromArgb(CType(CType(247, Byte), Integer), CType(CType(247, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.TextUpass.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TextUpass.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TextUpass.ForeColor = System.Drawing.Color.FromArgb(CType(CType(174, Byte), Integer), CType(CType(174, Byte), Integer), CType(CType(174, Byte), Integer))
        Me.TextUpass.Location = New System.Drawing.Point(15, 83)
        Me.TextUpass.Name = "TextUpass"
        Me.TextUpass.Size = New System.Drawing.Size(290, 18)
        Me.TextUpass.TabIndex = 1
        Me.TextUpass.Text = "Password"
        '
        'SignInBtn
        '
        Me.SignInBtn.BackgroundImage = CType(resources.GetObject("SignInBtn.BackgroundImage"), System.Drawing.Image)
        Me.SignInBtn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.SignInBtn.Location = New System.Drawing.Point(256, 127)
        Me.SignInBtn.Name = "SignInBtn"
        Me.SignInBtn.Size = New System.Drawing.Size(48, 20)
        Me.SignInBtn.TabIndex = 12
        Me.SignInBtn.TabStop = False
        '
        'PictureBox1
        '
        Me.PictureBox1.BackgroundImage = CType(resources.GetObject("PictureBox1.BackgroundImage"), System.Drawing.Image)
        Me.PictureBox1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.PictureBox1.Location = New System.Drawing.Point(16, 124)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(67, 23)
        Me.PictureBox1.TabIndex = 13
        Me.PictureBox1.TabStop = False
        '
        'uLine
        '
        Me.uLine.BackColor = System.Drawing.Color.FromArgb(CType(CType(210, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.uLine.Location = New System.Drawing.Point(15, 64)
        Me.uLine.Name = "uLine"
        Me.uLine.Size = New System.Drawing.Size(290, 1)
        Me.uLine.TabIndex = 14
        Me.uLine.TabStop = False
        '
        'pLine
        '
        Me.pLine.BackColor = System.Drawing.Color.FromArgb(CType(CType(210, Byte), Integer), CType(CType(210, Byte), Integer), CType(CType(210, Byte), Integer))
        Me.pLine.Location = New System.Drawing.Point(15, 101)
        Me.pLine.Name = "pLine"
        Me.pLine.Size = New System.Drawing.Size(290, 1)
        Me.pLine.TabIndex = 15
        Me.pLine.TabStop = False
        '
        'Label1
        '
        Me.Label1.ForeColor = System.Drawing.Color.AliceBlue
        Me.Label1.Image = CType(resources.GetObject("Label1.Image"), System.Drawing.Image)
        Me.Label1.Location = New System.Drawing.Point(298, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(12, 12)
        Me.Label1.TabIndex = 16
        Me.Label1.Text = " "
        '
        'ErrLable
        '
        Me.ErrLable.AutoSize = True
        Me.ErrLable.BackColor = System.Drawing.Color.Transparent
        Me.ErrLable.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ErrLable.ForeColor = System.Drawing.Color.Red
        Me.ErrLable.Location = New System.Drawing.Point(79, 14)
        Me.ErrLable.Name = "ErrLable"
        Me.ErrLable.Size = New System.Drawing.Size(174, 15)
        Me.ErrLable.TabIndex = 25
        Me.ErrLable.Text = "Invalid username or password"
        Me.ErrLable.Visible = False
        '
        'outlookTimer
        '
        '
        'LoginFormNew
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(247, Byte), Integer), CType(CType(247, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(318, 158)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.SignInBtn)
        Me.Controls.Add(Me.TextUpass)
        Me.Controls.Add(Me.TextUName)
        Me.Controls.Add(Me.ErrLable)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.pLine)
        Me.Controls.Add(Me.uLine)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "LoginFormNew"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Form1"
        CType(Me.SignInBtn, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.uLine, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pLine, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TextUName As System.Windows.Forms.TextBox
    Friend WithEvents TextUpass As System.Windows.Forms.TextBox
    Friend WithEvents SignInBtn As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents uLine As System.Windows.Forms.PictureBox
    Friend WithEvents pLine As System.Windows.Forms.PictureBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ErrLable As System.Windows.Forms.Label
    Friend WithEvents outlookTimer As System.Windows.Forms.Timer

End Class
