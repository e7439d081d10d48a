-- The logging database: every table and column that the programs' SQL and the SQLDatabase and DatabaseFn
-- members read or write. Times are UTC. Run once on a new server; the SQL Server stand-in
-- (stubs/SqlServer) runs it itself when its database file is missing.
CREATE DATABASE [MyriadLogging]
GO
USE [MyriadLogging]
GO

-- One row per log. RequestedState holds the LogState numbers; StreamType the LoggingAudioFormat.StreamType.
CREATE TABLE [Log] (
    [ID] int IDENTITY(1,1) PRIMARY KEY,
    [Name] nvarchar(255) NULL,
    [GUID] nvarchar(50) NULL,
    [StreamType] int NULL,
    [DeviceIDOrURL] nvarchar(max) NULL,
    [Channels] int NULL,
    [AudioFrequency] int NULL,
    [SharePath] nvarchar(max) NULL,
    [StandardiseAfterHours] int NULL,
    [ArchiveAfterHours] int NULL,
    [DeleteAfterHours] int NULL,
    [RootDirectory] nvarchar(max) NULL,
    [RequestedState] int NULL,
    [MetadataFormat] nvarchar(max) NULL
)

-- Settings of one log by name (General.*, Audio.*, MetadataCapture.*, SilenceDetector.*, DAB.*, EPG.*, ...).
CREATE TABLE [LogSettings] (
    [LogId] int NOT NULL,
    [Name] nvarchar(255) NOT NULL,
    [Value] nvarchar(max) NULL,
    PRIMARY KEY ([LogId], [Name])
)

-- What the programs note about one log by name (Email.LastSent.*).
CREATE TABLE [LogInfo] (
    [LogId] int NOT NULL,
    [Name] nvarchar(255) NOT NULL,
    [Value] nvarchar(max) NULL,
    PRIMARY KEY ([LogId], [Name])
)

-- Application settings by name (Application.*, LogProcessor.*, DiskSpace.*, Email.Last.*, ...).
CREATE TABLE [SettingsV5] (
    [Item] nvarchar(255) NOT NULL PRIMARY KEY,
    [Value] nvarchar(max) NULL
)

-- One row per recorded audio file; file names are relative to the log's RootDirectory.
CREATE TABLE [Segment] (
    [ID] int IDENTITY(1,1) PRIMARY KEY,
    [LogID] int NOT NULL,
    [Filename] nvarchar(max) NULL,
    [PreviewFilename] nvarchar(max) NULL,
    [StartTime] datetime2 NULL,
    [EndTime] datetime2 NULL,
    [Standardised] bit NOT NULL DEFAULT 0,
    [Archived] bit NOT NULL DEFAULT 0
)

-- Metadata, silence and hardware events of a log (Event.EventTypeEnum and EventSubTypeEnum); for hardware
-- events Source is the HardwareSubs ID.
CREATE TABLE [Events] (
    [ID] int IDENTITY(1,1) PRIMARY KEY,
    [LogId] int NOT NULL,
    [Description] nvarchar(255) NULL,
    [Title] nvarchar(max) NULL,
    [Artist] nvarchar(max) NULL,
    [Type] int NULL,
    [SubType] int NULL,
    [Source] int NULL,
    [StartTime] datetime2 NULL,
    [EndTime] datetime2 NULL
)

-- Programme entries that the recorder's EPG receiver takes in for a log.
CREATE TABLE [EPG] (
    [LogId] int NOT NULL,
    [StartTime] datetime2 NULL,
    [EndTime] datetime2 NULL,
    [Title] nvarchar(max) NULL,
    [Description] nvarchar(max) NULL
)

-- Hardware (GPIO) servers; the port is not stored.
CREATE TABLE [HardwareServers] (
    [ID] int IDENTITY(1,1) PRIMARY KEY,
    [Address] nvarchar(255) NULL,
    [Description] nvarchar(255) NULL
)

-- The hardware lines that a log subscribes to.
CREATE TABLE [HardwareSubs] (
    [ID] int IDENTITY(1,1) PRIMARY KEY,
    [LogId] int NOT NULL,
    [RemoteDeviceName] nvarchar(50) NULL,
    [RemoteDeviceIndex] int NULL,
    [RemoteLineName] nvarchar(50) NULL,
    [RemoteLineIndex] int NULL,
    [ServerID] int NULL,
    [LocalLineName] nvarchar(50) NULL,
    [LocalColour] int NULL,
    [CaptureEnabled] int NULL,
    [DisplayEnabled] int NULL,
    [DisplayIndex] int NULL
)

-- The version of this schema, read by ModCommon.ReadDatabaseVersion (5.64 and later have Events.Title
-- and Events.Artist).
INSERT INTO [SettingsV5] ([Item], [Value]) VALUES (N'Database.Version', N'5.64')
GO
