-- Tables that PELLANOR's Lock and Database use, in SQL Server form; stubs/TdsServer/start.sh loads
-- every db/*.sql file in name order through the stand-in's translator.
CREATE TABLE Locking (
    OT int NOT NULL,
    OID int NOT NULL,
    Identifier nvarchar(255) NULL,
    LockedUntil datetime NOT NULL,
    PRIMARY KEY (OT, OID)
);

CREATE TABLE Setup (
    SetupId int IDENTITY(1,1) PRIMARY KEY,
    DbVersion nvarchar(50) NULL
);
