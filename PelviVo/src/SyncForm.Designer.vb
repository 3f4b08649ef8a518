<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SyncForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SyncForm))
        Me.Label1 = New System.Windows.Forms.Label()
        Me.syncLbl = New System.Windows.Forms.Label()
        Me.setLbl = New System.Windows.Forms.Label()
        Me.setLin = New System.Windows.Forms.Panel()
        Me.synLin = New System.Windows.Forms.Panel()
        Me.setPanel = New System.Windows.Forms.Panel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.RichTextBox2 = New System.Windows.Forms.RichTextBox()
        Me.NameList = New System.Windows.Forms.Panel()
        Me.RichTextBox1 = New System.Windows.Forms.RichTextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.conMd = New System.Windows.Forms.PictureBox()
        Me.calMDSelect = New System.Windows.Forms.PictureBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.ProcessImg = New System.Windows.Forms.PictureBox()
        Me.calListPanel = New System.Windows.Forms.Panel()
        Me.GrpNoData = New System.Windows.Forms.Label()
        Me.PictureBox10 = New System.Windows.Forms.PictureBox()
        Me.panel = New System.Windows.Forms.Panel()
        Me.AppCalListPanel = New System.Windows.Forms.Panel()
        Me.AppList = New System.Windows.Forms.Panel()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.GroupCalListPanel = New System.Windows.Forms.Panel()
        Me.GrpList = New System.Windows.Forms.Panel()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.AppNoData = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.bckbtn = New System.Windows.Forms.PictureBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.syncPanel = New System.Windows.Forms.Panel()
        Me.PictureBox5 = New System.Windows.Forms.PictureBox()
        Me.PictureBox4 = New System.Windows.Forms.PictureBox()
        Me.ConSyncPanel = New System.Windows.Forms.Panel()
        Me.conLt = New System.Windows.Forms.Panel()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.CalSyncPanel = New System.Windows.Forms.Panel()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.calLt = New System.Windows.Forms.Panel()
        Me.Signoutbtn = New System.Windows.Forms.PictureBox()
        Me.transSyncpanel = New System.Windows.Forms.Panel()
        Me.SyncAllbtn = New System.Windows.Forms.PictureBox()
        Me.PictureBox7 = New System.Windows.Forms.PictureBox()
        Me.PictureBox8 = New System.Windows.Forms.PictureBox()
        Me.BackgroundWorker2 = New System.ComponentModel.BackgroundWorker()
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.SyncAllBckWorker = New System.ComponentModel.BackgroundWorker()
        Me.ContactsAutoSyncWorker = New System.ComponentModel.BackgroundWorker()
        Me.AutoSync = New System.Windows.Forms.Timer(Me.components)
        Me.Timer3 = New System.Windows.Forms.Timer(Me.components)
        Me.disableSync = New System.ComponentModel.BackgroundWorker()
        Me.updateLabel = New System.Windows.Forms.Label()
        Me.updateLine = New System.Windows.Forms.Panel()
        Me.updatePanel = New System.Windows.Forms.Panel()
        Me.updProcessBar = New System.Windows.Forms.PictureBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.verNo = New System.Windows.Forms.Label()
        Me.updNews = New System.Windows.Forms.Panel()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.updateBtn = New System.Windows.Forms.Button()
        Me.version = New System.Windows.Forms.Label()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.updateExe = New System.ComponentModel.BackgroundWorker()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.PictureBox6 = New System.Windows.Forms.PictureBox()
        Me.setPanel.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.NameList.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.conMd, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.calMDSelect, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ProcessImg, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.calListPanel.SuspendLayout()
        CType(Me.PictureBox10, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.panel.SuspendLayout()
        Me.AppCalListPanel.SuspendLayout()
        Me.GroupCalListPanel.SuspendLayout()
        CType(Me.bckbtn, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.syncPanel.SuspendLayout()
        CType(Me.PictureBox5, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ConSyncPanel.SuspendLayout()
        Me.conLt.SuspendLayout()
        Me.CalSyncPanel.SuspendLayout()
        CType(Me.Signoutbtn, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.transSyncpanel.SuspendLayout()
        CType(Me.SyncAllbtn, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox7, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox8, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.updatePanel.SuspendLayout()
        CType(Me.updProcessBar, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.updNews.SuspendLayout()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel4.SuspendLayout()
        CType(Me.PictureBox6, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.ForeColor = System.Drawing.Color.AliceBlue
        Me.Label1.Image = CType(resources.GetObject("Label1.Image"), System.Drawing.Image)
        Me.Label1.Location = New System.Drawing.Point(376, 11)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(12, 12)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = " "
        '
        'syncLbl
        '
        Me.syncLbl.BackColor = System.Drawing.Color.Transparent
        Me.syncLbl.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.syncLbl.ForeColor = System.Drawing.Color.Black
        Me.syncLbl.Location = New System.Drawing.Point(13, 9)
        Me.syncLbl.Name = "syncLbl"
        Me.syncLbl.Size = New System.Drawing.Size(93, 18)
        Me.syncLbl.TabIndex = 1
        Me.syncLbl.Text = "Synchronize"
        '
        'setLbl
        '
        Me.setLbl.AutoSize = True
        Me.setLbl.BackColor = System.Drawing.Color.Transparent
        Me.setLbl.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.setLbl.ForeColor = System.Drawing.Color.Black
        Me.setLbl.Location = New System.Drawing.Point(135, 9)
        Me.setLbl.Name = "setLbl"
        Me.setLbl.Size = New System.Drawing.Size(61, 17)
        Me.setLbl.TabIndex = 2
        Me.setLbl.Text = "Settings"
        '
        'setLin
        '
        Me.setLin.BackColor = System.Drawing.Color.Black
        Me.setLin.Location = New System.Drawing.Point(138, 29)
        Me.setLin.Name = "setLin"
        Me.setLin.Size = New System.Drawing.Size(55, 1)
        Me.setLin.TabIndex = 3
        '
        'synLin
        '
        Me.synLin.BackColor = System.Drawing.Color.Black
        Me.synLin.Location = New System.Drawing.Point(16, 29)
        Me.synLin.Name = "synLin"
        Me.synLin.Size = New System.Drawing.Size(84, 1)
        Me.synLin.TabIndex = 4
        '
        'setPanel
        '
        Me.setPanel.BackColor = System.Drawing.Color.White
        Me.setPanel.Controls.Add(Me.Panel2)
        Me.setPanel.Controls.Add(Me.NameList)
        Me.setPanel.Controls.Add(Me.PictureBox2)
        Me.setPanel.Controls.Add(Me.conMd)
        Me.setPanel.Controls.Add(Me.calMDSelect)
        Me.setPanel.Controls.Add(Me.Label4)
        Me.setPanel.Controls.Add(Me.PictureBox1)
        Me.setPanel.Controls.Add(Me.Label2)
        Me.setPanel.Location = New System.Drawing.Point(2, 31)
        Me.setPanel.Margin = New System.Windows.Forms.Padding(0)
        Me.setPanel.Name = "setPanel"
        Me.setPanel.Size = New System.Drawing.Size(394, 424)
        Me.setPanel.TabIndex = 5
        Me.setPanel.Visible = False
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.RichTextBox2)
        Me.Panel2.Location = New System.Drawing.Point(42, 160)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(336, 60)
        Me.Panel2.TabIndex = 21
        Me.Panel2.Visible = False
        '
        'RichTextBox2
        '
        Me.RichTextBox2.BackColor = System.Drawing.Color.White
        Me.RichTextBox2.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.RichTextBox2.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.RichTextBox2.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RichTextBox2.Location = New System.Drawing.Point(5, 5)
        Me.RichTextBox2.Name = "RichTextBox2"
        Me.RichTextBox2.ReadOnly = True
        Me.RichTextBox2.Size = New System.Drawing.Size(307, 39)
        Me.RichTextBox2.TabIndex = 24
        Me.RichTextBox2.Text = "Synchronize your personal and organizational contacts"
        '
        'NameList
        '
        Me.NameList.Controls.Add(Me.RichTextBox1)
        Me.NameList.Controls.Add(Me.Label7)
        Me.NameList.Location = New System.Drawing.Point(42, 50)
        Me.NameList.Name = "NameList"
        Me.NameList.Size = New System.Drawing.Size(340, 68)
        Me.NameList.TabIndex = 20
        Me.NameList.Visible = False
        '
        'RichTextBox1
        '
        Me.RichTextBox1.BackColor = System.Drawing.Color.White
        Me.RichTextBox1.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.RichTextBox1.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.RichTextBox1.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RichTextBox1.Location = New System.Drawing.Point(5, 4)
        Me.RichTextBox1.Name = "RichTextBox1"
        Me.RichTextBox1.ReadOnly = True
        Me.RichTextBox1.Size = New System.Drawing.Size(320, 34)
        Me.RichTextBox1.TabIndex = 23
        Me.RichTextBox1.Text = "Synchronize events of your own calendars, Group Calendars and App Calendars."
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.BackColor = System.Drawing.Color.Transparent
        Me.Label7.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(188, Byte), Integer), CType(CType(212, Byte), Integer))
        Me.Label7.Location = New System.Drawing.Point(4, 41)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(84, 14)
        Me.Label7.TabIndex = 19
        Me.Label7.Text = "configure group"
        Me.Label7.Visible = False
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = CType(resources.GetObject("PictureBox2.Image"), System.Drawing.Image)
        Me.PictureBox2.Location = New System.Drawing.Point(10, 134)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(26, 26)
        Me.PictureBox2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox2.TabIndex = 18
        Me.PictureBox2.TabStop = False
        '
        'conMd
        '
        Me.conMd.BackgroundImage = CType(resources.GetObject("conMd.BackgroundImage"), System.Drawing.Image)
        Me.conMd.Location = New System.Drawing.Point(353, 143)
        Me.conMd.Name = "conMd"
        Me.conMd.Size = New System.Drawing.Size(29, 16)
        Me.conMd.TabIndex = 12
        Me.conMd.TabStop = False
        Me.conMd.Tag = "True"
        '
        'calMDSelect
        '
        Me.calMDSelect.BackgroundImage = CType(resources.GetObject("calMDSelect.BackgroundImage"), System.Drawing.Image)
        Me.calMDSelect.Location = New System.Drawing.Point(353, 33)
        Me.calMDSelect.Name = "calMDSelect"
        Me.calMDSelect.Size = New System.Drawing.Size(29, 16)
        Me.calMDSelect.TabIndex = 12
        Me.calMDSelect.TabStop = False
        Me.calMDSelect.Tag = "True"
        '
        'Label4
        '
        Me.Label4.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.ForeColor = System.Drawing.Color.Black
        Me.Label4.Location = New System.Drawing.Point(45, 139)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(64, 15)
        Me.Label4.TabIndex = 17
        Me.Label4.Text = "Contacts"
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(10, 25)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(26, 26)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 16
        Me.PictureBox1.TabStop = False
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.Black
        Me.Label2.Location = New System.Drawing.Point(44, 28)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(74, 15)
        Me.Label2.TabIndex = 15
        Me.Label2.Text = "Calendar"
        '
        'ProcessImg
        '
        Me.ProcessImg.BackColor = System.Drawing.Color.Transparent
        Me.ProcessImg.Image = CType(resources.GetObject("ProcessImg.Image"), System.Drawing.Image)
        Me.ProcessImg.Location = New System.Drawing.Point(191, 523)
        Me.ProcessImg.Name = "ProcessImg"
        Me.ProcessImg.Size = New System.Drawing.Size(100, 18)
        Me.ProcessImg.TabIndex = 14
        Me.ProcessImg.TabStop = False
        '
        'calListPanel
        '
        Me.calListPanel.BackColor = System.Drawing.Color.Transparent
        Me.calListPanel.BackgroundImage = CType(resources.GetObject("calListPanel.BackgroundImage"), System.Drawing.Image)
        Me.calListPanel.Controls.Add(Me.GrpNoData)
        Me.calListPanel.Controls.Add(Me.PictureBox10)
        Me.calListPanel.Controls.Add(Me.panel)
        Me.calListPanel.Controls.Add(Me.AppNoData)
        Me.calListPanel.Controls.Add(Me.Label6)
        Me.calListPanel.Controls.Add(Me.bckbtn)
        Me.calListPanel.Controls.Add(Me.Label3)
        Me.calListPanel.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.calListPanel.Location = New System.Drawing.Point(814, 0)
        Me.calListPanel.Margin = New System.Windows.Forms.Padding(0)
        Me.calListPanel.Name = "calListPanel"
        Me.calListPanel.Size = New System.Drawing.Size(398, 498)
        Me.calListPanel.TabIndex = 6
        Me.calListPanel.Visible = False
        '
        'GrpNoData
        '
        Me.GrpNoData.AutoSize = True
        Me.GrpNoData.BackColor = System.Drawing.Color.Transparent
        Me.GrpNoData.Font = New System.Drawing.Font("Lucida Sans", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GrpNoData.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.GrpNoData.Location = New System.Drawing.Point(167, 474)
        Me.GrpNoData.Name = "GrpNoData"
        Me.GrpNoData.Size = New System.Drawing.Size(116, 14)
        Me.GrpNoData.TabIndex = 18
        Me.GrpNoData.Text = "-- NO DATA FOUND --"
        Me.GrpNoData.Visible = False
        '
        'PictureBox10
        '
        Me.PictureBox10.BackgroundImage = CType(resources.GetObject("PictureBox10.BackgroundImage"), System.Drawing.Image)
        Me.PictureBox10.Location = New System.Drawing.Point(329, 468)
        Me.PictureBox10.Name = "PictureBox10"
        Me.PictureBox10.Size = New System.Drawing.Size(56, 20)
        Me.PictureBox10.TabIndex = 12
        Me.PictureBox10.TabStop = False
        '
        'panel
        '
        Me.panel.AutoScroll = True
        Me.panel.Controls.Add(Me.AppCalListPanel)
        Me.panel.Controls.Add(Me.GroupCalListPanel)
        Me.panel.Location = New System.Drawing.Point(2, 31)
        Me.panel.Name = "panel"
        Me.panel.Size = New System.Drawing.Size(394, 424)
        Me.panel.TabIndex = 9
        '
        'AppCalListPanel
        '
        Me.AppCalListPanel.Controls.Add(Me.AppList)
        Me.AppCalListPanel.Controls.Add(Me.Label8)
        Me.AppCalListPanel.Location = New System.Drawing.Point(15, 11)
        Me.AppCalListPanel.Name = "AppCalListPanel"
        Me.AppCalListPanel.Size = New System.Drawing.Size(360, 35)
        Me.AppCalListPanel.TabIndex = 11
        '
        'AppList
        '
        Me.AppList.Location = New System.Drawing.Point(5, 19)
        Me.AppList.Name = "AppList"
        Me.AppList.Size = New System.Drawing.Size(340, 2)
        Me.AppList.TabIndex = 14
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.Color.Silver
        Me.Label8.Location = New System.Drawing.Point(2, 1)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(86, 16)
        Me.Label8.TabIndex = 13
        Me.Label8.Text = "App Calendar"
        '
        'GroupCalListPanel
        '
        Me.GroupCalListPanel.Controls.Add(Me.GrpList)
        Me.GroupCalListPanel.Controls.Add(Me.Label10)
        Me.GroupCalListPanel.Location = New System.Drawing.Point(15, 57)
        Me.GroupCalListPanel.Name = "GroupCalListPanel"
        Me.GroupCalListPanel.Size = New System.Drawing.Size(360, 35)
        Me.GroupCalListPanel.TabIndex = 10
        '
        'GrpList
        '
        Me.GrpList.Location = New System.Drawing.Point(5, 18)
        Me.GrpList.Name = "GrpList"
        Me.GrpList.Size = New System.Drawing.Size(340, 9)
        Me.GrpList.TabIndex = 15
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.ForeColor = System.Drawing.Color.Silver
        Me.Label10.Location = New System.Drawing.Point(1, 1)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(98, 16)
        Me.Label10.TabIndex = 13
        Me.Label10.Text = "Group Calendar"
        '
        'AppNoData
        '
        Me.AppNoData.AutoSize = True
        Me.AppNoData.BackColor = System.Drawing.Color.Transparent
        Me.AppNoData.Font = New System.Drawing.Font("Lucida Sans", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.AppNoData.ForeColor = System.Drawing.SystemColors.ActiveCaptionText
        Me.AppNoData.Location = New System.Drawing.Point(21, 474)
        Me.AppNoData.Name = "AppNoData"
        Me.AppNoData.Size = New System.Drawing.Size(116, 14)
        Me.AppNoData.TabIndex = 19
        Me.AppNoData.Text = "-- NO DATA FOUND --"
        Me.AppNoData.Visible = False
        '
        'Label6
        '
        Me.Label6.ForeColor = System.Drawing.Color.AliceBlue
        Me.Label6.Image = CType(resources.GetObject("Label6.Image"), System.Drawing.Image)
        Me.Label6.Location = New System.Drawing.Point(376, 11)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(12, 12)
        Me.Label6.TabIndex = 5
        Me.Label6.Text = " "
        '
        'bckbtn
        '
        Me.bckbtn.BackgroundImage = CType(resources.GetObject("bckbtn.BackgroundImage"), System.Drawing.Image)
        Me.bckbtn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.bckbtn.Location = New System.Drawing.Point(4, 3)
        Me.bckbtn.Name = "bckbtn"
        Me.bckbtn.Size = New System.Drawing.Size(28, 28)
        Me.bckbtn.TabIndex = 3
        Me.bckbtn.TabStop = False
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.ForeColor = System.Drawing.Color.Black
        Me.Label3.Location = New System.Drawing.Point(146, 9)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(75, 17)
        Me.Label3.TabIndex = 0
        Me.Label3.Text = "Calendars"
        '
        'syncPanel
        '
        Me.syncPanel.AutoScroll = True
        Me.syncPanel.BackColor = System.Drawing.Color.FromArgb(CType(CType(252, Byte), Integer), CType(CType(252, Byte), Integer), CType(CType(252, Byte), Integer))
        Me.syncPanel.Controls.Add(Me.PictureBox5)
        Me.syncPanel.Controls.Add(Me.PictureBox4)
        Me.syncPanel.Controls.Add(Me.ConSyncPanel)
        Me.syncPanel.Controls.Add(Me.CalSyncPanel)
        Me.syncPanel.Location = New System.Drawing.Point(2, 31)
        Me.syncPanel.Name = "syncPanel"
        Me.syncPanel.Padding = New System.Windows.Forms.Padding(16, 0, 16, 0)
        Me.syncPanel.Size = New System.Drawing.Size(394, 424)
        Me.syncPanel.TabIndex = 7
        '
        'PictureBox5
        '
        Me.PictureBox5.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox5.Image = CType(resources.GetObject("PictureBox5.Image"), System.Drawing.Image)
        Me.PictureBox5.Location = New System.Drawing.Point(9, 12)
        Me.PictureBox5.Name = "PictureBox5"
        Me.PictureBox5.Size = New System.Drawing.Size(32, 32)
        Me.PictureBox5.TabIndex = 6
        Me.PictureBox5.TabStop = False
        '
        'PictureBox4
        '
        Me.PictureBox4.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox4.Image = CType(resources.GetObject("PictureBox4.Image"), System.Drawing.Image)
        Me.PictureBox4.Location = New System.Drawing.Point(9, 86)
        Me.PictureBox4.Name = "PictureBox4"
        Me.PictureBox4.Size = New System.Drawing.Size(32, 32)
        Me.PictureBox4.TabIndex = 2
        Me.PictureBox4.TabStop = False
        '
        'ConSyncPanel
        '
        Me.ConSyncPanel.BackColor = System.Drawing.Color.White
        Me.ConSyncPanel.Controls.Add(Me.conLt)
        Me.ConSyncPanel.Controls.Add(Me.Label12)
        Me.ConSyncPanel.Location = New System.Drawing.Point(18, 99)
        Me.ConSyncPanel.Name = "ConSyncPanel"
        Me.ConSyncPanel.Size = New System.Drawing.Size(350, 55)
        Me.ConSyncPanel.TabIndex = 5
        '
        'conLt
        '
        Me.conLt.BackColor = System.Drawing.Color.Transparent
        Me.conLt.Controls.Add(Me.Label14)
        Me.conLt.Controls.Add(Me.Label9)
        Me.conLt.Location = New System.Drawing.Point(2, 19)
        Me.conLt.Name = "conLt"
        Me.conLt.Size = New System.Drawing.Size(340, 26)
        Me.conLt.TabIndex = 17
        '
        'Label14
        '
        Me.Label14.AutoSize = True
        Me.Label14.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label14.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(188, Byte), Integer), CType(CType(212, Byte), Integer))
        Me.Label14.Location = New System.Drawing.Point(194, 7)
        Me.Label14.Name = "Label14"
        Me.Label14.Size = New System.Drawing.Size(36, 15)
        Me.Label14.TabIndex = 2
        Me.Label14.Text = "Sync "
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Arial", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(30, 7)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(87, 15)
        Me.Label9.TabIndex = 0
        Me.Label9.Text = "Evdeza Contacts"
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.ForeColor = System.Drawing.Color.Silver
        Me.Label12.Location = New System.Drawing.Point(24, 4)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(67, 17)
        Me.Label12.TabIndex = 1
        Me.Label12.Text = "Contacts"
        '
        'CalSyncPanel
        '
        Me.CalSyncPanel.BackColor = System.Drawing.Color.White
        Me.CalSyncPanel.Controls.Add(Me.Label11)
        Me.CalSyncPanel.Controls.Add(Me.calLt)
        Me.CalSyncPanel.Location = New System.Drawing.Point(18, 23)
        Me.CalSyncPanel.Name = "CalSyncPanel"
        Me.CalSyncPanel.Size = New System.Drawing.Size(350, 55)
        Me.CalSyncPanel.TabIndex = 4
        '
        'Label11
        '
        Me.Label11.AutoSize = True
        Me.Label11.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label11.ForeColor = System.Drawing.Color.Silver
        Me.Label11.Location = New System.Drawing.Point(23, 4)
        Me.Label11.Name = "Label11"
        Me.Label11.Size = New System.Drawing.Size(67, 17)
        Me.Label11.TabIndex = 3
        Me.Label11.Text = "Calendar"
        '
        'calLt
        '
        Me.calLt.Location = New System.Drawing.Point(7, 27)
        Me.calLt.Name = "calLt"
        Me.calLt.Size = New System.Drawing.Size(0, 0)
        Me.calLt.TabIndex = 16
        '
        'Signoutbtn
        '
        Me.Signoutbtn.BackgroundImage = CType(resources.GetObject("Signoutbtn.BackgroundImage"), System.Drawing.Image)
        Me.Signoutbtn.Location = New System.Drawing.Point(331, 468)
        Me.Signoutbtn.Name = "Signoutbtn"
        Me.Signoutbtn.Size = New System.Drawing.Size(56, 20)
        Me.Signoutbtn.TabIndex = 11
        Me.Signoutbtn.TabStop = False
        '
        'transSyncpanel
        '
        Me.transSyncpanel.BackColor = System.Drawing.Color.Transparent
        Me.transSyncpanel.Controls.Add(Me.SyncAllbtn)
        Me.transSyncpanel.Controls.Add(Me.syncPanel)
        Me.transSyncpanel.Location = New System.Drawing.Point(413, 0)
        Me.transSyncpanel.Name = "transSyncpanel"
        Me.transSyncpanel.Padding = New System.Windows.Forms.Padding(16, 0, 16, 0)
        Me.transSyncpanel.Size = New System.Drawing.Size(398, 498)
        Me.transSyncpanel.TabIndex = 12
        Me.transSyncpanel.Visible = False
        '
        'SyncAllbtn
        '
        Me.SyncAllbtn.BackgroundImage = CType(resources.GetObject("SyncAllbtn.BackgroundImage"), System.Drawing.Image)
        Me.SyncAllbtn.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.SyncAllbtn.Location = New System.Drawing.Point(239, 468)
        Me.SyncAllbtn.Name = "SyncAllbtn"
        Me.SyncAllbtn.Size = New System.Drawing.Size(84, 20)
        Me.SyncAllbtn.TabIndex = 12
        Me.SyncAllbtn.TabStop = False
        '
        'PictureBox7
        '
        Me.PictureBox7.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox7.Location = New System.Drawing.Point(133, 2)
        Me.PictureBox7.Name = "PictureBox7"
        Me.PictureBox7.Size = New System.Drawing.Size(65, 30)
        Me.PictureBox7.TabIndex = 13
        Me.PictureBox7.TabStop = False
        '
        'PictureBox8
        '
        Me.PictureBox8.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox8.Location = New System.Drawing.Point(12, 2)
        Me.PictureBox8.Name = "PictureBox8"
        Me.PictureBox8.Size = New System.Drawing.Size(100, 30)
        Me.PictureBox8.TabIndex = 14
        Me.PictureBox8.TabStop = False
        '
        'BackgroundWorker2
        '
        Me.BackgroundWorker2.WorkerReportsProgress = True
        Me.BackgroundWorker2.WorkerSupportsCancellation = True
        '
        'SyncAllBckWorker
        '
        Me.SyncAllBckWorker.WorkerReportsProgress = True
        Me.SyncAllBckWorker.WorkerSupportsCancellation = True
        '
        'ContactsAutoSyncWorker
        '
        Me.ContactsAutoSyncWorker.WorkerReportsProgress = True
        Me.ContactsAutoSyncWorker.WorkerSupportsCancellation = True
        '
        'disableSync
        '
        Me.disableSync.WorkerReportsProgress = True
        Me.disableSync.WorkerSupportsCancellation = True
        '
        'updateLabel
        '
        Me.updateLabel.AutoSize = True
        Me.updateLabel.BackColor = System.Drawing.Color.Transparent
        Me.updateLabel.Font = New System.Drawing.Font("Arial", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.updateLabel.ForeColor = System.Drawing.Color.Black
        Me.updateLabel.Location = New System.Drawing.Point(221, 9)
        Me.updateLabel.Name = "updateLabel"
        Me.updateLabel.Size = New System.Drawing.Size(54, 17)
        Me.updateLabel.TabIndex = 23
        Me.updateLabel.Text = "Update"
        '
        'updateLine
        '
        Me.updateLine.BackColor = System.Drawing.Color.Black
        Me.updateLine.Location = New System.Drawing.Point(222, 29)
        Me.updateLine.Name = "updateLine"
        Me.updateLine.Size = New System.Drawing.Size(48, 1)
        Me.updateLine.TabIndex = 7
        '
        'updatePanel
        '
        Me.updatePanel.AutoScroll = True
        Me.updatePanel.BackColor = System.Drawing.Color.FromArgb(CType(CType(252, Byte), Integer), CType(CType(252, Byte), Integer), CType(CType(252, Byte), Integer))
        Me.updatePanel.Controls.Add(Me.updProcessBar)
        Me.updatePanel.Controls.Add(Me.Panel1)
        Me.updatePanel.Location = New System.Drawing.Point(1216, 31)
        Me.updatePanel.Name = "updatePanel"
        Me.updatePanel.Size = New System.Drawing.Size(394, 424)
        Me.updatePanel.TabIndex = 24
        '
        'updProcessBar
        '
        Me.updProcessBar.BackColor = System.Drawing.Color.Transparent
        Me.updProcessBar.Image = CType(resources.GetObject("updProcessBar.Image"), System.Drawing.Image)
        Me.updProcessBar.Location = New System.Drawing.Point(148, 92)
        Me.updProcessBar.Name = "updProcessBar"
        Me.updProcessBar.Size = New System.Drawing.Size(100, 18)
        Me.updProcessBar.TabIndex = 15
        Me.updProcessBar.TabStop = False
        Me.updProcessBar.Visible = False
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.White
        Me.Panel1.Controls.Add(Me.verNo)
        Me.Panel1.Controls.Add(Me.updNews)
        Me.Panel1.Controls.Add(Me.version)
        Me.Panel1.Controls.Add(Me.Panel3)
        Me.Panel1.Location = New System.Drawing.Point(16, 12)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(350, 93)
        Me.Panel1.TabIndex = 5
        '
        'verNo
        '
        Me.verNo.AutoSize = True
        Me.verNo.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.verNo.ForeColor = System.Drawing.Color.Black
        Me.verNo.Location = New System.Drawing.Point(109, 14)
        Me.verNo.Name = "verNo"
        Me.verNo.Size = New System.Drawing.Size(26, 16)
        Me.verNo.TabIndex = 18
        Me.verNo.Text = "3.0"
        '
        'updNews
        '
        Me.updNews.Controls.Add(Me.Label13)
        Me.updNews.Controls.Add(Me.updateBtn)
        Me.updNews.Location = New System.Drawing.Point(13, 32)
        Me.updNews.Name = "updNews"
        Me.updNews.Size = New System.Drawing.Size(332, 35)
        Me.updNews.TabIndex = 19
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label13.ForeColor = System.Drawing.Color.Black
        Me.Label13.Location = New System.Drawing.Point(3, 8)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(126, 16)
        Me.Label13.TabIndex = 18
        Me.Label13.Text = "Version 1.4 available"
        '
        'updateBtn
        '
        Me.updateBtn.Enabled = False
        Me.updateBtn.Location = New System.Drawing.Point(223, 5)
        Me.updateBtn.Name = "updateBtn"
        Me.updateBtn.Size = New System.Drawing.Size(92, 23)
        Me.updateBtn.TabIndex = 0
        Me.updateBtn.Text = "Update now"
        Me.updateBtn.UseVisualStyleBackColor = True
        '
        'version
        '
        Me.version.AutoSize = True
        Me.version.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.version.ForeColor = System.Drawing.Color.Black
        Me.version.Location = New System.Drawing.Point(13, 13)
        Me.version.Name = "version"
        Me.version.Size = New System.Drawing.Size(102, 16)
        Me.version.TabIndex = 17
        Me.version.Text = "Current version :"
        '
        'Panel3
        '
        Me.Panel3.Location = New System.Drawing.Point(7, 27)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(0, 0)
        Me.Panel3.TabIndex = 16
        '
        'updateExe
        '
        Me.updateExe.WorkerReportsProgress = True
        Me.updateExe.WorkerSupportsCancellation = True
        '
        'PictureBox3
        '
        Me.PictureBox3.BackColor = System.Drawing.Color.Transparent
        Me.PictureBox3.Location = New System.Drawing.Point(217, 2)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(60, 30)
        Me.PictureBox3.TabIndex = 25
        Me.PictureBox3.TabStop = False
        '
        'Panel4
        '
        Me.Panel4.BackColor = System.Drawing.Color.Transparent
        Me.Panel4.Controls.Add(Me.Label5)
        Me.Panel4.Controls.Add(Me.PictureBox6)
        Me.Panel4.Location = New System.Drawing.Point(1214, 3)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Padding = New System.Windows.Forms.Padding(16, 0, 16, 0)
        Me.Panel4.Size = New System.Drawing.Size(398, 498)
        Me.Panel4.TabIndex = 26
        Me.Panel4.Visible = False
        '
        'Label5
        '
        Me.Label5.ForeColor = System.Drawing.Color.AliceBlue
        Me.Label5.Image = CType(resources.GetObject("Label5.Image"), System.Drawing.Image)
        Me.Label5.Location = New System.Drawing.Point(376, 11)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(12, 12)
        Me.Label5.TabIndex = 12
        Me.Label5.Text = " "
        '
        'PictureBox6
        '
        Me.PictureBox6.BackgroundImage = CType(resources.GetObject("PictureBox6.BackgroundImage"), System.Drawing.Image)
        Me.PictureBox6.Location = New System.Drawing.Point(329, 468)
        Me.PictureBox6.Name = "PictureBox6"
        Me.PictureBox6.Size = New System.Drawing.Size(56, 20)
        Me.PictureBox6.TabIndex = 13
        Me.PictureBox6.TabStop = False
        '
        'SyncForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackgroundImage = CType(resources.GetObject("$this.BackgroundImage"), System.Drawing.Image)
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(1386, 788)
        Me.Controls.Add(Me.updateLabel)
        Me.Controls.Add(Me.updateLine)
        Me.Controls.Add(Me.updatePanel)
        Me.Controls.Add(Me.Signoutbtn)
        Me.Controls.Add(Me.calListPanel)
        Me.Controls.Add(Me.setPanel)
        Me.Controls.Add(Me.synLin)
        Me.Controls.Add(Me.setLin)
        Me.Controls.Add(Me.setLbl)
        Me.Controls.Add(Me.syncLbl)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.transSyncpanel)
        Me.Controls.Add(Me.ProcessImg)
        Me.Controls.Add(Me.PictureBox7)
        Me.Controls.Add(Me.PictureBox8)
        Me.Controls.Add(Me.PictureBox3)
        Me.Controls.Add(Me.Panel4)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "SyncForm"
        Me.Text = "Form1"
        Me.setPanel.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.NameList.ResumeLayout(False)
        Me.NameList.PerformLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.conMd, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.calMDSelect, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ProcessImg, System.ComponentModel.ISupportInitialize).EndInit()
        Me.calListPanel.ResumeLayout(False)
        Me.calListPanel.PerformLayout()
        CType(Me.PictureBox10, System.ComponentModel.ISupportInitialize).EndInit()
        Me.panel.ResumeLayout(False)
        Me.AppCalListPanel.ResumeLayout(False)
        Me.AppCalListPanel.PerformLayout()
        Me.GroupCalListPanel.ResumeLayout(False)
        Me.GroupCalListPanel.PerformLayout()
        CType(Me.bckbtn, System.ComponentModel.ISupportInitialize).EndInit()
        Me.syncPanel.ResumeLayout(False)
        CType(Me.PictureBox5, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ConSyncPanel.ResumeLayout(False)
        Me.ConSyncPanel.PerformLayout()
        Me.conLt.ResumeLayout(False)
        Me.conLt.PerformLayout()
        Me.CalSyncPanel.ResumeLayout(False)
        Me.CalSyncPanel.PerformLayout()
        CType(Me.Signoutbtn, System.ComponentModel.ISupportInitialize).EndInit()
        Me.transSyncpanel.ResumeLayout(False)
        CType(Me.SyncAllbtn, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox7, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox8, System.ComponentModel.ISupportInitialize).EndInit()
        Me.updatePanel.ResumeLayout(False)
        CType(Me.updProcessBar, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.updNews.ResumeLayout(False)
        Me.updNews.PerformLayout()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel4.ResumeLayout(False)
        CType(Me.PictureBox6, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents syncLbl As System.Windows.Forms.Label
    Friend WithEvents setLbl As System.Windows.Forms.Label
    Friend WithEvents setLin As System.Windows.Forms.Panel
    Friend WithEvents synLin As System.Windows.Forms.Panel
    Friend WithEvents setPanel As System.Windows.Forms.Panel
    Friend WithEvents calListPanel As System.Windows.Forms.Panel
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents bckbtn As System.Windows.Forms.PictureBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents panel As System.Windows.Forms.Panel
    Friend WithEvents syncPanel As System.Windows.Forms.Panel
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents PictureBox5 As System.Windows.Forms.PictureBox
    Friend WithEvents CalSyncPanel As System.Windows.Forms.Panel
    Friend WithEvents Signoutbtn As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox10 As System.Windows.Forms.PictureBox
    Friend WithEvents transSyncpanel As System.Windows.Forms.Panel
    Friend WithEvents SyncAllbtn As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox7 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox8 As System.Windows.Forms.PictureBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents GroupCalListPanel As System.Windows.Forms.Panel
    Friend WithEvents AppCalListPanel As System.Windows.Forms.Panel
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents PictureBox4 As System.Windows.Forms.PictureBox
    Friend WithEvents ConSyncPanel As System.Windows.Forms.Panel
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents BackgroundWorker2 As System.ComponentModel.BackgroundWorker
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents ProcessImg As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents SyncAllBckWorker As System.ComponentModel.BackgroundWorker
    Friend WithEvents Label14 As System.Windows.Forms.Label
    Friend WithEvents ContactsAutoSyncWorker As System.ComponentModel.BackgroundWorker
    Friend WithEvents AutoSync As System.Windows.Forms.Timer
    Friend WithEvents calLt As System.Windows.Forms.Panel
    Friend WithEvents conLt As System.Windows.Forms.Panel
    Friend WithEvents Timer3 As System.Windows.Forms.Timer
    Friend WithEvents GrpNoData As System.Windows.Forms.Label
    Friend WithEvents AppNoData As System.Windows.Forms.Label
    Friend WithEvents AppList As System.Windows.Forms.Panel
    Friend WithEvents GrpList As System.Windows.Forms.Panel
    Friend WithEvents disableSync As System.ComponentModel.BackgroundWorker
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents NameList As System.Windows.Forms.Panel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents conMd As System.Windows.Forms.PictureBox
    Friend WithEvents calMDSelect As System.Windows.Forms.PictureBox
    Friend WithEvents RichTextBox1 As System.Windows.Forms.RichTextBox
    Friend WithEvents RichTextBox2 As System.Windows.Forms.RichTextBox
    Friend WithEvents updateLabel As System.Windows.Forms.Label
    Friend WithEvents updateLine As System.Windows.Forms.Panel
    Friend WithEvents updatePanel As System.Windows.Forms.Panel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents updateBtn As System.Windows.Forms.Button
    Friend WithEvents version As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents updNews As System.Windows.Forms.Panel
    Friend WithEvents verNo As System.Windows.Forms.Label
    Friend WithEvents updProcessBar As System.Windows.Forms.PictureBox
    Friend WithEvents updateExe As System.ComponentModel.BackgroundWorker
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents PictureBox6 As System.Windows.Forms.PictureBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
End Class
