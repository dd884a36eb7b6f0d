CREATE TABLE IF NOT EXISTS Jobs (
    GUID varchar(36) PRIMARY KEY,
    CurrentPage integer,
    LastAccessed timestamp,
    Status varchar(20),
    StatusPercent real
);

CREATE TABLE IF NOT EXISTS Spots (
    ID serial PRIMARY KEY,
    CatalogID integer NOT NULL,
    PageNo integer NOT NULL,
    X1 integer NOT NULL,
    Y1 integer NOT NULL,
    X2 integer NOT NULL,
    Y2 integer NOT NULL,
    Text text NOT NULL
);
