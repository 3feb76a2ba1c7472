''' <summary>
''' The point-of-sale data that LoadSale reads and SaveSale writes back, and the writes into the
''' point-of-sale server. Module fields are shared across the process.
''' </summary>
Public Module VarSubsFuncsPdv
    ''' <summary>
    ''' One set of tables for the whole process: what one call loads stays here for the next call
    ''' until replaced.
    ''' </summary>
    Public dsPdv As New DataSet
    Public PdvCta As DataTable
    Public PdvCdx As DataTable
    Public PdvPag As DataTable
    Public PdvPlu As DataTable
    Public PdvTax As DataTable
    Public SyrevanDat As DataTable
    Public RfcFac As DataTable
    Public mFechaVta As String = String.Empty
    Public mPdvPrm_Iva As Decimal
    Public mPdvPrm_VecPdv As String = String.Empty

    ''' <summary>
    ''' Writes dtTable into the table of the same name in mStrSQLPdvDb, only the columns that
    ''' table has. Mode 1 replaces the table's rows by these.
    ''' </summary>
    Public Function BulkDbToSQL(dtTable As DataTable, intMode As Integer) As Boolean
        ' Brackets the name and doubles any ], so a table named a]b becomes [a]]b] and stays one
        ' identifier in the SQL text.
        Dim strTable As String = "[" + dtTable.TableName.Replace("]", "]]") + "]"
        Try
            Using thecon As New SqlClient.SqlConnection(PdvConnString(mStrSQLPdvDb))
                thecon.Open()
                Dim dtDest As New DataTable
                Using sqlada As New SqlClient.SqlDataAdapter("SELECT * FROM " + strTable, thecon)
                    sqlada.FillSchema(dtDest, SchemaType.Source)
                End Using
                ' Source columns the destination lacks are ignored, and destination columns the
                ' source lacks get their defaults or NULL. DataColumnCollection.Contains matches
                ' names ignoring case.
                Dim lstCols = dtDest.Columns.Cast(Of DataColumn).Where(Function(dc) dtTable.Columns.Contains(dc.ColumnName)).ToList()

                ' Mode 1 deletes all rows first; any other mode appends. Nothing runs in a
                ' transaction, so a failure partway leaves in place the rows already deleted or
                ' inserted.
                If intMode = 1 Then
                    Using cmd As New SqlClient.SqlCommand("DELETE FROM " + strTable, thecon)
                        cmd.ExecuteNonQuery()
                    End Using
                End If

                ' For columns Id and Name this gives INSERT INTO [T] ([Id], [Name]) VALUES (@p0,
                ' @p1); values travel only as parameters, numbered by position.
                Dim strInsert As String = "INSERT INTO " + strTable + " (" + String.Join(", ", lstCols.Select(Function(dc) "[" + dc.ColumnName.Replace("]", "]]") + "]")) +
                    ") VALUES (" + String.Join(", ", lstCols.Select(Function(dc, i) "@p" & i)) + ")"
                For Each dr As DataRow In dtTable.Rows
                    Using cmd As New SqlClient.SqlCommand(strInsert, thecon)
                        For i As Integer = 0 To lstCols.Count - 1
                            Dim objVal As Object = dr(lstCols(i).ColumnName)
                            ' Each value is converted to the destination column's type, so the
                            ' text "42" going into an int column becomes 42. DBNull passes
                            ' unchanged, and a value that won't convert throws and ends the copy.
                            cmd.Parameters.AddWithValue("@p" & i, If(IsDBNull(objVal), objVal, Convert.ChangeType(objVal, lstCols(i).DataType)))
                        Next
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            End Using
            Return True
        Catch ex As Exception
            ' mStrSQLMsg keeps the last SQL error text for the caller to show.
            mStrSQLMsg = ex.Message
            WriteErrLog("BulkDbToSQL " + dtTable.TableName + ": " + ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records in ManSyrevan of mStrSQLPdvDb, created when missing, that the service changed this
    ''' sale: when, from which IP, which user, and the kind of change (intMode).
    ''' </summary>
    Public Function SQLAddManSyrevanTable(intMode As Integer) As Boolean
        ' The IF guards only the CREATE, so the table is made on first use and the INSERT runs
        ' every time.
        Dim strSql As String = "
IF NOT EXISTS (SELECT * FROM sys.tables WHERE name = 'ManSyrevan')
CREATE TABLE ManSyrevan (ManSyrevan_Fec datetime, ManSyrevan_Ip varchar(50), ManSyrevan_Usr varchar(50), ManSyrevan_Mod int)

INSERT INTO ManSyrevan (ManSyrevan_Fec, ManSyrevan_Ip, ManSyrevan_Usr, ManSyrevan_Mod) VALUES (@Fec, @Ip, @Usr, @Mod)"
        Try
            Using thecon As New SqlClient.SqlConnection(PdvConnString(mStrSQLPdvDb))
                thecon.Open()
                Using cmd As New SqlClient.SqlCommand(strSql, thecon)
                    ' Values come from the shared mIp and ssUser, so they must already hold the
                    ' current request's IP and user.
                    cmd.Parameters.AddWithValue("@Fec", Date.Now)
                    cmd.Parameters.AddWithValue("@Ip", mIp)
                    cmd.Parameters.AddWithValue("@Usr", ssUser)
                    cmd.Parameters.AddWithValue("@Mod", intMode)
                    cmd.ExecuteNonQuery()
                End Using
            End Using
            Return True
        Catch ex As Exception
            mStrSQLMsg = ex.Message
            WriteErrLog("SQLAddManSyrevanTable: " + ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The live database BDPdv numbers its paid accounts on from the folio after intLastFol.
    ''' </summary>
    Public Sub SaveFolToBDPdv(intLastFol As Integer)
        ' Renumbers each paid account in folio order: with intLastFol 100 and three accounts, they
        ' become 101, 102 and 103, and the log says 103. Errors are only logged, and updates
        ' already done stay.
        Try
            Using thecon As New SqlClient.SqlConnection(PdvConnString("BDPdv"))
                thecon.Open()
                ' Keys are collected first because the reader must be closed before UPDATEs can
                ' run on the same connection.
                Dim lstCon As New List(Of Object)
                Using cmd As New SqlClient.SqlCommand("SELECT PdvCta_Con FROM PdvCta WHERE PdvCta_Fol > 0 ORDER BY PdvCta_Fol", thecon),
                      rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        lstCon.Add(rdr(0))
                    End While
                End Using
                For Each objCon As Object In lstCon
                    intLastFol += 1
                    Using cmd As New SqlClient.SqlCommand("UPDATE PdvCta SET PdvCta_Fol = @Fol WHERE PdvCta_Con = @Con", thecon)
                        cmd.Parameters.AddWithValue("@Fol", intLastFol)
                        cmd.Parameters.AddWithValue("@Con", objCon)
                        cmd.ExecuteNonQuery()
                    End Using
                Next
            End Using
            WriteWSDLLog("200", "Folios BDPdv hasta " & intLastFol)
        Catch ex As Exception
            WriteErrLog("SaveFolToBDPdv: " + ex.Message)
        End Try
    End Sub

    Private Function PdvConnString(strDBName As String) As String
        Return "Server=" + mStrSQLPdvSvr + ";uid=" + mStrSQLPdvUsr + ";pwd=" + mStrSQLPdvPas + ";database=" + strDBName
    End Function

End Module
