-- The table of SaveLargFileToSQLBLOB.aspx: one row a file, its content in FileData.
CREATE TABLE dbo.UploadedFiles (
    FileName nvarchar(255) NOT NULL PRIMARY KEY,
    FileData varbinary(max) NULL
)
