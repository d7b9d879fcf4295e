-- The primary database of the GalaxyTrack service: the stations, the event and tag observation
-- logs, the EPC tags, and the procedures that the stations' calls use.
CREATE DATABASE GalaxyTrack
GO
USE GalaxyTrack
GO

CREATE TABLE StationMaster (
    StationId INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    StationName VARCHAR(50) NOT NULL UNIQUE,
    StationEmail VARCHAR(100) NULL,
    MasterName VARCHAR(50) NULL,
    ReaderId VARCHAR(50) NULL,
    License VARCHAR(100) NULL
)
GO

CREATE TABLE EventLog (
    Timestamp DATETIME NOT NULL,
    LogLevel VARCHAR(20) NULL,
    LogMessage VARCHAR(4000) NULL
)
GO

CREATE TABLE TagObservationLog (
    RecordId BIGINT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Timestamp DATETIME NOT NULL,
    TagID VARCHAR(50) NULL,
    TagType INT NULL,
    TagSerialNumber BIGINT NULL,
    TagSeqNum SMALLINT NULL,
    TagHash INT NULL,
    UserEpc96 BINARY(12) NULL,
    UserId VARBINARY(64) NULL,
    StationName VARCHAR(50) NULL,
    ReaderId INT NULL,
    Antenna INT NULL,
    Power INT NULL,
    Result INT NOT NULL DEFAULT 0,
    ErrorCode INT NULL,
    Code1 VARCHAR(50) NULL,
    IsIdAuthentic BIT NULL,
    DeviceSerialNumber VARCHAR(50) NULL,
    PostDate DATETIME NULL
)
GO

CREATE TABLE EpcTag (
    SerialNumber VARCHAR(50) NOT NULL PRIMARY KEY,
    Epc VARCHAR(24) NOT NULL
)
GO

-- The station that calls from the reader address @ReaderId.
CREATE PROCEDURE spGetStationMaster
    @ReaderId VARCHAR(50)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT StationName, StationEmail, StationId, ReaderId, License FROM StationMaster WHERE ReaderId = @ReaderId;
END
GO

CREATE PROCEDURE spGetEpcTagBySerialNumber
    @SerialNumber VARCHAR(50)
AS
BEGIN
    SET NOCOUNT ON;
    SELECT Epc FROM EpcTag WHERE SerialNumber = @SerialNumber;
END
GO

-- Logs a tag observation and returns its error code: 0 (SUCCESS) once the row is written.
CREATE PROCEDURE spLogTagObservation
    @Timestamp DATETIME,
    @UserEpc96 BINARY(12),
    @UserId VARBINARY(64),
    @StationName VARCHAR(50),
    @ReaderId VARCHAR(50),
    @Antenna INT,
    @Power INT,
    @ErrorCode INT,
    @IsIdAuthentic BIT,
    @DeviceSerialNumber VARCHAR(50)
AS
BEGIN
    SET NOCOUNT ON;
    INSERT INTO TagObservationLog (Timestamp, UserEpc96, UserId, StationName, ReaderId, Antenna, Power, ErrorCode, IsIdAuthentic, DeviceSerialNumber)
    VALUES (@Timestamp, @UserEpc96, @UserId, @StationName, @ReaderId, @Antenna, @Power, @ErrorCode, @IsIdAuthentic, @DeviceSerialNumber);
    SELECT CASE WHEN @@ROWCOUNT = 1 THEN 0 ELSE -1 END AS ErrorCode;
END
GO
