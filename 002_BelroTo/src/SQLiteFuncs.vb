''' <summary>
''' The service's own SQLite database (wsdl.db under mPathRootData): the e-mail settings and
''' the e-mail log, and the sending of mail.
''' </summary>
Public Module SQLiteFuncs
    ''' <summary>
    ''' Read_Regs_email fills these from the emailCfg row, and SendMail and the settings form read
    ''' them. The password is held decrypted, and port and SSL stay text, with "1" meaning SSL on.
    ''' </summary>
    Public mEmailAccount As String
    Public mEmailPassword As String
    Public mEmailServer As String
    Public mEmailPort As String
    Public mEmailSSL As String

    ''' <summary>
    ''' The database, with its schema created when missing: emailCfg holds one row (the UPDATE of
    ''' SaveEmailData has no WHERE), bitacoracorreos the e-mail log.
    ''' </summary>
    Public ReadOnly Property mStrSQLiteConnString As String
        Get
            ' Every read opens the database and runs this script, so each use of the property
            ' costs one extra connection. The INSERT fires only when emailCfg is empty, which
            ' keeps it at one row.
            Dim strConn As String = "Data Source=" + mPathRootData + "wsdl.db"
            Using myConn As New SQLite.SQLiteConnection(strConn)
                myConn.Open()
                Using myCmd As New SQLite.SQLiteCommand("
CREATE TABLE IF NOT EXISTS emailCfg (mEmailAccount TEXT, mEmailPassword TEXT, mEmailPort TEXT, mEmailServer TEXT, mEmailSSL TEXT);
CREATE TABLE IF NOT EXISTS bitacoracorreos (Fecha TEXT, Hora TEXT, Status TEXT, EmailTo TEXT, Subject TEXT, Attachment TEXT);
INSERT INTO emailCfg SELECT '', @mEmailPassword, '25', 'localhost', '0' WHERE NOT EXISTS (SELECT * FROM emailCfg);", myConn)
                    ' The seed password is the empty text encrypted with the same key, so
                    ' Read_regs_email decrypts it like a saved one.
                    myCmd.Parameters.AddWithValue("@mEmailPassword", crypt.EncryptStr(String.Empty, "KEY_PLACEHOLDER_"))
                    myCmd.ExecuteNonQuery()
                End Using
            End Using
            Return strConn
        End Get
    End Property

    Public Sub Read_regs_email()
        Try
            Dim dtCfg As New DataTable
            Using Dta As New SQLite.SQLiteDataAdapter("SELECT * FROM emailCfg", mStrSQLiteConnString)
                Dta.Fill(dtCfg)
            End Using
            ' Only row 0 is read, and the property guarantees it exists. Fields are set in order,
            ' so if decrypting fails the other four already hold the new values while the password
            ' keeps its old one.
            mEmailAccount = dtCfg.Rows(0)("mEmailAccount").ToString
            mEmailServer = dtCfg.Rows(0)("mEmailServer").ToString
            mEmailPort = dtCfg.Rows(0)("mEmailPort").ToString
            mEmailSSL = dtCfg.Rows(0)("mEmailSSL").ToString
            mEmailPassword = crypt.DecryptStr(dtCfg.Rows(0)("mEmailPassword").ToString, "KEY_PLACEHOLDER_")
        Catch ex As Exception
            WriteErrLog("Read_regs_email: " + ex.Message)
        End Try
    End Sub

    Public Function SendMail(strTo As String, strSubject As String, strBody As String, strAttachment As String) As Boolean
        Try
            ' Settings are reloaded on each send, so a change saved from the form applies without
            ' a restart.
            Read_regs_email()
            Using mailMsg As New Net.Mail.MailMessage(mEmailAccount, strTo, strSubject, strBody),
                  smtpCli As New Net.Mail.SmtpClient(mEmailServer, CInt(mEmailPort))
                If strAttachment <> String.Empty Then mailMsg.Attachments.Add(New Net.Mail.Attachment(strAttachment))
                smtpCli.EnableSsl = mEmailSSL = "1"
                smtpCli.Credentials = New Net.NetworkCredential(mEmailAccount, mEmailPassword)
                smtpCli.Send(mailMsg)
            End Using
            Return True
        Catch ex As Exception
            WriteErrLog("SendMail " + strTo + ": " + ex.Message)
            ' Every failure gives False, with the reason only in the error log; no exception
            ' reaches the caller.
            Return False
        End Try
    End Function

    Public Sub Save_EmailCardex(strStatus As String, strTo As String, strSubject As String, strAttachment As String)
        Try
            Using myConn As New SQLite.SQLiteConnection(mStrSQLiteConnString)
                myConn.Open()
                Using myCmd As New SQLite.SQLiteCommand("INSERT INTO bitacoracorreos (Fecha, Hora, Status, EmailTo, Subject, Attachment) VALUES (@Fecha, @Hora, @Status, @EmailTo, @Subject, @Attachment)", myConn)
                    ' Date and time go into separate text columns in fixed formats, so ordering by
                    ' Fecha then Hora orders entries by when they were written.
                    myCmd.Parameters.AddWithValue("@Fecha", Date.Now.ToString("yyyy/MM/dd"))
                    myCmd.Parameters.AddWithValue("@Hora", Date.Now.ToString("HH:mm:ss"))
                    myCmd.Parameters.AddWithValue("@Status", strStatus)
                    myCmd.Parameters.AddWithValue("@EmailTo", strTo)
                    myCmd.Parameters.AddWithValue("@Subject", strSubject)
                    myCmd.Parameters.AddWithValue("@Attachment", strAttachment)
                    myCmd.ExecuteNonQuery()
                End Using
            End Using
        Catch ex As Exception
            WriteErrLog("Save_EmailCardex: " + ex.Message)
        End Try
    End Sub

End Module
