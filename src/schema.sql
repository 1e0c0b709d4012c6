-- Tables of the contract database that LizMig reads and writes, with each table's key first.
create table Applikation (
    ApplikationNr int not null primary key,
    Bezeichnung nvarchar(255),
    NurLizenz bit not null,
    Aktiv bit,
    Mutiert_am datetime,
    Parent_ID int
);
create table Vertragselement (
    Vertragselementnr int not null primary key,
    Bezeichnung nvarchar(255),
    Typ int,
    Aktiv bit,
    Mutiert_am datetime
);
create table VertragselementApplikation (
    VertragselementApplikationnr int not null primary key,
    Vertragselementnr int,
    Applikationnr int,
    Bemerkung nvarchar(255),
    Aktiv bit,
    Erstellt_am datetime,
    Mutiert_am datetime,
    Mutierer int
);
create table Lizenz (
    LizenzNr int not null primary key,
    Bezeichnung nvarchar(255),
    Beschreibung nvarchar(255),
    ParentID int,
    Aktiv bit,
    Erstellt_am datetime,
    Mutiert_am datetime,
    Mutierer int,
    SecurityLevelNr int,
    Strukturelement bit,
    VertragselementApplikationnr int
);
create table LizenzVertragselementApplikation (
    LizenzVEApplNr int not null primary key,
    VertragselementApplikationNr int,
    Lizenznr int,
    Bemerkung nvarchar(255),
    Aktiv bit,
    Erstellt_am datetime,
    Mutiert_am datetime,
    Mutierer int
);
create table Lizenzkauf (
    Lizenzkaufnr int not null primary key,
    Lizenznr int,
    Vertragselementapplikationnr int
);
-- Key counters: clsMyKey_Tabelle.get_dbkey raises Wert by one and returns it.
create table MyKey_Tabelle (
    Name nvarchar(100) not null primary key,
    Wert int not null
);
insert into MyKey_Tabelle (Name, Wert) values ('Lizenz', 0);
insert into MyKey_Tabelle (Name, Wert) values ('LizenzVertragselementApplikation', 0);
insert into MyKey_Tabelle (Name, Wert) values ('Vertragselement_Referenz', 0);
