<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One root for the whole run (SYREVAN_ROOT, set before BelroTo is touched), the SQL Server
''' stand-in on a free port, the 7-Zip stand-in at root/bin/z7za.exe and wsdl.cfg pointing at
''' the stand-in; the service user is the default admin/admin.
''' </summary>
Public Class TestEnv
    Public Shared ReadOnly Root As String = IO.Path.Combine(IO.Path.GetTempPath(), "syrevan-tests-" & Guid.NewGuid().ToString("N"))
    Public Shared ReadOnly SqlData As String = IO.Path.Combine(Root, "sqldata")
    Public Shared ReadOnly Port As Integer = FreePort()
    Public Shared ReadOnly Server As String = "127.0.0.1," & Port

    Shared Sub New()
        Environment.SetEnvironmentVariable("SYREVAN_ROOT", Root)
        Start()
    End Sub

    ' Apart from the constructor: Mono may set BelroTo's modules up when a method that uses them
    ' is compiled, which must come after SYREVAN_ROOT.
    Private Shared Sub Start()
        Dim thStandIn As New Threading.Thread(Sub() SqlServerStandIn.SqlServerStandIn.Main({Port.ToString(), SqlData})) With {.IsBackground = True}
        thStandIn.Start()
        IO.Directory.CreateDirectory(mPathRootBin)
        IO.File.Copy(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "z7za.exe"), mPathRootBin & "z7za.exe")
        Dim objReply = Call_("UpdateData", "admin", "admin", Server, "sa", "pw", Server, "sa", "pw", "000999", "8080", "81", "127.0.0.1")
        Assert.Equal("200", CStr(objReply("Status")))
        WaitForPort(Port)
    End Sub

    Public Shared Sub WaitForPort(intPort As Integer)
        For intTry As Integer = 1 To 100
            Try
                Using tcpClient As New Net.Sockets.TcpClient("127.0.0.1", intPort)
                End Using
                Return
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Shared Function FreePort() As Integer
        Dim tcpListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        tcpListener.Start()
        FreePort = CType(tcpListener.LocalEndpoint, Net.IPEndPoint).Port
        tcpListener.Stop()
    End Function

    ''' <summary>
    ''' Calls a SyrevanUtils function as the host does and parses its JSON reply.
    ''' </summary>
    Public Shared Function Call_(strFunction As String, ParamArray objArgs() As Object) As JObject
        Dim msReply As IO.MemoryStream = CallByName(New SyrevanUtils(), strFunction, CallType.Method, objArgs)
        Return JObject.Parse(Text.Encoding.UTF8.GetString(msReply.ToArray()))
    End Function

    Public Shared Function Unpack(strBase64 As String) As String
        Return DecompressString(Convert.FromBase64String(strBase64))
    End Function

    ''' <summary>
    ''' Runs a batch on the stand-in; the first value it answers.
    ''' </summary>
    Public Shared Function Sql(strSql As String, Optional strDb As String = "master") As Object
        Using sqlCon As New SqlClient.SqlConnection("Server=" & Server & ";uid=sa;pwd=pw;database=" & strDb),
              sqlCmd As New SqlClient.SqlCommand(strSql, sqlCon)
            sqlCon.Open()
            Return sqlCmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' A day's sale: three accounts (two paid, folios 101 and 102), their lines and payments.
    ''' </summary>
    Public Shared Sub MakeSaleDb(strDb As String, strDate As String)
        Sql("CREATE DATABASE [" & strDb & "]")
        Sql("CREATE TABLE PdvCta (PdvCta_Con int, PdvCta_Fol int, PdvCta_Fec datetime, PdvCta_FecImp datetime, PdvCta_Sub decimal(12,2), PdvCta_Iva decimal(12,2))
            CREATE TABLE PdvCdx (PdvCdx_Cve int, PdvCdx_Con int, PdvCdx_Sub decimal(12,2), PdvCdx_Iva decimal(12,2))
            CREATE TABLE PdvPag (PdvPag_Con int, PdvPag_Imp decimal(12,2))
            CREATE TABLE PdvPlu (PdvPlu_Cve int, PdvPlu_Des char(10))
            CREATE TABLE PdvIva (PdvIva_Cve int, PdvIva_Tasa decimal(5,2))
            CREATE TABLE PdvPrm (PdvPrm_FecVta datetime, PdvPrm_Iva decimal(5,2), PdvPrm_VecPdv varchar(100))
            INSERT INTO PdvCta VALUES (1, 101, 'D 10:30:00', NULL, 100.00, 16.00), (2, 102, 'D 11:00:00', 'D 11:05:00', 50.50, 8.08), (3, 0, 'D 12:00:00', NULL, 10.00, 1.60)
            INSERT INTO PdvCdx VALUES (1, 1, 100.00, 16.00), (2, 2, 50.50, 8.08)
            INSERT INTO PdvPag VALUES (1, 116.00), (2, 58.58)
            INSERT INTO PdvPlu VALUES (7, 'Cafe      ')
            INSERT INTO PdvIva VALUES (1, 16.00)
            INSERT INTO PdvPrm VALUES ('D', 16.00, '1,2,3')".Replace("'D", "'" & strDate), strDb)
    End Sub

    ''' <summary>
    ''' The point-of-sale system's backup of a day: BK{date}.zip with bdpdv\BDPdv{date}_Data.MDF
    ''' and _Log.LDF, in the backup path under its year.
    ''' </summary>
    Public Shared Function MakeBackup(strDate As String) As String
        Dim strDb As String = "BDPdv" & strDate
        MakeSaleDb(strDb, strDate)
        Sql("EXEC sp_detach_db 'BDPdv" & strDate & "', 'true'")
        Dim strStage As String = IO.Path.Combine(Root, "stage" & strDate)
        IO.Directory.CreateDirectory(IO.Path.Combine(strStage, "bdpdv"))
        IO.File.Move(IO.Path.Combine(SqlData, strDb & ".mdf"), IO.Path.Combine(strStage, "bdpdv", strDb & "_Data.MDF"))
        IO.File.Move(IO.Path.Combine(SqlData, strDb & "_log.ldf"), IO.Path.Combine(strStage, "bdpdv", strDb & "_Log.LDF"))
        Dim strZip As String = BackupFile(mStrSierraBDBakPath, strDate)
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(strZip))
        IO.File.Delete(strZip)
        IO.Compression.ZipFile.CreateFromDirectory(strStage, strZip)
        IO.Directory.Delete(strStage, True)
        Return strZip
    End Function

    Public Shared Function BackupFile(strPath As String, strDate As String) As String
        Return IO.Path.Combine(strPath, strDate.Substring(0, 4), "BK" & strDate & ".zip")
    End Function

    ''' <summary>
    ''' Attaches the database in a backup zip under a name of its own and answers a query on it.
    ''' </summary>
    Public Shared Function QueryBackup(strZip As String, strSql As String) As Object
        Dim strDir As String = IO.Path.Combine(Root, "check" & Guid.NewGuid().ToString("N"))
        IO.Compression.ZipFile.ExtractToDirectory(strZip, strDir)
        Dim strFiles As String() = IO.Directory.GetFiles(IO.Path.Combine(strDir, "bdpdv"))
        Dim strDb As String = "Check" & IO.Path.GetFileName(strDir)
        Sql("CREATE DATABASE [" & strDb & "] ON (FILENAME = '" & strFiles.Single(Function(f) f.EndsWith(".MDF")) & "'), (FILENAME = '" & strFiles.Single(Function(f) f.EndsWith(".LDF")) & "') FOR ATTACH")
        Return Sql(strSql, strDb)
    End Function

End Class
