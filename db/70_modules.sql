-- The UI's modules (OBRIVIA.Environment.ModuleDefinition, read by OBRIVIA.UI's Utils.GetModuleInfo, Html, EasyPie, ...).
-- A module: a sysModule row. ObjectName: the object it shows ('#object#' = the caller's object), ObjectFilter:
--   a SQL filter on it ('#where#' = the caller's filter), SQLSentence: its data, run on ConnStringID; texts
--   may hold {Column} (the object's row), {UserName} and the other user variables, and {Name} of the defaults.
-- Its filter on a page in sysModulePageFilter; its toolbar's buttons in sysToolbarButton, by ToolbarId.
-- ObjectSettings.DefaultChild: the object that stands for a collection's rows.

alter table sysObject add column if not exists DefaultChild text;

drop table if exists sysModulePageFilter, sysModule, sysToolbarButton;

create table sysModule (
    ModuleName text collate ci primary key,
    ObjectName text,
    ObjectFilter text,
    SQLSentence text,
    ConnStringID text not null default 'DataConnectionString',
    JsonOptions text,
    HTMLText text,
    Header text,
    Footer text,
    CssText text,
    ScriptText text,
    ToolbarId text
);

create table sysModulePageFilter (
    ModuleName text collate ci not null references sysModule on delete cascade,
    PageName text collate ci not null,
    Filter text not null,
    primary key (ModuleName, PageName)
);

create table sysToolbarButton (
    ToolbarId text collate ci not null,
    ButtonName text not null,
    ButtonOrder int not null default 0,
    TypeId text,
    Text text,
    ProcessName text,
    primary key (ToolbarId, ButtonName)
);
