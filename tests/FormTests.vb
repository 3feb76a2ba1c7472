''' <summary>
''' GartaLor's windows, under Xvfb.
''' </summary>
Public Class FormTests
    Implements IClassFixture(Of TestEnv)

    ''' <summary>
    ''' Searches the whole control tree. Single fails the test if the name is missing or appears
    ''' twice.
    ''' </summary>
    Private Shared Function Ctl(frmWindow As Form, strName As String) As Control
        Return frmWindow.Controls.Find(strName, True).Single()
    End Function

    <Fact>
    Public Sub Open_CreatesFoldersAndShowsSettings()
        ' Removing the logs folder first lets the assertion after Show prove that opening the
        ' window recreates it.
        IO.Directory.Delete(mPathDocs & "zLogs", True)
        Dim objData = TestEnv.Call_("RequestData", "admin", "admin", "10.0.0.5")
        Dim frmCfg As New GartaLor.FrmWSDLCfg
        frmCfg.Show()
        Assert.True(IO.Directory.Exists(mPathDocs & "zLogs"))
        ' Each box must show what RequestData returns, except the licence box, which is compared
        ' with the fixed licence value.
        Assert.Equal({CStr(objData("PdvSvr")), CStr(objData("FacUsr")), "000999", CStr(objData("Port")), CStr(objData("TSR"))},
                     {"TxbSQLPdvServ", "TxbSQLFactUsr", "TxbSQLFactLic", "TxbPortHfs", "TxbPortTSR"}.Select(Function(n) Ctl(frmCfg, n).Text))
        frmCfg.Close()
    End Sub

    <Fact>
    Public Sub Grabar_SavesSettingsAndCloses()
        Dim strHfs As String = CStr(TestEnv.Call_("RequestData", "admin", "admin", "10.0.0.5")("Port"))
        Dim frmCfg As New GartaLor.FrmWSDLCfg
        frmCfg.Show()
        Ctl(frmCfg, "TxbSQLPdvUser").Text = "operador"
        ' "abc" is not a number and " 87" has a leading space. After saving, the port keeps its
        ' earlier value and TSR is stored as "87", so an invalid port is ignored and spaces are
        ' trimmed.
        Ctl(frmCfg, "TxbPortHfs").Text = "abc"
        Ctl(frmCfg, "TxbPortTSR").Text = " 87"
        CType(Ctl(frmCfg, "BtnSave"), Button).PerformClick()
        ' Saving closes and disposes the window.
        Assert.True(frmCfg.IsDisposed)
        Dim objData = TestEnv.Call_("RequestData", "admin", "admin", "10.0.0.5")
        Assert.Equal({"operador", strHfs, "87"}, {"PdvUsr", "Port", "TSR"}.Select(Function(k) CStr(objData(k))))
        frmCfg = New GartaLor.FrmWSDLCfg
        frmCfg.Show()
        ' An empty TSR box must not clear the stored value, which stays "87".
        Ctl(frmCfg, "TxbPortTSR").Text = ""
        CType(Ctl(frmCfg, "BtnSave"), Button).PerformClick()
        Assert.Equal("87", CStr(TestEnv.Call_("RequestData", "admin", "admin", "10.0.0.5")("TSR")))
    End Sub

    <Fact>
    Public Sub EmailWindow_ShowsAndSavesEmailSettings()
        TestEnv.Call_("UpdateEmailData", "admin", "admin", "uno@example.com", "clave", "127.0.0.1", "25", "0", "10.0.0.5")
        Dim frmCfg As New GartaLor.FrmWSDLCfg
        frmCfg.Show()
        CType(Ctl(frmCfg, "BtnCfgEmail"), Button).PerformClick()
        ' The email window is found among the open forms. Single fails if it did not open or
        ' opened twice.
        Dim frmEmail As Form = Application.OpenForms.OfType(Of GartaLor.FrmEmailSetup).Single()
        Assert.Equal("uno@example.com", Ctl(frmEmail, "TxbEmailAccount").Text)
        Assert.Equal("clave", Ctl(frmEmail, "TxbEmailPassword").Text)
        Ctl(frmEmail, "TxbEmailAccount").Text = "dos@example.com"
        ' Checking SSL must be stored as EmailSSL "1".
        CType(Ctl(frmEmail, "ChkEmailSSL"), CheckBox).Checked = True
        CType(Ctl(frmEmail, "BtnSave"), Button).PerformClick()
        frmCfg.Close()
        Dim objEmail = TestEnv.Call_("RequestEmailData", "admin", "admin", "1", "10.0.0.5")
        ' The untouched password must survive the save unchanged.
        Assert.Equal({"dos@example.com", "clave", "1"}, {"EmailAccount", "EmailPassword", "EmailSSL"}.Select(Function(k) CStr(objEmail(k))))
    End Sub

End Class
