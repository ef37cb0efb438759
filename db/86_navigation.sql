-- The UI's navigation (OBRIVIA.UI's Navigation.cs, core/User/UserInterface.cs) and notices (Notify.cs).
-- config_interfaz: an interface's (sysUser.InterfaceName) two trees by their root nodes: the desktop
--   (codigo_nodo, the client's "osd") and the main bar (codigo_nodo_principal, "msb"), and its skin (76_sys.sql).
-- config_nodos: a node under its parent, in orden; roleid: only that role's users see it (null: all).
--   sentencia_sql: its first children are the sentence's rows (columns Id, Nombre), run on the configuration
--   database (auto SQL nodes). proceso, origen, destino: a process of its area from one object to another.
-- config_noticias: notices, to the users of config_noticias_usuarios; tipo_sys: only to users of that Reference (null: all).

drop table if exists config_noticias_usuarios, config_noticias, config_interfaz, config_nodos;

create table config_nodos (
    codigo_nodo text primary key,
    codigo_nodo_padre text references config_nodos on delete cascade,
    orden int not null default 0,
    nombre text not null,
    url text,
    roleid int,
    sentencia_sql text,
    proceso text,
    origen text,
    destino text
);

create table config_interfaz (
    interfaz text collate ci primary key,
    codigo_nodo text not null,
    codigo_nodo_principal text not null,
    skin text
);

create table config_noticias (
    id_noticia serial primary key,
    titulo text not null,
    texto text,
    tipo_sys text
);

create table config_noticias_usuarios (
    id_noticia int not null references config_noticias on delete cascade,
    codigo_usuario int not null,
    leido boolean not null default false,
    primary key (id_noticia, codigo_usuario)
);

create or replace function config_nodos_menu_proceso(areaid text, source text, target text)
returns table ("CodigoNodo" text, "Nombre" text, "Proceso" text) language sql as $$
    select codigo_nodo, nombre, proceso from config_nodos
    where codigo_nodo_padre = areaid and proceso is not null and origen = source and destino = target
    order by orden
$$;

-- idnoticia null: all the user's notices
create or replace function config_actualizar_leer_msj(idnoticia bigint, codigousuario bigint) returns void language sql as $$
    update config_noticias_usuarios set leido = true
    where codigo_usuario = codigousuario and (idnoticia is null or id_noticia = idnoticia)
$$;

create or replace function config_banner_no_leido(codigousuario bigint, tiposys text) returns table ("NoLeidos" int) language sql as $$
    select count(*)::int from config_noticias_usuarios u join config_noticias n on n.id_noticia = u.id_noticia
    where u.codigo_usuario = codigousuario and not u.leido and (n.tipo_sys is null or n.tipo_sys = tiposys)
$$;
