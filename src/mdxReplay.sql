-- Schema for mdxReplay on SQL Server: the queue table (an Analysis Services trace saved to a
-- table, QueryID numbered 1..N), the parameters table that LoadDefaults reads, the run and query
-- logs, and the procedures that write them.
CREATE TABLE Queries (
    QueryID int IDENTITY(1,1) PRIMARY KEY,
    TextData nvarchar(max) NULL,
    RequestParameters nvarchar(max) NULL
)
GO
CREATE TABLE Parameters (
    Name nvarchar(255) NOT NULL PRIMARY KEY,
    Value nvarchar(max) NULL
)
GO
CREATE TABLE RunLog (
    RunID int IDENTITY(1,1) PRIMARY KEY,
    RunLabel nvarchar(255) NULL,
    StartTime datetime NOT NULL,
    EndTime datetime NULL,
    QueryCount int NULL,
    ErrorCount int NULL,
    Threads int NULL,
    TotalTimeSecs float NULL,
    AvgQueryTimeSecs float NULL
)
GO
CREATE TABLE QueryLog (
    RunID int NOT NULL,
    QueryID int NOT NULL,
    Duration float NULL,
    ErrorMessage nvarchar(max) NULL,
    Hash nvarchar(64) NULL,
    CellCount int NULL
)
GO
CREATE PROCEDURE usp_runlog_start @RunLabel nvarchar(255)
AS
BEGIN
    SET NOCOUNT ON;
    INSERT INTO RunLog (RunLabel, StartTime) VALUES (@RunLabel, GETDATE());
    SELECT SCOPE_IDENTITY() AS RunID;
END
GO
CREATE PROCEDURE usp_runlog_stop @RunID int, @EndTime datetime, @QueryCount int, @ErrorCount int,
    @Threads int, @TotalTimeSecs float, @AvgQueryTimeSecs float
AS
BEGIN
    SET NOCOUNT ON;
    UPDATE RunLog SET EndTime = @EndTime, QueryCount = @QueryCount, ErrorCount = @ErrorCount,
        Threads = @Threads, TotalTimeSecs = @TotalTimeSecs, AvgQueryTimeSecs = @AvgQueryTimeSecs
    WHERE RunID = @RunID;
END
GO
CREATE PROCEDURE usp_runlog_query @RunID int, @QueryID int, @Duration float,
    @ErrorMessage nvarchar(max) = NULL, @Hash nvarchar(64), @CellCount int
AS
BEGIN
    SET NOCOUNT ON;
    INSERT INTO QueryLog (RunID, QueryID, Duration, ErrorMessage, Hash, CellCount)
    VALUES (@RunID, @QueryID, @Duration, @ErrorMessage, @Hash, @CellCount);
END
GO
