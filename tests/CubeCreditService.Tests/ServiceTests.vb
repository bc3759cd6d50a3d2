''' <summary>
''' Checks the service as a whole: hosting under mono-service, the timer that drives passes,
''' stopping, loading of the global settings, and logging of steps and failures. A pass is shown to
''' have run when alice, at 850 of 1000, ends with level 80, and through entries read back from the
''' event log files.
''' </summary>
Public Class ServiceTests
    Inherits ServiceTest

    ''' <summary>Reaches the service's protected stop as the service host does.</summary>
    Private Class HostedCCS
        Inherits CCS
        Public Sub StopNow()
            OnStop()
        End Sub
    End Class

    Private Const Alice As String = "
INSERT INTO UserData (Userid, Username, CompanyID, Credit_Balance, Credit_Limit) VALUES ('11111111-1111-1111-1111-111111111111', 'alice', 1, 850, 1000);
INSERT INTO aspnet_Membership (UserId, Email, LoweredEmail) VALUES ('11111111-1111-1111-1111-111111111111', 'Alice@Cube.example', 'alice@cube.example');"

    <Fact>
    Public Sub MonoServiceStartsTheServiceWithAPassAndStopsOnSigterm()
        Server.Load("Cube", Alice)
        ' --no-daemon keeps the service in this child process so that its Id can be signalled, and
        ' the lock file sits beside the event log folder.
        Dim info As New ProcessStartInfo("mono-service", "--no-daemon -l:" & EventLog & ".lock " & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CubeCreditService.exe"))
        info.UseShellExecute = False
        Using service = Process.Start(info)
            Try
                WaitForLog("On Start")
                WaitForLog("Ticking")
            Finally
                ' SIGTERM is sent in Finally so that the service process is stopped even when a
                ' wait fails.
                Process.Start("kill", "-TERM " & service.Id).WaitForExit()
                Assert.True(service.WaitForExit(30000))
            End Try
        End Using
        ' Level 80 shows that the hosted pass rated alice.
        Assert.Equal(80, Level("alice"))
        Assert.DoesNotContain("Failure", Log())
    End Sub

    <Fact>
    Public Sub OnStopDisposesTheTimer()
        Dim service As New HostedCCS
        service.CrankTimer()
        WaitForLog("Ticking")
        service.StopNow()
        ' _tCheck is private, so reflection reads the timer. Once the timer is disposed, Change
        ' throws ObjectDisposedException.
        Dim timer = CType(GetType(CCS).GetField("_tCheck", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(service), Threading.Timer)
        Assert.Throws(Of ObjectDisposedException)(Function() timer.Change(0, 0))
        Assert.DoesNotContain("onStop Sub Routine Failure", Log())
    End Sub

    <Fact>
    Public Sub TheTimerRunsAPassAndLogsTicking()
        Server.Load("Cube", Alice)
        Dim service As New HostedCCS
        Try
            service.CrankTimer()
            WaitForLog("Ticking")
            Assert.Equal(80, Level("alice"))
        Finally
            ' Stopping in Finally keeps the timer from ticking into later tests.
            service.StopNow()
        End Try
    End Sub

    <Fact>
    Public Sub GetConnectionValuesLoadsTheSettingsAndTheConnectionStrings()
        ' These values differ from the base row, so the asserts on them show a fresh load. The
        ' accounts address is left unchanged.
        Server.Load("Cube", "UPDATE Settings_Global SET TimerInterval = 7, LimitGroupCodes = 0, InboundGroupcode = 'LOCKED', ReportFileSizeLimit = 2.5;")
        ConSettings.GetConnectionValues()
        Assert.Contains("Initial Catalog=Cube", ConSettings.Ccnn)
        Assert.Contains("Initial Catalog=RightFax", ConSettings.RFcnn)
        Assert.Equal(7, ConSettings.ServiceTimerInterval)
        Assert.False(ConSettings.LimitGroupcodes)
        Assert.Equal("LOCKED", ConSettings.InboundGroupcode)
        Assert.Equal("accounts@cube.example", ConSettings.AccountsDeptEmail)
        Assert.Equal(2.5, ConSettings.ReportSizeLimit)
    End Sub

    <Fact>
    Public Sub AnEmptyGlobalSettingsTableIsLoggedAndThePassGoesOnWithTheLastValues()
        ' With no global settings row, the failure is logged and ConSettings keeps the values the
        ' constructor loaded, so the pass still rates alice.
        Server.Load("Cube", "DELETE FROM Settings_Global;" & Alice)
        Dim service As New CCS
        service.evaluate()
        Assert.Contains("Global Settings Error", Log())
        Assert.Equal("accounts@cube.example", ConSettings.AccountsDeptEmail)
        Assert.Equal(80, Level("alice"))
    End Sub

    <Fact>
    Public Sub EachStepAndEachFailureIsLogged()
        ' nomail has no membership row, so looking up the address fails with "Sequence contains no
        ' elements". Level 90 for 900 of 1000 is still stored.
        Server.Load("Cube", "INSERT INTO UserData (Userid, Username, CompanyID, Credit_Balance, Credit_Limit) VALUES ('33333333-3333-3333-3333-333333333333', 'nomail', 1, 900, 1000);")
        Dim service As New HostedCCS
        service.evaluate()
        ' The timer was never started here, so stopping logs the onStop failure.
        service.StopNow()
        Dim entries = Log()
        Assert.Contains("EvaluateUsers", entries)
        Assert.Contains("EvaluateCompany", entries)
        Assert.Contains("EvaluateGroupCode", entries)
        Assert.Contains("Sequence contains no elements", entries)
        Assert.Contains("onStop Sub Routine Failure", entries)
        Assert.Equal(90, Level("nomail"))
    End Sub

End Class
