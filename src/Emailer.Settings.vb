Partial Public Class Emailer

    ''' <summary>
    ''' Reads the named column of the company's Settings row: an address, the header or footer, or
    ''' a template under its lowercased name. First throws when the company has no Settings row.
    ''' </summary>
    Function GetCompanySettingInfo(ByVal companyId As Long, ByVal name As String) As String
        Dim db As New DBDataContext(ConSettings.Ccnn)
        Return db.ExecuteQuery(Of String)("SELECT [" & name & "] FROM Settings WHERE CompanyID = {0}", companyId).First
    End Function

    ''' <summary>
    ''' Fills a user template. greetUser puts the user's name in {Name}, else "Administrator". An
    ''' unknown user throws to the caller.
    ''' </summary>
    Function TagReplace(ByVal emailstr As String, ByVal greetUser As Boolean, ByVal userID As Guid) As String
        Dim db As New DBDataContext(ConSettings.Ccnn)
        Dim User = (From q In db.UserDatas Where q.Userid = userID Select q).First
        Dim detailsstr As String = AccountDetails(User.Username, User.Credit_Limit, User.Credit_Balance, User.Suspended)
        Return FillTags(emailstr, User.CompanyID, If(greetUser, User.Username, "Administrator"), Nothing, roundUp((User.Credit_Balance * 100) / User.Credit_Limit), User.Credit_Balance, User.Credit_Limit, detailsstr, "User", User.Username)
    End Function

    ''' <summary>
    ''' Fills a company template. The caller sends the e-mail to topEmail; the text does not name
    ''' it. An unknown company throws to the caller.
    ''' </summary>
    Function TagReplaceC(ByVal emailstr As String, ByVal companyId As Long, ByVal topEmail As String) As String
        Dim db As New DBDataContext(ConSettings.Ccnn)
        Dim Cmp = (From q In db.Companies Where q.ID = companyId Select q).First
        Dim detailsstr As String = AccountDetails(Cmp.Name, Cmp.Credit_Limit, Cmp.Credit_Balance, Cmp.Suspended)
        Return FillTags(emailstr, companyId, "Administrator", Cmp.GroupCode, roundUp((Cmp.Credit_Balance * 100) / Cmp.Credit_Limit), Cmp.Credit_Balance, Cmp.Credit_Limit, detailsstr, "Company", Cmp.Name)
    End Function

    ''' <summary>
    ''' The {Details} block of one account. Percentage is balance over limit times 100: a balance of
    ''' 450 on a limit of 500 shows 90.
    ''' </summary>
    Private Function AccountDetails(ByVal number As String, ByVal limit As Double, ByVal balance As Double, ByVal suspended As Boolean) As String
        Dim detailsstr As String = "Account Details<br /><br />"
        detailsstr = detailsstr & "Account Number: " & number & "<br /><br />"
        detailsstr = detailsstr & "Limit: " & limit & "<br />"
        detailsstr = detailsstr & "Balance: " & balance & "<br />"
        detailsstr = detailsstr & "Percentage: " & ((balance * 100) / limit) & "<br />"
        detailsstr = detailsstr & "Suspended: " & suspended.ToString() & "<br />"
        Return detailsstr
    End Function

End Class
