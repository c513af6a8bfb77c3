-- Bodies of the stored procedures the service calls, in SQL Server SQL; SQLDB runs a bare call
-- "Name arg, ..." by declaring the parameters, setting them to the arguments and running the body.

-- usp_WC_GetCameraTimeline CameraID, 'MM/dd/yyyy HH:mm:ss' (midnight of the day):
-- one row per minute of the day (StartPoint 0..1439) in which an alarm of the camera starts.
INSERT INTO StoredProcedures (Name, Parameters, Body) VALUES ('usp_WC_GetCameraTimeline', '@CameraID int, @Date datetime', '
SET NOCOUNT ON;
DECLARE @DayEnd datetime;
SET @DayEnd = DATEADD(DAY, 1, @Date);
SELECT DISTINCT DATEDIFF(n, @Date, dbo.VideoFilesLog.StartTime) AS StartPoint
FROM dbo.VideoFilesLog
WHERE dbo.VideoFilesLog.oCameraID = @CameraID AND dbo.VideoFilesLog.StartTime >= @Date AND dbo.VideoFilesLog.StartTime < @DayEnd
ORDER BY StartPoint;
');

-- usp_Server_Get_User_Setup UserID (0: all users), ClientVersion:
-- six result sets: customers, users, groups, group memberships, camera permissions, resource permissions.
INSERT INTO StoredProcedures (Name, Parameters, Body) VALUES ('usp_Server_Get_User_Setup', '@UserID int, @ClientVersion int', '
SET NOCOUNT ON;
SELECT CustomerID, CustomerName FROM dbo.Customers ORDER BY CustomerID;
SELECT UserID, CustomerID, UserName, Password, FullName, Email, IsActive, IsAdmin, FromActiveDirectory, AD_Domain, TaskEnabled,
       CreatedDate, CreatedBy, LastAccessDate, LastUpdatedDate, LastUpdatedBy
FROM dbo.Users WHERE @UserID = 0 OR UserID = @UserID ORDER BY UserID;
SELECT GroupID, CustomerID, GroupName, IsAdmin, FromActiveDirectory, AD_Domain, TaskEnabled, CreatedDate, CreatedBy, LastUpdatedDate, LastUpdatedBy
FROM dbo.UserGroups ORDER BY GroupID;
SELECT UserAssignmentID, UserID, GroupID FROM dbo.UserAssignment WHERE @UserID = 0 OR UserID = @UserID ORDER BY UserAssignmentID;
SELECT PermissionID, UserOrGroup_ID, IsGroup, ServerID, CameraID, AllowViewing, AllowPlayback, AllowClip, AllowPTZ, AllowAudio, CreatedDate, CreatedBy
FROM dbo.CameraPermissions
WHERE @UserID = 0 OR (IsGroup = 0 AND UserOrGroup_ID = @UserID)
   OR (IsGroup = 1 AND UserOrGroup_ID IN (SELECT GroupID FROM dbo.UserAssignment WHERE UserID = @UserID))
ORDER BY PermissionID;
SELECT UDR_PermissionID, UserOrGroup_ID, IsGroup, ResourceID, ResourceType, CreatedDate, CreatedBy
FROM dbo.UserResourcePermissions
WHERE @UserID = 0 OR (IsGroup = 0 AND UserOrGroup_ID = @UserID)
   OR (IsGroup = 1 AND UserOrGroup_ID IN (SELECT GroupID FROM dbo.UserAssignment WHERE UserID = @UserID))
ORDER BY UDR_PermissionID;
');
