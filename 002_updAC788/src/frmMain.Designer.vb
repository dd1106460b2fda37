<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.pic1 = New System.Windows.Forms.PictureBox()
        Me.btn1 = New System.Windows.Forms.Button()
        Me.pic2 = New System.Windows.Forms.PictureBox()
        Me.btn2 = New System.Windows.Forms.Button()
        Me.pic3 = New System.Windows.Forms.PictureBox()
        Me.btn3 = New System.Windows.Forms.Button()
        Me.pic4 = New System.Windows.Forms.PictureBox()
        Me.btn4 = New System.Windows.Forms.Button()
        Me.pic5 = New System.Windows.Forms.PictureBox()
        Me.btn5 = New System.Windows.Forms.Button()
        Me.cmd0 = New System.Windows.Forms.Button()
        Me.cmd1 = New System.Windows.Forms.Button()
        Me.picLogo = New System.Windows.Forms.PictureBox()
        Me.pb = New System.Windows.Forms.ProgressBar()
        Me.lblMsg = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.btn6 = New System.Windows.Forms.Button()
        Me.lst = New System.Windows.Forms.ListBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtmMM = New updAC788.clsTxtMobile()
        Me.txtmHH = New updAC788.clsTxtMobile()
        Me.txtmYY = New updAC788.clsTxtMobile()
        Me.txtmMO = New updAC788.clsTxtMobile()
        Me.txtmDD = New updAC788.clsTxtMobile()
        Me.txtmSn = New updAC788.clsTxtMobile()
        Me.SuspendLayout()
        'pic1
        Me.pic1.Image = CType(resources.GetObject("pic1.Image"), System.Drawing.Image)
        Me.pic1.Location = New System.Drawing.Point(10, 44)
        Me.pic1.Name = "pic1"
        Me.pic1.Size = New System.Drawing.Size(27, 27)
        'btn1
        Me.btn1.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btn1.Location = New System.Drawing.Point(43, 44)
        Me.btn1.Name = "btn1"
        Me.btn1.Size = New System.Drawing.Size(113, 27)
        Me.btn1.TabIndex = 4
        Me.btn1.TabStop = False
        Me.btn1.Text = "INSTALL"
        'pic2
        Me.pic2.Image = CType(resources.GetObject("pic2.Image"), System.Drawing.Image)
        Me.pic2.Location = New System.Drawing.Point(10, 79)
        Me.pic2.Name = "pic2"
        Me.pic2.Size = New System.Drawing.Size(27, 27)
        'btn2
        Me.btn2.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btn2.Location = New System.Drawing.Point(43, 79)
        Me.btn2.Name = "btn2"
        Me.btn2.Size = New System.Drawing.Size(113, 27)
        Me.btn2.TabIndex = 7
        Me.btn2.TabStop = False
        Me.btn2.Text = "UPGRADE"
        'pic3
        Me.pic3.Image = CType(resources.GetObject("pic3.Image"), System.Drawing.Image)
        Me.pic3.Location = New System.Drawing.Point(10, 114)
        Me.pic3.Name = "pic3"
        Me.pic3.Size = New System.Drawing.Size(27, 27)
        'btn3
        Me.btn3.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btn3.Location = New System.Drawing.Point(43, 114)
        Me.btn3.Name = "btn3"
        Me.btn3.Size = New System.Drawing.Size(113, 27)
        Me.btn3.TabIndex = 10
        Me.btn3.TabStop = False
        Me.btn3.Text = "BACKUP"
        'pic4
        Me.pic4.Image = CType(resources.GetObject("pic4.Image"), System.Drawing.Image)
        Me.pic4.Location = New System.Drawing.Point(10, 149)
        Me.pic4.Name = "pic4"
        Me.pic4.Size = New System.Drawing.Size(27, 27)
        'btn4
        Me.btn4.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btn4.Location = New System.Drawing.Point(43, 149)
        Me.btn4.Name = "btn4"
        Me.btn4.Size = New System.Drawing.Size(113, 27)
        Me.btn4.TabIndex = 13
        Me.btn4.TabStop = False
        Me.btn4.Text = "Date/Time"
        'pic5
        Me.pic5.Image = CType(resources.GetObject("pic5.Image"), System.Drawing.Image)
        Me.pic5.Location = New System.Drawing.Point(10, 184)
        Me.pic5.Name = "pic5"
        Me.pic5.Size = New System.Drawing.Size(27, 27)
        'btn5
        Me.btn5.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btn5.Location = New System.Drawing.Point(43, 184)
        Me.btn5.Name = "btn5"
        Me.btn5.Size = New System.Drawing.Size(113, 27)
        Me.btn5.TabIndex = 16
        Me.btn5.TabStop = False
        Me.btn5.Text = "S/N"
        'cmd0
        Me.cmd0.BackColor = System.Drawing.Color.PaleTurquoise
        Me.cmd0.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.cmd0.Location = New System.Drawing.Point(273, 216)
        Me.cmd0.Name = "cmd0"
        Me.cmd0.Size = New System.Drawing.Size(42, 22)
        Me.cmd0.TabIndex = 17
        Me.cmd0.TabStop = False
        Me.cmd0.Text = "ESC"
        'cmd1
        Me.cmd1.BackColor = System.Drawing.Color.PaleTurquoise
        Me.cmd1.Font = New System.Drawing.Font("Arial", 10.0!, System.Drawing.FontStyle.Bold)
        Me.cmd1.Location = New System.Drawing.Point(226, 216)
        Me.cmd1.Name = "cmd1"
        Me.cmd1.Size = New System.Drawing.Size(42, 22)
        Me.cmd1.TabIndex = 1
        Me.cmd1.TabStop = False
        Me.cmd1.Text = "OK"
        'picLogo
        Me.picLogo.Location = New System.Drawing.Point(128, 3)
        Me.picLogo.Name = "picLogo"
        Me.picLogo.Size = New System.Drawing.Size(63, 15)
        Me.picLogo.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        'pb
        Me.pb.Location = New System.Drawing.Point(180, 121)
        Me.pb.Name = "pb"
        Me.pb.Size = New System.Drawing.Size(114, 23)
        Me.pb.Visible = False
        'lblMsg
        Me.lblMsg.Font = New System.Drawing.Font("Tahoma", 8.0!, System.Drawing.FontStyle.Bold)
        Me.lblMsg.Location = New System.Drawing.Point(165, 97)
        Me.lblMsg.Name = "lblMsg"
        Me.lblMsg.Size = New System.Drawing.Size(102, 19)
        'PictureBox1
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(10, 204)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(27, 27)
        Me.PictureBox1.Visible = False
        'btn6
        Me.btn6.Font = New System.Drawing.Font("Courier New", 12.0!, System.Drawing.FontStyle.Bold)
        Me.btn6.Location = New System.Drawing.Point(43, 204)
        Me.btn6.Name = "btn6"
        Me.btn6.Size = New System.Drawing.Size(113, 27)
        Me.btn6.TabIndex = 25
        Me.btn6.TabStop = False
        Me.btn6.Text = "RESTORE"
        Me.btn6.Visible = False
        'lst
        Me.lst.Location = New System.Drawing.Point(43, 62)
        Me.lst.Name = "lst"
        Me.lst.Size = New System.Drawing.Size(268, 66)
        Me.lst.TabIndex = 35
        'Label1
        Me.Label1.Font = New System.Drawing.Font("Arial", 12.0!, System.Drawing.FontStyle.Regular)
        Me.Label1.Location = New System.Drawing.Point(165, 60)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(150, 58)
        Me.Label1.Text = "Installation in progress. " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Please wait..."
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.Label1.Visible = False
        'Label2
        Me.Label2.Font = New System.Drawing.Font("Arial", 16.0!, System.Drawing.FontStyle.Bold)
        Me.Label2.Location = New System.Drawing.Point(84, 10)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(146, 23)
        Me.Label2.Text = "ACS Update"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.TopCenter
        'txtmMM
        Me.txtmMM.AutoTab = True
        Me.txtmMM.BackColor = System.Drawing.Color.Black
        Me.txtmMM.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.txtmMM.ForeColor = System.Drawing.Color.White
        Me.txtmMM.IsNumeric = True
        Me.txtmMM.Location = New System.Drawing.Point(291, 153)
        Me.txtmMM.MaxLength = 2
        Me.txtmMM.Name = "txtmMM"
        Me.txtmMM.Size = New System.Drawing.Size(24, 16)
        Me.txtmMM.TabIndex = 5
        Me.txtmMM.Text = "00"
        'txtmHH
        Me.txtmHH.AutoTab = True
        Me.txtmHH.BackColor = System.Drawing.Color.Black
        Me.txtmHH.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.txtmHH.ForeColor = System.Drawing.Color.White
        Me.txtmHH.IsNumeric = True
        Me.txtmHH.Location = New System.Drawing.Point(266, 153)
        Me.txtmHH.MaxLength = 2
        Me.txtmHH.Name = "txtmHH"
        Me.txtmHH.Size = New System.Drawing.Size(24, 16)
        Me.txtmHH.TabIndex = 4
        Me.txtmHH.Text = "00"
        'txtmYY
        Me.txtmYY.AutoTab = True
        Me.txtmYY.BackColor = System.Drawing.Color.Black
        Me.txtmYY.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.txtmYY.ForeColor = System.Drawing.Color.White
        Me.txtmYY.IsNumeric = True
        Me.txtmYY.Location = New System.Drawing.Point(216, 153)
        Me.txtmYY.MaxLength = 4
        Me.txtmYY.Name = "txtmYY"
        Me.txtmYY.Size = New System.Drawing.Size(44, 16)
        Me.txtmYY.TabIndex = 3
        Me.txtmYY.Text = "0000"
        'txtmMO
        Me.txtmMO.AutoTab = True
        Me.txtmMO.BackColor = System.Drawing.Color.Black
        Me.txtmMO.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.txtmMO.ForeColor = System.Drawing.Color.White
        Me.txtmMO.IsNumeric = True
        Me.txtmMO.Location = New System.Drawing.Point(190, 153)
        Me.txtmMO.MaxLength = 2
        Me.txtmMO.Name = "txtmMO"
        Me.txtmMO.Size = New System.Drawing.Size(24, 16)
        Me.txtmMO.TabIndex = 2
        Me.txtmMO.Text = "00"
        'txtmDD
        Me.txtmDD.AutoTab = True
        Me.txtmDD.BackColor = System.Drawing.Color.Black
        Me.txtmDD.Font = New System.Drawing.Font("Tahoma", 10.0!, System.Drawing.FontStyle.Bold)
        Me.txtmDD.ForeColor = System.Drawing.Color.White
        Me.txtmDD.IsNumeric = True
        Me.txtmDD.Location = New System.Drawing.Point(165, 153)
        Me.txtmDD.MaxLength = 2
        Me.txtmDD.Name = "txtmDD"
        Me.txtmDD.Size = New System.Drawing.Size(24, 16)
        Me.txtmDD.TabIndex = 1
        Me.txtmDD.Text = "00"
        'txtmSn
        Me.txtmSn.BackColor = System.Drawing.Color.Black
        Me.txtmSn.Font = New System.Drawing.Font("Courier New", 10.0!, System.Drawing.FontStyle.Bold)
        Me.txtmSn.ForeColor = System.Drawing.Color.White
        Me.txtmSn.Location = New System.Drawing.Point(180, 189)
        Me.txtmSn.MaxLength = 11
        Me.txtmSn.Name = "txtmSn"
        Me.txtmSn.Size = New System.Drawing.Size(114, 16)
        Me.txtmSn.TabIndex = 0
        'frmMain
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(320, 240)
        Me.ControlBox = False
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtmMM)
        Me.Controls.Add(Me.txtmHH)
        Me.Controls.Add(Me.txtmYY)
        Me.Controls.Add(Me.txtmMO)
        Me.Controls.Add(Me.txtmDD)
        Me.Controls.Add(Me.txtmSn)
        Me.Controls.Add(Me.pb)
        Me.Controls.Add(Me.picLogo)
        Me.Controls.Add(Me.cmd1)
        Me.Controls.Add(Me.cmd0)
        Me.Controls.Add(Me.btn5)
        Me.Controls.Add(Me.pic5)
        Me.Controls.Add(Me.btn4)
        Me.Controls.Add(Me.pic4)
        Me.Controls.Add(Me.btn3)
        Me.Controls.Add(Me.pic3)
        Me.Controls.Add(Me.btn2)
        Me.Controls.Add(Me.pic2)
        Me.Controls.Add(Me.btn1)
        Me.Controls.Add(Me.pic1)
        Me.Controls.Add(Me.lblMsg)
        Me.Controls.Add(Me.btn6)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.lst)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pic1 As System.Windows.Forms.PictureBox
    Friend WithEvents btn1 As System.Windows.Forms.Button
    Friend WithEvents pic2 As System.Windows.Forms.PictureBox
    Friend WithEvents btn2 As System.Windows.Forms.Button
    Friend WithEvents pic3 As System.Windows.Forms.PictureBox
    Friend WithEvents btn3 As System.Windows.Forms.Button
    Friend WithEvents pic4 As System.Windows.Forms.PictureBox
    Friend WithEvents btn4 As System.Windows.Forms.Button
    Friend WithEvents pic5 As System.Windows.Forms.PictureBox
    Friend WithEvents btn5 As System.Windows.Forms.Button
    Friend WithEvents cmd0 As System.Windows.Forms.Button
    Friend WithEvents cmd1 As System.Windows.Forms.Button
    Friend WithEvents picLogo As System.Windows.Forms.PictureBox
    Friend WithEvents pb As System.Windows.Forms.ProgressBar
    Friend WithEvents txtmSn As updAC788.clsTxtMobile
    Friend WithEvents txtmDD As updAC788.clsTxtMobile
    Friend WithEvents txtmMO As updAC788.clsTxtMobile
    Friend WithEvents txtmYY As updAC788.clsTxtMobile
    Friend WithEvents txtmHH As updAC788.clsTxtMobile
    Friend WithEvents txtmMM As updAC788.clsTxtMobile
    Friend WithEvents lblMsg As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents btn6 As System.Windows.Forms.Button
    Friend WithEvents lst As System.Windows.Forms.ListBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents tmr As System.Windows.Forms.Timer
End Class
