-- The SQLite form of the table in src/PrintlogToDB_ReadMe.txt, for the SqlClient stand-in.
CREATE TABLE PrintLog (
    Id INTEGER PRIMARY KEY AUTOINCREMENT,
    TimeStamp DATETIME,
    ServerName NVARCHAR(50),
    JobName NVARCHAR(250),
    PrinterName NVARCHAR(250),
    UserName NVARCHAR(250),
    PageCount BIGINT,
    ByteCount BIGINT,
    RecordID BIGINT
);
