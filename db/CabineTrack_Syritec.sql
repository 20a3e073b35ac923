-- The CabineTrack database (SQL Server T-SQL): the tables and stored procedures the service uses.
-- Batches are separated by GO; each procedure body is one statement.

CREATE TABLE StationMaster (
    Name NVARCHAR(20) NOT NULL PRIMARY KEY,
    Type NVARCHAR(20) NULL,
    Description NVARCHAR(150) NULL,
    CreationDate DATETIME NULL,
    ActivationKey NVARCHAR(50) NULL,
    IPAddress NVARCHAR(50) NULL,
    AuthToken NVARCHAR(50) NULL,
    AuthTimestamp DATETIME NULL,
    LicenseKey NVARCHAR(500) NULL,
    TampDelay INT NULL,
    TagMgrTimeOut INT NULL,
    TagMgrDupTime INT NULL
)
GO

CREATE TABLE TableMaster (
    Id INTEGER IDENTITY(1,1) PRIMARY KEY,
    TableName NVARCHAR(50) NULL,
    TableEntry NVARCHAR(50) NULL,
    Description NVARCHAR(150) NULL,
    Status NVARCHAR(10) NULL,
    TimeStamp DATETIME NULL
)
GO

-- Every observation a station logs, whichever procedure writes it.
CREATE TABLE TagObservations (
    Id INTEGER IDENTITY(1,1) PRIMARY KEY,
    StationName NVARCHAR(20) NOT NULL,
    Antenna INT NULL,
    ObsType NVARCHAR(5) NULL,
    UserId NVARCHAR(20) NULL,
    ErrorCode INT NULL,
    Code1 NVARCHAR(50) NULL,
    ObservationTime DATETIME NOT NULL,
    SerializedEPC NVARCHAR(37) NULL,
    SerializedTID NVARCHAR(50) NULL,
    FilterType INT NULL,
    SeqId NVARCHAR(18) NULL,
    TagValue BIGINT NULL,
    Portal INT NOT NULL DEFAULT 0,
    PalletId BIGINT NOT NULL DEFAULT 0
)
GO

CREATE SCHEMA Abstraction
GO

CREATE PROCEDURE spInsert_TagObservations128
    @FilterType INT, @SeqId NVARCHAR(18), @StationName NVARCHAR(20), @Antenna INT, @Type NVARCHAR(5),
    @UserId NVARCHAR(20), @ErrorLevel INT, @Code1 NVARCHAR(50), @ObservationTime DATETIME,
    @EPCData NVARCHAR(37), @TIDData NVARCHAR(50)
AS
    INSERT INTO TagObservations (FilterType, SeqId, StationName, Antenna, ObsType, UserId, ErrorCode, Code1,
                                 ObservationTime, SerializedEPC, SerializedTID)
    VALUES (@FilterType, @SeqId, @StationName, @Antenna, @Type, @UserId, @ErrorLevel, @Code1,
            @ObservationTime, @EPCData, @TIDData)
GO

CREATE PROCEDURE Abstraction.Obs_Save
    @FilterType INT, @TagValue BIGINT, @StationName NVARCHAR(20), @Antenna INT, @ObsType NVARCHAR(5),
    @ErrorCode INT, @Code1 NVARCHAR(50), @ObservationTime DATETIME, @SerializedEPC NVARCHAR(37),
    @SerializedTID NVARCHAR(50)
AS
    INSERT INTO TagObservations (FilterType, TagValue, StationName, Antenna, ObsType, ErrorCode, Code1,
                                 ObservationTime, SerializedEPC, SerializedTID)
    VALUES (@FilterType, @TagValue, @StationName, @Antenna, @ObsType, @ErrorCode, @Code1,
            @ObservationTime, @SerializedEPC, @SerializedTID)
GO

CREATE PROCEDURE Abstraction.Obs_LoadRecentByStation
    @StationName NVARCHAR(20)
AS
    SELECT ObservationTime, SerializedEPC, SerializedTID, Portal, StationName, Antenna, ObsType, ErrorCode,
           Code1, PalletId
    FROM TagObservations WHERE StationName = @StationName ORDER BY ObservationTime DESC, Id DESC
GO

CREATE PROCEDURE spInsert_TableMaster
    @TableName NVARCHAR(50), @TableEntry NVARCHAR(50), @Description NVARCHAR(150), @Status NVARCHAR(10),
    @TimeStamp DATETIME
AS
    INSERT INTO TableMaster (TableName, TableEntry, Description, Status, TimeStamp)
    VALUES (@TableName, @TableEntry, @Description, @Status, @TimeStamp)
GO

CREATE PROCEDURE spUpdate_TableMaster
    @Id INT, @TableName NVARCHAR(50), @TableEntry NVARCHAR(50), @Description NVARCHAR(150),
    @Status NVARCHAR(10), @TimeStamp DATETIME
AS
    UPDATE TableMaster SET TableName = @TableName, TableEntry = @TableEntry, Description = @Description,
                           Status = @Status, TimeStamp = @TimeStamp
    WHERE Id = @Id
GO

CREATE PROCEDURE GetTableMasterById
    @Id INT
AS
    SELECT Id, TableName, TableEntry, Description, Status, TimeStamp FROM TableMaster WHERE Id = @Id
GO

CREATE PROCEDURE GetTableMasterByTableName
    @TableName NVARCHAR(50)
AS
    SELECT Id, TableName, TableEntry, Description, Status, TimeStamp FROM TableMaster
    WHERE TableName = @TableName ORDER BY Id
GO

CREATE PROCEDURE GetTableMasterAll
AS
    SELECT Id, TableName, TableEntry, Description, Status, TimeStamp FROM TableMaster ORDER BY Id
GO
