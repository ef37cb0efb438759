-- The UI's chart and network modules (002 Chart.cs, Network.cs), after 72_ui.sql.
-- sysModule, a chart: ChartSettingName (its FLEXIWEB_CHARTSETTINGS row), ChartTypeId (bar, line, pie, ...), the columns
--   of its SQLSentence that give each point's label (Labels), value (ChartValues) and series (Series), its colours;
--   several sentences separated by ; give several series, typed by MixedChartTypes and labelled by MixedChartLabels
--   (each separated by |); Cache: how long the browser keeps its data, in seconds.
-- sysObject.Description: the object's title; {Column} markers give a row's own (EntityObject.Description).
-- FLEXIWEB_CHARTSETTINGS: a chart's display settings by name, handed to the browser as they stand.
-- CONFIG_NODOS_MAPA_RED: a row's network map: the row (ID = MAXID + 1) and its relations (sysObjectRelation) as nodes,
--   a link from the row to each; a relation's node names the relation and the row's filter (Network's details).

alter table sysModule add column if not exists ChartSettingName text, add column if not exists ChartTypeId text,
    add column if not exists Labels text, add column if not exists ChartValues text, add column if not exists Series text,
    add column if not exists ChartBackground text, add column if not exists ChartBorder text,
    add column if not exists MixedChartTypes text, add column if not exists MixedChartLabels text,
    add column if not exists ChartLineBorderDash boolean not null default false, add column if not exists ChartLineFill boolean not null default false,
    add column if not exists Cache int not null default 0;
alter table sysObject add column if not exists Description text;

drop table if exists FLEXIWEB_CHARTSETTINGS;
create table FLEXIWEB_CHARTSETTINGS (
    ChartSettingName text collate ci primary key,
    ShowLegend boolean not null default true,
    LegendPosition text not null default 'top',
    Stacked boolean not null default false,
    BeginAtZero boolean not null default true,
    AspectRatio numeric not null default 2
);
insert into FLEXIWEB_CHARTSETTINGS (ChartSettingName) values ('Default');

delete from sysObject where ObjectName = 'FLEXIWEB_CHARTSETTINGS';
insert into sysObject (ObjectName, TableName, KeyFields, ConnStringId) values ('FLEXIWEB_CHARTSETTINGS', 'FLEXIWEB_CHARTSETTINGS', 'ChartSettingName', 'ConfConnectionString');

create or replace function CONFIG_NODOS_MAPA_RED(NOMBREOBJETO text, WHEREOBJETO text, MAXID int) returns setof refcursor as $$
declare
    nodos refcursor := 'NODOS_MAPA_RED';
    vinculos refcursor := 'VINCULOS_MAPA_RED';
begin
    open nodos for
        select MAXID + 1 as "ID", coalesce(o.Description, o.ObjectName) as "DESCRIPCION", o.ObjectName as "NOMBREOBJETO", WHEREOBJETO as "WHEREOBJETO"
        from sysObject o where o.ObjectName = NOMBREOBJETO
        union all
        select MAXID + 1 + row_number() over (order by r.MenuOrder, r.RelationName)::int, coalesce(r.Description, r.RelationName), r.RelationName, WHEREOBJETO
        from sysObjectRelation r where r.ObjectName = NOMBREOBJETO;
    return next nodos;
    open vinculos for
        select MAXID + 1 as "DESDE", MAXID + 1 + row_number() over (order by r.MenuOrder, r.RelationName)::int as "HASTA"
        from sysObjectRelation r where r.ObjectName = NOMBREOBJETO;
    return next vinculos;
end $$ language plpgsql;
