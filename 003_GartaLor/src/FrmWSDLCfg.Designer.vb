<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmWSDLCfg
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmWSDLCfg))
        Me.GroupBox8 = New System.Windows.Forms.GroupBox()
        Me.GroupBox7 = New System.Windows.Forms.GroupBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.TxbSQLPdvServ = New System.Windows.Forms.TextBox()
        Me.TxbSQLPdvPass = New System.Windows.Forms.TextBox()
        Me.TxbSQLPdvUser = New System.Windows.Forms.TextBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TxbSQLFactLic = New System.Windows.Forms.TextBox()
        Me.TxbSQLFactPas = New System.Windows.Forms.TextBox()
        Me.TxbSQLFactUsr = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TxbSQLFactSvr = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TxbPortHfs = New System.Windows.Forms.TextBox()
        Me.BtnSave = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.TxbPortTSR = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.BtnCfgEmail = New System.Windows.Forms.Button()
        Me.GroupBox8.SuspendLayout()
        Me.GroupBox7.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox8
        '
        Me.GroupBox8.Controls.Add(Me.GroupBox7)
        Me.GroupBox8.Controls.Add(Me.GroupBox3)
        Me.GroupBox8.Location = New System.Drawing.Point(12, 75)
        Me.GroupBox8.Name = "GroupBox8"
        Me.GroupBox8.Size = New System.Drawing.Size(496, 174)
        Me.GroupBox8.TabIndex = 409
        Me.GroupBox8.TabStop = False
        Me.GroupBox8.Text = "Datos Servidores SQL"
        '
        'GroupBox7
        '
        Me.GroupBox7.Controls.Add(Me.Label7)
        Me.GroupBox7.Controls.Add(Me.Label9)
        Me.GroupBox7.Controls.Add(Me.Label8)
        Me.GroupBox7.Controls.Add(Me.TxbSQLPdvServ)
        Me.GroupBox7.Controls.Add(Me.TxbSQLPdvPass)
        Me.GroupBox7.Controls.Add(Me.TxbSQLPdvUser)
        Me.GroupBox7.Location = New System.Drawing.Point(6, 19)
        Me.GroupBox7.Name = "GroupBox7"
        Me.GroupBox7.Size = New System.Drawing.Size(238, 114)
        Me.GroupBox7.TabIndex = 0
        Me.GroupBox7.TabStop = False
        Me.GroupBox7.Text = "Punto de Venta"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(6, 63)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(43, 13)
        Me.Label7.TabIndex = 411
        Me.Label7.Text = "Usuario"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(118, 63)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(61, 13)
        Me.Label9.TabIndex = 410
        Me.Label9.Text = "Contraseña"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(6, 19)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(92, 13)
        Me.Label8.TabIndex = 404
        Me.Label8.Text = "Servidor SQL Pdv"
        '
        'TxbSQLPdvServ
        '
        Me.TxbSQLPdvServ.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxbSQLPdvServ.Location = New System.Drawing.Point(6, 35)
        Me.TxbSQLPdvServ.MaxLength = 500
        Me.TxbSQLPdvServ.Name = "TxbSQLPdvServ"
        Me.TxbSQLPdvServ.Size = New System.Drawing.Size(221, 20)
        Me.TxbSQLPdvServ.TabIndex = 0
        Me.TxbSQLPdvServ.Text = "localhost\sqlexpress,1433"
        '
        'TxbSQLPdvPass
        '
        Me.TxbSQLPdvPass.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxbSQLPdvPass.Location = New System.Drawing.Point(121, 79)
        Me.TxbSQLPdvPass.MaxLength = 8
        Me.TxbSQLPdvPass.Name = "TxbSQLPdvPass"
        Me.TxbSQLPdvPass.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TxbSQLPdvPass.Size = New System.Drawing.Size(106, 20)
        Me.TxbSQLPdvPass.TabIndex = 2
        Me.TxbSQLPdvPass.Text = "changeme"
        '
        'TxbSQLPdvUser
        '
        Me.TxbSQLPdvUser.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxbSQLPdvUser.Location = New System.Drawing.Point(6, 79)
        Me.TxbSQLPdvUser.MaxLength = 24
        Me.TxbSQLPdvUser.Name = "TxbSQLPdvUser"
        Me.TxbSQLPdvUser.Size = New System.Drawing.Size(109, 20)
        Me.TxbSQLPdvUser.TabIndex = 1
        Me.TxbSQLPdvUser.Text = "sa"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label1)
        Me.GroupBox3.Controls.Add(Me.Label5)
        Me.GroupBox3.Controls.Add(Me.Label2)
        Me.GroupBox3.Controls.Add(Me.TxbSQLFactLic)
        Me.GroupBox3.Controls.Add(Me.TxbSQLFactPas)
        Me.GroupBox3.Controls.Add(Me.TxbSQLFactUsr)
        Me.GroupBox3.Controls.Add(Me.Label4)
        Me.GroupBox3.Controls.Add(Me.TxbSQLFactSvr)
        Me.GroupBox3.Location = New System.Drawing.Point(250, 19)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(238, 141)
        Me.GroupBox3.TabIndex = 1
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Facturacion"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(7, 63)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(43, 13)
        Me.Label1.TabIndex = 415
        Me.Label1.Text = "Usuario"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(6, 113)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(47, 13)
        Me.Label5.TabIndex = 406
        Me.Label5.Text = "Licencia"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(121, 63)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(61, 13)
        Me.Label2.TabIndex = 414
        Me.Label2.Text = "Contraseña"
        '
        'TxbSQLFactLic
        '
        Me.TxbSQLFactLic.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxbSQLFactLic.Location = New System.Drawing.Point(75, 110)
        Me.TxbSQLFactLic.MaxLength = 6
        Me.TxbSQLFactLic.Name = "TxbSQLFactLic"
        Me.TxbSQLFactLic.Size = New System.Drawing.Size(43, 20)
        Me.TxbSQLFactLic.TabIndex = 3
        Me.TxbSQLFactLic.Text = "000999"
        '
        'TxbSQLFactPas
        '
        Me.TxbSQLFactPas.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxbSQLFactPas.Location = New System.Drawing.Point(124, 79)
        Me.TxbSQLFactPas.MaxLength = 8
        Me.TxbSQLFactPas.Name = "TxbSQLFactPas"
        Me.TxbSQLFactPas.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TxbSQLFactPas.Size = New System.Drawing.Size(106, 20)
        Me.TxbSQLFactPas.TabIndex = 2
        Me.TxbSQLFactPas.Text = "changeme"
        '
        'TxbSQLFactUsr
        '
        Me.TxbSQLFactUsr.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxbSQLFactUsr.Location = New System.Drawing.Point(6, 79)
        Me.TxbSQLFactUsr.MaxLength = 24
        Me.TxbSQLFactUsr.Name = "TxbSQLFactUsr"
        Me.TxbSQLFactUsr.Size = New System.Drawing.Size(112, 20)
        Me.TxbSQLFactUsr.TabIndex = 1
        Me.TxbSQLFactUsr.Text = "sa"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(6, 19)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(98, 13)
        Me.Label4.TabIndex = 404
        Me.Label4.Text = "Servidor - Instancia"
        '
        'TxbSQLFactSvr
        '
        Me.TxbSQLFactSvr.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxbSQLFactSvr.Location = New System.Drawing.Point(6, 35)
        Me.TxbSQLFactSvr.MaxLength = 500
        Me.TxbSQLFactSvr.Name = "TxbSQLFactSvr"
        Me.TxbSQLFactSvr.Size = New System.Drawing.Size(224, 20)
        Me.TxbSQLFactSvr.TabIndex = 0
        Me.TxbSQLFactSvr.Text = "localhost\sqlexpress,1433"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(135, 21)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(55, 13)
        Me.Label3.TabIndex = 413
        Me.Label3.Text = "Puerto hfs"
        '
        'TxbPortHfs
        '
        Me.TxbPortHfs.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxbPortHfs.Location = New System.Drawing.Point(196, 19)
        Me.TxbPortHfs.MaxLength = 24
        Me.TxbPortHfs.Name = "TxbPortHfs"
        Me.TxbPortHfs.Size = New System.Drawing.Size(37, 20)
        Me.TxbPortHfs.TabIndex = 412
        '
        'BtnSave
        '
        Me.BtnSave.Location = New System.Drawing.Point(408, 16)
        Me.BtnSave.Name = "BtnSave"
        Me.BtnSave.Size = New System.Drawing.Size(100, 49)
        Me.BtnSave.TabIndex = 1
        Me.BtnSave.Text = "Grabar"
        Me.BtnSave.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.TxbPortTSR)
        Me.GroupBox1.Controls.Add(Me.Label6)
        Me.GroupBox1.Controls.Add(Me.TxbPortHfs)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 14)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(244, 51)
        Me.GroupBox1.TabIndex = 414
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Datos AlriNo"
        '
        'TxbPortTSR
        '
        Me.TxbPortTSR.Font = New System.Drawing.Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TxbPortTSR.Location = New System.Drawing.Point(75, 19)
        Me.TxbPortTSR.MaxLength = 24
        Me.TxbPortTSR.Name = "TxbPortTSR"
        Me.TxbPortTSR.Size = New System.Drawing.Size(37, 20)
        Me.TxbPortTSR.TabIndex = 414
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(6, 21)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(63, 13)
        Me.Label6.TabIndex = 415
        Me.Label6.Text = "Puerto TSR"
        '
        'BtnCfgEmail
        '
        Me.BtnCfgEmail.Location = New System.Drawing.Point(280, 16)
        Me.BtnCfgEmail.Name = "BtnCfgEmail"
        Me.BtnCfgEmail.Size = New System.Drawing.Size(100, 49)
        Me.BtnCfgEmail.TabIndex = 415
        Me.BtnCfgEmail.Text = "Parametros p/Correo Electronico"
        Me.BtnCfgEmail.UseVisualStyleBackColor = True
        '
        'FrmWSDLCfg
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(521, 261)
        Me.Controls.Add(Me.BtnCfgEmail)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.BtnSave)
        Me.Controls.Add(Me.GroupBox8)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmWSDLCfg"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Configuracion WS Syrevan"
        Me.GroupBox8.ResumeLayout(False)
        Me.GroupBox7.ResumeLayout(False)
        Me.GroupBox7.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents GroupBox8 As GroupBox
    Friend WithEvents GroupBox7 As GroupBox
    Friend WithEvents Label7 As Label
    Friend WithEvents Label9 As Label
    Friend WithEvents Label8 As Label
    Friend WithEvents TxbSQLPdvServ As TextBox
    Friend WithEvents TxbSQLPdvPass As TextBox
    Friend WithEvents TxbSQLPdvUser As TextBox
    Friend WithEvents GroupBox3 As GroupBox
    Friend WithEvents Label5 As Label
    Friend WithEvents TxbSQLFactLic As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents TxbSQLFactSvr As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents TxbSQLFactPas As TextBox
    Friend WithEvents TxbSQLFactUsr As TextBox
    Friend WithEvents BtnSave As Button
    Friend WithEvents Label3 As Label
    Friend WithEvents TxbPortHfs As TextBox
    Friend WithEvents GroupBox1 As GroupBox
    Friend WithEvents TxbPortTSR As TextBox
    Friend WithEvents Label6 As Label
    Friend WithEvents BtnCfgEmail As Button
End Class
