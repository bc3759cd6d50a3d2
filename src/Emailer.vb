' Builds usage-limit notification emails for one user, one company or one group code, and queues
' each one as a ScheduledEmails row. Each build method looks up recipients and company settings,
' then picks the template text by the lowercased template name. It fills that template's
' placeholders through a tag-replacement helper and passes the body, recipient array and subject
' to sendEmail. sendEmail joins the recipients into one comma-separated string, inserts the row
' and returns True only once the insert has been submitted. The group path builds its own details
' block through TagReplaceGroup and FillTags, and FillTags also wraps the body in the company's
' header and footer.
Partial Public Class Emailer

    Dim d As New QSEncrypt
    Dim _pname As String
    Public Property productname() As String
        Get
            Return _pname
        End Get
        Set(ByVal value As String)
            _pname = value
        End Set
    End Property
    ''' <summary>
    ''' Sends a limit warning to one user. The Settings row is reached through the user's CompanyID,
    ''' and .First throws when the user has no matching UserDatas, membership and Settings rows.
    ''' That query sits outside both Try blocks, so the exception reaches the caller. A failure
    ''' inside the template Try, or a template name outside the four cases, ends the function
    ''' without a Return, so it yields False, the Boolean default.
    ''' </summary>
    Public Function buildEmail(ByVal userID As Guid, ByVal templatename As String) As Boolean
        Dim body As String
        Dim db As New DBDataContext(ConSettings.Ccnn)

        Dim ccSql = (From q In db.UserDatas Join m In db.aspnet_Memberships On q.Userid Equals m.UserId _
                    Join s In db.Settings On q.CompanyID Equals s.CompanyID Where q.Userid = userID Select s.CompanyID, m.LoweredEmail, s.Administrator_Email_Address).First
        Dim adminemailaddress As String = ""


        Try
            ' Falls back to the company setting when the Settings column is empty. In Visual Basic
            ' a Nothing string compares equal to "", so a null column also takes this branch. If
            ' the lookup throws, adminemailaddress stays empty and is still placed in the
            ' recipient array.
            If ccSql.Administrator_Email_Address = "" Or ccSql.Administrator_Email_Address = Nothing Then
                adminemailaddress = GetCompanySettingInfo(ccSql.CompanyID, "Administrator_Email_Address")
            Else
                adminemailaddress = ccSql.Administrator_Email_Address
            End If
        Catch ex As Exception

        End Try

        templatename = templatename.ToLower
        Try
            ' The template text is the company setting whose key is the lowercased template name,
            ' so a caller passing "Exceeded_Limit_Email" reads the setting "exceeded_limit_email".
            ' The four cases differ only in that key and in the subject line. Recipients are the
            ' user's lowered membership email, the admin address and the accounts department
            ' address, in that order.
            Select Case templatename.ToLower()
                Case "exceeded_limit_email"
                    Dim str As String = GetCompanySettingInfo(ccSql.CompanyID, templatename)

                    body = TagReplace(str, True, userID)
                    Dim arrayReceipient() As String = {ccSql.LoweredEmail, adminemailaddress, ConSettings.AccountsDeptEmail.ToString()}
                    Return sendEmail(arrayReceipient, GetCompanySettingInfo(ccSql.CompanyID, "From_Email_Address"), body, "Fax Usage Exceeded", True)
                Case "eighty_percent_limit_email"
                    Dim str As String = GetCompanySettingInfo(ccSql.CompanyID, templatename)
                    body = TagReplace(str, True, userID)
                    Dim arrayReceipient() As String = {ccSql.LoweredEmail, adminemailaddress, ConSettings.AccountsDeptEmail.ToString()}
                    Return sendEmail(arrayReceipient, GetCompanySettingInfo(ccSql.CompanyID, "From_Email_Address"), body, "Eighty Percent of Fax Usage Limit Reached", True)
                Case "ninety_percent_limit_email"
                    Dim str As String = GetCompanySettingInfo(ccSql.CompanyID, templatename)
                    body = TagReplace(str, True, userID)
                    Dim arrayReceipient() As String = {ccSql.LoweredEmail, adminemailaddress, ConSettings.AccountsDeptEmail.ToString()}
                    Return sendEmail(arrayReceipient, GetCompanySettingInfo(ccSql.CompanyID, "From_Email_Address"), body, "Ninety Percent of Fax Usage Limit Reached", True)
                Case "ninetyfive_percent_limit_email"
                    Dim str As String = GetCompanySettingInfo(ccSql.CompanyID, templatename)
                    body = TagReplace(str, True, userID)
                    Dim arrayReceipient() As String = {ccSql.LoweredEmail, adminemailaddress, ConSettings.AccountsDeptEmail.ToString()}
                    Return sendEmail(arrayReceipient, GetCompanySettingInfo(ccSql.CompanyID, "From_Email_Address"), body, "Ninety Five Percent of Fax Usage Limit Reached", True)

            End Select
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Company-level counterpart of buildEmail. Recipients are the company admin, the accounts
    ''' department and TopEmail, and placeholders are filled by TagReplaceC with the company id and
    ''' TopEmail. As in buildEmail, .First on the company and Settings join throws outside the Try
    ''' when either row is missing, and an unmatched template name returns False.
    ''' </summary>
    Public Function buildEmailC(ByVal CompanyId As Long, ByVal templatename As String, ByVal TopEmail As String) As Boolean
        Dim body As String
        Dim db As New DBDataContext(ConSettings.Ccnn)
        Dim arrayReceipient() As String
        Dim ccSql = (From q In db.Companies Join s In db.Settings On q.ID Equals s.CompanyID Where q.ID = CompanyId Select q.ID, q.Name, q.GroupCode, s.Administrator_Email_Address).First
        Dim adminemailaddress As String = ""


        Try
            If ccSql.Administrator_Email_Address = "" Or ccSql.Administrator_Email_Address = Nothing Then
                adminemailaddress = GetCompanySettingInfo(ccSql.ID, "Administrator_Email_Address")
            Else
                adminemailaddress = ccSql.Administrator_Email_Address
            End If
        Catch ex As Exception

        End Try

        templatename = templatename.ToLower
        Try
            Select Case templatename.ToLower()
                Case "exceeded_limit_email_company"
                    Dim str As String = GetCompanySettingInfo(CompanyId, templatename)

                    body = TagReplaceC(str, CompanyId, TopEmail)
                    arrayReceipient = {adminemailaddress, ConSettings.AccountsDeptEmail.ToString, TopEmail}

                    Return sendEmail(arrayReceipient, GetCompanySettingInfo(CompanyId, "From_Email_Address"), body, "Exceeded Limitation Email", True)
                Case "accounts"
                    ' The "accounts" case reads its text from the SystemEmailTemplates row named
                    ' "Account Suspension" instead of a company setting. .First throws if that row
                    ' is absent, and the catch below turns that into a False result. The case
                    ' reuses the subject of the exceeded-limit case.
                    Dim str As String = (From q In db.SystemEmailTemplates Where q.TemplateName = "Account Suspension" Select q.Template).First

                    body = TagReplaceC(str, CompanyId, TopEmail)
                    arrayReceipient = {adminemailaddress, ConSettings.AccountsDeptEmail.ToString, TopEmail}

                    Return sendEmail(arrayReceipient, GetCompanySettingInfo(CompanyId, "From_Email_Address"), body, "Exceeded Limitation Email", True)
                Case "eighty_percent_limit_email_company"
                    Dim str As String = GetCompanySettingInfo(CompanyId, templatename)
                    body = TagReplaceC(str, CompanyId, TopEmail)
                    arrayReceipient = {adminemailaddress, ConSettings.AccountsDeptEmail.ToString, TopEmail}
                    Return sendEmail(arrayReceipient, GetCompanySettingInfo(CompanyId, "From_Email_Address"), body, "Eighty Percent Limit Email", True)
                Case "ninety_percent_limit_email_company"
                    Dim str As String = GetCompanySettingInfo(CompanyId, templatename)
                    body = TagReplaceC(str, CompanyId, TopEmail)
                    arrayReceipient = {adminemailaddress, ConSettings.AccountsDeptEmail.ToString, TopEmail}
                    Return sendEmail(arrayReceipient, GetCompanySettingInfo(CompanyId, "From_Email_Address"), body, "Ninety Percent Limit Email", True)
                Case "ninetyfive_percent_limit_email_company"
                    Dim str As String = GetCompanySettingInfo(CompanyId, templatename)
                    body = TagReplaceC(str, CompanyId, TopEmail)
                    arrayReceipient = {adminemailaddress, ConSettings.AccountsDeptEmail.ToString, TopEmail}
                    Return sendEmail(arrayReceipient, GetCompanySettingInfo(CompanyId, "From_Email_Address"), body, "NinetyFive Percent Limit Email", True)
            End Select
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Group-level variant. It sends only to TopEmail and the accounts department, does no admin
    ''' lookup, and fills the template through TagReplaceGroup, which lists every company sharing
    ''' groupcode. The template text and the sender address still come from the settings of
    ''' CompanyId.
    ''' </summary>
    Public Function buildEmailGroup(ByVal CompanyId As Long, ByVal templatename As String, ByVal TopEmail As String, ByVal groupcode As String) As Boolean
        Dim body As String
        Dim db As New DBDataContext(ConSettings.Ccnn)


        templatename = templatename.ToLower
        Try
            Select Case templatename.ToLower()
                Case "exceeded_limit_email_group"
                    Dim str As String = GetCompanySettingInfo(CompanyId, templatename)

                    body = TagReplaceGroup(str, CompanyId, groupcode)
                    Dim arrayReceipient() As String = {TopEmail, ConSettings.AccountsDeptEmail.ToString}

                    Return sendEmail(arrayReceipient, GetCompanySettingInfo(CompanyId, "From_Email_Address"), body, "Exceeded Limitation Email", True)
                Case "eighty_percent_limit_email_group"
                    Dim str As String = GetCompanySettingInfo(CompanyId, templatename)
                    body = TagReplaceGroup(str, CompanyId, groupcode)
                    Dim arrayReceipient() As String = {TopEmail, ConSettings.AccountsDeptEmail.ToString}
                    Return sendEmail(arrayReceipient, GetCompanySettingInfo(CompanyId, "From_Email_Address"), body, "Eighty Percent Limit Email", True)
                Case "ninety_percent_limit_email_group"
                    Dim str As String = GetCompanySettingInfo(CompanyId, templatename)
                    body = TagReplaceGroup(str, CompanyId, groupcode)
                    Dim arrayReceipient() As String = {TopEmail, ConSettings.AccountsDeptEmail.ToString}
                    Return sendEmail(arrayReceipient, GetCompanySettingInfo(CompanyId, "From_Email_Address"), body, "Ninety Percent Limit Email", True)
                Case "ninetyfive_percent_limit_email_group"
                    Dim str As String = GetCompanySettingInfo(CompanyId, templatename)
                    body = TagReplaceGroup(str, CompanyId, groupcode)
                    Dim arrayReceipient() As String = {TopEmail, ConSettings.AccountsDeptEmail.ToString}
                    Return sendEmail(arrayReceipient, GetCompanySettingInfo(CompanyId, "From_Email_Address"), body, "NinetyFive Percent Limit Email", True)
            End Select
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' The message is stored as one ScheduledEmails row stamped with the current time instead of
    ''' being sent here, and its Format is set to "Html".
    ''' </summary>
    Public Function sendEmail(ByVal toAddress As String(), ByVal fromAddress As String, ByVal body As String, ByVal subject As String, Optional ByVal isBodyHTML As Boolean = True, Optional ByVal attachement As String = "") As Boolean
        Dim db As New DBDataContext(ConSettings.Ccnn)
        Dim sch As New ScheduledEmail
        Try
            sch.DateTimeToSend = Now
            sch.BodyText = body
            sch.Subject = subject
            sch.Format = "Html"

            Dim strtoaddress As String = ""
            Dim cn As Integer = 0
            ' Joins the addresses into one comma-separated string with no separator before the
            ' first entry. For {"A", "", "B"} the result is "A,,B", so an empty entry leaves two
            ' commas in a row. An empty array gives an empty Receipients value.
            For Each taddress In toAddress
                If cn = 0 Then
                    Try
                        strtoaddress = taddress
                    Catch ex As Exception

                    End Try
                Else
                    Try
                        strtoaddress = strtoaddress & "," & taddress
                    Catch ex As Exception

                    End Try
                End If

                cn += 1
            Next
            sch.Receipients = strtoaddress
            db.ScheduledEmails.InsertOnSubmit(sch)
            ' A failed insert is caught below and only logged, so the caller receives no
            ' exception and the function returns False.
            db.SubmitChanges()

            ' Creates an Errorlog with a timestamped message. The catch does the same with the
            ' exception text and then falls through to the implicit False return.
            Dim success As New Errorlog(Now & vbNewLine & "Email scheduled ")
            Return True
        Catch ex As Exception
            Dim er As New Errorlog(Now & vbNewLine & "Email failed " & ex.Message.ToString)
        End Try

    End Function

    ''' <summary>
    ''' Rounds a value with a fractional part up to the next whole number by working on its text.
    ''' InStr finds the decimal point in the Double's string form, Left keeps the digits and the
    ''' point, and adding 1 converts that text back to a number. For 33.3, dotPosition is 3,
    ''' strUpToDot is "33." and the result is 34. A value of 85 has no point and is returned as 85.
    ''' For -2.5 the text "-2." gives -1.
    ''' </summary>
    Function roundUp(ByVal dblValue As Double) As Double
        Dim dotPosition As Long
        Dim strUpToDot As String

        dotPosition = InStr(1, dblValue, ".", CompareMethod.Text)
        If dotPosition > 0 Then
            strUpToDot = Left(dblValue, dotPosition)
            roundUp = strUpToDot + 1
        Else
            roundUp = dblValue
        End If

    End Function
    ''' <summary>
    ''' Builds the group email body. The group's GroupCodeLimits row supplies the totals and
    ''' AccountDetails formats them. One numbered block is then appended for each company with that
    ''' group code, before FillTags fills the shared placeholders. .First throws when groupcode has
    ''' no GroupCodeLimits row.
    ''' </summary>
    Function TagReplaceGroup(ByVal emailstr As String, ByVal id As Long, ByVal groupcode As String)
        Dim db As New DBDataContext(ConSettings.Ccnn)
        Dim Percent As Double = 0
        Dim cvalue As Double = 0
        Dim percentstr As Double = 0
        Dim i As Integer
        Dim greetme As String = ""

        Dim Group = (From q In db.GroupCodeLimits Where q.GroupCode = groupcode Select q).First
        Dim detailsstr As String = AccountDetails(Group.GroupCode, Group.Limit, Group.Balance, Group.Suspended)
        ' The group percentage is rounded up: a balance of 333 on a limit of 1000 gives 33.3 and
        ' then 34. The per-company percentages in the loop below are not rounded.
        Percent = roundUp((Group.Balance * 100) / Group.Limit)

        greetme = "Administrator"
        i = 1
        detailsstr = detailsstr & "<br />Company Details as follows<br />"
        ' Numbering starts at 1 and follows the order in which the query enumerates. With no
        ' matching companies, only the heading line is added to the details.
        Dim CompanySql = (From q In db.Companies Where q.GroupCode = groupcode Select q)

        For Each rst In CompanySql

            detailsstr = detailsstr & "<br />"
            detailsstr = detailsstr & i & ". "

            detailsstr = detailsstr & "Name: " & rst.Name & "<br />"
            detailsstr = detailsstr & "Limit: " & rst.Credit_Limit & "<br />"
            detailsstr = detailsstr & "Balance: " & rst.Credit_Balance & "<br />"
            detailsstr = detailsstr & "Percentage: " & ((rst.Credit_Balance * 100) / rst.Credit_Limit) & "<br />"
            detailsstr = detailsstr & "Suspended: " & rst.Suspended.ToString() & "<br />"

            i += 1
        Next

        ' type is fixed to "Company" and the groupcode argument fills two parameters, so
        ' {Groupcode} and {Value} receive the same text.
        Return FillTags(emailstr, id, greetme, groupcode, Percent, Group.Balance, Group.Limit, detailsstr, "Company", groupcode)
    End Function

    ''' <summary>
    ''' Fills the placeholders that the user, company and group templates share, and wraps the
    ''' result in the header and footer of company id's settings.
    ''' </summary>
    Private Function FillTags(ByVal emailstr As String, ByVal id As Long, ByVal greetme As String, ByVal groupcode As String, ByVal Percent As Double, ByVal balance As Double, ByVal limit As Double, ByVal detailsstr As String, ByVal type As String, ByVal value As String) As String
        ' Header and footer start empty, so a failed setting lookup still lets the method return
        ' the body.
        Dim EmailHeader, EmailFooter As String
        EmailFooter = String.Empty
        EmailHeader = String.Empty
        Try
            ' Replacements run in this order and stop at the first exception, which the empty
            ' Catch swallows. If the header lookup throws, no placeholders are replaced and both
            ' header and footer stay empty. String.Replace is case-sensitive, so {name} is not
            ' matched by {Name}. Numeric and date values are converted to text when passed as the
            ' replacement, so a Percent of 34 becomes "34".
            Try
                EmailHeader = GetCompanySettingInfo(id, "Email_Header")
                EmailFooter = GetCompanySettingInfo(id, "Email_Footer")
                emailstr = emailstr.Replace("{Name}", greetme)
                emailstr = emailstr.Replace("{Groupcode}", groupcode)
                emailstr = emailstr.Replace("{AccountsEmail}", ConSettings.AccountsDeptEmail)
                emailstr = emailstr.Replace("{Percent}", Percent)
                emailstr = emailstr.Replace("{Balance}", balance)
                emailstr = emailstr.Replace("{Limit}", limit)
                emailstr = emailstr.Replace("{Details}", detailsstr)
                emailstr = emailstr.Replace("{SupportEmail}", GetCompanySettingInfo(id, "Support_Email_Address"))
                emailstr = emailstr.Replace("{Date}", Now)
                emailstr = emailstr.Replace("{type}", type)
                emailstr = emailstr.Replace("{Value}", value)
            Catch ex As Exception

            End Try

        Finally

        End Try
        Return EmailHeader & emailstr & EmailFooter
    End Function

End Class
