-- Follow-ups (BrireZa Actuaciones.vb) and the Google sync (BrireZa Google.vb): the follow-up columns the jobs set, the
-- users the integrations look up by employee (AspNetUsers), the CRM rows queued for Google, the objects and processes.

alter table Seguimiento
    add column if not exists IdOportunidad int, add column if not exists IdOferta int, add column if not exists FechaCreacion timestamp,
    add column if not exists Pendiente int not null default 1, add column if not exists ClasificacionCRM int,
    add column if not exists Observaciones text, add column if not exists Ubicacion text,
    add column if not exists HoraFin text, add column if not exists FechaFin date,
    add column if not exists Aviso boolean not null default false, add column if not exists CreadoPorId int,
    add column if not exists ModificadoPorId int, add column if not exists FechaModificacion timestamp,
    add column if not exists Pcrm_Cobro boolean not null default false, add column if not exists Pcrm_ImporteCobrado numeric(18, 2);
alter table Seguimiento_Claves add column if not exists Vcalendar boolean not null default false;

create or replace view AspNetUsers as select UserId::text as Id, UserName, Email, Reference from sysUser;
-- The services whose tokens users hold, as Google's configuration adds its two.
create table if not exists AspNetUsers_TokenTypes (TokenType text primary key, Description text, Icon text, Active int not null default 1);

-- The queues: the script that turning Google on runs.
\ir ../Web/crm/scripts/GoogleConfiguration.sql

delete from sysObject where ObjectName in ('crm_Actuacion', 'crm_Actuaciones');
insert into sysObject (ObjectName, TableName, KeyFields, IdentityField, IsCollection) values
    ('crm_Actuacion', 'Seguimiento', 'IdSeguimiento', 'IdSeguimiento', false),
    ('crm_Actuaciones', 'Seguimiento', 'IdSeguimiento', 'IdSeguimiento', true);

delete from sysProcess where ProcessName in ('crm_Actuacion_Insert', 'crm_Actuacion_Update', 'crm_Actuacion_Delete',
    'crm_Actuacion_Realizada', 'crm_Actuacion_Pendiente', 'crm_Actuaciones_Pendiente', 'crm_Actuaciones_Eliminar',
    'crm_Actuacion_Repetir', 'crm_Actuacion_CambiarFechas', 'crm_google_calendar', 'crm_google_contacts', 'crm_Google_Conectar');
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values
    ('crm_Actuacion_Insert', 'BrireZa', 'BrireZa.Actuaciones', 'Insert'),
    ('crm_Actuacion_Update', 'BrireZa', 'BrireZa.Actuaciones', 'Update'),
    ('crm_Actuacion_Delete', 'BrireZa', 'BrireZa.Actuaciones', 'Delete'),
    ('crm_Actuacion_Realizada', 'BrireZa', 'BrireZa.Actuaciones', 'QuitarPendiente'),
    ('crm_Actuacion_Pendiente', 'BrireZa', 'BrireZa.Actuaciones', 'Pendiente'),
    ('crm_Actuaciones_Pendiente', 'BrireZa', 'BrireZa.Actuaciones', 'MarcarPendienteCol'),
    ('crm_Actuaciones_Eliminar', 'BrireZa', 'BrireZa.Actuaciones', 'ElimninarCol'),
    ('crm_Actuacion_Repetir', 'BrireZa', 'BrireZa.Actuaciones', 'Repetir'),
    ('crm_Actuacion_CambiarFechas', 'BrireZa', 'BrireZa.Actuaciones', 'CambiarFechas'),
    ('crm_google_calendar', 'BrireZa', 'BrireZa.Google', 'SynchronizeEvents'),
    ('crm_google_contacts', 'BrireZa', 'BrireZa.Google', 'SynchronizeContacts'),
    ('crm_Google_Conectar', 'BrireZa', 'BrireZa.Google', 'ConnectGoogleAccount');
