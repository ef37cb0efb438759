-- Expenses (BrireZa Gasto.vb): an expense (crm_Gastos) and its lines (crm_Gastos_Lineas, IdDoc numbers each line;
-- IdEstado: -1 rejected, 0 generated, 1 sent to the ERP, 2 accepted, 3 confirmed), the expense types and the
-- payment types (ReferenciaExterna: the ERP's direct debit). Each process that Gasto.vb offers has its row.
drop table if exists crm_Gastos_Lineas, crm_Gastos, crm_Gastos_Tipos, crm_Gastos_Pagos_Tipos;

create table crm_Gastos_Tipos (
    IdTipo int primary key,
    Descrip text not null
);

create table crm_Gastos_Pagos_Tipos (
    IdTipoPago int primary key,
    Descrip text not null,
    ReferenciaExterna text
);

create table crm_Gastos (
    IdGasto int primary key,
    Fecha timestamp,
    IdEmpleado int,
    IdCliente text,
    IdOportunidad int,
    IdEstado int not null default 0,
    Descrip text,
    CreadoPorId text,
    ModificadoPorId text,
    FechaCreacion timestamp,
    FechaModificacion timestamp
);

create table crm_Gastos_Lineas (
    IdDoc serial unique,
    IdGasto int not null references crm_Gastos on delete cascade,
    IdGastoLinea int not null,
    IdEstado int not null default 0,
    IdCliente text,
    IdOportunidad int,
    IdTipo int references crm_Gastos_Tipos,
    Descrip text,
    IdTipoPago int,
    NumPersonas int,
    Unidades numeric,
    ImporteUnidad numeric,
    ImporteTotal numeric,
    Factura boolean not null default false,
    MotivoRechazo text,
    ReferenciaExterna text,
    CreadoPorId text,
    ModificadoPorId text,
    FechaCreacion timestamp,
    FechaModificacion timestamp,
    primary key (IdGasto, IdGastoLinea)
);

insert into crm_Gastos_Tipos (IdTipo, Descrip) values (1, 'Kilometraje'), (2, 'Comida'), (3, 'Hotel');
insert into crm_Gastos_Pagos_Tipos (IdTipoPago, Descrip, ReferenciaExterna) values (1, 'Tarjeta de empresa', 'TE'), (2, 'Efectivo', 'EF');

-- crm_Gastos: the lines that EnviarGastosAERP sends (its view Gastos_Sincronizacion_ERP and the ERP's tables are not part of this database).
delete from sysObject where ObjectName in ('crm_Gasto', 'crm_Gasto_Linea', 'crm_Gasto_Lineas', 'crm_Gastos');
insert into sysObject (ObjectName, TableName, KeyFields, IsCollection, DefaultChild) values
    ('crm_Gasto', 'crm_Gastos', 'IdGasto', false, null),
    ('crm_Gasto_Linea', 'crm_Gastos_Lineas', 'IdGasto,IdGastoLinea', false, null),
    ('crm_Gasto_Lineas', 'crm_Gastos_Lineas', 'IdGasto,IdGastoLinea', true, 'crm_Gasto_Linea'),
    ('crm_Gastos', 'crm_Gastos_Lineas', 'IdGasto,IdGastoLinea', true, 'crm_Gasto_Linea');
insert into sysObjectRight (ObjectName, RoleId, CanInsert, CanUpdate, CanDelete) values
    ('crm_Gasto', 2, true, true, true), ('crm_Gasto_Linea', 2, true, true, true), ('crm_Gasto_Lineas', 2, true, true, true);

delete from sysProcess where ClassName = 'BrireZa.Gasto';
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values
    ('crm_Gasto_Lineas_ModificarEstado', 'BrireZa', 'BrireZa.Gasto', 'ModificarEstadoLineasSeleccionadas'),
    ('crm_Gasto_RestablecerLineas', 'BrireZa', 'BrireZa.Gasto', 'RestablecerLineas'),
    ('crm_Gasto_ConfirmarLineas', 'BrireZa', 'BrireZa.Gasto', 'ConfirmarLineas'),
    ('crm_Gasto_AceptarLineas', 'BrireZa', 'BrireZa.Gasto', 'AceptarLineas'),
    ('crm_Gasto_RechazarLineas', 'BrireZa', 'BrireZa.Gasto', 'RechazarLineas'),
    ('crm_Gasto_Linea_Confirmar', 'BrireZa', 'BrireZa.Gasto', 'ConfirmarLineaUsuario'),
    ('crm_Gasto_Linea_Desconfirmar', 'BrireZa', 'BrireZa.Gasto', 'DesconfirmarLineaUsuario'),
    ('crm_Gasto_Linea_Avanzar', 'BrireZa', 'BrireZa.Gasto', 'AvanzaEstadoLinea'),
    ('crm_Gasto_Linea_Rechazar', 'BrireZa', 'BrireZa.Gasto', 'RechazarLinea'),
    ('crm_Gasto_Linea_Deshacer', 'BrireZa', 'BrireZa.Gasto', 'DeshacerEstadoLinea'),
    ('crm_Gasto_GenerarFastCol', 'BrireZa', 'BrireZa.Gasto', 'GenerarGastoFastCol'),
    ('crm_Gasto_GenerarFast', 'BrireZa', 'BrireZa.Gasto', 'GenerarGastoFast'),
    ('crm_Gasto_GenerarDesdeObjeto', 'BrireZa', 'BrireZa.Gasto', 'GenerarGastoDesdeObjetoFast'),
    ('crm_Gastos_EnviarAERP', 'BrireZa', 'BrireZa.Gasto', 'EnviarGastosAERP'),
    ('crm_Gasto_Delete', 'BrireZa', 'BrireZa.Gasto', 'DeleteGasto'),
    ('crm_Gasto_Linea_Delete', 'BrireZa', 'BrireZa.Gasto', 'DeleteLineaGasto'),
    ('crm_Gasto_Linea_Update', 'BrireZa', 'BrireZa.Gasto', 'UpdateLineaGasto');
-- An expense and its lines are deleted and changed by their own processes, which check their state first.
update sysObject set DeleteProcessName = 'crm_Gasto_Delete' where ObjectName = 'crm_Gasto';
update sysObject set UpdateProcessName = 'crm_Gasto_Linea_Update', DeleteProcessName = 'crm_Gasto_Linea_Delete' where ObjectName = 'crm_Gasto_Linea';
