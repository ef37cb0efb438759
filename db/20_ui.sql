-- UI jobs: per-user storage (Storage.cs) and menus (MenuManager.cs).

create table sys_user_storage (
    userid integer not null,
    device text not null,
    key text not null,
    value text,
    primary key (userid, device, key)
);

-- @Properties: table-valued parameter, arrives as jsonb [{"Key": ..., "Value": ...}, ...]
create function sys_user_storage_block_save(userid bigint, device text, properties jsonb) returns void language sql as $$
    insert into sys_user_storage (userid, device, key, value)
    select sys_user_storage_block_save.userid, sys_user_storage_block_save.device, p."Key", p."Value"
    from jsonb_to_recordset(properties) as p("Key" text, "Value" text)
    on conflict (userid, device, key) do update set value = excluded.value
$$;

create function sys_user_storage_block_select(userid bigint, device text) returns table ("Key" text, "Value" text) language sql as $$
    select s.key, s.value from sys_user_storage s
    where s.userid = sys_user_storage_block_select.userid and s.device = sys_user_storage_block_select.device
$$;

create table config_menu (
    codigo_menu serial primary key,
    codigo_menu_padre integer references config_menu (codigo_menu) on delete cascade,
    orden integer not null default 0,
    nombre text not null,
    app text
);

create function config_menu_insertar(xapp text) returns void language sql as $$
    insert into config_menu (codigo_menu_padre, orden, nombre, app)
    select null, coalesce(max(orden), 0) + 1, 'Nuevo menú', xapp
    from config_menu where codigo_menu_padre is null and app is not distinct from xapp
$$;

-- ids are bigint so that a string (sent untyped by the stand-in), an int or a long all fit
-- children go with their parent (on delete cascade)
create function config_menu_eliminar(xcodigo_menu bigint) returns void language sql as $$
    delete from config_menu where codigo_menu = xcodigo_menu
$$;

create function config_menu_reubicar(xcodigo_menu bigint, xcodigo_menu_padre bigint, xorden integer) returns void language sql as $$
    update config_menu set orden = orden + 1
    where codigo_menu_padre is not distinct from xcodigo_menu_padre and orden >= xorden and codigo_menu <> xcodigo_menu
      and app is not distinct from (select app from config_menu where codigo_menu = xcodigo_menu);
    update config_menu set codigo_menu_padre = xcodigo_menu_padre, orden = xorden where codigo_menu = xcodigo_menu;
$$;

create function config_menu_leer(xapp text)
returns table ("Codigo_Menu" integer, "Codigo_Menu_Padre" integer, "Orden" integer, "Nombre" text, "App" text) language sql as $$
    select codigo_menu, codigo_menu_padre, orden, nombre, app from config_menu
    where app is not distinct from xapp
    order by codigo_menu_padre nulls first, orden
$$;
