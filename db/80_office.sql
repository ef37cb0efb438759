-- Office 365 sync (BrireZa Office.vb, OBRIVIA.Processes Office.cs): users' service tokens and integrations, the CRM rows
-- queued for Office (crm_Office_Contactos, crm_Office_Eventos) and the CRM tables their queries read.

drop view if exists crm_Clientes_Contactos;
drop table if exists AspNetUsers_Tokens, AspNetUsers_Integrations, crm_Office_Contactos, crm_Office_Eventos, Contactos, Seguimiento, Seguimiento_Claves;

create table AspNetUsers_Tokens (
    TokenId serial primary key,
    Id text not null,
    TokenType text not null,
    AccessToken text,
    RefreshToken text,
    ExpiryDate timestamp,
    Scope text,
    unique (Id, TokenType)
);

create table AspNetUsers_Integrations (Id text not null, TokenType text not null, Active int not null default 0, primary key (Id, TokenType));

create or replace function AspNetUsers_SaveToken(Id text, TokenType text, AccessToken text, RefreshToken text, Scope text, ExpiryDate timestamp, IdToken text)
returns void language sql as $$
    insert into AspNetUsers_Tokens (Id, TokenType, AccessToken, RefreshToken, ExpiryDate, Scope) values ($1, $2, $3, $4, $6, $5)
    on conflict (Id, TokenType) do update set AccessToken = $3, RefreshToken = $4, ExpiryDate = $6, Scope = $5
$$;

create or replace function SaveSetting(SettingName text, SettingValue text, SettingType text, SettingGroup text, Description text)
returns void language sql as $$
    insert into Settings (SettingName, SettingValue) values ($1, $2) on conflict (SettingName) do update set SettingValue = $2
$$;

create table Contactos (
    IdContacto serial primary key,
    Clave int,
    IdCliente text,
    Nombre text,
    Cargo text,
    Direccion text,
    Ciudad text,
    Provincia text,
    CodPostal text,
    Pais text,
    TelefonoTrabajo text,
    TelefonoMovil text,
    TelefonoCasa text,
    E_Mail text,
    EnvioInformacion int not null default 0
);
create view crm_Clientes_Contactos as select * from Contactos;
-- A contact's key (Clave), by which the lists find it in crm_Clientes_Contactos, is its IdContacto.
create or replace function contactos_clave() returns trigger language plpgsql as $$ begin new.Clave := new.IdContacto; return new; end $$;
create trigger contactos_clave before insert on Contactos for each row execute function contactos_clave();

create table Seguimiento_Claves (Clave text primary key, Descrip text);

create table Seguimiento (
    IdSeguimiento serial primary key,
    Clave text,
    Descrip text,
    IdEmpleado int,
    IdCliente text,
    IdContacto int,
    Fecha date,
    Hora text,
    TiempoReal int not null default 0,
    IdPrioridad int not null default 1,
    FechaAviso date,
    HoraAviso text
);

alter table Empleados_Datos add column if not exists E_Mail text;
alter table Clientes_Datos add column if not exists NumTelefono text, add column if not exists Direccion text;

-- The queues: the script that turning Office on runs.
\ir ../Web/crm/scripts/OfficeConfiguration.sql

-- The sync jobs' processes (named as the jobs that OfficeConfiguration enables).
delete from sysProcess where ProcessName in ('crm_office_contactos', 'crm_office_actuaciones');
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values
    ('crm_office_contactos', 'BrireZa', 'BrireZa.Office', 'SynchronizeContacts'),
    ('crm_office_actuaciones', 'BrireZa', 'BrireZa.Office', 'SynchronizeEvents');
