-- Sample data (SQLite). Times are plain wall times (the service adds unix seconds to 1970-01-01
-- with no time zone); the recorded day is 2026-12-01 (unix 1796083200 .. 1796169599).
-- Passwords and camera credentials are stored Crypto-encrypted.
-- Loaded by create.sh from this folder: readfile() reads floorplan.jpg, and @DBDIR@ in layout
-- items is replaced by the folder's absolute path.

-- Recording servers: 1 and 2 active on loopback (command ports 41001, 41002), 3 inactive.
INSERT INTO Servers (ServerID, ServerName, SecurityEnabled, IPAddress, DefaultPort, CommandPort, LocalDataPath, Active) VALUES
(1, 'Recorder A', 0, '127.0.0.1', 42001, 41001, '/var/lib/recorder/a', 1),
(2, 'Recorder B', 0, '127.0.0.1', 42002, 41002, '/var/lib/recorder/b', 1),
(3, 'Recorder C (retired)', 0, '127.0.0.1', 42003, 41003, '/var/lib/recorder/c', 0);

INSERT INTO WA_Location (LocationID, LocationName, LocationFPS) VALUES
(1, 'Headquarters', 30),
(2, 'Remote site', 5);

INSERT INTO WA_Location_Server (LocationID, ServerID, WA_IP, DefaultPort, CommandPort) VALUES
(1, 1, '127.0.0.1', 42001, 41001),
(1, 2, '127.0.0.1', 42002, 41002),
(1, 3, '127.0.0.1', 42003, 41003),
(2, 2, '127.0.0.1', 42002, 41002);

-- Cameras: 1-2 on server 1, 3-5 on server 2; 5 is inactive; 5 fps. IPTypeKey is the camera type key:
-- GENERIC_PTZ is the PTZ type (camera 2), GENERIC_MJPEG a fixed camera.
INSERT INTO Cameras (CameraID, CameraName, CameraNumber, ServerID, Active, Priority, IPTypeKey, IPAddress, IPHttpPort, IPUserName, IPPassword,
                     IPCaptureFrameRate, VSPtzPort, MultiBroadCastIP, IPUrlPattern, RTPPort, IPUseCameraMD, ImageTransform, RecordingLocalDataPath, IPCameraVideoStreamingMode) VALUES
(1, 'Lobby', 1, 1, 1, 1, 'GENERIC_MJPEG', '127.0.0.1', 80, 'v30TNq1lylQhFZmmIRuW7RPuahC09EZDmKHza8EkeeQ=', '6aXPOoAIHFyRGLnOBXG2aSzL2b1gtdPK03Ex2B8hHXk=', 5000000, 0, '', '/video.mjpg', 0, 1, 0, '/var/lib/recorder/a/cam1', 0),
(2, 'Parking PTZ', 2, 1, 1, 2, 'GENERIC_PTZ', '127.0.0.1', 80, 'v30TNq1lylQhFZmmIRuW7RPuahC09EZDmKHza8EkeeQ=', '6aXPOoAIHFyRGLnOBXG2aSzL2b1gtdPK03Ex2B8hHXk=', 5000000, 0, '', '/video.mjpg', 0, 0, 0, '/var/lib/recorder/a/cam2', 0),
(3, 'Loading Dock', 1, 2, 1, 1, 'GENERIC_MJPEG', '127.0.0.1', 80, '', '', 5000000, 0, '', '/video.mjpg', 0, 1, 0, '/var/lib/recorder/b/cam3', 0),
(4, 'Warehouse', 2, 2, 1, 2, 'GENERIC_MJPEG', '127.0.0.1', 80, '', '', 5000000, 0, '', '/video.mjpg', 0, 0, 0, '/var/lib/recorder/b/cam4', 0),
(5, 'Old Entrance', 3, 2, 0, 3, 'GENERIC_MJPEG', '127.0.0.1', 80, '', '', 5000000, 0, '', '/video.mjpg', 0, 0, 0, '/var/lib/recorder/b/cam5', 0);

-- Recorded files: camera 1 has the whole of 2026-12-01 in 24 one-hour files (FileID 2..25,
-- hour h = FileID h+2) and one file the evening before; camera 3 has two hours.
INSERT INTO VideoFiles (FileID, FileName, ServerID, CameraID, TotalFrames, StartTime, EndTime) VALUES
(1, '1_20261130_230000_3600.mjpg', 1, 1, 18000, '2026-11-30 23:00:00', '2026-11-30 23:59:59'),
(2, '1_20261201_000000_3600.mjpg', 1, 1, 18000, '2026-12-01 00:00:00', '2026-12-01 00:59:59'),
(3, '1_20261201_010000_3600.mjpg', 1, 1, 18000, '2026-12-01 01:00:00', '2026-12-01 01:59:59'),
(4, '1_20261201_020000_3600.mjpg', 1, 1, 18000, '2026-12-01 02:00:00', '2026-12-01 02:59:59'),
(5, '1_20261201_030000_3600.mjpg', 1, 1, 18000, '2026-12-01 03:00:00', '2026-12-01 03:59:59'),
(6, '1_20261201_040000_3600.mjpg', 1, 1, 18000, '2026-12-01 04:00:00', '2026-12-01 04:59:59'),
(7, '1_20261201_050000_3600.mjpg', 1, 1, 18000, '2026-12-01 05:00:00', '2026-12-01 05:59:59'),
(8, '1_20261201_060000_3600.mjpg', 1, 1, 18000, '2026-12-01 06:00:00', '2026-12-01 06:59:59'),
(9, '1_20261201_070000_3600.mjpg', 1, 1, 18000, '2026-12-01 07:00:00', '2026-12-01 07:59:59'),
(10, '1_20261201_080000_3600.mjpg', 1, 1, 18000, '2026-12-01 08:00:00', '2026-12-01 08:59:59'),
(11, '1_20261201_090000_3600.mjpg', 1, 1, 18000, '2026-12-01 09:00:00', '2026-12-01 09:59:59'),
(12, '1_20261201_100000_3600.mjpg', 1, 1, 18000, '2026-12-01 10:00:00', '2026-12-01 10:59:59'),
(13, '1_20261201_110000_3600.mjpg', 1, 1, 18000, '2026-12-01 11:00:00', '2026-12-01 11:59:59'),
(14, '1_20261201_120000_3600.mjpg', 1, 1, 18000, '2026-12-01 12:00:00', '2026-12-01 12:59:59'),
(15, '1_20261201_130000_3600.mjpg', 1, 1, 18000, '2026-12-01 13:00:00', '2026-12-01 13:59:59'),
(16, '1_20261201_140000_3600.mjpg', 1, 1, 18000, '2026-12-01 14:00:00', '2026-12-01 14:59:59'),
(17, '1_20261201_150000_3600.mjpg', 1, 1, 18000, '2026-12-01 15:00:00', '2026-12-01 15:59:59'),
(18, '1_20261201_160000_3600.mjpg', 1, 1, 18000, '2026-12-01 16:00:00', '2026-12-01 16:59:59'),
(19, '1_20261201_170000_3600.mjpg', 1, 1, 18000, '2026-12-01 17:00:00', '2026-12-01 17:59:59'),
(20, '1_20261201_180000_3600.mjpg', 1, 1, 18000, '2026-12-01 18:00:00', '2026-12-01 18:59:59'),
(21, '1_20261201_190000_3600.mjpg', 1, 1, 18000, '2026-12-01 19:00:00', '2026-12-01 19:59:59'),
(22, '1_20261201_200000_3600.mjpg', 1, 1, 18000, '2026-12-01 20:00:00', '2026-12-01 20:59:59'),
(23, '1_20261201_210000_3600.mjpg', 1, 1, 18000, '2026-12-01 21:00:00', '2026-12-01 21:59:59'),
(24, '1_20261201_220000_3600.mjpg', 1, 1, 18000, '2026-12-01 22:00:00', '2026-12-01 22:59:59'),
(25, '1_20261201_230000_3600.mjpg', 1, 1, 18000, '2026-12-01 23:00:00', '2026-12-01 23:59:59'),
(26, '3_20261201_100000_3600.mjpg', 2, 3, 18000, '2026-12-01 10:00:00', '2026-12-01 10:59:59'),
(27, '3_20261201_110000_3600.mjpg', 2, 3, 18000, '2026-12-01 11:00:00', '2026-12-01 11:59:59');

-- Alarms (LogTypeID 1 motion) and a bookmark (LogTypeID 8); frames are 5 per second from the file's start.
INSERT INTO VideoFilesLog (LogID, FileID, oCameraID, oServerID, LogTypeID, StartFrame, KeyFrame, EndFrame, StartTime, KeyTime, EndTime) VALUES
(1, 1, 1, 1, 1, 9000, 9010, 9100, '2026-11-30 23:30:00', '2026-11-30 23:30:02', '2026-11-30 23:30:20'),
(2, 11, 1, 1, 1, 4550, 4560, 4700, '2026-12-01 09:15:10', '2026-12-01 09:15:12', '2026-12-01 09:15:40'),
(3, 12, 1, 1, 1, 9000, 9010, 9225, '2026-12-01 10:30:00', '2026-12-01 10:30:02', '2026-12-01 10:30:45'),
(4, 14, 1, 1, 8, 0, 0, 25, '2026-12-01 12:00:00', '2026-12-01 12:00:00', '2026-12-01 12:00:05'),
(5, 16, 1, 1, 1, 16650, 16660, 16850, '2026-12-01 14:45:30', '2026-12-01 14:45:32', '2026-12-01 14:46:10'),
(6, 26, 3, 2, 1, 1500, 1510, 1600, '2026-12-01 10:05:00', '2026-12-01 10:05:02', '2026-12-01 10:05:20');

-- System log; LogType codes: 2 general error, 4 application status, 5 stream, 30 alarms.
INSERT INTO System_Log (SystemLogID, ServerID, CameraID, ErrorCount, LogTime, ApplicationID, LogType, Component, Line, LogMsg) VALUES
(1, 1, 0, 0, '2026-12-01 08:00:00', 1, 4, 'RecordingService', 0, 'Recording service started'),
(2, 1, 1, 0, '2026-12-01 09:15:10', 1, 30, 'MotionDetector', 0, 'Motion alarm on camera Lobby'),
(3, 2, 0, 0, '2026-12-01 08:00:05', 1, 4, 'RecordingService', 0, 'Recording service started'),
(4, 2, 4, 1, '2026-12-01 10:05:00', 1, 2, 'CameraConnection', 0, 'Camera Warehouse: connection lost'),
(5, 2, 4, 0, '2026-12-01 10:07:00', 1, 5, 'CameraConnection', 0, 'Camera Warehouse: connection restored');

-- Layouts: camera items "row-cameraID", a static image, a URL, and a camera tour.
INSERT INTO Layout (LayoutID, ServerID, LayoutType, Name, Description, CameraList, LayoutDefault, SystemDefault, Priority) VALUES
(1, 1, 4, 'Entrances', 'Lobby and parking with the floor plan', '0-1,0-2,{FILE:@DBDIR@/floorplan.jpg},{URL:http://127.0.0.1:8090/api/v1/test}', 1, 0, 1),
(2, 1, 1, 'Perimeter tour', 'Cycles through the outside cameras', '{Perimeter*0-1*1-2*2-3*}', 0, 0, 2),
(3, 2, 2, 'Dock', 'Loading dock and warehouse', '0-3,0-4', 0, 0, 3);

INSERT INTO LayoutGroups (LayoutGroupID, ServerID, Name) VALUES
(1, 1, 'Main building'),
(2, 2, 'Dock area');

INSERT INTO LayoutMapping (LayoutGroupID, LayoutID) VALUES (1, 1), (1, 2), (2, 3);

-- Facility maps (160x120 JPEG); items: iLinkType 1 camera, 2 door; iX/iY in thousandths of the image.
INSERT INTO FM_FacilityMap (FaciMapID, FacilityName, ServerID, Width, Height, MapData, DisplayOrder) VALUES
(1, 'Ground floor', 1, 160, 120, readfile('floorplan.jpg'), 1),
(2, 'Loading dock', 2, 160, 120, readfile('floorplan.jpg'), 2);

INSERT INTO FM_FacilityMapItems (ItemID, FaciMapID, LinkID, iLinkType, iX, iY, iDirection, iLength, strData, Coordinates, DisplayOrder) VALUES
(1, 1, 1, 1, 250, 300, 90, 100, 'Lobby', NULL, 1),
(2, 1, 2, 1, 750, 200, 180, 150, 'Parking PTZ', NULL, 2),
(3, 1, 1, 2, 800, 800, 0, 0, 'Front door', '760,780,840,820', 3),
(4, 2, 3, 1, 300, 500, 45, 120, 'Loading Dock', NULL, 1),
(5, 2, 4, 1, 700, 500, 270, 120, 'Warehouse', NULL, 2);

INSERT INTO Door (DoorID, DoorDescription, ServerID, CameraID, DeviceAddressID) VALUES
(1, 'Front door', 1, 1, 'D1'),
(2, 'Dock door', 2, 3, 'D2');

-- Tasks: condition Type 1 is a trigger event on the input channel IntParameter_1.
-- Action types: 1 record the camera IntParameter_1, 2 send an e-mail to StrParameter_1.
INSERT INTO VITask (TaskID, ServerID, Name, Enabled, ConditionLogic) VALUES
(1, 1, 'Front gate alarm', 1, 0),
(2, 2, 'Dock door opened', 1, 0),
(3, 1, 'Night patrol', 0, 0);

INSERT INTO TaskCondition (ConditionID, TaskID, Name, Type, Active, IntParameter_1, IntParameter_2, IntParameter_3, StrParameter_1, StrParameter_2) VALUES
(1, 1, 'Gate input', 1, 1, 3, 0, 0, '', ''),
(2, 2, 'Dock door input', 1, 1, 1, 0, 0, '', '');

INSERT INTO TaskAction (ActionID, TaskID, Name, Type, Active, RunOrder, IntParameter_1, StrParameter_1) VALUES
(1, 1, 'Record Lobby', 1, 1, 1, 1, ''),
(2, 1, 'Notify guard', 2, 1, 2, 0, 'guard@example.com'),
(3, 1, 'Old siren', 1, 0, 3, 2, ''),
(4, 2, 'Record dock', 1, 1, 1, 3, '');

-- Client tasks: 1 is a guard tour (TaskType 1) over cameras 1 and 2, 30 s each.
INSERT INTO ClientTask (ClientTaskID, ServerID, Name, TaskType, StartTime, EndTime, DestinationType, DestinationList, intParameter1) VALUES
(1, 1, 'Perimeter guard tour', 1, '2026-12-01 20:00:00', '2026-12-02 06:00:00', 1, '1,2', 30),
(2, 1, 'Lobby snapshot', 2, NULL, NULL, 1, '1', 0);

-- Users (admin/admin123 admin, operator/operator123, retired/retired123 inactive) and groups.
-- Camera, resource, facility map and server groups.
INSERT INTO CameraGroups (ID, Name) VALUES (1, 'Indoor'), (2, 'Outdoor');
INSERT INTO ResourceGroups (ID, Name) VALUES (1, 'Main building');
INSERT INTO FacilityMapGroups (ID, Name) VALUES (1, 'All floors');
INSERT INTO ServerGroups (ID, Name) VALUES (1, 'All recorders');

INSERT INTO Customers (CustomerID, CustomerName) VALUES (1, 'Sample site');

INSERT INTO Users (UserID, CustomerID, UserName, Password, FullName, Email, IsActive, IsAdmin, FromActiveDirectory, AD_Domain, TaskEnabled,
                   CreatedDate, CreatedBy, LastAccessDate, LastUpdatedDate, LastUpdatedBy) VALUES
(1, 1, 'admin', '3uG0JtZdh2v3coN2cAuYPk2O5BvBw97ck3Lj70PVIwA=', 'Administrator', 'admin@example.com', 1, 1, 0, '', 1, '2026-01-01 09:00:00', 'setup', '2026-12-01 08:30:00', '2026-01-01 09:00:00', 'setup'),
(2, 1, 'operator', 'e+BTcV6G8FvfMUOx9vKI85Eot3XjFWLAX6Qv3X24yKg=', 'Camera Operator', 'operator@example.com', 1, 0, 0, '', 0, '2026-02-01 09:00:00', 'admin', NULL, '2026-02-01 09:00:00', 'admin'),
(3, 1, 'retired', 'NCr9m48VAbEShvUyBYwriSjTgsUzb/+x7hGRcaXK/Dk=', 'Former Operator', 'retired@example.com', 0, 0, 0, '', 0, '2026-02-01 09:00:00', 'admin', NULL, '2026-06-01 09:00:00', 'admin');

INSERT INTO UserGroups (GroupID, CustomerID, GroupName, IsAdmin, FromActiveDirectory, AD_Domain, TaskEnabled, CreatedDate, CreatedBy, LastUpdatedDate, LastUpdatedBy) VALUES
(10, 1, 'Administrators', 1, 0, '', 1, '2026-01-01 09:00:00', 'setup', '2026-01-01 09:00:00', 'setup'),
(11, 1, 'Operators', 0, 0, '', 0, '2026-02-01 09:00:00', 'admin', '2026-02-01 09:00:00', 'admin');

INSERT INTO UserAssignment (UserAssignmentID, UserID, GroupID) VALUES (1, 1, 10), (2, 2, 11), (3, 3, 11);

-- Operators may view, play back and clip camera 1 only (no PTZ); admin's own grant on camera 2;
-- retired's own grant on camera 4.
INSERT INTO CameraPermissions (PermissionID, UserOrGroup_ID, IsGroup, ServerID, CameraID, AllowViewing, AllowPlayback, AllowClip, AllowPTZ, AllowAudio, CreatedDate, CreatedBy) VALUES
(1, 11, 1, 1, 1, 1, 1, 1, 0, 0, '2026-02-01 09:00:00', 'admin'),
(2, 1, 0, 1, 2, 1, 1, 1, 1, 1, '2026-01-01 09:00:00', 'setup'),
(3, 3, 0, 2, 4, 1, 1, 0, 1, 0, '2026-03-01 09:00:00', 'admin');

-- ResourceType 1 layout, 2 facility map.
INSERT INTO UserResourcePermissions (UDR_PermissionID, UserOrGroup_ID, IsGroup, ResourceID, ResourceType, CreatedDate, CreatedBy) VALUES
(1, 11, 1, 1, 1, '2026-02-01 09:00:00', 'admin'),
(2, 11, 1, 1, 2, '2026-02-01 09:00:00', 'admin');
