-- The version database, whose name Configuration row 1315 holds.
create table VersionUpdate (ID int identity primary key, Tarikh int);
create table VersionUpdateItem (ID int identity primary key, VU_ID int, Img varbinary(max))
