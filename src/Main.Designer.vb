<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class main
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(main))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.login_password = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.login_username = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.login_guid = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.login_server = New System.Windows.Forms.ComboBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.action5a = New System.Windows.Forms.RadioButton()
        Me.action4a = New System.Windows.Forms.RadioButton()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.btn_imageremove = New System.Windows.Forms.Button()
        Me.resultlistevents = New System.Windows.Forms.ListView()
        Me.startlistevents = New System.Windows.Forms.ListView()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.btn_imagelocation = New System.Windows.Forms.Button()
        Me.uploadlanguage = New System.Windows.Forms.ComboBox()
        Me.imagelocation = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.action5 = New System.Windows.Forms.RadioButton()
        Me.action4 = New System.Windows.Forms.RadioButton()
        Me.action3 = New System.Windows.Forms.RadioButton()
        Me.action2 = New System.Windows.Forms.RadioButton()
        Me.action1 = New System.Windows.Forms.RadioButton()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel()
        Me.ToolStripProgressBar1 = New System.Windows.Forms.ToolStripProgressBar()
        Me.btn_start = New System.Windows.Forms.Button()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.BackgroundWorker1 = New System.ComponentModel.BackgroundWorker()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.StatusStrip1.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.login_password)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.login_username)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.login_guid)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.login_server)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 106)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(529, 133)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "FENMENO® myResults Server and login"
        '
        'login_password
        '
        Me.login_password.Location = New System.Drawing.Point(128, 98)
        Me.login_password.Name = "login_password"
        Me.login_password.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.login_password.Size = New System.Drawing.Size(389, 20)
        Me.login_password.TabIndex = 7
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 101)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(53, 13)
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Password"
        '
        'login_username
        '
        Me.login_username.Location = New System.Drawing.Point(128, 72)
        Me.login_username.Name = "login_username"
        Me.login_username.Size = New System.Drawing.Size(389, 20)
        Me.login_username.TabIndex = 5
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(6, 75)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(55, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Username"
        '
        'login_guid
        '
        Me.login_guid.Location = New System.Drawing.Point(128, 46)
        Me.login_guid.Name = "login_guid"
        Me.login_guid.Size = New System.Drawing.Size(389, 20)
        Me.login_guid.TabIndex = 3
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(6, 49)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(34, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "GUID"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(6, 22)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(38, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "Server"
        '
        'login_server
        '
        Me.login_server.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.login_server.Enabled = False
        Me.login_server.FormattingEnabled = True
        Me.login_server.Items.AddRange(New Object() {"FENMENO® myResults Server", "Alternative myResults Server"})
        Me.login_server.Location = New System.Drawing.Point(128, 19)
        Me.login_server.Name = "login_server"
        Me.login_server.Size = New System.Drawing.Size(389, 21)
        Me.login_server.TabIndex = 0
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.action5a)
        Me.GroupBox2.Controls.Add(Me.action4a)
        Me.GroupBox2.Controls.Add(Me.PictureBox1)
        Me.GroupBox2.Controls.Add(Me.btn_imageremove)
        Me.GroupBox2.Controls.Add(Me.resultlistevents)
        Me.GroupBox2.Controls.Add(Me.startlistevents)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.btn_imagelocation)
        Me.GroupBox2.Controls.Add(Me.uploadlanguage)
        Me.GroupBox2.Controls.Add(Me.imagelocation)
        Me.GroupBox2.Controls.Add(Me.Label5)
        Me.GroupBox2.Controls.Add(Me.action5)
        Me.GroupBox2.Controls.Add(Me.action4)
        Me.GroupBox2.Controls.Add(Me.action3)
        Me.GroupBox2.Controls.Add(Me.action2)
        Me.GroupBox2.Controls.Add(Me.action1)
        Me.GroupBox2.Location = New System.Drawing.Point(12, 245)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(529, 351)
        Me.GroupBox2.TabIndex = 1
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Action"
        '
        'action5a
        '
        Me.action5a.AutoSize = True
        Me.action5a.Location = New System.Drawing.Point(419, 123)
        Me.action5a.Name = "action5a"
        Me.action5a.Size = New System.Drawing.Size(98, 17)
        Me.action5a.TabIndex = 16
        Me.action5a.TabStop = True
        Me.action5a.Text = "Remove results"
        Me.action5a.UseVisualStyleBackColor = True
        '
        'action4a
        '
        Me.action4a.AutoSize = True
        Me.action4a.Location = New System.Drawing.Point(163, 123)
        Me.action4a.Name = "action4a"
        Me.action4a.Size = New System.Drawing.Size(100, 17)
        Me.action4a.TabIndex = 15
        Me.action4a.TabStop = True
        Me.action4a.Text = "Remove startlist"
        Me.action4a.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.PictureBox1.Enabled = False
        Me.PictureBox1.Location = New System.Drawing.Point(357, 18)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(100, 50)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.PictureBox1.TabIndex = 14
        Me.PictureBox1.TabStop = False
        '
        'btn_imageremove
        '
        Me.btn_imageremove.Enabled = False
        Me.btn_imageremove.Image = CType(resources.GetObject("btn_imageremove.Image"), System.Drawing.Image)
        Me.btn_imageremove.Location = New System.Drawing.Point(493, 74)
        Me.btn_imageremove.Name = "btn_imageremove"
        Me.btn_imageremove.Size = New System.Drawing.Size(24, 20)
        Me.btn_imageremove.TabIndex = 13
        Me.btn_imageremove.UseVisualStyleBackColor = True
        '
        'resultlistevents
        '
        Me.resultlistevents.FullRowSelect = True
        Me.resultlistevents.HideSelection = False
        Me.resultlistevents.Location = New System.Drawing.Point(269, 146)
        Me.resultlistevents.Name = "resultlistevents"
        Me.resultlistevents.Size = New System.Drawing.Size(248, 172)
        Me.resultlistevents.TabIndex = 12
        Me.resultlistevents.UseCompatibleStateImageBehavior = False
        Me.resultlistevents.View = System.Windows.Forms.View.Details
        '
        'startlistevents
        '
        Me.startlistevents.FullRowSelect = True
        Me.startlistevents.HideSelection = False
        Me.startlistevents.Location = New System.Drawing.Point(15, 146)
        Me.startlistevents.Name = "startlistevents"
        Me.startlistevents.Size = New System.Drawing.Size(248, 172)
        Me.startlistevents.TabIndex = 11
        Me.startlistevents.UseCompatibleStateImageBehavior = False
        Me.startlistevents.View = System.Windows.Forms.View.Details
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(12, 327)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(88, 13)
        Me.Label6.TabIndex = 9
        Me.Label6.Text = "Upload language"
        '
        'btn_imagelocation
        '
        Me.btn_imagelocation.Enabled = False
        Me.btn_imagelocation.Location = New System.Drawing.Point(463, 74)
        Me.btn_imagelocation.Name = "btn_imagelocation"
        Me.btn_imagelocation.Size = New System.Drawing.Size(24, 20)
        Me.btn_imagelocation.TabIndex = 10
        Me.btn_imagelocation.Text = "..."
        Me.btn_imagelocation.UseVisualStyleBackColor = True
        '
        'uploadlanguage
        '
        Me.uploadlanguage.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.uploadlanguage.FormattingEnabled = True
        Me.uploadlanguage.Items.AddRange(New Object() {"English", "German"})
        Me.uploadlanguage.Location = New System.Drawing.Point(128, 324)
        Me.uploadlanguage.Name = "uploadlanguage"
        Me.uploadlanguage.Size = New System.Drawing.Size(389, 21)
        Me.uploadlanguage.TabIndex = 8
        '
        'imagelocation
        '
        Me.imagelocation.Location = New System.Drawing.Point(128, 74)
        Me.imagelocation.Name = "imagelocation"
        Me.imagelocation.ReadOnly = True
        Me.imagelocation.Size = New System.Drawing.Size(329, 20)
        Me.imagelocation.TabIndex = 9
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(32, 77)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(76, 13)
        Me.Label5.TabIndex = 8
        Me.Label5.Text = "Image location"
        '
        'action5
        '
        Me.action5.AutoSize = True
        Me.action5.Location = New System.Drawing.Point(269, 123)
        Me.action5.Name = "action5"
        Me.action5.Size = New System.Drawing.Size(92, 17)
        Me.action5.TabIndex = 4
        Me.action5.TabStop = True
        Me.action5.Text = "Upload results"
        Me.action5.UseVisualStyleBackColor = True
        '
        'action4
        '
        Me.action4.AutoSize = True
        Me.action4.Location = New System.Drawing.Point(15, 123)
        Me.action4.Name = "action4"
        Me.action4.Size = New System.Drawing.Size(94, 17)
        Me.action4.TabIndex = 3
        Me.action4.TabStop = True
        Me.action4.Text = "Upload startlist"
        Me.action4.UseVisualStyleBackColor = True
        '
        'action3
        '
        Me.action3.AutoSize = True
        Me.action3.Location = New System.Drawing.Point(15, 100)
        Me.action3.Name = "action3"
        Me.action3.Size = New System.Drawing.Size(138, 17)
        Me.action3.TabIndex = 2
        Me.action3.TabStop = True
        Me.action3.Text = "Download online entries"
        Me.action3.UseVisualStyleBackColor = True
        '
        'action2
        '
        Me.action2.AutoSize = True
        Me.action2.Location = New System.Drawing.Point(15, 51)
        Me.action2.Name = "action2"
        Me.action2.Size = New System.Drawing.Size(117, 17)
        Me.action2.TabIndex = 1
        Me.action2.TabStop = True
        Me.action2.Text = "Update meet image"
        Me.action2.UseVisualStyleBackColor = True
        '
        'action1
        '
        Me.action1.AutoSize = True
        Me.action1.Location = New System.Drawing.Point(15, 28)
        Me.action1.Name = "action1"
        Me.action1.Size = New System.Drawing.Size(133, 17)
        Me.action1.TabIndex = 0
        Me.action1.TabStop = True
        Me.action1.Text = "Upload event structure"
        Me.action1.UseVisualStyleBackColor = True
        '
        'OpenFileDialog1
        '
        Me.OpenFileDialog1.FileName = "OpenFileDialog1"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripStatusLabel1, Me.ToolStripProgressBar1})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 643)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(554, 22)
        Me.StatusStrip1.TabIndex = 2
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.AutoSize = False
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(405, 17)
        Me.ToolStripStatusLabel1.Text = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ToolStripProgressBar1
        '
        Me.ToolStripProgressBar1.Name = "ToolStripProgressBar1"
        Me.ToolStripProgressBar1.Size = New System.Drawing.Size(125, 16)
        '
        'btn_start
        '
        Me.btn_start.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_start.ForeColor = System.Drawing.SystemColors.ControlText
        Me.btn_start.Location = New System.Drawing.Point(190, 605)
        Me.btn_start.Name = "btn_start"
        Me.btn_start.Size = New System.Drawing.Size(174, 28)
        Me.btn_start.TabIndex = 3
        Me.btn_start.Text = "&Sync with myResults"
        Me.btn_start.UseVisualStyleBackColor = True
        '
        'BackgroundWorker1
        '
        Me.BackgroundWorker1.WorkerReportsProgress = True
        '
        'PictureBox2
        '
        Me.PictureBox2.Image = CType(resources.GetObject("PictureBox2.Image"), System.Drawing.Image)
        Me.PictureBox2.Location = New System.Drawing.Point(-1, 0)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(572, 100)
        Me.PictureBox2.TabIndex = 4
        Me.PictureBox2.TabStop = False
        '
        'main
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(554, 665)
        Me.Controls.Add(Me.PictureBox2)
        Me.Controls.Add(Me.btn_start)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "main"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "FENMENO® DataXChange"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents login_password As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents login_username As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents login_guid As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents login_server As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents action5 As System.Windows.Forms.RadioButton
    Friend WithEvents action4 As System.Windows.Forms.RadioButton
    Friend WithEvents action3 As System.Windows.Forms.RadioButton
    Friend WithEvents action2 As System.Windows.Forms.RadioButton
    Friend WithEvents action1 As System.Windows.Forms.RadioButton
    Friend WithEvents btn_imagelocation As System.Windows.Forms.Button
    Friend WithEvents imagelocation As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripProgressBar1 As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents btn_start As System.Windows.Forms.Button
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents uploadlanguage As System.Windows.Forms.ComboBox
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents resultlistevents As System.Windows.Forms.ListView
    Friend WithEvents startlistevents As System.Windows.Forms.ListView
    Friend WithEvents btn_imageremove As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents BackgroundWorker1 As System.ComponentModel.BackgroundWorker
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents action5a As System.Windows.Forms.RadioButton
    Friend WithEvents action4a As System.Windows.Forms.RadioButton
End Class
