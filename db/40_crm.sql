-- The CRM's tables (BrireZa), the ERP functions and procedures its given SQL calls (schema dbo where
-- the SQL names it), and the SQL Server catalog view it reads (sys.columns).

drop table if exists Parametros, Lornevan_configuracion, Ceesi_configuracion, Ahora_Sesion, conta_ejercicios, Moneda,
    Listas_Precios_Cli, Empleados_Datos, Clientes_Datos_Economicos, Clientes_Datos_Comerciales, Clientes_Datos,
    Articulos, crm_Oportunidades, crm_Oportunidades_a_Seguir, crm_Oportunidades_Tipos, crm_Objetivos_Meses_OpTipos, Ofertas_Cli_Lineas, Ofertas_Cli_Cabecera, Clientes_Series cascade;
create schema if not exists dbo;
create schema if not exists sys;

-- Parameters: the global value is the one of user 'dbo'.
create table Parametros (
    Parametro text not null,
    Usuario text not null default 'dbo',
    Valor text,
    primary key (Parametro, Usuario)
);
create table Lornevan_configuracion (Parametro text primary key, Valor text);
create table Ceesi_configuracion (Parametro text primary key, Valor text);

create table Ahora_Sesion (
    IdDoc serial primary key,
    Usuario text not null default session_user,
    IdEmpresa int,
    IdDepartamento int,
    IdDelegacion int,
    IdEmpleado int
);

create table conta_ejercicios (Ejercicio int primary key, FechaInicio timestamp not null, FechaFin timestamp not null);
create table Moneda (IdMoneda int primary key, Descrip text, ImporteVenta_EURO numeric not null default 1);
create table Listas_Precios_Cli (IdDoc serial primary key, IdLista int not null, Revision int not null default 0);

create table Empleados_Datos (
    IdEmpleado serial primary key,
    Nombre text,
    Apellidos text,
    IdTipo int not null default 0,
    IdEstado int not null default 0,
    FechaBaja date,
    MotivoBaja int
);

create table Clientes_Datos (
    IdCliente text primary key,
    Cliente text,
    RazonSocial text,
    IdTipo int not null default 0,
    Nivel int not null default 0,
    Padre text,
    Bloqueado boolean not null default false,
    IdCompañia int,
    IdContacto int,
    IdContactoF int,
    Notas text
);

create table Clientes_Datos_Economicos (
    IdCliente text primary key references Clientes_Datos on delete cascade,
    FormaPago int,
    IdLista int,
    IdMoneda int not null default 1,
    IdIva int,
    RecEquivalencia boolean not null default false,
    TipoFacturacion int,
    IdPortes int,
    IdTarifa int,
    Descuento numeric not null default 0,
    ProntoPago numeric not null default 0
);

create table Clientes_Datos_Comerciales (
    IdCliente text primary key references Clientes_Datos on delete cascade,
    IdEmpleado int,
    Origen int
);

-- A new client gets its economic and commercial data, as in the ERP.
create or replace function clientes_datos_alta() returns trigger language plpgsql as $$
begin
    insert into Clientes_Datos_Economicos (IdCliente) values (new.IdCliente);
    insert into Clientes_Datos_Comerciales (IdCliente) values (new.IdCliente);
    return new;
end $$;
create trigger clientes_datos_alta after insert on Clientes_Datos for each row execute function clientes_datos_alta();

create table Articulos (IdArticulo text primary key, Descrip text);

create table crm_Oportunidades (
    IdOportunidad serial primary key,
    IdCliente text not null,
    IdEmpresa int not null default 0,
    Descrip text,
    IdTipoOportunidad int not null default 0,
    IdEstado int not null default 0,
    ImporteProbable numeric,
    ImporteMejor numeric,
    ImportePeor numeric,
    ProbabilidadExito int,
    FechaEstamadCierre timestamp,
    FechaCierre timestamp,
    IdMotivo int,
    MotivoEstado text,
    AssignadoaId int,
    ModificadoPorId int,
    FechaModificacion timestamp
);

create table crm_Oportunidades_a_Seguir (
    IdEmpleado int not null,
    IdOportunidad int not null,
    primary key (IdEmpleado, IdOportunidad)
);

-- The opportunity types, and an employee's monthly objectives by opportunity type.
create table crm_Oportunidades_Tipos (IdTipo int primary key, Descrip text);
create table crm_Objetivos_Meses_OpTipos (
    IdDoc serial primary key,
    IdEmpleado int not null,
    Year int not null,
    Month int not null,
    IdTipoOportunidad int not null,
    CantOpNuevas int not null default 0,
    ImpOpNuevas numeric not null default 0,
    CantOpAct int not null default 0,
    ImpOpAct numeric not null default 0,
    CantOpGanadas int not null default 0,
    ImpOpGanadas numeric not null default 0,
    CreadoPorId int,
    ModificadoPorId int,
    FechaCreacion timestamp,
    FechaModificacion timestamp
);

-- A quote; its CRM columns are read and written through the view crm_Ofertas.
create table Ofertas_Cli_Cabecera (
    IdDoc serial unique,
    IdOferta int not null,
    Revision int not null default 1,
    NumOferta int,
    SerieOferta text,
    IdEmpresa int,
    IdCliente text not null,
    Descrip text,
    IdTipo int,
    Fecha timestamp,
    FechaCaducidad timestamp,
    ValidezNum int,
    IdEstado int not null default 0,
    Visado boolean not null default false,
    Activa boolean not null default true,
    Bloqueado boolean,
    IdContacto int,
    IdContactoFact int,
    IdEmpleado int,
    Representante int,
    IdDepartamento int,
    IdDelegacion int,
    Origen int,
    IdLista int,
    IdListaRevision int,
    IdTarifa int,
    IdMoneda int,
    CambioEuros numeric,
    FormaPago int,
    TipoFacturacion int,
    IdIva int,
    RecEquivalencia boolean,
    IdPortes int,
    Descuento numeric,
    ProntoPago numeric,
    CampoCoste text,
    IdCentroCoste text,
    IdMotivoRechazo int,
    ObservRechazo text,
    CRM_IdOportunidad int,
    CRM_Sincronizada boolean not null default false,
    CRM_CreadoPorId int,
    CRM_ModificadoPorId int,
    CRM_FechaCreacion timestamp default getdate(),
    CRM_FechaModificacion timestamp,
    primary key (IdOferta, Revision)
);

-- A new quote (IdOferta or NumOferta 0 or null) is numbered by its IdDoc.
create or replace function ofertas_cli_cabecera_alta() returns trigger language plpgsql as $$
begin
    if coalesce(new.IdOferta, 0) = 0 then new.IdOferta := new.IdDoc; end if;
    if coalesce(new.NumOferta, 0) = 0 then new.NumOferta := new.IdDoc; end if;
    return new;
end $$;
create trigger ofertas_cli_cabecera_alta before insert on Ofertas_Cli_Cabecera for each row execute function ofertas_cli_cabecera_alta();

create view crm_Ofertas as
    select IdOferta, Revision, CRM_IdOportunidad, CRM_Sincronizada, CRM_CreadoPorId, CRM_ModificadoPorId, CRM_FechaCreacion, CRM_FechaModificacion
    from Ofertas_Cli_Cabecera;

create table Ofertas_Cli_Lineas (
    IdLinea serial primary key,
    IdOferta int not null,
    Revision int not null,
    IdArticulo text,
    IdEstado int not null default 0,
    IdSituacion int,
    Cantidad numeric,
    CantidadEmbalaje numeric,
    NumBultos int,
    UnidadesPres numeric,
    UnidadesStock numeric,
    Precio_EuroPres numeric,
    PrecioMonedaPres numeric,
    Comision numeric,
    foreign key (IdOferta, Revision) references Ofertas_Cli_Cabecera on delete cascade
);

-- ERP functions.
create or replace function dbo.StrToBool(v text) returns int language sql as $$
    select case when lower(trim(v)) in ('1', '-1', 'true', 'on', 'yes', 'si', 's') then 1 else 0 end
$$;
create or replace function dbo.Valor_Parametro(p text, u text) returns text language sql as $$
    select Valor from Parametros where Parametro = p and Usuario in (u, 'dbo') order by Usuario = 'dbo' limit 1
$$;
create or replace function dbo.funTblValorParametro(p text) returns table (Valor text) language sql as $$
    select dbo.Valor_Parametro(p, 'dbo')
$$;
create or replace function dbo.funTblParametroActivo(p text) returns table (Activo int) language sql as $$
    select dbo.StrToBool(dbo.Valor_Parametro(p, 'dbo'))
$$;
-- A client's own series for a document type (Objeto: 'Oferta', ...); without one, -1 (the parameter's series applies).
create table Clientes_Series (IdCliente text not null, Objeto text not null, Serie text not null, primary key (IdCliente, Objeto));
create or replace function dbo.funDameSerie_Clientes(objeto text, idcliente text) returns text language sql as $$
    select coalesce((select Serie from Clientes_Series where Objeto = $1 and IdCliente = $2), '-1')
$$;
create or replace function dbo.funDameIdDocSesion() returns int language sql as $$
    select max(IdDoc) from Ahora_Sesion where Usuario = session_user
$$;

-- SQL Server's catalog, as far as the given SQL reads it (names compared without case, as SQL Server does).
create or replace view sys.columns as
    select a.attname::text collate ci as name, a.attrelid::int as object_id from pg_attribute a where a.attnum > 0 and not a.attisdropped;
create or replace function object_id(name text) returns int language sql as $$ select to_regclass(lower(name))::oid::int $$;

-- Processes run as stored procedures.
create or replace function PCRM_Ofertas_CambiaEstado(IdOferta int, Revision int, NuevoIdEstadoCRM int, IdMotivoRechazo text) returns void language sql as $$
    update Ofertas_Cli_Cabecera o
    set Visado = o.Visado or NuevoIdEstadoCRM = -2,
        IdEstado = case when NuevoIdEstadoCRM = -2 then o.IdEstado else NuevoIdEstadoCRM end,
        IdMotivoRechazo = nullif(PCRM_Ofertas_CambiaEstado.IdMotivoRechazo, '')::int
    where o.IdOferta = PCRM_Ofertas_CambiaEstado.IdOferta and o.Revision = PCRM_Ofertas_CambiaEstado.Revision
$$;

create or replace function crm_EmpleadoBaja(IdEmpleado int, IdMotivo int, Fecha date) returns void language sql as $$
    update Empleados_Datos e set IdEstado = 1, FechaBaja = Fecha, MotivoBaja = IdMotivo where e.IdEmpleado = crm_EmpleadoBaja.IdEmpleado
$$;
