-- SysProcess.ObriviaAuth, .Settings, .LoginAndDatabase, .ExportAndMail, .OfflineAndApi, .UsersAndImports and .FormLogic (OBRIVIA.Processes): the tables their jobs read and write, their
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

-- SysProcess.UsersAndImports: import settings (a folder of files to import) and the users' local storage (a value kept for a user).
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
    ('sysProcessDependeciesConnString', 'bin/OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'ProcessDependeciesConnString'),
    ('sysChangePhoto', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'ChangePhoto'),
    ('sysUpdateUser', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'UpdateUser'),
    ('sysInsertImportSetting', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'InsertImportSetting'),
    ('sysUpdateImportSetting', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'UpdateImportSetting'),
    ('sysDeleteImportSetting', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'DeleteImportSetting'),
    ('sysUpdateLocalStorage', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'UpdateLocalStorage'),
    ('sysDeleteLocalStorage', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'DeleteLocalStorage'),
    ('sysProcessDependeciesTimeline', 'bin/OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'ProcessDependeciesTimeline');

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
insert into sysObjectProperty (ObjectName, PropertyName, DataType, SQLSentence, SQLValueField) values
    ('AuditioningPlan', 'DepartmentSelect', 'System.String', 'select distinct Department from AuditingPlan [AuditingPlan]', 'Department'),
    ('AuditioningPlan', 'EvaluateeSelect', 'System.String', 'select distinct Evaluatee from AuditingPlan [AuditingPlan]', 'Evaluatee'),
    ('AuditioningPlan', 'EvaluatorSelect', 'System.String', 'select distinct Evaluator from AuditingPlan [AuditingPlan]', 'Evaluator'),
    ('AuditioningPlan', 'SelectedFormsSelect', 'System.String', 'select FormName from AuditingPlan [AuditingPlan] where Selected', 'FormName'),
    ('AuditioningPlan', 'UnSelectedFormsSelect', 'System.String', 'select FormName from AuditingPlan [AuditingPlan] where not Selected', 'FormName'),
    ('AuditioningPlan', 'HoverPlaceholdersSelect', 'System.String', 'select distinct Placeholder from AuditingPlan [AuditingPlan]', 'Placeholder'),
    ('AuditioningPlan', 'ObjectName', 'System.String', null, null),
    ('AuditioningPlan', 'AuditingTableActionListSelect', 'System.Boolean', null, null),
    ('AuditioningPlan', 'SortSelect', 'System.Boolean', null, null),
    ('AuditioningPlan', 'PaginationEnabledSelect', 'System.Boolean', null, null),
    ('AuditioningPlan', 'EnableHoverSelect', 'System.Boolean', null, null);
-- The form runs its logic when the company, a view or a toggle changes.
update sysObjectProperty set OnChangeProcessName = 'sysProcessDependeciesTimeline' where ObjectName = 'AuditioningPlan'
    and PropertyName in ('ObjectName', 'DepartmentSelect', 'EvaluateeSelect', 'AuditingTableActionListSelect', 'SortSelect', 'PaginationEnabledSelect', 'EnableHoverSelect');
insert into sysObjectProperty (ObjectName, PropertyName, SQLValueField)
    select 'AuditingTable', p, 'ColumnName' from unnest(array['EvaluatorFilterSelect', 'EvaluatorAscColumnSelect', 'EvaluatorDescColumnSelect', 'EvaluatorDefaultColumnSelect',
        'EvaluateeFilterSelect', 'EvaluateeAscColumnSelect', 'EvaluateeDescColumnSelect', 'EvaluateeDefaultColumnSelect', 'EvaluateeLocationColumnSelect',
        'EvaluateeLocationAscColumnSelect', 'EvaluateeLocationDescColumnSelect', 'EvaluateeLocationDefaultColumnSelect']) p;

-- SysProcess.ExportAndMail: a table's changes since a date, a plain mail, and the form logic that unlocks a new record's key fields.
delete from sysProcess where ProcessName in ('sysGetTableChanges', 'sysSendMail', 'sysUnlockKeyFieldsLoadProcess');
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values
    ('sysGetTableChanges', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'GetTableChanges'),
    ('sysSendMail', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'SendMail'),
    ('sysUnlockKeyFieldsLoadProcess', 'bin/OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'UnlockKeyFieldsLoadProcess');

-- SysProcess.LoginAndDatabase. A user's own variables (UserSecurity.DefaultVars, beside the user's columns): an ERP login's
-- USER_ERP, USER_REF and USER_SUBREF. The ERP's users (their tables' prefix: blank or 001, the user's own ERP
-- database), the statements a session on the ERP's database runs for a project's reference and subreference
-- (L1 gives them and records the session, L2 ends it), the procedures' texts to edit (Procedure_Protect, with the
-- process linked to each: its name and type) and the
-- database's scripts: the procedures that configured processes run, and every procedure of the database.
drop table if exists sysUserVar, sysERPUser, sysERPLoginContext, sysERPSession, Procedure_Protect;
drop view if exists sysScriptLinkedConfig, sysScriptStoredProcess;
create table sysUserVar (
    UserName text not null,
    VarName text not null,
    VarValue text,
    primary key (UserName, VarName)
);
create table sysERPUser (
    Reference text primary key,
    TablePrefix text
);
create table sysERPLoginContext (
    Project text not null,
    Reference text not null,
    SubReference text not null,
    Step int not null,
    PreSQLContext text,
    SQLContext text,
    PostSQLContext text,
    primary key (Project, Reference, SubReference, Step)
);
create table sysERPSession (
    SessionId serial primary key,
    Project text,
    Reference text,
    SubReference text,
    LoginDate timestamp not null default localtimestamp
);
create table Procedure_Protect (
    YourName text primary key,
    onConnection text not null default 'DataConnectionString',
    linkedConfig text,
    ProcessName text,
    ProcessType int
);

create or replace function L1(OBRIVIA_Prj text, PRY_REF text, PRY_SUBREF text)
returns table (PreSQLContext text, SQLContext text, PostSQLContext text) language sql as $$
    insert into sysERPSession (Project, Reference, SubReference) values ($1, $2, $3);
    select c.PreSQLContext, c.SQLContext, c.PostSQLContext from sysERPLoginContext c
    where c.Project = $1 and c.Reference = $2 and c.SubReference = $3 order by c.Step $$;

create or replace function L2(OBRIVIA_Prj text, PRY_REF text, PRY_SUBREF text)
returns table (Ended bigint) language sql as $$
    with ended as (delete from sysERPSession s where s.Project = $1 and s.Reference = $2 and s.SubReference = $3 returning 1)
    select count(*) from ended $$;

create view sysScriptStoredProcess as
    select p.oid::int as id, p.proname::text as Alias, pg_get_functiondef(p.oid) as Data
    from pg_proc p join pg_namespace n on n.oid = p.pronamespace
    where n.nspname = current_schema() and p.prokind in ('f', 'p');
create view sysScriptLinkedConfig as
    select s.id, s.Alias, s.Data from sysScriptStoredProcess s
    where exists (select 1 from sysProcess c where c.ProcessType = 1 and lower(c.ProcedureName) = lower(s.Alias));

delete from sysObject where ObjectName = 'Procedure_Protect';
insert into sysObject (ObjectName, TableName, KeyFields, ConnStringId) values ('Procedure_Protect', 'Procedure_Protect', 'YourName', 'ConfConnectionString');

delete from sysProcess where ProcessName in ('sysEditStoredProcedure', 'sysAfterLoginERP', 'sysAfterLoginERPUser', 'sysAfterLoginERPPortal', 'sysAfterLogoffERP', 'sysScriptDatabase');
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values
    ('sysEditStoredProcedure', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'EditStoredProcedure'),
    ('sysAfterLoginERP', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'AfterLoginERPAhoraFreeware'),
    ('sysAfterLoginERPUser', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'AfterLoginERPAhoraFreewareUser'),
    ('sysAfterLoginERPPortal', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'AfterLoginERPAhoraFreewarePortal'),
    ('sysAfterLogoffERP', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'AfterLogoffERPAhoraFreeware'),
    ('sysScriptDatabase', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'ScriptDatabase');

-- SysProcess.Settings, on the connection connCustom (the application's own database): quick settings (bUpdateQuickSetting
-- keeps an object's, process's or report's setting of a property), telemetry (bSetTelemetry: Settings.Telemetry),
-- an object's clone (bCloneObject: the object, its collection, properties, relations and views as asked), the
-- users' culture and mode and their groups (group 0: designers), the logins' log, the images' gallery and the
-- processes' parameters as the designer edits them (IMP_PROCESS_PARAMS, key "{process}_{parameter}").
drop table if exists sysQuickSetting, _xSys_LogLogin, _xSys_SecUsersInGroups, _xSys_SecUsers, _xSys_ImgImages, IMP_PROCESS_PARAMS;
create table sysQuickSetting (
    ObjectName text not null default '',
    ProcessName text not null default '',
    ReportName text not null default '',
    PropertyName text not null default '',
    SettingName text not null,
    StringValue text,
    BitValue boolean,
    primary key (ObjectName, ProcessName, ReportName, PropertyName, SettingName)
);
create table _xSys_LogLogin (
    Login text,
    DatePost timestamp,
    Culture text,
    SessionId text,
    DevelopMode int
);
create table _xSys_SecUsers (
    IdUser int primary key,
    Culture text,
    Mode text
);
create table _xSys_SecUsersInGroups (
    IdUser int not null,
    IdGroup int not null,
    primary key (IdUser, IdGroup)
);
create table _xSys_ImgImages (
    IdObject text not null,
    IdImage text not null,
    Area text primary key,
    ObjectName text,
    Priority smallint not null default 1,
    "default" int not null default 0
);
create table IMP_PROCESS_PARAMS (
    ParamId text primary key,
    ProcessName text,
    ConnStringId text,
    ParamName text,
    ParamDataType text,
    ReturnOnly int,
    "order" int,
    ControlMode int,
    ControlType int,
    ParamCaption text,
    ProcessType int,
    CheckReq boolean,
    ShowLabel boolean
);
insert into _xSys_SecUsers (IdUser, Culture, Mode) select UserId, 'en-US', '' from sysUser;
insert into _xSys_SecUsersInGroups (IdUser, IdGroup) select UserId, 0 from sysUser where IsDesigner;

create or replace function bUpdateQuickSetting(ObjectName text, ProcessName text, ReportName text, PropertyName text, SettingName text, StringValue text, BitValue boolean, IsBoolean boolean)
returns void language sql as $$
    insert into sysQuickSetting values (coalesce($1, ''), coalesce($2, ''), coalesce($3, ''), coalesce($4, ''), $5, case when $8 then null else $6 end, case when $8 then $7 end)
    on conflict (ObjectName, ProcessName, ReportName, PropertyName, SettingName) do update set StringValue = excluded.StringValue, BitValue = excluded.BitValue $$;

create or replace function bSetTelemetry(Value text) returns void language sql as $$
    insert into Settings (SettingName, SettingValue) values ('Telemetry', $1) on conflict (SettingName) do update set SettingValue = excluded.SettingValue $$;

create or replace function bCloneObject(ObjectId text, NewObjectId text, NewObjectDescrip text, NewCollectionId text, NewCollectionDescrip text,
    CloneRelationships boolean, CloneProperties boolean, ClonePropertyDependencies boolean, CloneViews boolean, CloneTemplates boolean, CloneSearch boolean,
    CloneImageSettings boolean, CloneDocumentSettings boolean)
returns void language sql as $$
    insert into sysObject (ObjectName, TableName, KeyFields, IdentityField, ConnStringId, IsCollection, IconClass, Description)
        select $2, o.TableName, o.KeyFields, o.IdentityField, o.ConnStringId, false, o.IconClass, $3 from sysObject o where o.ObjectName = $1;
    insert into sysObject (ObjectName, TableName, KeyFields, IdentityField, ConnStringId, IsCollection, DefaultChild, IconClass, Description)
        select $4, o.TableName, o.KeyFields, o.IdentityField, o.ConnStringId, true, $2, o.IconClass, $5 from sysObject o where o.ObjectName = $1 and coalesce($4, '') <> '';
    insert into sysObjectProperty (ObjectName, PropertyName, DataType, PropertyOrder, SQLSentence, SQLValueField)
        select $2, p.PropertyName, p.DataType, p.PropertyOrder, p.SQLSentence, p.SQLValueField from sysObjectProperty p where p.ObjectName = $1 and $7;
    insert into sysObjectRelation (ObjectName, RelationName, RelatedObject, Description, ParentFields, ChildFields, MenuVisible, MenuOrder)
        select $2, r.RelationName, r.RelatedObject, r.Description, r.ParentFields, r.ChildFields, r.MenuVisible, r.MenuOrder from sysObjectRelation r where r.ObjectName = $1 and $6;
    insert into Objects_Views (ObjectName, ViewName, SQLSentence) select $2, v.ViewName, v.SQLSentence from Objects_Views v where v.ObjectName = $1 and $9 $$;

delete from sysObject where ObjectName in ('IMP_PROCESS_PARAMS', 'IMP_PROCESSES', 'sysImage');
insert into sysObject (ObjectName, TableName, KeyFields, IdentityField, ConnStringId) values
    ('IMP_PROCESS_PARAMS', 'IMP_PROCESS_PARAMS', 'ParamId', null, 'ConfConnectionString'),
    ('IMP_PROCESSES', 'sysProcess', 'ProcessName', null, 'ConfConnectionString'),
    ('sysImage', '_xSys_ImgImages', 'Area', null, 'connCustom');

delete from sysProcess where ProcessName in ('sysUpdateQuickSetting', 'sysReloadCache', 'sysReloadQuietCache', 'sysSetTelemetry', 'sysUpdateContextVar', 'sysSetDbDevelopMode',
    'sysCloneObject', 'sysSyrovoTestAdd3', 'sysChangeAdminProfile', 'sysChangeCurrentUserLang', 'sysChangeCurrentUserMode', 'sysTranslateTo', 'sysTranslateTextTo', 'sysUpdateObj',
    'sysInsertOrUpdateProcess', 'sysCreateProcessParameters', 'sysUpdateImage', 'sysRemoveImage', 'sysRemoveDocument', 'sysSendSelectedDocuments');
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values
    ('sysUpdateQuickSetting', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'UpdateQuickSetting'),
    ('sysReloadCache', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'ReloadCache'),
    ('sysReloadQuietCache', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'ReloadQuietCache'),
    ('sysSetTelemetry', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'SetTelemetry'),
    ('sysUpdateContextVar', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'UpdateContextVar'),
    ('sysSetDbDevelopMode', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'SetDbDevelopMode'),
    ('sysCloneObject', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'CloneObject'),
    ('sysSyrovoTestAdd3', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'Syrovo_Test_Add3'),
    ('sysChangeAdminProfile', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'ChangeAdminProfile'),
    ('sysChangeCurrentUserLang', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'ChangeCurrentUserLang'),
    ('sysChangeCurrentUserMode', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'ChangeCurrentUserMode'),
    ('sysTranslateTo', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'TranslateTo'),
    ('sysTranslateTextTo', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'TranslateTextTo'),
    ('sysUpdateObj', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'UpdateObj'),
    ('sysInsertOrUpdateProcess', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'InsertOrUpdateProcess'),
    ('sysCreateProcessParameters', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'CreateProcessParameters'),
    ('sysUpdateImage', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'UpdateImage'),
    ('sysRemoveImage', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'RemoveImage'),
    ('sysRemoveDocument', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'RemoveDocument'),
    ('sysSendSelectedDocuments', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'SendSelectedDocuments');

-- A process written in C# (ProcessType 6) keeps its source, which InsertOrUpdateProcess compiles into ~/bin.
alter table sysProcess add column if not exists SourceCode text;

-- A record's document and image as SysProcess.RemoveDocument and RemoveImage read them (IdDocument, ObjectName and the
-- record's id as IdImage; the image's id as Area),
-- OBRIVIA.Processes' skins (ObjectProcesses.Skin: a layout's name and style sheet) and StructuresObjects' installs.
drop view if exists sysDocumentLink, sysImageLink;
create view sysDocumentLink as select DocGuid as IdDocument, ObjectName, ObjectId as IdImage from sysDocReference;
create view sysImageLink as select ImageId::text as Area, ObjectName, ObjectId as IdObject from GENIMAGEFLX;
drop table if exists sysSkin;
create table sysSkin (
    SkinId serial primary key,
    Name text not null,
    Css text
);
delete from sysObject where ObjectName in ('sysDocumentLink', 'sysImageLink', 'sysSkin');
insert into sysObject (ObjectName, TableName, KeyFields, IdentityField, ConnStringId) values
    ('sysDocumentLink', 'sysDocumentLink', 'IdDocument', null, 'DataConnectionString'),
    ('sysImageLink', 'sysImageLink', 'Area', null, 'DataConnectionString'),
    ('sysSkin', 'sysSkin', 'SkinId', 'SkinId', 'ConfConnectionString');
-- A new skin is saved by its own process (it also reloads a designer's cached layout).
update sysObject set InsertProcessName = 'sysInsertSkin' where ObjectName = 'sysSkin';
delete from sysObjectRight where ObjectName = 'sysSkin';
insert into sysObjectRight (ObjectName, RoleId, CanInsert, CanUpdate, CanDelete) values ('sysSkin', 2, true, false, false);

delete from sysProcess where ProcessName in ('sysInsertSkin', 'sysAddStrucutresRelations', 'sysCreateObject');
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values
    ('sysInsertSkin', 'OBRIVIA.Processes', 'OBRIVIA.ObjectProcesses.Skin', 'InsertSkin'),
    ('sysAddStrucutresRelations', 'OBRIVIA.Processes', 'OBRIVIA.StructuresObjects', 'AddStrucutresRelations'),
    ('sysCreateObject', 'OBRIVIA.Processes', 'OBRIVIA.StructuresObjects', 'CreateObject');

-- SysProcess.ObriviaAuth: an OAuth callback's token stored for a webhook (its names are hidden strings).
delete from sysProcess where ProcessName = 'sysSaveObriviaAuth';
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values ('sysSaveObriviaAuth', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'SaveObriviaAuth');

-- SysProcess.UsersAndImports' report import and Visual Studio check (both stop at their hidden strings).
delete from sysProcess where ProcessName in ('sysImportDevExpressERP', 'sysIsRunningInVisualStudio');
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values
    ('sysImportDevExpressERP', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'ImportDevExpressERP'),
    ('sysIsRunningInVisualStudio', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'IsRunningInVisualStudio');
