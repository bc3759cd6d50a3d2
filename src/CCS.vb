Imports Microsoft.ApplicationBlocks.Data
Imports System.ServiceProcess
Imports System.Data.SqlClient


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class CCS

    Inherits System.ServiceProcess.ServiceBase

    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Running balance for the item being evaluated; bal, perc, lim and id are shared by every
    ''' Evaluate method and reset to zero by evaluate between passes.
    ''' </summary>
    Private bal As Double = 0
    ''' <summary>
    ''' Balance as a percentage of the limit, (bal * 100) / lim, which selects the notification
    ''' band.
    ''' </summary>
    Private perc As Double = 0
    Private lim As Double = 0
    Private id As Long = 0
    ''' <summary>
    ''' Group code of the company last read; set by EvaluateUsers and EvaluateCompany and not
    ''' cleared by evaluate.
    ''' </summary>
    Private group As String

    Public Sub New()

        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    'Service overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' The main entry point for the process
    <System.Diagnostics.DebuggerNonUserCode()> _
    <MTAThread()> _
    Shared Sub Main()
        ' ServiceBase.Run blocks, hosting this single service instance until the service control
        ' manager stops it.
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New CCS()}
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)
    End Sub

    ''' <summary>
    ''' Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "Service1"
    End Sub

    ''' <summary>
    ''' Timer that drives the periodic evaluation; its callback is tCheck_Tick, bound through
    ''' AddressOf when each instance is created.
    ''' </summary>
    Dim WithEvents tCheck As System.Threading.Timer


    Protected Overrides Sub OnStart(ByVal args() As String)
        ' One full evaluation runs synchronously before the timer exists, and the timer's 10 ms
        ' due time then starts a second pass almost at once.
        evaluate()
        ' Add code here to start your service. This method should set things
        ' in motion so your service can do its work.
        Dim el As New Errorlog(Now & vbNewLine & "On Start")
        Try
            ' CrankTimer catches and logs its own failures, so this handler only sees an exception
            ' raised outside that method.
            CrankTimer()
        Catch ex As Exception
            Dim infor As New Info(Now.ToString & "  onStart Sub Routine Failure " & ex.Message & ex.StackTrace)
        End Try
    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        Try
            ' If timer creation failed at start, tCheck is Nothing and this throws; the handler
            ' logs the failure instead of stopping the stop sequence.
            tCheck.Dispose()
        Catch ex As Exception
            Dim infor As New Info(Now.ToString & "  onStop Sub Routine Failure " & ex.Message & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Creates the first timer only when none exists, so a second call does not start a parallel
    ''' schedule.
    ''' </summary>
    Sub CrankTimer()
        Try
            If tCheck Is Nothing Then

                ' The first tick fires after 10 ms. The period is ServiceTimerInterval * 600000
                ' ms, for example 5 gives 3,000,000 ms (50 minutes), but tCheck_Tick disposes this
                ' timer on its first run and sets its own schedule.
                tCheck = New System.Threading.Timer(AddressOf tCheck_Tick, Nothing, 10, ConSettings.ServiceTimerInterval * 600000)
            End If
        Catch ex As Exception
            Dim el As New Errorlog(Now & vbNewLine & "Timer Initilaization Failure " & ex.Message & ex.StackTrace)
            Dim infor As New Info(Now.ToString & "  Timer Initilaization Failure " & ex.Message & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Runs the three checks in a fixed order: users, then companies, then group codes. Each check
    ''' is wrapped separately, so a failure in one does not skip the others.
    ''' </summary>
    Sub evaluate()
        ' Reloads the connection strings and settings on every run, so changed values apply from
        ' the next tick onward.
        ConSettings.GetConnectionValues()
        ' The shared fields are cleared before each pass so values from the previous pass do not
        ' carry over into it.
        bal = 0
        perc = 0
        lim = 0
        id = 0
        Try
            Dim el0 As New Errorlog(Now & vbNewLine & "EvaluateUsers")
            EvaluateUsers()
        Catch ex As Exception
            Dim er As New Errorlog("EvaluateUsers Error" & ex.Message.ToString)
        End Try

        bal = 0
        perc = 0
        lim = 0
        id = 0
        Try
            Dim el1 As New Errorlog(Now & vbNewLine & "EvaluateCompany")
            EvaluateCompany()
        Catch ex As Exception
            Dim er As New Errorlog("EvaluateCompany Error" & ex.Message.ToString)
        End Try

        bal = 0
        perc = 0
        lim = 0
        id = 0
        ' Group code limits are checked only when this setting is on.
        If ConSettings.LimitGroupcodes = True Then
            Try
                Dim el2 As New Errorlog(Now & vbNewLine & "EvaluateGroupCode")
                EvaluateGroupCode()
            Catch ex As Exception
                Dim er As New Errorlog("EvaluateGroupCode Error" & ex.Message.ToString)
            End Try
            bal = 0
            perc = 0
            lim = 0
            id = 0
        End If

    End Sub

    ''' <summary>
    ''' For each user with a nonzero limit, works out the percentage used and moves the stored
    ''' Credit_Level up to the matching band (80, 90, 95, 100). It sends the matching email only
    ''' when the level changes, so later ticks at the same band send nothing.
    ''' </summary>
    Sub EvaluateUsers()
        Try
            Dim dc As New DBDataContext(ConSettings.Ccnn)
            Try
                ' Users with a zero limit are excluded, so the division below always has a nonzero
                ' divisor.
                Dim qu = From q In dc.UserDatas Where q.Credit_Limit <> 0

                For Each ud In qu

                    id = ud.CompanyID
                    bal = ud.Credit_Balance
                    lim = ud.Credit_Limit

                    ' Example: balance 930 and limit 1000 give 93, which falls in the 90 band.
                    ' Below 80 no branch matches, and the stored level keeps its last value.
                    perc = ((bal * 100) / lim)

                    Dim user As String = ""
                    If perc >= 80 And perc < 90 And ud.Credit_Level <> 80 Then
                        ud.Credit_Level = 80
                        ' The new level is saved before the email is attempted, so a failed email
                        ' is not retried on the next tick.
                        dc.SubmitChanges()

                        Try
                            Dim e As New Emailer
                            e.buildEmail(ud.Userid, "Eighty_Percent_Limit_Email")
                        Catch ex As Exception
                            Dim el As New Errorlog(Now & vbNewLine & ex.Message.ToString)
                        End Try


                    ElseIf perc >= 90 And perc < 95 And ud.Credit_Level <> 90 Then
                        ud.Credit_Level = 90
                        dc.SubmitChanges()

                        Try
                            Dim e As New Emailer
                            e.buildEmail(ud.Userid, "Ninety_Percent_Limit_Email")
                        Catch ex As Exception
                            Dim el As New Errorlog(Now & vbNewLine & ex.Message.ToString)
                        End Try
                    ElseIf perc >= 95 And perc < 100 And ud.Credit_Level <> 95 Then
                        ud.Credit_Level = 95
                        dc.SubmitChanges()
                        Try
                            Dim e As New Emailer
                            e.buildEmail(ud.Userid, "NinetyFive_Percent_Limit_Email")
                        Catch ex As Exception
                            Dim el As New Errorlog(Now & vbNewLine & ex.Message.ToString)
                        End Try
                    ElseIf perc >= 100 And ((ud.Suspended <> True) And ud.Credit_Level <> 100) Then
                        ud.Credit_Level = 100
                        ' Level 100 is saved before the suspension steps. If those steps throw,
                        ' the branch condition excludes this user on later runs.
                        dc.SubmitChanges()
                        Try
                            ' First throws when the user's CompanyID matches no company, which
                            ' skips the suspension and the email through the outer handler.
                            Dim com = (From q In dc.Companies Where q.ID = ud.CompanyID).First
                            group = com.GroupCode

                            ' Looks up the handle of the configured inbound group in the RF
                            ' database. That handle is the group each suspended user is moved to.
                            Dim handle As Object = SqlHelper.ExecuteScalar(ConSettings.RFcnn, CommandType.Text, "select handle from groups where groupid=@groupid", New SqlParameter("@groupid", ConSettings.InboundGroupcode.ToString))
                            ' Suspension touches two databases: the userdata flag in the Ccnn
                            ' database, then the user's group in the RF database, keyed by the
                            ' same username.
                            SqlHelper.ExecuteNonQuery(ConSettings.Ccnn, CommandType.Text, "update userdata set Suspended=1 where username=@username", New SqlParameter("@username", If(ud.Username, "")))
                            SqlHelper.ExecuteNonQuery(ConSettings.RFcnn, CommandType.Text, "update users set groupid=@groupid where userid=@userid", New SqlParameter("@groupid", handle), New SqlParameter("@userid", If(ud.Username, "")))

                            Try
                                Dim e As New Emailer
                                e.buildEmail(ud.Userid, "Exceeded_Limit_Email")
                            Catch ex As Exception
                                Dim el As New Errorlog(Now & vbNewLine & ex.Message.ToString)
                            End Try
                        Catch ex As Exception
                            Dim el As New Errorlog(Now & vbNewLine & "user loading failed " & ex.Message.ToString)
                        End Try
                    End If

                Next
            Catch ex As Exception
                Dim el As New Errorlog(Now & vbNewLine & "user loading failed " & ex.Message.ToString)
            End Try
            dc.Dispose()
        Catch ex As Exception
            Dim el As New Errorlog(Now & vbNewLine & "EvaluateUsers failed " & ex.Message.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' For each company with a nonzero limit that is not yet at level 100, finds the top of its
    ''' parent chain and uses that company's administrator address for the notices. It then applies
    ''' the same percentage bands as users. At 100 it suspends users, and for companies other than
    ''' ID 1 it also suspends the whole company subtree.
    ''' </summary>
    Sub EvaluateCompany()
        Try
            Dim dc As New DBDataContext(ConSettings.Ccnn)
            Dim qu = From q In dc.Companies Where q.Credit_Limit <> 0 And q.Credit_Level <> 100

            For Each cmp In qu

                ' The shared id keeps this company's ID for the rest of the iteration, and the
                ' emails below use it.
                id = cmp.ID
                bal = cmp.Credit_Balance
                lim = cmp.Credit_Limit

                perc = ((bal * 100) / lim)

                group = cmp.GroupCode

                Dim top As Long = 0
                Dim topid As Long = 0
                ' Re-reads the same company so the parent walk starts from it.
                Dim q2 = From q In dc.Companies Where q.ID = id
                Dim q3 = q2.First
                Try
                    ' Reading ParentID throws when it has no value. The handler then treats the
                    ' company as its own top, so top equals topid and the loop below does not run.
                    top = q3.ParentID
                    topid = q3.ID
                Catch ex As Exception
                    top = q3.ID
                    topid = q3.ID
                End Try

                Dim count As Integer = 0
                Dim count2 As Integer = 0
                Try
                    ' The loop climbs while the last parent lookup succeeded and the parent
                    ' differs from the current company.
                    Do While count = 0 And top <> topid
                        Try
                            Dim q4 = From q In dc.Companies Where q.ID = top
                            Dim q5 = q4.First
                            ' Confirms in SQL that exactly one company row has this ID before
                            ' stepping further up. Any other count stops the walk at this company.
                            count2 = SqlHelper.ExecuteScalar(ConSettings.Ccnn, CommandType.Text, "select count(*) from company where id=@id", New SqlParameter("@id", q5.ID))
                            If count2 = 1 Then
                                count = 0
                                topid = q5.ID
                                top = q5.ParentID
                            Else
                                count = 1
                                top = q5.ID
                            End If
                        Catch exc As Exception

                            ' topid is the last company read successfully. Example: 12 → 5 → 1,
                            ' where company 1 has ParentID 0 (or NULL) and no company 0 exists. top
                            ' moves 5, 1, 0, the lookup of 0 throws, and top ends at 1. A company
                            ' that is its own parent ends the loop at once through its condition.
                            top = topid
                            count = 1
                        End Try
                    Loop
                Catch ex As Exception

                End Try

                ' The top company's settings row supplies the address that receives all notices
                ' for this company.
                Dim Query = From q In dc.Settings Where q.CompanyID = top
                Dim query2 = Query.FirstOrDefault
                Dim TopAdminEmail As String = ""
                Try
                    ' A null address, or no settings row for the top company, makes this throw,
                    ' which selects the fixed fallback address.
                    TopAdminEmail = query2.Administrator_Email_Address.ToString
                Catch ex As Exception
                    TopAdminEmail = "Provisioning@provider.example"
                End Try

                If perc >= 80 And perc < 90 And cmp.Credit_Level <> 80 Then
                    cmp.Credit_Level = 80
                    dc.SubmitChanges()
                    Try
                        Dim e As New Emailer
                        e.buildEmailC(id, "Eighty_Percent_Limit_Email_Company", TopAdminEmail)

                    Catch ex As Exception
                        Dim el As New Errorlog(Now & vbNewLine & ex.Message.ToString)
                    End Try


                ElseIf perc >= 90 And perc < 95 And cmp.Credit_Level <> 90 Then
                    cmp.Credit_Level = 90
                    dc.SubmitChanges()

                    Try
                        Dim e As New Emailer
                        e.buildEmailC(id, "Ninety_Percent_Limit_Email_Company", TopAdminEmail)

                    Catch ex As Exception
                        Dim el As New Errorlog(Now & vbNewLine & ex.Message.ToString)
                    End Try
                ElseIf perc >= 95 And perc < 100 And cmp.Credit_Level <> 95 Then
                    cmp.Credit_Level = 95
                    dc.SubmitChanges()
                    Try
                        Dim e As New Emailer
                        e.buildEmailC(id, "NinetyFive_Percent_Limit_Email_Company", TopAdminEmail)

                    Catch ex As Exception
                        Dim el As New Errorlog(Now & vbNewLine & ex.Message.ToString)
                    End Try
                ElseIf perc >= 100 And ((cmp.Suspended <> True) And cmp.Credit_Level <> 100) Then
                    cmp.Credit_Level = 100
                    dc.SubmitChanges()

                    Try
                        Dim strUserid As String = ""
                        Dim strUname As String = ""

                        ' Company 1 is handled on its own path. Only its outbound-only users are
                        ' suspended, except those whose membership address contains a fixed domain
                        ' string, and no company row is marked Suspended.
                        If id = 1 Then
                            Try
                                ' ToDataTable converts the stored procedure result into rows with
                                ' Userid and Username columns, which the loop reads.
                                Dim dt As DataTable = ToDataTable(dc.GetOutboundOnly(1))

                                Dim handle As Object = SqlHelper.ExecuteScalar(ConSettings.RFcnn, CommandType.Text, "select handle from groups where groupid=@groupid", New SqlParameter("@groupid", ConSettings.InboundGroupcode.ToString))

                                For Each dr As DataRow In dt.Rows

                                    strUserid = dr("Userid").ToString
                                    strUname = dr("Username").ToString
                                    ' A user with no membership row or address is not in the
                                    ' partner domain, so it is suspended.
                                    Dim email = From q In dc.aspnet_Memberships Where q.UserId = New Guid(strUserid) Select mail = q.Email
                                    ' A user with no membership row gets an empty string here, so
                                    ' Contains is false and the user is suspended.
                                    Dim email2 = If((email).FirstOrDefault, "")
                                    Try
                                        If email2.Contains("partner-domain.example") Then
                                            Continue For
                                        Else
                                            SqlHelper.ExecuteNonQuery(ConSettings.Ccnn, CommandType.Text, "update userdata set Suspended=1 where username=@username", New SqlParameter("@username", strUname))
                                            SqlHelper.ExecuteNonQuery(ConSettings.RFcnn, CommandType.Text, "update users set groupid=@groupid where userid=@userid", New SqlParameter("@groupid", handle), New SqlParameter("@userid", strUname))
                                        End If
                                    Catch ex As Exception
                                        Dim el As New Errorlog(Now & vbNewLine & ex.Message.ToString)
                                    End Try
                                Next
                                ' The exceeded notice is sent after all users are processed, even
                                ' when some individual suspensions were logged as failures.
                                Dim e As New Emailer
                                e.buildEmailC(id, "Exceeded_Limit_Email_Company", TopAdminEmail)
                            Catch ex As Exception
                                Dim el As New Errorlog(Now & vbNewLine & ex.Message.ToString)
                            End Try
                        Else

                            Try
                                'Normal Admin Level
                                Dim dt2 As DataTable = ToDataTable(dc.GetAllCompaniesByCompany(id))

                                For Each dr2 As DataRow In dt2.Rows
                                    Dim companyid As Integer = dr2("Id")
                                    Dim qu2 = From q In dc.Companies Where q.ID = companyid
                                    Dim qu3 = (qu2).First

                                    ' Each company's Suspended flag is saved straight away, before
                                    ' its users are processed.
                                    qu3.Suspended = 1
                                    dc.SubmitChanges()
                                    Dim dt As DataTable = ToDataTable(dc.GetOutboundOnly(companyid))
                                    ' The inbound group handle is fetched again for every company
                                    ' in the subtree.
                                    Dim handle As Object = SqlHelper.ExecuteScalar(ConSettings.RFcnn, CommandType.Text, "select handle from groups where groupid=@groupid", New SqlParameter("@groupid", ConSettings.InboundGroupcode.ToString))

                                    For Each dr As DataRow In dt.Rows
                                        ' Each user is wrapped on its own, so one failing user
                                        ' does not stop the rest of that company's users.
                                        Try
                                            strUname = dr("Username").ToString
                                            SqlHelper.ExecuteNonQuery(ConSettings.Ccnn, CommandType.Text, "update userdata set Suspended=1 where username=@username", New SqlParameter("@username", strUname))
                                            SqlHelper.ExecuteNonQuery(ConSettings.RFcnn, CommandType.Text, "update users set groupid=@groupid where userid=@userid", New SqlParameter("@groupid", handle), New SqlParameter("@userid", strUname))

                                        Catch ex As Exception
                                            Dim el As New Errorlog(Now & vbNewLine & ex.Message.ToString)
                                        End Try
                                    Next

                                Next

                                Dim e As New Emailer
                                e.buildEmailC(id, "Exceeded_Limit_Email_Company", TopAdminEmail)
                            Catch ex As Exception
                                Dim el As New Errorlog(Now & vbNewLine & ex.Message.ToString)
                            End Try
                        End If
                    Catch ex As Exception
                    End Try

                End If
            Next
            dc.Dispose()
        Catch ex As Exception
            Dim el As New Errorlog(Now & vbNewLine & "Company Error " & ex.Message.ToString)
        End Try
    End Sub
    'BOUNDARY CONDITION FOR CREDIT LIMIT EVALUATION OF FINAL DESTINATION
    '3) User Limit Max: User limit is evaluated
    '4) Company Limit Max: Company limit is evaluated
    '5) Company Group Limit: Company group limit is evaluated.

    Sub EvaluateGroupCode()
        ' For each group code limit with a nonzero limit, computes the percentage used and
        ' resolves the top company of that group code. Its settings address, or the accounts
        ' address as fallback, is passed to GroupCodeEmails, which applies the bands.
        Try
            Dim dc As New DBDataContext(ConSettings.Ccnn)
            Dim qu3 = From q In dc.GroupCodeLimits Where q.Limit <> 0

            For Each qu4 In qu3

                bal = qu4.Balance
                lim = qu4.Limit

                ' Example: balance 1000 against limit 800 gives 125, which reaches the 100 band in
                ' GroupCodeEmails.
                perc = ((bal * 100) / lim)
                Try
                    ' FindTop returns 0 when no company has the code. No settings row then has
                    ' CompanyID 0 unless one exists, and the address falls back below.
                    Dim top As Long = FindTop(qu4.GroupCode)
                    Dim Query = From q In dc.Settings Where q.CompanyID = top
                    Dim query2 = Query.FirstOrDefault


                    ' The null-conditional operator gives Nothing when there is no settings row,
                    ' instead of throwing here.
                    Dim GroupCodeAdminEmail As String = query2?.Administrator_Email_Address



                    Try
                        ' ToString on a null address, or when the top company has no settings
                        ' row, throws, which switches to the accounts department address.
                        GroupCodeAdminEmail = GroupCodeAdminEmail.ToString
                    Catch ex As Exception
                        GroupCodeAdminEmail = ConSettings.AccountsDeptEmail
                    End Try

                    ' Passes the percentage as a parameter instead of the shared field, so
                    ' GroupCodeEmails works only on its arguments.
                    GroupCodeEmails(perc, GroupCodeAdminEmail, top, qu4.GroupCode)
                Catch sx As Exception

                End Try

            Next
            dc.Dispose()
        Catch ex As Exception
            Dim el As New Errorlog(Now & vbNewLine & "Group code Error " & ex.Message.ToString)
        End Try
    End Sub
    'BOUNDARY CONDITION FOR GROUP CODE LIMIT EVALUATION TO LAST COMPANY TO SHUT DOWN GROUP FUNCTIONALITY

    Sub GroupCodeEmails(ByVal perc As Double, ByVal TopAdminEmail As String, ByVal idp As Long, ByVal groupcode As String)

        ' Uses its own data context, so the group limit row is re-read here and not taken from the
        ' caller's context.
        Dim dc As New DBDataContext(ConSettings.Ccnn)

        Try
            ' First throws if the group code has no limit row. The outer handler then logs it and
            ' nothing changes.
            Dim QUGroupcode = (From q In dc.GroupCodeLimits Where q.GroupCode = groupcode).First

            ' Same band rules as for users and companies: the level moves only when it differs, is
            ' saved first, and then the notice is sent. Email failures here are dropped without
            ' logging.
            If perc >= 80 And perc < 90 And (QUGroupcode.Credit_Level <> 80) Then
                Try
                    QUGroupcode.Credit_Level = 80
                    dc.SubmitChanges()

                    Try
                        Dim e As New Emailer
                        e.buildEmailGroup(idp, "Eighty_Percent_Limit_Email_Group", TopAdminEmail, groupcode)

                    Catch ex As Exception
                    End Try


                Catch ex As Exception

                End Try


            ElseIf perc >= 90 And perc < 95 And (QUGroupcode.Credit_Level <> 90) Then
                Try
                    QUGroupcode.Credit_Level = 90
                    dc.SubmitChanges()

                    Try
                        Dim e As New Emailer
                        e.buildEmailGroup(idp, "Ninety_Percent_Limit_Email_Group", TopAdminEmail, groupcode)

                    Catch ex As Exception
                    End Try
                Catch ex As Exception

                End Try
            ElseIf perc >= 95 And perc < 100 And (QUGroupcode.Credit_Level <> 95) Then
                Try
                    QUGroupcode.Credit_Level = 95
                    dc.SubmitChanges()

                    Try
                        Dim e As New Emailer
                        e.buildEmailGroup(idp, "NinetyFive_Percent_Limit_Email_Group", TopAdminEmail, groupcode)

                    Catch ex As Exception
                    End Try
                Catch ex As Exception

                End Try
            ElseIf perc >= 100 And ((QUGroupcode.Suspended <> True) And QUGroupcode.Credit_Level <> 100) Then
                Try

                    ' Level 100 is saved even if the suspension below is skipped, so this group is
                    ' not re-evaluated at 100 on later ticks.
                    QUGroupcode.Credit_Level = 100
                    dc.SubmitChanges()
                Catch ex As Exception

                End Try

                ' These two fixed group codes stop here: they get level 100 but no suspension and
                ' no exceeded email.
                If QUGroupcode.GroupCode = "AMV01" Or QUGroupcode.GroupCode = "AMV001" Then
                    Exit Sub
                End If


                Try
                    ' GET COMPANY ID'S OF RESPECTIVE GROUPCODE AND LOOP THROUGH THEM TO LOCK OUT GROUPCODE

                    Dim qu5 = (From q In dc.Companies Where (q.GroupCode = groupcode)).Select(Function(q) q.ID)

                    For Each comp In qu5
                        ' The group limit row is marked Suspended only inside the loop, so a group
                        ' code with no companies stays unsuspended, although the exceeded email is
                        ' still sent.
                        QUGroupcode.Suspended = 1
                        Try
                            dc.SubmitChanges()
                            Dim companyid As Integer = comp
                            Dim qu1 = From q In dc.Companies Where q.ID = companyid
                            Dim qu2 = (qu1).First
                            qu2.Suspended = 1
                            dc.SubmitChanges()
                            ' The company's outbound-only users are suspended in both databases,
                            ' as in EvaluateCompany.
                            Dim dt As DataTable = ToDataTable(dc.GetOutboundOnly(companyid))

                            Dim handle As Object = SqlHelper.ExecuteScalar(ConSettings.RFcnn, CommandType.Text, "select handle from groups where groupid=@groupid", New SqlParameter("@groupid", ConSettings.InboundGroupcode.ToString))

                            Dim strUname As String = ""

                            For Each dr As DataRow In dt.Rows

                                Try
                                    strUname = dr("Username").ToString
                                    SqlHelper.ExecuteNonQuery(ConSettings.Ccnn, CommandType.Text, "update userdata set Suspended=1 where username=@username", New SqlParameter("@username", strUname))
                                    SqlHelper.ExecuteNonQuery(ConSettings.RFcnn, CommandType.Text, "update users set groupid=@groupid where userid=@userid", New SqlParameter("@groupid", handle), New SqlParameter("@userid", strUname))

                                Catch ex As Exception
                                    Dim el As New Errorlog(Now & vbNewLine & "Groupcode Limit Error " & ex.Message.ToString)
                                End Try
                            Next

                        Catch ex As Exception
                            Dim el As New Errorlog(Now & vbNewLine & "Groupcode Limit Error " & ex.Message.ToString)
                        End Try

                    Next

                    ' The exceeded notice goes to the resolved admin address once, after all
                    ' companies are processed.
                    Dim e As New Emailer
                    e.buildEmailGroup(idp, "Exceeded_Limit_Email_Group", TopAdminEmail, groupcode)
                Catch ex As Exception
                    Dim el As New Errorlog(Now & vbNewLine & "Groupcode Limit Error2 " & ex.Message.ToString)
                End Try


            End If


        Catch ex As Exception
            Dim el As New Errorlog(Now & vbNewLine & "Company Emails Error " & ex.Message.ToString)
        End Try
    End Sub
    'BOUNDARY CONDITION FOR EACH COMPANY OWNED BY A PARTICULAR GROUPCODE

    Function FindTop(ByVal groupcode As String) As Long
        ' Starts from the first company with this group code and walks up parents while each
        ' parent stays in the same group code. Returns the last company reached, or 0 when no
        ' company has the code.
        Dim top As Long = 0
        Dim topid As Long = 0
        Dim dc As New DBDataContext(ConSettings.Ccnn)
        Try
            ' First throws when no company has this group code. The outer empty handler then
            ' leaves top at 0.
            Dim qu4 = (From q In dc.Companies Where (q.GroupCode = groupcode)).First
            Try

                top = qu4.ParentID
                topid = qu4.ID
            Catch ex As Exception
                top = qu4.ID
                topid = qu4.ID

            End Try

            Dim count As Integer = 0
            Dim countdb As Integer = 0

            Try

                Do While count = 0 And top <> topid

                    Try
                        ' The parent must also carry the same group code. Example: company 7
                        ' (group G, parent 3), company 3 (group G, parent 1), company 1 (group H).
                        ' The walk moves to 3, then the lookup of 1 in G throws, top is reset to
                        ' 3, and 3 is returned.
                        Dim qu2 = (From q In dc.Companies Where (q.GroupCode = groupcode And q.ID = top)).First
                        countdb = SqlHelper.ExecuteScalar(ConSettings.Ccnn, CommandType.Text, "select count(*) from company where id=@id and groupcode=@groupcode", New SqlParameter("@id", qu2.ID), New SqlParameter("@groupcode", If(groupcode, "")))

                        If countdb > 0 Then
                            count = 0

                            topid = qu2.ID
                            top = qu2.ParentID

                        Else
                            count = 1
                            top = qu2.ID

                        End If
                    Catch ex As Exception

                        ' On a failed lookup, top returns to the last company read in this group
                        ' code.
                        top = topid


                        count = 1

                    End Try

                Loop

            Catch ex As Exception
                Dim el As New Errorlog(Now & vbNewLine & "Top Error " & ex.Message.ToString)
            End Try

        Catch ex As Exception

        End Try
        Return top
    End Function
    ''' <summary>
    ''' Each tick disposes the running timer before evaluating, so a long evaluation cannot overlap
    ''' with the next tick of the same timer.
    ''' </summary>
    Protected Sub tCheck_Tick(ByVal state As Object)
        Try
            tCheck.Dispose()
            evaluate()
            tCheck.Dispose()

            Dim el As New Errorlog(Now & vbNewLine & "Ticking")
            ' The new schedule uses minutes: ServiceTimerInterval * 60000 ms, for example 5 gives
            ' 300,000 ms, both as due time and as period.
            tCheck = New System.Threading.Timer(AddressOf tCheck_Tick, Nothing, ConSettings.ServiceTimerInterval * 60000, ConSettings.ServiceTimerInterval * 60000)
        Catch ex As Exception
            Dim infor As New Info(Now.ToString & "  Tick Routine Failure " & ex.Message & ex.StackTrace)
            Try
                tCheck = New System.Threading.Timer(AddressOf tCheck_Tick, Nothing, ConSettings.ServiceTimerInterval * 60000, ConSettings.ServiceTimerInterval * 60000)
            Catch exx As Exception

            End Try
        Finally
            ' Finally runs on both paths. It disposes whichever timer the Try or Catch created and
            ' leaves this one as the running timer.
            If tCheck IsNot Nothing Then tCheck.Dispose()
            tCheck = New System.Threading.Timer(AddressOf tCheck_Tick, Nothing, ConSettings.ServiceTimerInterval * 60000, ConSettings.ServiceTimerInterval * 60000)
            ' A full collection is forced after every tick.
            GC.Collect()
        End Try
    End Sub
    ''' <summary>
    ''' Queues an email by inserting a ScheduledEmail row due now; sending it is left to whatever
    ''' reads that table. The result is True after the insert, or the default False when an
    ''' exception is logged.
    ''' </summary>
    Public Function sendEmail(toAddress As String(), fromAddress As String, body As String, subject As String, Optional isBodyHTML As Boolean = True, Optional attachement As String = "") As Boolean
        Dim sch As New ScheduledEmail
        Dim dc As New DBDataContext(ConSettings.Ccnn)
        Try
            sch.DateTimeToSend = Now()
            sch.BodyText = body
            sch.Subject = subject
            ' Format is set to "Html" on every call.
            sch.Format = "Html"
            Dim strtoaddress As String = ""
            Dim p As Integer = 0
            ' Recipients are joined with commas in array order, for example {"a","b","c"} becomes
            ' "a,b,c". An empty array gives an empty string.
            For Each Str As String In toAddress
                If p = 0 Then
                    Try
                        strtoaddress = Str
                    Catch ex As Exception

                    End Try
                Else
                    Try
                        strtoaddress = strtoaddress & "," & Str
                    Catch ex As Exception

                    End Try
                End If
                p = p + 1
            Next
            sch.Receipients = strtoaddress
            dc.ScheduledEmails.InsertOnSubmit(sch)
            dc.SubmitChanges()
            Dim eml As New Errorlog(Now & vbNewLine & "Email scheduled ")
            Return True

        Catch ex As Exception
            Dim el As New Errorlog(Now & vbNewLine & "Email failed " & ex.Message.ToString)
        End Try
    End Function
End Class
