-- OBRIVIA.UI Sys's tables. The UI's skins (SetSkinCacheVars, SaveSkinCacheVars): each skin's variables and their values, and the
-- skin of each interface (config_interfaz.skin, 86_navigation.sql); the application keeps the skins in memory, a save writes
-- the values back. A list property's extra join conditions (sysObjectProperty.WhereSentence: "ListColumn=TableColumn|...",
-- getSqlFromProps).

drop table if exists sysSkinVariable;

create table sysSkinVariable (
    SkinId text collate ci not null,
    VarName text collate ci not null,
    VarValue text,
    primary key (SkinId, VarName)
);

alter table sysObjectProperty add column if not exists WhereSentence text;
