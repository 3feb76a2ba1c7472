Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Web
Imports System.IO
Imports BelroTo.VarSubsFuncsPdv
Imports BelroTo.VarsSubsFuncs
Imports BelroTo.SQLiteFuncs
Imports BelroTo.Encryption


''' <summary>
''' Serves web-service requests that move a daily sales database between its zipped backup and SQL
''' Server, and that read or update connection, mail and invoice-folio data. Each request method
''' checks user and password against the configured pair, does its work, and returns its response
''' object as indented JSON in a UTF-8 MemoryStream, with failures reported as numeric status
''' strings. LoadSale extracts BK&lt;date&gt;.zip, attaches it as BDPdv&lt;date&gt;_MP and returns
''' its tables compressed through ReadSQLDB. SaveSale writes the edited tables back, detaches the
''' database and rezips it. Much state, such as dsPdv, the table variables and mStrSQLMsg, is
''' declared outside the class and passes between methods.
''' </summary>
Public Class SyrevanUtils
    ''' <summary>
    ''' Date string of the current request, made of yyyyMMdd digits. LeeFoliosFacturados takes its
    ''' first four characters for the year in its log messages, so callers set it before reading
    ''' folios.
    ''' </summary>
    Dim strDateF As String
    ''' <summary>
    ''' Whether the host has an ASP.NET application context. SaveSale and BKSale each recompute it
    ''' before choosing where the bk download folder goes.
    ''' </summary>
    Dim bolIIS As Boolean = True
    ''' <summary>
    ''' Invoiced note folios, zero-padded to six characters, built by LeeFoliosFacturados and
    ''' serialized as the LstFol response field. It lives on the instance, so a LoadSale that does
    ''' not read folios returns whatever an earlier call on the same instance left, or ["AA"] when
    ''' the list is empty.
    ''' </summary>
    Dim ListFoliosDB As New List(Of String)
    ''' <summary>
    ''' Set by LeeFoliosFacturados when an invoicing database is missing or its query fails. When no
    ''' folios were found, this flag makes the list carry "XX" instead of staying empty.
    ''' </summary>
    Dim bolNoRfcAccess As Boolean = False

    ''' <summary>
    ''' Loads one day's sales for editing. It validates the credentials and the date, resolves the
    ''' backup zip, and recreates the database from it, or reads the live BDPdv for today when no
    ''' zip exists. It returns status, parameters, the dataset and the folio list. strFact = "1"
    ''' also reads invoiced folios between strFactDateBegin and strFactDateEnd. strReadModBkFile
    ''' picks which backup tree is read and whether the original payload is archived.
    ''' </summary>
    Public Function LoadSale(usr As String, pass As String, strDBDate As String, strFact As String, strFactDateBegin As String, strFactDateEnd As String, stIp As String, Optional strReadModBkFile As String = "0") As Object
        CheckCfgExe()
        mIp = stIp
        strDateF = strDBDate
        Dim strStatus As String = String.Empty
        Dim strMsg As String = String.Empty
        ' For strDBDate "12345678" the name is "BDPdv12345678_MP", and the backup is
        ' BK12345678.zip under the year folder "1234".
        Dim strDBName As String = "BDPdv" + strDBDate + "_MP"
        Dim strDBBackFile As String
        Read_Param_gral()
        ssUser = usr
        ssPass = pass

        ' A user and password check of this form opens every request method. The user must equal
        ' ssUserDef and the password must equal ssPassDef decrypted with mStrEncDecPass. A
        ' mismatch sets 1001 and jumps to e1, so a response is still built and returned.
        If ssUser = ssUserDef Then
            If ssPass = Decrypt(ssPassDef, mStrEncDecPass) Then
            Else
                strStatus = "1001"
                strMsg = "Error user/Pass"
                GoTo e1
            End If
        Else
            strStatus = "1001"
            strMsg = "Error User/pass"
            GoTo e1
        End If


        ' Only a non-empty, all-digit string passes. Anything else returns 201 before any path is
        ' built, so Substring(0, 4) and the file names below see nothing but digits.
        If Not IsDateName(strDBDate) Then
            strStatus = "201"
            strMsg = "Archivo respaldo no encontrado " + strDBDate
            GoTo e1
        End If

        strDBName = "BDPdv" + strDBDate + "_MP"

        ' "1" reads from mPathRootBDBak; "0" and any other value read from mStrSierraBDBakPath.
        ' Only "0" later archives the original payload through SaveOriginalSaleDatFile.
        If strReadModBkFile = "0" Then
            strDBBackFile = mStrSierraBDBakPath + strDBDate.Substring(0, 4) + "\BK" + strDBDate + ".zip"
        ElseIf strReadModBkFile = "1" Then
            strDBBackFile = mPathRootBDBak + strDBDate.Substring(0, 4) + "\BK" + strDBDate + ".zip"
        Else
            strDBBackFile = mStrSierraBDBakPath + strDBDate.Substring(0, 4) + "\BK" + strDBDate + ".zip"
        End If

        ' Cleared so a failed read carries no earlier sale into the response. With no tables in
        ' dsPdv the Dset field stays empty, and FechaVta is blank.
        mFechaVta = String.Empty
        dsPdv = New DataSet

        Try

            If File.Exists(strDBBackFile) Then
                ' The working folders are created up front. CreateDirectory does nothing when a
                ' folder already exists, so repeating this on every call is cheap.
                Directory.CreateDirectory(mPathDocs & "tmpBD\")
                Directory.CreateDirectory(mPathDocs & "zLogs\")
                Directory.CreateDirectory(mPathRootBDBak)
                Directory.CreateDirectory(mPathRootBDBakDat)

                ' Reloads the SQL connection settings used by SQLCmdDrop, SQLCmdAttach and
                ' ReadSQLDB. A bad configuration returns 205 before the server is contacted.
                If ReadWSDLParam() = False Then
                    strStatus = "205"
                    strMsg = "Error en archivo wsdl.cfg " + strDBDate
                    WriteErrLog(strMsg)
                    GoTo e1
                End If

                ' Any existing BDPdv<date>_MP is dropped first, so the attach below can create the
                ' database from the freshly extracted files. The steps run in order and stop at
                ' the first failure: 202 for the drop, 204 for extraction, 203 for the attach and
                ' 214 for the read. The messages for 202, 203 and 214 append mStrSQLMsg, which
                ' SQLCmdDrop and SQLCmdAttach set when they fail.
                If SQLCmdDrop(strDBName) Then

                    ' The zip is unpacked into tmpBD\<dbName>. SQLCmdAttach expects the data and
                    ' log files in its bdpdv subfolder.
                    If ExtractZip(strDBBackFile, mPathDocs & "tmpBD\" + strDBName) Then

                        ' Change_Perms runs on the bdpdv subfolder that holds the extracted data
                        ' and log files, before they are attached.
                        Change_Perms(mPathDocs & "tmpBD\" + strDBName + "\bdpdv")

                        If SQLCmdAttach(strDBName) Then
                            If ReadSQLDB(strDBName, strDBDate, strFact, strFactDateBegin, strFactDateEnd) Then
                                strStatus = "200"
                                strMsg = "Venta Instalada " + strDBDate
                            Else
                                strStatus = "214"
                                strMsg = "Error al adjuntar Base de Datos " + strDBDate + " - " + mStrSQLMsg
                            End If
                        Else
                            strStatus = "203"
                            strMsg = "Error al adjuntar Base de Datos " + strDBDate + " - " + mStrSQLMsg
                        End If
                    Else
                        strStatus = "204"
                        strMsg = "Error 7z " + strDBDate
                    End If
                Else
                    strStatus = "202"
                    strMsg = "Error al borrar Base de Datos Anterior " + strDBDate + " - " + mStrSQLMsg
                End If
            Else ' Archivo no encontrado, checa si es BDPDV
                ' Without a backup zip, only today's date (local clock, yyyyMMdd) falls back to
                ' reading the live BDPdv database directly. No drop, extraction or attach happens,
                ' and strDBName becomes "BDPdv" in the response. Any other date reports 201.
                Select Case strDBDate
                    Case Date.Now.ToString("yyyyMMdd")
                        strDBName = "BDPdv"
                        If ReadSQLDB(strDBName, strDBDate, strFact, strFactDateBegin, strFactDateEnd) Then
                            strStatus = "200"
                            strMsg = "Venta Instalada " + strDBDate
                        Else
                            strStatus = "215"
                            strMsg = "Error al adjuntar Base de Datos " + strDBDate + " - " + mStrSQLMsg
                        End If
                    Case Else
                        strStatus = "201"
                        strMsg = "Archivo respaldo no encontrado " + strDBDate
                End Select
            End If
        Catch ex As Exception
            ' Exceptions from the file or SQL steps become 206 with the exception text. The
            ' response is still built below.
            strStatus = "206"
            strMsg = ex.Message
            WriteErrLog("206 - " + ex.Message)
        End Try

' Common exit. Every path, including the credential and date failures reached by GoTo, builds the
' response here from whatever strStatus, strMsg and the shared fields hold.
e1:
        Dim fs As Byte() = Nothing
        Dim strFileBD As String = String.Empty
        Dim strComp As String = String.Empty
        Dim strCompFol As String = String.Empty
        Dim strCompFol64 As String = String.Empty

        ' The dataset is turned into indented JSON with JSONDecimalSettings, passed through
        ' CompressString, then encoded to Base64 for the Dset field. A compression failure
        ' replaces the status with 210, even when the load itself succeeded.
        If dsPdv.Tables.Count > 0 Then
            strComp = JsonConvert.SerializeObject(dsPdv, Newtonsoft.Json.Formatting.Indented, JSONDecimalSettings)
            Try
                fs = CompressString(strComp)
                strFileBD = Convert.ToBase64String(fs.ToArray())
            Catch ex As Exception
                strMsg = ex.Message
                strStatus = "210"
                WriteErrLog("210 - " + ex.Message)
            End Try
        End If

        ' An empty folio list is returned as ["AA"] rather than []. LeeFoliosFacturados uses "XX"
        ' for an incomplete lookup and RequestRfc uses "AAAAAA", so a reader can tell these cases
        ' apart.
        If ListFoliosDB.Count = 0 Then
            ListFoliosDB.Add("AA")
        End If
        ' Sorted so that the list order does not depend on how the SQL results were merged. Padded
        ' folios such as "000007" and "000042" sort in numeric order.
        ListFoliosDB.Sort()

        ' The list is serialized, compressed and Base64-encoded the same way as the dataset. A
        ' failure here sets 211.
        strCompFol = JsonConvert.SerializeObject(ListFoliosDB, Newtonsoft.Json.Formatting.Indented, JSONDecimalSettings)
        Try
            strCompFol64 = Convert.ToBase64String(CompressString(strCompFol).ToArray())
        Catch ex As Exception
            strMsg = ex.Message
            strStatus = "211"
            WriteErrLog("211 - " + ex.Message)
        End Try

        ' Only a successful read in mode "0" archives the Base64 payload as <date>_or.dat inside
        ' <date>.7z. This is the counterpart of the _mod snapshot that SaveSale stores.
        If dsPdv.Tables.Count > 0 Then
            If strReadModBkFile = "0" Then
                SaveOriginalSaleDatFile(strDBDate, strFileBD)
            End If

        End If

        ' Debug mode writes four files under mPathDocs, named after strDBName: the Base64 payload,
        ' that payload decompressed back for comparison, the folio JSON, and the Base64 folio
        ' payload. Each write has its own Try, so one failure does not stop the others.
        If mBolDebug = True Then
            Dim strDebComp As String = String.Empty
            Try
                If Not IsNothing(fs) Then
                    strDebComp = DecompressString(fs)
                End If
            Catch ex As Exception
                WriteErrLog("DEBUG : " + ex.Message)
            End Try
            Try
                Dim SW As New StreamWriter(mPathDocs + strDBName + "_comp.json", False, System.Text.Encoding.UTF8)
                SW.Write(strFileBD)
                SW.Close()
            Catch ex As Exception
                WriteErrLog("DEBUG : " + ex.Message)
            End Try
            Try
                Dim SW As New StreamWriter(mPathDocs + strDBName + "_decomp.json", False, System.Text.Encoding.UTF8)
                SW.Write(strDebComp)
                SW.Close()
            Catch ex As Exception
                WriteErrLog("DEBUG : " + ex.Message)
            End Try
            Try
                Dim SW As New StreamWriter(mPathDocs + strDBName + "_Fol.json", False, System.Text.Encoding.UTF8)
                SW.Write(strCompFol)
                SW.Close()
            Catch ex As Exception
                WriteErrLog("DEBUG : " + ex.Message)
            End Try
            Try
                Dim SW As New StreamWriter(mPathDocs + strDBName + "_decompFol.json", False, System.Text.Encoding.UTF8)
                SW.Write(strCompFol64)
                SW.Close()
            Catch ex As Exception
                WriteErrLog("DEBUG : " + ex.Message)
            End Try
        End If


        WriteWSDLLog(strStatus, strMsg)

        Dim strPVecpdv64 As String = String.Empty
        ' mPdvPrm_VecPdv comes from PdvPrm in ReadSQLDB and is compressed and Base64-encoded like
        ' the other payloads. This line sits outside any Try, so an exception here leaves LoadSale
        ' instead of becoming a status.
        strPVecpdv64 = Convert.ToBase64String(CompressString(mPdvPrm_VecPdv).ToArray())

        ' mFechaVta is cleared at the start. mPdvPrm_Iva and mPdvPrm_VecPdv keep the values they
        ' last held whenever ReadSQLDB does not run.
        Dim MyDBLoadSaleJSON = New DBLoadSaleJSON() With {
            .DBDate = strDBDate,
            .DBName = strDBName,
            .Status = strStatus,
            .Msg = strMsg,
            .FechaVta = mFechaVta,
            .PdvPrm_Iva = mPdvPrm_Iva,
            .PdvPrm_VecPdv = strPVecpdv64,
            .Dset = strFileBD,
            .LstFol = strCompFol64
        }

        ' The caller receives the indented JSON as UTF-8 bytes in a MemoryStream positioned at
        ' zero.
        Return New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(MyDBLoadSaleJSON, Formatting.Indented)))

    End Function

    ''' <summary>
    ''' Reads the sale tables of database strDBName into the shared DataTables and dsPdv. It also
    ''' reads the PdvPrm row into mFechaVta, mPdvPrm_Iva and mPdvPrm_VecPdv. It returns True only
    ''' after all tables are added to dsPdv. Any exception is logged as 207 and yields False,
    ''' leaving dsPdv partly filled or empty.
    ''' </summary>
    Public Function ReadSQLDB(strDBName As String, strDBDate As String, strFact As String, strFactDateBegin As String, strFactDateEnd As String) As Boolean
        Dim bolRead As Boolean = False

        Try
            ' Called again here because ReadSQLDB is also reached directly for today's BDPdv. The
            ' SQL server, user and password come from this call.
            If ReadWSDLParam() = False Then
                WriteErrLog("Error en archivo wsdl.cfg " + strDBDate)
                bolRead = False
            Else
                ' The connection string combines the configured SQL user and password with the
                ' target database. LoadSale passes either BDPdv<date>_MP or BDPdv.
                connectionString = "Server=" + mStrSQLPdvSvr + ";uid=" + mStrSQLPdvUsr + ";pwd=" + mStrSQLPdvPas + ";database=" + strDBName
                PdvCdx = New DataTable
                PdvCta = New DataTable
                PdvPag = New DataTable
                PdvPlu = New DataTable
                PdvTax = New DataTable
                SyrevanDat = New DataTable
                Dim dtPrm As New DataTable
                ' Both calls empty the shared dataset before the new tables are added, so no table
                ' from an earlier load remains.
                dsPdv.Clear()
                dsPdv.Tables.Clear()

                Dim strSql As String
                Using thecon As New SqlConnection(connectionString)
                    thecon.Open()

                    strSql = "SELECT * FROM dbo.PdvCta ORDER BY PdvCta_Con"
                    Using sqlada As New SqlDataAdapter(strSql, thecon)
                        ' FillSchema first copies the source column types and key. PdvCta_Tot is
                        ' then added with default 0 before Fill, so every loaded row gets the
                        ' column. Its real value is computed after the connection closes.
                        sqlada.FillSchema(PdvCta, SchemaType.Source)
                        PdvCta.Columns.Add("PdvCta_Tot", GetType(Decimal)).DefaultValue = 0
                        sqlada.Fill(PdvCta)
                    End Using

                    ' Columns absent from older databases are added empty, so the dataset carries
                    ' the same PdvCta columns whatever schema the backup has. Columns that already
                    ' exist are left as read.
                    If Not PdvCta.Columns.Contains("PdvCta_TarCer") Then
                        PdvCta.Columns.Add("PdvCta_TarCer", GetType(Char)).DefaultValue = DBNull.Value
                    End If
                    If Not PdvCta.Columns.Contains("PdvCta_SalCer") Then
                        PdvCta.Columns.Add("PdvCta_SalCer", GetType(Decimal)).DefaultValue = DBNull.Value
                    End If
                    If Not PdvCta.Columns.Contains("PdvCta_PagCer") Then
                        PdvCta.Columns.Add("PdvCta_PagCer", GetType(Decimal)).DefaultValue = DBNull.Value
                    End If
                    If Not PdvCta.Columns.Contains("PdvCta_TarPun") Then
                        PdvCta.Columns.Add("PdvCta_TarPun", GetType(Char)).DefaultValue = DBNull.Value
                    End If
                    If Not PdvCta.Columns.Contains("PdvCta_SalPun") Then
                        PdvCta.Columns.Add("PdvCta_SalPun", GetType(Decimal)).DefaultValue = DBNull.Value
                    End If
                    If Not PdvCta.Columns.Contains("PdvCta_StaMan") Then
                        PdvCta.Columns.Add("PdvCta_StaMan", GetType(Char)).DefaultValue = DBNull.Value
                    End If

                    ' PdvCdx gets the same FillSchema and _Tot treatment as PdvCta.
                    strSql = "SELECT * FROM dbo.PdvCdx ORDER BY PdvCdx_Cve"
                    Using sqlada As New SqlDataAdapter(strSql, thecon)
                        sqlada.FillSchema(PdvCdx, SchemaType.Source)
                        PdvCdx.Columns.Add("PdvCdx_Tot", GetType(Decimal)).DefaultValue = 0
                        sqlada.Fill(PdvCdx)
                    End Using

                    ' PdvPag, PdvPlu and the tax table are filled without FillSchema. Their column
                    ' types come from the data reader alone, and no primary key is set.
                    strSql = "SELECT * FROM dbo.PdvPag ORDER BY PdvPag_Con"
                    Using sqlada As New SqlDataAdapter(strSql, thecon)
                        sqlada.Fill(PdvPag)
                    End Using

                    strSql = "SELECT * FROM dbo.PdvPlu ORDER BY PdvPlu_Cve"
                    Using sqlada As New SqlDataAdapter(strSql, thecon)
                        sqlada.Fill(PdvPlu)
                    End Using

                    ' PdvIva is loaded into PdvTax and later published under the name PdvTax.
                    strSql = "SELECT * FROM dbo.PdvIva"
                    Using sqlada As New SqlDataAdapter(strSql, thecon)
                        sqlada.Fill(PdvTax)
                    End Using

                    strSql = "SELECT * FROM dbo.PdvPrm"
                    Using sqlada As New SqlDataAdapter(strSql, thecon)
                        sqlada.Fill(dtPrm)
                    End Using

                    ' Only the first PdvPrm row is used. With no rows, mFechaVta stays empty and
                    ' the Iva and VecPdv values keep their previous contents. Failures here are
                    ' logged as 208 or 209 but do not fail the read.
                    If dtPrm.Rows.Count > 0 Then
                        Try
                            Try
                                Dim dtFecVta As Date
                                ' If TryParse fails, dtFecVta stays at Date.MinValue, which
                                ' formats as "010101". MMddyy always yields six characters:
                                ' two-digit month, day and year.
                                Date.TryParse(CStr(dtPrm.Rows(0)("PdvPrm_FecVta")), dtFecVta)
                                mFechaVta = dtFecVta.ToString("MMddyy")
                            Catch ex As Exception
                                WriteErrLog("209 -  " + strDBDate + " " + ex.Message)
                            End Try
                            ' DtValToDecimal converts the Iva cell. CStr on a DBNull VecPdv cell
                            ' throws, and the outer Catch logs that as 208.
                            mPdvPrm_Iva = DtValToDecimal(dtPrm.Rows(0)("PdvPrm_Iva"))
                            mPdvPrm_VecPdv = CStr(dtPrm.Rows(0)("PdvPrm_VecPdv"))
                        Catch ex As Exception
                            WriteErrLog("208 -  " + strDBDate + " " + ex.Message)
                        End Try
                    End If

                    ' The batch returns a result set only when ManSyrevan exists. Otherwise Fill
                    ' adds nothing, and SyrevanDat stays an empty table without columns, which is
                    ' still added to the dataset.
                    strSql = "if exists (select * from sys.tables t where t.name = 'ManSyrevan')
                                              SELECT * FROM ManSyrevan
                                              "
                    Using sqlada As New SqlDataAdapter(strSql, thecon)
                        sqlada.Fill(SyrevanDat)
                    End Using

                    thecon.Close()
                End Using

                Try
                    ' Rows with no PdvCta_FecImp take PdvCta_Fec. A CDate failure on one row ends
                    ' the loop there and logs the error, leaving later rows unfilled.
                    For Each drCta As DataRow In PdvCta.Rows
                        Dim dtFec As Date = CDate(drCta("PdvCta_Fec"))
                        If IsDBNull(drCta("PdvCta_FecImp")) Then
                            drCta("PdvCta_FecImp") = dtFec
                        End If
                    Next
                Catch ex As Exception
                    WriteErrLog(ex.Message)
                End Try

                ' The table names become the top-level JSON keys, and SaveSale looks them up by
                ' name after deserializing. They must keep these spellings.
                PdvCta.TableName = "PdvCta"
                PdvCdx.TableName = "PdvCdx"
                PdvPag.TableName = "PdvPag"
                PdvPlu.TableName = "PdvPlu"
                PdvTax.TableName = "PdvTax"
                SyrevanDat.TableName = "SyrevanDat"

                ' Totals are recomputed from the loaded values rather than read. For example, Sub
                ' 100 and Iva 16 give Tot 116.
                For Each drCta As DataRow In PdvCta.Rows
                    drCta("PdvCta_Tot") = drCta("PdvCta_Sub") + drCta("PdvCta_Iva")
                Next

                For Each drCdx As DataRow In PdvCdx.Rows
                    drCdx("PdvCdx_Tot") = drCdx("PdvCdx_Sub") + drCdx("PdvCdx_Iva")
                Next

                ' RfcFac is present in the dataset on this path either way. It stays an empty
                ' table with no columns unless strFact is "1". In that case LeeFoliosFacturados
                ' replaces it and refills ListFoliosDB.
                RfcFac = New DataTable With {.TableName = "RfcFac"}
                If strFact = "1" Then
                    LeeFoliosFacturados(strFactDateBegin, strFactDateEnd)
                End If

                ' The tables are added in this fixed order, and the JSON lists them in the same
                ' order.
                dsPdv.Tables.Add(PdvCta)
                dsPdv.Tables.Add(PdvCdx)
                dsPdv.Tables.Add(PdvPag)
                dsPdv.Tables.Add(PdvPlu)
                dsPdv.Tables.Add(RfcFac)
                dsPdv.Tables.Add(PdvTax)
                dsPdv.Tables.Add(SyrevanDat)
                ' The result of Trim_Dataset replaces dsPdv, so later steps serialize the returned
                ' dataset.
                dsPdv = Trim_Dataset(dsPdv)

                bolRead = True
            End If
        Catch ex As Exception
            WriteErrLog("207 -  " + strDBDate + " " + ex.Message)
            bolRead = False
        End Try

        Return bolRead
    End Function

    ''' <summary>
    ''' Stores an edited sale. It archives the incoming payload, decodes it back into tables, and
    ''' bulk-writes PdvCta, PdvCdx and PdvPag plus the ManSyrevan data into BDPdv&lt;date&gt;_MP. It
    ''' then detaches the database, zips its files at the backup path, and rearranges the old and
    ''' new zips according to strBK, strDwn, strInvR, strFolFix and strNoSaleFile. The detach and
    ''' zip steps need the attached database and the tmpBD folder that LoadSale created.
    ''' </summary>
    Public Function SaveSale(usr As String, pass As String, strDBDate As String, strBK As String, _
                             stip As String, strDset As String, strDwn As String, strInvR As String, strFolFix As String, strLastFol As String, strNoSaleFile As String) As Object
        ' Progress marker appended to status 305 when an exception escapes. For example, "305 - 3"
        ' means the failure came during deserialization, after decompression had succeeded.
        Dim strNErrSave As String = "0"
        Dim strStatus As String = String.Empty
        Dim strMsg As String = String.Empty
        Dim strDBName As String = "BDPdv" + strDBDate + "_MP"
        Dim strDBBackFile As String

        CheckCfgExe()
        strDateF = strDBDate
        mIp = stip
        Read_Param_gral()
        ssUser = usr
        ssPass = pass

        If ssUser = ssUserDef Then
            If ssPass = Decrypt(ssPassDef, mStrEncDecPass) Then
            Else
                strStatus = "1001"
                strMsg = "Error user/Pass"
                GoTo e1
            End If
        Else
            strStatus = "1001"
            strMsg = "Error User/pass"
            GoTo e1
        End If


        If Not IsDateName(strDBDate) Then
            strStatus = "201"
            strMsg = "Archivo respaldo no encontrado " + strDBDate
            GoTo e1
        End If

        strDBName = "BDPdv" + strDBDate + "_MP"
        mStrSQLPdvDb = strDBName
        strDBBackFile = mStrSierraBDBakPath + strDBDate.Substring(0, 4) + "\BK" + strDBDate + ".zip"

        ' Creates the year folder under mPathRootBDBak, which the strBK = "1" and strInvR moves
        ' below rely on.
        Directory.CreateDirectory(mPathDocs & "tmpBD\" + strDBName)
        Directory.CreateDirectory(mPathDocs & "zLogs\")
        Directory.CreateDirectory(mPathRootBDBak + strDBDate.Substring(0, 4) + "\")
        Directory.CreateDirectory(mPathRootBDBakDat)


        ' Loads the SQL settings needed by the bulk writes and the detach.
        If ReadWSDLParam() = False Then
            strStatus = "205"
            strMsg = "Error en archivo wsdl.cfg " + strDBDate
            WriteErrLog(strMsg)
            GoTo e1
        End If

        Try

            ' The incoming Base64 payload is archived as <date>_mod.dat before anything is
            ' decoded, so a payload that later fails to decode is still kept.
            SaveModifiedSaleDatFile(strDBDate, strDset)


            strNErrSave = "1"

            ' Reverses LoadSale's encoding: Base64 to bytes, DecompressString to JSON, then JSON
            ' to a DataSet with the same JSONDecimalSettings.
            Dim decomp = Convert.FromBase64String(strDset)
            strNErrSave = "2"
            Dim strDecomp As String = DecompressString(decomp)
            If mBolDebug = True Then

                Try
                    Dim SW As New StreamWriter(mPathDocs + strDBName + "_comp_ToSQL.json", False, System.Text.Encoding.UTF8)
                    SW.WriteLine(strDset)
                    SW.Close()
                Catch ex As Exception
                    WriteErrLog("DEBUG : " + ex.Message)
                End Try
                Try
                    Dim SW As New StreamWriter(mPathDocs + strDBName + "_decomp_ToSQL.json", False, System.Text.Encoding.UTF8)
                    SW.WriteLine(strDecomp)
                    SW.Close()
                Catch ex As Exception
                    WriteErrLog("DEBUG : " + ex.Message)
                End Try

            End If

            strNErrSave = "3"
            ' A JSON null yields Nothing and status 307. A missing table name makes Tables()
            ' return Nothing, and setting its TableName then throws, which is reported as 305 - 4.
            dsPdv = JsonConvert.DeserializeObject(Of DataSet)(strDecomp, JSONDecimalSettings)

            If dsPdv IsNot Nothing Then

                strNErrSave = "4"
                PdvCdx = New DataTable
                PdvCta = New DataTable
                PdvPag = New DataTable

                PdvCta = dsPdv.Tables("PdvCta")
                PdvCdx = dsPdv.Tables("PdvCdx")
                PdvPag = dsPdv.Tables("PdvPag")

                PdvCta.TableName = "PdvCta"
                PdvCdx.TableName = "PdvCdx"
                PdvPag.TableName = "PdvPag"

                ' Status and message are set before each write, so the GoTo on failure reports
                ' which table stopped the save. All four steps share 306; only the message
                ' differs.
                strStatus = "306"
                strMsg = "Error al grabar tabla PdvCta"

                If BulkDbToSQL(PdvCta, 1) Then

                Else
                    GoTo e1
                End If

                strStatus = "306"
                strMsg = "Error al grabar tabla PdvCdx"

                If BulkDbToSQL(PdvCdx, 1) Then

                Else
                    GoTo e1
                End If


                strStatus = "306"
                strMsg = "Error al grabar tabla PdvPag"

                If BulkDbToSQL(PdvPag, 1) Then

                Else
                    GoTo e1
                End If

                strStatus = "306"
                strMsg = "Error al grabar tabla ManSyrevan"


                ' After all four writes succeed, the interim 200 is logged. The final status is
                ' decided by the detach and zip steps that follow.
                If SQLAddManSyrevanTable(1) Then
                    strStatus = "200"
                    strMsg = "Tablas Grabadas en SQL"
                    WriteWSDLLog(strStatus, strMsg)
                Else
                    GoTo e1
                End If


            Else
                strStatus = "307"
                strMsg = "Error al extraer DataSet"
                GoTo e1
            End If

            strNErrSave = "5"
            ' The detach must succeed before zipping, because SQL Server keeps an attached
            ' database's files open. SQLCmdDetach returns True only when the database existed.
            If SQLCmdDetach(strDBName) Then

                ' The current zip is kept under a timestamped name. BK12345678.zip becomes
                ' BK12345678_<yyyyMMdd_HHmmssffffff>.zip in the same folder, which frees the
                ' original name for the new archive.
                Dim NewFileTime As String = DateTime.Now.ToString("yyyyMMdd_HHmmssffffff")
                Dim strDBBackFileNewFile As String = Path.GetFileNameWithoutExtension(strDBBackFile) + "_" + NewFileTime + Path.GetExtension(strDBBackFile)
                Dim strDBBackFileOrg As String = Path.GetDirectoryName(strDBBackFile) + "\" + strDBBackFileNewFile


                Try
                    If File.Exists(strDBBackFile) Then
                        ' A rename failure is only logged, and the save continues.
                        My.Computer.FileSystem.RenameFile(strDBBackFile, strDBBackFileNewFile)
                    End If
                Catch ex As Exception
                    WriteErrLog(ex.Message)
                End Try

                ' With mBolNoBkReps = "1", the Reps folder is removed from the working copy before
                ' it is zipped.
                If mBolNoBkReps = "1" Then
                    Try
                        Try
                            If Directory.Exists(mPathDocs & "tmpBD\" + strDBName + "\Reps") Then : Directory.Delete(mPathDocs & "tmpBD\" + strDBName + "\Reps", True) : End If
                        Catch ex As Exception
                            WriteErrLog("308 - " + ex.Message)
                        End Try
                    Catch ex As Exception
                    End Try
                End If

                ' Everything under tmpBD\<dbName> goes into a zip at the original backup path. On
                ' success the working folder is deleted. On failure, status 303 is returned and
                ' the folder and the renamed zip are left in place.
                If AddToZip(strDBBackFile, mPathDocs & "tmpBD\" + strDBName + "\*") Then
                    Try
                        If Directory.Exists(mPathDocs & "tmpBD\" + strDBName) Then : Directory.Delete(mPathDocs & "tmpBD\" + strDBName, True) : End If
                    Catch ex As Exception
                        WriteErrLog("302 - " + ex.Message)
                    End Try

                    Try

                        ' Decides what happens to the renamed original. strBK "0" deletes it, and
                        ' "1" moves it into mPathRootBDBak\<year>\ under its timestamped name.
                        ' Other values leave it next to the new zip.
                        If File.Exists(strDBBackFileOrg) Then
                            If strBK = "0" Then
                                File.Delete(strDBBackFileOrg)
                                WriteWSDLLog("200", "Archivo " + strDBBackFileOrg + " borrado")
                            ElseIf strBK = "1" Then
                                File.Move(strDBBackFileOrg, mPathRootBDBak + strDBDate.Substring(0, 4) + "\" + Path.GetFileName(strDBBackFileNewFile))
                                WriteWSDLLog("200", "Archivo " + strDBBackFileOrg + " respaldado en " + mPathRootBDBak + strDBDate.Substring(0, 4) + "\" + Path.GetFileName(strDBBackFile))
                            End If

                        End If

                        ' With strDwn = "1", an older download copy named like the backup is
                        ' deleted. It is taken from the bk folder of the web application, or from
                        ' mPathDocs\bk when no ASP.NET application path is available.
                        If strDwn = "1" Then


                            ' Host detection here reads HttpRuntime.AppDomainAppPath, while BKSale
                            ' probes HttpContext.Current. An exception counts as not hosted.
                            bolIIS = False
                            Try
                                If Not String.IsNullOrEmpty(HttpRuntime.AppDomainAppPath) Then
                                    bolIIS = True
                                End If
                            Catch ex As Exception
                                bolIIS = False
                            End Try

                            If bolIIS = True Then
                                Directory.CreateDirectory(HttpContext.Current.Server.MapPath(".") + "\bk\")

                                If File.Exists(HttpContext.Current.Server.MapPath(".") + "\bk\" + Path.GetFileName(strDBBackFile)) Then
                                    Try
                                        File.Delete(HttpContext.Current.Server.MapPath(".") + "\bk\" + Path.GetFileName(strDBBackFile))
                                        WriteWSDLLog("200", "Archivo " + HttpContext.Current.Server.MapPath(".") + "\bk\" + Path.GetFileName(strDBBackFile) + " Borrado")
                                    Catch ex As Exception
                                        WriteErrLog("302 - " + ex.Message)
                                    End Try
                                End If
                            Else
                                Directory.CreateDirectory(mPathDocs + "bk\")

                                If File.Exists(mPathDocs + "bk\" + Path.GetFileName(strDBBackFile)) Then
                                    Try
                                        File.Delete(mPathDocs + "bk\" + Path.GetFileName(strDBBackFile))
                                        WriteWSDLLog("200", "Archivo " + mPathDocs + "bk\" + Path.GetFileName(strDBBackFile) + " Borrado")
                                    Catch ex As Exception
                                        WriteErrLog("302 - " + ex.Message)
                                    End Try
                                End If
                            End If
                        End If

                        Dim strFilename As String = String.Empty
                        ' strInvR = "0" keeps the original content at the primary path and moves
                        ' the new zip into the backup tree. Trace for BK12345678.zip: the
                        ' timestamped original moves back beside the primary path. Any
                        ' BK12345678.zip already in mPathRootBDBak\1234 is renamed with its
                        ' last-write stamp, and the new zip moves there. The original then gets
                        ' its plain name back. The first move needs the file that strBK = "1" put
                        ' in the backup tree; without it the block throws, logs 303b, and
                        ' strFilename stays empty.
                        If strInvR = "0" Then

                            Dim strDBBackFileRep As String = mPathRootBDBak + strDBDate.Substring(0, 4) + "\" + Path.GetFileName(strDBBackFile)
                            ' GetLastWriteTime on a missing file returns a fixed early time rather
                            ' than throwing. The rename below happens only when the file exists.
                            Dim strRepLastWrite = File.GetLastWriteTime(strDBBackFileRep).ToString("yyyyMMdd_HHmmss")


                            Try
                                File.Move(mPathRootBDBak + strDBDate.Substring(0, 4) + "\" + Path.GetFileName(strDBBackFileNewFile), strDBBackFileOrg)

                                If File.Exists(strDBBackFileRep) Then
                                    My.Computer.FileSystem.RenameFile(strDBBackFileRep, Path.GetFileNameWithoutExtension(strDBBackFile) + "_" + strRepLastWrite + ".zip")
                                End If
                                File.Move(strDBBackFile, strDBBackFileRep)
                                My.Computer.FileSystem.RenameFile(strDBBackFileOrg, Path.GetFileName(strDBBackFile))
                                strFilename = strDBBackFile
                            Catch ex As Exception
                                WriteErrLog("303b - " + ex.Message)

                            End Try
                        Else

                            ' Otherwise the new zip stays at the primary path. In
                            ' mPathRootBDBak\<year>, the moved original takes the plain
                            ' BK<date>.zip name unless a file of that name already exists.
                            ' strFilename then points at that copy in the backup tree.
                            Try

                                Dim strDBBackFileBkNew As String = mPathRootBDBak + strDBDate.Substring(0, 4) + "\" + Path.GetFileName(strDBBackFileNewFile)
                                Dim strDBBackFileOrgNew As String = Path.GetDirectoryName(strDBBackFileBkNew) + "\" + Path.GetFileName(strDBBackFile)

                                If Not File.Exists(strDBBackFileOrgNew) Then
                                    My.Computer.FileSystem.RenameFile(strDBBackFileBkNew, Path.GetFileName(strDBBackFile))
                                End If
                                strFilename = strDBBackFileOrgNew
                            Catch ex As Exception
                                WriteErrLog("303c - " + ex.Message)

                            End Try
                        End If

                        ' strFolFix = "1" passes strLastFol to SaveFolToBDPdv, as 0 when it is not
                        ' an integer. This happens only when a BDPdv database exists on the
                        ' configured server.
                        If strFolFix = "1" Then
                            Dim lastFol As Integer
                            Int32.TryParse(strLastFol, lastFol)

                            Dim BdPdvExists As Boolean = CheckDatabaseExists(mStrSQLPdvSvr, "BDPdv")

                            If BdPdvExists Then
                                SaveFolToBDPdv(lastFol)
                            End If
                        End If

                        ' strNoSaleFile = "1" deletes the file named by strFilename. If the
                        ' strInvR step failed, strFilename is empty, File.Exists returns False,
                        ' and nothing is deleted.
                        If strNoSaleFile = "1" Then
                            Try
                                If File.Exists(strFilename) Then
                                    File.Delete(strFilename)
                                End If
                            Catch ex As Exception
                                WriteErrLog("307 - " + ex.Message)
                            End Try
                        End If

                    Catch ex As Exception
                        ' Failures in the file handling after the zip are logged as 304 and do not
                        ' change the result. Once the zip was created, the status is 200.
                        WriteErrLog("304 - " + ex.Message)
                    End Try

                    strStatus = "200"
                    strMsg = "Venta respaldada " + strDBDate
                Else
                    strStatus = "303"
                    strMsg = "Error al crear archivo respaldo " + strDBDate
                End If
            Else
                strStatus = "301"
                strMsg = "Error al separar base de datos " + strDBDate
            End If

        Catch ex As Exception
            ' The step number is added to the code; for example, a DecompressString failure gives
            ' "305 - 2".
            strStatus = "305 - " + strNErrSave
            strMsg = ex.Message
            WriteErrLog("305 - " + strNErrSave + " - " + ex.Message)
        End Try

' Every path ends here. The response carries only the date, database name, status and message.
e1:
        Dim MyDBSaveSaleJSON = New DBSaveSaleJSON() With {
            .DBDate = strDBDate,
            .DBName = strDBName,
            .Status = strStatus,
            .Msg = strMsg
        }

        WriteWSDLLog(strStatus, strMsg)
        Return New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(MyDBSaveSaleJSON, Formatting.Indented)))

    End Function

    ''' <summary>
    ''' Drops the working databases and tmpBD folders for a comma-separated list of dates. Entries
    ''' equal to today's date, or not made only of digits, are skipped silently. If no entry
    ''' qualifies, status and message stay empty.
    ''' </summary>
    Public Function CleanUpSales(usr As String, pass As String, strDBDates As String, stip As String) As Object
        CheckCfgExe()
        mIp = stip
        Dim strStatus As String = String.Empty
        Dim strMsg As String = String.Empty
        Dim strDBName As String
        Dim intCont As Integer = 0


        Directory.CreateDirectory(mPathDocs & "tmpBD\")
        Directory.CreateDirectory(mPathDocs & "zLogs\")
        Directory.CreateDirectory(mPathRootBDBak)
        Read_Param_gral()

        ssUser = usr
        ssPass = pass

        If ssUser = ssUserDef Then
            If ssPass = Decrypt(ssPassDef, mStrEncDecPass) Then
            Else
                strStatus = "1001"
                strMsg = "Error user/Pass"
                GoTo e1
            End If
        Else
            strStatus = "1001"
            strMsg = "Error User/pass"
            GoTo e1
        End If

        If ReadWSDLParam() = False Then
            strStatus = "205"
            strMsg = "Error en archivo wsdl.cfg " + strDBDates
            WriteErrLog(strMsg)
            GoTo e1
        End If

        ' The split does not trim. "12345678, 12345679" yields " 12345679", which fails IsDateName
        ' and is skipped.
        Dim arrDBDates() As String = strDBDates.Split(",")


        For Each strdb As String In arrDBDates

            If strdb <> Date.Now.ToString("yyyyMMdd") AndAlso IsDateName(strdb) Then
                strDBName = "BDPdv" + strdb + "_MP"
                Try

                    ' SQLCmdDrop returns False only when its SQL throws. That case logs 503, but
                    ' the entry is still counted and the folder deletion still runs.
                    If SQLCmdDrop(strDBName) Then

                    Else
                        WriteErrLog("503 - no se puede separar BD " + strDBName)
                    End If
                    Try
                        If Directory.Exists(mPathDocs & "tmpBD\" + strDBName) Then : Directory.Delete(mPathDocs & "tmpBD\" + strDBName, True) : End If
                    Catch ex As Exception
                        WriteErrLog("502 - " + ex.Message)
                    End Try

                    ' The message reports the running count padded to three digits: after seven
                    ' entries it begins "007". An exception on one entry sets 501, but a later
                    ' successful entry overwrites it with 200.
                    intCont = intCont + 1
                    strStatus = "200"
                    strMsg = intCont.ToString.PadLeft(3, "0") + " Archivo(s) Limpiados"
                    WriteWSDLLog("200", "CleanUp " + strdb)
                Catch ex As Exception
                    strStatus = "501"
                    strMsg = ex.Message
                    WriteErrLog("501 - " + ex.Message)
                End Try
            End If
        Next

        WriteWSDLLog(strStatus, strMsg)

e1:
        Dim MyDBCleanUpSalesResponse = New DBCleanUpSalesResponse() With {
            .DBDates = strDBDates,
            .Status = strStatus,
            .Msg = strMsg
        }

        Return New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(MyDBCleanUpSalesResponse, Formatting.Indented)))

    End Function


    ''' <summary>
    ''' Copies BK&lt;date&gt;.zip from the primary backup path into a bk folder for download. It
    ''' uses the web application's folder when a request context exists (Method "IIS"), otherwise
    ''' mPathDocs\bk (Method "TSR"). The response also carries mPortHfs. A missing file or a copy
    ''' error reports 604.
    ''' </summary>
    Public Function BKSale(usr As String, pass As String, strDbDate As String, stip As String) As Object

        Dim strStatus As String = String.Empty
        Dim strMsg As String = String.Empty
        Dim strTrans As String = String.Empty

        CheckCfgExe()

        strDateF = strDbDate
        mIp = stip

        Read_Param_gral()

        ssUser = usr
        ssPass = pass

        If ssUser = ssUserDef Then
            If ssPass = Decrypt(ssPassDef, mStrEncDecPass) Then
            Else
                strStatus = "1001"
                strMsg = "Error user/Pass"
                GoTo e1
            End If
        Else
            strStatus = "1001"
            strMsg = "Error User/pass"
            GoTo e1
        End If


        If ReadWSDLParam() = False Then
            strStatus = "205"
            strMsg = "Error en archivo wsdl.cfg " + strDbDate
            WriteErrLog(strMsg)
            GoTo e1
        End If

        If Not IsDateName(strDbDate) Then
            strStatus = "604"
            strMsg = "Archivo respaldo no encontrado " + strDbDate
            GoTo e1
        End If

        Dim strDBBackFileName As String = "BK" + strDbDate + ".zip"
        Dim strDBBackFile As String = mStrSierraBDBakPath + strDbDate.Substring(0, 4) + "\BK" + strDbDate + ".zip"


        ' HttpContext.Current is Nothing outside a request, so reaching Server throws there, and
        ' the method takes the mPathDocs branch.
        Try
            HttpContext.Current.Server.MapPath(".")
            bolIIS = True
        Catch ex As Exception
            bolIIS = False
        End Try

        If bolIIS = True Then
            Try
                strTrans = "IIS"
                Directory.CreateDirectory(HttpContext.Current.Server.MapPath(".") + "\bk")
                If File.Exists(strDBBackFile) Then
                    ' Overwrite is True, so an older copy with the same name is replaced.
                    File.Copy(strDBBackFile, HttpContext.Current.Server.MapPath(".") + "\bk\" + Path.GetFileName(strDBBackFile), True)
                    strStatus = "200"
                    strMsg = "Archivo " + strDBBackFileName + " Copiado a " + HttpContext.Current.Server.MapPath(".") + "\bk"
                Else
                    strStatus = "604"
                    strMsg = "Archivo respaldo no encontrado " + strDbDate
                End If

            Catch ex As Exception
                strStatus = "604"
                strMsg = ex.Message
                WriteErrLog("604 - " + ex.Message)
            End Try

        Else
            Try
                strTrans = "TSR"
                Directory.CreateDirectory(mPathDocs & "bk\")
                If File.Exists(strDBBackFile) Then
                    File.Copy(strDBBackFile, mPathDocs & "bk\" + Path.GetFileName(strDBBackFile), True)
                    strStatus = "200"
                    strMsg = "Archivo " + strDBBackFileName + " Copiado a " + mPathDocs & "bk"
                Else
                    strStatus = "604"
                    strMsg = "Archivo respaldo no encontrado " + strDbDate
                End If

            Catch ex As Exception
                strStatus = "604"
                strMsg = ex.Message
                WriteErrLog("604 - " + ex.Message)
            End Try
        End If

e1:

        Dim MyDBBkSalesResponse = New DBBkSalesResponse() With {
                .DBDate = strDbDate,
                .Status = strStatus,
                .Msg = strMsg,
                .Method = strTrans,
                .Port = mPortHfs
        }

        WriteWSDLLog(strStatus, strMsg)

        Return New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(MyDBBkSalesResponse, Formatting.Indented)))

    End Function

    ''' <summary>
    ''' Returns the SQL and port settings read from the WSDL configuration. The fields are cleared
    ''' first, so the response shows only what ReadWSDLParam loads now. Its return value is not
    ''' checked, and the status is 200 whenever the credentials match.
    ''' </summary>
    Public Function RequestData(usr As String, pass As String, stip As String) As Object

        Dim strStatus As String = String.Empty
        Dim strMsg As String = String.Empty

        mIp = stip
        CheckCfgExe()
        mIntPortWSDL = Nothing
        Read_Param_gral()


        ssUser = usr
        ssPass = pass

        If ssUser = ssUserDef Then
            If ssPass = Decrypt(ssPassDef, mStrEncDecPass) Then
            Else
                strStatus = "1001"
                strMsg = "Error user/Pass"
                GoTo e1
            End If
        Else
            strStatus = "1001"
            strMsg = "Error User/pass"
            GoTo e1
        End If

        mStrSQLPdvSvr = Nothing
        mStrSQLPdvUsr = Nothing
        mStrSQLPdvPas = Nothing
        mStrSQLFacSvr = Nothing
        mStrSQLFacUsr = Nothing
        mStrSQLFacPas = Nothing
        mStrSQLFacLic = Nothing
        mPortHfs = Nothing

        ReadWSDLParam()

        strStatus = "200"
        strMsg = "Lectura de Datos WSDL"

e1:

        Dim MyDBRequestDataResponse = New DBRequestDataResponse() With {
            .PdvSvr = mStrSQLPdvSvr,
            .PdvUsr = mStrSQLPdvUsr,
            .PdvPas = mStrSQLPdvPas,
            .FacSvr = mStrSQLFacSvr,
            .FacUsr = mStrSQLFacUsr,
            .FacPas = mStrSQLFacPas,
            .FacLic = mStrSQLFacLic,
            .Port = mPortHfs,
            .TSR = mIntPortWSDL,
            .Status = strStatus,
            .Msg = strMsg
        }

        WriteWSDLLog(strStatus, strMsg)

        Return New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(MyDBRequestDataResponse, Formatting.Indented)))

    End Function

    ''' <summary>
    ''' Replaces the SQL, port and TSR settings with the given values and saves them in two steps:
    ''' WriteWSDLParam, then Save_Param_PortWSDL. A failure in the first step reports 601 and skips
    ''' the second. A failure in the second step reports 602, after the first step has already been
    ''' written.
    ''' </summary>
    Public Function UpdateData(usr As String, pass As String, PdvSvr As String, PdvUsr As String, PdvPas As String, _
                               FacSvr As String, FacUsr As String, FacPas As String, FacLic As String, PortHf As String, PortTS As String, stip As String) As Object


        Dim strStatus As String = String.Empty
        Dim strMsg As String = String.Empty
        Dim strData As String = String.Empty

        CheckCfgExe()
        mIp = stip
        Read_Param_gral()
        ssUser = usr
        ssPass = pass

        If ssUser = ssUserDef Then
            If ssPass = Decrypt(ssPassDef, mStrEncDecPass) Then
            Else
                strStatus = "1001"
                strMsg = "Error user/Pass"
                GoTo e1
            End If
        Else
            strStatus = "1001"
            strMsg = "Error User/pass"
            GoTo e1
        End If

        ' These folders are created before the configuration is written.
        Directory.CreateDirectory(mPathRoot + "Bin")
        Directory.CreateDirectory(mPathDocs)
        mStrSQLPdvSvr = PdvSvr
        mStrSQLPdvUsr = PdvUsr
        mStrSQLPdvPas = PdvPas
        mStrSQLFacSvr = FacSvr
        mStrSQLFacUsr = FacUsr
        mStrSQLFacPas = FacPas
        mStrSQLFacLic = FacLic
        mPortHfs = PortHf
        mIntPortWSDL = PortTS

        If WriteWSDLParam() = True Then

            If Save_Param_PortWSDL(PortTS) = True Then
                strStatus = "200"
                strMsg = "Datos WSDL modificados"

            Else
                strStatus = "602"
                strMsg = "Error al guardar Datos Puerto TSR"
            End If
        Else
            strStatus = "601"
            strMsg = "Error al guardar Datos WSDL"
        End If

e1:
        ' DBData is never filled here and is returned empty.
        Dim MyDBUpdateDataResponse = New DBUpdateDataResponse() With {
            .DBData = strData,
            .Status = strStatus,
            .Msg = strMsg
        }

        WriteWSDLLog(strStatus, strMsg)

        Return New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(MyDBUpdateDataResponse, Formatting.Indented)))

    End Function

    ''' <summary>
    ''' Returns the stored mail settings and, for type "2", the mail log as a compressed Base64
    ''' dataset. The mail fields are cleared before Read_regs_email, so only freshly read values are
    ''' returned. Status 200 is set only if nothing recorded 9910.
    ''' </summary>
    Public Function RequestEmailData(usr As String, pass As String, type As String, stip As String) As Object

        Dim dset As New DataSet
        Dim strComp As String = String.Empty
        Dim strCardex As String = String.Empty
        Dim strStatus As String = String.Empty
        Dim strMsg As String = String.Empty

        Dim strEmailAccount As String = String.Empty
        Dim strEmailPassword As String = String.Empty
        Dim strEmailServer As String = String.Empty
        Dim strEmailPort As String = String.Empty
        Dim strEmailSSL As String = String.Empty


        mIp = stip
        CheckCfgExe()
        mIntPortWSDL = Nothing
        Read_Param_gral()


        ssUser = usr
        ssPass = pass

        If ssUser = ssUserDef Then
            If ssPass = Decrypt(ssPassDef, mStrEncDecPass) Then
            Else
                strStatus = "1001"
                strMsg = "Error user/Pass"
                GoTo e1
            End If
        Else
            strStatus = "1001"
            strMsg = "Error User/pass"
            GoTo e1
        End If

        mEmailAccount = Nothing
        mEmailPassword = Nothing
        mEmailServer = Nothing
        mEmailPort = Nothing
        mEmailSSL = Nothing

        Read_regs_email()

        Select Case type
            Case "2"
                Try
                    ' GetEmailCardex logs and rethrows. The exception becomes 9910 here, and dset
                    ' stays the empty DataSet, so no Dset payload is built.
                    dset = GetEmailCardex()
                Catch ex As Exception
                    strStatus = "9910"
                    strMsg = ex.Message
                End Try
                If dset.Tables.Count > 0 Then
                    strComp = JsonConvert.SerializeObject(dset, Formatting.Indented, JSONDecimalSettings)
                    Try
                        strCardex = Convert.ToBase64String(CompressString(strComp).ToArray())
                    Catch ex As Exception
                        strStatus = "9910"
                        strMsg = ex.Message
                        WriteErrLog("9910 - " + ex.Message)
                    End Try
                End If
        End Select
        If strStatus = String.Empty Then
            strStatus = "200"
            strMsg = "Lectura de Datos de Correo Electronico"
        End If
e1:

        Dim MyDBRequestDataEmailResponse = New DBRequestDataEmailResponse() With {
            .EmailAccount = mEmailAccount,
            .EmailPassword = mEmailPassword,
            .EmailServer = mEmailServer,
            .EmailPort = mEmailPort,
            .EmailSSL = mEmailSSL,
            .Status = strStatus,
            .Msg = strMsg,
            .Dset = strCardex
        }


        WriteWSDLLog(strStatus, strMsg)

        Return New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(MyDBRequestDataEmailResponse, Formatting.Indented)))

    End Function

    ''' <summary>
    ''' Stores new mail settings through SaveEmailData after the credential check. Status is 200 on
    ''' success, 992 when SaveEmailData returns False, and 991 when it throws.
    ''' </summary>
    Public Function UpdateEmailData(usr As String, pass As String, EmailAccount As String, EmailPassword As String, EmailServer As String, EmailPort As String, EmailSSL As String, stip As String) As Object

        CheckCfgExe()
        Dim strStatus As String = String.Empty
        Dim strMsg As String = String.Empty
        Dim strData As String = String.Empty

        mIp = stip
        Read_Param_gral()
        ssUser = usr
        ssPass = pass

        If ssUser = ssUserDef Then
            If ssPass = Decrypt(ssPassDef, mStrEncDecPass) Then
            Else
                strStatus = "1001"
                strMsg = "Error user/Pass"
                GoTo e1
            End If
        Else
            strStatus = "1001"
            strMsg = "Error User/pass"
            GoTo e1
        End If

        Directory.CreateDirectory(mPathRoot + "Bin")
        Directory.CreateDirectory(mPathDocs)

        mEmailAccount = EmailAccount
        mEmailPassword = EmailPassword
        mEmailServer = EmailServer
        mEmailPort = EmailPort
        mEmailSSL = EmailSSL
        ' The log line records the account, server, port and SSL values, with the password
        ' replaced by ****.
        WriteWSDLLog("200", "Data: |" + EmailAccount + "|" + "****" + "|" + EmailServer + "|" + EmailPort + "|" + EmailSSL)
        Try
            If SaveEmailData() = True Then
                strStatus = "200"
                strMsg = "Datos Correo Electronico modificados"
            Else
                strStatus = "992"
                strMsg = "Error al guardar Datos Correo Electronico "
            End If
        Catch ex As Exception
            strStatus = "991"
            strMsg = "Error al guardar Datos Correo Electronico - " + ex.Message
        End Try

e1:
        Dim MyDBUpdateDataResponse = New DBUpdateDataResponse() With {
            .DBData = strData,
            .Status = strStatus,
            .Msg = strMsg
        }

        WriteWSDLLog(strStatus, strMsg)

        Return New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(MyDBUpdateDataResponse, Formatting.Indented)))

    End Function

    ''' <summary>
    ''' Sends mail through SendMail. strF "3" sends a test message with no attachment; other values
    ''' attach BK&lt;date&gt;.zip. Each send attempt is recorded with Save_EmailCardex. A non-digit
    ''' date or a missing backup sends and records nothing and reports 8801.
    ''' </summary>
    Public Function SendEmailSale(usr As String, pass As String, strEmailTo As String, strDbDate As String, strF As String, strSucName As String, bolInvR As String, stip As String) As Object

        Dim strStatus As String = String.Empty
        Dim strMsg As String = String.Empty
        Dim strData As String = String.Empty

        CheckCfgExe()
        strDateF = strDbDate
        mIp = stip
        Read_Param_gral()
        ssUser = usr
        ssPass = pass

        If ssUser = ssUserDef Then
            If ssPass = Decrypt(ssPassDef, mStrEncDecPass) Then
            Else
                strStatus = "1001"
                strMsg = "Error user/Pass"
                GoTo e1
            End If
        Else
            strStatus = "1001"
            strMsg = "Error User/pass"
            GoTo e1
        End If

        If ReadWSDLParam() = False Then
            strStatus = "205"
            strMsg = "Error en archivo wsdl.cfg " + strDbDate
            WriteErrLog(strMsg)
            GoTo e1
        End If

        If strF = "3" Then
            'Envio correo de prueba
            Dim strSubject As String = "Prueba de envio"
            Dim strBody As String = "Correo enviado el " + DateTime.Now.ToString("yyyy/MM/dd") + " a las " + DateTime.Now.ToString("HH:mm:ss:ffff")
            If SendMail(strEmailTo, strSubject, strBody, String.Empty) Then
                strStatus = "200"
                strMsg = "Correo de prueba enviado a " + strEmailTo
            Else
                strStatus = "8800"
                strMsg = "Error al enviar correo de prueba a " + strEmailTo
            End If
            Save_EmailCardex(strStatus, strEmailTo, strSubject, String.Empty)
        Else
            If Not IsDateName(strDbDate) Then
                strStatus = "8801"
                strMsg = "Correo no enviado, archivo BK" + strDbDate + ".zip no encontrado"
                GoTo e1
            End If

            Dim strDBBackFileName As String = "BK" + strDbDate + ".zip"
            Dim strDBBackFile As String = mStrSierraBDBakPath + strDbDate.Substring(0, 4) + "\BK" + strDbDate + ".zip"

            ' When strF is "2", bolInvR = "0" takes the copy under mPathRootBDBak, which is where
            ' SaveSale puts the new zip when strInvR = "0". Any other bolInvR value, and any other
            ' strF, uses the primary path.
            If strF = "2" Then
                If bolInvR = "0" Then
                    strDBBackFile = mPathRootBDBak + strDbDate.Substring(0, 4) + "\BK" + strDbDate + ".zip"
                Else
                    strDBBackFile = mStrSierraBDBakPath + strDbDate.Substring(0, 4) + "\BK" + strDbDate + ".zip"
                End If
            End If


            If File.Exists(strDBBackFile) Then

                ' The " ***" marker is removed from the branch name, so "North ***" becomes
                ' "North" in the subject and body.
                strSucName = strSucName.Replace(" ***", "")
                Dim strSubject As String = "Respaldo de " + strSucName + " del dia: " + strDbDate
                Dim strBody As String = "Sucursal: " + strSucName + vbNewLine + vbNewLine + _
                                        "Correo enviado el " + DateTime.Now.ToString("yyyy/MM/dd") + " a las " + DateTime.Now.ToString("HH:mm:ss:ffff")
                ' Mails sent with strF "2" are tagged " - v2" in the subject and in the body.
                If strF = "2" Then
                    strSubject = strSubject + " - v2"
                    strBody = strBody + vbNewLine + " v2"
                End If
                If SendMail(strEmailTo, strSubject, strBody, strDBBackFile) Then
                    strStatus = "200"
                    strMsg = "Archivo " + strDBBackFileName + " Enviado a " + strEmailTo

                Else
                    strStatus = "8800"
                    strMsg = "Error al enviar " + strDBBackFileName + " a " + strEmailTo

                End If
                Save_EmailCardex(strStatus, strEmailTo, strSubject, strDBBackFile)
            Else
                strStatus = "8801"
                strMsg = "Correo no enviado, archivo " + strDBBackFileName + " no encontrado"

            End If
        End If

e1:

        Dim MyDBUpdateDataResponse = New DBUpdateDataResponse() With {
            .DBData = strData,
            .Status = strStatus,
            .Msg = strMsg
        }

        WriteWSDLLog(strStatus, strMsg)

        Return New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(MyDBUpdateDataResponse, Formatting.Indented)))

    End Function

    ''' <summary>
    ''' Returns the invoiced folios between two dates as RfcFac (a compressed Base64 dataset) plus
    ''' the padded folio list, without touching any sale database. Credential failures use 1101 and
    ''' configuration failures 1105; neither carries a Dset.
    ''' </summary>
    Public Function RequestRfc(usr As String, pass As String, strFactDateBegin As String, strFactDateEnd As String, stip As String) As Object
        Dim strStatus As String = String.Empty
        Dim strMsg As String = String.Empty
        Dim strDBName As String = String.Empty
        Dim dSetFac As New DataSet


        CheckCfgExe()
        mIp = stip
        ' strDateF is set to the begin date because LeeFoliosFacturados takes its year for log
        ' messages.
        strDateF = strFactDateBegin
        Read_Param_gral()
        ssUser = usr
        ssPass = pass

        If ssUser = ssUserDef Then
            If ssPass = Decrypt(ssPassDef, mStrEncDecPass) Then
            Else
                strStatus = "1101"
                strMsg = "Error user/Pass"
                GoTo e1
            End If
        Else
            strStatus = "1101"
            strMsg = "Error User/pass"
            GoTo e1
        End If

        ' RfcFac is reset to an empty table named RfcFac before the configuration check;
        ' LeeFoliosFacturados replaces it again.
        Dim dtFac As New DataTable
        dtFac.TableName = "RfcFac"
        RfcFac = dtFac

        If ReadWSDLParam() = False Then
            strStatus = "1105"
            strMsg = "Error en archivo wsdl.cfg "
            WriteErrLog(strMsg)
            GoTo e1
        Else

            LeeFoliosFacturados(strFactDateBegin, strFactDateEnd)
            dSetFac.Tables.Add(RfcFac)
            dSetFac = Trim_Dataset(dSetFac)

        End If
e1:
        Dim strDSJ As String = String.Empty
        Dim strComp As String = String.Empty
        Dim strCompF As String = String.Empty
        Dim strCompF64 As String = String.Empty

        ' Only the successful path added RfcFac, so on failure Tables.Count is 0 and Dset stays
        ' empty. The message counts folios, for example "12 Folios".
        If dSetFac.Tables.Count > 0 Then
            strComp = JsonConvert.SerializeObject(dSetFac, Formatting.Indented, JSONDecimalSettings)
            Try
                strDSJ = Convert.ToBase64String(CompressString(strComp).ToArray())
                strMsg = ListFoliosDB.Count & " Folios"
                strStatus = "200"
            Catch ex As Exception
                strDSJ = String.Empty
                strMsg = ex.Message
                strStatus = "1110"
                WriteErrLog("1110 - " + ex.Message)
            End Try
        End If

        ' An empty list becomes ["AAAAAA"], which has six characters like a padded folio. After
        ' this fallback a successful call reports "1 Folios".
        If ListFoliosDB.Count = 0 Then
            ListFoliosDB.Add("AAAAAA")
        End If
        ListFoliosDB.Sort()

        strCompF = JsonConvert.SerializeObject(ListFoliosDB, Formatting.Indented, JSONDecimalSettings)
        Try
            strCompF64 = Convert.ToBase64String(CompressString(strCompF).ToArray())
            If strStatus = "200" Then strMsg = ListFoliosDB.Count & " Folios"
        Catch ex As Exception
            strMsg = ex.Message
            strStatus = "1111"
            WriteErrLog("1111 - " + ex.Message)
        End Try

        Dim MyDBRequestRfc = New DBRequestRfc() With {
            .Status = strStatus,
            .Msg = strMsg,
            .Dset = strDSJ,
            .LstFol = strCompF64
        }

        WriteWSDLLog(strStatus, strMsg)

        Return New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(MyDBRequestRfc, Formatting.Indented)))

    End Function

    ''' <summary>
    ''' Reports whether today's live BdPdv database already has accounts. Status "0" means none, "1"
    ''' means rows exist but no folio is above zero, and "2" means at least one folio is above zero;
    ''' the highest folio is returned too. Unlike the other request methods, it does not write the
    ''' result to the WSDL log.
    ''' </summary>
    Public Function CheckBdPdvCurrentSales(usr As String, pass As String, stip As String) As Object
        CheckCfgExe()
        mIp = stip
        Dim strStatus As String = String.Empty
        Dim strMsg As String = String.Empty
        Dim lastFolio As Integer = 0

        Dim type As Integer = 0
        Read_Param_gral()

        ssUser = usr
        ssPass = pass

        If ssUser = ssUserDef Then
            If ssPass = Decrypt(ssPassDef, mStrEncDecPass) Then
            Else
                strStatus = "1001"
                strMsg = "Error user/Pass"
                GoTo endFct
            End If
        Else
            strStatus = "1001"
            strMsg = "Error User/pass"
            GoTo endFct
        End If

        If ReadWSDLParam() = False Then
            strStatus = "205"
            strMsg = "Error en archivo wsdl.cfg " + DateTime.Now
            WriteErrLog(strMsg)
            GoTo endFct
        End If


        ' Connects directly to the live BdPdv database, not to a dated copy.
        connectionString = "Server=" + mStrSQLPdvSvr + ";uid=" + mStrSQLPdvUsr + ";pwd=" + mStrSQLPdvPas + ";database=BdPdv;"

        Try
            Using conn As New SqlConnection(connectionString)
                conn.Open()

                ' Verifica si hay cuentas registradas y obtiene el último folio válido
                Dim queryStatusAndFolio As String = "
                SELECT
                    CASE
                        WHEN NOT EXISTS (SELECT 1 FROM PdvCta) THEN 0
                        WHEN EXISTS (SELECT 1 FROM PdvCta WHERE PdvCta_Fol > 0) THEN 2
                        ELSE 1
                    END AS Status,
                    MAX(PdvCta_Fol) AS LastFolio
                FROM PdvCta;
            "

                strMsg = "No hay cuentas registradas."

                ' The aggregate query returns a single row. MAX over an empty table is NULL and
                ' becomes 0. Folios 0, 5 and 12 give status 2 and folio 12; a table holding only
                ' zeros gives status 1.
                Using command As New SqlCommand(queryStatusAndFolio, conn)
                    Using reader = command.ExecuteReader()
                        If reader.Read() Then
                            ' type comes from the Status column and stays 0 if no row is read.
                            type = reader("Status")
                            lastFolio = If(IsDBNull(reader("LastFolio")), 0, reader("LastFolio")) ' Se obtiene el último folio
                        End If

                        Select Case type
                            Case 0
                                strMsg = "No hay cuentas registradas."
                            Case 1
                                strMsg = "Ya Existen cuentas en la venta del dia de hoy, pero ninguna está cobrada."
                            Case 2
                                strMsg = "Ya existen cuentas cobradas en la venta del dia de hoy. Ultimo folio: " + lastFolio.ToString + "."
                        End Select
                    End Using
                End Using
            End Using

            ' The status is the type number as text. An exception instead yields "1001", the same
            ' code as a credential failure, with the error text.
            strStatus = type.ToString

        Catch ex As Exception
            strStatus = "1001"
            strMsg = "Error " + ex.Message
        End Try

endFct:

        Dim MyBdPdvCurrentSales = New BdPdvCurrentSales() With {
            .Status = strStatus,
            .Msg = strMsg,
            .Folio = lastFolio
        }

        Return New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(MyBdPdvCurrentSales, Formatting.Indented)))
    End Function


    ''' <summary>
    ''' Reads the whole bitacoracorreos table from the SQLite store named by mStrSQLiteConnString,
    ''' as table Cardex. An empty table adds nothing, so the dataset then has no tables. Errors are
    ''' logged as 9910 and rethrown to RequestEmailData.
    ''' </summary>
    Public Function GetEmailCardex() As DataSet


        Dim dSet As New DataSet
        Dim dtCardex As New DataTable

        Try
            Dim strSql = "SELECT * FROM bitacoracorreos;"

            Dim Dta As New SQLite.SQLiteDataAdapter(strSql, mStrSQLiteConnString)

            Dta.Fill(dtCardex)
            dtCardex.TableName = "Cardex"

            If dtCardex.Rows.Count > 0 Then
                dSet.Tables.Add(dtCardex)
            End If
            dSet = Trim_Dataset(dSet)
        Catch ex As Exception
            WriteErrLog("9910 - " + ex.Message)
            Throw
        End Try
        Return dSet
    End Function


    Public Function SQLCmdDrop(dbName As String) As Boolean
        Dim bolExist As Boolean

        Dim connectionString As String = "Server=" + mStrSQLPdvSvr + ";uid=" + mStrSQLPdvUsr + ";pwd=" + mStrSQLPdvPas + ";"
        Dim SqlScriptDropIfExists As String = "
    USE master

    IF EXISTS(SELECT * FROM SYS.DATABASES WHERE NAME = @dbName)
    BEGIN
       ALTER DATABASE [" + dbName.Replace("]", "]]") + "]
       SET SINGLE_USER WITH ROLLBACK IMMEDIATE
       DROP DATABASE [" + dbName.Replace("]", "]]") + "]
       SELECT 1
    END
    ELSE
    SELECT 0"

        Try
            Dim intReturn As Integer

            Using thecon As New SqlClient.SqlConnection(connectionString)
                thecon.Open()
                Using cmd As New SqlClient.SqlCommand(SqlScriptDropIfExists, thecon)
                    cmd.Parameters.AddWithValue("@dbName", dbName)
                    intReturn = cmd.ExecuteScalar
                End Using
                thecon.Close()
            End Using

            If intReturn = 1 Then
                bolExist = True
            Else
                bolExist = False
            End If

            bolExist = True

        Catch ex As Exception
            mStrSQLMsg = ex.Message
            bolExist = False
        End Try
        Return bolExist

    End Function


    ''' <summary>
    ''' Attaches the data and log files under tmpBD\&lt;dbName&gt;\bdpdv as database dbName, then
    ''' gives ownership to SA. For "BDPdv12345678_MP" the files are BDPdv12345678_Data.MDF and
    ''' BDPdv12345678_Log.LDF. A missing file or an SQL error sets mStrSQLMsg and returns False.
    ''' </summary>
    Public Function SQLCmdAttach(dbName As String) As Boolean


        Dim bolExist As Boolean

        Try
            Dim strFinalMDF As String
            Dim strFinalLDF As String

            ' Replace removes every "_MP" in the name, not only a trailing one.
            strFinalMDF = mPathDocs & "tmpBD\" + dbName + "\bdpdv\" + dbName.Replace("_MP", "") + "_Data.MDF"
            strFinalLDF = mPathDocs & "tmpBD\" + dbName + "\bdpdv\" + dbName.Replace("_MP", "") + "_Log.LDF"

            If File.Exists(strFinalMDF) Then
                If File.Exists(strFinalLDF) Then

                    Dim sqlConStr As String = "Server=" + mStrSQLPdvSvr + ";uid=" + mStrSQLPdvUsr + ";pwd=" + mStrSQLPdvPas + ";"
                    ' Single quotes in the paths are doubled for the FILENAME literals, and ] in
                    ' the name is doubled for the brackets. Both files have already been checked
                    ' to exist.
                    Dim sqlCmd As String = "
                        USE master

                        CREATE DATABASE [" + dbName.Replace("]", "]]") + "] ON
                        (FILENAME = '" + strFinalMDF.Replace("'", "''") + "'),
                        (FILENAME = '" + strFinalLDF.Replace("'", "''") + "')
                        FOR ATTACH

                        -- 5 - Switch owner to system admin
                        ALTER AUTHORIZATION ON DATABASE::[" + dbName.Replace("]", "]]") + "] TO SA"

                    Try
                        Using thecon = New SqlConnection(sqlConStr)
                            thecon.Open()
                            Using cmd As New SqlCommand(sqlCmd, thecon)
                                cmd.ExecuteNonQuery()
                            End Using
                            thecon.Close()
                        End Using
                        bolExist = True

                    Catch ex As Exception
                        WriteErrLog(ex.Message)
                        mStrSQLMsg = ex.Message
                        bolExist = False
                    End Try
                Else
                    WriteErrLog("Archivo " + strFinalLDF + " No Encontrado!!")
                    mStrSQLMsg = "Archivo " + strFinalLDF + " No Encontrado!!"
                    bolExist = False
                End If
            Else
                WriteErrLog("Archivo " + strFinalMDF + " No Encontrado!!")
                mStrSQLMsg = "Archivo " + strFinalMDF + " No Encontrado!!"
                bolExist = False
            End If

        Catch ex As Exception
            WriteErrLog(ex.Message)
            mStrSQLMsg = ex.Message
            bolExist = False
        End Try

        Return bolExist

    End Function

    ''' <summary>
    ''' Detaches dbName so its files can be zipped. The database is forced to SINGLE_USER with
    ''' immediate rollback to end other sessions, set back to MULTI_USER, then detached with
    ''' sp_detach_db and skipchecks 'true'. Returns True only when the scalar is 1, meaning the
    ''' database existed and the detach ran. A missing database gives False, which SaveSale reports
    ''' as 301.
    ''' </summary>
    Public Function SQLCmdDetach(dbName As String) As Boolean


        Dim bolExist As Boolean
        Dim intReturn As Integer

        Dim connectionString As String = "Server=" + mStrSQLPdvSvr + ";uid=" + mStrSQLPdvUsr + ";pwd=" + mStrSQLPdvPas + ";"

        Dim SqlSpDetach As String = "
USE master

IF EXISTS(SELECT * FROM SYS.DATABASES WHERE NAME = @dbName)
BEGIN
   ALTER DATABASE [" + dbName.Replace("]", "]]") + "] SET SINGLE_USER WITH ROLLBACK IMMEDIATE
   ALTER DATABASE [" + dbName.Replace("]", "]]") + "] SET MULTI_USER
   EXEC sp_detach_db @dbName, 'true'
   SELECT 1
END
ELSE
SELECT 0"
        Try

            Using thecon As New SqlClient.SqlConnection(connectionString)
                thecon.Open()
                Using cmd As New SqlClient.SqlCommand(SqlSpDetach, thecon)
                    cmd.Parameters.AddWithValue("@dbName", dbName)
                    intReturn = cmd.ExecuteScalar
                End Using
                thecon.Close()
            End Using
            bolExist = True

            If intReturn = 1 Then
                bolExist = True
            Else
                bolExist = False
            End If

        Catch ex As Exception
            WriteErrLog(ex.Message)
            mStrSQLMsg = ex.Message
            bolExist = False
        End Try

        Return bolExist
    End Function

    '2022.11.02 -- Se incorporara 7zipF
    Public Function AddToZip(strZipname As String, strFiles As String) As Boolean
        ' Wraps _7zZip so that any exception becomes a logged False.
        Dim bolExito As Boolean
        Try
            bolExito = _7zZip(strZipname, strFiles)
        Catch ex As Exception
            WriteErrLog(ex.Message)
            bolExito = False
        End Try
        Return bolExito
    End Function


    ''' <summary>
    ''' Runs z7za.exe to add strFiles to the zip archive strZipname, with mPathDocs\tmpBD as the
    ''' working directory. Standard output goes to mStr7zMsg, standard error to mStr7zMsgError, and
    ''' the exit code to mExitCode. Exit codes 0 and 1 return True.
    ''' </summary>
    Function _7zZip(ByVal strZipname As String, ByVal strFiles As String) As Boolean

        Dim strStr7zCommand As String
        Dim proc7z As Process
        Dim myWriter As StreamWriter
        Dim myReader As StreamReader
        Dim myReaderError As StreamReader
        Dim strTmpRes As String
        Try
            ' If z7za.exe is missing under mPathRoot\bin, it is copied from the web application's
            ' bin folder. Outside a request, or when the copy fails, the method returns False
            ' without running anything.
            If File.Exists(mPathRoot & "bin\z7za.exe") Then
            Else
                Try
                    File.Copy(HttpContext.Current.Server.MapPath(".") + "\bin\z7za.exe", mPathRoot & "bin\z7za.exe", True)
                Catch ex As Exception
                    Return False
                End Try
            End If

            proc7z = New Process
            mStr7zMsg = String.Empty
            mStr7zMsgError = String.Empty


            ' Arguments: a adds files, -tzip selects zip format, -mmt30 allows up to 30 threads,
            ' and -bb3 gives verbose output. Double quotes are removed from both paths before each
            ' is wrapped in quotes, for example a -tzip -mmt30 -bb3 "...\BK12345678.zip"
            ' "...\tmpBD\BDPdv12345678_MP\*".
            strStr7zCommand = "a -tzip -mmt30 -bb3 " + Chr(34) + strZipname.Replace("""", "") + Chr(34) + " " + Chr(34) + strFiles.Replace("""", "") + Chr(34)
            proc7z.StartInfo.Arguments = strStr7zCommand
            proc7z.StartInfo.WindowStyle = ProcessWindowStyle.Minimized
            proc7z.StartInfo.RedirectStandardOutput = True
            proc7z.StartInfo.RedirectStandardError = True
            proc7z.StartInfo.RedirectStandardInput = True
            proc7z.StartInfo.UseShellExecute = False
            proc7z.StartInfo.FileName = mPathRoot & "bin\z7za.exe"
            proc7z.StartInfo.WorkingDirectory = mPathDocs & "tmpBD"
            proc7z.StartInfo.Verb = "runas"
            proc7z.StartInfo.CreateNoWindow = True
            proc7z.Start()

            myWriter = proc7z.StandardInput
            myReader = proc7z.StandardOutput
            myReaderError = proc7z.StandardError
            ' Standard error is read asynchronously while standard output is read line by line on
            ' this thread. Neither pipe can fill up and stall the process while the other is being
            ' drained.
            Dim tskReadError As Threading.Tasks.Task(Of String) = myReaderError.ReadToEndAsync()
            While myReader.EndOfStream = False
                strTmpRes = myReader.ReadLine()
                mStr7zMsg = mStr7zMsg + strTmpRes + vbCrLf
            End While

            mStr7zMsgError = tskReadError.Result
            ' Standard input is closed before the wait; nothing is written to it.
            myWriter.Close()
            proc7z.WaitForExit()
            mExitCode = proc7z.ExitCode
            proc7z.Close()

            Dim zipfilename As String
            ' The log name is the folder of strFiles after its last two characters, the "\*"
            ' suffix, are removed. "...\BDPdv12345678_MP\*" gives Zip_BDPdv12345678_MP.log,
            ' written only in debug mode.
            zipfilename = New DirectoryInfo(strFiles.Remove(strFiles.Length - 2, 2)).Name
            If mBolDebug Then WriteLogFile(mPathDocs & "zLogs\Zip_" + zipfilename + ".log", mStr7zMsg)

            If mExitCode = 0 Then
                Return True
            ElseIf mExitCode = 1 Then
                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            WriteErrLog("Error Zip: " + ex.Message)
            Return False
        End Try
    End Function

    Public Function ExtractZip(strZipname As String, strTargetDir As String) As Boolean
        ' Wraps _7zUnZip so that any exception becomes a logged False.
        Dim bolExito As Boolean
        Try
            bolExito = _7zUnZip(strZipname, strTargetDir)
        Catch ex As Exception
            WriteErrLog(ex.Message)
            bolExito = False
        End Try
        Return bolExito
    End Function

    ''' <summary>
    ''' Runs z7za.exe to extract strFile into strDest. -y answers yes to prompts so nothing waits
    ''' for input, x keeps the stored folder paths, -r recurses, and -o sets the output folder.
    ''' Output capture and the exit-code-0-or-1 rule match _7zZip; the debug log is Unzip_&lt;last
    ''' folder of strDest&gt;.log.
    ''' </summary>
    Function _7zUnZip(ByVal strFile As String, ByVal strDest As String) As Boolean
        Dim strStr7zCommand As String
        Dim proc7z As Process
        Dim myWriter As StreamWriter
        Dim myReader As StreamReader
        Dim myReaderError As StreamReader
        Dim strTmpRes As String

        Try
            If File.Exists(mPathRoot & "bin\z7za.exe") Then
            Else
                Try
                    File.Copy(HttpContext.Current.Server.MapPath(".") + "\bin\z7za.exe", mPathRoot & "bin\z7za.exe", True)
                Catch ex As Exception
                    Return False
                End Try
            End If

            proc7z = New Process
            mStr7zMsg = String.Empty
            mStr7zMsgError = String.Empty


            strStr7zCommand = "-y -bb3 x -r " + Chr(34) + strFile.Replace("""", "") + Chr(34) + " -o" + Chr(34) + strDest.Replace("""", "") + Chr(34)
            proc7z.StartInfo.Arguments = strStr7zCommand
            proc7z.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
            proc7z.StartInfo.RedirectStandardOutput = True
            proc7z.StartInfo.RedirectStandardError = True
            proc7z.StartInfo.RedirectStandardInput = True
            proc7z.StartInfo.UseShellExecute = False
            proc7z.StartInfo.FileName = mPathRoot & "bin\z7za.exe"
            proc7z.StartInfo.WorkingDirectory = mPathDocs & "tmpBD"
            proc7z.StartInfo.Verb = "runas"
            proc7z.StartInfo.CreateNoWindow = True
            proc7z.Start()

            myWriter = proc7z.StandardInput
            myReader = proc7z.StandardOutput
            myReaderError = proc7z.StandardError
            Dim tskReadError As Threading.Tasks.Task(Of String) = myReaderError.ReadToEndAsync()
            While myReader.EndOfStream = False
                strTmpRes = myReader.ReadLine()
                mStr7zMsg = mStr7zMsg + strTmpRes + vbCrLf
            End While

            mStr7zMsgError = tskReadError.Result
            myWriter.Close()
            proc7z.WaitForExit()
            mExitCode = proc7z.ExitCode
            proc7z.Close()

            Dim zipfilename As String
            zipfilename = New DirectoryInfo(strDest).Name
            If mBolDebug Then WriteLogFile(mPathDocs & "zLogs\Unzip_" + zipfilename + ".log", mStr7zMsg)
            Return mExitCode = 0 OrElse mExitCode = 1

        Catch ex As Exception
            WriteErrLog(ex.Message)
            Return False
        End Try

    End Function


    Public Function AddTo7z(strZipname As String, strFiles As String) As Boolean
        ' Wraps _7z7z so that any exception becomes a logged False.
        Dim bolExito As Boolean
        Try
            bolExito = _7z7z(strZipname, strFiles)
        Catch ex As Exception
            WriteErrLog(ex.Message)
            bolExito = False
        End Try
        Return bolExito
    End Function

    ''' <summary>
    ''' Same process handling as _7zZip, but without -tzip and with -mx9 for maximum compression. It
    ''' builds the per-date .7z archive of .dat payloads.
    ''' </summary>
    Function _7z7z(ByVal strZipname As String, ByVal strFiles As String) As Boolean

        Dim strStr7zCommand As String
        Dim proc7z As Process
        Dim myWriter As StreamWriter
        Dim myReader As StreamReader
        Dim myReaderError As StreamReader
        Dim strTmpRes As String
        Try
            If File.Exists(mPathRoot & "bin\z7za.exe") Then
            Else
                Try
                    File.Copy(HttpContext.Current.Server.MapPath(".") + "\bin\z7za.exe", mPathRoot & "bin\z7za.exe", True)
                Catch ex As Exception
                    Return False
                End Try
            End If

            proc7z = New Process
            mStr7zMsg = String.Empty
            mStr7zMsgError = String.Empty


            strStr7zCommand = "a -mmt30 -mx9 " + Chr(34) + strZipname.Replace("""", "") + Chr(34) + " " + Chr(34) + strFiles.Replace("""", "") + Chr(34)
            proc7z.StartInfo.Arguments = strStr7zCommand
            proc7z.StartInfo.WindowStyle = ProcessWindowStyle.Minimized
            proc7z.StartInfo.RedirectStandardOutput = True
            proc7z.StartInfo.RedirectStandardError = True
            proc7z.StartInfo.RedirectStandardInput = True
            proc7z.StartInfo.UseShellExecute = False
            proc7z.StartInfo.FileName = mPathRoot & "bin\z7za.exe"
            proc7z.StartInfo.WorkingDirectory = mPathDocs & "tmpBD"
            proc7z.StartInfo.Verb = "runas"
            proc7z.StartInfo.CreateNoWindow = True
            proc7z.Start()

            myWriter = proc7z.StandardInput
            myReader = proc7z.StandardOutput
            myReaderError = proc7z.StandardError
            Dim tskReadError As Threading.Tasks.Task(Of String) = myReaderError.ReadToEndAsync()
            While myReader.EndOfStream = False
                strTmpRes = myReader.ReadLine()
                mStr7zMsg = mStr7zMsg + strTmpRes + vbCrLf
            End While

            mStr7zMsgError = tskReadError.Result
            myWriter.Close()
            proc7z.WaitForExit()
            mExitCode = proc7z.ExitCode
            proc7z.Close()

            Dim zipfilename As String
            zipfilename = New DirectoryInfo(strFiles.Remove(strFiles.Length - 2, 2)).Name
            If mBolDebug Then WriteLogFile(mPathDocs & "zLogs\Zip_" + zipfilename + ".log", mStr7zMsg)

            If mExitCode = 0 Then
                Return True
            ElseIf mExitCode = 1 Then
                Return True
            Else
                Return False
            End If


        Catch ex As Exception
            WriteErrLog("Error Zip: " + ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Fills ListFoliosDB and RfcFac with invoiced note folios dated between strDateBegin and
    ''' strDateEnd. They are read from the yearly databases BDRfc_&lt;mStrSQLFacLic&gt;_&lt;year&gt;
    ''' on the invoicing server, so both dates must start with a four-digit year. RfcFac rows hold
    ''' FolioNota, FolioFactura and Fecha, and the list holds FolioNota padded to six characters.
    ''' Failures are logged rather than thrown, and a missing database or failed query sets
    ''' bolNoRfcAccess.
    ''' </summary>
    Public Sub LeeFoliosFacturados(strDateBegin As String, strDateEnd As String)
        Dim dtCFD1 As New DataTable
        Dim dtCFD2 As New DataTable
        RfcFac = New DataTable
        bolNoRfcAccess = False

        ' This first query is only a default. Each branch that queries replaces it with the
        ' date-filtered version.
        Dim strFacSql = "SELECT RfcFacturas_FolioNota as folio, RfcFacturas_Fecha as fecha FROM RfcFacturas WHERE RfcFacturas_FolioNota <> '0'"
        ListFoliosDB.Clear()
        Try
            ' In VB an unset string compares equal to "", so the three branches cover the same
            ' case. With no server configured nothing is queried, the list ends empty, and
            ' bolNoRfcAccess stays False, so callers add their own marker.
            If mStrSQLFacSvr = String.Empty Then
                WriteErrLog("Folios C " + strDateF.Substring(0, 4) + " - " + "Servidor de Facturacion RFC no especificado.")
            ElseIf mStrSQLFacSvr = Nothing Then
                WriteErrLog("Folios C " + strDateF.Substring(0, 4) + " - " + "Servidor de Facturacion RFC no especificado.")
            ElseIf mStrSQLFacSvr = "" Then
                WriteErrLog("Folios C " + strDateF.Substring(0, 4) + " - " + "Servidor de Facturacion RFC no especificado.")
            Else

                Dim strFacConnString As String = ""
                Dim strSQLFacDbName As String = ""

                Try
                    ' Both dates in the same year: one database and one query, with both bounds
                    ' passed as parameters.
                    If strDateBegin.Substring(0, 4) = strDateEnd.Substring(0, 4) Then
                        strSQLFacDbName = "BDRfc_" + mStrSQLFacLic + "_" + strDateBegin.Substring(0, 4)
                        strFacConnString = "Server=" + mStrSQLFacSvr + ";uid=" + mStrSQLFacUsr + ";pwd=" + mStrSQLFacPas + ";database=" + strSQLFacDbName
                        ' The database is queried only when CheckifDBExists returns 1. Any other
                        ' value logs "- A" and flags the lookup as incomplete.
                        If CheckifDBExists(strSQLFacDbName) = 1 Then
                            ' UNION combines two sources and also drops duplicate rows. The first
                            ' is invoices with status '1' and a note folio other than '0'. The
                            ' second is tickets in RfcTkt linked to invoices with status '1' in
                            ' the same date range. Results are ordered by FolioNota.
                            strFacSql = "
-- Primer SELECT directo desde RfcFacturas
SELECT
    RfcFacturas_FolioNota AS FolioNota,
    RfcFacturas_Factura AS FolioFactura,
    RfcFacturas_Fecha AS Fecha
FROM
    RfcFacturas
WHERE
    RfcFacturas_Fecha BETWEEN @DateBegin AND @DateEnd
    AND RfcFacturas_StatusFac = '1'
    AND RfcFacturas_FolioNota <> '0'

UNION

-- Segundo SELECT: JOIN de RfcTkt contra RfcFacturas ya filtrada
SELECT
    T.RfcTkt_Tkt AS FolioNota,
    T.RfcTkt_Fac AS FolioFactura,
    F.RfcFacturas_Fecha AS Fecha
FROM
    (
        SELECT RfcFacturas_Factura, RfcFacturas_Fecha
        FROM RfcFacturas
        WHERE
            RfcFacturas_Fecha BETWEEN @DateBegin AND @DateEnd
            AND RfcFacturas_StatusFac = '1'
    ) F
JOIN
    RfcTkt T ON T.RfcTkt_Fac = F.RfcFacturas_Factura
WHERE
    T.RfcTkt_Tkt <> 0

ORDER BY FolioNota ASC;"

                            Using thecon = New SqlConnection(strFacConnString)
                                thecon.Open()
                                Using sqlada = New SqlDataAdapter(strFacSql, thecon)
                                    ' The dates are passed as strings, so SQL Server converts them
                                    ' when comparing with RfcFacturas_Fecha. They must be in a
                                    ' format it accepts.
                                    sqlada.SelectCommand.Parameters.AddWithValue("@DateBegin", strDateBegin)
                                    sqlada.SelectCommand.Parameters.AddWithValue("@DateEnd", strDateEnd)
                                    sqlada.Fill(dtCFD1)
                                End Using
                                thecon.Close()
                            End Using
                        Else
                            WriteErrLog("Base de datos " + strSQLFacDbName + " no existe!! - A")
                            bolNoRfcAccess = True
                        End If
                    Else
                        ' Dates in different years: one database per year, from the begin year to
                        ' the end year. For a range from year A to year A+2, year A runs from
                        ' @DateBegin to the literal <A>1231 23:59:59, year A+1 covers the whole
                        ' year, and year A+2 runs from <A+2>0101 00:00:00 to @DateEnd.
                        Dim yearDateBegin As Integer
                        Dim yearDateEnd As Integer
                        Dim strSql As String = String.Empty
                        ' The four-digit prefixes are converted to Integer implicitly. A
                        ' non-numeric prefix throws, and the error is logged as Folios A.
                        yearDateBegin = strDateBegin.Substring(0, 4)
                        yearDateEnd = strDateEnd.Substring(0, 4)

                        For yearLoop As Integer = yearDateBegin To yearDateEnd
                            Try
                                strSQLFacDbName = "BDRfc_" + mStrSQLFacLic + "_" + yearLoop.ToString
                                strFacConnString = "Server=" + mStrSQLFacSvr + ";uid=" + mStrSQLFacUsr + ";pwd=" + mStrSQLFacPas + ";database=" + strSQLFacDbName
                                If CheckifDBExists(strSQLFacDbName) = 1 Then

                                    If yearLoop = yearDateBegin Then
                                        strSql = "
-- Primer SELECT directo desde RfcFacturas
SELECT
    RfcFacturas_FolioNota AS FolioNota,
    RfcFacturas_Factura AS FolioFactura,
    RfcFacturas_Fecha AS Fecha
FROM
    RfcFacturas
WHERE
    RfcFacturas_Fecha BETWEEN @DateBegin AND '" + yearLoop.ToString + "1231 23:59:59'
    AND RfcFacturas_StatusFac = '1'
    AND RfcFacturas_FolioNota <> '0'

UNION

-- Segundo SELECT: JOIN de RfcTkt contra RfcFacturas ya filtrada
SELECT
    T.RfcTkt_Tkt AS FolioNota,
    T.RfcTkt_Fac AS FolioFactura,
    F.RfcFacturas_Fecha AS Fecha
FROM
    (
        SELECT RfcFacturas_Factura, RfcFacturas_Fecha
        FROM RfcFacturas
        WHERE
            RfcFacturas_Fecha BETWEEN @DateBegin AND '" + yearLoop.ToString + "1231 23:59:59'
            AND RfcFacturas_StatusFac = '1'
    ) F
JOIN
    RfcTkt T ON T.RfcTkt_Fac = F.RfcFacturas_Factura
WHERE
    T.RfcTkt_Tkt <> 0

ORDER BY FolioNota ASC;"
                                    ElseIf yearLoop = yearDateEnd Then
                                        strSql = "
-- Primer SELECT directo desde RfcFacturas
SELECT
    RfcFacturas_FolioNota AS FolioNota,
    RfcFacturas_Factura AS FolioFactura,
    RfcFacturas_Fecha AS Fecha
FROM
    RfcFacturas
WHERE
    RfcFacturas_Fecha BETWEEN '" + yearLoop.ToString + "0101 00:00:00' AND @DateEnd
    AND RfcFacturas_StatusFac = '1'
    AND RfcFacturas_FolioNota <> '0'

UNION

-- Segundo SELECT: JOIN de RfcTkt contra RfcFacturas ya filtrada
SELECT
    T.RfcTkt_Tkt AS FolioNota,
    T.RfcTkt_Fac AS FolioFactura,
    F.RfcFacturas_Fecha AS Fecha
FROM
    (
        SELECT RfcFacturas_Factura, RfcFacturas_Fecha
        FROM RfcFacturas
        WHERE
            RfcFacturas_Fecha BETWEEN '" + yearLoop.ToString + "0101 00:00:00' AND @DateEnd
            AND RfcFacturas_StatusFac = '1'
    ) F
JOIN
    RfcTkt T ON T.RfcTkt_Fac = F.RfcFacturas_Factura
WHERE
    T.RfcTkt_Tkt <> 0

ORDER BY FolioNota ASC;"
                                    Else
                                        strSql = "
-- Primer SELECT directo desde RfcFacturas
SELECT
    RfcFacturas_FolioNota AS FolioNota,
    RfcFacturas_Factura AS FolioFactura,
    RfcFacturas_Fecha AS Fecha
FROM
    RfcFacturas
WHERE
    RfcFacturas_Fecha BETWEEN '" + yearLoop.ToString + "0101 00:00:00' AND '" + yearLoop.ToString + "1231 23:59:59'
    AND RfcFacturas_StatusFac = '1'
    AND RfcFacturas_FolioNota <> '0'

UNION

-- Segundo SELECT: JOIN de RfcTkt contra RfcFacturas ya filtrada
SELECT
    T.RfcTkt_Tkt AS FolioNota,
    T.RfcTkt_Fac AS FolioFactura,
    F.RfcFacturas_Fecha AS Fecha
FROM
    (
        SELECT RfcFacturas_Factura, RfcFacturas_Fecha
        FROM RfcFacturas
        WHERE
            RfcFacturas_Fecha BETWEEN '" + yearLoop.ToString + "0101 00:00:00' AND '" + yearLoop.ToString + "1231 23:59:59'
            AND RfcFacturas_StatusFac = '1'
    ) F
JOIN
    RfcTkt T ON T.RfcTkt_Fac = F.RfcFacturas_Factura
WHERE
    T.RfcTkt_Tkt <> 0

ORDER BY FolioNota ASC;"
                                    End If

                                    dtCFD2 = New DataTable
                                    Using thecon = New SqlConnection(strFacConnString)
                                        thecon.Open()
                                        Using sqlada = New SqlDataAdapter(strSql, thecon)
                                            sqlada.SelectCommand.Parameters.AddWithValue("@DateBegin", strDateBegin)
                                            sqlada.SelectCommand.Parameters.AddWithValue("@DateEnd", strDateEnd)
                                            sqlada.Fill(dtCFD2)
                                        End Using
                                        thecon.Close()
                                    End Using

                                    ' Each year's rows are merged into dtCFD1. A year whose
                                    ' database is missing or whose query fails is logged and
                                    ' flagged, and the loop goes on to the next year.
                                    dtCFD1.Merge(dtCFD2)
                                Else
                                    WriteErrLog("Base de datos " + strSQLFacDbName + " no existe!! - B")
                                    bolNoRfcAccess = True
                                End If
                            Catch ex As Exception
                                WriteErrLog("Folios C " + (strDateF.Substring(0, 4) - 1).ToString + " - " + ex.Message)
                                bolNoRfcAccess = True
                            End Try
                        Next
                    End If
                Catch ex As Exception
                    WriteErrLog("Folios A " + strDateF.Substring(0, 4) + " - " + ex.Message)
                    bolNoRfcAccess = True
                End Try
            End If

            ' Folios come from the first column, FolioNota, left-padded with zeros: 42 becomes
            ' "000042". Values already six characters or longer stay as they are.
            ListFoliosDB = (From dr In dtCFD1.Rows.Cast(Of DataRow)() Select dr(0).ToString.PadLeft(6, "0")).ToList
            ' "XX" marks a lookup that found nothing and could not read at least one database.
            ' This differs from an empty list, which callers replace with their own marker.
            If ListFoliosDB.Count = 0 And bolNoRfcAccess Then
                ListFoliosDB.Add("XX")
            End If

            ' RfcFac becomes a renamed copy of the results. When it has rows it is re-sorted by
            ' FolioNota, because results merged from several years are only ordered within each
            ' year.
            RfcFac = dtCFD1.Copy()
            RfcFac.TableName = "RfcFac"
            If RfcFac.Rows.Count > 0 Then
                RfcFac.DefaultView.Sort = "FolioNota ASC"
                RfcFac = RfcFac.DefaultView.ToTable
            End If
        Catch ex As Exception
            WriteErrLog("Folios B " + strDateF.Substring(0, 4) + " - " + ex.Message)
        End Try

        ' The count is logged even when nothing was found; with "XX" it is 1.
        WriteWSDLLog("200", ListFoliosDB.Count & " Folios encontrados")

    End Sub
    ''' <summary>
    ''' Inside a request, copies helper files from the web application's bin folder to mPathRoot\Bin
    ''' when they are missing: GartaLor.exe, z7za.exe, the SQLite assembly with its x64 and x86
    ''' interop libraries, and Newtonsoft.Json.dll. Copy errors are ignored. Outside a request, only
    ''' the two folders are created.
    ''' </summary>
    Public Sub CheckCfgExe()
        Directory.CreateDirectory(mPathRootBin)
        Directory.CreateDirectory(mPathRootData)

        If Not HttpContext.Current Is Nothing Then
            If Not File.Exists(mPathRoot & "Bin\GartaLor.exe") Then
                Try
                    File.Copy(HttpContext.Current.Server.MapPath(".") + "\bin\GartaLor.exe", mPathRoot & "Bin\GartaLor.exe", True)
                Catch ex As Exception

                End Try
            End If

            If Not File.Exists(mPathRoot & "Bin\z7za.exe") Then
                Try
                    File.Copy(HttpContext.Current.Server.MapPath(".") + "\bin\z7za.exe", mPathRoot & "Bin\z7za.exe", True)
                Catch ex As Exception

                End Try
            End If
            If Not File.Exists(mPathRoot & "Bin\System.Data.SQLite.dll") Then
                Try
                    File.Copy(HttpContext.Current.Server.MapPath(".") + "\bin\System.Data.SQLite.dll", mPathRoot & "Bin\System.Data.SQLite.dll", True)
                Catch ex As Exception

                End Try
            End If
            If Not File.Exists(mPathRoot & "Bin\x64\SQLite.Interop.dll") Then
                Try
                    Directory.CreateDirectory(mPathRoot & "Bin\x64\")
                    File.Copy(HttpContext.Current.Server.MapPath(".") + "\bin\x64\SQLite.Interop.dll", mPathRoot & "Bin\x64\SQLite.Interop.dll", True)
                Catch ex As Exception

                End Try
            End If
            If Not File.Exists(mPathRoot & "Bin\x86\SQLite.Interop.dll") Then
                Try
                    Directory.CreateDirectory(mPathRoot & "Bin\x86\")
                    File.Copy(HttpContext.Current.Server.MapPath(".") + "\bin\x86\SQLite.Interop.dll", mPathRoot & "Bin\x86\SQLite.Interop.dll", True)
                Catch ex As Exception

                End Try
            End If
            If Not File.Exists(mPathRoot & "Bin\Newtonsoft.Json.dll") Then
                Try
                    File.Copy(HttpContext.Current.Server.MapPath(".") + "\Bin\Newtonsoft.Json.dll", mPathRoot & "Bin\Newtonsoft.Json.dll", True)
                Catch ex As Exception

                End Try
            End If
        End If

    End Sub

    ''' <summary>
    ''' Archives the Base64 payload that LoadSale returned. It writes the payload to
    ''' &lt;date&gt;_or.dat under mPathRootBDBakDat, adds that file to &lt;date&gt;.7z in the same
    ''' folder, then deletes the .dat. SaveModifiedSaleDatFile does the same with _mod.dat, so both
    ''' snapshots of a date go into one .7z.
    ''' </summary>
    Public Sub SaveOriginalSaleDatFile(strDBDate As String, strComp As String)

        Try
            Dim SWdat As New StreamWriter(mPathRootBDBakDat + strDBDate + "_or.dat", False, System.Text.Encoding.UTF8)
            SWdat.Write(strComp)
            SWdat.Close()
        Catch ex As Exception
            WriteErrLog("SaveOriginalSaleDatFile 1: " + ex.Message)
        End Try

        ' The result of AddTo7z is not checked; the .dat is deleted either way.
        AddTo7z(mPathRootBDBakDat + strDBDate + ".7z", mPathRootBDBakDat + strDBDate + "_or.dat")
        Try
            File.Delete(mPathRootBDBakDat + strDBDate + "_or.dat")
        Catch ex As Exception
            WriteErrLog("SaveOriginalSaleDatFile 2: " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Same steps as SaveOriginalSaleDatFile, applied to the payload SaveSale receives and using
    ''' the _mod.dat name.
    ''' </summary>
    Public Sub SaveModifiedSaleDatFile(strDBDate As String, strComp As String)


        Try
            Dim SWdat As New StreamWriter(mPathRootBDBakDat + strDBDate + "_mod.dat", False, System.Text.Encoding.UTF8)
            SWdat.Write(strComp)
            SWdat.Close()
        Catch ex As Exception
            WriteErrLog("SaveModifiedSaleDatFile 1 : " + ex.Message)
        End Try

        AddTo7z(mPathRootBDBakDat + strDBDate + ".7z", mPathRootBDBakDat + strDBDate + "_mod.dat")


        Try
            File.Delete(mPathRootBDBakDat + strDBDate + "_mod.dat")
        Catch ex As Exception
            WriteErrLog("SaveModifiedSaleDatFile 2 : " + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Writes the settings held in the mEmail fields to the SQLite table emailCfg. The UPDATE has
    ''' no WHERE clause, so every row gets the values; if the table has no row, nothing is stored,
    ''' yet True is still returned. The password is stored as the result of crypt.EncryptStr rather
    ''' than as given. Errors are logged and return False.
    ''' </summary>
    Public Function SaveEmailData() As Boolean
        Dim bolSave As Boolean = False

        Try

            Dim myConn As SQLite.SQLiteConnection = New SQLite.SQLiteConnection
            Dim myCmd As SQLite.SQLiteCommand = New SQLite.SQLiteCommand

            WriteWSDLLog("200", "Data1: |" + mStrSQLiteConnString)

            ' The connection created at its declaration is replaced here. The Using blocks then
            ' dispose of this connection and of the command.
            myConn = New SQLite.SQLiteConnection() With {
                .ConnectionString = mStrSQLiteConnString
            }
            Using myConn
                Using myCmd
                    myConn.Open()
                    myCmd.Connection = myConn

                    ' All five values are bound as string parameters, so their text is not spliced
                    ' into the SQL.
                    Dim strCmd As String = "
UPDATE emailCfg SET
mEmailAccount = @mEmailAccount,
mEmailPassword = @mEmailPassword,
mEmailPort = @mEmailPort,
mEmailServer = @mEmailServer,
mEmailSSL = @mEmailSSL;"

                    myCmd.CommandText = strCmd

                    myCmd.Parameters.Add("@mEmailAccount", DbType.String)
                    myCmd.Parameters("@mEmailAccount").Value = mEmailAccount

                    myCmd.Parameters.Add("@mEmailPassword", DbType.String)
                    myCmd.Parameters("@mEmailPassword").Value = crypt.EncryptStr(mEmailPassword, "KEY_PLACEHOLDER_")

                    myCmd.Parameters.Add("@mEmailPort", DbType.String)
                    myCmd.Parameters("@mEmailPort").Value = mEmailPort

                    myCmd.Parameters.Add("@mEmailServer", DbType.String)
                    myCmd.Parameters("@mEmailServer").Value = mEmailServer

                    myCmd.Parameters.Add("@mEmailSSL", DbType.String)
                    myCmd.Parameters("@mEmailSSL").Value = mEmailSSL

                    myCmd.ExecuteNonQuery()
                    myConn.Close()
                End Using
            End Using
            bolSave = True
            WriteWSDLLog("200", "Data2: |" + mEmailAccount + "|" + "****" + "|" + mEmailServer + "|" + mEmailPort + "|" + mEmailSSL)
        Catch ex As Exception
            WriteErrLog("SaveEmailData: - " + ex.Message)
            bolSave = False
        End Try
        Return bolSave
    End Function

    ''' <summary>
    ''' True only for a non-empty string made of the ASCII digits 0 to 9. Length is not checked, so
    ''' "123" passes here; callers that take Substring(0, 4) need at least four digits.
    ''' </summary>
    Private Shared Function IsDateName(value As String) As Boolean
        Return Not String.IsNullOrEmpty(value) AndAlso value.All(Function(c) c >= "0"c AndAlso c <= "9"c)
    End Function

End Class
