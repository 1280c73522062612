' Runs as a Windows service that, on a repeating timer, reads pending mail work from a SQL Server
' database and sends it over SMTP. OnStart reads the registry to build ConnectionString, takes the
' cycle length from SYSTEM_CONFIG and queues a first cycle. Each cycle in Timer1_Elapsed runs
' three jobs, testing the database before each one. ScheduleEmail exports a due report to a file
' and mails it, EmailJob builds a message from a queued stored-procedure call, and UploadMsg mails
' per-client interface messages. The lookup helpers below each open their own connection from the
' shared ConnectionString, run one stored procedure, keep the value from the last row read and
' close. ExportGeneric hands its output file to ScheduleEmail through the shared
' FullPathofAttachmentFile field.
Imports System.IO
Imports System.ServiceProcess
Imports System.Timers
Imports System.Net.Mail

Imports System.Data.SqlClient
Imports System.Threading


''' <summary>
''' Hosts a single ServiceBase instance. ServiceName, set in InitializeComponent, is also the
''' registry subkey that OnStart reads and the prefix of the daily trace file written by
''' Debug_Trace.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class AEServerNET

    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' InitializeComponent creates Timer1 with a 3000 ms interval but leaves it disabled. OnStart
    ''' later replaces the interval with the configured value.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' This call is required by the Service Component Designer.
        InitializeComponent()
    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes sure the base class is disposed even if disposing the designer
        ' components throws.
        Try
            If disposing Then
                If Not (components Is Nothing) Then
                    components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        ' Only one service object runs in this process.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object.
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New AEServerNET}

        ' ServiceBase.Run hands the array to the Service Control Manager and blocks until the
        ' services have stopped. The process is therefore meant to be started by the service
        ' manager, not run as a console program.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    'Required by the Service Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Service Component Designer
    ' It can be modified using the Service Component Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.Timer1 = New System.Timers.Timer
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Timer1
        '
        Me.Timer1.Interval = 3000
        '
        'AEServerNET
        '
        Me.ServiceName = "AEServerNET"
        CType(Me.Timer1, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    ''' <summary>
    ''' WithEvents lets the Handles clause on Timer1_Elapsed attach to Elapsed. A
    ''' System.Timers.Timer raises Elapsed on a thread-pool thread, not on the thread that started
    ''' the service.
    ''' </summary>
    Friend WithEvents Timer1 As System.Timers.Timer


    Dim register_report_path As String
    Dim DatabaseName As String
    Dim register_database_path As String
    Dim DatabaseUserID As String
    Dim DatabaseServer As String
    ''' <summary>
    ''' Built once in OnStart. Every database helper creates a fresh SqlConnection from it, so it
    ''' must be set before any of them is called.
    ''' </summary>
    Public ConnectionString As String
    ''' <summary>
    ''' Set to True by OnStart when the service's Description registry value is missing or empty.
    ''' </summary>
    Public NO_WMSRegistryKey As Boolean = False
    ''' <summary>
    ''' Holds the Description value of this service's own registry entry. It is used as the subkey
    ''' name for both the database settings (OnStart) and the export data path (ExportGeneric).
    ''' </summary>
    Public WMSRegistryKey As String
    Public sUserID As String
    Public sPassword As String
    ''' <summary>
    ''' Read once in OnStart and passed to SendEmailSMTP as the SMTP host. SMTPEmailSend refuses to
    ''' send while it is blank.
    ''' </summary>
    Public gSMTPserver As String

    ''' <summary>
    ''' Used by FormatField and Replace_Quotes to build single-quoted T-SQL string literals.
    ''' </summary>
    <VBFixedString(1)> Public SGLQ As String = "'"
    <VBFixedString(1)> Public DBLQ As String = Chr(34)
    ''' <summary>
    ''' Set by ExportGeneric only when its query returns rows. ScheduleEmail attaches it right after
    ''' ExportGeneric reports success, so it names the file just written.
    ''' </summary>
    Public FullPathofAttachmentFile As String = ""

    ''' <summary>
    ''' CommandTimeout is in seconds, so 20 * 60 = 1200 s gives each stored-procedure call that sets
    ''' it 20 minutes. The SYSTEM_CONFIG query in OnStart does not set it and keeps the ADO.NET
    ''' default of 30 seconds.
    ''' </summary>
    Public SQLCmd_CommandTimeout As Integer = 20 * 60 'minutes x sec


    ''' <summary>
    ''' Appends one timestamped line to a per-day file in %TEMP% for the service account. The file
    ''' is named ServiceName_yyyyMMdd.txt; Format with "0#" pads month 3 to "03". The file is opened
    ''' and closed for each line, and any exception is swallowed, so a logging failure can never
    ''' interrupt a job.
    ''' </summary>
    Public Sub Debug_Trace(ByVal CommandLine As String)
        Dim LogFilePath As String = My.Application.GetEnvironmentVariable("temp") & "\" & Me.ServiceName & "_" & Now.Year & Format(Now.Month, "0#") & Format(Now.Day, "0#") & ".txt"
        Try
            Dim fs As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(LogFilePath, True)
            fs.WriteLine(Now & " -- " & CommandLine)
            fs.Close()
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Runs the startup steps in order: registry key, connection string, cycle interval, SMTP
    ''' server, then the first cycle. Returning early at any step means no cycle is queued, and
    ''' because the timer is only switched on at the end of a cycle, no work runs at all.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)

        Try
            ' Reads the Description value of this service's own entry under the service control
            ' registry key. Registry.GetValue returns Nothing when the key or value is missing,
            ' and in VB, Nothing = "" is True, so a missing value and an empty value take the same
            ' branch.
            Dim regkey_domainName As String = "HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\" + ServiceName
            WMSRegistryKey = My.Computer.Registry.GetValue(regkey_domainName, "Description", Nothing)

            If WMSRegistryKey = "" Then
                NO_WMSRegistryKey = True
                Debug_Trace("XXX WMSRegistryKey missing. Service stops immediately!!")
                Exit Sub
            End If
        Catch ex As Exception

            ' After logging, End terminates the whole process at once, without going through
            ' OnStop.
            Debug_Trace("XXX EXCEPTION occurs On Start." & ex.Message())

            End
        End Try

        Debug_Trace("100 Finish read WMSRegistryKey.  WMSRegistryKey value = " & WMSRegistryKey)

        ' Database name, login and server come from a "Network Connection" subkey named after
        ' WMSRegistryKey. A value that is absent comes back as Nothing and concatenates into
        ' ConnectionString as empty text.
        register_database_path = "HKEY_LOCAL_MACHINE\SOFTWARE\CysaZo Solutions\" & WMSRegistryKey & "\Network Connection"
        DatabaseName = My.Computer.Registry.GetValue(register_database_path, "Application Database", Nothing)
        DatabaseUserID = My.Computer.Registry.GetValue(register_database_path, "Database UID", Nothing)
        DatabaseServer = My.Computer.Registry.GetValue(register_database_path, "Server", Nothing)

        ConnectionString = "user id=" & DatabaseUserID & ";password=<DB_PASSWORD>" & ";Server=" & DatabaseServer & ";Integrated Security=FALSE" & ";Database=" & DatabaseName

        Try
            Dim connection As SqlConnection = New SqlConnection(ConnectionString)
            ' Only the first INTERVAL_EMAIL row is used. If there is none, dt.Rows(0) throws and
            ' the Catch below logs the failure, so no cycle is queued.
            Dim cmd As SqlCommand = New SqlCommand("SELECT top 1 * FROM SYSTEM_CONFIG WHERE CFG_CODE = 'INTERVAL_EMAIL'", connection)
            cmd.CommandType = CommandType.Text
            Dim dt As New DataTable()
            Dim da As New SqlDataAdapter(cmd)
            da.Fill(dt)
            ' cfg_value is converted implicitly to Integer, so non-numeric text throws into the
            ' same Catch.
            Dim AEinterval As Integer = dt.Rows(0).Item("cfg_value").ToString
            ' A zero or negative value falls back to 1200 seconds (20 minutes). For example,
            ' cfg_value "0" becomes 1200, and "300" stays 300.
            If Val(AEinterval) <= 0 Then AEinterval = 20 * 60
            Debug_Trace("200 Finish read sys_config interval value. AE INTERVAL in second = " & AEinterval)
            ' Converts seconds to the milliseconds that Timer.Interval expects, so "300" becomes
            ' 300000. Integer multiplication overflows above about 2147483 seconds.
            AEinterval = AEinterval * 1000

            cmd.Dispose()
            da.Dispose()

            ' The Interval is set before the first cycle. InitializeComponent never enables
            ' Timer1; that first happens at the end of Timer1_Elapsed.
            Timer1.Interval = AEinterval
            Debug_Trace("300 Start Timer1 routine")

            ' All database calls, logs and queue defaults run under this fixed user.
            sUserID = "AUTO_UPLOAD"
            sPassword = "AUTO_UPLOAD"
            ' Read_Configuration needs ConnectionString, which is already set at this point. A
            ' blank result stops startup before the first cycle.
            gSMTPserver = Read_Configuration("EMAIL_SMTP_SERVER")
            If Trim(gSMTPserver) = "" Then
                Debug_Trace("XXX FAILS - No SMTP Server defined. Service Stop immediately")
                Exit Sub
            Else
                ' The first cycle runs at once on a pool thread, so OnStart returns without
                ' waiting for ScheduleEmail, EmailJob and UploadMsg. The timer is first enabled at
                ' the end of that cycle.
                ThreadPool.QueueUserWorkItem(Sub(state) Timer1_Elapsed(Nothing, Nothing))
            End If

        Catch ex As Exception

            Debug_Trace("ZZZ FAILS - Service fails to start.  " & ex.Message())
        End Try
    End Sub


    ''' <summary>
    ''' Disabling the timer stops future Elapsed events. A cycle that is already running is not
    ''' interrupted.
    ''' </summary>
    Protected Overrides Sub OnStop()
        Debug_Trace("---------------- SERVER STOPPED. ------------")
        Timer1.Enabled = False

    End Sub

    ''' <summary>
    ''' Opens and closes a throwaway connection. Any exception, such as an unreachable server or a
    ''' bad login, is logged and reported as False. The Finally also runs after Return True, so the
    ''' connection is released on both paths.
    ''' </summary>
    Public Function TestConnection(ByVal ConnectionString As String) As Boolean

        Dim conn As New SqlConnection(ConnectionString)
        Try
            conn.Open()
            Return True
        Catch err As Exception
            Debug_Trace("YYY FAILS connection.  " & err.Message())
            Return False
        Finally
            conn.Close()
            conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Blocks the calling cycle until the database answers. Each failure waits 1000 * 60 * 5 =
    ''' 300000 ms (5 minutes) and then calls the method again as a nested call, so it only returns
    ''' once TestConnection succeeds.
    ''' </summary>
    Public Sub TestDatabaseConnection()

        If Not TestConnection(ConnectionString) Then
            Debug_Trace("XXX FAILS - Database connection FAILS! Service sleeps 5 mins before test connection again.")
            Debug_Trace("XXX Sleep at  " & Now)
            Threading.Thread.Sleep(1000 * 60 * 5)  '5 mins x 60 sec x 1000 millisec
            Debug_Trace("XXX Resume at " & Now)
            TestDatabaseConnection()
        End If

    End Sub

    ''' <summary>
    ''' Called both by the timer and once directly from OnStart with Nothing arguments, so it must
    ''' not use sender or e.
    ''' </summary>
    Private Sub Timer1_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles Timer1.Elapsed

        ' Stops the timer first so it cannot raise Elapsed again on another pool thread while this
        ' cycle's jobs, which can block for minutes, are still running.
        Timer1.Enabled = False

        ' Every job is preceded by a connection test that waits until the database answers. The
        ' jobs run in this order: ScheduleEmail, EmailJob, UploadMsg. A job that throws ends the
        ' cycle, and the timer is still switched back on below.
        Try
            Debug_Trace("400 Timer1 routine starts.  Testing database connection ...") : TestDatabaseConnection() : Debug_Trace("410 Database connected successfully.")
            Debug_Trace("700 ScheduleEmail start.") : ScheduleEmail() : Debug_Trace("799 ScheduleEmail success.")

            Debug_Trace("400 Testing database connection ...") : TestDatabaseConnection() : Debug_Trace("410 Database connected successfully.")
            Debug_Trace("600 EmailJob start.") : EmailJob() : Debug_Trace("699 EmailJob success.")

            Debug_Trace("400 Testing database connection ...") : TestDatabaseConnection() : Debug_Trace("410 Database connected successfully.")
            Debug_Trace("500 UploadMsg start.") : UploadMsg() : Debug_Trace("599 UploadMsg success.")
        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION occurs in Timer1 sub routine :" & ex.Message)
        End Try

        Debug_Trace("800 Existing Timer1 sub routine")
        ' Re-enabling restarts the full countdown, so the next cycle begins one interval after
        ' this one ends rather than on a fixed clock.
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' Reads the whole client list first and closes that connection, then calls EmailUploadMsg for
    ''' each client; each of those calls opens its own connections. If the read fails partway, the
    ''' error is logged and the clients already collected are still processed.
    ''' </summary>
    Private Sub UploadMsg()
        Dim connection As SqlConnection = New SqlConnection(ConnectionString)
        ' Open sits outside the Try, so a failure to connect is thrown to Timer1_Elapsed and ends
        ' the cycle.
        If connection.State = ConnectionState.Closed Then connection.Open()
        Dim cmd As SqlCommand = New SqlCommand("client_interface_get", connection)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandTimeout = SQLCmd_CommandTimeout

        Dim ClientArray As New ArrayList
        Dim clientReader As SqlDataReader = Nothing
        Try
            clientReader = cmd.ExecuteReader()
            If clientReader.HasRows Then
                While clientReader.Read
                    ClientArray.Add(clientReader("client"))
                End While
            End If
        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION occurs in UploadMsg sub routine :" & ex.Message)
        Finally
            If Not (clientReader Is Nothing) Then clientReader.Close()
            connection.Close()
        End Try

        ' No clients means no mail. The connection was already closed in the Finally, and closing
        ' it again has no effect.
        If ClientArray.Count = 0 Then
            connection.Close()
            Exit Sub
        Else
            Dim Client As Object
            For Each Client In ClientArray
                Debug_Trace("510 - Looping client list START. Current client : " & Client & "  (START)")
                ' Client is an Object from the reader and is converted to String for the
                ' parameter.
                EmailUploadMsg(Client)
                Debug_Trace("588 - Looping client list END . Current client : " & Client & "  (END)")
            Next

        End If


    End Sub


    ''' <summary>
    ''' Builds and sends one interface-message mail for a client. Nothing is sent when
    ''' email_interface_upload_msg_get returns no rows or when the client has no UPLOAD_MSG address.
    ''' </summary>
    Private Sub EmailUploadMsg(ByVal Client As String)

        Dim email_line1 As String = ""
        Dim email_line2 As String = ""
        Dim header1 As String = ""
        Dim detail1 As String = ""

        Dim connection As SqlConnection = New SqlConnection(ConnectionString)
        If connection.State = ConnectionState.Closed Then connection.Open()
        Dim cmd As SqlCommand = New SqlCommand("email_interface_upload_msg_get", connection)
        cmd.CommandType = CommandType.StoredProcedure
        ' @dir_len is always passed as 0 from here.
        cmd.Parameters.AddWithValue("@userid", sUserID)
        cmd.Parameters.AddWithValue("@client", Client)
        cmd.Parameters.AddWithValue("@dir_len", 0)
        cmd.CommandTimeout = SQLCmd_CommandTimeout

        Dim reader As SqlDataReader = Nothing
        Dim FromName As String
        Dim FromEmailAddress As String
        Dim ToEmailAddress As String
        Dim EmailSubject As String
        Dim EmailBodyOfMessage As String
        Dim EmailAttach As String = ""
        Try
            reader = cmd.ExecuteReader()
            If reader.HasRows Then
                ' email_line1 and header1 keep only the last row's values, while detail1 appends
                ' Detail1 from every row without any separator. Line breaks between details must
                ' therefore come from the procedure's own data.
                While reader.Read
                    email_line1 = reader("email_line1").ToString()
                    email_line2 = reader("email_line2").ToString()
                    header1 = reader("header1").ToString()
                    detail1 = detail1 & reader("Detail1").ToString()
                End While
            Else

                ' Exiting inside the Try still runs the Finally, so the reader and connection are
                ' closed.
                Exit Sub
            End If
        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION occurs in email_interface_upload_msg_get :" & ex.Message)
            Exit Sub
        Finally
            If Not (reader Is Nothing) Then reader.Close()
            connection.Close()
        End Try

        ' Sender name and address both come from the fixed service user's profile. If the address
        ' is blank, SendEmailSMTP substitutes the configured sender.
        FromName = GetWMSUserName(sUserID)
        Debug_Trace("520 - FromName : " & FromName)
        FromEmailAddress = GetWMSUserEmail(sUserID)
        Debug_Trace("530 - FromEmailAddress : " & FromEmailAddress)
        ToEmailAddress = EmailAddress(Client, "", "UPLOAD_MSG")
        Debug_Trace("540 - ToEmailAddress : " & ToEmailAddress)

        ' No recipient means nothing is sent and no application log row is written.
        If Trim(ToEmailAddress) = "" Then Exit Sub

        ' For client "ABC" the subject is "Interface Upload Messages ABC".
        EmailSubject = "Interface Upload Messages " & Client
        ' Lines are separated by Chr(13) alone. The signature is FromName followed by the
        ' description of the warehouse that GetClientWhse returns for the client.
        EmailBodyOfMessage = email_line1 & Chr(13) _
        & Chr(13) _
        & header1 & Chr(13) _
        & detail1 & Chr(13) _
        & Chr(13) _
        & Chr(13) _
        & "Immediate attention is required for negative Msg Code." _
        & Chr(13) _
        & Chr(13) _
        & FromName & Chr(13) _
        & GetWarehouseName(GetClientWhse(Client)) & Chr(13) _
        & Chr(13) _
        & Chr(13) _
        & "(This email is computer generated.)" _
        & Chr(13) _
        & Chr(13)

        EmailAttach = ""
        Debug_Trace("550 - SendEmailSMTP start for client: " & Client)
        ' The recipient string is passed as both name and address. SendEmailSMTP splits it on ";",
        ' so one setting can list several addresses.
        SendEmailSMTP(gSMTPserver, FromName, FromEmailAddress, ToEmailAddress, ToEmailAddress, EmailSubject, EmailBodyOfMessage, EmailAttach)
        ' Logs the attempt whatever SendEmailSMTP returned. The recipient text is cut to 128
        ' characters by Left.
        AppLogUpdate(Err.Number, "AUTOEMAIL", "SMTP: " & FromEmailAddress, Left(ToEmailAddress, 128))


    End Sub

    ''' <summary>
    ''' Processes the email queue in passes that start at the SKIP label. Each pass reads
    ''' email_queue_get and calls the procedure named by the last row. It then either mails the
    ''' result or marks the row INVALID, and jumps back to SKIP. The method ends when a pass finds
    ''' no queue rows, when a read fails, or when an exception reaches the outer Catch. Each pass
    ''' therefore depends on the queue no longer returning work that was already handled.
    ''' </summary>
    Private Sub EmailJob()

        Dim row_id_long As Long

SKIP:

        Dim connection As SqlConnection
        Dim cmd As SqlCommand
        Dim reader As SqlDataReader
        ' These declarations follow SKIP, so their initializers run again on every pass, and
        ' detail and the parameter values start empty each time.
        Dim FromName As String = ""
        Dim FromEmailAddress As String = ""
        Dim EmailSubject As String = ""
        Dim EmailBodyOfMessage As String = ""
        Dim sp_name As String = ""

        Dim sp_ParamCount As Integer
        Dim SQLstatement As String = ""

        Dim Client As String = ""
        Dim Param1 As String = ""
        Dim Param2 As String = ""
        Dim Param3 As String = ""
        Dim create_by As String = ""
        Dim AttachFile As String = ""
        Dim StatusValue As String = ""
        Dim upp_section As String = ""
        Dim detail As String = ""

        Dim low_section As String = ""
        Dim send_to As String = ""

        Try

            connection = New SqlConnection(ConnectionString)
            If connection.State = ConnectionState.Closed Then connection.Open()

            cmd = New SqlCommand("email_queue_get", connection)
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = SQLCmd_CommandTimeout

            reader = Nothing
            Try
                reader = cmd.ExecuteReader()
                If reader.HasRows Then
                    ' All rows are read, but only the values from the last row survive to build
                    ' the call below.
                    While reader.Read

                        ' row_id is read as text and converted implicitly to Long. It is later
                        ' concatenated into the INVALID update without quotes.
                        row_id_long = reader("row_id").ToString()
                        sp_name = reader("sp_name").ToString()
                        Client = reader("Client").ToString()
                        Param1 = reader("Param1").ToString()
                        Param2 = reader("Param2").ToString()
                        Param3 = reader("Param3").ToString()
                        create_by = reader("create_by").ToString()
                        AttachFile = reader("file_attachment").ToString()

                        StatusValue = reader("Status").ToString()
                        Debug_Trace("610 EmailJob Client : " & Client)

                        ' A row already marked INVALID closes the reader and restarts the pass
                        ' straight away.
                        If StatusValue = "INVALID" Then
                            If Not (reader Is Nothing) Then reader.Close()
                            GoTo SKIP

                        End If

                    End While

                Else
                    Exit Sub
                End If
            Catch ex As Exception
                Debug_Trace("XXX EXCEPTION occurs reading email_queue_get :" & ex.Message)
                Exit Sub

            Finally
                If Not (reader Is Nothing) AndAlso Not (reader.IsClosed) Then reader.Close()

            End Try

            ' A queue row without a creator is attributed to the service user.
            If Trim(create_by) = "" Then
                create_by = sUserID
            End If

            ' Builds a readable text form of the call that is not executed here; it only goes into
            ' the body of the failure mail. For sp_name "rpt_x", client "ABC" and Param1 "7", the
            ' result is "rpt_x N'ABC',  N'7',  N'<create_by>'". The doubled space comes from the
            ' leading space that FormatField adds.
            SQLstatement = sp_name

            SQLstatement = SQLstatement & FormatField(Client, "C")

            ' Client and create_by always count as 2, and each non-blank Param adds one, so the
            ' count is between 2 and 5. With only Param1 set it is 3.
            sp_ParamCount = 2

            If Trim(Param1) <> "" Then
                sp_ParamCount = sp_ParamCount + 1
                SQLstatement = SQLstatement & ", " & FormatField(Param1, "C")
            End If

            If Trim(Param2) <> "" Then
                sp_ParamCount = sp_ParamCount + 1
                SQLstatement = SQLstatement & ", " & FormatField(Param2, "C")
            End If

            If Trim(Param3) <> "" Then
                sp_ParamCount = sp_ParamCount + 1
                SQLstatement = SQLstatement & ", " & FormatField(Param3, "C")

            End If

            SQLstatement = SQLstatement & ", " & FormatField(create_by, "C")

            ' Values are collected in the same order as the count above. Blank parameters are
            ' dropped rather than sent as NULL, so later values shift left: with only Param2 set,
            ' Param2 fills the procedure's second input.
            Dim sp_Values As New ArrayList
            sp_Values.Add(Client)
            If Trim(Param1) <> "" Then sp_Values.Add(Param1)
            If Trim(Param2) <> "" Then sp_Values.Add(Param2)
            If Trim(Param3) <> "" Then sp_Values.Add(Param3)
            sp_Values.Add(create_by)

            ' A mismatch between the queue row's value count and the procedure's declared
            ' parameter count marks the row INVALID by row_id on a separate connection, then
            ' restarts the pass.
            If SQLParamCheck(sp_name, sp_ParamCount) = False Then
                SQLstatement = "UPDATE email_queue SET status = 'INVALID' WHERE row_id = " & row_id_long
                Dim connection10 As SqlConnection = New SqlConnection(ConnectionString)
                If connection10.State = ConnectionState.Closed Then connection10.Open()
                Dim cmd10 As SqlCommand = New SqlCommand(SQLstatement, connection10)
                cmd10.CommandType = CommandType.Text
                cmd10.ExecuteNonQuery()
                connection10.Close()
                GoTo SKIP

            Else

                cmd = New SqlCommand(sp_name, connection)
                cmd.CommandType = CommandType.StoredProcedure
                ' DeriveParameters asks the server for the procedure's parameter list, including
                ' its @RETURN_VALUE entry. That entry has direction ReturnValue, so the direction
                ' check below skips it.
                SqlCommandBuilder.DeriveParameters(cmd)

                Dim sp_Index As Integer = 0
                ' Input and InputOutput parameters are filled in declaration order from sp_Values.
                ' Any extra inputs past the end of the list are left without a value.
                For Each sp_Param As SqlParameter In cmd.Parameters
                    If sp_Param.Direction = ParameterDirection.Input OrElse sp_Param.Direction = ParameterDirection.InputOutput Then
                        If sp_Index < sp_Values.Count Then
                            sp_Param.Value = FormatParameterValue(CStr(sp_Values(sp_Index)))
                        End If
                        sp_Index += 1
                    End If
                Next

                reader = Nothing
                Try
                    reader = cmd.ExecuteReader()
                    If reader.HasRows Then
                        ' Sender, recipient, subject and the upper and lower text blocks keep the
                        ' last row's values. Each row with a non-blank detail adds "detail CRLF
                        ' item_description CRLF CRLF". For example, two rows give "d1, i1, blank
                        ' line, d2, i2, blank line".
                        While reader.Read

                            FromName = reader("sender_name").ToString()
                            FromEmailAddress = reader("sender_email").ToString()

                            send_to = reader("send_to").ToString()
                            EmailSubject = reader("email_subject").ToString()
                            upp_section = reader("upp_section").ToString()
                            low_section = reader("low_section").ToString()


                            ' A row with no recipient abandons this pass without sending and
                            ' restarts at SKIP.
                            If Trim(send_to) = "" Then
                                If Not (reader Is Nothing) Then reader.Close()

                                GoTo SKIP

                            End If

                            If Trim(reader("detail").ToString()) <> "" Then
                                detail = detail & reader("detail").ToString() & Chr(13) & Chr(10) & reader("item_description").ToString() & Chr(13) & Chr(10) & Chr(13) & Chr(10)
                            End If


                        End While
                    Else
                        ' A procedure that returns no rows sends nothing and restarts the pass.
                        GoTo SKIP

                    End If
                Catch ex As Exception
                    Debug_Trace("XXX 2nd EXCEPTION occurs reading email_queue_get :" & ex.Message)
                    Exit Sub

                Finally
                    If Not (reader Is Nothing) AndAlso Not (reader.IsClosed) Then reader.Close()

                End Try

                ' The body is the upper block, the collected details, then the lower block,
                ' followed by a fixed footer line.
                EmailBodyOfMessage = upp_section & detail & Chr(13) & low_section & Chr(13) & Chr(13) & Chr(13) & "(This email is generated by CysaZo WMS.)" & Chr(13) & Chr(13)

                Debug_Trace("620 - SendEmailSMTP start for client: " & Client)
                ' AttachFile is the queue row's file_attachment value, which may hold several
                ' paths separated by ";". The send result is not checked before the next pass.
                SendEmailSMTP(gSMTPserver, FromName, FromEmailAddress, send_to, send_to, EmailSubject, EmailBodyOfMessage, AttachFile)
                GoTo SKIP

            End If


        Catch ex As Exception
            ' Any exception in a pass sends a failure mail from the configured sender to a fixed
            ' support list. The body is the exception message plus the text form of the call. The
            ' queue row's attachment files are then moved into an Archive folder beside them, and
            ' a failed move is logged and skipped.
            FromName = Read_Configuration("EMAIL_SENDER_NAME")
            FromEmailAddress = Read_Configuration("EMAIL_SENDER_EMAILADDRESS")
            send_to = "support.one@mail.example;support.two@mail.example"
            EmailBodyOfMessage = ex.Message & Chr(13) & SQLstatement
            Debug_Trace("XXX EXCEPTION occurs in EmailJob :" & ex.Message)
            Debug_Trace("XXX - SendEmailSMTP start in EXCEPTION for client: " & Client)


            SendEmailSMTP(gSMTPserver, FromName, FromEmailAddress, send_to, send_to, EmailSubject, EmailBodyOfMessage, AttachFile)

            If Trim(AttachFile) <> "" Then
                Dim FileList As String() = AttachFile.Split(";"c)
                Dim FilePath As String
                For Each FilePath In FileList

                    Try
                        Call Move_File(FilePath)
                    Catch ex2 As Exception
                        Debug_Trace("XXX EXCEPTION occurs in Move_File." & ex2.Message)
                    End Try

                Next
            End If

        Finally
            ' Also runs on each GoTo SKIP, so every pass closes its own connection.
            If Not (connection Is Nothing) Then connection.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Turns a queue value into a parameter value. Apostrophes become "^", a blank value or one
    ''' that starts with a NUL character becomes DBNull, and anything else is trimmed. For example,
    ''' " O'Neil " becomes "O^Neil". OrElse stops Asc from running on an empty string.
    ''' </summary>
    Private Function FormatParameterValue(ByVal InText As String) As Object
        InText = Replace(InText, "'", "^")
        If Trim(InText) = "" OrElse Asc(Left(InText, 1)) = 0 Then Return DBNull.Value
        Return Trim(InText)
    End Function

    ''' <summary>
    ''' Moves a file into an Archive folder beside it unless DestFile is given. For example,
    ''' C:\exp\a.csv goes to C:\exp\Archive\a.csv. If the destination already exists, that older
    ''' file is first renamed to the first free a.csv_backupN, counting from 1, so it is not
    ''' overwritten.
    ''' </summary>
    Private Sub Move_File(ByVal SourceFile As String, Optional ByVal DestFile As String = "")

        Dim ArchivePath As String = ""

        ' No Destfile defined:
        If DestFile = "" Then
            ' Remove the path information to get only the filename:
            Dim fileName As String = My.Computer.FileSystem.GetName(SourceFile)
            ' use the original path info with an Archive folder:
            ArchivePath = Left(SourceFile, Len(SourceFile) - Len(fileName)) & "Archive\"
            ' Make sure that the directory exists, create it if not:
            If Not My.Computer.FileSystem.DirectoryExists(ArchivePath) Then
                My.Computer.FileSystem.CreateDirectory(ArchivePath)
            End If
            DestFile = ArchivePath & fileName
        End If

        ' Check if the file already exists:
        Dim tmpDestfile As String
        Dim FileExists As Boolean
        ' The search for a free backup name checks the disk each time round, so with a.csv_backup1
        ' already present the older file becomes a.csv_backup2.
        If My.Computer.FileSystem.FileExists(DestFile) Then
            ' Create a new filename:
            Dim BackupNumber As Long = 1
            Do
                tmpDestfile = DestFile & "_backup" & Format(BackupNumber)
                FileExists = My.Computer.FileSystem.FileExists(tmpDestfile)
                If FileExists Then
                    BackupNumber += 1
                End If
            Loop While FileExists = True
            My.Computer.FileSystem.MoveFile(DestFile, tmpDestfile)
        End If

        My.Computer.FileSystem.MoveFile(SourceFile, DestFile)
    End Sub

    ''' <summary>
    ''' For each schedule entry that is due, it exports the client's report to a timestamped CSV and
    ''' mails it to the client's address. Only after a successful send does it advance the next due
    ''' time and write a log row, so a failed export or send leaves the schedule unchanged. An
    ''' exception ends the whole loop, and it is logged in the Catch.
    ''' </summary>
    Private Sub ScheduleEmail()

        Dim connection As SqlConnection
        Dim cmd As SqlCommand
        Dim reader As SqlDataReader
        Dim ToEmailAddress As String
        Dim EmailSubject As String
        Dim EmailBodyOfMessage As String
        Dim sEmailCode As String = ""
        Dim sClient As String = ""
        Dim sExportFolder As String
        Dim sFile As String
        Dim bResult As Boolean

        connection = New SqlConnection(ConnectionString)
        If connection.State = ConnectionState.Closed Then connection.Open()

        cmd = New SqlCommand("email_schedule_due_get", connection)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandTimeout = SQLCmd_CommandTimeout

        reader = Nothing
        Try
            reader = cmd.ExecuteReader()
            If reader.HasRows Then
                ' The outer reader stays open while the helpers below run, which is possible
                ' because each helper opens its own connection.
                While reader.Read

                    sClient = reader("Client").ToString()
                    Debug_Trace("709 - ScheduleEmail sClient : " & sClient)

                    sEmailCode = reader("email_code").ToString()
                    Debug_Trace("710 - ScheduleEmail sProcedure : " & sEmailCode)

                    ' An empty export folder makes ExportGeneric fall back to the registry data
                    ' path plus \EXPORT.
                    sExportFolder = GetClientParameterValue(sClient, "", "CLIENT_INTERFACE", "FTP_EXPORT")
                    Debug_Trace("711 - ScheduleEmail ExportFolder : " & sExportFolder)

                    ' Produces text SQL such as "rpt_stock N'ABC'". It is the procedure name from
                    ' get_report_procedure followed by the quoted client literal from FormatField.
                    Dim sProcedure As String = Get_Report_Procedure("PROCEDURE", sEmailCode) & FormatField(sClient, "C")
                    Debug_Trace("712 - ScheduleEmail Get_Report_Procedure : " & sProcedure)

                    ' The 3-second pause means two due rows handled back to back get timestamps at
                    ' least three seconds apart, so their file names differ even when they share
                    ' an email code.
                    System.Threading.Thread.Sleep(3000)
                    ' For email code "STOCK REPORT" the name becomes "STOCK_REPORT_" plus
                    ' yyyyMMddHHmmss, with spaces replaced by underscores. ExportGeneric then adds
                    ' ".CSV".
                    sFile = Replace(sEmailCode & "_" & Format(Now, "yyyyMMddHHmmss"), " ", "_")

                    Debug_Trace("713 - ScheduleEmail sFile : " & sFile)

                    bResult = ExportGeneric(sProcedure, sFile, True, sExportFolder)

                    If bResult = True Then
                        ToEmailAddress = GetClient_Data(sClient, "email")
                        EmailSubject = sEmailCode
                        EmailBodyOfMessage = sEmailCode & " as at " & Now() & vbCrLf & vbCrLf
                        EmailBodyOfMessage = EmailBodyOfMessage & "Send From : " & Read_Configuration("COMPANY")

                        ' The address field must at least contain "@"; anything else is skipped
                        ' silently.
                        If InStr(ToEmailAddress, "@") > 0 Then
                            Debug_Trace("714 - ScheduleEmail SMTPEmailSend - BEFORE")
                            ' FullPathofAttachmentFile was just set by the successful
                            ' ExportGeneric call above.
                            If SMTPEmailSend(ToEmailAddress, EmailSubject, EmailBodyOfMessage, FullPathofAttachmentFile) Then
                                Debug_Trace("715 - ScheduleEmail SMTPEmailSend - AFTER")
                                EmailScheduleNextDue(sClient, sEmailCode)
                                Debug_Trace("716 - ScheduleEmail EmailScheduleNextDue - AFTER")
                                AppLogUpdate(Err.Number, "AUTOEMAIL", sFile, Left(ToEmailAddress, 128))
                            End If
                        End If
                    End If
                End While
            Else
                ' Exiting inside the Try still runs the Finally, which closes the reader and
                ' connection.
                Exit Sub
            End If
        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION occurs in ScheduleEmail :" & ex.Message)
        Finally
            If Not (reader Is Nothing) Then reader.Close()
            connection.Close()

        End Try

    End Sub
    Public Function GetWMSUserEmail(ByVal UserID As String) As String

        Dim result As String = ""

        ' In this and the other lookup helpers, Open is outside the Try, so a connection failure
        ' is thrown to the caller instead of being logged here.
        Dim connection As SqlConnection = New SqlConnection(ConnectionString)
        If connection.State = ConnectionState.Closed Then connection.Open()
        Dim cmd As SqlCommand = New SqlCommand("employee_master_field_get", connection)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@company", "")
        cmd.Parameters.AddWithValue("@employee_code", sUserID)
        cmd.CommandTimeout = SQLCmd_CommandTimeout

        Dim reader As SqlDataReader = Nothing
        Try
            reader = cmd.ExecuteReader()
            If reader.HasRows Then
                While reader.Read
                    result = reader("email").ToString()
                End While
            End If
        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION occurs reading GetWMSUserEmail :" & ex.Message)
        Finally
            If Not (reader Is Nothing) Then reader.Close()
            connection.Close()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Returns the UserName column from the last row of get_user_profile, or "" when there is no
    ''' row or the query fails.
    ''' </summary>
    Public Function GetWMSUserName(ByVal UserID As String) As String

        Dim result As String = ""

        Dim connection As SqlConnection = New SqlConnection(ConnectionString)
        If connection.State = ConnectionState.Closed Then connection.Open()
        Dim cmd As SqlCommand = New SqlCommand("get_user_profile", connection)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@userid", sUserID)
        cmd.CommandTimeout = SQLCmd_CommandTimeout

        Dim reader As SqlDataReader = Nothing
        Try
            reader = cmd.ExecuteReader()
            If reader.HasRows Then
                While reader.Read
                    result = reader("UserName").ToString()
                End While
            End If
        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION occurs reading GetWMSUserName :" & ex.Message)
        Finally
            If Not (reader Is Nothing) Then reader.Close()
            connection.Close()
        End Try

        Return result

    End Function
    ''' <summary>
    ''' Returns the email column from the last row of email_address_get for the client, customer and
    ''' parameter code, or "". UploadMsg calls it with code "UPLOAD_MSG".
    ''' </summary>
    Public Function EmailAddress(ByVal Client As String, Optional ByVal Customer As String = "", Optional ByVal sKey As String = "") As String

        Dim result As String = ""

        Dim connection As SqlConnection = New SqlConnection(ConnectionString)
        If connection.State = ConnectionState.Closed Then connection.Open()
        Dim cmd As SqlCommand = New SqlCommand("email_address_get", connection)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@client", Client)
        cmd.Parameters.AddWithValue("@customer", Customer)
        cmd.Parameters.AddWithValue("@param_code", sKey)
        cmd.CommandTimeout = SQLCmd_CommandTimeout

        Dim reader As SqlDataReader = Nothing
        Try
            reader = cmd.ExecuteReader()
            If reader.HasRows Then
                While reader.Read
                    result = reader("email").ToString()
                End While
            End If
        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION occurs reading EmailAddress :" & ex.Message)
        Finally
            If Not (reader Is Nothing) Then reader.Close()
            connection.Close()
        End Try

        Return result

    End Function


    ''' <summary>
    ''' Has no declared return type, so it returns Object. The value is the Description of the last
    ''' row from get_warehouse, or "".
    ''' </summary>
    Public Function GetWarehouseName(ByVal Warehouse As String)

        Dim result As Object = ""

        Dim connection As SqlConnection = New SqlConnection(ConnectionString)
        If connection.State = ConnectionState.Closed Then connection.Open()
        Dim cmd As SqlCommand = New SqlCommand("get_warehouse", connection)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@warehouse", Warehouse)
        cmd.CommandTimeout = SQLCmd_CommandTimeout

        Dim reader As SqlDataReader = Nothing
        Try
            reader = cmd.ExecuteReader()
            If reader.HasRows Then
                While reader.Read
                    result = reader("Description").ToString()
                End While
            End If
        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION occurs reading GetWarehouseName :" & ex.Message)
        Finally
            If Not (reader Is Nothing) Then reader.Close()
            connection.Close()
        End Try

        Return result

    End Function
    Public Function GetClientWhse(ByVal Client As String) As String

        Dim result As String = ""

        Dim connection As SqlConnection = New SqlConnection(ConnectionString)
        If connection.State = ConnectionState.Closed Then connection.Open()
        Dim cmd As SqlCommand = New SqlCommand("warehouse_client_get", connection)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@warehouse", Client)
        cmd.CommandTimeout = SQLCmd_CommandTimeout

        Dim reader As SqlDataReader = Nothing
        Try
            reader = cmd.ExecuteReader()
            If reader.HasRows Then
                While reader.Read
                    result = reader("Warehouse").ToString()
                End While
            End If
        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION occurs reading GetClientWhse :" & ex.Message)
        Finally
            If Not (reader Is Nothing) Then reader.Close()
            connection.Close()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Writes one row to the application log through ins_application_log. An execute failure is
    ''' logged and swallowed, but a failure to open the connection is thrown to the caller.
    ''' </summary>
    Public Sub AppLogUpdate(ByVal iErr As Long, ByVal sFunction As String, ByVal sMessage1 As String, ByVal sMessage2 As String)

        Dim connection As SqlConnection = New SqlConnection(ConnectionString)
        If connection.State = ConnectionState.Closed Then connection.Open()

        Dim cmd As SqlCommand = New SqlCommand("ins_application_log", connection)
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.AddWithValue("@userid", sUserID)
        cmd.Parameters.AddWithValue("@error", iErr)
        cmd.Parameters.AddWithValue("@activity", sFunction)
        cmd.Parameters.AddWithValue("@msg", sMessage1)
        cmd.Parameters.AddWithValue("@msg2", sMessage2)

        cmd.CommandTimeout = SQLCmd_CommandTimeout

        Try
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION occurs in AppLogUpdate :" & ex.Message)

        End Try
        connection.Close()


    End Sub

    ''' <summary>
    ''' Every failure is logged and swallowed; the result is True only once the server took the mail.
    ''' Where_at records the last stage reached, and the outer log line shows it.
    ''' </summary>
    Public Function SendEmailSMTP(ByVal MailServerName As String, ByVal FromName As String, ByVal FromEmailAddress As String, ByVal ToName As String, ByVal ToEmailAddress As String, ByVal EmailSubject As String, ByVal EmailBodyOfMessage As String, Optional ByVal EmailAttach As String = "") As Boolean

        Dim Where_at As String = ""
        Dim message As MailMessage = Nothing

        Try
            Dim Port As String
            Dim Login As String
            Dim PassWord As String
            Dim P As Long


            ' A blank port setting means 25. Val turns "587" into 587.
            Port = Read_Configuration("EMAIL_SMTP_PORT")
            If Port = "" Then Port = "25"
            Debug_Trace("SendEmailSMTP : 1")

            P = Val(Port)

            Login = Read_Configuration("SMTP_LOGIN_ID")
            PassWord = Read_Configuration("SMTP_LOGIN_PW")
            Debug_Trace("SendEmailSMTP : 2")

            ' A blank sender address is replaced by the configured sender name and address.
            If Trim(FromEmailAddress) = "" Then
                FromName = Read_Configuration("EMAIL_SENDER_NAME")
                FromEmailAddress = Read_Configuration("EMAIL_SENDER_EMAILADDRESS")
            End If
            Debug_Trace("SendEmailSMTP : 3")

            ' MailAddress throws on a malformed address, and the outer Catch logs that with the
            ' stage reached.
            Dim sender As MailAddress = New MailAddress(FromEmailAddress, FromName)
            Debug_Trace("SendEmailSMTP : 4")
            Where_at = "41"

            message = New MailMessage
            Where_at = "42"
            With message
                .Body = EmailBodyOfMessage
                .Subject = EmailSubject
                .From = sender

                ' Each existing path in the ";" list is attached and copied to a SEND folder
                ' beside it. Missing paths are logged and skipped, and the mail is still sent
                ' without them.
                If EmailAttach <> "" Then
                    Dim FileList As String() = EmailAttach.Split(";"c)
                    Dim FilePath As String

                    For Each FilePath In FileList
                        If FilePath <> "" Then
                            If My.Computer.FileSystem.FileExists(FilePath) Then
                                .Attachments.Add(New System.Net.Mail.Attachment(FilePath))
                                Call SaveCopyToSendFolder(FilePath)
                                Where_at = "43"
                            Else
                                Debug_Trace("XXX FILE NOT ATTACHED. FILE PATH ERROR : " & FilePath)

                            End If
                        End If

                    Next

                End If
                Where_at = "44"
                ' Recipients are split on ";" and empty entries are skipped, so "a@x;b@y;" adds
                ' two addresses.
                If ToEmailAddress <> "" Then
                    Dim EmailList As String() = ToEmailAddress.Split(";"c)
                    Dim EachEmail As String
                    For Each EachEmail In EmailList
                        Where_at = "45"
                        If EachEmail <> "" Then
                            .To.Add(New MailAddress(EachEmail))
                            Debug_Trace("EACH ToEmailAddress : " & EachEmail)
                        End If

                        Where_at = "46"
                    Next


                End If

            End With


            Where_at = "47"
            Dim basicAuth As System.Net.NetworkCredential = New System.Net.NetworkCredential(Login, PassWord)

            Where_at = "48"
            Dim mailClient As New SmtpClient
            Where_at = "49"
            With mailClient
                .Host = MailServerName
                ' SmtpClient already defaults to port 25, so the port is only set for other
                ' values.
                If P <> 25 Then .Port = P
                .UseDefaultCredentials = False
                .Credentials = basicAuth
                Where_at = "50"
                Try

                    ' After a successful send the thread waits five seconds before reporting True.
                    .Send(message)
                    System.Threading.Thread.Sleep(5000)
                    Debug_Trace("***** Send success! *****")
                    SendEmailSMTP = True
                Catch ex As Exception
                    Debug_Trace("XXX EXCEPTION occurs in MailServerName :" & ex.Message)
                Finally
                    ' Disposing the message releases the open attachment files, whether or not the
                    ' send succeeded.
                    message.Dispose()
                End Try

            End With
        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION occurs in SendEmailSMTP :" & Where_at & " > " & ex.Message)
            ' A failure before the send still releases the attachment files.
            If Not (message Is Nothing) Then message.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Copies a file into a SEND subfolder beside it. The copy does not overwrite, so if a.csv is
    ''' already there the new copy goes to the first free a.csv_backupN, counting from 1. A failure
    ''' to create the folder is logged, and the copy is still attempted.
    ''' </summary>
    Public Sub SaveCopyToSendFolder(ByVal sFile As String)

        Try
            Dim FileName As String, FilePath As String
            Dim NewPath As String

            FileName = My.Computer.FileSystem.GetName(sFile)
            FilePath = My.Computer.FileSystem.GetParentPath(sFile)
            NewPath = FilePath & "\SEND"

            Try
                If Not My.Computer.FileSystem.DirectoryExists(NewPath) Then
                    My.Computer.FileSystem.CreateDirectory(NewPath)

                End If
            Catch ex As Exception
                Debug_Trace("XXX EXCEPTION occurs in SaveCopyToSendFolder :" & ex.Message)


            End Try


            Try
                My.Computer.FileSystem.CopyFile(sFile, NewPath & "\" & FileName)

            Catch ex As Exception

                Dim tmpDestfile As String = NewPath & "\" & FileName
                Dim FileExists As Boolean
                If My.Computer.FileSystem.FileExists(tmpDestfile) Then
                    ' Create a new filename:
                    Dim BackupNumber As Integer = 1
                    Dim NewFile As String
                    Do
                        NewFile = tmpDestfile & "_backup" & Format(BackupNumber)
                        FileExists = My.Computer.FileSystem.FileExists(NewFile)
                        If FileExists Then
                            BackupNumber += 1
                        End If
                    Loop While FileExists = True
                    My.Computer.FileSystem.CopyFile(sFile, NewFile)
                End If

            End Try

        Catch ex As Exception
            Debug_Trace("XXX 2nd EXCEPTION occurs in SaveCopyToSendFolder :" & ex.Message)

        End Try

    End Sub


    ''' <summary>
    ''' Returns the default when get_system_config has no row or fails; otherwise it returns the
    ''' last row's cfg_value as text. The default's type then decides the conversion. A "" default
    ''' leaves text, a default of 0 turns "15" into 15 and "abc" into 0 through Val, and a Date
    ''' default turns blank into Now. The conversion is applied to the default too when nothing was
    ''' read.
    ''' </summary>
    Public Function Read_Configuration(ByVal sCode As String, Optional ByVal vDefaultValue As Object = "") As Object

        Read_Configuration = vDefaultValue

        Dim connection As SqlConnection = New SqlConnection(ConnectionString)
        If connection.State = ConnectionState.Closed Then connection.Open()
        Dim cmd As SqlCommand = New SqlCommand("get_system_config", connection)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@cfg_code", sCode)
        cmd.CommandTimeout = SQLCmd_CommandTimeout

        Dim reader As SqlDataReader = Nothing
        Try
            reader = cmd.ExecuteReader()
            If reader.HasRows Then
                While reader.Read
                    Read_Configuration = reader("cfg_value").ToString()
                End While
            End If
        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION occurs reading Read_Configuration :" & ex.Message)
        Finally
            If Not (reader Is Nothing) Then reader.Close()
            connection.Close()

        End Try

        Select Case VarType(vDefaultValue)
            Case VariantType.Integer
                Read_Configuration = CInt(Val(Read_Configuration))
            Case VariantType.Long
                Read_Configuration = CLng(Val(Read_Configuration))
            Case VariantType.Double
                Read_Configuration = CDbl(Val(Read_Configuration))
            Case VariantType.Single
                Read_Configuration = CSng(Val(Read_Configuration))
            Case VariantType.Date
                If Read_Configuration = "" Then
                    Read_Configuration = Now
                End If
                Read_Configuration = CDate(Read_Configuration)
        End Select


    End Function

    ''' <summary>
    ''' Asks sql_parameter_count whether the named procedure is valid and how many parameters it
    ''' declares. It returns True only when the answer is "Y" and the count equals ParamCount. No
    ''' row, or a failed query, leaves sql_valid False, so the result is False.
    ''' </summary>
    Public Function SQLParamCheck(ByVal SQLstatement As String, ByVal ParamCount As Integer) As Boolean

        SQLParamCheck = False

        Dim sql_valid As Boolean
        Dim param_count As Integer

        Dim connection As SqlConnection = New SqlConnection(ConnectionString)
        If connection.State = ConnectionState.Closed Then connection.Open()
        Dim cmd As SqlCommand = New SqlCommand("sql_parameter_count", connection)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@sql", SQLstatement)
        cmd.CommandTimeout = SQLCmd_CommandTimeout

        Dim reader As SqlDataReader = Nothing
        Try
            reader = cmd.ExecuteReader()
            If reader.HasRows Then
                While reader.Read
                    sql_valid = (reader("sql_valid").ToString() = "Y")
                    param_count = reader("param_count").ToString()

                End While
            End If
        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION occurs in SQLParamCheck :" & ex.Message)
        Finally
            If Not (reader Is Nothing) Then reader.Close()
            connection.Close()
        End Try

        If sql_valid = False Then
            Return sql_valid
        End If

        Return ParamCount = param_count

    End Function

    ''' <summary>
    ''' Builds a T-SQL literal for text embedded in SQL. Nothing gives "NULL", or "" for type
    ''' PALLET. For type "C", a non-blank value becomes a Unicode literal with a leading space, so
    ''' "ABC " becomes " N'ABC'". Apostrophes are replaced with "^" first, so "O'Neil" becomes "
    ''' N'O^Neil'". Blank text, a leading NUL character, or any other type such as "N" gives NULL.
    ''' </summary>
    Public Function FormatField(ByVal InTextStr As Object, ByVal InFormatType As String) As String

        Dim result As String
        result = "NULL"
        ' Only the first 10 characters of the type are compared, after upper-casing and trimming.
        Dim InType As String = UCase(Trim(Left$(InFormatType, 10)))
        If InTextStr Is Nothing Then
            If InType = "PALLET" Then
                Return ""
            Else
                Return result
            End If
        Else
            Dim InText As String
            InText = Replace(CStr(InTextStr), "'", "^")

            If Trim(InText) <> "" Then
                Select Case InType
                    Case "C"
                        If Asc(Left(InText, 1)) = 0 Then
                            result = "null"
                        Else
                            result = " N" & SGLQ & Right(Replace_Quotes(InText), Len(InText)) & SGLQ
                        End If

                    Case "N"

                End Select
            End If
        End If

        Return result

    End Function

    ''' <summary>
    ''' Trims the text and doubles every single quote, so "it's" becomes "it''s". The result can be
    ''' placed safely between quote marks inside a T-SQL literal.
    ''' </summary>
    Public Function Replace_Quotes(ByVal TextStr As String) As String
        Dim I As Long
        Dim s As String = ""
        TextStr = Trim(TextStr)
        For I = 1 To Len(TextStr)
            If Mid(TextStr, I, 1) = SGLQ Then
                s = s & SGLQ
            End If
            s = s & Mid(TextStr, I, 1)
        Next I
        Replace_Quotes = s
    End Function


    ''' <summary>
    ''' Returns param_value from the last row of client_parameter_tbl_get, or "" when there is none.
    ''' The value is returned through the function name.
    ''' </summary>
    Public Function GetClientParameterValue(ByVal Client As String, ByVal Customer As String, ByVal Reference As String, ByVal ParamCode As String) As String

        GetClientParameterValue = ""
        Dim connection As SqlConnection = New SqlConnection(ConnectionString)
        If connection.State = ConnectionState.Closed Then connection.Open()
        Dim cmd As SqlCommand = New SqlCommand("client_parameter_tbl_get", connection)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@client", Client)
        cmd.Parameters.AddWithValue("@customer", Customer)
        cmd.Parameters.AddWithValue("@reference", Reference)
        cmd.Parameters.AddWithValue("@param_code", ParamCode)
        cmd.CommandTimeout = SQLCmd_CommandTimeout

        Dim reader As SqlDataReader = Nothing
        Try
            reader = cmd.ExecuteReader()
            If reader.HasRows Then
                While reader.Read
                    GetClientParameterValue = reader("param_value").ToString()
                End While
            End If
        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION occurs in GetClientParameterValue :" & ex.Message)

        Finally
            If Not (reader Is Nothing) Then reader.Close()
            connection.Close()
        End Try

    End Function


    ''' <summary>
    ''' Looks up the procedure or report name for a type and code and returns the last row's
    ''' ref_name. A blank result is logged. The caller still appends the client literal, so the SQL
    ''' text then starts with a bare literal.
    ''' </summary>
    Public Function Get_Report_Procedure(ByVal sType As String, ByVal sRefCode As String) As String

        Get_Report_Procedure = ""

        Dim connection As SqlConnection = New SqlConnection(ConnectionString)
        If connection.State = ConnectionState.Closed Then connection.Open()
        Dim cmd As SqlCommand = New SqlCommand("get_report_procedure", connection)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@type", sType)
        cmd.Parameters.AddWithValue("@ref_code", sRefCode)
        cmd.CommandTimeout = SQLCmd_CommandTimeout

        Dim reader As SqlDataReader = Nothing
        Try
            reader = cmd.ExecuteReader()
            If reader.HasRows Then
                While reader.Read
                    Get_Report_Procedure = reader("ref_name").ToString()
                End While
            End If
        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION occurs in get_report_procedure :" & ex.Message)
        Finally
            If Not (reader Is Nothing) Then reader.Close()
            connection.Close()
        End Try

        If Trim(Get_Report_Procedure) = "" Then
            Debug_Trace("XXX ERROR - Invalid Report / Procedure. Please contact vendor giving the code - " & sType & " " & sRefCode)
        End If

    End Function


    ''' <summary>
    ''' Runs sSQL as text and writes the rows to a file in the export folder. It returns True only
    ''' when at least one data row was written. A query with no rows writes no file, leaves
    ''' FullPathofAttachmentFile unchanged and returns False. Names ending in .XLS go to Excel and
    ''' all others to Export_Common.
    ''' </summary>
    Public Function ExportGeneric(ByVal sSQL As String, ByVal sFileName As String, Optional ByVal bHeader As Boolean = False, Optional ByVal sDataDirExport As String = "") As Boolean

        Dim result As Long

        Dim Ext As String
        Dim File As String
        Dim Connection As SqlConnection
        Dim Command As SqlCommand
        Dim reader As SqlDataReader

        Dim DataPath As String
        Dim RegistryKey As String


        Dim Ext2 As String
        ' Known extensions are kept in any letter case; anything else gets ".CSV", so "STOCK_X"
        ' becomes "STOCK_X.CSV".
        Ext2 = UCase(Right(sFileName, 4))
        Select Case Ext2
            Case ".XLS", ".CSV", ".TXT", ".TAB", ".INI"
                sFileName = sFileName
            Case Else
                sFileName = sFileName & ".CSV"
        End Select

        ' Need to specify the file name only:
        Ext = Right(sFileName, 4)
        ' Reduces the name to the bare file name plus the extension taken above.
        File = IO.Path.GetFileNameWithoutExtension(sFileName)
        File = File & Ext

        ' With no folder given, the folder is the registry "Data" path plus \EXPORT.
        If Trim(sDataDirExport) = "" Then
            RegistryKey = "HKEY_LOCAL_MACHINE\SOFTWARE\CysaZo Solutions" & "\" & WMSRegistryKey & "\" & "Application Paths"
            DataPath = My.Computer.Registry.GetValue(RegistryKey, "Data", Nothing)

            sDataDirExport = DataPath & "\EXPORT"

        End If
        Debug_Trace("890 sDataDirExport :" & sDataDirExport)

        ' Creating the folder is outside the Try, so a failure here is thrown to the caller.
        If Not My.Computer.FileSystem.DirectoryExists(sDataDirExport) Then
            My.Computer.FileSystem.CreateDirectory(sDataDirExport)
        End If

        ' A name without a drive letter at position 2 is placed in the export folder, so "a.csv"
        ' becomes "<folder>\a.csv". A name like "C:\out\a.csv" keeps its own path.
        If Mid(sFileName, 2, 1) <> ":" Then
            sFileName = My.Computer.FileSystem.CombinePath(sDataDirExport, File)
        End If

        Connection = New SqlConnection(ConnectionString)
        If Connection.State = ConnectionState.Closed Then
            Connection.Open()
        End If

        Command = New SqlCommand(sSQL, Connection)
        Command.CommandType = CommandType.Text
        Command.CommandTimeout = SQLCmd_CommandTimeout
        reader = Nothing

        Try
            Debug_Trace("891 Before SQL :" & sSQL)

            reader = Command.ExecuteReader()

            Debug_Trace("892 After SQL :" & sSQL)
            Debug_Trace("893 reader.HasRows : " & reader.HasRows)

            If reader.HasRows Then
                FullPathofAttachmentFile = sFileName
                If UCase(Right(sFileName, 3)) = "XLS" Then
                    result = Export_EXCEL(reader, sFileName)
                Else
                    result = Export_Common(reader, sFileName, bHeader)
                End If
            End If
        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION occurs in ExportGeneric :" & ex.Message)
        Finally

            If Not (reader Is Nothing) Then reader.Close()
            Connection.Close()
        End Try

        ' Export_Common returns the count of data rows, with the header not counted. Export_EXCEL
        ' returns -1 when Excel cannot be started. Either way, a value of 0 or less means False.
        Return result > 0

    End Function

    ' Exports data to a file in Excel format, and returns the # of records.
    ' Returns -1 if Excel/Excel.Application/Excel.Workbook is not open
    Public Function Export_EXCEL(ByVal RS As SqlClient.SqlDataReader, ByVal fileName As String) As Long
        ' With On Error Resume Next, every failing statement after this point is skipped and
        ' execution goes on with the next one. Only the CreateObject failure is checked.
        On Error Resume Next

        Dim XLApp As Object
        Dim XLBook As Object
        Dim XLSheet As Object

        Dim iResult As Long
        Dim iExcelVersion As Long

        Dim RSArray As Object
        Dim iRecCount As Long
        Dim iRecPos As Long
        Dim iFieldPos As Long
        Dim iRSfields As Long
        Dim x As Object
        Dim vntExcel As Object

        ' Excel is driven late-bound through COM, so it must be installed for the account the
        ' service runs as.
        XLApp = CreateObject("Excel.Application")
        If Err.Number Then
            Export_EXCEL = -1
            Exit Function
        End If

        XLApp.ScreenUpdating = False

        XLBook = XLApp.Workbooks.Add
        iExcelVersion = Val(XLApp.version)

        If iExcelVersion >= 8 Then
            XLSheet = XLApp.ActiveSheet
        End If

        'Initialize the headers:
        RSArray = RS.GetValue(1)
        iRSfields = UBound(RSArray) + 1

        iResult = 1
        ' The first sheet row gets the column names in bold 9-point Arial.
        For iFieldPos = 1 To iRSfields
            vntExcel = XLSheet.cells(iResult, iFieldPos)
            vntExcel.value = RS.GetName(iFieldPos - 1)
            With vntExcel.Font
                .Name = "Arial"
                .Bold = True
                .Size = 9
            End With

        Next iFieldPos

        Do While RS.Read
            RSArray = RS.GetValue(50)
            iRecCount = UBound(RSArray, 2) + 1

            For iRecPos = 1 To iRecCount
                iResult = iResult + 1
                For iFieldPos = 1 To iRSfields

                    x = RSArray(iFieldPos - 1, iRecPos - 1)


                    If Len(x) > 0 Then
                        vntExcel = XLSheet.cells(iResult, iFieldPos)
                        vntExcel.value = x
                    End If
                Next iFieldPos

            Next iRecPos

        Loop

        ' get the columns of interest to "fill" all values and new attributes. 

        XLSheet.Range(XLSheet.cells(1, 1), _
             XLSheet.cells(1, 1).CurrentRegion).EntireColumn.AutoFit

        ' Any existing file is deleted so that SaveAs does not run into it.
        If FileIO.FileSystem.FileExists(fileName) = True Then
            FileIO.FileSystem.DeleteFile(fileName)
        End If

        XLSheet.SaveAs(fileName)

        XLSheet.Close()
        XLApp.Close(SaveChanges:=True)
        XLApp.Quit()

        XLSheet = Nothing
        XLApp = Nothing

        Return iResult

    End Function

    ''' <summary>
    ''' Appends the rows to fileName and returns how many data rows were written. The format is
    ''' chosen by the last three letters. TXT joins fields with no separator, TAB follows each field
    ''' with a tab (including the last one), and anything else writes comma-separated fields wrapped
    ''' in double quotes. The file is opened in append mode, so existing content is kept. If it
    ''' cannot be opened, the error is logged and nothing is written.
    ''' </summary>
    Public Function Export_Common(ByVal RS As SqlClient.SqlDataReader, ByVal fileName As String, Optional ByVal bHeader As Boolean = False) As Long

        Dim s As String = ""
        Dim ilast As Integer
        Dim iFieldCount As Integer
        Dim iResult As Long
        Dim sExt As String

        iResult = 0

        ilast = RS.FieldCount - 1
        sExt = UCase(Right(fileName, 3))

        Dim fs As StreamWriter
        Try
            Debug_Trace("893B - fileexist -- " & My.Computer.FileSystem.FileExists(fileName))

            fs = My.Computer.FileSystem.OpenTextFileWriter(fileName, True)

        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION occurs in Export_Common :" & ex.Message)
            Return -Err.Number

        End Try


        ' The upper-cased header line is written only when the caller asks for it and the result
        ' has more than one column.
        If ilast > 0 Then
            If bHeader = True Then
                For iFieldCount = 0 To ilast

                    Dim sField As String = RS.GetName(iFieldCount)
                    Select Case sExt
                        Case "TXT"
                            s = s & sField

                        Case "TAB"
                            s = s & sField & vbTab

                        Case Else
                            s = s & Adjust_Double_Quote(sField)
                            If iFieldCount < ilast Then s = s & ","

                    End Select
                Next

                fs.WriteLine(UCase(s))
            End If
        End If

        While RS.Read

            s = ""
            iResult = iResult + 1

            ' With a single column, iFieldCount is still 0, so each line is that column's plain
            ' text without quotes.
            If ilast > 0 Then
                For iFieldCount = 0 To ilast

                    Dim sField As Object = RS.GetValue(iFieldCount)

                    Select Case sExt
                        Case "TXT"
                            s = s & sField.ToString()

                        Case "TAB"
                            s = s & sField.ToString() & vbTab

                        Case Else
                            s = s & Adjust_Double_Quote(sField.ToString() & "")
                            If iFieldCount < ilast Then s = s & ","

                    End Select
                Next
            Else
                s = RS.GetValue(iFieldCount).ToString() & ""

            End If
            fs.WriteLine(s)

        End While

        fs.Close()
        Return iResult

    End Function

    ''' <summary>
    ''' Wraps the text in double quotes and turns each embedded double quote into two single quotes.
    ''' For example, He said "hi" becomes "He said ''hi''".
    ''' </summary>
    Public Function Adjust_Double_Quote(ByVal InputText As String) As String

        Adjust_Double_Quote = Chr(34) & Replace(InputText, Chr(34), "''") & Chr(34)

    End Function

    ''' <summary>
    ''' Returns one field of the client master as text, or "" for an empty client code. A blank
    ''' field name means client_name. For client "ABC" and field "email", the SQL text is
    ''' "client_master_field_get  N'ABC', 'email' ", with any quotes in the field name doubled.
    ''' </summary>
    Public Function GetClient_Data(ByVal Client As String, Optional ByVal fieldName As String = "") As String

        Dim connection As SqlConnection
        Dim sSQL As String
        Dim cmd As SqlCommand

        Dim reader As SqlDataReader

        GetClient_Data = ""

        If Client = "" Then
            Exit Function
        End If

        If Trim(fieldName) = "" Then
            fieldName = "client_name"
        End If

        sSQL = "client_master_field_get " & FormatField(Client, "C") & ", '" & Replace(fieldName, "'", "''") & "' "
        connection = New SqlConnection(ConnectionString)
        If connection.State = ConnectionState.Closed Then
            connection.Open()
        End If
        cmd = New SqlCommand(sSQL, connection)
        cmd.CommandType = CommandType.Text
        cmd.CommandTimeout = SQLCmd_CommandTimeout


        reader = Nothing
        Try
            reader = cmd.ExecuteReader()

            If reader.HasRows Then
                While reader.Read
                    GetClient_Data = reader("data_string").ToString()
                End While
            End If
        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION occurs in GetClient_Data :" & ex.Message)

        Finally
            If Not (reader Is Nothing) Then reader.Close()
            connection.Close()
        End Try

    End Function

    ''' <summary>
    ''' The sender is always the configured one. Returns False when the server, the configured
    ''' sender address or the recipient is blank, or when SendEmailSMTP reports that the mail did not
    ''' go out.
    ''' </summary>
    Public Function SMTPEmailSend(ByVal ToEmailAddress As String, ByVal EmailSubject As String, ByVal EmailBodyOfMessage As String, Optional ByVal EmailAttachment As String = "") As Boolean
        Try
            SMTPEmailSend = False

            ' Both settings default to "", so a missing configuration reaches the blank checks
            ' below. A database failure inside Read_Configuration is caught here and gives False.
            Dim FromName As String = Read_Configuration("EMAIL_SENDER_NAME")
            Dim FromEmailAddress As String = Read_Configuration("EMAIL_SENDER_EMAILADDRESS")

            If Trim(gSMTPserver) = "" Then Exit Function
            If Trim(FromEmailAddress) = "" Then Exit Function
            If Trim(ToEmailAddress) = "" Then Exit Function

            If Not SendEmailSMTP(gSMTPserver, FromName, FromEmailAddress, ToEmailAddress, ToEmailAddress, EmailSubject, EmailBodyOfMessage, EmailAttachment) Then Exit Function
            SMTPEmailSend = True

        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION occurs in SMTPEmailSend :" & ex.Message)

        End Try

    End Function

    ''' <summary>
    ''' Advances the schedule for one client and email code through email_schedule_next_due_update.
    ''' ScheduleEmail calls it only after a successful send. An execute failure is logged and
    ''' swallowed, but a failure to open the connection is thrown to the caller.
    ''' </summary>
    Public Sub EmailScheduleNextDue(ByVal sClient As String, ByVal sEmailCode As String)

        Dim connection As SqlConnection = New SqlConnection(ConnectionString)
        If connection.State = ConnectionState.Closed Then connection.Open()
        Dim cmd As SqlCommand = New SqlCommand("email_schedule_next_due_update", connection)
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.AddWithValue("@client", sClient)
        cmd.Parameters.AddWithValue("@email_code", sEmailCode)

        cmd.Parameters.AddWithValue("@maker", sUserID)

        cmd.CommandTimeout = SQLCmd_CommandTimeout

        Try
            cmd.ExecuteNonQuery()

        Catch ex As Exception
            Debug_Trace("XXX EXCEPTION occurs in email_schedule_next_due_update :" & ex.Message)

        End Try
        connection.Close()

    End Sub

End Class
