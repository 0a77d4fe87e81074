-- The edoka database of EDKB07WS (print jobs, their parts and documents, the orders that
-- Print_Docs prepares), for PostgreSQL behind the SQL Server stand-in. A stored procedure is a
-- function; its output parameters are the columns of the same name.
create schema if not exists dbo;
do $$ begin execute format('alter database %I set search_path = dbo', current_database()); end $$;
set search_path = dbo;

-- The user id and the document ids are compared without regard to case, as under SQL Server's
-- default collation.
create collation ci (provider = icu, locale = 'und-u-ks-level2', deterministic = false);

create table edex_bl_druckjob (
    druckjobnr serial primary key,
    tgnummer varchar(20) collate ci,
    erstellt_am timestamp(0) default now(),
    filetimestamp varchar(14),
    status int default 0,
    anzparts int,
    anzahl_dokumente int,
    nrpar00 int,
    bkpar00 varchar(50),
    pdfdokument bytea,
    pdfdokument_aufbereitet bytea
);

create table edex_bl_druckjob_part (
    druckjobnr int references edex_bl_druckjob,
    partno int,
    anzahl_dokumente int,
    status int default 0,
    pdfdokument bytea,
    pdfdokument_aufbereitet bytea,
    primary key (druckjobnr, partno)
);

create table edex_bl_druckjob_dokument (
    druckjobnr int references edex_bl_druckjob,
    position int,
    nrpar00 varchar(20),
    typ int,
    dokumentid varchar(50),
    primary key (druckjobnr, position)
);

create table edex_bl_auftrag (
    alnr int primary key,
    druckjobnr int references edex_bl_druckjob,
    dokumentid_quittung varchar(50),
    erstellt_am timestamp(0) default now()
);

create table edex_bl_vertrag (
    vertragnr serial primary key,
    alnr int references edex_bl_auftrag,
    werbung boolean default false
);

create table dokument (
    dokumentid varchar(50) collate ci primary key,
    dokumentname varchar(255)
);

-- The stored file stands in the second column.
create table doks (
    dokumentid varchar(50) collate ci primary key,
    dokument bytea
);

create function sp_edex_bl_get_druck_pdfparameter(userid text, filetimestamp text)
returns table (anzahl_dokumente int, nrpar00 int, bkpar00 varchar) as $$
    select j.anzahl_dokumente, j.nrpar00, j.bkpar00 from edex_bl_druckjob j
    where j.tgnummer = userid and j.filetimestamp = sp_edex_bl_get_druck_pdfparameter.filetimestamp
$$ language sql;

create function sp_edex_bl_update_druck_status(status int, userid text, erstelltam text, part float8 default null)
returns void as $$
    update edex_bl_druckjob_part p set status = sp_edex_bl_update_druck_status.status
    from edex_bl_druckjob j
    where part > 0 and p.druckjobnr = j.druckjobnr and p.partno = part and j.tgnummer = userid and j.filetimestamp = erstelltam;
    update edex_bl_druckjob set status = sp_edex_bl_update_druck_status.status
    where tgnummer = userid and filetimestamp = erstelltam;
$$ language sql;

create function sp_edex_bl_get_druck_parameter(id int, filetimestamp text)
returns table (userid varchar, erstellt_am timestamp) as $$
    update edex_bl_druckjob j set filetimestamp = sp_edex_bl_get_druck_parameter.filetimestamp
    where j.druckjobnr = id returning j.tgnummer, j.erstellt_am
$$ language sql;

create function sp_edex_bl_get_druck_dokumente(id int)
returns table (nrpar00 varchar, typ int, dokumentid varchar) as $$
    select d.nrpar00, d.typ, d.dokumentid from edex_bl_druckjob_dokument d where d.druckjobnr = id order by d.position
$$ language sql;

create function sp_edex_bl_insert_druckjobpart(druckjobid int, partno int, anzahl_dokumente int) returns void as $$
    insert into edex_bl_druckjob_part (druckjobnr, partno, anzahl_dokumente) values (druckjobid, partno, anzahl_dokumente)
$$ language sql;

create function sp_edex_bl_update_druck_statusbyid(status int, id int, anzparts int) returns void as $$
    update edex_bl_druckjob set status = sp_edex_bl_update_druck_statusbyid.status,
        anzparts = sp_edex_bl_update_druck_statusbyid.anzparts where druckjobnr = id
$$ language sql;

create function sp_edex_bl_get_aldaten(alnr int)
returns table (alnr int, druckjobnr int, dokumentid_quittung varchar, erstellt_am timestamp) as $$
    select a.alnr, a.druckjobnr, a.dokumentid_quittung, a.erstellt_am from edex_bl_auftrag a where a.alnr = $1
$$ language sql;

create function sp_edex_bl_get_anzahl_vertraege(alnr int, out anzahl int) as $$
    select count(*)::int from edex_bl_vertrag v where v.alnr = $1
$$ language sql;

create function sp_edex_bl_check_werbung(alnr int, out werbung int) as $$
    select count(*)::int from edex_bl_vertrag v where v.alnr = $1 and v.werbung
$$ language sql;

-- A Beilage is printed with the orders made on or after its date.
create function sp_edex_bl_check_beilage(alnr int, beilagedatum text, out beilage int) as $$
    select count(*)::int from edex_bl_auftrag a where a.alnr = $1 and a.erstellt_am >= beilagedatum::date
$$ language sql;
