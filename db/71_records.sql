-- Searches, filters and saved searches of the lists (OBRIVIA.Filtering, List.cs, Kanban.cs).
-- A search: a flxFilter_Searches row (its id, the object it filters, its own condition in AppliesTo, where
--   @UserId stands for the user) and its properties in flxFilter_SearchProperties (the object and property
--   a value is given for, compared by Operator: =, like, in (values separated by |), <, <=, >, >=).
-- The global search: a flxFilter_SearchCriteria row per object (the fields, separated by commas, that the
--   text is looked for in), ordered and checked per user in flxFilter_UserSearchCriteria.
-- A saved search: a user's values of a search (flxGridSearch), generic ones seen by every user.

create table flxFilter_Searches (
    flxFilter_Searches_Id text collate ci primary key,
    flxFilter_Searches_Name text,
    flxFilter_Searches_ObjectName text collate ci not null,
    flxFilter_Searches_AppliesTo text
);

create view flxv_search as
    select flxFilter_Searches_Id as searchid, flxFilter_Searches_Name as searchname,
           flxFilter_Searches_ObjectName as objectname, flxFilter_Searches_AppliesTo as searchapplyto
    from flxFilter_Searches;

create table flxFilter_SearchProperties (
    SearchId text collate ci not null references flxFilter_Searches on delete cascade,
    ObjectName text collate ci,
    PropertyName text collate ci not null,
    Operator text not null default '=',
    PropertyOrder int not null default 0,
    primary key (SearchId, PropertyName)
);

create table flxFilter_SearchCriteria (
    SearchId text collate ci primary key,
    ObjectName text collate ci not null,
    Description text,
    SearchFields text not null,
    Ord int not null default 0
);

create table flxFilter_UserSearchCriteria (
    UserId text not null,
    SearchId text collate ci not null references flxFilter_SearchCriteria on delete cascade,
    Ord int,
    Checked boolean,
    primary key (UserId, SearchId)
);

-- Joins added to an object's table where the UI builds a query over it ({0}: the table's name).
create table sysObjectJoin (
    ObjectName text collate ci not null,
    JoinOrder int not null default 0,
    JoinText text not null,
    primary key (ObjectName, JoinOrder)
);

create table flxGridSearch (
    GridSearchId serial primary key,
    SearchId text collate ci not null references flxFilter_Searches on delete cascade,
    ObjectName text collate ci not null,
    UserId text not null,
    GridSearchName text not null,
    GridSearchValues text,
    IsGeneric boolean not null default false
);

create function _flx_gridsearch_get_forobject(objectname text, userid text)
returns table (gridsearchid integer, searchid text, gridsearchname text, gridsearchvalues text, isgeneric boolean) language sql as $$
    select g.GridSearchId, g.SearchId::text, g.GridSearchName, g.GridSearchValues, g.IsGeneric from flxGridSearch g
    where g.ObjectName = _flx_gridsearch_get_forobject.objectname
      and (g.UserId = _flx_gridsearch_get_forobject.userid or g.IsGeneric)
    order by g.GridSearchName
$$;
