-- The UI's schedulers (OBRIVIA.UI Scheduler.cs): a module shows the scheduler named in sysModule.SchedulerName.
-- CRM_SCHEDULERS_CONFIG: one row per object a scheduler shows (SCHEDULER_NAME_EDIT = the scheduler's name,
--   FILTER_SCHEDULER = the row's own name), its views and its events' fields (FILTER_OBJECT_EDIT's columns).

alter table sysModule add column if not exists SchedulerName text;

drop table if exists CRM_SCHEDULERS_CONFIG;
create table CRM_SCHEDULERS_CONFIG (
    FILTER_SCHEDULER text collate ci primary key,
    SCHEDULER_NAME_EDIT text not null,
    SC_DESCRIPTION text,
    STR_ACTIVE_MODE_EDIT text, STR_MONTH_MODE_EDIT text, STR_AGENDA_MODE_EDIT text, STR_AGENDADAY_MODE_EDIT text, STR_LIST_MODE_EDIT text,
    SELECT_VALUE_EDIT text, SELECT_DISPLAY_EDIT text, SELECT_FILTER_EDIT text,
    TEMPLATE_HTML_EDIT text,
    FILTER_OBJECT_EDIT text not null, FILTER_VIEW_EDIT text,
    MAX_TIME_EDIT text, MIN_TIME_EDIT text,
    EVENT_CLICK_EDIT text, WINDOW_EVENT_CLICK_JS_EDIT text, WINDOW_DAY_CLICK_JS_EDIT text,
    FILTER_TOKEN_EDIT text,
    BOOL_ALL_DAYS_SLOT_EDIT text, TIME_SLOT_EDIT text,
    EVENT_CLICK_PAGE_TYPE_EDIT text, EVENT_CLICK_PAGE_TARGET_EDIT text,
    REDIRECT_EVENTS_EDIT boolean not null default false, LIMIT_EVENT_RESIZE_EDIT boolean not null default false, LIMIT_EVENT_DRAG_EDIT boolean not null default false,
    SELECT_START_DATE_EDIT text not null, SELECT_END_DATE_EDIT text,
    SELECT_START_TIME_EDIT text, SELECT_END_TIME_EDIT text,
    SELECT_DURATION_EDIT text, SELECT_COLOR_EDIT text,
    SELECT_TEXT_COLOR_EDIT text, SELECT_ALL_DAY_EDIT text
);

delete from sysObject where ObjectName = 'CRM_SCHEDULERS_CONFIG';
insert into sysObject (ObjectName, TableName, KeyFields, ConnStringId) values ('CRM_SCHEDULERS_CONFIG', 'CRM_SCHEDULERS_CONFIG', 'FILTER_SCHEDULER', 'ConfConnectionString');
