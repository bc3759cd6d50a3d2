''' <summary>
''' Runs evaluation passes over users in UserData and checks stored levels, suspension, fax group
''' moves and notices. A level is the highest of the bands 80, 90, 95 or 100 that the balance
''' reaches as a percentage of the limit. A notice is queued only when a new level is reached.
''' </summary>
Public Class UserTests
    Inherits ServiceTest

    <Fact>
    Public Sub UsersGetTheirLevelAndNoticeAndAtTheLimitAreSuspendedAndMoved()
        ' alice at 850 of 1000 is in the 80 band, and bob at 1000 of 1000 reaches 100.
        Server.Load("Cube", "
INSERT INTO UserData (Userid, Username, CompanyID, Credit_Balance, Credit_Limit) VALUES
    ('11111111-1111-1111-1111-111111111111', 'alice', 1, 850, 1000), ('22222222-2222-2222-2222-222222222222', 'bob', 1, 1000, 1000);
INSERT INTO aspnet_Membership (UserId, Email, LoweredEmail) VALUES
    ('11111111-1111-1111-1111-111111111111', 'Alice@Cube.example', 'alice@cube.example'), ('22222222-2222-2222-2222-222222222222', 'Bob@Cube.example', 'bob@cube.example');")
        Server.Load("RightFax", "INSERT INTO users (userid, groupid) VALUES ('alice', 'H1'), ('bob', 'H1');")
        Dim service As New CCS
        service.evaluate()
        Assert.Equal(80, Level("alice"))
        Assert.Equal(100, Level("bob"))
        Assert.False(Db().UserDatas.Single(Function(u) u.Username = "alice").Suspended)
        Assert.True(Db().UserDatas.Single(Function(u) u.Username = "bob").Suspended)
        Assert.Equal("H1", RightFaxGroup("alice"))
        Assert.Equal("H9", RightFaxGroup("bob"))
        ' Notices go to the user's lowered membership address, company 1's administrator and the
        ' accounts address. alice's template fills {Name} and {Value} with her username, {Percent}
        ' with 85, {type} with User, and the two address tokens from the settings. bob's notice
        ' uses the 100 template and its own subject.
        Assert.Equal({
            "alice@cube.example,admin@cube.example,accounts@cube.example | Eighty Percent of Fax Usage Limit Reached | <h>U80 alice 85 850 1000 accounts@cube.example support@cube.example User alice</h>",
            "bob@cube.example,admin@cube.example,accounts@cube.example | Fax Usage Exceeded | <h>U100 bob</h>"}, Emails())
    End Sub

    <Fact>
    Public Sub TheBandsStartAt80And90And95And100()
        ' Each pair straddles a band edge: 799 stays 0, 800 is 80, 899 stays 80, and so on up to
        ' 1000. nolimit has a limit of 0, which gives level 0 even at a balance of 5000.
        Server.Load("Cube", "INSERT INTO UserData (Userid, Username, CompanyID, Credit_Balance, Credit_Limit) VALUES
    ('00000000-0000-0000-0000-000000000799', 'u799', 1, 799, 1000), ('00000000-0000-0000-0000-000000000800', 'u800', 1, 800, 1000),
    ('00000000-0000-0000-0000-000000000899', 'u899', 1, 899, 1000), ('00000000-0000-0000-0000-000000000900', 'u900', 1, 900, 1000),
    ('00000000-0000-0000-0000-000000000949', 'u949', 1, 949, 1000), ('00000000-0000-0000-0000-000000000950', 'u950', 1, 950, 1000),
    ('00000000-0000-0000-0000-000000000999', 'u999', 1, 999, 1000), ('00000000-0000-0000-0000-000000001000', 'u1000', 1, 1000, 1000),
    ('00000000-0000-0000-0000-000000000000', 'nolimit', 1, 5000, 0);")
        Dim service As New CCS
        service.evaluate()
        Assert.Equal({0, 80, 80, 90, 90, 95, 95, 100, 0}, {"u799", "u800", "u899", "u900", "u949", "u950", "u999", "u1000", "nolimit"}.Select(Function(u) Level(u)).ToArray())
    End Sub

    <Fact>
    Public Sub ALevelAlreadyReachedSendsNothingAgain()
        ' bob's stored level is 80 and 870 of 1000 stays in that band, so he gets no notice. alice
        ' starts at 0 and moves to 80.
        Server.Load("Cube", "
INSERT INTO UserData (Userid, Username, CompanyID, Credit_Balance, Credit_Limit, Credit_Level) VALUES
    ('11111111-1111-1111-1111-111111111111', 'alice', 1, 850, 1000, 0), ('22222222-2222-2222-2222-222222222222', 'bob', 1, 870, 1000, 80);
INSERT INTO aspnet_Membership (UserId, Email, LoweredEmail) VALUES
    ('11111111-1111-1111-1111-111111111111', 'Alice@Cube.example', 'alice@cube.example'), ('22222222-2222-2222-2222-222222222222', 'Bob@Cube.example', 'bob@cube.example');")
        Dim service As New CCS
        service.evaluate()
        ' The second pass finds both levels unchanged, so exactly one notice, alice's, is queued
        ' overall.
        service.evaluate()
        Assert.Single(Emails())
        Assert.StartsWith("alice@", Emails()(0))
    End Sub

End Class
