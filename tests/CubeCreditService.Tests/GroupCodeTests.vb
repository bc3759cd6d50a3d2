''' <summary>
''' Runs evaluation passes against rows in GroupCodeLimits and checks the group's stored level and
''' suspension, the suspension of the companies sharing its group code, fax group moves and the
''' group notice. The notice goes only to the administrator of the top company of the group code and
''' to the accounts address, with no third recipient.
''' </summary>
Public Class GroupCodeTests
    Inherits ServiceTest

    ' Company 7 comes first for the group code, and its parent 6 is the top of ACME.
    Private Const Acme As String = "
INSERT INTO Company (ID, Name, ParentID, GroupCode) VALUES (7, 'Acme West', 6, 'ACME'), (6, 'Acme', 1, 'ACME'), (8, 'Other', 1, 'OTHER');
INSERT INTO Settings (CompanyID, Administrator_Email_Address, Email_Header, Email_Footer, ninetyfive_percent_limit_email_group, exceeded_limit_email_group)
    VALUES (6, 'admin@acme.example', '[', ']', 'G95 {Value} {Percent} {Groupcode}', 'G100 {Value} {Balance}/{Limit}');
INSERT INTO UserData (Userid, Username, CompanyID, OutboundOnly) VALUES
    ('22222222-2222-2222-2222-222222222222', 'bob', 7, 1), ('33333333-3333-3333-3333-333333333333', 'carol', 6, 0),
    ('44444444-4444-4444-4444-444444444444', 'dave', 8, 1);"

    <Fact>
    Public Sub AGroupCodeAtItsLimitSuspendsItsCompaniesAndTheirOutboundOnlyUsers()
        ' ACME at 1000 of 1000 is exactly 100 percent, which is enough for level 100 and
        ' suspension.
        Server.Load("Cube", Acme & "INSERT INTO GroupCodeLimits (GroupCode, [Limit], Balance) VALUES ('ACME', 1000, 1000);")
        Server.Load("RightFax", "INSERT INTO users (userid, groupid) VALUES ('bob', 'H1'), ('carol', 'H1'), ('dave', 'H1');")
        Dim service As New CCS
        service.evaluate()
        Dim group = Db().GroupCodeLimits.Single()
        Assert.Equal(100, group.Credit_Level)
        Assert.True(group.Suspended)
        ' Companies 7 and 6 share the ACME code and are suspended, while company 8 is not. Only
        ' bob, who is outbound-only in company 7, moves to H9.
        Assert.Equal({True, True, False}, {7, 6, 8}.Select(Function(id) Company(id).Suspended).ToArray())
        Assert.Equal({"H9", "H1", "H1"}, {"bob", "carol", "dave"}.Select(Function(u) RightFaxGroup(u)).ToArray())
        Assert.Equal({"admin@acme.example,accounts@cube.example | Exceeded Limitation Email | [G100 ACME 1000/1000]"}, Emails())
    End Sub

    <Fact>
    Public Sub TheGroupNoticeGoesToTheTopCompanyOfTheGroupCode()
        ' 955 of 1000 is 95.5 percent. The level band is 95, while {Percent} in the body shows 96.
        Server.Load("Cube", Acme & "INSERT INTO GroupCodeLimits (GroupCode, [Limit], Balance) VALUES ('ACME', 1000, 955);")
        Dim service As New CCS
        service.evaluate()
        Assert.Equal(95, Db().GroupCodeLimits.Single().Credit_Level)
        Assert.Equal({"admin@acme.example,accounts@cube.example | NinetyFive Percent Limit Email | [G95 ACME 96 ACME]"}, Emails())
    End Sub

    <Fact>
    Public Sub AMV01StopsAtLevel100WithoutSuspending()
        ' AMV01 at 1200 of 1000 is over its limit.
        Server.Load("Cube", "UPDATE Company SET GroupCode = 'AMV01' WHERE ID = 1; INSERT INTO GroupCodeLimits (GroupCode, [Limit], Balance) VALUES ('AMV01', 1000, 1200);")
        Dim service As New CCS
        service.evaluate()
        Dim group = Db().GroupCodeLimits.Single()
        Assert.Equal(100, group.Credit_Level)
        ' For AMV01 the level is stored, but nothing is suspended and no notice is queued.
        Assert.False(group.Suspended)
        Assert.False(Company(1).Suspended)
        Assert.Empty(Emails())
    End Sub

    <Fact>
    Public Sub GroupCodesAreSkippedWhenLimitGroupCodesIsOff()
        ' With LimitGroupCodes at 0 the group step does not run at all, so the level stays 0 and
        ' no EvaluateGroupCode entry is logged.
        Server.Load("Cube", "UPDATE Settings_Global SET LimitGroupCodes = 0; INSERT INTO GroupCodeLimits (GroupCode, [Limit], Balance) VALUES ('CUBE', 1000, 950);")
        Dim service As New CCS
        service.evaluate()
        Assert.Equal(0, Db().GroupCodeLimits.Single().Credit_Level)
        Assert.DoesNotContain("EvaluateGroupCode", Log())
    End Sub

End Class
