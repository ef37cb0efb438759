-- The CRM's contact lists (BrireZa.Lista) and the MailChimp integration (BrireZa.MailChimp, FlxMailChimp):
-- lists, their contacts and unsubscribed contacts; MailChimp's settings (the API key), the account's lists,
-- the contacts to upload and how a CRM view's columns map to them; Modules and Objects_Templates as the
-- settings process updates them; the objects and processes.

drop table if exists crm_Listas, crm_Listas_Contactos, crm_Listas_Bajas, MailChimp_Settings, MailChimp_Lists, MailChimp_Contacts, MailChimp_Object_Contact, Objects_Views, Modules, Objects_Templates;

alter table Contactos add column if not exists Bloqueado int not null default 0;
-- The account's main contact, whose e-mail the lists send to MailChimp.
alter table Clientes_Datos add column if not exists IdContactoG int;

create table crm_Listas (
    IdLista serial primary key,
    Descrip text,
    MailChimpListId text,
    CreadoPorId text,
    FechaCreacion timestamp,
    ModificadoPorId text,
    FechaModificacion timestamp
);

create table crm_Listas_Contactos (
    IdDoc int primary key,
    IdLista int not null,
    IdContacto int not null,
    CreadoPorId text,
    FechaCreacion timestamp
);

create table crm_Listas_Bajas (IdContacto int, Email text, IdMotivo int, CreadoPorId text, IdLista int, FechaCreacion timestamp);

create table MailChimp_Settings (SettingName text primary key, Value text);
insert into MailChimp_Settings (SettingName) values ('apikey');

create table MailChimp_Lists (Id text primary key, Name text);

create table MailChimp_Contacts (
    EmailAddress text primary key, ObjectName text, ObjectId text, Fname text, LName text, Addr1 text, Addr2 text,
    City text, State text, Zip text, Country text, Status text, Language text, Vip int
);

-- Which column of the view's rows gives each field of a contact (Status, Language, Vip: the values themselves).
create table MailChimp_Object_Contact (
    RegId text primary key, ObjectName text, ViewName text, EmailAddress text, ObjectId text, Fname text, LName text, Addr1 text,
    Addr2 text, City text, State text, Zip text, Country text, Status text, Language text, Vip int
);
insert into MailChimp_Object_Contact (RegId, ObjectName, ViewName, EmailAddress, ObjectId, Fname, City, Country, Status, Vip) values
    ('91C26A16-3D73-4B1B-8C33-93941DC5325C', 'crm_Contacto', 'MailChimp', 'E_Mail', 'IdContacto', 'Nombre', 'Ciudad', 'Pais', 'subscribed', 0);

create table Objects_Views (ObjectName text collate ci, ViewName text, SQLSentence text, primary key (ObjectName, ViewName));
insert into Objects_Views values ('crm_Lista_Contacto', 'MailChimp', 'select C.IdContacto, C.Nombre, C.E_Mail, C.Ciudad, C.Pais from Contactos C');

create table Modules (ModuleName text collate ci primary key, ContainerId text, ToolbarName text);
insert into Modules values ('crm_ContactosDeLista', null, null);

-- An object's templates of its lists (EntityCollection.GetTemplate/GetTemplateType): its texts, the view its rows come from
-- (DataViewName, a sysObjectDataView of the object; its table when empty) and a filter of its own (WhereSentence).
create table Objects_Templates (TemplateId text primary key, Active int not null default 1, IsDefault int not null default 0,
    ObjectName text collate ci, TemplateType text collate ci, Description text, Header text, Body text, Footer text, Empty text,
    ScriptText text, CSSText text, DataViewName text, WhereSentence text, PageSize int);
insert into Objects_Templates values ('crm_Listas_Contactos_ContactosLista', 1, 1), ('crm_Listas_Contactos_ContactosLista_MailChimp', 0, 0),
    ('crm_Listas_Contactos_ContactosLista_MailChimp_Grid', 0, 0);

create or replace function pNet_InsertMailChimpContact(EmailAddress text, ObjectName text, ObjectId int, Fname text, LName text, Addr1 text, Addr2 text,
    City text, State text, Zip text, Country text, Status text, Language text, Vip int)
returns void language sql as $$
    insert into MailChimp_Contacts values ($1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14)
    on conflict (EmailAddress) do update set ObjectName = $2, ObjectId = $3, Fname = $4, LName = $5, Addr1 = $6, Addr2 = $7,
        City = $8, State = $9, Zip = $10, Country = $11, Status = $12, Language = $13, Vip = $14
$$;

delete from sysObject where ObjectName in ('crm_Contacto', 'crm_Lista', 'crm_Lista_Contacto', 'crm_Listas_Contactos', 'sysMailChimp_Setting', 'sysMailChimp_List',
    'sysMailChimp_Object_Contact', 'sysMailChimp_Contact', 'sysMailChimp_Contacts', 'crm_Contactos', 'crm_Clientes');
insert into sysObject (ObjectName, TableName, KeyFields, IdentityField, ConnStringId, IsCollection, DefaultChild) values
    ('crm_Contacto', 'Contactos', 'IdContacto', 'IdContacto', 'DataConnectionString', false, null),
    ('crm_Contactos', 'crm_Clientes_Contactos', 'IdContacto', null, 'DataConnectionString', true, 'crm_Contacto'),
    ('crm_Clientes', 'Clientes_Datos', 'IdCliente', null, 'DataConnectionString', true, 'crm_Cliente'),
    ('crm_Lista', 'crm_Listas', 'IdLista', 'IdLista', 'DataConnectionString', false, null),
    ('crm_Lista_Contacto', 'crm_Listas_Contactos', 'IdDoc', null, 'DataConnectionString', false, null),
    ('crm_Listas_Contactos', 'crm_Listas_Contactos', 'IdDoc', null, 'DataConnectionString', true, 'crm_Lista_Contacto'),
    ('sysMailChimp_Setting', 'MailChimp_Settings', 'SettingName', null, 'ConfConnectionString', false, null),
    ('sysMailChimp_List', 'MailChimp_Lists', 'Id', null, 'ConfConnectionString', false, null),
    ('sysMailChimp_Object_Contact', 'MailChimp_Object_Contact', 'RegId', null, 'ConfConnectionString', false, null),
    ('sysMailChimp_Contact', 'MailChimp_Contacts', 'EmailAddress', null, 'ConfConnectionString', false, null),
    ('sysMailChimp_Contacts', 'MailChimp_Contacts', 'EmailAddress', null, 'ConfConnectionString', true, 'sysMailChimp_Contact');

delete from sysProcess where ProcessName in ('crm_Lista_AnadirContacto', 'crm_Lista_AnadirContactos', 'crm_Lista_QuitarContacto', 'sysMailChimp_Settings', 'crm_Lista_EnviarCampana');
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values
    ('crm_Lista_AnadirContacto', 'BrireZa', 'BrireZa.Lista', 'AnadirALista'),
    ('crm_Lista_AnadirContactos', 'BrireZa', 'BrireZa.Lista', 'AnadirColALista'),
    ('crm_Lista_QuitarContacto', 'BrireZa', 'BrireZa.Lista', 'QuitarDeLista'),
    ('sysMailChimp_Settings', 'BrireZa', 'BrireZa.MailChimp', 'UpdateMailChimpSettings'),
    ('crm_Lista_EnviarCampana', 'BrireZa', 'BrireZa.MailChimp', 'SendCampaignToList');
