-- OBRIVIA.Processes' Offline: the offline (mobile) apps' configuration and resources, the data they send (syncs and
-- their packets), push messages to their devices, device locations, and the processes Offline_* that run
-- them (through Process.ExecProcessChain). An app's packets are processed by the process its
-- configuration names (eventAfterSync), which gets them as ReceivedData, REceivedDocs and ReceivedImages.

-- SQL Server's full-text CONTAINS(column, 'text'), with which Offline finds an app: the text in the column, without case.
create or replace function contains(col text, word text) returns boolean language sql as $$ select position(lower(word) in lower(coalesce(col, ''))) > 0 $$;

-- A data view's key columns (comma-separated).
alter table sysObjectDataView add column if not exists PrimaryKeys text;

drop table if exists oflAppConfiguration, oflAppVariable, oflAppCategory, oflAppText, oflAppScript, sysApplication, ofapp_oflAppData, ofapp_oflSync,
    oflPushMessage, oflLocation, oflAppObject, ofapp_oflDocuments, ofapp_oflDataApp, ofapp_oflImages cascade;

-- An app (its name ends in .app): active or not, the process run on its received packets, its INI file, a query of custom data.
create table oflAppConfiguration (
    Name text primary key,
    Active boolean not null default true,
    eventAfterSync text,
    FileName text,
    CustomQuery text
);
-- An app's variables, categories, texts (Kind Translation or Reference, inline or from a file) and scripts; the categories
-- and scripts of no app (AppName null) are the base ones every app gets.
create table oflAppVariable (AppName text not null, Value text not null, Menu text not null default '');
create table oflAppCategory (AppName text, Name text not null, iName text not null default '', cName text not null default '',
    CustomPageTitle text not null default '', CustomPageBody text not null default '', EnabledIf text, ObjectName text);
create table oflAppText (AppName text not null, Kind text not null, Text text not null default '', IsFile boolean not null default false, FilePath text);
create table oflAppScript (AppName text, DefaultValue text);
create table sysApplication (Name text primary key, Description text);
-- The objects an app's mobile database holds.
create table oflAppObject (AppName text not null, ObjectName text not null, primary key (AppName, ObjectName));

-- What a device sends: a sync (its header) and its packets, one per table and page (PacketType Data, Doc for oflDocuments, Img for oflImages).
create table ofapp_oflSync (
    SyncId text primary key,
    AppName text not null,
    UserName text,
    SyncType text,
    DeviceToken text,
    CreatedDate timestamp not null default now(),
    ProcessedDate boolean,
    HasError boolean,
    SyncExceptionDescription text,
    DataApp text,
    Ping text,
    Location text
);
create table ofapp_oflAppData (
    Id serial primary key,
    SyncId text not null references ofapp_oflSync on delete cascade,
    AppName text not null,
    UserName text,
    TableName text not null,
    PageNumber int not null,
    PacketType text not null,
    DataValue text not null,
    CreatedDate timestamp not null default clock_timestamp(),
    ProcessedDate boolean,
    ReceivedDocs text
);
-- The documents an app's process took from a sync (ofapp_oflAppData has ReceivedDocs): each is written, after the
-- process, to a file named DocGuid in the folder ObjectName (view ExecFlushDocuments), then removed.
create table ofapp_oflDocuments (
    DocGuid text primary key,
    ObjectName text not null,
    ObjectId text,
    Name text,
    B64 text not null,
    SyncData text
);
-- Likewise the app's own data files (view ExecFlushDataApp), and the images an app's process took for forms' images.
create table ofapp_oflDataApp (DocGuid text primary key, ObjectName text not null, B64 text not null, SyncData text);
create table ofapp_oflImages (ImageId text primary key, ObjectName text not null, ObjectId text, B64 text, SyncData text);

-- Push messages queued for the devices (a message, in one copy per device), and the devices' locations.
create table oflPushMessage (
    messageId int not null,
    copyNumber int not null,
    UserName text not null,
    deviceToken text not null,
    Platform text not null,
    Title text not null,
    Text text not null,
    JSCode text not null default '',
    CausesSync boolean not null default false,
    ExtraPayload text,
    appToken text,
    userToken text,
    fcmId text,
    SentDate timestamp,
    primary key (messageId, copyNumber)
);
create table oflLocation (
    UserId text not null,
    Date timestamp not null,
    Latitude numeric not null,
    Longitude numeric not null,
    Altitude numeric,
    Accuracy int,
    Speed numeric,
    ActivityType text,
    Battery numeric
);

-- An app's configuration in named result sets (Offline.GetAppConfig), for a full sync or any other.
create or replace function syssp_Sync_GetAppConfiguration(AppName text, UserId text, UserName text, SyncType text) returns setof refcursor language plpgsql as $$
declare
    variables refcursor := 'Variables'; initializations refcursor := 'Initializations'; categories refcursor := 'Categories';
    translations refcursor := 'Translations'; refs refcursor := 'References'; referencebase refcursor := 'ReferenceBase';
    scripts refcursor := 'JsScripts'; scriptsbase refcursor := 'JsScriptsBase'; customdata refcursor := 'CustomData';
begin
    if not exists (select 1 from oflAppConfiguration c where c.Name = $1 and c.Active) then
        raise exception 'SyncAppAppiNotFound_Err: %', $1;
    end if;
    open variables for select v.Value, v.Menu from oflAppVariable v where v.AppName = $1;
    return next variables;
    open initializations for select c.FileName from oflAppConfiguration c where c.Name = $1 and c.FileName is not null;
    return next initializations;
    open categories for select g.Name, g.iName, g.cName, g.CustomPageTitle, g.CustomPageBody, g.EnabledIf, g.ObjectName from oflAppCategory g where g.AppName = $1;
    return next categories;
    open translations for select t.Text as Translation, t.IsFile, t.FilePath from oflAppText t where t.AppName = $1 and t.Kind = 'Translation';
    return next translations;
    open refs for select t.Text as Reference, t.IsFile, t.FilePath from oflAppText t where t.AppName = $1 and t.Kind = 'Reference';
    return next refs;
    open referencebase for select g.iName, g.cName from oflAppCategory g where g.AppName is null;
    return next referencebase;
    open scripts for select s.DefaultValue from oflAppScript s where s.AppName = $1;
    return next scripts;
    open scriptsbase for select s.DefaultValue from oflAppScript s where s.AppName is null;
    return next scriptsbase;
    open customdata for select coalesce(c.CustomQuery, '') as Query from oflAppConfiguration c where c.Name = $1;
    return next customdata;
end $$;

-- A device starts a sync of an active app (again: nothing new), then sends its tables' pages as JSON arrays of rows.
create or replace function syssp_Sync_CreatesSync(SyncId text, AppName text, UserName text, SyncType text, DeviceToken text) returns void language plpgsql as $$
begin
    if not exists (select 1 from oflAppConfiguration c where c.Name = $2 and c.Active) then
        raise exception 'SyncAppAppiNotFound_Err: %', $2;
    end if;
    insert into ofapp_oflSync (SyncId, AppName, UserName, SyncType, DeviceToken) values ($1, $2, $3, $4, $5) on conflict do nothing;
end $$;

create or replace function syssp_Sync_SendData(SyncId text, AppName text, UserName text, TableName text, PageNumber int, JSONValue text, SyncType text) returns void language plpgsql as $$
begin
    if jsonb_typeof($6::jsonb) <> 'array' then
        raise exception 'The rows of % must be a JSON array', $4;
    end if;
    delete from ofapp_oflAppData d where d.SyncId = $1 and d.TableName = $4 and d.PageNumber = $5;
    insert into ofapp_oflAppData (SyncId, AppName, UserName, TableName, PageNumber, PacketType, DataValue)
    values ($1, $2, $3, $4, $5, case $4 when 'oflDocuments' then 'Doc' when 'oflImages' then 'Img' else 'Data' end, $6);
end $$;

-- The push messages not sent yet, and a message's copy marked sent with the push service's answer (or the error).
create or replace function syssp_pushMessage_GetDataToPush() returns table (messageId int, copyNumber int, UserName text, deviceToken text, Platform text,
    Title text, Text text, JSCode text, CausesSync boolean, ExtraPayload text, appToken text, userToken text) language sql as $$
    select m.messageId, m.copyNumber, m.UserName, m.deviceToken, m.Platform, m.Title, m.Text, m.JSCode, m.CausesSync, m.ExtraPayload, m.appToken, m.userToken
    from oflPushMessage m where m.SentDate is null order by m.messageId, m.copyNumber
$$;

create or replace function syssp_pushMessage_UpdatePush(UserName text, messageId int, copyNumber int, appToken text, userToken text, fcmId text) returns void language sql as $$
    update oflPushMessage m set fcmId = $6, SentDate = now() where m.messageId = $2 and m.copyNumber = $3 and m.UserName = $1
$$;

-- A device's locations (a table-valued parameter as JSON: one object per location).
create or replace function syssp_ETLFacility_LSAM(json jsonb) returns void language sql as $$
    insert into oflLocation (UserId, Date, Latitude, Longitude, Altitude, Accuracy, Speed, ActivityType, Battery)
    select l."UserId", l."Date", l."Latitude"::numeric, l."Longitude"::numeric, l."Altitude"::numeric, l."Accuracy", l."Speed"::numeric, l."ActivityType", l."Battery"::numeric
    from jsonb_to_recordset($1) as l("UserId" text, "Date" timestamp, "Latitude" text, "Longitude" text, "Altitude" text, "Accuracy" int, "Speed" text, "ActivityType" text, "Battery" text)
$$;

delete from sysObject where ObjectName in ('oflAppConfiguration', 'sysApplication', 'oflSync', 'oflSyncs', 'oflAppData', 'oflDocuments');
insert into sysObject (ObjectName, TableName, KeyFields, IdentityField, ConnStringId, IsCollection, DefaultChild) values
    ('oflAppConfiguration', 'oflAppConfiguration', 'Name', null, 'DataConnectionString', false, null),
    ('sysApplication', 'sysApplication', 'Name', null, 'DataConnectionString', false, null),
    ('oflSync', 'ofapp_oflSync', 'SyncId', null, 'DataConnectionString', false, null),
    ('oflSyncs', 'ofapp_oflSync', 'SyncId', null, 'DataConnectionString', true, 'oflSync'),
    ('oflAppData', 'ofapp_oflAppData', 'Id', 'Id', 'DataConnectionString', false, null),
    ('oflDocuments', 'ofapp_oflDocuments', 'DocGuid', null, 'DataConnectionString', true, null),
    ('oflDataApp', 'ofapp_oflDataApp', 'DocGuid', null, 'DataConnectionString', true, null),
    ('oflImages', 'ofapp_oflImages', 'ImageId', null, 'DataConnectionString', true, null);
delete from sysObjectDataView where ObjectName in ('oflDocuments', 'oflDataApp');
insert into sysObjectDataView (ObjectName, ViewName, SQLSentence) values
    ('oflDocuments', 'ExecFlushDocuments', 'select DocGuid, ObjectName, B64 from ofapp_oflDocuments where SyncData is not null'),
    ('oflDataApp', 'ExecFlushDataApp', 'select DocGuid, ObjectName, B64 from ofapp_oflDataApp where SyncData is not null');
insert into sysObjectProperty (ObjectName, PropertyName) values ('oflAppConfiguration', 'FileName');
delete from sysObjectRelation where ObjectName in ('oflSync', 'oflSyncs');
insert into sysObjectRelation (ObjectName, RelationName, RelatedObject, ParentFields, ChildFields, MenuVisible) values
    ('oflSync', 'oflAppData', 'oflAppData', 'SyncId', 'SyncId', false),
    ('oflSyncs', 'oflAppData', 'oflAppData', 'SyncId', 'SyncId', false);

-- The objects of an app's mobile database and their data views (Offline.GetAPPDataSchema runs it).
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values ('flxget_entityobjects', 'OBRIVIA.Core', 'OBRIVIA.Processing.MobileSchema', 'EntityObjects');

insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName)
select 'Offline_' || m, 'OBRIVIA.Processes', 'OBRIVIA.Offline', m from unnest(array[
    'GetAppConfig', 'sysOfflineSendTable', 'SyncDataCollection', 'SyncData', 'GetAPPDataSchema', 'SendAllPushMessages', 'SendPushMessage',
    'GetAPPFileResource', 'SetRecognitionImage', 'SendLocationData', 'SendErrorData', 'SetDefaultJSFunction', 'sysOfflineGetChatGPTSetting',
    'sysOfflineRequestChatGPT']) m;
