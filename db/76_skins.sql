-- The UI's skins (002 Sys: SetSkinCacheVars, SaveSkinCacheVars): each skin's variables and their values, and the skin
-- of each interface (config_interfaz.skin, 86_navigation.sql). The application keeps the skins in memory; a save writes the values back.

drop table if exists sysSkinVariable;

create table sysSkinVariable (
    SkinId text collate ci not null,
    VarName text collate ci not null,
    VarValue text,
    primary key (SkinId, VarName)
);
