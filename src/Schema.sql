-- The tables and columns that MultiPageExporter reads, in types that SQL Server and SQLite both accept.
CREATE TABLE Options (OptionKey NVARCHAR(50) PRIMARY KEY, OptionValue NVARCHAR(260));
CREATE TABLE ImageTypes (ImageTypeID INT PRIMARY KEY, Private BIT);
CREATE TABLE Images (DocID INT, PageNumber INT, ImageTypeID INT, RelativePath NVARCHAR(260), Filename NVARCHAR(260));
