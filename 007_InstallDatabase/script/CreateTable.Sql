CREATE TABLE tblUser (
	UserId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	UserName nvarchar(120) NOT NULL,
	Password nvarchar(50) NOT NULL,
	FirstName nvarchar(100) NULL,
	LastName nvarchar(100) NULL,
	Company nvarchar(300) NULL,
	ClickTracking bit NOT NULL DEFAULT 0,
	OpenDetection bit NOT NULL DEFAULT 0,
	FromEmail nvarchar(120) NOT NULL,
	FromName nvarchar(100) NULL,
	RoleId int NOT NULL,
	DefaultUrl nvarchar(300) NULL
)

CREATE TABLE tblRole (
	RoleId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	RoleName nvarchar(100) NOT NULL
)

CREATE TABLE tblAction (
	ActionId int NOT NULL PRIMARY KEY,
	ActionName nvarchar(100) NOT NULL
)

CREATE TABLE tblRoleAction (
	RoleId int NOT NULL,
	ActionId int NOT NULL,
	PRIMARY KEY (RoleId, ActionId)
)

CREATE TABLE tblMenuHead (
	TagId int NOT NULL PRIMARY KEY,
	TagName nvarchar(50) NOT NULL,
	TagPageName nvarchar(100) NOT NULL
)

CREATE TABLE tblMenuSub (
	SubTagId int NOT NULL PRIMARY KEY,
	ParentTagId int NOT NULL,
	SubTagName nvarchar(50) NOT NULL,
	OrderBy int NOT NULL,
	SubTagPageName nvarchar(100) NOT NULL,
	ActionId int NOT NULL
)

CREATE TABLE enumSex (
	SexId int NOT NULL PRIMARY KEY,
	SexName nvarchar(20) NOT NULL,
	SexDescription nvarchar(50) NOT NULL
)

CREATE TABLE enumEmailFormat (
	FormatId int NOT NULL PRIMARY KEY,
	FormatName nvarchar(50) NOT NULL,
	FormatDes nvarchar(200) NOT NULL
)

CREATE TABLE enumSetting (
	SmtpServer nvarchar(50) NULL,
	SmtpUser nvarchar(50) NULL,
	SmtpPass nvarchar(50) NULL,
	ApplicationUrl nvarchar(300) NULL,
	CatchAllDomain nvarchar(50) NULL,
	PopServer nvarchar(50) NULL,
	PopUser nvarchar(50) NULL,
	PopPass nvarchar(50) NULL,
	SoftReturn int NOT NULL DEFAULT 0,
	AutoBounced bit NOT NULL DEFAULT 0,
	MultiThread bit NOT NULL DEFAULT 0,
	DirectSend bit NOT NULL DEFAULT 0,
	ProductKey nvarchar(50) NULL,
	strCode nvarchar(100) NULL
)

CREATE TABLE tblGroup (
	GroupId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	GroupGUID varchar(36) NOT NULL DEFAULT CONVERT(varchar(36), NEWID()),
	GroupName nvarchar(300) NOT NULL,
	GroupDescription nvarchar(2000) NULL,
	OwnerId int NOT NULL,
	ReplyToEmail nvarchar(120) NULL,
	UseConfirmText bit NOT NULL DEFAULT 0,
	DoubleOptin bit NOT NULL DEFAULT 0,
	ConfirmText ntext NULL,
	OptinRedirectUrl nvarchar(300) NULL,
	OptoutRedirectUrl nvarchar(300) NULL,
	UseEmailUnSubscription bit NOT NULL DEFAULT 0,
	PopServer nvarchar(50) NULL,
	PopUser nvarchar(50) NULL,
	PopPass nvarchar(50) NULL,
	EmailUnSubScriptionResponder ntext NULL,
	AutoBounced bit NOT NULL DEFAULT 0,
	ConfirmTextSubject nvarchar(300) NULL,
	EmailFormat int NOT NULL DEFAULT 1,
	DblOptinUrl nvarchar(300) NULL,
	isDel bit NOT NULL DEFAULT 0
)

CREATE TABLE tblCampaign (
	CamId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	CamGuid uniqueidentifier NOT NULL DEFAULT NEWID(),
	CamName nvarchar(300) NOT NULL,
	GroupId int NOT NULL,
	OwnerId int NOT NULL,
	Subject nvarchar(300) NULL,
	HtmlBody ntext NULL,
	TextBody ntext NULL,
	UseHtmlEditor bit NOT NULL DEFAULT 0,
	IsLock bit NOT NULL DEFAULT 0,
	DateAdd datetime NOT NULL DEFAULT GETDATE()
)

CREATE TABLE tblEmailAddress (
	EmailId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	OwnerId int NOT NULL,
	EmailAddress nvarchar(120) NOT NULL,
	FirstName nvarchar(100) NULL,
	LastName nvarchar(200) NULL,
	Sex int NOT NULL DEFAULT 2,
	Company nvarchar(300) NULL,
	Address nvarchar(200) NULL,
	PostCode nvarchar(10) NULL,
	City nvarchar(100) NULL,
	Country nvarchar(100) NULL,
	OtherInfo1 nvarchar(1000) NULL,
	OtherInfo2 nvarchar(1000) NULL,
	ReturnEmail bit NOT NULL DEFAULT 0,
	BadEmail bit NOT NULL DEFAULT 0,
	isBlock bit NOT NULL DEFAULT 0
)

CREATE TABLE tblEmailGroupLink (
	EmailId int NOT NULL,
	GroupId int NOT NULL,
	isHtml bit NOT NULL DEFAULT 1,
	isConfirm bit NOT NULL DEFAULT 1,
	Unsubscribed bit NOT NULL DEFAULT 0,
	CategoryId int NOT NULL DEFAULT -1,
	DateAdd datetime NOT NULL DEFAULT GETDATE(),
	DateUpdate datetime NOT NULL DEFAULT GETDATE(),
	DateUnsub datetime NULL,
	PRIMARY KEY (EmailId, GroupId)
)

CREATE TABLE tblSchedule (
	ScheduleId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	CamId int NOT NULL,
	GroupId int NOT NULL,
	SendDate datetime NOT NULL,
	IsSubCategory bit NOT NULL DEFAULT 0,
	CategoryWhere nvarchar(300) NULL,
	isDone bit NOT NULL DEFAULT 0
)

CREATE TABLE tblCamSent (
	SentId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	CamId int NOT NULL,
	GroupId int NOT NULL,
	GroupName nvarchar(300) NULL,
	CategoryWhere nvarchar(300) NULL,
	IsSubCategory bit NOT NULL DEFAULT 0,
	SentTime datetime NOT NULL DEFAULT GETDATE(),
	TotalEmails int NOT NULL DEFAULT 0,
	NrOfSuccessful int NOT NULL DEFAULT 0,
	NrOfBadEmail int NOT NULL DEFAULT 0,
	Status int NOT NULL DEFAULT 0,
	LastActivity datetime NOT NULL DEFAULT GETDATE()
)

CREATE TABLE tblSent (
	SentId int NOT NULL,
	EmailId int NOT NULL,
	isSent bit NOT NULL DEFAULT 0,
	isBad bit NOT NULL DEFAULT 0,
	isErr bit NOT NULL DEFAULT 0,
	PRIMARY KEY (SentId, EmailId)
)

CREATE TABLE tblSentErr (
	SentId int NOT NULL,
	EmailId int NOT NULL,
	RetryNr int NOT NULL DEFAULT 1,
	isDone bit NOT NULL DEFAULT 0,
	PRIMARY KEY (SentId, EmailId)
)

CREATE TABLE tblLink (
	LinkId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	LinkGuid varchar(36) NOT NULL DEFAULT CONVERT(varchar(36), NEWID()),
	CamId int NOT NULL,
	Url nvarchar(500) NULL,
	FullUrl nvarchar(500) NULL
)

CREATE TABLE tblClick (
	ClickId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	LinkId int NOT NULL,
	EmailId int NOT NULL,
	ClickTime datetime NOT NULL DEFAULT GETDATE()
)

CREATE TABLE tblOpen (
	OpenId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	CamId int NOT NULL,
	EmailId int NOT NULL,
	OpenTime datetime NOT NULL DEFAULT GETDATE(),
	OpenIp varchar(19) NULL
)

CREATE TABLE tblReturn (
	ReturnId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	EmailId int NOT NULL,
	CamId int NULL,
	ReturnTime datetime NOT NULL DEFAULT GETDATE()
)

CREATE TABLE tblErrLog (
	ErrId int IDENTITY(1,1) NOT NULL PRIMARY KEY,
	ErrTime datetime NOT NULL DEFAULT GETDATE(),
	ErrDes nvarchar(500) NULL
)
