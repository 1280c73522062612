Imports System.IO
Imports Xunit

Public Class ScheduleEmailTests

    <Fact>
    Public Sub DueSchedulesAreExportedMailedToAnAddressWithAtAndMovedOn()
        Using Run As New ServiceRun()
            Dim FtpExport As String = Path.Combine(Run.Folder, "ftp_a")
            ServiceRun.Db("INSERT INTO client_master VALUES ('A', 'Alpha', 'alpha@example.com'), ('B', 'Beta', 'beta at example.com'), ('C', 'Gamma', 'c@example.com')")
            ServiceRun.Db("INSERT INTO client_parameter VALUES ('A', '', 'CLIENT_INTERFACE', 'FTP_EXPORT', $1)", FtpExport)
            ServiceRun.Db("INSERT INTO report_procedure VALUES ('PROCEDURE', 'Stock Report', 'rpt_stock_balance')")
            ServiceRun.Db("INSERT INTO email_schedule SELECT c, e, now() - interval '1 hour', interval '1 day', '' " &
                          "FROM (VALUES ('A', 'Stock Report'), ('B', 'Stock Report'), ('C', 'No Report')) v(c, e)")
            ServiceRun.Db("INSERT INTO stock_balance VALUES ('A', 'SKU1', 'Red box', 5), ('A', 'SKU2', 'Blue ""big"" box', 7), ('B', 'SKU9', 'Green box', 1)")
            Run.Start()
            Dim Trace As String = Run.WaitFor("800 Existing Timer1 sub routine")

            ' A: exported into its FTP_EXPORT folder, copied to SEND, mailed, moved on a day, logged.
            Dim FileA As String = Directory.GetFiles(FtpExport, "Stock_Report_??????????????.CSV").Single()
            Assert.Equal({"""SKU"",""DESCRIPTION"",""QTY""", """SKU1"",""Red box"",""5""", """SKU2"",""Blue ''big'' box"",""7"""}, File.ReadAllLines(FileA))
            Assert.Equal(File.ReadAllBytes(FileA), File.ReadAllBytes(Path.Combine(FtpExport, "SEND", Path.GetFileName(FileA))))
            Dim Mail As String = Run.Mails().Single()
            Assert.Contains("To: alpha@example.com", Mail)
            Assert.Contains("Subject: Stock Report", Mail)
            Assert.Contains("Send From : " & ServiceRun.Scalar("SELECT cfg_value FROM system_config WHERE cfg_code = 'COMPANY'"), Mail)
            Assert.Equal(File.ReadAllBytes(FileA), ServiceRun.Attachment(Mail, Path.GetFileName(FileA)))
            Assert.Equal("1", ServiceRun.Scalar("SELECT count(*) FROM email_schedule WHERE client = 'A' AND next_due > now() + interval '22 hours'"))
            Assert.Equal(Path.GetFileNameWithoutExtension(FileA), ServiceRun.Scalar("SELECT msg FROM application_log WHERE activity = 'AUTOEMAIL' AND msg2 = 'alpha@example.com'"))

            ' B: exported under the registry Data folder, no "@" so no mail and still due.
            Dim FileB As String = Directory.GetFiles(Path.Combine(Run.DataFolder, "EXPORT")).Single()
            Assert.Equal({"""SKU"",""DESCRIPTION"",""QTY""", """SKU9"",""Green box"",""1"""}, File.ReadAllLines(FileB))
            ' C: no report procedure; the database's error reaches ExportGeneric's Catch, nothing is written.
            Assert.Contains("XXX ERROR - Invalid Report / Procedure. Please contact vendor giving the code - PROCEDURE No Report", Trace)
            Assert.Contains("XXX EXCEPTION occurs in ExportGeneric", Trace)
            Assert.Equal("2", ServiceRun.Scalar("SELECT count(*) FROM email_schedule WHERE client IN ('B', 'C') AND next_due < now()"))
            Assert.Equal("1", ServiceRun.Scalar("SELECT count(*) FROM application_log"))
            ' The job's connection and the one its export or lookup opens inside it, both pooled.
            Assert.Equal(2, ServiceRun.DatabaseConnections())
        End Using
    End Sub

    <Fact>
    Public Sub AScheduleWhoseMailIsRefusedStaysDue()
        Using Run As New ServiceRun()
            ServiceRun.Db("UPDATE system_config SET cfg_value = '1' WHERE cfg_code = 'EMAIL_SMTP_PORT'")
            ServiceRun.Db("INSERT INTO client_master VALUES ('A', 'Alpha', 'alpha@example.com')")
            ServiceRun.Db("INSERT INTO report_procedure VALUES ('PROCEDURE', 'Stock Report', 'rpt_stock_balance')")
            ServiceRun.Db("INSERT INTO email_schedule VALUES ('A', 'Stock Report', now() - interval '1 hour', interval '1 day', '')")
            ServiceRun.Db("INSERT INTO stock_balance VALUES ('A', 'SKU1', 'Red box', 5)")
            Run.Start()
            Assert.Contains("XXX EXCEPTION occurs in MailServerName", Run.WaitFor("800 Existing Timer1 sub routine"))

            Assert.Empty(Run.Mails())
            Assert.Equal("1", ServiceRun.Scalar("SELECT count(*) FROM email_schedule WHERE next_due < now()"))
            Assert.Equal("0", ServiceRun.Scalar("SELECT count(*) FROM application_log"))
        End Using
    End Sub

End Class
