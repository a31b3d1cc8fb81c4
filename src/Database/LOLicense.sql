-- The licence catalog: the add-in reads only its list of company databases.
-- fldPath is the company database's catalog name.
CREATE TABLE Companies (
    fldReference INT IDENTITY(1,1) PRIMARY KEY,
    fldCompanyName NVARCHAR(100) NOT NULL,
    fldPath NVARCHAR(255) NOT NULL
);
