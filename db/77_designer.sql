-- The form designer's writes (OBRIVIA.UI Edit: ResizeProperties, InsertSeparator, InsertPlaceHolder, AddNewProperties,
-- AddNewDetachedProperty, SaveDependenciesConfig, SaveFilterDependenciesConfig), after the tables they change.
-- A form is a grid: each property (sysObjectProperty), process parameter (sysProcessParam) or report parameter
-- (sysReportParam) at PositionX, PositionY, Width columns wide, Height rows high. A separator or a placeholder is a
-- property of its own (DetachedFromDB, ControlType separator or placeholder, named separatorN or placeholderN) on a
-- row of its own. A process's or report's parameters depend on each other as an object's properties do
-- (sysObjectPropertyDependency), in sysProcessParamDependency and sysReportParamDependency.
-- The designer's object ad_object_properties is sysObjectProperty under its own column names: PropLabel (Label),
-- IsDetached (DetachedFromDB), RequiredProp (IsRequired), GridSpan (Width), RowSpan (Height).

alter table sysObjectProperty add column if not exists Width int not null default 4,
    add column if not exists Offline boolean not null default false;
alter table sysProcessParam add column if not exists PositionX int not null default 0, add column if not exists PositionY int not null default 0,
    add column if not exists Width int not null default 4, add column if not exists Height int not null default 1;
alter table sysReportParam add column if not exists PositionX int not null default 0, add column if not exists PositionY int not null default 0,
    add column if not exists Width int not null default 4, add column if not exists Height int not null default 1,
    add column if not exists DetachedFromDB boolean not null default false, add column if not exists ControlType text;

create table sysProcessParamDependency (like sysObjectPropertyDependency including all);
alter table sysProcessParamDependency rename column ObjectName to ProcessName;
create table sysReportParamDependency (like sysObjectPropertyDependency including all);
alter table sysReportParamDependency rename column ObjectName to ReportName;

create view ad_object_properties as select * from sysObjectProperty;
alter view ad_object_properties rename column Label to PropLabel;
alter view ad_object_properties rename column DetachedFromDB to IsDetached;
alter view ad_object_properties rename column IsRequired to RequiredProp;
alter view ad_object_properties rename column Width to GridSpan;
alter view ad_object_properties rename column Height to RowSpan;
insert into sysObject (ObjectName, TableName, KeyFields, ConnStringId) values ('ad_object_properties', 'ad_object_properties', 'ObjectName,PropertyName', 'ConfConnectionString');

-- The new positions and sizes ([{Name: the object, process or report, PropertyName, PositionX, PositionY, Width, Height}]).
create function _design_resize(tableName text, ownerColumn text, nameColumn text, properties jsonb) returns void language plpgsql as $$
begin
    execute format('update %s t set PositionX = p."PositionX", PositionY = p."PositionY", Width = p."Width", Height = p."Height" '
        || 'from jsonb_to_recordset($1) as p("Name" text, "PropertyName" text, "PositionX" int, "PositionY" int, "Width" int, "Height" int) '
        || 'where t.%s = p."Name" and t.%s = p."PropertyName"', tableName, ownerColumn, nameColumn) using properties;
end $$;

-- A separator or placeholder on the property's row (above <> 0) or on the row after it; the rows from there on move down.
create function _design_insert_row(tableName text, ownerColumn text, nameColumn text, owner text, property text, above int, kind text) returns void language plpgsql as $$
declare
    y int;
    n int;
begin
    execute format('select case when $3 <> 0 then PositionY else PositionY + Height end from %s where %s = $1 and %s = $2', tableName, ownerColumn, nameColumn)
        into y using owner, property, above;
    if y is null then
        raise exception '% has no property %', owner, property;
    end if;
    execute format('select coalesce(max(substring(%s from $2)::int), 0) + 1 from %s where %s = $1', nameColumn, tableName, ownerColumn)
        into n using owner, '^' || kind || '(\d+)$';
    execute format('update %s set PositionY = PositionY + 1 where %s = $1 and PositionY >= $2', tableName, ownerColumn) using owner, y;
    execute format('insert into %s (%s, %s, DetachedFromDB, ControlType, PositionX, PositionY, Width, Height) values ($1, $2, true, $3, 0, $4, 12, 1)',
        tableName, ownerColumn, nameColumn) using owner, kind || n, kind, y;
end $$;

-- The property's dependencies replaced by the active ones given (Edit.DependencyHelper), or removed (null).
create function _design_set_dependencies(tableName text, ownerColumn text, owner text, property text, dependencies jsonb) returns void language plpgsql as $$
begin
    execute format('delete from %s where %s = $1 and PropertyName = $2', tableName, ownerColumn) using owner, property;
    execute format('insert into %s (%s, PropertyName, DependantPropertyName, ConnStringId, SQLCustomProperty, PropertyValue, CusPropName, SQLEnabled, '
        || 'EnabledValues, DisabledValues, SQLVisible, VisibleValues, HiddenValues, SQLRequired, RequiredValues, NotRequiredValues, SQLComboSentence, '
        || 'SQLComboFilter, SQLValue, SQLClass, SQLLabel) '
        || 'select $1, $2, d."DependingPropertyName", coalesce(d."ConnStringId", ''DataConnectionString''), d."SQLCustomProperty", d."PropertyValue", '
        || 'd."CusPropName", d."SQLEnabled", d."EnabledValues", d."DisabledValues", d."SQLVisible", d."VisibleValues", d."HiddenValues", d."SQLRequired", '
        || 'd."RequiredValues", d."NotRequiredValues", d."SQLComboSentence", d."SQLComboFilter", d."SQLValue", d."SQLClass", d."SQLLabel" '
        || 'from jsonb_to_recordset(coalesce($3, ''[]'')) as d("DependingPropertyName" text, "Active" boolean, "ConnStringId" text, "SQLCustomProperty" text, '
        || '"PropertyValue" text, "CusPropName" text, "SQLEnabled" text, "EnabledValues" text, "DisabledValues" text, "SQLVisible" text, "VisibleValues" text, '
        || '"HiddenValues" text, "SQLRequired" text, "RequiredValues" text, "NotRequiredValues" text, "SQLComboSentence" text, "SQLComboFilter" text, '
        || '"SQLValue" text, "SQLClass" text, "SQLLabel" text) where d."Active"', tableName, ownerColumn) using owner, property, dependencies;
end $$;

create function Sp_adm_SetPropertiesDesign(Properties jsonb) returns void language sql as $$
    select _design_resize('sysObjectProperty', 'ObjectName', 'PropertyName', $1) $$;
create function Sp_adm_Process_SetParamsDesign(Properties jsonb) returns void language sql as $$
    select _design_resize('sysProcessParam', 'ProcessName', 'ParamName', $1) $$;
create function Sp_adm_Report_SetParamsDesign(Properties jsonb) returns void language sql as $$
    select _design_resize('sysReportParam', 'ReportName', 'ParamName', $1) $$;

create function Sp_adm_InsertSeparator(ObjectName text, PropertyName text, Above int) returns void language sql as $$
    select _design_insert_row('sysObjectProperty', 'ObjectName', 'PropertyName', $1, $2, $3, 'separator') $$;
create function Sp_InsertSeparator_Process(ProcessName text, PropertyName text, Above int) returns void language sql as $$
    select _design_insert_row('sysProcessParam', 'ProcessName', 'ParamName', $1, $2, $3, 'separator') $$;
create function Sp_InsertSeparator_Report(ReportName text, PropertyName text, Above int) returns void language sql as $$
    select _design_insert_row('sysReportParam', 'ReportName', 'ParamName', $1, $2, $3, 'separator') $$;
create function Sp_adm_InsertPlaceHolder(ObjectName text, PropertyName text, Above int) returns void language sql as $$
    select _design_insert_row('sysObjectProperty', 'ObjectName', 'PropertyName', $1, $2, $3, 'placeholder') $$;
create function Sp_adm_Process_InsertPlaceHolder(ProcessName text, PropertyName text, Above int) returns void language sql as $$
    select _design_insert_row('sysProcessParam', 'ProcessName', 'ParamName', $1, $2, $3, 'placeholder') $$;
create function Sp_adm_Report_InsertPlaceHolder(ReportName text, PropertyName text, Above int) returns void language sql as $$
    select _design_insert_row('sysReportParam', 'ReportName', 'ParamName', $1, $2, $3, 'placeholder') $$;

create function Sp_adm_SetDependeciesDesign(PropertyName text, Dependencies jsonb, ObjectName text) returns void language sql as $$
    select _design_set_dependencies('sysObjectPropertyDependency', 'ObjectName', $3, $1, $2) $$;
create function Sp_adm_RemoveDependeciesDesign(PropertyName text, ObjectName text) returns void language sql as $$
    select _design_set_dependencies('sysObjectPropertyDependency', 'ObjectName', $2, $1, null) $$;
create function Sp_adm_Process_SetDependeciesDesign(PropertyName text, Dependencies jsonb, ProcessName text) returns void language sql as $$
    select _design_set_dependencies('sysProcessParamDependency', 'ProcessName', $3, $1, $2) $$;
create function Sp_adm_Process_RemoveDependeciesDesign(PropertyName text, ProcessName text) returns void language sql as $$
    select _design_set_dependencies('sysProcessParamDependency', 'ProcessName', $2, $1, null) $$;
create function Sp_adm_Report_SetDependeciesDesign(PropertyName text, Dependencies jsonb, ReportName text) returns void language sql as $$
    select _design_set_dependencies('sysReportParamDependency', 'ReportName', $3, $1, $2) $$;
create function Sp_adm_Report_RemoveDependeciesDesign(PropertyName text, ReportName text) returns void language sql as $$
    select _design_set_dependencies('sysReportParamDependency', 'ReportName', $2, $1, null) $$;

-- A search's filter property's dependencies (Edit.DependencyFilterHelper) replaced by the active ones given, or removed.
create function Sp_design_filter_SetDependeciesDesign(PropertyName text, Dependencies jsonb, ObjectName text, SearchId uuid) returns void language sql as $$
    delete from flxFilter_SearchDependencies d where d.SearchId = $4 and d.PropertyName = $1;
    insert into flxFilter_SearchDependencies (SearchId, PropertyName, DependantObjectName, DependantPropertyName, SQLComboSentence, SQLComboFilter)
    select $4, $1, d."DependingObjectName", d."DependingPropertyName", d."SQLComboSentence", d."SQLComboFilter"
    from jsonb_to_recordset($2) as d("DependingObjectName" text, "DependingPropertyName" text, "SQLComboSentence" text, "SQLComboFilter" text, "Active" boolean)
    where d."Active" $$;
create function Sp_design_filter_RemoveDependeciesDesign(PropertyName text, ObjectName text, SearchId uuid) returns void language sql as $$
    delete from flxFilter_SearchDependencies d where d.SearchId = $3 and d.PropertyName = $1 $$;
