-- SysProcess.2 to .7 and FormLogic (003, OBRIVIA.Processes): the tables their jobs read and write, their
-- objects and processes. System parameters (SYSTEM_PARAMETER_VALUES: the Web API flag in Value, the offline
-- settings in CHAR_VALUE), the progressive web app's offline objects, tile sizes and colours, Power BI report
-- links, and OfflineClone, which copies an object (and the properties named, or all) under a new name with a
-- collection over it.

drop table if exists SYSTEM_PARAMETER_VALUES, PWA_OFFLINE_OBJECT, PWA_TILE_SIZE, PWA_BACKGROUND, GEN_POWERBI_REPORT_LINK;
create table SYSTEM_PARAMETER_VALUES (
    ParameterName text primary key,
    Value boolean,
    CHAR_VALUE text,
    Active boolean not null default true
);
create table PWA_OFFLINE_OBJECT (
    OfflineObjectId text primary key,
    ObjectName text,
    Active boolean not null default true,
    Offline boolean not null default false
);
create table PWA_TILE_SIZE (
    TileSizeId text primary key,
    WIDTH text,
    Enabled boolean not null default true
);
create table PWA_BACKGROUND (
    BackgroundId text primary key,
    HEX_VALUE text,
    ObjectName text,
    Active boolean not null default true
);
create table GEN_POWERBI_REPORT_LINK (
    Name text primary key,
    RecId text,
    ClientIdSelectCmd text,
    UsernameSelectCmd text
);

create or replace function OfflineClone(AppName text, ObjectName text, Properties text, NewObjectName text, NewCollectionName text)
returns table (JSCode text) language sql as $$
    insert into sysObject (ObjectName, TableName, KeyFields, IdentityField, ConnStringId, IsCollection, IconClass, Description)
        select $4, o.TableName, o.KeyFields, o.IdentityField, o.ConnStringId, false, o.IconClass, o.Description from sysObject o where o.ObjectName = $2;
    insert into sysObject (ObjectName, TableName, KeyFields, IdentityField, ConnStringId, IsCollection, DefaultChild, IconClass)
        select $5, o.TableName, o.KeyFields, o.IdentityField, o.ConnStringId, true, $4, o.IconClass from sysObject o where o.ObjectName = $2 and coalesce($5, '') <> '';
    insert into sysObjectProperty (ObjectName, PropertyName, DataType, PropertyOrder)
        select $4, p.PropertyName, p.DataType, p.PropertyOrder from sysObjectProperty p
        where p.ObjectName = $2 and (coalesce($3, '') = '' or p.PropertyName = any (string_to_array(replace($3, ' ', ''), ',')));
    select 'IPC.Server.launchSidebar(''open'', ''' || $4 || ''');' where exists (select 1 from sysObject where ObjectName = $4) $$;

delete from sysObject where ObjectName in ('SYSTEM_PARAMETER_VALUES', 'PWA_OFFLINE_OBJECT', 'PWA_TILE_SIZE', 'PWA_BACKGROUND', 'GEN_POWERBI_REPORT_LINK');
insert into sysObject (ObjectName, TableName, KeyFields, ConnStringId) values
    ('SYSTEM_PARAMETER_VALUES', 'SYSTEM_PARAMETER_VALUES', 'ParameterName', 'ConfConnectionString'),
    ('PWA_OFFLINE_OBJECT', 'PWA_OFFLINE_OBJECT', 'OfflineObjectId', 'ConfConnectionString'),
    ('PWA_TILE_SIZE', 'PWA_TILE_SIZE', 'TileSizeId', 'ConfConnectionString'),
    ('PWA_BACKGROUND', 'PWA_BACKGROUND', 'BackgroundId', 'ConfConnectionString'),
    ('GEN_POWERBI_REPORT_LINK', 'GEN_POWERBI_REPORT_LINK', 'Name', 'ConfConnectionString');

delete from sysProcess where ProcessName in ('sysOfflineCloneObject', 'sysTestSignalR', 'sysWebApiIsEnabled', 'sysEnableWebApi', 'sysEnableOfflineRequirements', 'sysGetPowerBISettings');
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values
    ('sysOfflineCloneObject', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'OfflineCloneObject'),
    ('sysTestSignalR', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'TestSignalRProcess'),
    ('sysWebApiIsEnabled', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'WebApiIsEnabled'),
    ('sysEnableWebApi', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'EnableWebApi'),
    ('sysEnableOfflineRequirements', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'EnableOfflineRequirements'),
    ('sysGetPowerBISettings', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'GetPowerBISettings');
