-- Source system (county recorder document store) tables, stand-in for the SQL Server
-- source database RecoSource. Loaded by stubs/sqlserver.sh into MariaDB (sql_mode MSSQL).
-- No rows: tests insert what they need.

CREATE TABLE ADDRESSBOOK (
    ID int,
    NAME varchar(255),
    ADDRESS1 varchar(255),
    ADDRESS2 varchar(255),
    CITY varchar(255),
    STATE varchar(255),
    POSTALCODE varchar(255),
    ABBREVIATION varchar(255),
    ACTIVE int
);

CREATE TABLE HOUSEACCOUNT (
    ID int,
    NAME varchar(255),
    ADDRESS1 varchar(255),
    ADDRESS2 varchar(255),
    CITY varchar(255),
    STATE varchar(255),
    POSTALCODE varchar(255),
    PREPAY int,
    CREDITLIMIT decimal(18,2),
    PHONENUMBER varchar(255),
    FAXNUMBER varchar(255),
    EMAIL varchar(255),
    ACTIVE int
);

CREATE TABLE NAMEADDRESS (
    NAME varchar(255),
    ADDRESS1 varchar(255),
    ADDRESS2 varchar(255),
    CITY varchar(255),
    STATE varchar(255),
    ZIP varchar(255),
    ABBREVIATION varchar(255)
);

CREATE TABLE XUSER (
    USERID varchar(255),
    USERNAME varchar(255),
    PASSWORD varchar(255),
    ACTIVE int
);

CREATE TABLE SETTINGXML (
    SETTINGNAME varchar(255),
    XMLDOCUMENT LONGBLOB
);

CREATE TABLE DOCUMENT (
    DOCUMENTID varchar(50),
    DOCUMENTFORMAT varchar(100),
    DOCUMENTTITLE varchar(255),
    CREATEDBY varchar(50),
    CREATEDATE datetime,
    MODIFIEDBY varchar(50),
    MODIFICATIONDATE datetime
);

CREATE TABLE DOCUMENTDATA (
    DOCUMENTID varchar(50),
    DOCUMENTDATA LONGBLOB
);

CREATE TABLE DOCUMENTDATA2 (
    DOCUMENTID varchar(50),
    DOCUMENTDATA LONGBLOB
);

CREATE TABLE RECEIPT (
    RNUMBER varchar(50),
    USERID varchar(50),
    RDATE datetime,
    DETAILXML text
);
