-- The RightFax database of the SQL Server stand-in, as far as Cube Credit Service uses it: groups
-- and their handles, and the fax users with the group they belong to.
CREATE TABLE groups (
    groupid nvarchar(50) NOT NULL PRIMARY KEY,
    handle nvarchar(50) NULL
);

CREATE TABLE users (
    userid nvarchar(50) NOT NULL PRIMARY KEY,
    groupid nvarchar(50) NULL
);
GO
