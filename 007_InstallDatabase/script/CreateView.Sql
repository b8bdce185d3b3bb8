CREATE VIEW vwUserAction
AS
SELECT u.UserId, ra.ActionId
FROM tblUser u
JOIN tblRoleAction ra ON ra.RoleId = u.RoleId
--qqOne--
CREATE VIEW vwUser
AS
SELECT u.UserId, u.UserName, u.FirstName, u.LastName, u.Company, u.FromEmail, r.RoleName
FROM tblUser u
LEFT JOIN tblRole r ON r.RoleId = u.RoleId
--qqOne--
CREATE VIEW vwGroup
AS
SELECT g.GroupId, g.GroupGUID, g.GroupName, g.GroupDescription, g.OwnerId, u.UserName AS OwnerName, g.DoubleOptin, g.isDel
FROM tblGroup g
LEFT JOIN tblUser u ON u.UserId = g.OwnerId
--qqOne--
CREATE VIEW vwCampaign
AS
SELECT c.CamId, c.CamGuid, c.CamName, c.Subject, g.GroupName, c.OwnerId, u.UserName AS OwnerName, c.DateAdd,
	ISNULL((SELECT CONVERT(varchar(16), MIN(s.SendDate), 120) FROM tblSchedule s WHERE s.CamId = c.CamId AND s.isDone = 0), 'no') AS Schedule
FROM tblCampaign c
LEFT JOIN tblGroup g ON g.GroupId = c.GroupId
LEFT JOIN tblUser u ON u.UserId = c.OwnerId
--qqOne--
CREATE VIEW vwEmailGroup
AS
SELECT l.GroupId, l.isHtml, l.Unsubscribed, l.CategoryId, e.EmailId, e.EmailAddress, e.FirstName, e.LastName, e.Sex,
	e.Company, e.Address, e.PostCode, e.City, e.Country, e.ReturnEmail, e.BadEmail, e.isBlock
FROM tblEmailGroupLink l
JOIN tblEmailAddress e ON e.EmailId = l.EmailId
--qqOne--
CREATE VIEW vwEmailIdGroup
AS
SELECT l.EmailId, l.GroupId, g.GroupGUID, g.GroupName, l.isHtml, l.CategoryId
FROM tblEmailGroupLink l
JOIN tblGroup g ON g.GroupId = l.GroupId
--qqOne--
CREATE VIEW vwGroupEmailToSend
AS
SELECT l.GroupId, l.EmailId, l.CategoryId, l.DateUpdate, l.isHtml, e.EmailAddress, e.FirstName, e.LastName,
	e.Company, e.Address, e.PostCode, e.City, e.Country, e.OtherInfo1, e.OtherInfo2
FROM tblEmailGroupLink l
JOIN tblEmailAddress e ON e.EmailId = l.EmailId
WHERE l.Unsubscribed = 0 AND l.isConfirm = 1 AND e.ReturnEmail = 0 AND e.BadEmail = 0 AND e.isBlock = 0
--qqOne--
CREATE VIEW vwCamEmailToSend
AS
SELECT c.CamId, c.CamGuid, v.EmailId, v.EmailAddress, v.FirstName, v.LastName, v.Company, v.Address,
	v.PostCode, v.City, v.Country, v.OtherInfo1, v.OtherInfo2
FROM tblCampaign c
JOIN vwGroupEmailToSend v ON v.GroupId = c.GroupId
--qqOne--
CREATE VIEW vwSentInfoNew
AS
SELECT g.GroupId, g.AutoBounced, g.ReplyToEmail, g.EmailFormat, u.OpenDetection, u.ClickTracking, u.FromName, u.FromEmail
FROM tblGroup g
JOIN tblUser u ON u.UserId = g.OwnerId
--qqOne--
CREATE VIEW vwSentInfo
AS
SELECT s.SentId, s.CamId, n.GroupId, n.AutoBounced, n.ReplyToEmail, n.EmailFormat, n.OpenDetection, n.ClickTracking, n.FromName, n.FromEmail
FROM tblCamSent s
JOIN vwSentInfoNew n ON n.GroupId = s.GroupId
--qqOne--
CREATE VIEW vwOpenView
AS
SELECT o.CamId, o.OpenTime, o.OpenIp, e.EmailAddress
FROM tblOpen o
LEFT JOIN tblEmailAddress e ON e.EmailId = o.EmailId
--qqOne--
CREATE VIEW vwClickView
AS
SELECT k.LinkId, k.ClickTime, e.EmailAddress
FROM tblClick k
LEFT JOIN tblEmailAddress e ON e.EmailId = k.EmailId
--qqOne--
CREATE VIEW vwCamClick
AS
SELECT k.ClickId, l.LinkId, l.LinkGuid, l.FullUrl, c.CamGuid
FROM tblClick k
JOIN tblLink l ON l.LinkId = k.LinkId
JOIN tblCampaign c ON c.CamId = l.CamId
