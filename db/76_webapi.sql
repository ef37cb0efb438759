-- The REST API's definition (002 WA_ApiDefinition.cs): what the Web API offers of each object (insert, view a row,
-- edit, delete, view the collection); a process's own flag is sysProcess.WebApiCanView.

alter table sysObject add column if not exists WebAPICanInsert boolean not null default false,
    add column if not exists WebAPICanView boolean not null default false,
    add column if not exists WebAPICanEdit boolean not null default false,
    add column if not exists WebAPICanDelete boolean not null default false,
    add column if not exists WebAPICanViewCollection boolean not null default false;
