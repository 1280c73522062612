Imports Xunit

Public Class UploadMsgTests

    <Fact>
    Public Sub WaitingMessagesAreMailedOnceToTheClientsUploadAddress()
        Using Run As New ServiceRun()
            ' The AUTO_UPLOAD profile supplies the sender name and address, which are checked in
            ' the From header.
            ServiceRun.Db("INSERT INTO user_profile VALUES ('AUTO_UPLOAD', 'Auto Upload', 'auto.upload@example.com')")
            ' Client A gets an UPLOAD_MSG address. Client B gets none, so B's row must produce no
            ' mail.
            ServiceRun.Db("INSERT INTO email_address VALUES ('A', '', 'UPLOAD_MSG', 'it@alpha.example.com')")
            ServiceRun.Db("INSERT INTO warehouse VALUES ('W1', 'Main Warehouse')")
            ' Linking warehouse W1 to client A puts "Main Warehouse" in the mail's closing lines.
            ServiceRun.Db("INSERT INTO warehouse_client VALUES ('W1', 'A')")
            ServiceRun.Db("INSERT INTO interface_upload_msg (client, file_name, msg_code, message) VALUES " &
                          "('A', '/in/a1.csv', 1, 'Loaded'), ('A', '/in/a2.csv', -5, 'Unknown SKU'), ('B', '/in/b1.csv', 2, 'Loaded')")
            Run.Start()
            ' Waiting for the second cycle shows that messages already sent are not mailed again.
            Run.WaitFor("800 Existing Timer1 sub routine", 2)

            ' One mail for A in two cycles, none for B, which has no UPLOAD_MSG address.
            Dim Mail As String = Run.Mails().Single()
            Assert.Contains("From: ""Auto Upload"" <auto.upload@example.com>", Mail)
            Assert.Contains("To: it@alpha.example.com", Mail)
            Assert.Contains("Subject: Interface Upload Messages A", Mail)
            ' Both of A's rows appear in insertion order, and the negative code is listed along
            ' with the others.
            Assert.Matches("Interface upload messages for client A:\s+Msg Code \| File \| Message\s+1 \| /in/a1.csv \| Loaded\s+-5 \| /in/a2.csv \| Unknown SKU\s", Mail)
            Assert.Matches("negative Msg Code\.\s+Auto Upload\s+Main Warehouse\s", Mail)
            ' Each sent mail logs its recipient under AUTOEMAIL. A second send would add a second
            ' address to this comma-joined list.
            Assert.Equal("it@alpha.example.com", ServiceRun.Scalar("SELECT string_agg(msg2, ',') FROM application_log WHERE activity = 'AUTOEMAIL'"))
            ' Each lookup closes its connection before the next opens, so one pooled connection serves.
            Assert.Equal(1, ServiceRun.DatabaseConnections())
        End Using
    End Sub

End Class
