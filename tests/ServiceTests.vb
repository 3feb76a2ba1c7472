''' <summary>
''' RequestData, UpdateData, BKSale and DataRecordToDebugString.
''' </summary>
Public Class ServiceTests
    Implements IClassFixture(Of TestEnv)

    <Fact>
    Public Sub RequestData_AnswersSettingsOrRefuses()
        ' RequestData returns the settings that TestEnv stored through UpdateData before any test
        ' ran, so both servers equal TestEnv.Server and FacLic is "000999".
        Dim objReply = TestEnv.Call_("RequestData", "admin", "admin", "10.0.0.5")
        Assert.Equal("200", CStr(objReply("Status")))
        Assert.Equal(TestEnv.Server, CStr(objReply("PdvSvr")))
        Assert.Equal(TestEnv.Server, CStr(objReply("FacSvr")))
        Assert.Equal("000999", CStr(objReply("FacLic")))
        Assert.Equal("1001", CStr(TestEnv.Call_("RequestData", "admin", "bad", "10.0.0.5")("Status")))
    End Sub

    <Fact>
    Public Sub UpdateData_WritesWhatRequestDataReturns()
        ' Arguments follow UpdateData's order: service user and password, PDV server, user and
        ' password, FAC server, user and password, license, Port, TSR, then the caller's IP.
        Dim objReply = TestEnv.Call_("UpdateData", "admin", "admin", TestEnv.Server, "pdvuser", "pdvpass", TestEnv.Server, "facuser", "facpass", "000999", "8095", "86", "10.0.0.5")
        Assert.Equal("200", CStr(objReply("Status")))
        ' An unknown user gets 1001, and the check below shows that the refused call stored none
        ' of its "x" values.
        Assert.Equal("1001", CStr(TestEnv.Call_("UpdateData", "intruso", "admin", "x", "x", "x", "x", "x", "x", "x", "1", "2", "10.0.0.5")("Status")))
        objReply = TestEnv.Call_("RequestData", "admin", "admin", "10.0.0.5")
        Assert.Equal({"pdvuser", "pdvpass", "facuser", "facpass", "8095", "86"},
                     {"PdvUsr", "PdvPas", "FacUsr", "FacPas", "Port", "TSR"}.Select(Function(k) CStr(objReply(k))))
    End Sub

    <Fact>
    Public Sub BKSale_CopiesBackupToDownloadFolder()
        ' This gives mStrSierraBDBakPath\2025\BK20250501.zip. The text "zip" stands in for the
        ' archive, since BKSale only copies the file.
        Dim strZip As String = TestEnv.BackupFile(mStrSierraBDBakPath, "20250501")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(strZip))
        IO.File.WriteAllText(strZip, "zip")
        Dim objReply = TestEnv.Call_("BKSale", "admin", "admin", "20250501", "10.0.0.5")
        Assert.Equal("200", CStr(objReply("Status")))
        Assert.Equal("TSR", CStr(objReply("Method")))
        ' The expected value is read back instead of fixed, because an earlier UpdateData may have
        ' changed Port from 8080 to 8095.
        Assert.Equal(CStr(TestEnv.Call_("RequestData", "admin", "admin", "10.0.0.5")("Port")), CStr(objReply("Port")))
        Assert.Equal("zip", IO.File.ReadAllText(IO.Path.Combine(mPathDocs, "bk", "BK20250501.zip")))
        ' The same day written with dashes is refused with 604.
        Assert.Equal("604", CStr(TestEnv.Call_("BKSale", "admin", "admin", "2025-05-01", "10.0.0.5")("Status")))
    End Sub

    <Fact>
    Public Sub DataRecordToDebugString_RendersValuesAndLists()
        Dim dtRecord As New DataTable
        dtRecord.Columns.Add("Activo", GetType(Boolean))
        dtRecord.Columns.Add("Total", GetType(Decimal))
        dtRecord.Columns.Add("Folios", GetType(String))
        dtRecord.Columns.Add("Nombre", GetType(String))
        dtRecord.Rows.Add(True, 12.5D, " 3, 7 ,9 ", "a, b")
        Using rdrRecord = dtRecord.CreateDataReader()
            rdrRecord.Read()
            ' Folios is trimmed into a list even when no names are passed, but Nombre is listed
            ' only when named, and its name matches regardless of case.
            Assert.Equal("Activo: 1, Total: 12.5, Folios: [3,7,9], Nombre: a, b", DataRecordToDebugString(rdrRecord))
            Assert.Equal("Activo: 1, Total: 12.5, Folios: [3,7,9], Nombre: [a,b]", DataRecordToDebugString(rdrRecord, {"NOMBRE"}))
        End Using
    End Sub

End Class
