-- The UI's configuration beyond its modules (after 70_modules.sql).
-- sysModule: Empty (the text when there are no rows, OrgChart's template), IconClass and Title (ObjectsRelations).
-- sysObject.IconClass: the object's icon in menus.
-- An object's menu: its related objects (sysObjectRelation: the rows of RelatedObject whose ChildFields equal this
--   row's ParentFields, comma separated in the same order; MenuVisible ones are shown), its processes
--   (sysObjectProcess; IsButton: shown as a button, not in the menu) and its reports (sysObjectReport), each in MenuOrder.
-- Security settings (UserSecurity.SetSecurity): an item's value for a security id on a row of an object
--   (SecurityType = the object's name), by the row's key values (SecurityKey, SecurityKey2, SecurityKey3; '' for none).

alter table sysModule add column if not exists Empty text, add column if not exists IconClass text, add column if not exists Title text;
alter table sysObject add column if not exists IconClass text;

drop table if exists sysObjectRelation, sysObjectProcess, sysObjectReport, sysSecurity;

create table sysObjectRelation (
    ObjectName text collate ci not null,
    RelationName text collate ci not null,
    RelatedObject text not null,
    Description text,
    ParentFields text not null,
    ChildFields text not null,
    MenuVisible boolean not null default true,
    MenuOrder int not null default 0,
    WebApiCanInsert boolean not null default false,
    primary key (ObjectName, RelationName)
);

create table sysObjectProcess (
    ObjectName text collate ci not null,
    ProcessName text collate ci not null,
    MenuText text,
    IconClass text,
    TargetId text,
    Defaults text,
    MenuOrder int not null default 0,
    IsButton boolean not null default false,
    primary key (ObjectName, ProcessName)
);

create table sysObjectReport (
    ObjectName text collate ci not null,
    ReportName text collate ci not null,
    ReportDescrip text,
    IconClass text,
    ParamsTargetId text,
    MenuOrder int not null default 0,
    primary key (ObjectName, ReportName)
);

create table sysSecurity (
    SecurityType text collate ci not null,
    SecurityKey text not null,
    SecurityKey2 text not null default '',
    SecurityKey3 text not null default '',
    SecurityId text not null,
    SecurityItem text not null,
    SecurityItemValue text,
    primary key (SecurityType, SecurityKey, SecurityKey2, SecurityKey3, SecurityId, SecurityItem)
);
