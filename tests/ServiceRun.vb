' Test helper: runs the built service under mono-service against the stand-ins that stubs/start.sh
' started, with its own registry, temp and Data folders; seeds and reads the WMS database through
' Npgsql and reads the mails from the mail sink's Maildir.
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Npgsql
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class ServiceRun
    Implements IDisposable

    Private Shared ReadOnly Top As String = Path.GetFullPath(Path.Combine(AppContext.BaseDirectory, "..", "..", "..", ".."))
    Private Shared ReadOnly MailFolder As String = Path.Combine(Top, "run", "mail", "new")
    Private Const ConnectionString As String = "Host=127.0.0.1;Username=wms;Password=wms;Database=wms"
    Private Shared ReadOnly TdsPort As String = If(Environment.GetEnvironmentVariable("WMS_TDS_PORT"), "1433")

    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory("aeservernet").FullName
    Public ReadOnly DataFolder As String = Path.Combine(Folder, "data")
    Private ReadOnly SavedConfig As New Dictionary(Of String, Object)
    Private Service As Process

    ''' <summary>
    ''' Empties the WMS tables and the Maildir, sets INTERVAL_EMAIL (the settings are put back on
    ''' Dispose) and writes the registry values, the Description only when WithDescription.
    ''' </summary>
    Public Sub New(Optional ByVal IntervalSeconds As Integer = 2, Optional ByVal WithDescription As Boolean = True)
        Db("TRUNCATE client_master, client_parameter, email_address, email_schedule, report_procedure, email_queue, " &
           "interface_upload_msg, user_profile, warehouse, warehouse_client, application_log, stock_balance, order_line RESTART IDENTITY")
        Using Connection As New NpgsqlConnection(ConnectionString)
            Connection.Open()
            Using Reader = New NpgsqlCommand("SELECT cfg_code, cfg_value FROM system_config", Connection).ExecuteReader()
                While Reader.Read()
                    SavedConfig(Reader.GetString(0)) = Reader.GetValue(1)
                End While
            End Using
        End Using
        Db("UPDATE system_config SET cfg_value = $1 WHERE cfg_code = 'INTERVAL_EMAIL'", IntervalSeconds.ToString())
        For Each Mail As String In Directory.GetFiles(MailFolder)
            File.Delete(Mail)
        Next

        If WithDescription Then RegistryKey("SYSTEM\CurrentControlSet\Services\AEServerNET", "Description", "WMS")
        RegistryKey("SOFTWARE\CysaZo Solutions\WMS\Network Connection", "Application Database", "wms", "Database UID", "wms", "Server", "127.0.0.1," & TdsPort)
        RegistryKey("SOFTWARE\CysaZo Solutions\WMS\Application Paths", "Data", DataFolder)
    End Sub

    Private Sub RegistryKey(ByVal KeyPath As String, ByVal ParamArray NamesAndValues As String())
        Dim KeyFolder As String = Path.Combine(Folder, "registry", "LocalMachine", KeyPath.ToLowerInvariant().Replace("\", "/"))
        Directory.CreateDirectory(KeyFolder)
        Dim Values As New XElement("values")
        For i As Integer = 0 To NamesAndValues.Length - 1 Step 2
            Values.Add(New XElement("value", New XAttribute("name", NamesAndValues(i)), New XAttribute("type", "string"), NamesAndValues(i + 1)))
        Next
        Values.Save(Path.Combine(KeyFolder, "values.xml"))
    End Sub

    Public Sub Start()
        Dim Info As New ProcessStartInfo("mono-service", {"--no-daemon", "-l:" & LockFile, "-d:" & Folder, Path.Combine(Top, "src", "bin", "Debug", "net48", "AEServerNET.exe")})
        Info.Environment("temp") = Path.Combine(Folder, "temp")
        Info.Environment("MONO_IOMAP") = "all"
        Info.Environment("MONO_REGISTRY_PATH") = Path.Combine(Folder, "registry")
        Directory.CreateDirectory(Info.Environment("temp"))
        Service = Process.Start(Info)
    End Sub

    Private ReadOnly Property LockFile As String
        Get
            Return Path.Combine(Folder, "AEServerNET.lock")
        End Get
    End Property

    ''' <summary>
    ''' Stops the service as an operator does, with SIGTERM to the process in the lock file.
    ''' </summary>
    Public Sub [Stop]()
        Process.Start("kill", File.ReadAllText(LockFile).Trim()).WaitForExit()
        Assert.True(Service.WaitForExit(30000), "mono-service did not end")
    End Sub

    Public ReadOnly Property Exited As Boolean
        Get
            Return Service.HasExited
        End Get
    End Property

    ''' <summary>
    ''' The trace log (every day's file of this run's temp folder).
    ''' </summary>
    Public Function Trace() As String
        Dim Folder As String = Path.Combine(Me.Folder, "temp")
        Return String.Concat(Directory.GetFiles(Folder, "AEServerNET_*.txt").OrderBy(Function(f) f).Select(Function(f) File.ReadAllText(f)))
    End Function

    ''' <summary>
    ''' Waits until the trace holds Text Count times and returns the trace.
    ''' </summary>
    Public Function WaitFor(ByVal Text As String, Optional ByVal Count As Integer = 1, Optional ByVal Seconds As Integer = 90) As String
        Dim Deadline As DateTime = DateTime.Now.AddSeconds(Seconds)
        Do
            Dim Log As String = Trace()
            If Regex.Matches(Log, Regex.Escape(Text)).Count >= Count Then Return Log
            If DateTime.Now > Deadline Then Assert.Fail("Trace never showed " & Text & " " & Count & " time(s):" & vbLf & Log)
            Thread.Sleep(200)
        Loop
    End Function

    ''' <summary>
    ''' The established connections to the SQL Server stand-in's port, from /proc/net/tcp: those the
    ''' service holds, open or idle in its pool.
    ''' </summary>
    Public Shared Function DatabaseConnections() As Integer
        Dim Remote As String = ":" & Integer.Parse(TdsPort).ToString("X4")
        Return File.ReadLines("/proc/net/tcp").Select(Function(Line) Line.Split(" "c, StringSplitOptions.RemoveEmptyEntries)).
            Count(Function(Fields) Fields(2).EndsWith(Remote) AndAlso Fields(3) = "01")
    End Function

    Public Function Mails() As String()
        Return Directory.GetFiles(MailFolder).Select(Function(f) File.ReadAllText(f)).ToArray()
    End Function

    ''' <summary>
    ''' The decoded content of a mail's base64 attachment.
    ''' </summary>
    Public Shared Function Attachment(ByVal Mail As String, ByVal FileName As String) As Byte()
        Dim Part As Match = Regex.Match(Mail, "filename=" & Regex.Escape(FileName) & "\r?\n\r?\n([A-Za-z0-9+/=\r\n]+)")
        Assert.True(Part.Success, "No attachment " & FileName)
        Return Convert.FromBase64String(Part.Groups(1).Value)
    End Function

    Public Shared Sub Db(ByVal Sql As String, ByVal ParamArray Values As Object())
        Scalar(Sql, Values)
    End Sub

    Public Shared Function Scalar(ByVal Sql As String, ByVal ParamArray Values As Object()) As String
        Using Connection As New NpgsqlConnection(ConnectionString)
            Connection.Open()
            Using Command As New NpgsqlCommand(Sql, Connection)
                For Each Value As Object In Values
                    Command.Parameters.Add(New NpgsqlParameter With {.Value = If(Value, DBNull.Value)})
                Next
                Return Convert.ToString(Command.ExecuteScalar())
            End Using
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Service IsNot Nothing AndAlso Not Service.HasExited Then
            Service.Kill(True)
            Service.WaitForExit()
        End If
        For Each Setting In SavedConfig
            Db("UPDATE system_config SET cfg_value = $2 WHERE cfg_code = $1", Setting.Key, Setting.Value)
        Next
    End Sub

End Class
