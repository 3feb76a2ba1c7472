''' <summary>
''' LoadSale, SaveSale, CleanUpSales, RequestRfc and CheckBdPdvCurrentSales against the SQL
''' Server and 7-Zip stand-ins.
''' </summary>
Public Class SaleTests

    ''' <summary>
    ''' Runs once before the class's first test and builds two yearly billing databases. Their rows
    ''' include an invoice whose folio is 0, with its tickets in RfcTkt, an invoice with status "0",
    ''' and rows on both sides of a year boundary, for the RequestRfc and LoadSale tests.
    ''' </summary>
    Shared Sub New()
        TestEnv.Sql("CREATE DATABASE [BDRfc_000999_2025]")
        TestEnv.Sql("CREATE TABLE RfcFacturas (RfcFacturas_FolioNota int, RfcFacturas_Factura int, RfcFacturas_Fecha datetime, RfcFacturas_StatusFac char(1))
            CREATE TABLE RfcTkt (RfcTkt_Tkt int, RfcTkt_Fac int)
            INSERT INTO RfcFacturas VALUES (101, 5001, '20250315 18:00:00', '1'), (0, 5002, '20250316 09:00:00', '1'), (103, 5003, '20250316 10:00:00', '0'),
                                           (99, 5000, '20250314 23:00:00', '1'), (150, 5004, '20251231 20:00:00', '1')
            INSERT INTO RfcTkt VALUES (104, 5002), (102, 5002), (0, 5002)", "BDRfc_000999_2025")
        TestEnv.Sql("CREATE DATABASE [BDRfc_000999_2026]")
        TestEnv.Sql("CREATE TABLE RfcFacturas (RfcFacturas_FolioNota int, RfcFacturas_Factura int, RfcFacturas_Fecha datetime, RfcFacturas_StatusFac char(1))
            CREATE TABLE RfcTkt (RfcTkt_Tkt int, RfcTkt_Fac int)
            INSERT INTO RfcFacturas VALUES (7, 6001, '20260102 10:00:00', '1'), (8, 6002, '20260301 10:00:00', '1')", "BDRfc_000999_2026")
    End Sub

    ''' <summary>
    ''' The live database BDPdv, made anew with today's three accounts.
    ''' </summary>
    Private Shared Sub ResetLiveDb()
        ' Dropping BDPdv when it exists gives each test that calls this the same three live
        ' accounts, dated today.
        TestEnv.Sql("IF EXISTS (SELECT * FROM sys.databases WHERE name = 'BDPdv') DROP DATABASE [BDPdv]")
        TestEnv.MakeSaleDb("BDPdv", Date.Now.ToString("yyyyMMdd"))
    End Sub

    ''' <summary>
    ''' LoadSale's Dset with account 1 edited to a subtotal of 200, encoded as the caller sends it.
    ''' </summary>
    Private Shared Function EditedDset(objLoaded As JObject) As String
        ' The Dset is decoded, edited, then compressed and Base64-encoded again, which reverses
        ' TestEnv.Unpack. The decimal settings keep subtotals as Decimal.
        Dim dsSale = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataSet)(TestEnv.Unpack(CStr(objLoaded("Dset"))), JSONDecimalSettings)
        dsSale.Tables("PdvCta").Rows(0)("PdvCta_Sub") = 200D
        Return Convert.ToBase64String(CompressString(Newtonsoft.Json.JsonConvert.SerializeObject(dsSale, JSONDecimalSettings)))
    End Function

    ''' <summary>
    ''' The backups made by MakeBackup hold 100 here, as the untouched copies below show, and the
    ''' edit sets it to 200.
    ''' </summary>
    Private Const SubOfAccount1 As String = "SELECT PdvCta_Sub FROM PdvCta WHERE PdvCta_Con = 1"

    ''' <summary>
    ''' LstFol unpacks to a JSON array whose items are joined with commas.
    ''' </summary>
    Private Shared Function Folios(strLstFol As String) As String
        Return String.Join(",", JArray.Parse(TestEnv.Unpack(strLstFol)))
    End Function

    <Fact>
    Public Sub LoadSale_InstallsPastDayAndHandsItOut()
        TestEnv.MakeBackup("20250315")
        ' With a fourth argument of "1", the reply also lists invoiced folios for the two bounds,
        ' the same list RequestRfc gives.
        Dim objReply = TestEnv.Call_("LoadSale", "admin", "admin", "20250315", "1", "20250315", "20250316 23:59:59", "10.0.0.5")
        Assert.Equal("200", CStr(objReply("Status")))
        ' FechaVta puts the date in month, day, two-digit-year order.
        Assert.Equal("031525", CStr(objReply("FechaVta")))
        Assert.Equal(16D, CDec(objReply("PdvPrm_Iva")))
        Assert.Equal("1,2,3", TestEnv.Unpack(CStr(objReply("PdvPrm_VecPdv"))))
        Assert.Equal("000101,000102,000104", Folios(CStr(objReply("LstFol"))))
        Dim dsSale = Newtonsoft.Json.JsonConvert.DeserializeObject(Of DataSet)(TestEnv.Unpack(CStr(objReply("Dset"))), JSONDecimalSettings)
        Assert.Equal({"PdvCta", "PdvCdx", "PdvPag", "PdvPlu", "RfcFac", "PdvTax", "SyrevanDat"}, dsSale.Tables.Cast(Of DataTable).Select(Function(dt) dt.TableName))
        ' The exact 58.58 comparison holds only if JSONDecimalSettings reads amounts as Decimal.
        Assert.Equal(58.58D, dsSale.Tables("PdvCta").Rows(1)("PdvCta_Tot"))
        Assert.Equal(dsSale.Tables("PdvCta").Rows(0)("PdvCta_Fec"), dsSale.Tables("PdvCta").Rows(0)("PdvCta_FecImp"))
        Assert.Equal("Cafe", dsSale.Tables("PdvPlu").Rows(0)("PdvPlu_Des"))
        ' Loading a past day leaves its .7z under mPathRootBDBakDat.
        Assert.True(IO.File.Exists(mPathRootBDBakDat & "20250315.7z"))

        ' A day with no backup answers 201, and a wrong password answers 1001.
        Assert.Equal("201", CStr(TestEnv.Call_("LoadSale", "admin", "admin", "20240101", "0", "", "", "10.0.0.5")("Status")))
        Assert.Equal("1001", CStr(TestEnv.Call_("LoadSale", "admin", "bad", "20250315", "0", "", "", "10.0.0.5")("Status")))
    End Sub

    <Fact>
    Public Sub LoadSale_TodayWithoutBackupReadsLiveDb()
        ResetLiveDb()
        ' For today, with no backup, the live BDPdv is read directly and its name is returned in
        ' DBName.
        Dim objReply = TestEnv.Call_("LoadSale", "admin", "admin", Date.Now.ToString("yyyyMMdd"), "0", "", "", "10.0.0.5")
        Assert.Equal("200", CStr(objReply("Status")))
        Assert.Equal("BDPdv", CStr(objReply("DBName")))
        Assert.Equal(3, JObject.Parse(TestEnv.Unpack(CStr(objReply("Dset"))))("PdvCta").Count())
    End Sub

    <Fact>
    Public Sub SaveSale_WritesEditIntoBackupAndKeepsOldZipInBDBak()
        ' MakeBackup returns the path of the zip it wrote, which QueryBackup opens below.
        Dim strZip As String = TestEnv.MakeBackup("20250410")
        Dim strDset As String = EditedDset(TestEnv.Call_("LoadSale", "admin", "admin", "20250410", "0", "", "", "10.0.0.5"))
        ' With this flag pattern, the edit is written into the returned zip together with the
        ' caller address given as the fifth argument. The copy under mPathRootBDBak keeps 100, and
        ' the working database is dropped afterwards.
        Dim objReply = TestEnv.Call_("SaveSale", "admin", "admin", "20250410", "1", "10.0.0.7", strDset, "0", "1", "0", "0", "0")
        Assert.Equal("Venta respaldada 20250410", CStr(objReply("Msg")))
        Assert.Equal(200D, CDec(TestEnv.QueryBackup(strZip, SubOfAccount1)))
        Assert.Equal("10.0.0.7", TestEnv.QueryBackup(strZip, "SELECT ManSyrevan_Ip FROM ManSyrevan"))
        Assert.Equal(100D, CDec(TestEnv.QueryBackup(TestEnv.BackupFile(mPathRootBDBak, "20250410"), SubOfAccount1)))
        Assert.Equal(0, CInt(TestEnv.Sql("SELECT COUNT(*) FROM sys.databases WHERE name = 'BDPdv20250410_MP'")))
    End Sub

    <Fact>
    Public Sub SaveSale_InvertedKeepsOriginalAndMovesLiveFolios()
        ResetLiveDb()
        Dim strZip As String = TestEnv.MakeBackup("20250411")
        Dim strDset As String = EditedDset(TestEnv.Call_("LoadSale", "admin", "admin", "20250411", "0", "", "", "10.0.0.5"))
        ' The pattern "0","0","1" with 500 inverts the save. The original zip keeps 100 and the
        ' copy under mPathRootBDBak takes the edit. Live accounts with a folio above zero are
        ' renumbered from 500 plus one in account order, so two of them become 501 and 502.
        Dim objReply = TestEnv.Call_("SaveSale", "admin", "admin", "20250411", "1", "10.0.0.7", strDset, "0", "0", "1", "500", "0")
        Assert.Equal("200", CStr(objReply("Status")))
        Assert.Equal(100D, CDec(TestEnv.QueryBackup(strZip, SubOfAccount1)))
        Assert.Equal(200D, CDec(TestEnv.QueryBackup(TestEnv.BackupFile(mPathRootBDBak, "20250411"), SubOfAccount1)))
        Assert.Equal("501,502", String.Join(",", TestEnv.Sql("SELECT GROUP_CONCAT(PdvCta_Fol) FROM (SELECT PdvCta_Fol FROM PdvCta WHERE PdvCta_Fol > 0 ORDER BY PdvCta_Con)", "BDPdv")))
    End Sub

    <Fact>
    Public Sub CleanUpSales_DropsDaysAndTheirFolders()
        TestEnv.MakeBackup("20250412")
        Assert.Equal("200", CStr(TestEnv.Call_("LoadSale", "admin", "admin", "20250412", "0", "", "", "10.0.0.5")("Status")))
        ' Only one of the two listed days was loaded, yet the three-digit count covers both.
        Dim objReply = TestEnv.Call_("CleanUpSales", "admin", "admin", "20250412,20250413", "10.0.0.5")
        Assert.Equal("002 Archivo(s) Limpiados", CStr(objReply("Msg")))
        Assert.Equal(0, CInt(TestEnv.Sql("SELECT COUNT(*) FROM sys.databases WHERE name = 'BDPdv20250412_MP'")))
        ' Cleaning removes the day's working database and its folder under tmpBD.
        Assert.False(IO.Directory.Exists(mPathDocs & "tmpBD" & IO.Path.DirectorySeparatorChar & "BDPdv20250412_MP"))
    End Sub

    <Fact>
    Public Sub RequestRfc_ListsInvoicedFoliosWithinAndAcrossYears()
        ' Tracing the first range: folio 101 is taken directly. Folio 103 is skipped because its
        ' status is "0". Invoice 5002 has folio 0, so its RfcTkt tickets 104, 102 and 0 are used,
        ' and the 0 is dropped. Folios 99 and 150 fall outside the range. The result is sorted and
        ' padded to six digits.
        Dim objReply = TestEnv.Call_("RequestRfc", "admin", "admin", "20250315", "20250316 23:59:59", "10.0.0.5")
        Assert.Equal("000101,000102,000104", Folios(CStr(objReply("LstFol"))))
        Assert.Equal({101, 102, 104}, JObject.Parse(TestEnv.Unpack(CStr(objReply("Dset"))))("RfcFac").Select(Function(r) CInt(r("FolioNota"))))
        ' This range crosses the year boundary, so both yearly databases are read: 150 comes from
        ' the first and 7 from the second, while 8 is past the end.
        objReply = TestEnv.Call_("RequestRfc", "admin", "admin", "20251201", "20260131 23:59:59", "10.0.0.5")
        Assert.Equal("000007,000150", Folios(CStr(objReply("LstFol"))))
        ' RequestRfc answers a wrong password with 1101, not 1001.
        Assert.Equal("1101", CStr(TestEnv.Call_("RequestRfc", "admin", "bad", "20250315", "20250316", "10.0.0.5")("Status")))
    End Sub

    <Fact>
    Public Sub RequestRfc_WithoutBillingServerAnswersNoFolios()
        ' The sixth argument, the billing server, is blanked. Finally restores it so that later
        ' tests can reach billing again.
        TestEnv.Call_("UpdateData", "admin", "admin", TestEnv.Server, "sa", "pw", "", "sa", "pw", "000999", "8080", "81", "10.0.0.5")
        Try
            Dim objReply = TestEnv.Call_("RequestRfc", "admin", "admin", "20250315", "20250316", "10.0.0.5")
            Assert.Equal("200", CStr(objReply("Status")))
            ' The reply still succeeds, and the list holds this fixed value instead of folios.
            Assert.Equal("AAAAAA", Folios(CStr(objReply("LstFol"))))
        Finally
            TestEnv.Call_("UpdateData", "admin", "admin", TestEnv.Server, "sa", "pw", TestEnv.Server, "sa", "pw", "000999", "8080", "81", "10.0.0.5")
        End Try
    End Sub

    <Fact>
    Public Sub CheckBdPdvCurrentSales_TellsAccountsPaidAndLastFolio()
        ResetLiveDb()
        Dim objReply = TestEnv.Call_("CheckBdPdvCurrentSales", "admin", "admin", "10.0.0.5")
        ' For a fresh live database, status "2" comes with the last folio, 102. Once every folio
        ' is zero the status becomes "1", and with no accounts it becomes "0".
        Assert.Equal("2", CStr(objReply("Status")))
        Assert.Equal(102, CInt(objReply("Folio")))
        TestEnv.Sql("UPDATE PdvCta SET PdvCta_Fol = 0", "BDPdv")
        Assert.Equal("1", CStr(TestEnv.Call_("CheckBdPdvCurrentSales", "admin", "admin", "10.0.0.5")("Status")))
        TestEnv.Sql("DELETE FROM PdvCta", "BDPdv")
        Assert.Equal("0", CStr(TestEnv.Call_("CheckBdPdvCurrentSales", "admin", "admin", "10.0.0.5")("Status")))
    End Sub

End Class
