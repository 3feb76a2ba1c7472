''' <summary>
''' Settings window for the SQL connection values and two port numbers, which are kept in variables
''' declared outside this class. On load it creates the documents, log, binary and data folders,
''' sets mStrSucIdEmail to "000", and fills the text boxes through LoadCfg. Saving copies the boxes
''' back into those variables and writes them out, and the window closes only when both writes
''' succeed.
''' </summary>
Public Class FrmWSDLCfg

    Private Sub FrmWSDLCfg_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'INICIALIZA DIRECTORIOS
        IO.Directory.CreateDirectory(mPathDocs)
        IO.Directory.CreateDirectory(mPathDocs & "zLogs")
        IO.Directory.CreateDirectory(mPathRootBin)
        IO.Directory.CreateDirectory(mPathRootData)
        mStrSucIdEmail = "000"
        LoadCfg()
    End Sub

    Public Function SaveCfg() As Boolean
        Try
            mStrSQLPdvSvr = TxbSQLPdvServ.Text
            mStrSQLPdvUsr = TxbSQLPdvUser.Text
            mStrSQLPdvPas = TxbSQLPdvPass.Text
            mStrSQLFacSvr = TxbSQLFactSvr.Text
            mStrSQLFacUsr = TxbSQLFactUsr.Text
            mStrSQLFacPas = TxbSQLFactPas.Text
            mStrSQLFacLic = TxbSQLFactLic.Text
            Dim vPortHfs As Integer
            ' A blank or non-numeric HFS port keeps the previous value: typing "abc" while
            ' mPortHfs is "8080" leaves 8080, and the box is rewritten with it.
            If Not Integer.TryParse(TxbPortHfs.Text, vPortHfs) Then vPortHfs = CInt(mPortHfs)
            mPortHfs = CStr(vPortHfs)
            TxbPortHfs.Text = mPortHfs
            ' Likewise an empty or non-numeric TSR port keeps the previous one instead of 0.
            Dim vPortTsr As Integer
            If Integer.TryParse(TxbPortTSR.Text, vPortTsr) Then mIntPortWSDL = vPortTsr
            TxbPortTSR.Text = CStr(mIntPortWSDL)
            mPortTsr = TxbPortTSR.Text
            ' And, unlike AndAlso, runs both writes even when the first returns False, so the port
            ' is still saved.
            Return WriteWSDLParam() And Save_Param_PortWSDL(CStr(mIntPortWSDL))
        Catch ex As Exception
            ' Any exception shows its message and returns False, which keeps the window open.
            MsgBox(ex.Message)
            Return False
        End Try
    End Function

    Public Sub LoadCfg()
        ' Both reads run before the boxes are filled, so the boxes show the stored values.
        ReadWSDLParam()
        Read_Param_gral()
        TxbSQLPdvServ.Text = mStrSQLPdvSvr
        TxbSQLPdvUser.Text = mStrSQLPdvUsr
        TxbSQLPdvPass.Text = mStrSQLPdvPas
        TxbSQLFactSvr.Text = mStrSQLFacSvr
        TxbSQLFactUsr.Text = mStrSQLFacUsr
        TxbSQLFactPas.Text = mStrSQLFacPas
        TxbSQLFactLic.Text = mStrSQLFacLic
        TxbPortHfs.Text = mPortHfs
        TxbPortTSR.Text = CStr(mIntPortWSDL)
    End Sub

    Private Sub BtnSave_Click(sender As Object, e As EventArgs) Handles BtnSave.Click
        ' The window stays open when saving failed, so the edited settings are not lost.
        If SaveCfg() Then Close()
    End Sub

    Private Sub BtnCfgEmail_Click(sender As Object, e As EventArgs) Handles BtnCfgEmail.Click
        'CONFIGURACION MAIL
        Dim mFrmEmails As New FrmEmailSetup
        ' Show returns without waiting for the email window to close, so Read_regs_email runs
        ' right after that window opens.
        mFrmEmails.Show()
        Read_regs_email()
    End Sub
End Class
