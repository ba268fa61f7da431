-- The tables and columns that the files' SQL names, in their plainest form.
CREATE TABLE Listview_Express (
    LvData nvarchar(4000) NULL,
    LvName nvarchar(255) NOT NULL,
    ContactName nvarchar(255) NULL
);

CREATE TABLE HistoryTypes (
    _HstTypUId uniqueidentifier NOT NULL PRIMARY KEY,
    _Description nvarchar(255) NULL
);

CREATE TABLE _History (
    _HstUID uniqueidentifier NOT NULL PRIMARY KEY,
    _HstTypUId uniqueidentifier NULL,
    _Date datetime NULL,
    _ContactUID uniqueidentifier NULL,
    _GroupUID uniqueidentifier NULL,
    _CompanyUID uniqueidentifier NULL,
    _OpportunityUID uniqueidentifier NULL
);

CREATE TABLE BNTable (
    lCodeName nvarchar(255) NOT NULL PRIMARY KEY,
    lName nvarchar(255) NULL,
    lCodeSpace nvarchar(255) NULL,
    lBNTableName nvarchar(255) NULL,
    Deployment nvarchar(255) NULL
);

CREATE TABLE BNItem (
    iCodeSpace nvarchar(255) NOT NULL,
    iTableName nvarchar(255) NOT NULL,
    iCodeName nvarchar(255) NULL,
    lName nvarchar(255) NULL,
    lType nvarchar(255) NULL,
    lCodeName nvarchar(255) NULL,
    PRIMARY KEY (iCodeSpace, iTableName)
);
