''' <summary>
''' LINQ to SQL mapping of the Cube database (src/Database/Cube.sql): the tables and stored
''' procedures that the service reads and writes.
''' </summary>
<Database(Name:="Cube")>
Public Class DBDataContext
    Inherits DataContext

    ''' <summary>
    ''' DataContext's constructor fills every public field of type Table(Of T) declared here, which
    ''' is why none is assigned in this class. A query on one is turned into SQL against the table
    ''' named in the row class's Table attribute.
    ''' </summary>
    Public UserDatas As Table(Of UserData)
    Public Companies As Table(Of Company)
    Public Settings As Table(Of Setting)
    Public Settings_Globals As Table(Of Settings_Global)
    Public aspnet_Memberships As Table(Of aspnet_Membership)
    Public GroupCodeLimits As Table(Of GroupCodeLimit)
    Public ScheduledEmails As Table(Of ScheduledEmail)
    Public SystemEmailTemplates As Table(Of SystemEmailTemplate)

    ''' <summary>
    ''' connection is a connection string. Emailer builds a new context from ConSettings.Ccnn in
    ''' each method that reads the database.
    ''' </summary>
    Public Sub New(ByVal connection As String)
        MyBase.New(connection)
    End Sub

    <FunctionAttribute(Name:="dbo.GetOutboundOnly")>
    Public Function GetOutboundOnly(<Parameter(DbType:="Int")> ByVal companyid As Integer?) As ISingleResult(Of GetOutboundOnlyResult)
        Return CType(ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod(), MethodInfo), companyid).ReturnValue, ISingleResult(Of GetOutboundOnlyResult))
    End Function

    <FunctionAttribute(Name:="dbo.GetAllCompaniesByCompany")>
    Public Function GetAllCompaniesByCompany(<Parameter(DbType:="Int")> ByVal id As Integer?) As ISingleResult(Of GetAllCompaniesByCompanyResult)
        Return CType(ExecuteMethodCall(Me, CType(MethodInfo.GetCurrentMethod(), MethodInfo), id).ReturnValue, ISingleResult(Of GetAllCompaniesByCompanyResult))
    End Function
End Class

<Table(Name:="dbo.UserData")>
Public Class UserData
    ''' <summary>
    ''' LINQ to SQL needs this key to update or delete a loaded row. TagReplace finds a user by it
    ''' with First, which throws when no row matches.
    ''' </summary>
    <Column(IsPrimaryKey:=True)> Public Property Userid As Guid
    <Column> Public Property Username As String
    <Column> Public Property CompanyID As Integer
    <Column> Public Property Credit_Balance As Double
    ''' <summary>
    ''' Emailer divides Credit_Balance * 100 by this limit, so a balance of 125 on a limit of 500
    ''' gives 25. Because the values are Double, a limit of 0 gives Infinity or NaN rather than an
    ''' exception.
    ''' </summary>
    <Column> Public Property Credit_Limit As Double
    <Column> Public Property Credit_Level As Integer
    <Column> Public Property Suspended As Boolean
End Class

<Table(Name:="dbo.Company")>
Public Class Company
    <Column(IsPrimaryKey:=True)> Public Property ID As Integer
    <Column> Public Property Name As String
    ''' <summary>
    ''' Nullable, so a NULL parent reads as Nothing. A NULL in a column mapped to a non-nullable
    ''' type makes the read throw.
    ''' </summary>
    <Column> Public Property ParentID As Integer?
    ''' <summary>
    ''' No association ties this to GroupCodeLimit.GroupCode, so any link between the two is a join
    ''' written by hand.
    ''' </summary>
    <Column> Public Property GroupCode As String
    <Column> Public Property Credit_Balance As Double
    <Column> Public Property Credit_Limit As Double
    <Column> Public Property Credit_Level As Integer
    <Column> Public Property Suspended As Boolean
End Class

<Table(Name:="dbo.Settings")>
Public Class Setting
    ''' <summary>
    ''' GetCompanySettingInfo reads columns of dbo.Settings by name through raw SQL, so it is not
    ''' limited to the two mapped here.
    ''' </summary>
    <Column(IsPrimaryKey:=True)> Public Property CompanyID As Integer
    <Column> Public Property Administrator_Email_Address As String
End Class

''' <summary>
''' No column is marked as primary key, so LINQ to SQL can read this row but throws on an insert,
''' update or delete submitted through the context.
''' </summary>
<Table(Name:="dbo.Settings_Global")>
Public Class Settings_Global
    <Column> Public Property ApplicationDBName As String
    <Column> Public Property BaseURL As String
    <Column> Public Property DefaultCompanyID As Integer
    <Column> Public Property RightFaxServerIP As String
    <Column> Public Property RightFaxDBNAme As String
    <Column> Public Property InboundGroupcode As String
    <Column> Public Property ADusername As String
    <Column> Public Property ADDomainString As String
    <Column> Public Property ADPass As String
    <Column> Public Property EmailServer As String
    <Column> Public Property EmailPassword As String
    <Column> Public Property EmailUsername As String
    <Column> Public Property FromEmail As String
    <Column> Public Property BulkFaxRecipients As String
    <Column> Public Property AccountsDeptEmail As String
    <Column> Public Property TimerInterval As Integer
    <Column> Public Property PolicyURL As String
    <Column> Public Property ReportFileSizeLimit As Double
    <Column> Public Property InvitationExpiryDays As Integer
    <Column> Public Property LimitGroupCodes As Boolean
    <Column> Public Property DefaultRouteType As String
    <Column> Public Property ReleaseNotesPath As String
    <Column> Public Property OffineExcelPath As String
    <Column> Public Property ManualsPath As String
    <Column> Public Property ReportFilesPath As String
    <Column> Public Property EnableBilling As String
    <Column> Public Property Corporate As String
    <Column> Public Property EnableNumberBank As String
    <Column> Public Property EnableNumberBankSelection As String
    <Column> Public Property EnableProvisionImmediately As String
    <Column> Public Property SendEmails As String
    <Column> Public Property Callback_url As String
    <Column> Public Property API_URL As String
    <Column> Public Property EnableUsername As String
    <Column> Public Property SendInvitationsToAdministrator As String
    <Column> Public Property ContactSubject As String
End Class

<Table(Name:="dbo.aspnet_Membership")>
Public Class aspnet_Membership
    <Column(IsPrimaryKey:=True)> Public Property UserId As Guid
    <Column> Public Property Email As String
    <Column> Public Property LoweredEmail As String
End Class

<Table(Name:="dbo.GroupCodeLimits")>
Public Class GroupCodeLimit
    <Column(IsPrimaryKey:=True)> Public Property GroupCode As String
    <Column> Public Property Limit As Double
    <Column> Public Property Balance As Double
    <Column> Public Property Credit_Level As Integer
    <Column> Public Property Suspended As Boolean
End Class

<Table(Name:="dbo.ScheduledEmails")>
Public Class ScheduledEmail
    ''' <summary>
    ''' IsDbGenerated leaves ID out of the INSERT, and AutoSync.OnInsert reads the new value back
    ''' after SubmitChanges. LINQ to SQL fetches it with SCOPE_IDENTITY(), which Server.Rewrite
    ''' turns into last_insert_rowid().
    ''' </summary>
    <Column(IsPrimaryKey:=True, IsDbGenerated:=True, AutoSync:=AutoSync.OnInsert)> Public Property ID As Integer
    <Column> Public Property DateTimeToSend As DateTime
    <Column> Public Property BodyText As String
    <Column> Public Property Subject As String
    <Column> Public Property Format As String
    <Column> Public Property Receipients As String
End Class

<Table(Name:="dbo.SystemEmailTemplates")>
Public Class SystemEmailTemplate
    <Column(IsPrimaryKey:=True)> Public Property TemplateName As String
    <Column> Public Property Template As String
End Class

''' <summary>
''' Has no Table attribute; it only receives the result rows of dbo.GetOutboundOnly, matched by
''' column name.
''' </summary>
Public Class GetOutboundOnlyResult
    <Column> Public Property Userid As Guid
    <Column> Public Property Username As String
End Class

Public Class GetAllCompaniesByCompanyResult
    <Column> Public Property Id As Integer
End Class
