-- Run on the CRM's data database when Office 365 is turned on (BrireZa Office.OfficeConfiguration; db/80_office.sql
-- loads it too): the queues of the CRM contacts and follow-ups that the sync jobs send to each user's Office.
create table if not exists crm_Office_Contactos (
    Id serial primary key,
    IdCrmContacto int not null,
    IdOfficeContacto text,
    IdUsuario text not null,
    FechaActualizacion timestamp,
    ActualizadoOffice int not null default 0,
    BorrarOffice int not null default 0
);

create table if not exists crm_Office_Eventos (
    Id serial primary key,
    IdCrmSeguimiento int not null,
    IdOfficeEvento text,
    IdUsuario text not null,
    FechaActualizacion timestamp,
    ActualizadoOffice int not null default 0,
    BorrarOffice int not null default 0
);
