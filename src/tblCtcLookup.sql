CREATE TABLE tblCtcLookup (
    LookupCat NVARCHAR(50) NOT NULL,
    LookupKey NVARCHAR(50) NOT NULL,
    Description NVARCHAR(4000) NULL
);
