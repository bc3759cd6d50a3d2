''' <summary>
''' Checks the two mail paths directly: Emailer.buildEmailC, which builds the accounts notice from a
''' system template, and CCS.sendEmail, which writes one row to the ScheduledEmails queue.
''' </summary>
Public Class EmailTests
    Inherits ServiceTest

    <Fact>
    Public Sub TheAccountsNoticeUsesTheSystemTemplateInTheCompanysHeaderAndFooter()
        ' At 500 of 1000 the template fills {Name} with Administrator, {Value} with Cube,
        ' {Percent} with 50 and {Details} with the account details block, all inside company 1's
        ' header and footer.
        Server.Load("Cube", "UPDATE Company SET Credit_Balance = 500, Credit_Limit = 1000 WHERE ID = 1;
INSERT INTO SystemEmailTemplates (TemplateName, Template) VALUES ('Account Suspension', '{Name}: {Value} is at {Percent}%. {Details}');")
        Dim mailer As New Emailer
        Assert.True(mailer.buildEmailC(1, "Accounts", "top@cube.example"))
        Assert.Equal({"admin@cube.example,accounts@cube.example,top@cube.example | Exceeded Limitation Email | <h>Administrator: Cube is at 50%. " &
            "Account Details<br /><br />Account Number: Cube<br /><br />Limit: 1000<br />Balance: 500<br />Percentage: 50<br />Suspended: False<br /></h>"}, Emails())
    End Sub

    <Fact>
    Public Sub SendEmailQueuesOneRowWithTheRecipientsJoinedByCommas()
        Dim service As New CCS
        service.sendEmail({"a@cube.example", "b@cube.example"}, "from@cube.example", "<p>body</p>", "Subject")
        Dim mail = Db().ScheduledEmails.Single()
        Assert.Equal("a@cube.example,b@cube.example | Subject | <p>body</p>", Emails()(0))
        Assert.Equal("Html", mail.Format)
        ' The send time is set to about the moment of queuing.
        Assert.True(Math.Abs((mail.DateTimeToSend - DateTime.Now).TotalMinutes) < 1)
    End Sub

End Class
