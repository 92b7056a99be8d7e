CREATE TABLE tblCtcLookup (
    LookupCat nvarchar(50) NOT NULL,
    LookupKey nvarchar(100) NOT NULL,
    Description nvarchar(1000) NULL,
    DispOrder int NULL
);
