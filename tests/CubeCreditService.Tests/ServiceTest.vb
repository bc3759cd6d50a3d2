<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test starts from the Cube and RightFax schemas with the base rows below, served by the SQL
''' Server stand-in on the port that the service's connection strings name, and with the global
''' settings loaded. Event log entries land as files under EventLog.
''' </summary>
Public MustInherit Class ServiceTest

    ''' <summary>
    ''' The folder is named with the process id so that concurrent test processes keep separate
    ''' event log folders. The database files live in a sibling folder named from it.
    ''' </summary>
    Protected Shared ReadOnly EventLog As String = Path.Combine(Path.GetTempPath(), "ccs-tests-" & Process.GetCurrentProcess().Id & "-eventlog")

    ''' <summary>
    ''' Resets every table the tests touch. It then seeds the global settings with RESTRICTED as the
    ''' inbound group code and LimitGroupCodes on, and company 1 at 0 of 0, which gives it level 0.
    ''' Company 1's Settings row holds every user, company and group template, so tests can add rows
    ''' without repeating them.
    ''' </summary>
    Private Const BaseRows As String = "
DELETE FROM Settings_Global; DELETE FROM Company; DELETE FROM UserData; DELETE FROM aspnet_Membership; DELETE FROM Settings;
DELETE FROM GroupCodeLimits; DELETE FROM ScheduledEmails; DELETE FROM SystemEmailTemplates;
INSERT INTO Settings_Global (InboundGroupcode, AccountsDeptEmail, TimerInterval, LimitGroupCodes) VALUES ('RESTRICTED', 'accounts@cube.example', 1, 1);
INSERT INTO Company (ID, Name, ParentID, GroupCode, Credit_Balance, Credit_Limit) VALUES (1, 'Cube', 0, 'CUBE', 0, 0);
INSERT INTO Settings (CompanyID, Administrator_Email_Address, From_Email_Address, Support_Email_Address, Email_Header, Email_Footer,
    eighty_percent_limit_email, ninety_percent_limit_email, ninetyfive_percent_limit_email, exceeded_limit_email,
    eighty_percent_limit_email_company, ninety_percent_limit_email_company, ninetyfive_percent_limit_email_company, exceeded_limit_email_company,
    eighty_percent_limit_email_group, ninety_percent_limit_email_group, ninetyfive_percent_limit_email_group, exceeded_limit_email_group)
VALUES (1, 'admin@cube.example', 'noreply@cube.example', 'support@cube.example', '<h>', '</h>',
    'U80 {Name} {Percent} {Balance} {Limit} {AccountsEmail} {SupportEmail} {type} {Value}', 'U90', 'U95', 'U100 {Name}',
    'C80 {Value}', 'C90', 'C95', 'C100 {Value} {Percent}', 'G80', 'G90', 'G95', 'G100 {Value}');"

    ''' <summary>
    ''' Runs once per test process, before any test constructor.
    ''' </summary>
    Shared Sub New()
        ' Setting this before any event log use makes Mono write entries as files under the
        ' EventLog folder, which is where Log reads them.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & EventLog)
        Dim root = AppDomain.CurrentDomain.BaseDirectory
        ' Climbs parent folders from the test binaries until one holds the database script, so the
        ' tests can run from any output folder.
        While Not File.Exists(Path.Combine(root, "src", "Database", "Cube.sql"))
            root = Path.GetDirectoryName(root.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Server.Folder = EventLog & "-databases"
        Directory.CreateDirectory(Server.Folder)
        ' Old database files are cleared so that the schema scripts below load into empty
        ' databases.
        For Each f In Directory.GetFiles(Server.Folder)
            File.Delete(f)
        Next
        Server.Load("Cube", File.ReadAllText(Path.Combine(root, "src", "Database", "Cube.sql")))
        Server.Load("RightFax", File.ReadAllText(Path.Combine(root, "stubs", "SqlServer", "RightFax.sql")))
        ' Port 1433 is the default SQL Server port.
        Server.Listen(1433)
    End Sub

    ''' <summary>
    ''' xUnit builds a new instance for each test, so this runs before every test. It clears the
    ''' event log, resets both databases and reloads ConSettings from the fresh global settings.
    ''' </summary>
    Protected Sub New()
        If Directory.Exists(EventLog) Then Directory.Delete(EventLog, True)
        Server.Load("Cube", BaseRows)
        ' RESTRICTED maps to handle H9, the group that suspended outbound-only users are moved
        ' into.
        Server.Load("RightFax", "DELETE FROM groups; DELETE FROM users; INSERT INTO groups (groupid, handle) VALUES ('RESTRICTED', 'H9');")
        ConSettings.GetConnectionValues()
    End Sub

    Protected Shared Function Db() As DBDataContext
        ' A new context is made on each call, so reads see what the service wrote rather than rows
        ' tracked by an earlier context.
        Return New DBDataContext(ConSettings.Ccnn)
    End Function

    Protected Shared Function Level(ByVal username As String) As Integer
        ' Single throws if the username is missing or appears twice.
        Return Db().UserDatas.Single(Function(u) u.Username = username).Credit_Level
    End Function

    Protected Shared Function Company(ByVal id As Integer) As Company
        Return Db().Companies.Single(Function(c) c.ID = id)
    End Function

    Protected Shared Function RightFaxGroup(ByVal userid As String) As String
        Return SqlHelper.ExecuteScalar(ConSettings.RFcnn, CommandType.Text, "select groupid from users where userid=@userid", New SqlParameter("@userid", userid))
    End Function

    ''' <summary>The queued e-mails as "recipients | subject | body", in the order queued.</summary>
    Protected Shared Function Emails() As String()
        ' ToList pulls the rows first, so the string joining runs in memory.
        Return Db().ScheduledEmails.OrderBy(Function(e) e.ID).ToList().Select(Function(e) e.Receipients & " | " & e.Subject & " | " & e.BodyText).ToArray()
    End Function

    ''' <summary>Every event log entry written since the test began, one after another.</summary>
    Protected Shared Function Log() As String
        If Not Directory.Exists(EventLog) Then Return ""
        Return String.Join(vbLf, Directory.GetFiles(EventLog, "*.log", SearchOption.AllDirectories).Select(Function(f) File.ReadAllText(f)))
    End Function

    Protected Shared Sub WaitForLog(ByVal text As String)
        ' Polls every 100 ms for up to 60 seconds. The closing assert makes a timeout fail with
        ' the awaited text in its message.
        Dim until = DateTime.Now.AddSeconds(60)
        While Not Log().Contains(text) AndAlso DateTime.Now < until
            Threading.Thread.Sleep(100)
        End While
        Assert.Contains(text, Log())
    End Sub

End Class
