<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmEmailSetup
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
        Me.Label1 = New System.Windows.Forms.Label()
        Me.TxbEmailAccount = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.TxbEmailPassword = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.TxbEmailServer = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.TxbEmailPort = New System.Windows.Forms.TextBox()
        Me.ChkEmailSSL = New System.Windows.Forms.CheckBox()
        Me.BtnSave = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(12, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Cuenta de correo"
        '
        'TxbEmailAccount
        '
        Me.TxbEmailAccount.Location = New System.Drawing.Point(120, 12)
        Me.TxbEmailAccount.MaxLength = 200
        Me.TxbEmailAccount.Name = "TxbEmailAccount"
        Me.TxbEmailAccount.Size = New System.Drawing.Size(190, 20)
        Me.TxbEmailAccount.TabIndex = 1
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(12, 41)
        Me.Label2.Name = "Label2"
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Contraseña"
        '
        'TxbEmailPassword
        '
        Me.TxbEmailPassword.Location = New System.Drawing.Point(120, 38)
        Me.TxbEmailPassword.MaxLength = 200
        Me.TxbEmailPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.TxbEmailPassword.Name = "TxbEmailPassword"
        Me.TxbEmailPassword.Size = New System.Drawing.Size(190, 20)
        Me.TxbEmailPassword.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(12, 67)
        Me.Label3.Name = "Label3"
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Servidor SMTP"
        '
        'TxbEmailServer
        '
        Me.TxbEmailServer.Location = New System.Drawing.Point(120, 64)
        Me.TxbEmailServer.MaxLength = 200
        Me.TxbEmailServer.Name = "TxbEmailServer"
        Me.TxbEmailServer.Size = New System.Drawing.Size(190, 20)
        Me.TxbEmailServer.TabIndex = 5
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 93)
        Me.Label4.Name = "Label4"
        Me.Label4.TabIndex = 6
        Me.Label4.Text = "Puerto"
        '
        'TxbEmailPort
        '
        Me.TxbEmailPort.Location = New System.Drawing.Point(120, 90)
        Me.TxbEmailPort.MaxLength = 6
        Me.TxbEmailPort.Name = "TxbEmailPort"
        Me.TxbEmailPort.Size = New System.Drawing.Size(50, 20)
        Me.TxbEmailPort.TabIndex = 7
        '
        'ChkEmailSSL
        '
        Me.ChkEmailSSL.AutoSize = True
        Me.ChkEmailSSL.Location = New System.Drawing.Point(190, 92)
        Me.ChkEmailSSL.Name = "ChkEmailSSL"
        Me.ChkEmailSSL.TabIndex = 8
        Me.ChkEmailSSL.Text = "SSL"
        '
        'BtnSave
        '
        Me.BtnSave.Location = New System.Drawing.Point(210, 122)
        Me.BtnSave.UseVisualStyleBackColor = True
        Me.BtnSave.Name = "BtnSave"
        Me.BtnSave.Size = New System.Drawing.Size(100, 30)
        Me.BtnSave.TabIndex = 9
        Me.BtnSave.Text = "Grabar"
        '
        'FrmEmailSetup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(324, 164)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.TxbEmailAccount)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TxbEmailPassword)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.TxbEmailServer)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.TxbEmailPort)
        Me.Controls.Add(Me.ChkEmailSSL)
        Me.Controls.Add(Me.BtnSave)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FrmEmailSetup"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Parametros p/Correo Electronico"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Label1 As Label
    Friend WithEvents TxbEmailAccount As TextBox
    Friend WithEvents Label2 As Label
    Friend WithEvents TxbEmailPassword As TextBox
    Friend WithEvents Label3 As Label
    Friend WithEvents TxbEmailServer As TextBox
    Friend WithEvents Label4 As Label
    Friend WithEvents TxbEmailPort As TextBox
    Friend WithEvents ChkEmailSSL As CheckBox
    Friend WithEvents BtnSave As Button
End Class
