' Keeps the program's configuration in shared fields so any code can read it without passing it
' around. GetConnectionValues fills them. It first takes the two connection strings from the
' application settings, then reads one row of the Settings_Globals table through a LINQ to SQL
' data context and copies its columns into the fields. Call it before reading any other field,
' because until then strings are Nothing, numbers 0 and Booleans False. It reports failure only to
' the Windows event log, so callers cannot tell whether loading worked.
Imports System.Data.Linq.SqlClient
Imports System.Data.SqlClient
Imports System.Data.Linq

Public Class ConSettings

#Region "Settings"
    Public Shared Ip As String
    Public Shared CubeDB As String
    Public Shared RightfaxDB As String
    Public Shared Username As String
    Public Shared Password As String
    Public Shared RFcnn As String  'Rightfax connectionString
    Public Shared Ccnn As String   'Credit connection string
    Public Shared ApplicationDBName As String
    Public Shared BaseUrl As String
    Public Shared DefaultId As Integer 'default Company id
    Public Shared RightFaxServerIP As String
    Public Shared RightDatabaseName As String
    Public Shared InboundGroupcode As String
    Public Shared ImpersonationUsername As String
    Public Shared ImpersonationDomain As String
    Public Shared ImpersonationPassword As String
    Public Shared MailServer As String
    Public Shared MailPassword As String
    Public Shared MailUsername As String
    Public Shared FromEmail As String
    Public Shared BulkFaxRecipients As String
    Public Shared AccountsDeptEmail As String
    Public Shared ServiceTimerInterval As Integer
    Public Shared PolicyURL As String
    Public Shared ReportSizeLimit As Double
    Public Shared ReportFileSizeLimit As Double
    Public Shared LimitGroupcodes As Boolean
    Public Shared InviteExpiryDays As Integer
    Public Shared DefaultRouteType As String
    Public Shared ReleaseNotesPath As String
    Public Shared OffineExcelPath As String
    Public Shared ManualsPath As String
    Public Shared ReportFilesPath As String
    Public Shared EnableBilling As String
    Public Shared Corporate As String
    Public Shared EnableNumberBank As String
    Public Shared EnableNumberBankSelection As String
    Public Shared EnableProvisionImmediately As String
    Public Shared SendEmails As String
    Public Shared callbackurl As String
    Public Shared API_URL As String
    Public Shared EnableUsername As String
    Public Shared SendInvitationsToAdministrator As String
    Public Shared WindowsAuthentication As String
    Public Shared ContactSubject As String
#End Region

    ''' <summary>
    ''' Reloads every database-backed setting on each call, so calling it again after the table
    ''' changes refreshes the shared values.
    ''' </summary>
    Public Shared Sub GetConnectionValues()
        ' Ccnn must be set before the data context below is built, because that context connects
        ' with it.
        Ccnn = My.Settings.CubeCnn
        RFcnn = My.Settings.RightfaxCnn

        Dim m As Settings_Global
        ' The data context does not query when it is created, so a bad connection string only
        ' fails inside the Try, at the query.
        Dim db As New DBDataContext(Ccnn)

        Try
            ' First throws if the table has no rows, and that is caught below with no field
            ' changed. With no ordering, any one of several rows may be the one returned.
            m = (From q In db.Settings_Globals Select q).First

            ' Fields are set one by one, so an exception partway leaves earlier fields with new
            ' values and later fields with old ones.
            ApplicationDBName = m.ApplicationDBName
            BaseUrl = m.BaseURL
            DefaultId = m.DefaultCompanyID
            RightFaxServerIP = m.RightFaxServerIP
            RightDatabaseName = m.RightFaxDBNAme
            InboundGroupcode = m.InboundGroupcode
            ImpersonationUsername = m.ADusername
            ImpersonationDomain = m.ADDomainString
            ImpersonationPassword = m.ADPass
            MailServer = m.EmailServer
            MailPassword = m.EmailPassword
            MailUsername = m.EmailUsername
            FromEmail = m.FromEmail
            BulkFaxRecipients = m.BulkFaxRecipients
            AccountsDeptEmail = m.AccountsDeptEmail
            ServiceTimerInterval = m.TimerInterval
            PolicyURL = m.PolicyURL
            ' Loaded from the row's ReportFileSizeLimit column.
            ReportSizeLimit = m.ReportFileSizeLimit
            InviteExpiryDays = m.InvitationExpiryDays
            LimitGroupcodes = m.LimitGroupCodes
            DefaultRouteType = m.DefaultRouteType
            ReleaseNotesPath = m.ReleaseNotesPath
            OffineExcelPath = m.OffineExcelPath
            ManualsPath = m.ManualsPath
            ReportFilesPath = m.ReportFilesPath
            EnableBilling = m.EnableBilling
            Corporate = m.Corporate
            EnableNumberBank = m.EnableNumberBank
            EnableNumberBankSelection = m.EnableNumberBankSelection
            EnableProvisionImmediately = m.EnableProvisionImmediately
            SendEmails = m.SendEmails
            callbackurl = m.Callback_url
            API_URL = m.API_URL
            EnableUsername = m.EnableUsername
            SendInvitationsToAdministrator = m.SendInvitationsToAdministrator
            ContactSubject = m.ContactSubject

        Catch ex As Exception
            ' The exception is logged and swallowed. WriteEntry with an unregistered source tries
            ' to register it, which can itself throw without administrative rights.
            Diagnostics.EventLog.WriteEntry("Prirenex Service", "Global Settings Error: " & ex.Message.ToString, Diagnostics.EventLogEntryType.Error)
        End Try

    End Sub

End Class
