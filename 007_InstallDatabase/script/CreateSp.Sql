CREATE PROCEDURE Proc_MenuGetUserHeader
	@UserId int
AS
SET NOCOUNT ON
SELECT TagId, TagName, TagPageName
FROM tblMenuHead
WHERE TagId IN (SELECT s.ParentTagId FROM tblMenuSub s JOIN vwUserAction a ON a.ActionId = s.ActionId WHERE a.UserId = @UserId)
ORDER BY TagId
--qqOne--
CREATE PROCEDURE Proc_MenuGetUserSub
	@UserId int,
	@TagId int
AS
SET NOCOUNT ON
SELECT SubTagId, SubTagName, SubTagPageName
FROM tblMenuSub
WHERE ParentTagId = @TagId AND ActionId IN (SELECT ActionId FROM vwUserAction WHERE UserId = @UserId)
ORDER BY OrderBy
--qqOne--
CREATE PROCEDURE Proc_GetRoleIndex
	@RoleId int
AS
SET NOCOUNT ON
SELECT COUNT(*) FROM tblRole WHERE RoleName < (SELECT RoleName FROM tblRole WHERE RoleId = @RoleId)
--qqOne--
CREATE PROCEDURE MyProc_GetListIndex
	@GroupId int
AS
SET NOCOUNT ON
SELECT COUNT(*) FROM tblGroup WHERE isDel = 0 AND GroupName < (SELECT GroupName FROM tblGroup WHERE GroupId = @GroupId)
--qqOne--
CREATE PROCEDURE Proc_UserAdd
	@UserName nvarchar(120),
	@Password nvarchar(50),
	@FirstName nvarchar(100),
	@LastName nvarchar(100),
	@Company nvarchar(300),
	@ClickTracking bit,
	@OpenDetection bit,
	@FromEmail nvarchar(120),
	@FromName nvarchar(100),
	@RoleId int,
	@DefaultUrl nvarchar(300)
AS
SET NOCOUNT ON
INSERT INTO tblUser (UserName, Password, FirstName, LastName, Company, ClickTracking, OpenDetection, FromEmail, FromName, RoleId, DefaultUrl)
VALUES (@UserName, @Password, @FirstName, @LastName, @Company, @ClickTracking, @OpenDetection, @FromEmail, @FromName, @RoleId, @DefaultUrl)
--qqOne--
CREATE PROCEDURE Proc_UserUpdate
	@UserId int,
	@UserName nvarchar(120),
	@Password nvarchar(50),
	@FirstName nvarchar(100),
	@LastName nvarchar(100),
	@Company nvarchar(300),
	@ClickTracking bit,
	@OpenDetection bit,
	@FromEmail nvarchar(120),
	@FromName nvarchar(100),
	@RoleId int,
	@DefaultUrl nvarchar(300)
AS
SET NOCOUNT ON
UPDATE tblUser SET UserName = @UserName, Password = @Password, FirstName = @FirstName, LastName = @LastName,
	Company = @Company, ClickTracking = @ClickTracking, OpenDetection = @OpenDetection, FromEmail = @FromEmail,
	FromName = @FromName, RoleId = @RoleId, DefaultUrl = @DefaultUrl
WHERE UserId = @UserId
--qqOne--
CREATE PROCEDURE Proc_UserDel
	@UserId int
AS
SET NOCOUNT ON
DELETE FROM tblUser WHERE UserId = @UserId
--qqOne--
CREATE PROCEDURE Proc_RoleDel
	@RoleId int,
	@MoveToId int
AS
SET NOCOUNT ON
UPDATE tblUser SET RoleId = @MoveToId WHERE RoleId = @RoleId
DELETE FROM tblRoleAction WHERE RoleId = @RoleId
DELETE FROM tblRole WHERE RoleId = @RoleId
--qqOne--
CREATE PROCEDURE Proc_SettingUpdate
	@SmtpServer nvarchar(50),
	@smtpUser nvarchar(50),
	@SmtpPass nvarchar(50),
	@ApplicationUrl nvarchar(300),
	@CatchAllDomain nvarchar(50),
	@SoftReturn int,
	@PopServer nvarchar(50),
	@PopUser nvarchar(50),
	@PopPass nvarchar(50),
	@AutoBounced bit,
	@DirectSend bit,
	@MultiThread bit
AS
SET NOCOUNT ON
IF NOT EXISTS (SELECT * FROM enumSetting)
	INSERT INTO enumSetting (SoftReturn) VALUES (0)
UPDATE enumSetting SET SmtpServer = @SmtpServer, SmtpUser = @smtpUser, SmtpPass = @SmtpPass, ApplicationUrl = @ApplicationUrl,
	CatchAllDomain = @CatchAllDomain, SoftReturn = @SoftReturn, PopServer = @PopServer, PopUser = @PopUser, PopPass = @PopPass,
	AutoBounced = @AutoBounced, DirectSend = @DirectSend, MultiThread = @MultiThread
--qqOne--
CREATE PROCEDURE Proc_ErrLog
	@ErrDes nvarchar(500)
AS
SET NOCOUNT ON
INSERT INTO tblErrLog (ErrDes) VALUES (@ErrDes)
--qqOne--
CREATE PROCEDURE Proc_GroupAdd
	@GroupName nvarchar(300),
	@GroupDescription nvarchar(2000),
	@OwnerId int,
	@ReplyToEmail nvarchar(120),
	@UseConfirmText bit,
	@DoubleOptin bit,
	@ConfirmText ntext,
	@OptinRedirectUrl nvarchar(300),
	@OptoutRedirectUrl nvarchar(300),
	@UseEmailUnSubscription bit,
	@PopServer nvarchar(50),
	@PopUser nvarchar(50),
	@PopPass nvarchar(50),
	@EmailResponder ntext,
	@AutoBounced bit,
	@ConfirmTextSubject nvarchar(300),
	@EmailFormat int,
	@DblOptinUrl nvarchar(300)
AS
SET NOCOUNT ON
INSERT INTO tblGroup (GroupName, GroupDescription, OwnerId, ReplyToEmail, UseConfirmText, DoubleOptin, ConfirmText,
	OptinRedirectUrl, OptoutRedirectUrl, UseEmailUnSubscription, PopServer, PopUser, PopPass,
	EmailUnSubScriptionResponder, AutoBounced, ConfirmTextSubject, EmailFormat, DblOptinUrl)
VALUES (@GroupName, @GroupDescription, @OwnerId, @ReplyToEmail, @UseConfirmText, @DoubleOptin, @ConfirmText,
	@OptinRedirectUrl, @OptoutRedirectUrl, @UseEmailUnSubscription, @PopServer, @PopUser, @PopPass,
	@EmailResponder, @AutoBounced, @ConfirmTextSubject, @EmailFormat, @DblOptinUrl)
--qqOne--
CREATE PROCEDURE Proc_GroupUpdate
	@GroupId int,
	@GroupName nvarchar(300),
	@GroupDescription nvarchar(2000),
	@ReplyToEmail nvarchar(120),
	@UseConfirmText bit,
	@DoubleOptin bit,
	@ConfirmText ntext,
	@OptinRedirectUrl nvarchar(300),
	@OptoutRedirectUrl nvarchar(300),
	@UseEmailUnSubscription bit,
	@PopServer nvarchar(50),
	@PopUser nvarchar(50),
	@PopPass nvarchar(50),
	@EmailResponder ntext,
	@AutoBounced bit,
	@ConfirmTextSubject nvarchar(300),
	@EmailFormat int,
	@DblOptinUrl nvarchar(300)
AS
SET NOCOUNT ON
UPDATE tblGroup SET GroupName = @GroupName, GroupDescription = @GroupDescription, ReplyToEmail = @ReplyToEmail,
	UseConfirmText = @UseConfirmText, DoubleOptin = @DoubleOptin, ConfirmText = @ConfirmText,
	OptinRedirectUrl = @OptinRedirectUrl, OptoutRedirectUrl = @OptoutRedirectUrl,
	UseEmailUnSubscription = @UseEmailUnSubscription, PopServer = @PopServer, PopUser = @PopUser, PopPass = @PopPass,
	EmailUnSubScriptionResponder = @EmailResponder, AutoBounced = @AutoBounced,
	ConfirmTextSubject = @ConfirmTextSubject, EmailFormat = @EmailFormat, DblOptinUrl = @DblOptinUrl
WHERE GroupId = @GroupId
--qqOne--
CREATE PROCEDURE Proc_GroupCategory
	@GroupId int
AS
SET NOCOUNT ON
SELECT DISTINCT CategoryId FROM tblEmailGroupLink WHERE GroupId = @GroupId ORDER BY CategoryId
--qqOne--
CREATE PROCEDURE Proc_SubscriberAdd
	@GroupId int,
	@isHtml bit,
	@isConfirm bit,
	@EmailAddress nvarchar(120),
	@FirstName nvarchar(100),
	@LastName nvarchar(200),
	@CategoryId int,
	@Sex int,
	@Company nvarchar(300),
	@Address nvarchar(200),
	@PostCode nvarchar(10),
	@City nvarchar(100),
	@Country nvarchar(100),
	@OtherInfo1 nvarchar(1000),
	@OtherInfo2 nvarchar(1000),
	@rEmailId int OUTPUT
AS
SET NOCOUNT ON
DECLARE @OwnerId int
SELECT @OwnerId = OwnerId FROM tblGroup WHERE GroupId = @GroupId
SET @rEmailId = NULL
SELECT @rEmailId = EmailId FROM tblEmailAddress WHERE OwnerId = @OwnerId AND EmailAddress = @EmailAddress
IF @rEmailId IS NULL
BEGIN
	INSERT INTO tblEmailAddress (OwnerId, EmailAddress, FirstName, LastName, Sex, Company, Address, PostCode, City, Country, OtherInfo1, OtherInfo2)
	VALUES (@OwnerId, @EmailAddress, @FirstName, @LastName, @Sex, @Company, @Address, @PostCode, @City, @Country, @OtherInfo1, @OtherInfo2)
	SET @rEmailId = SCOPE_IDENTITY()
END
IF NOT EXISTS (SELECT * FROM tblEmailGroupLink WHERE EmailId = @rEmailId AND GroupId = @GroupId)
	INSERT INTO tblEmailGroupLink (EmailId, GroupId, isHtml, isConfirm, CategoryId)
	VALUES (@rEmailId, @GroupId, @isHtml, @isConfirm, @CategoryId)
--qqOne--
CREATE PROCEDURE Proc_SubscriberAddUpdate
	@GroupId int,
	@isHtml bit,
	@isConfirm bit,
	@EmailAddress nvarchar(120),
	@FirstName nvarchar(100),
	@LastName nvarchar(200),
	@CategoryId int,
	@Sex int,
	@Company nvarchar(300),
	@Address nvarchar(200),
	@PostCode nvarchar(10),
	@City nvarchar(100),
	@Country nvarchar(100),
	@OtherInfo1 nvarchar(1000),
	@OtherInfo2 nvarchar(1000),
	@rEmailId int OUTPUT
AS
SET NOCOUNT ON
DECLARE @OwnerId int
SELECT @OwnerId = OwnerId FROM tblGroup WHERE GroupId = @GroupId
SET @rEmailId = NULL
SELECT @rEmailId = EmailId FROM tblEmailAddress WHERE OwnerId = @OwnerId AND EmailAddress = @EmailAddress
IF @rEmailId IS NULL
BEGIN
	INSERT INTO tblEmailAddress (OwnerId, EmailAddress, FirstName, LastName, Sex, Company, Address, PostCode, City, Country, OtherInfo1, OtherInfo2)
	VALUES (@OwnerId, @EmailAddress, @FirstName, @LastName, @Sex, @Company, @Address, @PostCode, @City, @Country, @OtherInfo1, @OtherInfo2)
	SET @rEmailId = SCOPE_IDENTITY()
END
ELSE
	UPDATE tblEmailAddress SET FirstName = @FirstName, LastName = @LastName, Sex = @Sex, Company = @Company, Address = @Address,
		PostCode = @PostCode, City = @City, Country = @Country, OtherInfo1 = @OtherInfo1, OtherInfo2 = @OtherInfo2
	WHERE EmailId = @rEmailId
IF EXISTS (SELECT * FROM tblEmailGroupLink WHERE EmailId = @rEmailId AND GroupId = @GroupId)
	UPDATE tblEmailGroupLink SET isHtml = @isHtml, isConfirm = @isConfirm, CategoryId = @CategoryId, Unsubscribed = 0, DateUpdate = GETDATE()
	WHERE EmailId = @rEmailId AND GroupId = @GroupId
ELSE
	INSERT INTO tblEmailGroupLink (EmailId, GroupId, isHtml, isConfirm, CategoryId)
	VALUES (@rEmailId, @GroupId, @isHtml, @isConfirm, @CategoryId)
--qqOne--
CREATE PROCEDURE Proc_SubscriberCSVAdd
	@GroupId int,
	@EmailAddress nvarchar(120),
	@CategoryId int
AS
SET NOCOUNT ON
DECLARE @OwnerId int
DECLARE @EmailId int
SELECT @OwnerId = OwnerId FROM tblGroup WHERE GroupId = @GroupId
SELECT @EmailId = EmailId FROM tblEmailAddress WHERE OwnerId = @OwnerId AND EmailAddress = @EmailAddress
IF @EmailId IS NULL
BEGIN
	INSERT INTO tblEmailAddress (OwnerId, EmailAddress) VALUES (@OwnerId, @EmailAddress)
	SET @EmailId = SCOPE_IDENTITY()
END
IF NOT EXISTS (SELECT * FROM tblEmailGroupLink WHERE EmailId = @EmailId AND GroupId = @GroupId)
	INSERT INTO tblEmailGroupLink (EmailId, GroupId, CategoryId) VALUES (@EmailId, @GroupId, @CategoryId)
--qqOne--
CREATE PROCEDURE Proc_SubscriberCSVAddUpdate
	@GroupId int,
	@EmailAddress nvarchar(120),
	@CategoryId int
AS
SET NOCOUNT ON
DECLARE @OwnerId int
DECLARE @EmailId int
SELECT @OwnerId = OwnerId FROM tblGroup WHERE GroupId = @GroupId
SELECT @EmailId = EmailId FROM tblEmailAddress WHERE OwnerId = @OwnerId AND EmailAddress = @EmailAddress
IF @EmailId IS NULL
BEGIN
	INSERT INTO tblEmailAddress (OwnerId, EmailAddress) VALUES (@OwnerId, @EmailAddress)
	SET @EmailId = SCOPE_IDENTITY()
END
IF EXISTS (SELECT * FROM tblEmailGroupLink WHERE EmailId = @EmailId AND GroupId = @GroupId)
	UPDATE tblEmailGroupLink SET CategoryId = @CategoryId, Unsubscribed = 0, DateUpdate = GETDATE()
	WHERE EmailId = @EmailId AND GroupId = @GroupId
ELSE
	INSERT INTO tblEmailGroupLink (EmailId, GroupId, CategoryId) VALUES (@EmailId, @GroupId, @CategoryId)
--qqOne--
CREATE PROCEDURE Proc_SubscriberUpdate
	@EmailId int,
	@EmailAddress nvarchar(120),
	@FirstName nvarchar(100),
	@LastName nvarchar(200),
	@Sex int,
	@Company nvarchar(300),
	@Address nvarchar(200),
	@PostCode nvarchar(10),
	@City nvarchar(100),
	@Country nvarchar(100),
	@OtherInfo1 nvarchar(1000),
	@OtherInfo2 nvarchar(1000)
AS
SET NOCOUNT ON
UPDATE tblEmailAddress SET EmailAddress = @EmailAddress, FirstName = @FirstName, LastName = @LastName, Sex = @Sex,
	Company = @Company, Address = @Address, PostCode = @PostCode, City = @City, Country = @Country,
	OtherInfo1 = @OtherInfo1, OtherInfo2 = @OtherInfo2
WHERE EmailId = @EmailId
--qqOne--
CREATE PROCEDURE Proc_SubscriberToGroup
	@GroupId int,
	@isHtml bit,
	@EmailId int,
	@CategoryId int
AS
SET NOCOUNT ON
IF NOT EXISTS (SELECT * FROM tblEmailGroupLink WHERE EmailId = @EmailId AND GroupId = @GroupId)
	INSERT INTO tblEmailGroupLink (EmailId, GroupId, isHtml, CategoryId) VALUES (@EmailId, @GroupId, @isHtml, @CategoryId)
--qqOne--
CREATE PROCEDURE Proc_SearchPerPage
	@GroupId int,
	@PageNr int,
	@SearchBy nvarchar(50),
	@Keyword nvarchar(300),
	@CategoryId int
AS
SET NOCOUNT ON
DECLARE @Where nvarchar(1000)
DECLARE @Sql nvarchar(2000)
SET @Where = N' FROM vwEmailGroup WHERE BadEmail = 0 AND ReturnEmail = 0 AND isBlock = 0 AND GroupId = @GroupId'
	+ N' AND (@CategoryId IS NULL OR CategoryId = @CategoryId) AND '
IF @SearchBy = 'FirstName'
	SET @Where = @Where + N'FirstName'
ELSE IF @SearchBy = 'LastName'
	SET @Where = @Where + N'LastName'
ELSE
	SET @Where = @Where + N'EmailAddress'
SET @Where = @Where + N' LIKE ''%'' + @Keyword + ''%'''
SET @Sql = N'SELECT TOP 25 EmailId, EmailAddress, FirstName, LastName, CategoryId, isHtml' + @Where
IF @PageNr > 1
	SET @Sql = @Sql + N' AND EmailId > (SELECT MAX(EmailId) FROM (SELECT TOP ' + CONVERT(nvarchar(10), (@PageNr - 1) * 25)
		+ N' EmailId' + @Where + N' ORDER BY EmailId) t)'
SET @Sql = @Sql + N' ORDER BY EmailId'
EXEC sp_executesql @Sql, N'@GroupId int, @Keyword nvarchar(300), @CategoryId int', @GroupId, @Keyword, @CategoryId
--qqOne--
CREATE PROCEDURE Proc_HandleEmailUnSub
	@GroupId int,
	@EmailAddress nvarchar(120)
AS
SET NOCOUNT ON
UPDATE tblEmailGroupLink SET Unsubscribed = 1, DateUnsub = GETDATE()
WHERE GroupId = @GroupId AND Unsubscribed = 0
	AND EmailId IN (SELECT EmailId FROM tblEmailAddress WHERE EmailAddress = @EmailAddress)
--qqOne--
CREATE PROCEDURE Proc_UnSubscribe
	@EmailId int,
	@CamId int,
	@GroupId int,
	@Url varchar(300) OUTPUT
AS
SET NOCOUNT ON
UPDATE tblEmailGroupLink SET Unsubscribed = 1, DateUnsub = GETDATE()
WHERE EmailId = @EmailId AND GroupId = @GroupId AND Unsubscribed = 0
SET @Url = NULL
SELECT @Url = OptoutRedirectUrl FROM tblGroup WHERE GroupId = @GroupId
IF ISNULL(@Url, '') = ''
	SELECT @Url = u.DefaultUrl FROM tblGroup g JOIN tblUser u ON u.UserId = g.OwnerId WHERE g.GroupId = @GroupId
IF ISNULL(@Url, '') = ''
	SET @Url = 'default.aspx'
--qqOne--
CREATE PROCEDURE Proc_CamAdd
	@GroupId int,
	@OwnerId int,
	@CamName nvarchar(300),
	@Subject nvarchar(300),
	@HtmlBody ntext,
	@TextBody ntext,
	@UseHtmlEditor bit
AS
SET NOCOUNT ON
INSERT INTO tblCampaign (GroupId, OwnerId, CamName, Subject, HtmlBody, TextBody, UseHtmlEditor)
VALUES (@GroupId, @OwnerId, @CamName, @Subject, @HtmlBody, @TextBody, @UseHtmlEditor)
--qqOne--
CREATE PROCEDURE Proc_CamUpdate
	@CamId int,
	@GroupId int,
	@CamName nvarchar(300),
	@Subject nvarchar(300),
	@HtmlBody ntext,
	@TextBody ntext,
	@UseHtmlEditor bit
AS
SET NOCOUNT ON
UPDATE tblCampaign SET GroupId = @GroupId, CamName = @CamName, Subject = @Subject, HtmlBody = @HtmlBody,
	TextBody = @TextBody, UseHtmlEditor = @UseHtmlEditor
WHERE CamId = @CamId
--qqOne--
CREATE PROCEDURE Proc_CamSendAdd
	@CamId int,
	@GroupId int,
	@IsSubCategory bit,
	@CategoryWhere nvarchar(300)
AS
SET NOCOUNT ON
DECLARE @SentId int
DECLARE @Sql nvarchar(1000)
INSERT INTO tblCamSent (CamId, GroupId, GroupName, CategoryWhere, IsSubCategory, Status)
SELECT @CamId, @GroupId, GroupName, @CategoryWhere, @IsSubCategory, -1 FROM tblGroup WHERE GroupId = @GroupId
SET @SentId = SCOPE_IDENTITY()
SET @Sql = N'INSERT INTO tblSent (SentId, EmailId) SELECT @SentId, EmailId FROM vwGroupEmailToSend WHERE GroupId = @GroupId AND DateUpdate <= GETDATE()'
IF @IsSubCategory = 1
	SET @Sql = @Sql + N' AND ' + @CategoryWhere
EXEC sp_executesql @Sql, N'@SentId int, @GroupId int', @SentId, @GroupId
UPDATE tblCamSent SET TotalEmails = (SELECT COUNT(*) FROM tblSent WHERE SentId = @SentId), Status = 0 WHERE SentId = @SentId
UPDATE tblCampaign SET IsLock = 1 WHERE CamId = @CamId
--qqOne--
CREATE PROCEDURE Proc_ScheduleAdd
	@CamId int,
	@SendDate datetime,
	@GroupId int,
	@IsSubCategory bit,
	@CategoryWhere nvarchar(300)
AS
SET NOCOUNT ON
INSERT INTO tblSchedule (CamId, SendDate, GroupId, IsSubCategory, CategoryWhere)
VALUES (@CamId, @SendDate, @GroupId, @IsSubCategory, @CategoryWhere)
--qqOne--
CREATE PROCEDURE Proc_ScheduleCheck
AS
SET NOCOUNT ON
DECLARE @ScheduleId int
DECLARE @CamId int
DECLARE @GroupId int
DECLARE @IsSubCategory bit
DECLARE @CategoryWhere nvarchar(300)
SELECT @ScheduleId = MIN(ScheduleId) FROM tblSchedule WHERE isDone = 0 AND SendDate <= GETDATE()
WHILE @ScheduleId IS NOT NULL
BEGIN
	SELECT @CamId = CamId, @GroupId = GroupId, @IsSubCategory = IsSubCategory, @CategoryWhere = CategoryWhere
	FROM tblSchedule WHERE ScheduleId = @ScheduleId
	UPDATE tblSchedule SET isDone = 1 WHERE ScheduleId = @ScheduleId
	EXEC Proc_CamSendAdd @CamId, @GroupId, @IsSubCategory, @CategoryWhere
	SELECT @ScheduleId = MIN(ScheduleId) FROM tblSchedule WHERE isDone = 0 AND SendDate <= GETDATE()
END
--qqOne--
CREATE PROCEDURE Proc_LinkAdd
	@CamId int,
	@Url nvarchar(500),
	@FullUrl nvarchar(500),
	@LinkId int OUTPUT
AS
SET NOCOUNT ON
INSERT INTO tblLink (CamId, Url, FullUrl) VALUES (@CamId, @Url, @FullUrl)
SET @LinkId = SCOPE_IDENTITY()
--qqOne--
CREATE PROCEDURE Proc_ClickAdd
	@EmailId int,
	@LinkId int,
	@Url varchar(500) OUTPUT
AS
SET NOCOUNT ON
SET @Url = NULL
SELECT @Url = FullUrl FROM tblLink WHERE LinkId = @LinkId
IF @Url IS NULL
	SET @Url = 'default.aspx'
ELSE
	INSERT INTO tblClick (LinkId, EmailId) VALUES (@LinkId, @EmailId)
--qqOne--
CREATE PROCEDURE Proc_OpenAdd
	@CamId int,
	@EmailId int,
	@OpenIP varchar(19)
AS
SET NOCOUNT ON
INSERT INTO tblOpen (CamId, EmailId, OpenIp) VALUES (@CamId, @EmailId, @OpenIP)
--qqOne--
CREATE PROCEDURE Proc_SendingTaskList
AS
SET NOCOUNT ON
SELECT SentId FROM tblCamSent WHERE Status = 0
UPDATE tblCamSent SET Status = 1, LastActivity = GETDATE() WHERE Status = 0
--qqOne--
CREATE PROCEDURE Proc_SendingRetryList
AS
SET NOCOUNT ON
SELECT DISTINCT r.SentId
FROM tblSentErr r
JOIN tblCamSent c ON c.SentId = r.SentId
JOIN tblEmailGroupLink l ON l.EmailId = r.EmailId AND l.GroupId = c.GroupId
WHERE c.Status = 2 AND r.isDone = 0 AND r.RetryNr < 3 AND l.Unsubscribed = 0
--qqOne--
CREATE PROCEDURE Proc_SendingGetEmail
	@SentId int
AS
SET NOCOUNT ON
SELECT e.EmailId, e.EmailAddress, l.isHtml, e.FirstName, e.LastName, e.Company, e.Address, e.PostCode, e.City, e.Country, e.OtherInfo1, e.OtherInfo2
FROM tblSent s
JOIN tblCamSent c ON c.SentId = s.SentId
JOIN tblEmailGroupLink l ON l.EmailId = s.EmailId AND l.GroupId = c.GroupId
JOIN tblEmailAddress e ON e.EmailId = s.EmailId
WHERE s.SentId = @SentId AND s.isSent = 0 AND s.isBad = 0 AND s.isErr = 0 AND l.Unsubscribed = 0
--qqOne--
CREATE PROCEDURE Proc_SendingRetryGetEmail
	@SentId int
AS
SET NOCOUNT ON
SELECT e.EmailId, e.EmailAddress, l.isHtml, e.FirstName, e.LastName, e.Company, e.Address, e.PostCode, e.City, e.Country, e.OtherInfo1, e.OtherInfo2
FROM tblSentErr r
JOIN tblCamSent c ON c.SentId = r.SentId
JOIN tblEmailGroupLink l ON l.EmailId = r.EmailId AND l.GroupId = c.GroupId
JOIN tblEmailAddress e ON e.EmailId = r.EmailId
WHERE r.SentId = @SentId AND r.isDone = 0 AND r.RetryNr < 3 AND l.Unsubscribed = 0
--qqOne--
CREATE PROCEDURE Proc_SendingStatusUpdate
	@SentId int,
	@EmailId int
AS
SET NOCOUNT ON
UPDATE tblSent SET isSent = 1 WHERE SentId = @SentId AND EmailId = @EmailId
UPDATE tblCamSent SET NrOfSuccessful = NrOfSuccessful + 1, LastActivity = GETDATE() WHERE SentId = @SentId
--qqOne--
CREATE PROCEDURE Proc_SendingRetryStatusUpdate
	@SentId int,
	@EmailId int
AS
SET NOCOUNT ON
UPDATE tblSentErr SET isDone = 1 WHERE SentId = @SentId AND EmailId = @EmailId
UPDATE tblSent SET isSent = 1 WHERE SentId = @SentId AND EmailId = @EmailId
UPDATE tblCamSent SET NrOfSuccessful = NrOfSuccessful + 1, LastActivity = GETDATE() WHERE SentId = @SentId
--qqOne--
CREATE PROCEDURE Proc_SentErrAdd
	@SentId int,
	@EmailId int
AS
SET NOCOUNT ON
IF EXISTS (SELECT * FROM tblSentErr WHERE SentId = @SentId AND EmailId = @EmailId)
	UPDATE tblSentErr SET RetryNr = RetryNr + 1 WHERE SentId = @SentId AND EmailId = @EmailId
ELSE
	INSERT INTO tblSentErr (SentId, EmailId) VALUES (@SentId, @EmailId)
UPDATE tblSent SET isErr = 1 WHERE SentId = @SentId AND EmailId = @EmailId
UPDATE tblCamSent SET LastActivity = GETDATE() WHERE SentId = @SentId
--qqOne--
CREATE PROCEDURE Proc_BadEmail
	@EmailId int,
	@SentId int
AS
SET NOCOUNT ON
UPDATE tblEmailAddress SET BadEmail = 1 WHERE EmailId = @EmailId
UPDATE tblSent SET isBad = 1 WHERE SentId = @SentId AND EmailId = @EmailId
UPDATE tblSentErr SET isDone = 1 WHERE SentId = @SentId AND EmailId = @EmailId
UPDATE tblCamSent SET NrOfBadEmail = (SELECT COUNT(*) FROM tblSent WHERE SentId = @SentId AND isBad = 1), LastActivity = GETDATE()
WHERE SentId = @SentId
--qqOne--
CREATE PROCEDURE Proc_BadEmailDone
	@SentId int
AS
SET NOCOUNT ON
UPDATE tblCamSent SET NrOfBadEmail = (SELECT COUNT(*) FROM tblSent WHERE SentId = @SentId AND isBad = 1) WHERE SentId = @SentId
--qqOne--
CREATE PROCEDURE Proc_SendingRollBack
	@SentId int
AS
SET NOCOUNT ON
UPDATE tblCamSent SET Status = 0 WHERE SentId = @SentId
--qqOne--
CREATE PROCEDURE Proc_SendingBatchComplete
	@SentId int
AS
SET NOCOUNT ON
DECLARE @CamId int
UPDATE tblCamSent SET Status = 2, LastActivity = GETDATE() WHERE SentId = @SentId
SELECT @CamId = CamId FROM tblCamSent WHERE SentId = @SentId
IF NOT EXISTS (SELECT * FROM tblCamSent WHERE CamId = @CamId AND Status <> 2)
	UPDATE tblCampaign SET IsLock = 0 WHERE CamId = @CamId
--qqOne--
CREATE PROCEDURE Proc_SendingAbort
AS
SET NOCOUNT ON
UPDATE tblCamSent SET Status = 0 WHERE Status = 1 AND LastActivity < DATEADD(hour, -1, GETDATE())
--qqOne--
CREATE PROCEDURE Proc_HandleReturn
	@EmailId int,
	@CamId int = NULL
AS
SET NOCOUNT ON
DECLARE @SoftReturn int
DECLARE @Nr int
INSERT INTO tblReturn (EmailId, CamId) VALUES (@EmailId, @CamId)
SELECT @SoftReturn = SoftReturn FROM enumSetting
SELECT @Nr = COUNT(*) FROM tblReturn WHERE EmailId = @EmailId
IF @Nr > ISNULL(@SoftReturn, 0)
	UPDATE tblEmailAddress SET ReturnEmail = 1 WHERE EmailId = @EmailId
--qqOne--
CREATE PROCEDURE Proc_Maintenance
AS
SET NOCOUNT ON
DELETE FROM tblErrLog WHERE ErrTime < DATEADD(day, -30, GETDATE())
--qqOne--
CREATE PROCEDURE Proc_ReportOpenPerPage
	@PageNr int,
	@CamId int
AS
SET NOCOUNT ON
DECLARE @Sql nvarchar(1000)
SET @Sql = N'SELECT TOP 50 dbo.DateOnly(OpenTime) AS OpenDate, COUNT(OpenId) AS OpenNr, COUNT(DISTINCT EmailId) AS UniqueOpenNr'
	+ N' FROM tblOpen WHERE CamId = @CamId'
IF @PageNr > 1
	SET @Sql = @Sql + N' AND dbo.DateOnly(OpenTime) < (SELECT MIN(OpenDate) FROM (SELECT TOP ' + CONVERT(nvarchar(10), (@PageNr - 1) * 50)
		+ N' dbo.DateOnly(OpenTime) AS OpenDate FROM tblOpen WHERE CamId = @CamId GROUP BY dbo.DateOnly(OpenTime) ORDER BY OpenDate DESC) t)'
SET @Sql = @Sql + N' GROUP BY dbo.DateOnly(OpenTime) ORDER BY OpenDate DESC'
EXEC sp_executesql @Sql, N'@CamId int', @CamId
--qqOne--
CREATE PROCEDURE Proc_GroupSubscription
	@GroupId int,
	@FromDate datetime,
	@ToDate datetime,
	@Subscriber int OUTPUT,
	@UnSuber int OUTPUT,
	@Returned int OUTPUT
AS
SET NOCOUNT ON
DECLARE @EndDate datetime
SET @EndDate = DATEADD(day, 1, @ToDate)
SELECT @Subscriber = COUNT(*) FROM tblEmailGroupLink WHERE GroupId = @GroupId AND DateAdd >= @FromDate AND DateAdd < @EndDate
SELECT @UnSuber = COUNT(*) FROM tblEmailGroupLink WHERE GroupId = @GroupId AND DateUnsub >= @FromDate AND DateUnsub < @EndDate
SELECT @Returned = COUNT(*) FROM tblReturn WHERE ReturnTime >= @FromDate AND ReturnTime < @EndDate
	AND EmailId IN (SELECT EmailId FROM tblEmailGroupLink WHERE GroupId = @GroupId)
--qqOne--
CREATE PROCEDURE Proc_SubscriptionDetail
	@GroupId int,
	@FromDate datetime,
	@ToDate datetime,
	@isUnSub bit
AS
SET NOCOUNT ON
IF @isUnSub = 1
	SELECT TOP 2000 e.EmailAddress, e.FirstName, e.LastName, l.DateUnsub
	FROM tblEmailGroupLink l JOIN tblEmailAddress e ON e.EmailId = l.EmailId
	WHERE l.GroupId = @GroupId AND l.DateUnsub >= @FromDate AND l.DateUnsub < DATEADD(day, 1, @ToDate)
	ORDER BY l.DateUnsub
ELSE
	SELECT TOP 2000 e.EmailAddress, e.FirstName, e.LastName, l.DateAdd
	FROM tblEmailGroupLink l JOIN tblEmailAddress e ON e.EmailId = l.EmailId
	WHERE l.GroupId = @GroupId AND l.DateAdd >= @FromDate AND l.DateAdd < DATEADD(day, 1, @ToDate)
	ORDER BY l.DateAdd
--qqOne--
CREATE PROCEDURE Proc_ReturnDetail
	@GroupId int,
	@FromDate datetime,
	@ToDate datetime
AS
SET NOCOUNT ON
SELECT TOP 2000 e.EmailAddress, r.ReturnTime
FROM tblReturn r JOIN tblEmailAddress e ON e.EmailId = r.EmailId
WHERE r.ReturnTime >= @FromDate AND r.ReturnTime < DATEADD(day, 1, @ToDate)
	AND r.EmailId IN (SELECT EmailId FROM tblEmailGroupLink WHERE GroupId = @GroupId)
ORDER BY r.ReturnTime
--qqOne--
CREATE PROCEDURE Proc_Init
AS
SET NOCOUNT ON
DECLARE @RoleId int
IF NOT EXISTS (SELECT * FROM tblUser)
BEGIN
	INSERT INTO tblRole (RoleName) VALUES ('administrator')
	SET @RoleId = SCOPE_IDENTITY()
	INSERT INTO tblRoleAction (RoleId, ActionId) SELECT @RoleId, ActionId FROM tblAction
	INSERT INTO tblUser (UserName, Password, FirstName, LastName, ClickTracking, OpenDetection, FromEmail, FromName, RoleId, DefaultUrl)
	VALUES ('admin', 'admin', 'System', 'Administrator', 1, 1, 'admin@example.com', 'Administrator', @RoleId, '')
END
