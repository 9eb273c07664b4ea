-- The launcher's tables in the main database (the one the connection string names).
create table Configuration (Dom_ID int primary key, Value nvarchar(max))
