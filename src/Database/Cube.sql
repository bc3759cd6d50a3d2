-- The Cube database: the tables and stored procedures that Cube Credit Service reads and writes.

CREATE TABLE Company (
    ID int NOT NULL PRIMARY KEY,
    Name nvarchar(100) NULL,
    ParentID int NULL,
    GroupCode nvarchar(50) NULL,
    Credit_Balance float NOT NULL DEFAULT 0,
    Credit_Limit float NOT NULL DEFAULT 0,
    Credit_Level int NOT NULL DEFAULT 0,
    Suspended bit NOT NULL DEFAULT 0
);

CREATE TABLE UserData (
    Userid uniqueidentifier NOT NULL PRIMARY KEY,
    Username nvarchar(256) NULL,
    CompanyID int NOT NULL,
    Credit_Balance float NOT NULL DEFAULT 0,
    Credit_Limit float NOT NULL DEFAULT 0,
    Credit_Level int NOT NULL DEFAULT 0,
    Suspended bit NOT NULL DEFAULT 0,
    OutboundOnly bit NOT NULL DEFAULT 0
);

CREATE TABLE aspnet_Membership (
    UserId uniqueidentifier NOT NULL PRIMARY KEY,
    Email nvarchar(256) NULL,
    LoweredEmail nvarchar(256) NULL
);

CREATE TABLE Settings (
    CompanyID int NOT NULL PRIMARY KEY,
    Administrator_Email_Address nvarchar(256) NULL,
    From_Email_Address nvarchar(256) NULL,
    Support_Email_Address nvarchar(256) NULL,
    Email_Header nvarchar(max) NULL,
    Email_Footer nvarchar(max) NULL,
    exceeded_limit_email nvarchar(max) NULL,
    eighty_percent_limit_email nvarchar(max) NULL,
    ninety_percent_limit_email nvarchar(max) NULL,
    ninetyfive_percent_limit_email nvarchar(max) NULL,
    exceeded_limit_email_company nvarchar(max) NULL,
    eighty_percent_limit_email_company nvarchar(max) NULL,
    ninety_percent_limit_email_company nvarchar(max) NULL,
    ninetyfive_percent_limit_email_company nvarchar(max) NULL,
    exceeded_limit_email_group nvarchar(max) NULL,
    eighty_percent_limit_email_group nvarchar(max) NULL,
    ninety_percent_limit_email_group nvarchar(max) NULL,
    ninetyfive_percent_limit_email_group nvarchar(max) NULL
);

CREATE TABLE Settings_Global (
    ApplicationDBName nvarchar(256) NULL,
    BaseURL nvarchar(256) NULL,
    DefaultCompanyID int NOT NULL DEFAULT 0,
    RightFaxServerIP nvarchar(256) NULL,
    RightFaxDBNAme nvarchar(256) NULL,
    InboundGroupcode nvarchar(50) NULL,
    ADusername nvarchar(256) NULL,
    ADDomainString nvarchar(256) NULL,
    ADPass nvarchar(256) NULL,
    EmailServer nvarchar(256) NULL,
    EmailPassword nvarchar(256) NULL,
    EmailUsername nvarchar(256) NULL,
    FromEmail nvarchar(256) NULL,
    BulkFaxRecipients nvarchar(max) NULL,
    AccountsDeptEmail nvarchar(256) NULL,
    TimerInterval int NOT NULL DEFAULT 0,
    PolicyURL nvarchar(256) NULL,
    ReportFileSizeLimit float NOT NULL DEFAULT 0,
    InvitationExpiryDays int NOT NULL DEFAULT 0,
    LimitGroupCodes bit NOT NULL DEFAULT 0,
    DefaultRouteType nvarchar(50) NULL,
    ReleaseNotesPath nvarchar(256) NULL,
    OffineExcelPath nvarchar(256) NULL,
    ManualsPath nvarchar(256) NULL,
    ReportFilesPath nvarchar(256) NULL,
    EnableBilling nvarchar(50) NULL,
    Corporate nvarchar(50) NULL,
    EnableNumberBank nvarchar(50) NULL,
    EnableNumberBankSelection nvarchar(50) NULL,
    EnableProvisionImmediately nvarchar(50) NULL,
    SendEmails nvarchar(50) NULL,
    Callback_url nvarchar(256) NULL,
    API_URL nvarchar(256) NULL,
    EnableUsername nvarchar(50) NULL,
    SendInvitationsToAdministrator nvarchar(50) NULL,
    ContactSubject nvarchar(256) NULL
);

CREATE TABLE GroupCodeLimits (
    GroupCode nvarchar(50) NOT NULL PRIMARY KEY,
    [Limit] float NOT NULL DEFAULT 0,
    Balance float NOT NULL DEFAULT 0,
    Credit_Level int NOT NULL DEFAULT 0,
    Suspended bit NOT NULL DEFAULT 0
);

CREATE TABLE ScheduledEmails (
    ID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    DateTimeToSend datetime NOT NULL,
    BodyText nvarchar(max) NULL,
    Subject nvarchar(256) NULL,
    Format nvarchar(20) NULL,
    Receipients nvarchar(max) NULL
);

CREATE TABLE SystemEmailTemplates (
    TemplateName nvarchar(100) NOT NULL PRIMARY KEY,
    Template nvarchar(max) NULL
);
GO

-- The company's outbound-only users.
CREATE PROCEDURE GetOutboundOnly @companyid int AS
SELECT Userid, Username FROM UserData WHERE CompanyID = @companyid AND OutboundOnly = 1
GO

-- The company and every company below it through ParentID.
CREATE PROCEDURE GetAllCompaniesByCompany @id int AS
WITH Tree (ID) AS (
    SELECT ID FROM Company WHERE ID = @id
    UNION ALL
    SELECT c.ID FROM Company c INNER JOIN Tree t ON c.ParentID = t.ID
)
SELECT ID AS Id FROM Tree
GO
