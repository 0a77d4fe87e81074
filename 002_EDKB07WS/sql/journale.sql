-- The journale database of EDKB07WS (the journal that clsLog writes), for PostgreSQL behind the
-- SQL Server stand-in. A stored procedure is a function; its output parameters are the columns of
-- the same name, and the rows of its refcursor column are its result set.
create schema if not exists dbo;
do $$ begin execute format('alter database %I set search_path = dbo', current_database()); end $$;
set search_path = dbo;

create table journal (
    journalnr serial primary key,
    applikationnr int,
    start timestamp(0),
    ende timestamp(0),
    fehlerhaft boolean,
    fehlerbeschreibung varchar(1024)
);

create table journaleintrag (
    journaleintragnr serial primary key,
    journalnr int references journal,
    eintrag varchar(2048),
    datumzeit timestamp(0)
);

create function pr_journal_insert(iapplikationnr int, dastart timestamp, daende timestamp, bfehlerhaft boolean,
    sfehlerbeschreibung text, out ijournalnr int, out ierrorcode int) as $$
begin
    insert into journal (applikationnr, start, ende, fehlerhaft, fehlerbeschreibung)
    values (iapplikationnr, dastart, daende, bfehlerhaft, sfehlerbeschreibung) returning journalnr into ijournalnr;
    ierrorcode := 0;
end $$ language plpgsql;

create function pr_journal_update(ijournalnr int, iapplikationnr int, dastart timestamp, daende timestamp,
    bfehlerhaft boolean, sfehlerbeschreibung text, out ierrorcode int) as $$
begin
    update journal set applikationnr = iapplikationnr, start = dastart, ende = daende, fehlerhaft = bfehlerhaft,
        fehlerbeschreibung = sfehlerbeschreibung where journalnr = ijournalnr;
    ierrorcode := 0;
end $$ language plpgsql;

create function pr_journal_delete(ijournalnr int, out ierrorcode int) as $$
begin
    delete from journal where journalnr = ijournalnr;
    ierrorcode := 0;
end $$ language plpgsql;

create function pr_journal_selectone(ijournalnr int, out result refcursor, out ierrorcode int) as $$
begin
    open result for select j.journalnr, j.applikationnr, j.start, j.ende, j.fehlerhaft, j.fehlerbeschreibung
    from journal j where j.journalnr = ijournalnr;
    ierrorcode := 0;
end $$ language plpgsql;

create function pr_journal_selectall(out result refcursor, out ierrorcode int) as $$
begin
    open result for select j.journalnr, j.applikationnr, j.start, j.ende, j.fehlerhaft, j.fehlerbeschreibung
    from journal j order by j.journalnr;
    ierrorcode := 0;
end $$ language plpgsql;

create function pr_journaleintrag_insert(ijournalnr int, seintrag text, dadatumzeit timestamp,
    out ijournaleintragnr int, out ierrorcode int) as $$
begin
    insert into journaleintrag (journalnr, eintrag, datumzeit) values (ijournalnr, seintrag, dadatumzeit)
    returning journaleintrag.journaleintragnr into ijournaleintragnr;
    ierrorcode := 0;
end $$ language plpgsql;

create function pr_journaleintrag_update(ijournaleintragnr int, ijournalnr int, seintrag text,
    dadatumzeit timestamp, out ierrorcode int) as $$
begin
    update journaleintrag set journalnr = ijournalnr, eintrag = seintrag, datumzeit = dadatumzeit
    where journaleintrag.journaleintragnr = pr_journaleintrag_update.ijournaleintragnr;
    ierrorcode := 0;
end $$ language plpgsql;

create function pr_journaleintrag_delete(ijournaleintragnr int, out ierrorcode int) as $$
begin
    delete from journaleintrag where journaleintrag.journaleintragnr = pr_journaleintrag_delete.ijournaleintragnr;
    ierrorcode := 0;
end $$ language plpgsql;

create function pr_journaleintrag_selectone(ijournaleintragnr int, out result refcursor, out ierrorcode int) as $$
begin
    open result for select e.journaleintragnr, e.journalnr, e.eintrag, e.datumzeit
    from journaleintrag e where e.journaleintragnr = $1;
    ierrorcode := 0;
end $$ language plpgsql;

create function pr_journaleintrag_selectall(out result refcursor, out ierrorcode int) as $$
begin
    open result for select e.journaleintragnr, e.journalnr, e.eintrag, e.datumzeit
    from journaleintrag e order by e.journaleintragnr;
    ierrorcode := 0;
end $$ language plpgsql;
