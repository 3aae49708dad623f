-- Creates the tables that the library uses, and one default row in each one-row settings table.
-- tblClientSetting is created by clstblClientSetting.CheckTable, and OfflineGeneralSetting.bSaveGDate
-- by clsGeneralSetting.GetGeneralSetting.
CREATE TABLE [dbo].[OfflineRecordServers] ([ServerID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY, [ServerName] [nvarchar](50), [IsActive] [int]);
CREATE TABLE [dbo].[OfflineCard] ([CardID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY, [RecordServerID] [int], [CardNum] [int], [Name] [nvarchar](50), [iActive] [int]);
CREATE TABLE [dbo].[OfflineChannel] ([ChannelID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY, [RecordServerID] [int], [CardID] [int], [ChannelNum] [int],
    [Name] [nvarchar](50), [chComment] [nvarchar](255), [SaveMode] [nvarchar](50), [FaxDetection] [bit], [FaxDecoding] [bit]);
CREATE TABLE [dbo].[OfflineCallInfo] ([CallID] [nvarchar](50) NOT NULL PRIMARY KEY, [Row] [int], [RecordServerID] [int], [CardID] [int], [ChannelID] [int],
    [LocationID] [int], [FileName] [nvarchar](255), [SaveType] [int], [StartSaveDatePersian] [int], [StartSaveDataGregorian] [int], [StartSaveTime] [int],
    [PersianStartSaveDateTime] [bigint], [GregorianStartSaveDateTime] [bigint], [WeekDay] [int], [StartSaveMode] [int], [EndSaveMode] [int],
    [RingCount] [int], [Duration] [int], [CallType] [int], [FilesCount] [int], [CallNumbers] [nvarchar](50), [CallerID] [nvarchar](50),
    [CallCenterSubscriber] [nvarchar](50), [OfflineTone] [nvarchar](50), [OfflineCid] [nvarchar](50), [CallCenterTone] [nvarchar](50),
    [CallCenterCid] [nvarchar](50), [Mdc] [nvarchar](50), [CallerIDType] [int], [Played] [bit], [PlayLock] [bit], [CartablID] [nvarchar](255),
    [SecurityCartablID] [nvarchar](255), [FaxID] [int], [IsDeleted] [bit], [IsProcessed] [bit], [IsArchived] [bit], [PalsNumber] [nvarchar](50),
    [PRICallerID] [nvarchar](50), [PRINumber] [nvarchar](50), [PRISubscriber] [nvarchar](50), [PhoneBookID] [int], [PhoneBookName] [nvarchar](100),
    [PhoneBookPercent] [int], [Comment] [nvarchar](255), [Refrenc] [nvarchar](50));
CREATE TABLE [dbo].[OfflineServiceScheduler] ([iId] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY, [iServiceId] [int], [chStartTime] [nvarchar](20),
    [chStopTime] [nvarchar](20), [iWeekDay] [int], [bActive] [bit], [iCreatorUserId] [int], [chCreationTime] [nvarchar](50), [iEditorUserId] [int],
    [chLastEditedTime] [nvarchar](50), [chDes] [nvarchar](255));
CREATE TABLE [dbo].[tblCZ_CCTimeShift] ([iId] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY, [chCCTime] [nvarchar](20), [chTVSTime] [nvarchar](20));
CREATE TABLE [dbo].[LoginServerGeneralSetting] ([sConnectionString] [nvarchar](500));
CREATE TABLE [dbo].[CallCenterGeneralSetting] ([EnableAutoAdjust] [bit]);
CREATE TABLE [dbo].[tblCentralizerSetting] ([bArchiveTA] [bit], [bRecorderTA] [bit]);
CREATE TABLE [dbo].[OfflineGeneralSetting] ([ArchivePath] [nvarchar](255), [ArchiveSize] [int], [DeleteMinCall] [int], [WithAccess] [bit],
    [WithPlayer] [bit], [CodeMp3] [bit], [MaxSqlRow] [int], [ServerName] [nvarchar](50), [ServerIP] [nvarchar](50), [UserName] [nvarchar](50),
    [Password] [nvarchar](50), [bUseIP] [bit]);
CREATE TABLE [dbo].[CallCenterMessage] ([MessageId] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY, [IsTransfer] [bit], [IsInternal] [bit],
    [IsNotAnswer] [bit], [Direction] [int], [Duration] [int], [RelatedId] [int], [Ring] [int], [CallNumber] [nvarchar](50), [CallerID] [nvarchar](50),
    [Co] [nvarchar](50), [Comment] [nvarchar](255), [Ext] [nvarchar](50), [PhoneBookName] [nvarchar](100), [Pals] [nvarchar](50), [StartDate] [int],
    [RawMessage] [nvarchar](500), [StartTime] [int]);
CREATE TABLE [dbo].[tblPlayLog] ([iId] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY, [iCPId] [int], [chSystemUserName] [nvarchar](100),
    [chUserName] [nvarchar](100), [iUserId] [int], [chIP] [nvarchar](50), [CallId] [nvarchar](50), [chDateP] [nvarchar](10), [chDateG] [nvarchar](10),
    [chTime] [nvarchar](8), [bProfPlay] [bit], [iProjectCd] [int], [iType] [int], [chCommet] [nvarchar](255), [chComment] [nvarchar](255));
CREATE TABLE [dbo].[user] ([id] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY, [NickName] [nvarchar](50));
CREATE TABLE [dbo].[SecurityCartable] ([ID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY, [CartableName] [nvarchar](100), [CartableColor] [nvarchar](20),
    [Comment] [nvarchar](255), [DTMFCode] [nvarchar](50), [Editable] [bit], [Icon] [image]);
CREATE TABLE [dbo].[OfflineBlackList] ([iId] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY, [chNum] [nvarchar](50), [chDes] [nvarchar](255),
    [iUserId] [int], [chLastEditTime] [nvarchar](50), [chCreateTime] [nvarchar](50), [iPercent] [int], [iCartableId] [int]);
INSERT INTO [dbo].[LoginServerGeneralSetting] ([sConnectionString]) VALUES (N'');
INSERT INTO [dbo].[CallCenterGeneralSetting] ([EnableAutoAdjust]) VALUES (1);
INSERT INTO [dbo].[tblCentralizerSetting] ([bArchiveTA], [bRecorderTA]) VALUES (0, 0);
INSERT INTO [dbo].[OfflineGeneralSetting] ([ArchivePath], [ArchiveSize], [DeleteMinCall], [WithAccess], [WithPlayer], [CodeMp3], [MaxSqlRow], [bUseIP])
    VALUES (N'', 0, 0, 0, 0, 0, 1000, 0);
