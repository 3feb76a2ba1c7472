''' <summary>
''' Edits the outgoing mail settings through the shared SQLiteFuncs fields: loading calls
''' Read_regs_email and shows them, with the password decrypted. Saving copies the boxes back into
''' those fields before calling SaveEmailData, which takes no arguments and so must find them set,
''' and closes only on success.
''' </summary>
Public Class FrmEmailSetup

    Private Sub FrmEmailSetup_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Read_regs_email()
        TxbEmailAccount.Text = mEmailAccount
        TxbEmailPassword.Text = mEmailPassword
        TxbEmailServer.Text = mEmailServer
        TxbEmailPort.Text = mEmailPort
        ChkEmailSSL.Checked = mEmailSSL = "1"
    End Sub

    Private Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click
        mEmailAccount = TxbEmailAccount.Text
        mEmailPassword = TxbEmailPassword.Text
        mEmailServer = TxbEmailServer.Text
        mEmailPort = TxbEmailPort.Text
        mEmailSSL = If(ChkEmailSSL.Checked, "1", "0")
        If New SyrevanUtils().SaveEmailData() Then
            Close()
        Else
            MsgBox("Error al guardar Datos Correo Electronico")
        End If
    End Sub
End Class
