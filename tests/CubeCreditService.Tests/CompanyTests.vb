''' <summary>
''' Drives whole evaluation passes of CCS against companies seeded into the Cube database and checks
''' the stored credit levels, suspension flags, fax group moves and queued notices. Each test loads
''' rows on top of the base rows that ServiceTest resets before every test, calls evaluate once,
''' then reads the results back through the ServiceTest helpers. A company's level comes from its
''' balance as a percentage of its limit. Its notice goes to its own administrator, the accounts
''' address and the administrator of the company at the top of its parent chain.
''' </summary>
Public Class CompanyTests
    Inherits ServiceTest

    <Fact>
    Public Sub ACompanyAtItsLimitIsSuspendedWithTheCompaniesBelowItAndTheirOutboundOnlyUsers()
        ' Acme at 1200 of 1000 is 120 percent, so level 100. Acme North sits below it and Other
        ' does not, and bob is the only user who is both outbound-only and under Acme.
        Server.Load("Cube", "
INSERT INTO Company (ID, Name, ParentID, GroupCode, Credit_Balance, Credit_Limit) VALUES
    (5, 'Acme', 1, 'ACME', 1200, 1000), (12, 'Acme North', 5, 'ACME', 0, 0), (30, 'Other', 0, 'OTHER', 0, 0);
INSERT INTO Settings (CompanyID, Administrator_Email_Address, From_Email_Address, Email_Header, Email_Footer, exceeded_limit_email_company)
    VALUES (5, 'admin@acme.example', 'noreply@acme.example', '[', ']', 'C100 {Value} {Percent} {type}');
INSERT INTO UserData (Userid, Username, CompanyID, OutboundOnly) VALUES
    ('22222222-2222-2222-2222-222222222222', 'bob', 12, 1), ('33333333-3333-3333-3333-333333333333', 'carol', 12, 0),
    ('44444444-4444-4444-4444-444444444444', 'dave', 30, 1);")
        ' Every user starts in group H1. The base rows map the restricted inbound group code to
        ' handle H9, which is where suspended outbound-only users are moved.
        Server.Load("RightFax", "INSERT INTO users (userid, groupid) VALUES ('bob', 'H1'), ('carol', 'H1'), ('dave', 'H1');")
        Dim service As New CCS
        service.evaluate()
        Assert.Equal(100, Company(5).Credit_Level)
        Assert.Equal({True, True, False}, {5, 12, 30}.Select(Function(id) Company(id).Suspended).ToArray())
        ' carol stays unsuspended because she is not outbound-only, and dave stays unsuspended
        ' because his company is outside Acme's chain.
        Assert.Equal({True, False, False}, {"bob", "carol", "dave"}.Select(Function(u) Db().UserDatas.Single(Function(d) d.Username = u).Suspended).ToArray())
        Assert.Equal({"H9", "H1", "H1"}, {"bob", "carol", "dave"}.Select(Function(u) RightFaxGroup(u)).ToArray())
        ' Recipients are Acme's administrator, the accounts address and the administrator of
        ' company 1, Acme's parent. The body wraps the template in Acme's header and footer, with
        ' {Value} filled by the name, {Percent} by 120 and {type} by Company.
        Assert.Equal({"admin@acme.example,accounts@cube.example,admin@cube.example | Exceeded Limitation Email | [C100 Acme 120 Company]"}, Emails())
    End Sub

    <Fact>
    Public Sub TheNoticeGoesToTheTopOfTheParentChainOrToTheCompanyWithoutParent()
        ' The parents cover four shapes: a chain from 12 to 5 to 1, a NULL parent, a child of that
        ' parentless company, and a company that is its own parent. Balances of 850, 900, 850 and
        ' 950 of 1000 give levels 80, 90, 80 and 95, while Acme at 0 of 0 gets no level and no
        ' notice.
        Server.Load("Cube", "
INSERT INTO Company (ID, Name, ParentID, GroupCode, Credit_Balance, Credit_Limit) VALUES
    (5, 'Acme', 1, 'ACME', 0, 0), (12, 'Acme North', 5, 'ACME', 850, 1000), (40, 'Solo', NULL, 'SOLO', 900, 1000),
    (41, 'Solo Branch', 40, 'SOLO', 850, 1000), (45, 'Self', 45, 'SELF', 950, 1000);
INSERT INTO GroupCodeLimits (GroupCode, [Limit], Balance) VALUES ('SELF', 1000, 850);
INSERT INTO Settings (CompanyID, Administrator_Email_Address, eighty_percent_limit_email_company, ninety_percent_limit_email_company,
    ninetyfive_percent_limit_email_company, eighty_percent_limit_email_group) VALUES
    (12, 'admin@north.example', 'C80 {Value}', 'C90', '', ''), (40, 'admin@solo.example', 'C80', 'C90 {Value}', '', ''),
    (41, 'admin@branch.example', 'C80 {Value}', '', '', ''), (45, 'admin@self.example', '', '', 'C95 {Value}', 'G80 {Value}');")
        Dim service As New CCS
        ' The pass runs on a task with a 60 second wait, so a parent walk that never ends on the
        ' self-parented company fails the test instead of hanging it.
        Assert.True(Threading.Tasks.Task.Run(AddressOf service.evaluate).Wait(60000))
        Assert.Equal({80, 90, 80, 95}, {12, 40, 41, 45}.Select(Function(id) Company(id).Credit_Level).ToArray())
        Assert.Equal(80, Db().GroupCodeLimits.Single().Credit_Level)
        ' Each third recipient is the administrator at the top of the chain: company 1 for Acme
        ' North, Solo for both Solo and Solo Branch, and Self for itself. The group notice for
        ' SELF at 850 of 1000 goes only to Self's administrator and the accounts address, and it
        ' is queued after the company notices. None of these Settings rows has a header or footer,
        ' so the bodies are unwrapped.
        Assert.Equal({
            "admin@north.example,accounts@cube.example,admin@cube.example | Eighty Percent Limit Email | C80 Acme North",
            "admin@solo.example,accounts@cube.example,admin@solo.example | Ninety Percent Limit Email | C90 Solo",
            "admin@branch.example,accounts@cube.example,admin@solo.example | Eighty Percent Limit Email | C80 Solo Branch",
            "admin@self.example,accounts@cube.example,admin@self.example | NinetyFive Percent Limit Email | C95 Self",
            "admin@self.example,accounts@cube.example | Eighty Percent Limit Email | G80 SELF"}, Emails())
    End Sub

    <Fact>
    Public Sub CompanyOneSuspendsOnlyItsOwnOutboundOnlyUsersOutsideThePartnerDomain()
        ' Company 1 is put at exactly its limit, 1000 of 1000. gus has no membership row, eve's
        ' address is on the partner domain and frank's is on the cube domain, while bob is
        ' outbound-only but belongs to Acme.
        Server.Load("Cube", "
UPDATE Company SET Credit_Balance = 1000, Credit_Limit = 1000 WHERE ID = 1;
INSERT INTO Company (ID, Name, ParentID, GroupCode) VALUES (5, 'Acme', 1, 'ACME');
INSERT INTO UserData (Userid, Username, CompanyID, OutboundOnly) VALUES
    ('44444444-4444-4444-4444-444444444444', 'gus', 1, 1), ('55555555-5555-5555-5555-555555555555', 'eve', 1, 1), ('66666666-6666-6666-6666-666666666666', 'frank', 1, 1),
    ('22222222-2222-2222-2222-222222222222', 'bob', 5, 1);
INSERT INTO aspnet_Membership (UserId, Email, LoweredEmail) VALUES
    ('55555555-5555-5555-5555-555555555555', 'eve@partner-domain.example', 'eve@partner-domain.example'),
    ('66666666-6666-6666-6666-666666666666', 'frank@cube.example', 'frank@cube.example');")
        Server.Load("RightFax", "INSERT INTO users (userid, groupid) VALUES ('gus', 'H1'), ('eve', 'H1'), ('frank', 'H1'), ('bob', 'H1');")
        Dim service As New CCS
        service.evaluate()
        Assert.Equal(100, Company(1).Credit_Level)
        ' Reaching 100 does not mark company 1 itself as suspended, nor Acme below it.
        Assert.False(Company(1).Suspended)
        Assert.False(Company(5).Suspended)
        ' Only company 1's own outbound-only users are moved, and eve stays in H1 because of her
        ' partner-domain address.
        Assert.Equal({"H9", "H1", "H9", "H1"}, {"gus", "eve", "frank", "bob"}.Select(Function(u) RightFaxGroup(u)).ToArray())
        Assert.Equal({"admin@cube.example,accounts@cube.example,admin@cube.example | Exceeded Limitation Email | <h>C100 Cube 100</h>"}, Emails())
    End Sub

    <Fact>
    Public Sub ATopCompanyWithoutSettingsGivesTheFallbackAddressAndThePassGoesOn()
        ' Nameless has no Settings row and is the top of Sixty's chain, and the NONE group sits at
        ' 950 of 1000.
        Server.Load("Cube", "
INSERT INTO Company (ID, Name, ParentID, GroupCode, Credit_Balance, Credit_Limit) VALUES
    (50, 'Nameless', 0, 'NONE', 850, 1000), (60, 'Sixty', 50, 'NONE', 900, 1000);
INSERT INTO Settings (CompanyID, Administrator_Email_Address, ninety_percent_limit_email_company) VALUES (60, 'admin@sixty.example', 'C90 {Value}');
INSERT INTO GroupCodeLimits (GroupCode, [Limit], Balance) VALUES ('NONE', 1000, 950);")
        Dim service As New CCS
        service.evaluate()
        Assert.Equal({80, 90}, {50, 60}.Select(Function(id) Company(id).Credit_Level).ToArray())
        ' Nameless reaches 80 but sends nothing because it has no settings. Sixty's notice still
        ' goes out, with the fallback provisioning address as its third recipient. No group notice
        ' is queued for NONE, yet its level is still stored.
        Assert.Equal({"admin@sixty.example,accounts@cube.example,Provisioning@provider.example | Ninety Percent Limit Email | C90 Sixty"}, Emails())
        Assert.Equal(95, Db().GroupCodeLimits.Single().Credit_Level)
    End Sub

End Class
