''' <summary>
''' UpdateEmailData, RequestEmailData and SendEmailSale, with Debian's aiosmtpd as SMTP server.
''' </summary>
Public Class EmailTests
    Implements IClassFixture(Of TestEnv)

    <Fact>
    Public Sub UpdateEmailData_ThenRequestEmailDataAnswersThem()
        ' A valid administrator call must answer 200; the port and the SSL flag travel as strings,
        ' and "1" is what EmailSSL reads back below.
        Assert.Equal("200", CStr(TestEnv.Call_("UpdateEmailData", "admin", "admin", "ventas@example.com", "secreto", "smtp.example.com", "587", "1", "10.0.0.5")("Status")))
        ' A wrong password must answer 1001 and must leave the stored settings alone, which the
        ' request below proves by still returning the first call's values.
        Assert.Equal("1001", CStr(TestEnv.Call_("UpdateEmailData", "admin", "bad", "otro@example.com", "x", "x", "25", "0", "10.0.0.5")("Status")))
        ' Records one log entry with a destination and a subject, so that the mode "2" request has
        ' a row to return.
        Save_EmailCardex("200", "dest@example.com", "Prueba de envio", "")
        ' With mode "2" the reply carries both the stored settings and the log inside Dset; with
        ' mode "1", as the last assertion shows, the settings come back but Dset is empty.
        Dim objReply = TestEnv.Call_("RequestEmailData", "admin", "admin", "2", "10.0.0.5")
        Assert.Equal({"ventas@example.com", "secreto", "smtp.example.com", "587", "1"},
                     {"EmailAccount", "EmailPassword", "EmailServer", "EmailPort", "EmailSSL"}.Select(Function(k) CStr(objReply(k))))
        ' Dset arrives packed, so it is unpacked before the text search.
        Assert.Contains("dest@example.com", TestEnv.Unpack(CStr(objReply("Dset"))))
        Assert.Equal("", CStr(TestEnv.Call_("RequestEmailData", "admin", "admin", "1", "10.0.0.5")("Dset")))
    End Sub

    <Fact>
    Public Sub SendEmailSale_MailsTestAndBackupsAndLogsThem()
        ' Using a free port for each run keeps SMTP servers apart. The aiosmtpd Mailbox handler
        ' stores every received message as a file in the folder's "new" subfolder, which is read
        ' back at the end.
        Dim intPort As Integer = TestEnv.FreePort()
        Dim strMailDir As String = IO.Path.Combine(TestEnv.Root, "mail" & intPort)
        Dim prcSmtp As Process = Process.Start("/usr/bin/python3", "-m aiosmtpd -n -l 127.0.0.1:" & intPort & " -c aiosmtpd.handlers.Mailbox " & strMailDir)
        Try
            ' SSL is off ("0") because the local server speaks plain SMTP.
            TestEnv.Call_("UpdateEmailData", "admin", "admin", "ventas@example.com", "secreto", "127.0.0.1", intPort.ToString(), "0", "10.0.0.5")
            ' WriteAllText does not create directories, so each year folder is made first. The
            ' contents are plain text so that their Base64 forms can be found in the mails.
            IO.Directory.CreateDirectory(IO.Path.Combine(mStrSierraBDBakPath, "2025"))
            IO.File.WriteAllText(TestEnv.BackupFile(mStrSierraBDBakPath, "20250601"), "pos zip")
            IO.Directory.CreateDirectory(IO.Path.Combine(mPathRootBDBak, "2025"))
            IO.File.WriteAllText(TestEnv.BackupFile(mPathRootBDBak, "20250602"), "kept zip")
            ' Sending before the server listens would fail the first call.
            TestEnv.WaitForPort(intPort)

            Assert.Equal("200", CStr(TestEnv.Call_("SendEmailSale", "admin", "admin", "dest@example.com", "", "3", "Centro", "1", "10.0.0.5")("Status")))
            ' Mode "1" attaches the backup under mStrSierraBDBakPath. The subject names the centre
            ' and the day, with the " ***" suffix removed.
            Assert.Equal("200", CStr(TestEnv.Call_("SendEmailSale", "admin", "admin", "dest@example.com", "20250601", "1", "Centro ***", "1", "10.0.0.5")("Status")))
            ' Mode "2" with a last flag of "0" attaches the copy under mPathRootBDBak. Its log row
            ' gets the " - v2" suffix that is checked below.
            Assert.Equal("200", CStr(TestEnv.Call_("SendEmailSale", "admin", "admin", "dest@example.com", "20250602", "2", "Centro", "0", "10.0.0.5")("Status")))
            ' A day with no backup file answers 8801.
            Assert.Equal("8801", CStr(TestEnv.Call_("SendEmailSale", "admin", "admin", "dest@example.com", "20250603", "1", "Centro", "1", "10.0.0.5")("Status")))

            Dim strMails As String = String.Join(vbLf, IO.Directory.GetFiles(IO.Path.Combine(strMailDir, "new")).Select(Function(f) IO.File.ReadAllText(f)))
            Assert.Contains("Subject: Prueba de envio", strMails)
            Assert.Contains("Respaldo de Centro del dia: 20250601", strMails)
            ' Attachments are Base64-encoded inside the message, so the file text is searched for
            ' in that form.
            Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("pos zip")), strMails)
            Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("kept zip")), strMails)
            Dim strLog As String = TestEnv.Unpack(CStr(TestEnv.Call_("RequestEmailData", "admin", "admin", "2", "10.0.0.5")("Dset")))
            Assert.Contains("Respaldo de Centro del dia: 20250602 - v2", strLog)
        Finally
            ' Killing the server in Finally keeps the process from outliving a failed assertion.
            prcSmtp.Kill()
        End Try
    End Sub

End Class
