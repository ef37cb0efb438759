-- The UI's chart, network, Kanban, planner and timeline modules (OBRIVIA.UI Chart.cs, Network.cs, Kanban.cs, Planner.backend.cs,
-- Timeline.cs), after 72_ui.sql.
-- sysModule, a chart: ChartSettingName (its FLEXIWEB_CHARTSETTINGS row), ChartTypeId (bar, line, pie, ...), the columns
--   of its SQLSentence that give each point's label (Labels), value (ChartValues) and series (Series), its colours;
--   several sentences separated by ; give several series, typed by MixedChartTypes and labelled by MixedChartLabels
--   (each separated by |); Cache: how long the browser keeps its data, in seconds.
-- sysObject.Description: the object's title; {Column} markers give a row's own (EntityObject.Description).
-- FLEXIWEB_CHARTSETTINGS: a chart's display settings by name, handed to the browser as they stand.
-- sysObjectDataView: an object's data views, by name: SQL sentences that give its rows with the columns a view shows; a
--   select of a view reads it under the object's table name, so the object's filters apply to it.
-- Kanban (sysModule.KanbanSettingsName): a board is a row of the module's object (ObjectName '$self' = the caller's object,
--   ObjectFilter '$record' = the caller's filter); flxApp_KanbanSettings names the view of the board object that gives
--   its columns, the card object (whose collection is a relation of the board object, named as that collection), the view
--   of its cards and the card column that holds a card's column id; flxApp_KanbanSettingsOrders sorts the cards; a board's
--   own card order is kept in flxApp_Kanban; onChangeColumnProcess names the process a card's move runs.
-- Planner (sysModule.PlannerSettings): flxApp_Planner, its modes (flxApp_PlannerModes: the first column's groups from a
--   view of GroupingObject) and each mode's cards (flxApp_PlannerModesCards: a view of CardObjectName placed in the group
--   of CardRowId on the day of CardDate; draggable cards from a view of DraggableObjectName), see OBRIVIA.UI PlannerTypes.
-- Timeline (sysModule.TimelineSettingName): cgTimelineSetting, read through cgGetTimelineSetting on the common database
--   (connection "Common"): the object whose rows are the items, their start, end and group properties; an advanced one
--   reads its items and groups from views of the object (ItemViewName, GroupViewName; {_Where} in the latter takes the
--   record's filter); ItemContentTemplate and CustomOptions go to the browser, MaxItems bounds the items (5000 if null).
--   A timeline's search is read through the object Searches: the lists' searches (flxFilter_Searches) by SearchId, with
--   their own condition as SearchWhere.
-- CONFIG_NODOS_MAPA_RED: a row's network map: the row (ID = MAXID + 1, under its own title) and its relations
--   (sysObjectRelation) as nodes, a link from the row to each; a relation's node names the relation and the row's
--   filter (Network's details).

alter table sysModule add column if not exists ChartSettingName text, add column if not exists ChartTypeId text,
    add column if not exists Labels text, add column if not exists ChartValues text, add column if not exists Series text,
    add column if not exists ChartBackground text, add column if not exists ChartBorder text,
    add column if not exists MixedChartTypes text, add column if not exists MixedChartLabels text,
    add column if not exists ChartLineBorderDash boolean not null default false, add column if not exists ChartLineFill boolean not null default false,
    add column if not exists Cache int not null default 0;
alter table sysObject add column if not exists Description text;
alter table sysObjectProperty add column if not exists SQLDisplayField text, add column if not exists Template text;
alter table sysModule add column if not exists KanbanSettingsName text, add column if not exists PlannerSettings text,
    add column if not exists TimelineSettingName text, add column if not exists ModuleViewers boolean not null default false,
    add column if not exists PageSize int not null default 0;

drop view if exists flxv_PlannerModesCards;
drop table if exists cgTimelineSetting cascade;
drop table if exists sysObjectDataView, flxApp_KanbanSettingsOrders, flxApp_KanbanSettings, flxApp_Kanban, flxApp_PlannerModesCards, flxApp_PlannerModes, flxApp_Planner;
create table sysObjectDataView (
    ObjectName text collate ci not null,
    ViewName text collate ci not null,
    SQLSentence text not null,
    ConnStringId text,
    primary key (ObjectName, ViewName)
);

create table flxApp_KanbanSettings (
    flxApp_KanbanSettings_Name text collate ci primary key,
    flxApp_KanbanSettings_BoardTitleTemplate text, flxApp_KanbanSettings_BoardDescripTemplate text,
    flxApp_KanbanSettings_BoardObjectName text,
    flxApp_KanbanSettings_ColumnViewName text not null, flxApp_KanbanSettings_ColumnDescripField text, flxApp_KanbanSettings_ColumnIdField text not null,
    flxApp_KanbanSettings_ColumnCssClassField text, flxApp_KanbanSettings_ColumnIconIdField text,
    flxApp_KanbanSettings_CardObjectName text not null, flxApp_KanbanSettings_CardViewName text, flxApp_KanbanSettings_CardIdField text not null,
    flxApp_KanbanSettings_CardColumnIdField text not null, flxApp_KanbanSettings_CardDescripField text, flxApp_KanbanSettings_CardContentTemplate text,
    flxApp_KanbanSettings_onChangeColumnProcess text, flxApp_KanbanSettings_onCardClick text,
    flxApp_KanbanSettings_EndBoxLastState text, flxApp_KanbanSettings_EndBoxProcess text, flxApp_KanbanSettings_EndBoxText text,
    flxApp_KanbanSettings_EndBoxIconName text, flxApp_KanbanSettings_EndBoxCssClass text
);
create table flxApp_KanbanSettingsOrders (
    flxApp_KanbanSettings_Name text collate ci not null references flxApp_KanbanSettings on delete cascade,
    flxApp_KanbanSettingsOrders_Field text not null,
    flxApp_KanbanSettings_Order int not null,
    flxApp_KanbanSettingsOrders_Type text not null default 'asc',
    primary key (flxApp_KanbanSettings_Name, flxApp_KanbanSettingsOrders_Field)
);
create table flxApp_Kanban (
    flxApp_Kanban_KanbanSettings text collate ci not null,
    flxApp_Kanban_BoardId text not null,
    flxApp_Kanban_Order text,
    primary key (flxApp_Kanban_KanbanSettings, flxApp_Kanban_BoardId)
);

create table flxApp_Planner (
    PlannerId text collate ci primary key,
    PlannerName text not null,
    PlannerDefaultMode text,
    PlannerMonthView boolean not null default false
);
create table flxApp_PlannerModes (
    ModeId text collate ci primary key,
    PlannerId text collate ci not null references flxApp_Planner on delete cascade,
    ModeName text not null,
    ModeTitle text,
    GroupingObject text not null, GroupingView text not null, GroupingId text not null, GroupingTemplate text not null default '',
    DayToolbar text, CellToolbar text,
    Details boolean not null default false, DetailCollection text, DetailView text, DetailTemplate text,
    FirstColumnFilter text
);
create table flxApp_PlannerModesCards (
    ModeCardId text collate ci primary key,
    ModeId text collate ci not null references flxApp_PlannerModes on delete cascade,
    CardObjectName text not null, CardView text not null default '', CardRowId text not null, CardDate text not null, CardBody text not null default '',
    CardClassName text, CardStyle text, CardRows int not null default 500,
    Draggable boolean not null default false, DraggableObjectName text, DraggableView text, DraggableObjectId text, DraggableBody text,
    DraggablesRefresh boolean not null default false, DraggableTitle text, DraggableFilter text, DraggableRows int not null default 100,
    OnAdd text, OnMove text, OnDelete text,
    CardOrder int not null default 0,
    Editable boolean not null default false, EditableTarget text
);
create view flxv_PlannerModesCards as select c.*, m.ModeName from flxApp_PlannerModesCards c join flxApp_PlannerModes m on m.ModeId = c.ModeId;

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
delete from sysObject where ObjectName in ('flxApp_Kanban', 'flxApp_Planner', 'flxApp_PlannerModes', 'flxApp_PlannerModesCards', 'flxv_PlannerModesCards');
insert into sysObject (ObjectName, TableName, KeyFields, ConnStringId) values ('FLEXIWEB_CHARTSETTINGS', 'FLEXIWEB_CHARTSETTINGS', 'ChartSettingName', 'ConfConnectionString'),
    ('flxApp_Kanban', 'flxApp_Kanban', 'flxApp_Kanban_KanbanSettings, flxApp_Kanban_BoardId', 'ConfConnectionString'),
    ('flxApp_Planner', 'flxApp_Planner', 'PlannerId', 'ConfConnectionString'),
    ('flxApp_PlannerModes', 'flxApp_PlannerModes', 'ModeId', 'ConfConnectionString'),
    ('flxApp_PlannerModesCards', 'flxApp_PlannerModesCards', 'ModeCardId', 'ConfConnectionString'),
    ('flxv_PlannerModesCards', 'flxv_PlannerModesCards', 'ModeCardId', 'ConfConnectionString');

create table cgTimelineSetting (
    TimelineSettingName text collate ci primary key,
    TimelineSettingDescrip text not null default '',
    ObjectName text not null,
    Advanced boolean not null default false, Editable boolean not null default false, EventPageTypeId text,
    WithGroups boolean not null default false, ShowItemsWithoutGroup boolean not null default true, TitleItemsWithoutGroup text not null default '',
    LayoutName text, DefaultRangeName text, ShowControls boolean not null default true, OnInsertOpenNewWithDefaults boolean not null default false,
    PropertyDescrip text, PropertyStartDate text not null, PropertyEndDate text, PropertyGroup text,
    GroupViewName text, GroupIdField text, GroupDescripField text, GroupClassNameField text, GroupStyleField text, GroupContentTemplate text,
    ItemViewName text, ItemDescripField text, ItemStartDateField text, ItemEndDateField text, ItemGroupField text, ItemEditableField text,
    ItemClassNameField text, ItemStyleField text, ItemTypeField text, ItemContentTemplate text not null default '', ItemVisibleFrameTemplate text not null default '',
    OnMovingFunction text, OnMoveFunction text, OnDropObjectOnItemFunction text, OnDeleteFunction text, OnAddFunction text,
    CustomOptions text not null default '', DefaultTime int not null default 0, MaxItems int
);
drop view if exists Searches;
create view Searches as select flxFilter_Searches_Id as SearchId, flxFilter_Searches_AppliesTo as SearchWhere from flxFilter_Searches;
delete from sysObject where ObjectName = 'Searches';
insert into sysObject (ObjectName, TableName, KeyFields, ConnStringId) values ('Searches', 'Searches', 'SearchId', 'ConfConnectionString');
create or replace function cgGetTimelineSetting(TimelineSettingName text) returns setof cgTimelineSetting language sql as $$
    select * from cgTimelineSetting t where t.TimelineSettingName = cgGetTimelineSetting.TimelineSettingName $$;

create or replace function CONFIG_NODOS_MAPA_RED(NOMBREOBJETO text, WHEREOBJETO text, MAXID int) returns setof refcursor as $$
declare
    nodos refcursor := 'NODOS_MAPA_RED';
    vinculos refcursor := 'VINCULOS_MAPA_RED';
    descripcion text;
    tabla text;
    campo record;
begin
    select coalesce(o.Description, o.ObjectName), o.TableName into descripcion, tabla from sysObject o where o.ObjectName = NOMBREOBJETO;
    if WHEREOBJETO <> '' then
        for campo in execute format('select c.* from (select * from %s where %s limit 1) t, jsonb_each_text(to_jsonb(t)) c', tabla, WHEREOBJETO) loop
            descripcion := regexp_replace(descripcion, '(?<!\\)\{' || campo.key || '\}', replace(coalesce(campo.value, ''), '\', '\\'), 'gi');
        end loop;
    end if;
    open nodos for
        select MAXID + 1 as "ID", descripcion as "DESCRIPCION", o.ObjectName as "NOMBREOBJETO", WHEREOBJETO as "WHEREOBJETO"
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
