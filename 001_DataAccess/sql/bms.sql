-- The database of the batch management system (BMS): programs, their jobs, start parameters and
-- notifications, for PostgreSQL behind the SQL Server stand-in. A stored procedure is a function;
-- its output parameters are the columns of the same name.
create schema if not exists dbo;
do $$ begin execute format('alter database %I set search_path = dbo', current_database()); end $$;
set search_path = dbo;

create table programm (
    programmid int primary key,
    programmname varchar(100),
    isrunning boolean not null default false
);

create table job (
    jobid serial primary key,
    programmid int references programm,
    jobtypid int,
    jobname varchar(100),
    intervallminuten int default 1440,
    nextstartdate timestamp(0),
    nextstartdatecalculated boolean not null default false,
    laststart timestamp(0),
    lastrun timestamp(0),
    lastruntypid int,
    notificationcounter int not null default 0
);

create table startparameter (
    jobid int references job,
    startparametertypid int,
    parametervalue varchar(1000),
    primary key (jobid, startparametertypid)
);

-- BenachrichtigungTypId 1 mails to eMail, 2 appends to the file NotiParamValue.
create table benachrichtigung (
    benachrichtigungid serial primary key,
    programmid int references programm,
    titel varchar(200),
    meldung varchar(2000),
    ismitfehlertext boolean not null default false,
    benachrichtigungtypid int,
    notiparamvalue varchar(500),
    email varchar(200)
);

insert into programm (programmid, programmname) values (6, 'EDKB07');

create function getjobs(jobtypid int) returns setof job as $$
    select * from job j where j.jobtypid = $1 order by j.jobid
$$ language sql;

create function getstartparameter(jobid int, startparametertypid int) returns table (parametervalue varchar) as $$
    select s.parametervalue from startparameter s where s.jobid = $1 and s.startparametertypid = $2
$$ language sql;

create function setnextstartdate(jobid int) returns void as $$
    update job j set nextstartdate = now() + make_interval(mins => j.intervallminuten) where j.jobid = $1
$$ language sql;

create function setnextstartdatecalculated(jobid int, resetflag boolean) returns void as $$
    update job j set nextstartdatecalculated = not resetflag where j.jobid = $1
$$ language sql;

create function setnotificationcounter(jobid int, jobtypid int, reset boolean) returns void as $$
    update job j set notificationcounter = case when reset then 0 else j.notificationcounter + 1 end
    where j.jobid = $1 and j.jobtypid = $2
$$ language sql;

create function getnotifications(programmid int) returns table (titel varchar, programmname varchar,
    meldung varchar, ismitfehlertext boolean, benachrichtigungtypid int, notiparamvalue varchar, email varchar) as $$
    select b.titel, p.programmname, b.meldung, b.ismitfehlertext, b.benachrichtigungtypid, b.notiparamvalue, b.email
    from benachrichtigung b join programm p on p.programmid = b.programmid
    where b.programmid = $1 order by b.benachrichtigungid
$$ language sql;

-- Jobs whose last run failed.
create function getfailedexecutionjobs(programmid int) returns setof job as $$
    select * from job j where j.programmid = $1 and j.lastruntypid = 2 order by j.jobid
$$ language sql;

-- Jobs whose start is overdue by more than maxstartduration minutes.
create function getfailedstartjobs(programmid int, maxstartduration int) returns setof job as $$
    select * from job j where j.programmid = $1
    and j.nextstartdate < now() - make_interval(mins => maxstartduration) order by j.jobid
$$ language sql;

create function setjoblastrun(jobid int, lastruntype int) returns void as $$
    update job j set lastrun = now(), lastruntypid = lastruntype where j.jobid = $1
$$ language sql;

create function setjobisrunning(programmid int, isrunning boolean) returns void as $$
    update programm p set isrunning = $2 where p.programmid = $1
$$ language sql;

create function checkisrunning(programmid int, out isrunning boolean) as $$
    select p.isrunning from programm p where p.programmid = $1
$$ language sql;

-- Example data: a job of program 6 with a start parameter and a notification to a file.
insert into job (programmid, jobtypid, jobname, nextstartdate) values (6, 1, 'EDKB07 Druckjobs', now());
insert into startparameter (jobid, startparametertypid, parametervalue) values (1, 1, '/tmp/EDKB07/Param');
insert into benachrichtigung (programmid, titel, meldung, ismitfehlertext, benachrichtigungtypid, notiparamvalue)
values (6, '##PROG_NAME## gelaufen', 'Der Lauf von ##PROG_NAME## ist beendet.', true, 2, '/tmp/bms-notifications.txt');
