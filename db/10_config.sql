-- The configuration database's own tables: users, the error log and the translations.

create table sysUser (
    UserId serial primary key,
    UserName text not null unique,
    Email text,
    Reference text,
    IsAdministrator boolean not null default false,
    IsDesigner boolean not null default false,
    RoleId int,
    RoleName text,
    InterfaceName text not null default 'Desktop'
);

create table sysErrorLog (
    LogId serial primary key,
    LogDate timestamp not null,
    Severity text,
    Source text,
    ObjectName text,
    WhereFilter text,
    Application text,
    FunctionName text,
    UserName text,
    UserId text,
    Message text,
    Details text
);

create table sysTranslation (
    Area text not null,
    Text text not null,
    Language text not null,
    Translation text,
    primary key (Area, Text, Language)
);

create table Settings (
    SettingName text primary key,
    SettingValue text
);

-- The assemblies whose tests the UI's test runner (OBRIVIA.UI Test.cs) lists and runs.
create table sysTestDefinition (
    TestId text primary key,
    Title text,
    AssemblyFile text not null,
    SetCategory text
);

create function GetTestsDefinition() returns table ("TestId" text, "Title" text, "AssemblyFile" text, "SetCategory" text)
language sql as $$
    select TestId, Title, AssemblyFile, SetCategory from sysTestDefinition order by TestId
$$;
