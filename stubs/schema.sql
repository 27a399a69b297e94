-- Stand-in for the host's SQL Server tables: only the columns that ExportData's SQL and
-- PgSAFConnect.GetOption read, and SQL Server's two-argument isnull().
create function isnull(anyelement, anyelement) returns anyelement language sql immutable as 'select coalesce($1, $2)';

create table grcompany (id int primary key, code varchar(20), name varchar(100), regno varchar(20),
  taxofficecode varchar(20), country varchar(10));
create table grarticle (id int primary key);
create table grtax (id int primary key);
-- inregionflow: 'D' EU sales of goods and services, 'R' triangular deals.
create table sdinvoice (id int primary key, idgrcompany int, inregionflow varchar(1), docdate date, dealdate date);
-- articletype 'S' is a service.
create table sdinvoicerow (id int primary key, idsdinvoice int, iddoc int, idgrarticle int, idgrtax int,
  articletype varchar(1), amountbase numeric(15, 2));
-- The owner company: userid, 'Owner', 'GRCompany', its grcompany id.
create table safoption (userid int, section varchar(50), name varchar(50), value varchar(100));
