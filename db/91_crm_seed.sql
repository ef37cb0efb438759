-- Seed rows of the CRM: its objects and processes, global parameters, fiscal years, the session row
-- and the employee that the administrator is (sysUser.Reference).

delete from sysObject where ObjectName in ('crm_Cliente', 'crm_Empleado', 'crm_Articulo', 'crm_Oportunidad', 'crm_Oportunidad_a_seguir', 'crm_Oferta', 'crm_Oferta_linea');
insert into sysObject (ObjectName, TableName, KeyFields, IdentityField) values
    ('crm_Cliente', 'Clientes_Datos', 'IdCliente', null),
    ('crm_Empleado', 'Empleados_Datos', 'IdEmpleado', 'IdEmpleado'),
    ('crm_Articulo', 'Articulos', 'IdArticulo', null),
    ('crm_Oportunidad', 'crm_Oportunidades', 'IdOportunidad', 'IdOportunidad'),
    ('crm_Oportunidad_a_seguir', 'crm_Oportunidades_a_Seguir', 'IdEmpleado,IdOportunidad', null),
    ('crm_Oferta', 'Ofertas_Cli_Cabecera', 'IdOferta,Revision', 'IdOferta'),
    ('crm_Oferta_linea', 'Ofertas_Cli_Lineas', 'IdLinea', 'IdLinea');

delete from sysProcess where ProcessName in ('crm_oportunidad_avanza', 'crm_oportunidades_finalizar', 'crm_oportunidad_Seguir', 'CRM_Oportunidad_Generar_Oferta_DLL', 'crm_Oferta_CambiaEstado_Visar', 'crm_EmpleadoBaja');
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values
    ('crm_oportunidad_avanza', 'BrireZa', 'BrireZa.Oportunidades', 'AvanzarOportunidad'),
    ('crm_oportunidades_finalizar', 'BrireZa', 'BrireZa.Oportunidades', 'FinalizarOportunidad'),
    ('crm_oportunidad_Seguir', 'BrireZa', 'BrireZa.Oportunidades', 'SeguirOportunidad'),
    ('CRM_Oportunidad_Generar_Oferta_DLL', 'BrireZa', 'BrireZa.Oportunidades', 'CrearOferta'),
    ('crm_Oferta_CambiaEstado_Visar', 'BrireZa', 'BrireZa.Oferta', 'CambiarEstadoOportunidad');
insert into sysProcess (ProcessName, ProcessType, ProcedureName) values ('crm_EmpleadoBaja', 1, 'crm_EmpleadoBaja');
insert into sysProcessParam (ProcessName, ParamName, PropertyOrder) values
    ('crm_EmpleadoBaja', 'IdEmpleado', 0), ('crm_EmpleadoBaja', 'IdMotivo', 1), ('crm_EmpleadoBaja', 'Fecha', 2);

insert into Parametros (Parametro, Valor) values
    ('CLIAUTONUM', 'OFF'),
    ('SERIE_PEDIDO', '0'),
    ('SERIE_PEDIDOxCLIENTE', '0'),
    ('OFERTAS_CONSIDERACIONES_DELEGACION', '0'),
    ('OFERTAS_CLI_DIASVALIDEZ', '30')
on conflict do nothing;

insert into conta_ejercicios (Ejercicio, FechaInicio, FechaFin)
select y, make_date(y, 1, 1), make_timestamp(y, 12, 31, 23, 59, 59) from generate_series(2000, 2099) y
on conflict do nothing;

insert into Moneda (IdMoneda, Descrip) values (1, 'Euro') on conflict do nothing;

insert into Empleados_Datos (IdEmpleado, Nombre, Apellidos) values (1, 'Admin', 'Admin') on conflict do nothing;
do $$ begin perform setval(pg_get_serial_sequence('Empleados_Datos', 'idempleado'), (select max(IdEmpleado) from Empleados_Datos)); end $$;
update sysUser set Reference = '1' where UserName = 'admin';

insert into Ahora_Sesion (IdEmpresa, IdDepartamento, IdDelegacion, IdEmpleado)
select 0, 0, 0, 1 where not exists (select 1 from Ahora_Sesion);
