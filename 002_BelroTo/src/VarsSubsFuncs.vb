''' <summary>
''' Folders, settings, logs and helpers that every SyrevanUtils function and the settings program
''' share. Module fields are shared across the process.
''' </summary>
Public Module VarsSubsFuncs
    ' Every folder ends with a separator, so callers append names. The root is the environment
    ' variable SYREVAN_ROOT, else the machine's common application data folder.
    Public mPathRoot As String = If(Environment.GetEnvironmentVariable("SYREVAN_ROOT"), IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Syrevan")).TrimEnd("\"c, "/"c) & IO.Path.DirectorySeparatorChar
    ''' <summary>
    ''' Built once from mPathRoot when the module initializes, so changing mPathRoot later does not
    ''' move these. For example, a root ending in Syrevan\ gives Syrevan\bin\ on Windows.
    ''' </summary>
    Public mPathRootBin As String = mPathRoot & "bin" & IO.Path.DirectorySeparatorChar
    Public mPathRootData As String = mPathRoot & "Data" & IO.Path.DirectorySeparatorChar
    Public mPathDocs As String = mPathRoot & "Docs" & IO.Path.DirectorySeparatorChar
    Public mPathRootBDBak As String = mPathRoot & "BDBak" & IO.Path.DirectorySeparatorChar
    Public mPathRootBDBakDat As String = mPathRoot & "BDBakDat" & IO.Path.DirectorySeparatorChar
    ' Where the point-of-sale system leaves its backups: <path><year>\BK<yyyyMMdd>.zip
    Public mStrSierraBDBakPath As String = mPathRoot & "PdvBak" & IO.Path.DirectorySeparatorChar

    ''' <summary>
    ''' Written into every log line. It starts empty, so lines logged before a request sets it have
    ''' an empty IP field.
    ''' </summary>
    Public mIp As String = String.Empty
    Public ssUser As String
    Public ssPass As String
    ''' <summary>
    ''' Read_Param_gral copies Password from ParamGral.cfg without decrypting, so ssPassDef holds
    ''' the encrypted text.
    ''' </summary>
    Public ssUserDef As String
    Public ssPassDef As String
    ''' <summary>
    ''' Key text for the password in ParamGral.cfg; changing it leaves passwords already stored
    ''' there undecryptable. SQLiteFuncs passes its own literal for the e-mail password, not this
    ''' field.
    ''' </summary>
    Public mStrEncDecPass As String = "KEY_PLACEHOLDER_"

    ''' <summary>
    ''' ReadWSDLParam loads the Pdv and Fac settings and WriteWSDLParam saves them; mStrSQLPdvDb is
    ''' not kept in wsdl.cfg.
    ''' </summary>
    Public mStrSQLPdvSvr As String
    Public mStrSQLPdvUsr As String
    Public mStrSQLPdvPas As String
    Public mStrSQLPdvDb As String
    Public mStrSQLFacSvr As String
    Public mStrSQLFacUsr As String
    Public mStrSQLFacPas As String
    Public mStrSQLFacLic As String
    Public mPortHfs As String = "8080"
    Public mIntPortWSDL As Integer
    Public mPortTsr As String
    Public connectionString As String
    Public mStrSQLMsg As String = String.Empty

    Public mBolDebug As Boolean
    Public mBolNoBkReps As Boolean
    Public mStr7zMsg As String
    Public mStr7zMsgError As String
    Public mExitCode As Integer
    Public mStrSucIdEmail As String

    ''' <summary>
    ''' Parses JSON floating numbers as Decimal instead of Double, so amounts such as 0.1 keep their
    ''' exact digits.
    ''' </summary>
    Public JSONDecimalSettings As New Newtonsoft.Json.JsonSerializerSettings With {.FloatParseHandling = Newtonsoft.Json.FloatParseHandling.Decimal}

    Public Sub Read_Param_gral()
        Try
            ' ParamGral writes the defaults first, so on a new install every key below exists. In
            ' a hand-edited file, a missing PortWSDL, Debug or NoBkReps key throws; the error is
            ' logged and the later fields stay unset.
            Dim dicParam = ParamGral()
            ' TryGetValue writes Nothing into the field when the key is absent, so a field keeps
            ' its initial value only when the key exists.
            dicParam.TryGetValue("Usuario", ssUserDef)
            dicParam.TryGetValue("Password", ssPassDef)
            dicParam.TryGetValue("PathBkPdv", mStrSierraBDBakPath)
            mPortTsr = dicParam("PortWSDL")
            mIntPortWSDL = CInt(mPortTsr)
            ' Only the exact text "1" turns a flag on; anything else, empty included, means off.
            mBolDebug = dicParam("Debug") = "1"
            mBolNoBkReps = dicParam("NoBkReps") = "1"
        Catch ex As Exception
            WriteErrLog("Read_Param_gral: " + ex.Message)
        End Try
    End Sub

    Public Function Save_Param_PortWSDL(strPort As String) As Boolean
        Try
            Dim dicParam = ParamGral()
            ' Reads and rewrites the whole file, so the other parameters survive. mIntPortWSDL is
            ' left as it was; only mPortTsr follows.
            dicParam("PortWSDL") = strPort
            WriteCfgFile(mPathRootData & "ParamGral.cfg", dicParam)
            mPortTsr = strPort
            Return True
        Catch ex As Exception
            WriteErrLog("Save_Param_PortWSDL: " + ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The general parameters, ParamGral.cfg under mPathRootData, written with their defaults
    ''' when missing: service user admin with password admin, TSR port 81, Debug and NoBkReps 0.
    ''' </summary>
    Private Function ParamGral() As Dictionary(Of String, String)
        Dim strFile As String = mPathRootData & "ParamGral.cfg"
        ' The folder is created first because WriteAllLines does not create folders. The default
        ' PathBkPdv is whatever mStrSierraBDBakPath holds at that moment.
        If Not IO.File.Exists(strFile) Then
            IO.Directory.CreateDirectory(mPathRootData)
            WriteCfgFile(strFile, New Dictionary(Of String, String) From {
                {"Usuario", "admin"}, {"Password", crypt.EncryptStr("admin", mStrEncDecPass)}, {"PortWSDL", "81"},
                {"PathBkPdv", mStrSierraBDBakPath}, {"Debug", "0"}, {"NoBkReps", "0"}})
        End If
        Return ReadCfgFile(strFile)
    End Function

    Public Function ReadWSDLParam() As Boolean
        Try
            ' A missing wsdl.cfg throws FileNotFoundException, which is logged and returned as
            ' False, with every field left as it was. A missing key sets its field to Nothing,
            ' mPortHfs included.
            Dim dicCfg = ReadCfgFile(mPathRootData & "wsdl.cfg")
            dicCfg.TryGetValue("PdvSvr", mStrSQLPdvSvr)
            dicCfg.TryGetValue("PdvUsr", mStrSQLPdvUsr)
            dicCfg.TryGetValue("PdvPas", mStrSQLPdvPas)
            dicCfg.TryGetValue("FacSvr", mStrSQLFacSvr)
            dicCfg.TryGetValue("FacUsr", mStrSQLFacUsr)
            dicCfg.TryGetValue("FacPas", mStrSQLFacPas)
            dicCfg.TryGetValue("FacLic", mStrSQLFacLic)
            dicCfg.TryGetValue("PortHfs", mPortHfs)
            Return True
        Catch ex As Exception
            WriteErrLog("ReadWSDLParam: " + ex.Message)
            Return False
        End Try
    End Function

    Public Function WriteWSDLParam() As Boolean
        Try
            IO.Directory.CreateDirectory(mPathRootData)
            ' Fields are written as they are now; one holding Nothing becomes "Name=" and reads
            ' back as empty text.
            WriteCfgFile(mPathRootData & "wsdl.cfg", New Dictionary(Of String, String) From {
                {"PdvSvr", mStrSQLPdvSvr}, {"PdvUsr", mStrSQLPdvUsr}, {"PdvPas", mStrSQLPdvPas},
                {"FacSvr", mStrSQLFacSvr}, {"FacUsr", mStrSQLFacUsr}, {"FacPas", mStrSQLFacPas},
                {"FacLic", mStrSQLFacLic}, {"PortHfs", mPortHfs}})
            Return True
        Catch ex As Exception
            WriteErrLog("WriteWSDLParam: " + ex.Message)
            Return False
        End Try
    End Function

    ' Settings files hold one name=value a line.
    Private Function ReadCfgFile(strFile As String) As Dictionary(Of String, String)
        Dim dicCfg As New Dictionary(Of String, String)
        For Each strLine As String In IO.File.ReadAllLines(strFile)
            ' Splits at the first "=", which keeps Base64 padding in encrypted values:
            ' "Password=abc=" gives Password → "abc=". Lines with no "=", or starting with one,
            ' are skipped, and a repeated name keeps its last value.
            Dim intPos As Integer = strLine.IndexOf("="c)
            If intPos > 0 Then dicCfg(strLine.Substring(0, intPos)) = strLine.Substring(intPos + 1)
        Next
        Return dicCfg
    End Function

    Private Sub WriteCfgFile(strFile As String, dicCfg As Dictionary(Of String, String))
        ' Replaces the whole file, one line per entry in the dictionary's order. Values are not
        ' escaped, so they must not contain line breaks.
        IO.File.WriteAllLines(strFile, dicCfg.Select(Function(kv) kv.Key & "=" & kv.Value))
    End Sub

    Public Sub WriteErrLog(strMsg As String)
        WriteLogFile(mPathDocs & "zLogs" & IO.Path.DirectorySeparatorChar & "Err_" & Date.Now.ToString("yyyyMMdd") & ".log", strMsg)
    End Sub

    Public Sub WriteWSDLLog(strStatus As String, strMsg As String)
        WriteLogFile(mPathDocs & "zLogs" & IO.Path.DirectorySeparatorChar & "WSDL_" & Date.Now.ToString("yyyyMMdd") & ".log", strStatus + " | " + strMsg)
    End Sub

    Public Sub WriteLogFile(strFile As String, strText As String)
        Try
            ' Logging must never throw, since WriteErrLog is called from Catch blocks: the folder
            ' is ensured on each call and any failure is swallowed.
            IO.Directory.CreateDirectory(mPathDocs & "zLogs")
            IO.File.AppendAllText(strFile, Date.Now.ToString("yyyy/MM/dd HH:mm:ss") + " | " + mIp + " | " + strText + vbCrLf)
        Catch ex As Exception
        End Try
    End Sub

    Public Function CompressString(strText As String) As Byte()
        Dim bytText As Byte() = Text.Encoding.UTF8.GetBytes(strText)
        Using msComp As New IO.MemoryStream()
            ' The GZipStream is closed before ToArray because it writes its last block and trailer
            ' only on close; reading the MemoryStream earlier would give a truncated archive.
            Using gzComp As New IO.Compression.GZipStream(msComp, IO.Compression.CompressionMode.Compress)
                gzComp.Write(bytText, 0, bytText.Length)
            End Using
            Return msComp.ToArray()
        End Using
    End Function

    Public Function DecompressString(bytComp As Byte()) As String
        Using gzComp As New IO.Compression.GZipStream(New IO.MemoryStream(bytComp), IO.Compression.CompressionMode.Decompress),
              srText As New IO.StreamReader(gzComp, Text.Encoding.UTF8)
            Return srText.ReadToEnd()
        End Using
    End Function

    ''' <summary>
    ''' Trims the padding of the text values of every table (char columns come padded).
    ''' </summary>
    Public Function Trim_Dataset(ds As DataSet) As DataSet
        ' Works in place and returns the same DataSet; read-only columns are skipped because
        ' assigning them throws.
        For Each dt As DataTable In ds.Tables
            For Each dc As DataColumn In dt.Columns
                If dc.DataType Is GetType(String) AndAlso Not dc.ReadOnly Then
                    For Each dr As DataRow In dt.Rows
                        If Not IsDBNull(dr(dc)) Then dr(dc) = CStr(dr(dc)).Trim()
                    Next
                End If
            Next
        Next
        Return ds
    End Function

    Public Function DtValToDecimal(objVal As Object) As Decimal
        ' DBNull counts as 0. Other values go through CDec, so text is parsed with the current
        ' culture and a non-number throws.
        If IsDBNull(objVal) Then Return 0
        Return CDec(objVal)
    End Function

    ''' <summary>
    ''' Lets the database server's account reach the files of an extracted database.
    ''' </summary>
    Public Sub Change_Perms(strFolder As String)
        Try
            Dim dirInfo As New IO.DirectoryInfo(strFolder)
            Dim dirSec = dirInfo.GetAccessControl()
            ' Grants full control to the World SID (Everyone), inherited by subfolders and files
            ' and added to the existing rules rather than replacing them; failures are only
            ' logged.
            dirSec.AddAccessRule(New Security.AccessControl.FileSystemAccessRule(
                New Security.Principal.SecurityIdentifier(Security.Principal.WellKnownSidType.WorldSid, Nothing),
                Security.AccessControl.FileSystemRights.FullControl,
                Security.AccessControl.InheritanceFlags.ContainerInherit Or Security.AccessControl.InheritanceFlags.ObjectInherit,
                Security.AccessControl.PropagationFlags.None, Security.AccessControl.AccessControlType.Allow))
            dirInfo.SetAccessControl(dirSec)
        Catch ex As Exception
            WriteErrLog("Change_Perms " + strFolder + ": " + ex.Message)
        End Try
    End Sub

    Public Function CheckDatabaseExists(strServer As String, strDBName As String) As Boolean
        Return DatabaseExists("Server=" + strServer + ";uid=" + mStrSQLPdvUsr + ";pwd=" + mStrSQLPdvPas + ";", strDBName)
    End Function

    ''' <summary>
    ''' 1 when the billing database exists on the billing server, else 0.
    ''' </summary>
    Public Function CheckifDBExists(strDBName As String) As Integer
        Return If(DatabaseExists("Server=" + mStrSQLFacSvr + ";uid=" + mStrSQLFacUsr + ";pwd=" + mStrSQLFacPas + ";", strDBName), 1, 0)
    End Function

    Private Function DatabaseExists(strConn As String, strDBName As String) As Boolean
        Try
            Using thecon As New SqlClient.SqlConnection(strConn)
                thecon.Open()
                ' Names are unique, so the count is 0 or 1. A failed connection also gives False,
                ' so False alone does not tell a missing database from an unreachable server;
                ' mStrSQLMsg then holds the error.
                Using cmd As New SqlClient.SqlCommand("SELECT COUNT(*) FROM sys.databases WHERE name = @dbName", thecon)
                    cmd.Parameters.AddWithValue("@dbName", strDBName)
                    Return CInt(cmd.ExecuteScalar()) > 0
                End Using
            End Using
        Catch ex As Exception
            WriteErrLog(ex.Message)
            mStrSQLMsg = ex.Message
            Return False
        End Try
    End Function

End Module
