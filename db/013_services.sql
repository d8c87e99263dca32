-- Table of the restaurant services (ALTALIOService 013, BelneTro 012), in SQL Server form: the
-- till's favourite pages and keys, which the waiter protocol sends as menu groups and articles
-- (GroupID 21 = the hand-held's own pages, 0 or NULL = the till's).
CREATE TABLE Favourites (
    FavouriteID int IDENTITY(1,1) PRIMARY KEY,
    GroupID int NULL,
    Page int NOT NULL,
    Line int NOT NULL,
    Position int NOT NULL,
    Command nvarchar(255) NULL,
    Text nvarchar(255) NULL,
    Color int NULL,
    Width int NULL,
    Height int NULL
);
