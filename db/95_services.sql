-- OBRIVIA.Processes' services. Addons: the installed add-ons, their log and processes (below).
-- SysImports: its processes (the import definitions it reads are hidden strings).
-- CronProcesses: the queues of mails (flxEmail, with attachments in
-- sIINotificationsAttachments) and SMS (flxSMS) that SendMails and SendSms send, and that
-- BuildMailAndNotices fills, with notices and their users (sIINotifications, sIINotificationsUsers),
-- from the queries of its configuration rows (sMAILNotices); the documents a mail's attach codes name
-- (flxITfD_Document, flxOrderDetail); sofUser -> rSES_USERID (flxSettingsUsers); cron triggers
-- (sysCronTrigger); the processes and their Quartz job rows.
-- A queued mail or SMS is pending while bProcesado = 1 and it is neither sent (dSent) nor failed (sError).

drop table if exists sIINotificationsAttachments, flxEmail, flxSMS, sIINotificationsUsers, sIINotifications, sMAILNotices,
    flxITfD_Document, flxOrderDetail, flxSettingsUsers, sysCronTrigger;

create table flxEmail (
    id serial primary key,
    rCAM_ID text,
    omEmailDest text not null,
    omOrigen text,
    omSubject text,
    omContent text,
    omBody text,
    sofLanguage text,
    rSES_USERID text,
    _rOBJ_ID text,
    signature text,
    uLOG_USER text,
    uLOG_TIME timestamp,
    bProcesado int not null default 0,
    dSent timestamp,
    sError text
);

create table sIINotificationsAttachments (
    id serial primary key,
    infoid int not null references flxEmail on delete cascade,
    path text not null,
    object text
);

create table flxSMS (
    id serial primary key,
    nTelephone text not null,
    nMessage text not null,
    rSES_USERID text,
    _rOBJ_ID text,
    uLOG_USER text,
    uLOG_TIME timestamp,
    bProcesado int not null default 0,
    dSent timestamp,
    sError text
);

create table sIINotifications (
    sIINoticesID serial primary key,
    nInfos text not null,
    rNCT_ID text not null,
    dDate timestamp not null,
    dShow timestamp not null,
    bIsMail int not null,
    bProcessed int not null,
    sTitle text not null,
    rMOB_ID text, rRSD_ID text, rINS_ID text, rHSD_ID text, rGRS_ID text,
    bGenerateNotices int,
    rCLI_ID text, rEMP_ID text, rPRO_ID text, rDOC_ID text, rTAR_ID text,
    uLOG_USER text,
    uLOG_TIME timestamp,
    sUrl text,
    sIcon text,
    sObjectName text,
    sObjectWhere text,
    sDefaults text,
    dExpiration timestamp,
    II_Entrydate timestamp
);

create table sIINotificationsUsers (
    id serial primary key,
    sIINoticesID int not null references sIINotifications on delete cascade,
    sofUser text,
    rSES_USERID text
);

-- One row per source of mails, notices and SMS: sofConnection is the connection the queries run on;
-- sFuncSelect* give the rows to queue, sFuncUsersNotice the users of the notices, sFuncSelect*Ok mark
-- the source rows as handled (in the same transaction).
create table sMAILNotices (
    token text primary key,
    sofConnection text not null default '',
    sFuncSelect text not null default '',
    sFuncSelectOk text not null default '',
    sFuncSelectNotice text not null default '',
    sFuncUsersNotice text not null default '',
    sFuncSelectNoticeOk text not null default '',
    sFuncSelectSms text not null default '',
    sFuncSelectSmsOk text not null default ''
);

create table flxOrderDetail (
    fLG_ID int primary key,
    oldFileName text
);

create table flxITfD_Document (
    TK_CODHAS text primary key,
    TK_FilePath text not null,
    _fLG_ID int references flxOrderDetail
);

create table flxSettingsUsers (
    UserID text primary key,
    rSES_USERID text not null
);

create table sysCronTrigger (
    TriggerName text primary key,
    oCronExpression text not null
);

-- The pending mails, then their attachments: two result sets. The procedures the code calls with dbo. stand in schema dbo.
create or replace function dbo.spsPendingMails() returns setof refcursor language plpgsql as $$
declare
    mails refcursor := 'mails';
    attachments refcursor := 'attachments';
begin
    open mails for select id, omEmailDest, omContent, omBody, rCAM_ID, signature, omOrigen, sofLanguage, omSubject
        from flxEmail where bProcesado = 1 and dSent is null and sError is null order by id;
    return next mails;
    open attachments for select a.infoid as MailId, a.path as fullpath, a.object
        from sIINotificationsAttachments a join flxEmail m on m.id = a.infoid
        where m.bProcesado = 1 and m.dSent is null and m.sError is null order by a.id;
    return next attachments;
end $$;

-- rows: the ids sent, separated by '|'.
create or replace function dbo.spsPendingMailsEnd(rows text) returns void language sql as $$
    update flxEmail set dSent = localtimestamp where id::text = any (string_to_array($1, '|'))
$$;

create or replace function spsPendingMailsErr(id text, error text) returns void language sql as $$
    update flxEmail set sError = $2 where flxEmail.id::text = $1
$$;

create or replace function spsPendingSms() returns table (id int, nTelephone text, nMessage text) language sql as $$
    select id, nTelephone, nMessage from flxSMS where bProcesado = 1 and dSent is null and sError is null order by id
$$;

create or replace function dbo.spsPendingSmsEnd(rows text) returns void language sql as $$
    update flxSMS set dSent = localtimestamp where id::text = any (string_to_array($1, '|'))
$$;

create or replace function spsPendingSmsErr(id text, error text) returns void language sql as $$
    update flxSMS set sError = $2 where flxSMS.id::text = $1
$$;

delete from sysObject where ObjectName in ('flxEmail', 'sIINotificationsAttachments', 'flxSMS', 'sIINotifications', 'sIINotificationsUsers', 'sMAILNotices', 'sysCronTrigger');
insert into sysObject (ObjectName, TableName, KeyFields, IdentityField, ConnStringId, IsCollection) values
    ('flxEmail', 'flxEmail', 'id', 'id', 'ConfConnectionString', false),
    ('sIINotificationsAttachments', 'sIINotificationsAttachments', 'id', 'id', 'ConfConnectionString', false),
    ('flxSMS', 'flxSMS', 'id', 'id', 'ConfConnectionString', false),
    ('sIINotifications', 'sIINotifications', 'sIINoticesID', 'sIINoticesID', 'ConfConnectionString', false),
    ('sIINotificationsUsers', 'sIINotificationsUsers', 'id', 'id', 'ConfConnectionString', false),
    ('sMAILNotices', 'sMAILNotices', 'token', null, 'ConfConnectionString', true),
    ('sysCronTrigger', 'sysCronTrigger', 'TriggerName', null, 'ConfConnectionString', false);
-- The objects' own saves: a job row's reloads or clears the scheduler (JobScheduler), a cron trigger's stores only a valid expression.
update sysObject set InsertProcessName = 'QUARTZ_SCHEDULER__InsertJob', UpdateProcessName = 'QUARTZ_SCHEDULER__UpdateJob', DeleteProcessName = 'QUARTZ_SCHEDULER__DeleteJob'
    where ObjectName = 'QUARTZ_SCHEDULER_JOBS';
update sysObject set InsertProcessName = 'sysInsertCronTrigger', UpdateProcessName = 'sysUpdateCronTrigger' where ObjectName = 'sysCronTrigger';

delete from sysProcess where ProcessName in ('cronSendMails', 'cronSendSms', 'cronBuildMailAndNotices', 'sysCheckCronExpression', 'sysInsertCronTrigger', 'sysUpdateCronTrigger');
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values
    ('cronSendMails', 'OBRIVIA.Processes', 'OBRIVIA.CronProcesses', 'SendMails'),
    ('cronSendSms', 'OBRIVIA.Processes', 'OBRIVIA.CronProcesses', 'SendSms'),
    ('cronBuildMailAndNotices', 'OBRIVIA.Processes', 'OBRIVIA.CronProcesses', 'BuildMailAndNotices'),
    ('sysCheckCronExpression', 'OBRIVIA.Processes', 'OBRIVIA.CronProcesses', 'CheckCronExpression'),
    ('sysInsertCronTrigger', 'OBRIVIA.Processes', 'OBRIVIA.CronProcesses', 'InsertCronTrigger'),
    ('sysUpdateCronTrigger', 'OBRIVIA.Processes', 'OBRIVIA.CronProcesses', 'UpdateCronTrigger');

-- The cron processes' jobs, every 5 minutes, as admin.
delete from QUARTZ_SCHEDULER_JOBS where objgroup = 'cron';
insert into QUARTZ_SCHEDULER_JOBS (objidr, objgroup, objProcessName, objObjectName, objUser, objcronexpression) values
    ('SendMails', 'cron', 'cronSendMails', null, 'admin', '0 0/5 * * * ?'),
    ('SendSms', 'cron', 'cronSendSms', null, 'admin', '0 0/5 * * * ?'),
    ('BuildMailAndNotices', 'cron', 'cronBuildMailAndNotices', 'sMAILNotices', 'admin', '0 0/5 * * * ?');

delete from sysProcess where ProcessName in ('sysGetImportSettings', 'sysExcelToJSON', 'sysDownloadTemplate');
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values
    ('sysGetImportSettings', 'OBRIVIA.Processes', 'OBRIVIA.SysImports', 'GetImportSettings'),
    ('sysExcelToJSON', 'OBRIVIA.Processes', 'OBRIVIA.SysImports', 'ExcelToJSON'),
    ('sysDownloadTemplate', 'OBRIVIA.Processes', 'OBRIVIA.SysImports', 'DownloadTemplate');

-- Addons: each install's log (Addon_Log: AddonLog opens a row once the add-on's code is deployed,
-- AddonLogFinish closes it or records a failed attempt; the success row of the installed version is the one with
-- is_non_res 0, which InstallAddon compares a new version with), the installed add-ons (Modules: ModuleName, Version,
-- dont_modify for those that may not be changed), vEntity that InstallAddon checks, and the object Addons
-- ("Addon.json": the installed version) that UninstallAddon runs on.
drop view if exists vEntity, vAddons;
drop table if exists Addon_Log;
alter table Modules add column if not exists Version text;
alter table Modules add column if not exists dont_modify boolean not null default false;

create table Addon_Log (
    id serial primary key,
    name text not null,
    var_version text not null,
    executed int,
    success int not null default 0,
    is_non_res int not null default 0,
    config text,
    error_message text,
    log_date timestamp not null default localtimestamp
);

create view vEntity as select ModuleName as name, dont_modify from Modules;
create view vAddons as select ModuleName as Name, Version as "Addon.json" from Modules where Version is not null;
-- Uninstalling (a delete through vAddons) leaves no installed version in the log, so the add-on can be installed again.
create rule vAddons_uninstall as on delete to vAddons do also update Addon_Log set is_non_res = 1 where name = old.Name;

create or replace function AddonLog(name text, _backup text) returns void language sql as $$
    insert into Addon_Log (name, var_version) values ($1, $2)
$$;

-- Closes the open row of that version (or records the attempt); a success records the version in Modules.
create or replace function AddonLogFinish(name text, _backup text, executed boolean, success boolean, config text, error_message text)
returns void language plpgsql as $$
begin
    update Addon_Log l set executed = $3::int, success = $4::int, config = $5, error_message = $6
        where l.id = (select max(o.id) from Addon_Log o where o.name = $1 and o.var_version = $2 and o.executed is null);
    if not found then
        insert into Addon_Log (name, var_version, executed, success, config, error_message) values ($1, $2, $3::int, $4::int, $5, $6);
    end if;
    if $4 then
        update Addon_Log l set is_non_res = 1 where l.name = $1 and l.success = 1 and l.id < (select max(o.id) from Addon_Log o where o.name = $1 and o.success = 1);
        insert into Modules (ModuleName, Version) values ($1, $2) on conflict (ModuleName) do update set Version = excluded.Version;
    end if;
end $$;

delete from sysObject where ObjectName = 'Addons';
insert into sysObject (ObjectName, TableName, KeyFields, ConnStringId) values ('Addons', 'vAddons', 'Name', 'ConfConnectionString');

delete from sysProcess where ProcessName in ('sysInstallAddon', 'sysUninstallAddon');
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values
    ('sysInstallAddon', 'OBRIVIA.Processes', 'OBRIVIA.Addons', 'InstallAddon'),
    ('sysUninstallAddon', 'OBRIVIA.Processes', 'OBRIVIA.Addons', 'UninstallAddon');
