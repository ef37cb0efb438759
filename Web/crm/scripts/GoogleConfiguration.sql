-- Run on the CRM's data database when Google is turned on (BrireZa Google.GoogleConfiguration; db/89_followups.sql
-- loads it too): the queues of the CRM contacts and follow-ups that the sync jobs send to each user's Google.
create table if not exists crm_Google_Contactos (
    Id serial primary key,
    IdCrmContacto int not null,
    IdGoogleContacto text,
    IdUsuario text not null,
    FechaActualizacion timestamp,
    ActualizadoGoogle int not null default 0,
    BorrarGoogle int not null default 0
);

create table if not exists crm_Google_Eventos (
    Id serial primary key,
    IdCrmSeguimiento int not null,
    IdGoogleEvento text,
    IdUsuario text not null,
    FechaActualizacion timestamp,
    ActualizadoGoogle int not null default 0,
    BorrarGoogle int not null default 0
);
