-- Tables of the TelteVel database. A job's source table and its destination table
-- <DestinationTable>_1 take the layouts of Samples and Samples_1 below.
CREATE TABLE Jobs (
    JobID int NOT NULL PRIMARY KEY,
    JobText nvarchar(100),
    Active int NOT NULL,
    SourceID int NOT NULL,
    SourceSrv nvarchar(100),
    SourceDB nvarchar(100),
    SourceTable nvarchar(100),
    SourceUsr nvarchar(100),
    SourcePW nvarchar(100),
    DestinationDB nvarchar(100),
    DestinationTable nvarchar(100),
    Samples int NOT NULL,
    Resolution int NOT NULL,
    [Interval] int NOT NULL,
    [Offset] int NOT NULL,
    [Filter] nvarchar(400),
    Digits int NOT NULL
);
CREATE TABLE History (
    JobID int,
    [Datetime] smalldatetime,
    Message nvarchar(400)
);
CREATE TABLE Samples (
    Areaname nvarchar(50),
    EName nvarchar(50),
    ReductionMethod int,
    [DateTime] datetime,
    Value float,
    Quality int
);
CREATE TABLE Samples_1 (
    SourceID int,
    AreaName nvarchar(50),
    EName nvarchar(50),
    ReductionMethod int,
    [DateTime] smalldatetime,
    Value decimal(18, 4),
    Quality int
);
