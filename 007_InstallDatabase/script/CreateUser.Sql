EXEC sp_grantlogin '@MachineName@\ASPNET'
USE [@DatabaseName@]
EXEC sp_grantdbaccess '@MachineName@\ASPNET'
EXEC sp_addrolemember 'db_owner', '@MachineName@\ASPNET'
