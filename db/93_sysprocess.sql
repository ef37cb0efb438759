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

-- A property's drop-down: the SQL that lists its values and the column holding the value (form logic sets both).
alter table sysObjectProperty add column if not exists SQLSentence text;
alter table sysObjectProperty add column if not exists SQLValueField text;

-- The connection's own schema (SQL Server's schema_name()), which DataManager.InnerSchema reads.
create or replace function schema_name() returns text language sql as $$ select current_schema()::text $$;

-- SysProcess.7: import settings (a folder of files to import) and the users' local storage (a value kept for a user).
drop table if exists sysImportSetting, sysLocalStorage;
create table sysImportSetting (
    ImportSettingId serial primary key,
    Name text,
    Folder text
);
create table sysLocalStorage (
    StorageId serial primary key,
    UserId int,
    StorageKey text,
    StorageValue text
);

delete from sysObject where ObjectName in ('sysImportSetting', 'sysLocalStorage');
insert into sysObject (ObjectName, TableName, KeyFields, IdentityField, ConnStringId) values
    ('sysImportSetting', 'sysImportSetting', 'ImportSettingId', 'ImportSettingId', 'ConfConnectionString'),
    ('sysLocalStorage', 'sysLocalStorage', 'StorageId', 'StorageId', 'ConfConnectionString');

delete from sysProcess where ProcessName in ('sysProcessDependeciesConnString', 'sysChangePhoto', 'sysUpdateUser', 'sysInsertImportSetting', 'sysUpdateImportSetting',
    'sysDeleteImportSetting', 'sysUpdateLocalStorage', 'sysDeleteLocalStorage', 'sysProcessDependeciesTimeline');
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values
    ('sysProcessDependeciesConnString', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'ProcessDependeciesConnString'),
    ('sysChangePhoto', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'ChangePhoto'),
    ('sysUpdateUser', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'UpdateUser'),
    ('sysInsertImportSetting', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'InsertImportSetting'),
    ('sysUpdateImportSetting', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'UpdateImportSetting'),
    ('sysDeleteImportSetting', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'DeleteImportSetting'),
    ('sysUpdateLocalStorage', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'UpdateLocalStorage'),
    ('sysDeleteLocalStorage', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'DeleteLocalStorage'),
    ('sysProcessDependeciesTimeline', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'ProcessDependeciesTimeline');

-- The auditing plan form (SysProcess.FormLogic's ProcessDependeciesTimeline): a plan's company and the views it
-- evaluates. AuditioningPlan's selects list a company's departments, people and forms; AuditingTable's column
-- selects take their items from a view's columns (SQLValueField: the item's value column).
drop table if exists AuditingPlan;
create table AuditingPlan (
    PlanId serial primary key,
    Company text,
    Department text,
    Evaluatee text,
    Evaluator text,
    FormName text,
    Selected boolean not null default false,
    Placeholder text
);

delete from sysObject where ObjectName in ('AuditioningPlan', 'AuditingTable');
insert into sysObject (ObjectName, TableName, KeyFields, IdentityField, ConnStringId) values
    ('AuditioningPlan', 'AuditingPlan', 'PlanId', 'PlanId', 'ConfConnectionString'),
    ('AuditingTable', 'AuditingPlan', 'PlanId', 'PlanId', 'ConfConnectionString');
insert into sysObjectProperty (ObjectName, PropertyName, SQLSentence, SQLValueField) values
    ('AuditioningPlan', 'DepartmentSelect', 'select distinct Department from AuditingPlan [AuditingPlan]', 'Department'),
    ('AuditioningPlan', 'EvaluateeSelect', 'select distinct Evaluatee from AuditingPlan [AuditingPlan]', 'Evaluatee'),
    ('AuditioningPlan', 'EvaluatorSelect', 'select distinct Evaluator from AuditingPlan [AuditingPlan]', 'Evaluator'),
    ('AuditioningPlan', 'SelectedFormsSelect', 'select FormName from AuditingPlan [AuditingPlan] where Selected', 'FormName'),
    ('AuditioningPlan', 'UnSelectedFormsSelect', 'select FormName from AuditingPlan [AuditingPlan] where not Selected', 'FormName'),
    ('AuditioningPlan', 'HoverPlaceholdersSelect', 'select distinct Placeholder from AuditingPlan [AuditingPlan]', 'Placeholder');
insert into sysObjectProperty (ObjectName, PropertyName, SQLValueField)
    select 'AuditingTable', p, 'ColumnName' from unnest(array['EvaluatorFilterSelect', 'EvaluatorAscColumnSelect', 'EvaluatorDescColumnSelect', 'EvaluatorDefaultColumnSelect',
        'EvaluateeFilterSelect', 'EvaluateeAscColumnSelect', 'EvaluateeDescColumnSelect', 'EvaluateeDefaultColumnSelect', 'EvaluateeLocationColumnSelect',
        'EvaluateeLocationAscColumnSelect', 'EvaluateeLocationDescColumnSelect', 'EvaluateeLocationDefaultColumnSelect']) p;

-- SysProcess.5: a table's changes since a date, a plain mail, and the form logic that unlocks a new record's key fields.
delete from sysProcess where ProcessName in ('sysGetTableChanges', 'sysSendMail', 'sysUnlockKeyFieldsLoadProcess');
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values
    ('sysGetTableChanges', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'GetTableChanges'),
    ('sysSendMail', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'SendMail'),
    ('sysUnlockKeyFieldsLoadProcess', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'UnlockKeyFieldsLoadProcess');
