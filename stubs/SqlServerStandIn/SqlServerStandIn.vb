''' <summary>
''' SQL Server stand-in, not SQL Server: it lets this project's code run where no SQL Server is at
''' hand. It listens on 127.0.0.1 at the port given, speaks the part of TDS 7.4 that Mono's
''' System.Data.SqlClient uses, and keeps each database in one SQLite file. Its catalog of
''' database names and files is master.db in the data folder given; an attached MDF is a SQLite
''' file, its LDF only has to exist. Datetimes are kept as text 'yyyyMMdd HH:mm:ss', which
''' compares with such literals as SQL Server compares them.
''' Start: mono SqlServerStandIn.exe PORT DATAFOLDER
''' </summary>
Public Module SqlServerStandIn
    Private mDataDir As String
    Private ReadOnly mCatalogLock As New Object

    Public Sub Main(args As String())
        mDataDir = IO.Path.GetFullPath(args(1))
        IO.Directory.CreateDirectory(mDataDir)
        Catalog("CREATE TABLE IF NOT EXISTS databases (name TEXT COLLATE NOCASE PRIMARY KEY, filename TEXT, logfile TEXT);
                 INSERT OR IGNORE INTO databases VALUES ('master', @p0, NULL)", CatalogFile())
        ' Accepts connections on the loopback address only, so just local clients reach this stub,
        ' unlike SQL Server, which listens on its configured network addresses.
        Dim tcpListener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, CInt(args(0)))
        tcpListener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," & args(0) & ", data in " & mDataDir)
        Do
            Dim tdsSession As New TdsSession(tcpListener.AcceptTcpClient())
            Dim thSession As New Threading.Thread(AddressOf tdsSession.Run) With {.IsBackground = True}
            thSession.Start()
        Loop
    End Sub

    Public Function CatalogFile() As String
        Return IO.Path.Combine(mDataDir, "master.db")
    End Function

    ''' <summary>
    ''' Runs strSql on the catalog with the values as @p0, @p1, …; the first value it answers.
    ''' </summary>
    Public Function Catalog(strSql As String, ParamArray objParams() As Object) As Object
        SyncLock mCatalogLock
            Using sqlCon As New SQLiteConnection("Data Source=" & CatalogFile()), sqlCmd As New SQLiteCommand(strSql, sqlCon)
                sqlCon.Open()
                For i As Integer = 0 To objParams.Length - 1
                    sqlCmd.Parameters.AddWithValue("@p" & i, objParams(i))
                Next
                Return sqlCmd.ExecuteScalar()
            End Using
        End SyncLock
    End Function

    Public Sub CreateDatabase(strName As String, lstFiles As List(Of String), blnAttach As Boolean)
        If CInt(Catalog("SELECT COUNT(*) FROM databases WHERE name = @p0", strName)) > 0 Then
            Throw New Exception("Database '" & strName & "' already exists. Choose a different database name.")
        End If
        If lstFiles.Count = 0 Then lstFiles.AddRange({IO.Path.Combine(mDataDir, strName & ".mdf"), IO.Path.Combine(mDataDir, strName & "_log.ldf")})
        For Each strFile As String In lstFiles
            If blnAttach AndAlso Not IO.File.Exists(strFile) Then
                Throw New Exception("Unable to open the physical file """ & strFile & """. Operating system error 2: ""2(The system cannot find the file specified.)"".")
            ElseIf Not blnAttach Then
                If IO.File.Exists(strFile) Then Throw New Exception("Cannot create file '" & strFile & "' because it already exists.")
                IO.File.WriteAllBytes(strFile, {})
            End If
        Next
        Catalog("INSERT INTO databases VALUES (@p0, @p1, @p2)", strName, lstFiles(0), lstFiles.Skip(1).FirstOrDefault())
    End Sub

    ''' <summary>
    ''' Forgets the database; DROP DATABASE also deletes its files, sp_detach_db leaves them.
    ''' </summary>
    Public Sub DropDatabase(strName As String, blnDeleteFiles As Boolean)
        Dim objFiles As Object = Catalog("SELECT filename || '|' || IFNULL(logfile, '') FROM databases WHERE name = @p0", strName)
        If objFiles Is Nothing Then
            Throw New Exception("Cannot drop the database '" & strName & "', because it does not exist or you do not have permission.")
        End If
        Catalog("DELETE FROM databases WHERE name = @p0", strName)
        If blnDeleteFiles Then
            For Each strFile As String In CStr(objFiles).Split("|"c).Where(Function(f) f <> "")
                IO.File.Delete(strFile)
            Next
        End If
    End Sub

End Module

''' <summary>
''' One client connection: reads its TDS messages and answers them.
''' </summary>
Public Class TdsSession
    Private Shared ReadOnly mRxToken As New Regex("--[^\n]*|/\*.*?\*/|N?'(?:[^']|'')*'|\[(?:[^\]]|\]\])*\]|[\w@#$.:]+|\S", RegexOptions.Singleline)
    Private Shared ReadOnly mStarts As New HashSet(Of String) From {";", "SELECT", "INSERT", "UPDATE", "DELETE", "IF", "ELSE", "BEGIN", "END", "USE", "ALTER", "DROP", "CREATE", "EXEC", "EXECUTE", "SET", "DECLARE"}
    Private Shared ReadOnly mDateFormats As String() = {"yyyyMMdd HH:mm:ss.FFF", "yyyyMMdd HH:mm:ss", "yyyyMMdd"}
    Private Shared ReadOnly mCollation As Byte() = {9, 4, &HD0, 0, &H34}
    Private ReadOnly mStream As Net.Sockets.NetworkStream
    Private mLoginDb As String = "master"
    Private mDb As SQLiteConnection
    Private mFmtOnly As Boolean
    Private mReset As Boolean
    Private mOut As IO.BinaryWriter
    Private mSql As String
    Private mTok As List(Of Match)
    Private ReadOnly mParams As New Dictionary(Of String, Object)

    Public Sub New(tcpClient As Net.Sockets.TcpClient)
        mStream = tcpClient.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim bytType, bytStatus As Byte
                Dim bytMsg As Byte() = ReadMessage(bytType, bytStatus)
                If bytMsg Is Nothing Then Exit Do
                mOut = New IO.BinaryWriter(New IO.MemoryStream())
                ' A reset here only returns to the login database and turns FMTONLY off, whereas
                ' SQL Server also drops temporary tables and restores SET options.
                mReset = mReset OrElse (bytStatus And &H18) <> 0
                Select Case bytType
                    Case &H12 : PreLogin()
                    Case &H10 : Login(bytMsg)
                    Case &H1 : RunBatch(Text.Encoding.Unicode.GetString(bytMsg, BitConverter.ToInt32(bytMsg, 0), bytMsg.Length - BitConverter.ToInt32(bytMsg, 0)), New Dictionary(Of String, Object), False)
                    Case &H3 : RunRpc(bytMsg)
                End Select
                Send()
            Loop
        Catch ex As IO.IOException
        Finally
            mDb?.Dispose()
            mStream.Dispose()
        End Try
    End Sub

    Private Function ReadMessage(ByRef bytType As Byte, ByRef bytStatus As Byte) As Byte()
        Dim msMsg As New IO.MemoryStream
        Do
            Dim bytHead As Byte() = ReadBytes(8)
            If bytHead Is Nothing Then Return Nothing
            If msMsg.Length = 0 Then bytType = bytHead(0) : bytStatus = bytHead(1)
            Dim bytBody As Byte() = ReadBytes(bytHead(2) * 256 + bytHead(3) - 8)
            If bytBody Is Nothing Then Return Nothing
            msMsg.Write(bytBody, 0, bytBody.Length)
            If (bytHead(1) And 1) = 1 Then Return msMsg.ToArray()
        Loop
    End Function

    Private Function ReadBytes(intCount As Integer) As Byte()
        Dim bytBuf(intCount - 1) As Byte
        Dim intRead As Integer = 0
        While intRead < intCount
            Dim intGot As Integer = mStream.Read(bytBuf, intRead, intCount - intRead)
            If intGot = 0 Then Return Nothing
            intRead += intGot
        End While
        Return bytBuf
    End Function

    ' The reply in packets of at most 4096 bytes, the size that the login agrees on.
    Private Sub Send()
        Dim bytOut As Byte() = CType(mOut.BaseStream, IO.MemoryStream).ToArray()
        Dim intPos As Integer = 0
        Dim intPacket As Integer = 1
        Do
            Dim intLen As Integer = Math.Min(4088, bytOut.Length - intPos)
            Dim bytHead As Byte() = {4, If(intPos + intLen >= bytOut.Length, 1, 0), (intLen + 8) >> 8, (intLen + 8) And 255, 0, 0, intPacket Mod 256, 0}
            mStream.Write(bytHead, 0, 8)
            mStream.Write(bytOut, intPos, intLen)
            intPos += intLen
            intPacket += 1
        Loop While intPos < bytOut.Length
    End Sub

    ' Options VERSION, ENCRYPTION (not supported), INSTOPT and MARS (off), then their values.
    Private Sub PreLogin()
        mOut.Write(New Byte() {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF, 11, 0, 0, 0, 0, 0, 2, 0, 0})
    End Sub

    Private Sub Login(bytMsg As Byte())
        ' The login's user name and password are never read, so this stub accepts any credentials,
        ' unlike SQL Server, which refuses a wrong login with error 18456.
        Dim intLen As Integer = BitConverter.ToUInt16(bytMsg, 70)
        If intLen > 0 Then mLoginDb = Text.Encoding.Unicode.GetString(bytMsg, BitConverter.ToUInt16(bytMsg, 68), intLen * 2)
        Try
            UseDatabase(mLoginDb)
        Catch ex As Exception
            SqlError(4060, "Cannot open database """ & mLoginDb & """ requested by the login. The login failed.")
            Done(2, 0)
            Return
        End Try
        mReset = False
        Dim bytName As Byte() = Text.Encoding.Unicode.GetBytes("SqlServerStandIn")
        mOut.Write(CByte(&HAD))
        mOut.Write(CUShort(10 + bytName.Length))
        mOut.Write(New Byte() {1, &H74, 0, 0, 4, bytName.Length \ 2})
        mOut.Write(bytName)
        mOut.Write(New Byte() {11, 0, 0, 0})
        mOut.Write(New Byte() {&HE3, 8, 0, 7, 5}.Concat(mCollation).Concat({0}).ToArray())
        ' The packet size is fixed at 4096 whatever the login asks for, whereas SQL Server agrees
        ' on the size the client requests.
        EnvChange(4, "4096")
        Done(0, 0)
    End Sub

    ' ALL_HEADERS, sp_executesql by number, then its statement, the declarations and the values.
    Private Sub RunRpc(bytMsg As Byte())
        Dim binRead As New IO.BinaryReader(New IO.MemoryStream(bytMsg))
        binRead.BaseStream.Position = binRead.ReadUInt32()
        Dim intNameLen As Integer = binRead.ReadUInt16()
        binRead.ReadBytes(If(intNameLen = &HFFFF, 2, intNameLen * 2))
        binRead.ReadUInt16()
        Dim lstValues As New List(Of Object)
        Dim dicParams As New Dictionary(Of String, Object)
        While binRead.BaseStream.Position < binRead.BaseStream.Length
            Dim strName As String = Text.Encoding.Unicode.GetString(binRead.ReadBytes(binRead.ReadByte() * 2))
            binRead.ReadByte()
            Dim objValue As Object = ReadValue(binRead)
            If lstValues.Count >= 2 Then dicParams(strName) = objValue
            lstValues.Add(objValue)
        End While
        RunBatch(CStr(lstValues(0)), dicParams, True)
    End Sub

    Private Function ReadValue(binRead As IO.BinaryReader) As Object
        Dim bytType As Byte = binRead.ReadByte()
        Select Case bytType
            Case &HE7
                Dim intMax As Integer = binRead.ReadUInt16()
                binRead.ReadBytes(5)
                If intMax < &HFFFF Then
                    Dim intLen As Integer = binRead.ReadUInt16()
                    Return If(intLen = &HFFFF, DBNull.Value, Text.Encoding.Unicode.GetString(binRead.ReadBytes(intLen)))
                End If
                If binRead.ReadUInt64() = ULong.MaxValue Then Return DBNull.Value
                Dim msText As New IO.MemoryStream
                Dim intChunk As Integer = binRead.ReadInt32()
                While intChunk > 0
                    msText.Write(binRead.ReadBytes(intChunk), 0, intChunk)
                    intChunk = binRead.ReadInt32()
                End While
                Return Text.Encoding.Unicode.GetString(msText.ToArray())
            Case &H6A, &H6C
                binRead.ReadBytes(2)
                Dim bytScale As Byte = binRead.ReadByte()
                Dim intLen As Integer = binRead.ReadByte()
                If intLen = 0 Then Return DBNull.Value
                Dim blnNegative As Boolean = binRead.ReadByte() = 0
                Dim bytNum As Byte() = binRead.ReadBytes(intLen - 1).Concat(New Byte(11) {}).ToArray()
                Return New Decimal(BitConverter.ToInt32(bytNum, 0), BitConverter.ToInt32(bytNum, 4), BitConverter.ToInt32(bytNum, 8), blnNegative, bytScale)
            Case &H26, &H68, &H6D, &H6F
                binRead.ReadByte()
                Dim intLen As Integer = binRead.ReadByte()
                If intLen = 0 Then Return DBNull.Value
                Dim bytVal As Byte() = binRead.ReadBytes(intLen)
                If bytType = &H68 Then Return bytVal(0) <> 0
                If bytType = &H6D Then Return BitConverter.ToDouble(bytVal, 0)
                If bytType = &H6F Then Return DateText(New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(bytVal, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(bytVal, 4) / 0.3)))
                Return If(intLen = 8, BitConverter.ToInt64(bytVal, 0), BitConverter.ToInt32(bytVal, 0))
        End Select
        ' Only these parameter types are read, and integers only as 4 or 8 bytes; any other type
        ' throws here, while SQL Server accepts all its types.
        Throw New NotSupportedException("Parameter type " & bytType & " is not handled by this stand-in.")
    End Function

    Private Shared Function DateText(dtVal As Date) As String
        Return dtVal.ToString(If(dtVal.Millisecond = 0, "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm:ss.fff"), Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Sub RunBatch(strSql As String, dicParams As Dictionary(Of String, Object), blnRpc As Boolean)
        Dim bytDone As Byte = If(blnRpc, &HFE, &HFD)
        mSql = strSql
        mTok = mRxToken.Matches(strSql).Cast(Of Match).Where(Function(m) Not m.Value.StartsWith("--") AndAlso Not m.Value.StartsWith("/*")).ToList()
        mParams.Clear()
        For Each kvParam In dicParams
            mParams.Add(kvParam.Key, kvParam.Value)
        Next
        Try
            If mReset Then
                mReset = False
                mFmtOnly = False
                UseDatabase(mLoginDb)
            End If
            Dim i As Integer = 0
            While i < mTok.Count
                i = RunStatement(i, True)
            End While
            Done(0, 0, bytDone)
        Catch ex As Exception
            ' Every failure goes back as error 50000 with the SQLite or stub message, not the
            ' error number SQL Server would report.
            SqlError(50000, ex.Message)
            Done(2, 0, bytDone)
        End Try
    End Sub

    Private Function Word(i As Integer) As String
        Return If(i < mTok.Count, mTok(i).Value.ToUpperInvariant(), String.Empty)
    End Function

    ''' <summary>
    ''' Runs (when blnRun) the statement that starts at token i; the index after it.
    ''' </summary>
    Private Function RunStatement(i As Integer, blnRun As Boolean) As Integer
        Select Case Word(i)
            Case ";"
                Return i + 1
            Case "BEGIN"
                i += 1
                While i < mTok.Count AndAlso Word(i) <> "END"
                    i = RunStatement(i, blnRun)
                End While
                Return i + 1
            Case "IF"
                Dim intOpen As Integer = i + 1
                While Word(intOpen) <> "("
                    intOpen += 1
                End While
                Dim intClose As Integer = Closing(intOpen)
                ' The condition is only whether the query in the first brackets returns a row,
                ' negated by a leading NOT, so any IF acts as IF [NOT] EXISTS (query). SQL Server
                ' evaluates the whole boolean expression.
                Dim blnTrue As Boolean = blnRun AndAlso ((Word(i + 1) = "NOT") Xor HasRows(SqlText(intOpen + 1, intClose)))
                i = RunStatement(intClose + 1, blnTrue)
                If Word(i) = "ELSE" Then i = RunStatement(i + 1, blnRun AndAlso Not blnTrue)
                Return i
        End Select
        Dim intEnd As Integer = StatementEnd(i)
        If blnRun Then RunSimple(i, intEnd)
        Return intEnd
    End Function

    Private Function Closing(intOpen As Integer) As Integer
        Dim intDepth As Integer = 0
        For j As Integer = intOpen To mTok.Count - 1
            If Word(j) = "(" Then intDepth += 1
            If Word(j) = ")" Then intDepth -= 1
            If intDepth = 0 Then Return j
        Next
        Throw New Exception("Incorrect syntax: a bracket is not closed.")
    End Function

    ' A statement ends at the next ; or statement keyword outside brackets and CASE … END.
    Private Function StatementEnd(i As Integer) As Integer
        Dim intDepth As Integer = 0
        Dim intCase As Integer = 0
        For j As Integer = i + 1 To mTok.Count - 1
            Dim strWord As String = Word(j)
            If strWord = "(" Then intDepth += 1
            If strWord = ")" Then intDepth -= 1
            If strWord = "CASE" Then intCase += 1
            If strWord = "END" AndAlso intCase > 0 Then
                intCase -= 1
            ElseIf intDepth = 0 AndAlso intCase = 0 AndAlso mStarts.Contains(strWord) AndAlso
                   Not (strWord = "SELECT" AndAlso {"UNION", "ALL"}.Contains(Word(j - 1))) AndAlso
                   Not (strWord = "SET" AndAlso {"UPDATE", "ALTER"}.Contains(Word(i))) Then
                Return j
            End If
        Next
        Return mTok.Count
    End Function

    Private Function SqlText(intFrom As Integer, intTo As Integer) As String
        If intTo <= intFrom Then Return String.Empty
        Return mSql.Substring(mTok(intFrom).Index, mTok(intTo - 1).Index + mTok(intTo - 1).Length - mTok(intFrom).Index)
    End Function

    ' A [name] or plain name; @name gives the parameter's value and 'text' the text.
    Private Function NameAt(i As Integer) As String
        Dim strTok As String = mTok(i).Value
        If strTok.StartsWith("[") Then Return strTok.Substring(1, strTok.Length - 2).Replace("]]", "]")
        If strTok.StartsWith("'") Then Return strTok.Substring(1, strTok.Length - 2).Replace("''", "'")
        If strTok.StartsWith("@") Then Return CStr(mParams(strTok))
        Return strTok
    End Function

    Private Sub RunSimple(i As Integer, intEnd As Integer)
        Select Case Word(i)
            Case "USE"
                UseDatabase(NameAt(i + 1))
            Case "SET"
                ' Only FMTONLY takes effect; any other SET option, NOCOUNT included, is accepted
                ' and ignored, where SQL Server applies it.
                If Word(i + 1) = "FMTONLY" Then mFmtOnly = Word(i + 2) = "ON"
            ' ALTER statements do nothing in this stub, where SQL Server would change the object.
            Case "ALTER"
            Case "EXEC", "EXECUTE"
                ' Only sp_detach_db runs; any other procedure, SQL Server's own system procedures
                ' included, fails with this message.
                If Word(i + 1) <> "SP_DETACH_DB" Then Throw New Exception("Could not find stored procedure '" & mTok(i + 1).Value & "'.")
                DropDatabase(NameAt(i + 2), False)
            Case "DROP", "CREATE"
                If Word(i + 1) <> "DATABASE" Then
                    Query(SqlText(i, intEnd))
                ElseIf Word(i) = "DROP" Then
                    DropDatabase(NameAt(i + 2), True)
                Else
                    Dim lstFiles As List(Of String) = Enumerable.Range(i, intEnd - i).Where(Function(j) mTok(j).Value.StartsWith("'")).
                        Select(Function(j) NameAt(j).Replace("\"c, IO.Path.DirectorySeparatorChar)).ToList()
                    ' Without ATTACH the files are created empty, and SQLite treats them as an
                    ' empty database, while SQL Server lays out real data and log files.
                    CreateDatabase(NameAt(i + 2), lstFiles, Enumerable.Range(i, intEnd - i).Any(Function(j) Word(j) = "ATTACH"))
                End If
            Case Else
                Query(SqlText(i, intEnd))
        End Select
    End Sub

    Private Sub UseDatabase(strName As String)
        Dim objFile As Object = Catalog("SELECT filename FROM databases WHERE name = @p0", strName)
        If objFile Is Nothing Then Throw New Exception("Database '" & strName & "' does not exist. Make sure that the name is entered correctly.")
        mDb?.Dispose()
        mDb = New SQLiteConnection("Data Source=" & CStr(objFile) & ";Pooling=False")
        mDb.Open()
        Using sqlCmd As New SQLiteCommand("ATTACH DATABASE @p0 AS sys", mDb)
            sqlCmd.Parameters.AddWithValue("@p0", CatalogFile())
            sqlCmd.ExecuteNonQuery()
        End Using
        EnvChange(1, strName)
    End Sub

    ' T-SQL as SQLite takes it: no dbo., sys.tables from sqlite_master, datetime kept as text.
    Private Function NewCommand(strSql As String) As SQLiteCommand
        strSql = Regex.Replace(strSql, "\bdbo\.", "", RegexOptions.IgnoreCase)
        ' Here sys.tables offers only a name column, while SQL Server's view also has object_id,
        ' schema_id and more.
        strSql = Regex.Replace(strSql, "\bsys\.tables\b", "(SELECT name FROM main.sqlite_master WHERE type = 'table')", RegexOptions.IgnoreCase)
        strSql = Regex.Replace(strSql, "(?<![\w'])N'", "'")
        If strSql.StartsWith("CREATE", StringComparison.OrdinalIgnoreCase) Then strSql = Regex.Replace(strSql, "\bdatetime\b", "DATETIME_TEXT", RegexOptions.IgnoreCase)
        Dim sqlCmd As New SQLiteCommand(strSql, mDb)
        For Each kvParam In mParams.Where(Function(kv) Regex.IsMatch(strSql, Regex.Escape(kv.Key) & "\b", RegexOptions.IgnoreCase))
            sqlCmd.Parameters.AddWithValue(kvParam.Key, kvParam.Value)
        Next
        Return sqlCmd
    End Function

    Private Function HasRows(strSql As String) As Boolean
        Using sqlCmd As SQLiteCommand = NewCommand(strSql), sqlRead As SQLiteDataReader = sqlCmd.ExecuteReader()
            Return sqlRead.Read()
        End Using
    End Function

    Private Sub Query(strSql As String)
        Using sqlCmd As SQLiteCommand = NewCommand(strSql)
            If mFmtOnly Then
                If strSql.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase) Then
                    Using sqlRead As SQLiteDataReader = sqlCmd.ExecuteReader(CommandBehavior.SchemaOnly)
                        SendResult(sqlRead, New List(Of Object()))
                    End Using
                End If
                Return
            End If
            Using sqlRead As SQLiteDataReader = sqlCmd.ExecuteReader()
                If sqlRead.FieldCount = 0 Then
                    If sqlRead.RecordsAffected >= 0 Then Done(&H11, sqlRead.RecordsAffected)
                    Return
                End If
                Dim lstRows As New List(Of Object())
                While sqlRead.Read()
                    Dim objRow(sqlRead.FieldCount - 1) As Object
                    sqlRead.GetValues(objRow)
                    lstRows.Add(objRow)
                End While
                SendResult(sqlRead, lstRows)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' COLMETADATA with each column's declared type (an expression takes the type of its first
    ''' value), its ROWs and DONE. Kinds: T datetime, L bigint, I int, B bit, D decimal, F float,
    ''' S text.
    ''' </summary>
    Private Sub SendResult(sqlRead As SQLiteDataReader, lstRows As List(Of Object()))
        Dim intCols As Integer = sqlRead.FieldCount
        Dim chrKind(intCols - 1) As Char
        Dim intScale(intCols - 1) As Integer
        mOut.Write(CByte(&H81))
        mOut.Write(CUShort(intCols))
        For c As Integer = 0 To intCols - 1
            Dim strType As String = sqlRead.GetDataTypeName(c).ToUpperInvariant()
            Dim intCol As Integer = c
            If strType = String.Empty Then
                Dim objFirst As Object = lstRows.Select(Function(r) r(intCol)).FirstOrDefault(Function(v) Not IsDBNull(v))
                strType = If(TypeOf objFirst Is Double, "FLOAT", If(TypeOf objFirst Is Long OrElse TypeOf objFirst Is Integer, "BIGINT", "NVARCHAR"))
            End If
            chrKind(c) = If(strType.Contains("DATE"), "T"c, If(strType.Contains("BIGINT"), "L"c, If(strType.Contains("INT"), "I"c, If(strType.Contains("BIT"), "B"c,
                         If(strType.Contains("DEC") OrElse strType.Contains("NUMERIC"), "D"c, If(strType.Contains("FLOAT") OrElse strType.Contains("REAL") OrElse strType.Contains("DOUBLE"), "F"c, "S"c))))))
            Dim mtPrecision As Match = Regex.Match(strType, "\((\d+)\s*,\s*(\d+)\)")
            intScale(c) = If(mtPrecision.Success, CInt(mtPrecision.Groups(2).Value), 0)
            mOut.Write(0)
            mOut.Write(CUShort(9))
            Select Case chrKind(c)
                Case "T"c : mOut.Write(New Byte() {&H6F, 8})
                Case "L"c : mOut.Write(New Byte() {&H26, 8})
                Case "I"c : mOut.Write(New Byte() {&H26, 4})
                Case "B"c : mOut.Write(New Byte() {&H68, 1})
                Case "D"c : mOut.Write(New Byte() {&H6A, 17, If(mtPrecision.Success, CInt(mtPrecision.Groups(1).Value), 18), intScale(c)})
                Case "F"c : mOut.Write(New Byte() {&H6D, 8})
                Case Else : mOut.Write(New Byte() {&HE7, &HFF, &HFF}.Concat(mCollation).ToArray())
            End Select
            mOut.Write(CByte(sqlRead.GetName(c).Length))
            mOut.Write(Text.Encoding.Unicode.GetBytes(sqlRead.GetName(c)))
        Next
        For Each objRow As Object() In lstRows
            mOut.Write(CByte(&HD1))
            For c As Integer = 0 To intCols - 1
                WriteValue(chrKind(c), intScale(c), objRow(c))
            Next
        Next
        Done(&H11, lstRows.Count)
    End Sub

    Private Sub WriteValue(chrKind As Char, intScale As Integer, objVal As Object)
        If IsDBNull(objVal) Then
            If chrKind = "S"c Then mOut.Write(ULong.MaxValue) Else mOut.Write(CByte(0))
            Return
        End If
        Select Case chrKind
            Case "T"c
                Dim dtVal As Date = Date.ParseExact(CStr(objVal), mDateFormats, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None)
                mOut.Write(CByte(8))
                mOut.Write((dtVal.Date - New Date(1900, 1, 1)).Days)
                mOut.Write(CUInt(Math.Round(dtVal.TimeOfDay.TotalMilliseconds * 0.3)))
            Case "L"c
                mOut.Write(CByte(8))
                mOut.Write(Convert.ToInt64(objVal))
            Case "I"c
                mOut.Write(CByte(4))
                mOut.Write(Convert.ToInt32(objVal))
            Case "B"c
                mOut.Write(CByte(1))
                mOut.Write(Convert.ToBoolean(objVal))
            Case "D"c
                Dim decVal As Decimal = Math.Round(Convert.ToDecimal(objVal), intScale)
                For k As Integer = 1 To intScale
                    decVal *= 10
                Next
                Dim intBits As Integer() = Decimal.GetBits(Decimal.Truncate(Math.Abs(decVal)))
                mOut.Write(New Byte() {17, If(decVal < 0, 0, 1)})
                mOut.Write(intBits(0))
                mOut.Write(intBits(1))
                mOut.Write(intBits(2))
                mOut.Write(0)
            Case "F"c
                mOut.Write(CByte(8))
                mOut.Write(Convert.ToDouble(objVal))
            Case Else
                Dim bytText As Byte() = Text.Encoding.Unicode.GetBytes(Convert.ToString(objVal, Globalization.CultureInfo.InvariantCulture))
                mOut.Write(CULng(bytText.Length))
                If bytText.Length > 0 Then
                    mOut.Write(bytText.Length)
                    mOut.Write(bytText)
                End If
                mOut.Write(0)
        End Select
    End Sub

    Private Sub EnvChange(bytType As Byte, strNew As String)
        mOut.Write(CByte(&HE3))
        mOut.Write(CUShort(3 + strNew.Length * 2))
        mOut.Write(New Byte() {bytType, strNew.Length})
        mOut.Write(Text.Encoding.Unicode.GetBytes(strNew))
        mOut.Write(CByte(0))
    End Sub

    Private Sub Done(intStatus As Integer, lngCount As Long, Optional bytToken As Byte = &HFD)
        mOut.Write(bytToken)
        mOut.Write(CUShort(intStatus))
        mOut.Write(CUShort(0))
        mOut.Write(lngCount)
    End Sub

    Private Sub SqlError(intNumber As Integer, strMsg As String)
        Dim bytMsg As Byte() = Text.Encoding.Unicode.GetBytes(strMsg)
        Dim bytServer As Byte() = Text.Encoding.Unicode.GetBytes("StandIn")
        mOut.Write(CByte(&HAA))
        mOut.Write(CUShort(14 + bytMsg.Length + bytServer.Length))
        mOut.Write(intNumber)
        mOut.Write(New Byte() {1, 16})
        mOut.Write(CUShort(strMsg.Length))
        mOut.Write(bytMsg)
        mOut.Write(CByte(bytServer.Length \ 2))
        mOut.Write(bytServer)
        mOut.Write(CByte(0))
        mOut.Write(1)
    End Sub

End Class
