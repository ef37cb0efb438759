-- The REST API's definition (OBRIVIA.UI WA_ApiDefinition.cs): what the Web API offers of each object (insert, view a row,
-- edit, delete, view the collection) and of each data view; a process's own flag is sysProcess.WebApiCanView. A data view
-- may be the one its object shows when none is named (sysObjectDataView.IsDefault: OBRIVIA.UI Sys.GetView).

alter table sysObject add column if not exists WebAPICanInsert boolean not null default false,
    add column if not exists WebAPICanView boolean not null default false,
    add column if not exists WebAPICanEdit boolean not null default false,
    add column if not exists WebAPICanDelete boolean not null default false,
    add column if not exists WebAPICanViewCollection boolean not null default false;
alter table sysObjectDataView add column if not exists IsDefault boolean not null default false,
    add column if not exists WebApiCanView boolean not null default false;
-- A property in the Web API's definition: left out, its description, the values of its list (SQLSentence, SQLValueField
-- and SQLDisplayField).
alter table sysObjectProperty add column if not exists WebApiHidden boolean not null default false,
    add column if not exists DescriptionInApi text,
    add column if not exists ShowValuesInApi boolean not null default false;
