CREATE FUNCTION dbo.GroupEmailNr (@GroupId int)
RETURNS int
AS
BEGIN
	DECLARE @Nr int
	SELECT @Nr = COUNT(*) FROM tblEmailGroupLink WHERE GroupId = @GroupId AND Unsubscribed = 0
	RETURN @Nr
END
--qqOne--
CREATE FUNCTION dbo.SexName (@Sex int)
RETURNS nvarchar(20)
AS
BEGIN
	DECLARE @Name nvarchar(20)
	SELECT @Name = SexName FROM enumSex WHERE SexId = @Sex
	RETURN ISNULL(@Name, '')
END
--qqOne--
CREATE FUNCTION dbo.DateOnly (@Date datetime)
RETURNS varchar(10)
AS
BEGIN
	RETURN CONVERT(varchar(10), @Date, 120)
END
--qqOne--
CREATE FUNCTION dbo.CamBounceNr (@CamId int)
RETURNS int
AS
BEGIN
	DECLARE @Nr int
	SELECT @Nr = COUNT(*) FROM tblReturn WHERE CamId = @CamId
	RETURN @Nr
END
--qqOne--
CREATE FUNCTION dbo.CamStatus (@SentId int)
RETURNS nvarchar(50)
AS
BEGIN
	DECLARE @Status int
	SELECT @Status = Status FROM tblCamSent WHERE SentId = @SentId
	IF @Status = 1
		RETURN 'sending'
	IF @Status = 2
		RETURN 'done'
	RETURN 'waiting'
END
