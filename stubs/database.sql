-- The program's system database (database.mdb) at database version '20', in SQLite's DDL, for the
-- Jet stand-in in stubs/. Text compares without regard to case, as in Jet. An ID declared INTEGER
-- PRIMARY KEY is an AutoNumber; one declared INT PRIMARY KEY is a plain key that the code fills.
CREATE TABLE tblsettings (ID INTEGER PRIMARY KEY, Name TEXT COLLATE NOCASE, [Value] TEXT COLLATE NOCASE);
INSERT INTO tblsettings (Name, [Value]) VALUES
 ('Database version', '20'),
 ('Authentication string scheduler', ''),
 ('Authentication string player', ''),
 ('Authentication string sdk', ''),
 ('Player Dead', '60'),
 ('Archive Action', '2'),
 ('Archive Value', '30'),
 ('Archive Permanent Delete', '365'),
 ('Usage Permanent Delete', '60'),
 ('FTP upload mode', '1');

CREATE TABLE tbllicenses (ID INTEGER PRIMARY KEY, Code TEXT COLLATE NOCASE, SchedulerKey TEXT COLLATE NOCASE,
 PlayerKey TEXT COLLATE NOCASE, DataPointKey TEXT COLLATE NOCASE);

CREATE TABLE TblPlayers (ID INTEGER PRIMARY KEY, Name TEXT COLLATE NOCASE, Description TEXT COLLATE NOCASE,
 SoundEnabled BOOLEAN, SoundVolume DOUBLE, ProgramType INTEGER, HideRecycleBin BOOLEAN, AutoLogon BOOLEAN,
 AutoLogonUsername TEXT COLLATE NOCASE, AutoLogonPassword TEXT COLLATE NOCASE, MonitorEnergySaveMode BOOLEAN,
 MonitorScreenCapture INTEGER, DisplayMonitor INTEGER, PowerPointObjectResize BOOLEAN,
 FolderSynchronization BOOLEAN, SynchronizeSchedule INTEGER, SynchronizeAt DOUBLE,
 RemoteFolder TEXT COLLATE NOCASE, LocalFolder TEXT COLLATE NOCASE, TVInput INTEGER, FTPUpload BOOLEAN,
 FTPServer TEXT COLLATE NOCASE, FTPFolder TEXT COLLATE NOCASE, FTPUsername TEXT COLLATE NOCASE,
 FTPPassword TEXT COLLATE NOCASE, FTPFilename TEXT COLLATE NOCASE, LogUsage BOOLEAN,
 HomeFolder TEXT COLLATE NOCASE, TempFolder TEXT COLLATE NOCASE, Version TEXT COLLATE NOCASE,
 ScreenWidth INTEGER, ScreenHeight INTEGER, BackColor TEXT COLLATE NOCASE);

CREATE TABLE TblGroups (ID INTEGER PRIMARY KEY, Name TEXT COLLATE NOCASE, Description TEXT COLLATE NOCASE);

CREATE TABLE TblGroupPlayers (ID INTEGER PRIMARY KEY, GroupID INTEGER, PlayerID INTEGER);

CREATE TABLE TblPlaylists (ID INTEGER PRIMARY KEY, Name TEXT COLLATE NOCASE, Description TEXT COLLATE NOCASE,
 Type INTEGER, Selection INTEGER, FolderFiles INTEGER, CopyLocal BOOLEAN, Randomize BOOLEAN,
 AdvanceTime DOUBLE, Animation INTEGER, AnimationSpeed INTEGER);

CREATE TABLE TblPlaylistItems (ID INTEGER PRIMARY KEY, PlaylistID INTEGER, Sequence DOUBLE,
 Folder TEXT COLLATE NOCASE, Filename TEXT COLLATE NOCASE, Description TEXT COLLATE NOCASE, Expiration DATETIME);

CREATE TABLE TblTickers (ID INTEGER PRIMARY KEY, Name TEXT COLLATE NOCASE, Description TEXT COLLATE NOCASE,
 Mode INTEGER, [Text] TEXT COLLATE NOCASE, BackColor TEXT COLLATE NOCASE, FontColor TEXT COLLATE NOCASE,
 Font TEXT COLLATE NOCASE, Location INTEGER, [Size] INTEGER, Speed INTEGER, [Database] TEXT COLLATE NOCASE,
 DataObject TEXT COLLATE NOCASE, DataField TEXT COLLATE NOCASE, RecordSeparator TEXT COLLATE NOCASE,
 RefreshRate INTEGER, Direction INTEGER);

CREATE TABLE TblAssignments (ID INTEGER PRIMARY KEY, GroupID INTEGER, PlayerID INTEGER, PlaylistID INTEGER,
 TickerID INTEGER, Type INTEGER, Priority DOUBLE, DateFrom DATETIME, DateTo DATETIME, TimeFrom DATETIME,
 TimeTo DATETIME, Mondays BOOLEAN, Tuesdays BOOLEAN, Wednesdays BOOLEAN, Thursdays BOOLEAN, Fridays BOOLEAN,
 Saturdays BOOLEAN, Sundays BOOLEAN, TVMode INTEGER, TVLeft INTEGER, TVTop INTEGER, TVWidth INTEGER,
 TVHeight INTEGER, TVChannel INTEGER, MMSChannel TEXT COLLATE NOCASE, MMSMode INTEGER, MMSLeft INTEGER,
 MMSTop INTEGER, MMSWidth INTEGER, MMSHeight INTEGER);

CREATE TABLE TblArchivedAssignments (ID INT PRIMARY KEY, GroupID INTEGER, PlayerID INTEGER, PlaylistID INTEGER,
 TickerID INTEGER, Type INTEGER, Priority DOUBLE, DateFrom DATETIME, DateTo DATETIME, TimeFrom DATETIME,
 TimeTo DATETIME, Mondays BOOLEAN, Tuesdays BOOLEAN, Wednesdays BOOLEAN, Thursdays BOOLEAN, Fridays BOOLEAN,
 Saturdays BOOLEAN, Sundays BOOLEAN, TVMode INTEGER, TVLeft INTEGER, TVTop INTEGER, TVWidth INTEGER,
 TVHeight INTEGER, TVChannel INTEGER, MMSChannel TEXT COLLATE NOCASE, MMSMode INTEGER, MMSLeft INTEGER,
 MMSTop INTEGER, MMSWidth INTEGER, MMSHeight INTEGER);

CREATE TABLE TblTextMessages (ID INT PRIMARY KEY, Title TEXT COLLATE NOCASE, Message TEXT COLLATE NOCASE,
 SendAt DATETIME, AutoClose INTEGER, RequestAcknowledgement BOOLEAN, UserClose BOOLEAN);

CREATE TABLE TblTextMessageAssignments (ID INT PRIMARY KEY, TextMessageID INTEGER, PlayerID INTEGER,
 Arrived DATETIME, Displayed DATETIME, Acknowledged DATETIME, Closed DATETIME);
