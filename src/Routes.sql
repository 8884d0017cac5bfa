-- The Routes table of the SQL Server route store (UseSQLServer=1): Prefix, RegEx, URI in this order,
-- as the Routes page's INSERT has no column list.
CREATE TABLE [Routes] (
    [Prefix] nvarchar(50) NOT NULL PRIMARY KEY,
    [RegEx] nvarchar(255) NULL,
    [URI] nvarchar(255) NULL
)
