-- STAND-IN: the ERP database's tables and columns that WeldaTix's jobs use (taken from its SQL),
-- for PostgreSQL, with the defaults the ERP gives. No modulename row for the registration check.
-- Also the T-SQL functions and operators that PostgreSQL can define itself.

create or replace function isnull(anycompatible, anycompatible) returns anycompatible
    language sql immutable as 'select coalesce($1, $2)';
-- SQL Server turns '' into 1900-01-01 where a datetime is wanted.
create or replace function isnull(timestamp, text) returns timestamp
    language sql immutable as $$select coalesce($1, case when $2 = '' then timestamp '1900-01-01' else $2::timestamp end)$$;
create or replace function isnumeric(text) returns int
    language sql immutable as $$select case when $1 ~ '^\s*[-+]?(\d+\.?\d*|\.\d+)\s*$' then 1 else 0 end$$;
create or replace function len(text) returns int
    language sql immutable as 'select length(rtrim($1))';
create or replace function getdate() returns timestamp
    language sql stable as 'select localtimestamp';
create or replace function tsql_concat(text, text) returns text
    language sql immutable as 'select $1 || $2';
create operator + (leftarg = text, rightarg = text, function = tsql_concat);

create table modulename (mcaption varchar(50), mvalue varchar(100), str1 varchar(100));
create table control (branchcode varchar(10) default '', esplcode varchar(10) default '',
    keimedcode int not null default 0, maxordno int not null default 0);
create table info (dayenddate timestamp, porderdet varchar(1));
create table billtrackmst (srl int, altercode varchar(5));
create table tpsettings (tpname varchar(50), storeid varchar(200), userid varchar(200), pword varchar(200),
    token varchar(500), authtoken varchar(2000), websync varchar(500), admindbname varchar(100),
    stocklessper int, mapby varchar(1), branchname varchar(200));

create table acm (code int primary key, name varchar(100), slcd varchar(2) default 'CL', altercode varchar(50),
    status varchar(1) default '', address varchar(200), address1 varchar(200), address2 varchar(200), onemgcode varchar(50));
create table acmextra (code int, slcd varchar(2) default 'CL', city varchar(50), pin varchar(10));
create table master (code int, name varchar(100), slcd varchar(2));
create table company (code int primary key, name varchar(100));
create table item (code int primary key, name varchar(100), srate numeric(18,2) default 0, mrp numeric(18,2) default 0,
    pack varchar(20), unit varchar(20), compcode int, compname varchar(100), hsncode varchar(20),
    igst numeric(18,2) default 0, barcode varchar(50), upccode varchar(50), pic varchar(200),
    scm1 numeric(18,2) default 0, scm2 numeric(18,2) default 0, onemgcode varchar(50));

create table porder (ordno int, porderno varchar(50), odt timestamp, slcd varchar(2), acno int, itemc int,
    qty numeric(18,2) default 0, fqty numeric(18,2) default 0, mrp numeric(18,2) default 0, rate numeric(18,2) default 0,
    uid varchar(20), ordtype varchar(20), tag varchar(1), orderdt timestamp, mtime varchar(10), remarks varchar(500),
    qtyrecd numeric(18,2) default 0);
create table pordercount (ordno int, odt timestamp, acno int, sman int default 0, tag varchar(1) default 'N',
    ordtype varchar(20), mtime varchar(10), custordno varchar(50), dayenddate timestamp, downloaddate timestamp,
    remarks varchar(500), altordno varchar(50), urgentmark varchar(1), amt numeric(18,2) default 0,
    updatestatus varchar(1) default 'N', purvtype varchar(3), purvdt timestamp, purvno int);
create table pordercountupd (like pordercount including defaults);

create table salepurchase1 (vtyp varchar(3), vdt timestamp, vno int, acno int, amt numeric(18,2) default 0,
    ordno varchar(30), sman int default 0, noofitem int default 0, disamtit numeric(18,2) default 0,
    gstvno varchar(30), rndamt numeric(18,2) default 0, taxamt numeric(18,2) default 0, nop int default 0,
    stndrecon varchar(1), synctag int, trfac numeric(18,2) default 0);
create table salepurchase2 (vtype varchar(3), vdt timestamp, vno int, srlno int, acno int, itemc int,
    batch varchar(30), batch1 varchar(30), expiry varchar(10), qty numeric(18,2) default 0, fqty numeric(18,2) default 0,
    mrp numeric(18,2) default 0, ntrate numeric(18,2) default 0, ftrate numeric(18,2) default 0,
    dis numeric(18,2) default 0, disamt numeric(18,2) default 0, netamt numeric(18,2) default 0,
    taxamt numeric(18,2) default 0, cgst numeric(18,2) default 0, sgst numeric(18,2) default 0,
    igst numeric(18,2) default 0, cgstamt numeric(18,2) default 0, sgstamt numeric(18,2) default 0,
    igstamt numeric(18,2) default 0, gstcess numeric(18,2) default 0, gstcessamt numeric(18,2) default 0,
    hsncode varchar(20));
create table dispatchstmt (vtype varchar(3), vdt timestamp, vno int, acno int, sman int, finalised varchar(1),
    syncmark varchar(10), tagdt timestamp, tagno varchar(30));

insert into control default values;
insert into info (dayenddate, porderdet) values (null, 'Y');
