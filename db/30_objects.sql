-- Objects and processes: the configuration that OBRIVIA.Objects and OBRIVIA.Processing read.
-- An object: a sysObject row (ObjectName, TableName, KeyFields = key columns separated by commas,
--   IdentityField = the key column the database numbers or null, ConnStringId = the connection's name),
--   its columns in sysObjectProperty (optional) and its rights per role in sysObjectRight
--   (administrators may do everything; a role without a row may do nothing).
-- A process: a sysProcess row. ProcessType 0 (.NET code): AssemblyName (e.g. BrireZa), ClassName
--   (full name), MethodName (a static method; its parameters Entity, Ret and named parameters are bound
--   by name). ProcessType 1 (stored procedure): ProcedureName and ConnStringId; its parameters in
--   sysProcessParam, valued from the named parameters, else from the entity's column of that name.

drop table if exists sysObjectRight, sysObjectProperty, sysProcessParam, sysProcess, sysObject;

create table sysObject (
    ObjectName text collate ci primary key,
    TableName text not null,
    KeyFields text not null,
    IdentityField text,
    ConnStringId text not null default 'DataConnectionString',
    IsCollection boolean not null default false
);

create table sysObjectProperty (
    ObjectName text collate ci not null references sysObject on delete cascade,
    PropertyName text not null,
    DataType text not null default 'string',
    PropertyOrder int not null default 0,
    primary key (ObjectName, PropertyName)
);

create table sysObjectRight (
    ObjectName text collate ci not null references sysObject on delete cascade,
    RoleId int not null,
    CanInsert boolean not null default false,
    CanUpdate boolean not null default false,
    CanDelete boolean not null default false,
    primary key (ObjectName, RoleId)
);

create table sysProcess (
    ProcessName text collate ci primary key,
    ProcessType int not null default 0,
    AssemblyName text,
    ClassName text,
    MethodName text,
    ProcedureName text,
    ConnStringId text not null default 'DataConnectionString',
    SyrovoParams boolean not null default false,
    WebApiCanView boolean not null default false,
    NextProcessName text
);

create table sysProcessParam (
    ProcessName text collate ci not null references sysProcess on delete cascade,
    ParamName text not null,
    DataType text not null default 'string',
    DetachedFromDB boolean not null default false,
    PropertyOrder int not null default 0,
    primary key (ProcessName, ParamName)
);

-- The user object, which the after-login process (AfterLoginProcess) receives.
insert into sysObject (ObjectName, TableName, KeyFields, IdentityField, ConnStringId) values ('sysUser', 'sysUser', 'UserId', 'UserId', 'ConfConnectionString');
