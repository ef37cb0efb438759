-- A record's documents and chatter (002 FileBrowser, DocumentManager, Chatter, ImageManager, ImageRecognitionManager).
-- FileBrowser: a module whose Path is the folder it browses, application-relative ('~/...', under the
-- documents folder ~/Documents), with {Column} values of the module's object ('#object#' and '#where#': the caller's).
alter table sysModule add column if not exists Path text;

delete from sysModule where ModuleName = 'crm_Oportunidad_Ficheros';
insert into sysModule (ModuleName, ObjectName, ObjectFilter, Path) values ('crm_Oportunidad_Ficheros', '#object#', '#where#', '~/Oportunidades/{IdOportunidad}');
