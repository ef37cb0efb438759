-- SysProcess.Employees.cs and OBRIVIA.Processes' ObjectView: employees that CreateERPEmployee creates or
-- links (sysUEmployee, the id constants iztConstants, the field defaults sysUFields, the login procedure),
-- the object views with SQL (their template's name and recipient, which the edit notice sends) and the processes.

drop table if exists sysUEmployee, iztConstants, sysUFields, sysObjectView;
create table sysUEmployee (
    SeId int primary key,
    SuIdCo int not null default 0,
    SeName text,
    SeSurName text,
    SeEMail text,
    SeIdDept int,
    SeDelId int,
    SeLogin int
);
create table iztConstants (
    IztuCo int not null,
    IztCoenti int not null,
    IztuIt int not null,
    primary key (IztuCo, IztCoenti)
);
create table sysUFields (
    SfTable text not null,
    ETId int not null,
    SfIdTag int not null
);
create table sysObjectView (
    ViewId serial primary key,
    SetName text,
    SetSendTo text,
    ViewSQL text
);

create or replace function sysUGenerateLoginForEntity() returns int language sql as $$
    select coalesce(max(SeLogin), 0) + 1 from sysUEmployee $$;

delete from sysObject where ObjectName = 'sysObjectView';
insert into sysObject (ObjectName, TableName, KeyFields, IdentityField, ConnStringId) values ('sysObjectView', 'sysObjectView', 'ViewId', 'ViewId', 'ConfConnectionString');

delete from sysProcess where ProcessName in ('sysRefreshNodes', 'sysCreateDataModel', 'sysSendTemplateSignalR', 'sysInsertObjectView', 'sysUpdateObjectView');
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values
    ('sysRefreshNodes', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'RefreshNodesProcess'),
    ('sysCreateDataModel', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'CreateDataModel'),
    ('sysSendTemplateSignalR', 'OBRIVIA.Processes', 'OBRIVIA.SysProcess', 'SendTemplateSignalR'),
    ('sysInsertObjectView', 'OBRIVIA.Processes', 'OBRIVIA.ObjectProcesses.ObjectView', 'InsertObjectWithSQL'),
    ('sysUpdateObjectView', 'OBRIVIA.Processes', 'OBRIVIA.ObjectProcesses.ObjectView', 'UpdateObjectWithSQL');
