-- Seed of the stand-in host database: the tables that the plug-ins' SQL names, the host's option,
-- audit and table-info tables, and a few rows of each.
create table safoption (section text collate nocase, name text collate nocase, value text, primary key (section, name));
create table safuseroption (iduser integer, section text collate nocase, name text collate nocase, value text, primary key (iduser, section, name));
create table safaudit (iduser integer, class text collate nocase, object text collate nocase, rights integer);
create table saftableinfo (name text collate nocase primary key, isdocument integer, isregister integer, isreport integer, canadminister integer, seccategory text, secobject text);

create table grcompany (id integer primary key, code text, name text, regno text, vatno text, channelid text);
create table braccount (id integer primary key, code text, name text);
create table grarticle (id integer primary key, code text, name text, price real);
create table grunit (id integer primary key, code text, name text);
create table grdepartment (id integer primary key, code text, name text);

create table sdinvoice (id integer primary key, sourcedocno text, docdate text, idgrcompany integer, idpartner integer, total real, invoiceid text, einvoicesentts text, einvoicesendstatus text);
create table sdconsignmd (id integer primary key, sourcedocno text, docdate text, idgrcompany integer, idsdinvoice integer, total real);
create table pdinvoice (id integer primary key, sourcedocno text, docdate text, idgrcompany integer, total real, invoiceid text);
create view gdocument as
  select id, sourcedocno, docdate, idgrcompany from sdinvoice
  union all select id, sourcedocno, docdate, idgrcompany from sdconsignmd
  union all select id, sourcedocno, docdate, idgrcompany from pdinvoice;
create view l_sdconsignmd as
  select s.id as idref, s.idsdinvoice, c.name as companyname from sdconsignmd s left join grcompany c on c.id = s.idgrcompany;
create table grcompreport (idgrcompany integer, docname text collate nocase, idgrreport integer);
create table saflog (id integer primary key, ts text, action integer, description text, saftype text, recid integer, idsafuser integer, name text, docdate text);

insert into safoption values ('Owner', 'GRCompany', '1'), ('Owner', 'EAKUrl', ''), ('Owner', 'EAKPassphrase', ''),
  ('Owner', 'EnvoiceUrl', ''), ('Owner', 'EnvoicePassphrase', ''), ('Owner', 'FitekUrl', ''),
  ('Owner', 'FitekUsername', ''), ('Owner', 'FitekPassphrase', ''), ('Owner', 'EArveldajaContract', '');
insert into safuseroption values (1, 'E_Invoice', 'AddPdf', '0');
insert into saftableinfo (name, isdocument, isregister) values ('SDInvoice', 1, 0), ('SDConsignmD', 1, 0), ('PDInvoice', 1, 0),
  ('BRAccount', 0, 1), ('GRCompany', 0, 1), ('GRArticle', 0, 1), ('GRUnit', 0, 1), ('GRDepartment', 0, 1);
insert into safaudit values (1, 'DOCUMENT', 'SDInvoice', 16), (1, 'DOCUMENT', 'SDConsignmD', 16), (1, 'REGISTER', 'BRAccount', 16),
  (1, 'REGISTER', 'GRCompany', 16), (1, 'REGISTER', 'GRArticle', 16), (1, 'REGISTER', 'GRUnit', 16), (1, 'REGISTER', 'GRDepartment', 16);

insert into grcompany values (1, 'OWN', 'Own Company OU', '10000001', 'EE100000001', ''),
  (2, 'BUYER', 'Buyer AS', '10000002', 'EE100000002', 'pEAB'),
  (3, 'NOREG', 'Partner Without Regno OU', '', '', 'pEAB'),
  (4, 'NOCHAN', 'Unknown Channel OU', '10000004', '', 'xEAb'),
  (5, 'SUPPLIER', 'Supplier AS', '10000005', 'EE100000005', '');
insert into braccount values (1, '1000', 'Cash'), (2, '2000', 'Payables');
insert into grarticle values (1, 'ART1', 'Consulting hour', 50), (2, 'ART2', 'Licence', 120);
insert into grunit values (1, 'h', 'hour'), (2, 'pcs', 'piece');
insert into grdepartment values (1, 'D1', 'Sales');

insert into sdinvoice (id, sourcedocno, docdate, idgrcompany, total) values (1, 'A-1001', '2026-12-01', 2, 120.00),
  (2, 'A-1002', '2026-12-02', 2, 240.50), (3, 'A-1003', '2026-12-03', 3, 10.00), (4, 'A-1004', '2026-12-04', 4, 20.00);
insert into sdconsignmd values (11, 'S-11', '2026-12-01', 2, 1, 120.00), (12, 'S-12', '2026-12-05', 2, 0, 30.00);
