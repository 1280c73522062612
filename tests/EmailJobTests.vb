Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

Public Class EmailJobTests

    <Fact>
    Public Sub QueueEntriesAreCheckedRunAndMailedOnce()
        Using Run As New ServiceRun()
            Dim PackingList As String = Path.Combine(Run.Folder, "packing_list.txt")
            File.WriteAllText(PackingList, "SO1 packing list")
            ServiceRun.Db("INSERT INTO client_master VALUES ('A', 'Alpha', 'alpha@example.com'), ('B', 'Beta', 'beta@example.com')")
            ServiceRun.Db("INSERT INTO user_profile VALUES ('CLERK', 'Carol Clerk', 'carol@example.com')")
            ServiceRun.Db("INSERT INTO email_address VALUES ('A', '', 'ORDER_SHIPPED', 'orders@alpha.example.com')")
            ServiceRun.Db("INSERT INTO order_line VALUES ('A', 'SO1', 1, 'SKU1', 'Red box', 2), ('A', 'SO1', 2, 'SKU2', 'Blue box', 3), ('B', 'SO7', 1, 'SKU9', 'Green box', 1)")
            ' 1 mailed with its attachment; 2 one Param too many; 3 no rows; 4 no send_to (B has no ORDER_SHIPPED address).
            ServiceRun.Db("INSERT INTO email_queue (sp_name, client, param1, param2, create_by, file_attachment) VALUES " &
                          "('rpt_order_shipped', 'A', 'SO1', NULL, 'CLERK', $1), ('rpt_order_shipped', 'A', 'SO1', 'EXTRA', 'CLERK', NULL), " &
                          "('rpt_order_shipped', 'A', 'SO404', NULL, 'CLERK', NULL), ('rpt_order_shipped', 'B', 'SO7', NULL, 'CLERK', NULL)", PackingList)
            Run.Start()
            Dim Trace As String = Run.WaitFor("800 Existing Timer1 sub routine")

            Dim Mail As String = Run.Mails().Single()
            Assert.Contains("From: ""Carol Clerk"" <carol@example.com>", Mail)
            Assert.Contains("To: orders@alpha.example.com", Mail)
            Assert.Contains("Subject: Order SO1 shipped", Mail)
            Assert.Matches("Order SO1 of Alpha has been shipped:\s+1\. SKU1 x 2\s+Red box\s+2\. SKU2 x 3\s+Blue box\s+Lines: 2", Mail)
            Assert.Equal("SO1 packing list", Encoding.UTF8.GetString(ServiceRun.Attachment(Mail, "packing_list.txt")))
            Assert.True(File.Exists(Path.Combine(Run.Folder, "SEND", "packing_list.txt")))
            Assert.Equal("INVALID", ServiceRun.Scalar("SELECT status FROM email_queue WHERE row_id = 2"))
            Assert.Equal(4, Regex.Matches(Trace, "610 EmailJob Client").Count)
            ' The pass's connection and the one a check or lookup opens inside it, both pooled.
            Assert.Equal(2, ServiceRun.DatabaseConnections())
        End Using
    End Sub

End Class
