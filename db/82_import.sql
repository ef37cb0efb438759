-- CRM imports of accounts (BrireZa Importacion.vb): the import headers (Crm_importaciones) and their staging
-- lines (crm_Importaciones_Cuentas, a column per CSV column, as text), the CRM tables the import reads and
-- writes (client columns, towns and postal codes, sectors, client tags), its objects and processes.

drop table if exists crm_Importaciones_Cuentas, Crm_importaciones, Clientes_Filtros;

create table Crm_importaciones (
    IdImportacion int primary key,
    Descrip text,
    Tipo text,
    Fecha timestamp,
    CreadoPorId int,
    FilePath text
);

-- Estado: 0 unchecked, 1 ready, 2 imported, 3 duplicate in the file, 4 matches a client, 5 failed, 6 value missing.
create table crm_Importaciones_Cuentas (
    IdLinea serial primary key,
    IdImportacion int not null references Crm_importaciones on delete cascade,
    Estado int not null default 0,
    LastError text,
    MatchCuentas text,
    IdDocCliente int,
    IdCliente text, TipoCliente text, Nombre text, RazonSocial text, NIF text, Direccion text, CodPostal text,
    Poblacion text, IdPoblacion text, Provincia text, IdProvincia text, Pais text, IdPais text, Telefono text,
    Email text, Web text, NombreContacto text, CargoContacto text, TelContacto text, EmailContacto text,
    Sector text, Empleados text, Facturacion text, CapitalSocial text, Observaciones text, Etiquetas text
);

alter table Clientes_Datos add column if not exists IdDoc serial, add column if not exists NIF text,
    add column if not exists E_Mail text, add column if not exists Web text, add column if not exists NombreContacto text,
    add column if not exists EmailContacto text, add column if not exists TelMovilContacto text,
    add column if not exists CargoContacto text, add column if not exists IdPais text, add column if not exists Pais text,
    add column if not exists IdProvincia text, add column if not exists Provincia text, add column if not exists IdPoblacion text,
    add column if not exists Ciudad text, add column if not exists CodPostal text, add column if not exists ObservacionesCom text,
    add column if not exists Empleados int, add column if not exists Facturacion numeric,
    add column if not exists CapitalSocial numeric, add column if not exists Sector text;

create table if not exists Geo_Poblaciones (IdPoblacion text primary key, Poblacion text);
create table if not exists Geo_CodigosPostales (CP text, IdPoblacion text references Geo_Poblaciones);
create table if not exists Clientes_Sectores (Sector text primary key);

-- Tags: a filter type is a value per object (Objeto 'crm_Cliente' for clients); a client's tags link it to them.
create table if not exists Filtros_Tipos (IdTipo serial primary key, Objeto text not null, Valor text not null);
create table Clientes_Filtros (
    IdCliente text references Clientes_Datos on delete cascade,
    IdTipo int references Filtros_Tipos on delete cascade,
    primary key (IdCliente, IdTipo)
);

delete from sysObject where ObjectName in ('crm_Importacion_Cuenta', 'crm_Importacion_Cuenta_Linea', 'crm_Importacion_Cuenta_Lineas', 'crm_filtros_tipo');
insert into sysObject (ObjectName, TableName, KeyFields, IdentityField, IsCollection) values
    ('crm_Importacion_Cuenta', 'Crm_importaciones', 'IdImportacion', null, false),
    ('crm_Importacion_Cuenta_Linea', 'crm_Importaciones_Cuentas', 'IdLinea', 'IdLinea', false),
    ('crm_Importacion_Cuenta_Lineas', 'crm_Importaciones_Cuentas', 'IdLinea', 'IdLinea', true),
    ('crm_filtros_tipo', 'Filtros_Tipos', 'IdTipo', 'IdTipo', false);

delete from sysProcess where ClassName = 'BrireZa.Importacion';
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values
    ('crm_Importacion_Cuenta_Borrar', 'BrireZa', 'BrireZa.Importacion', 'DeleteImportacionCuenta'),
    ('crm_Importacion_Cuenta_CargarCsv', 'BrireZa', 'BrireZa.Importacion', 'LoadCsvCuentas'),
    ('crm_Importacion_DescargarCsvContactos', 'BrireZa', 'BrireZa.Importacion', 'DownloadCSVContactos'),
    ('crm_Importacion_DescargarCsvCuentas', 'BrireZa', 'BrireZa.Importacion', 'DownloadCSVCuentas'),
    ('crm_Importacion_Cuenta_BorrarLineas', 'BrireZa', 'BrireZa.Importacion', 'Cuentas_BorrarRegistros'),
    ('crm_Importacion_Cuenta_CambiarTipoCliente', 'BrireZa', 'BrireZa.Importacion', 'Cuentas_CambiarTipoCliente'),
    ('crm_Importacion_Cuenta_VerCuentas', 'BrireZa', 'BrireZa.Importacion', 'Cuentas_VerCuentasImportadas'),
    ('crm_Importacion_Cuenta_Importar', 'BrireZa', 'BrireZa.Importacion', 'Cuentas_ImportarCuentas'),
    ('crm_Importacion_Cuenta_Comprobar', 'BrireZa', 'BrireZa.Importacion', 'Cuentas_ComprobarDatos');

-- The checks and the import run on the selected lines (a collection), from the lines' menu.
insert into sysObjectProcess (ObjectName, ProcessName, MenuText, MenuOrder) values
    ('crm_Importacion_Cuenta_Lineas', 'crm_Importacion_Cuenta_Comprobar', 'Comprobar', 1),
    ('crm_Importacion_Cuenta_Lineas', 'crm_Importacion_Cuenta_Importar', 'Importar', 2);
