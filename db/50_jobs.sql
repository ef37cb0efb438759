-- The Quartz job scheduler (OBRIVIA.Processes' QuartzSheduler), on the CORE connection: the job table that
-- JobScheduler.Start loads, the execution log that ProcessJob writes, the functions they call, and
-- the tables of Quartz's clustered ADO job store (prefix QRTZ_, SQL Server's shape: flags are 0/1).

drop table if exists QUARTZ_SCHEDULER_JOBS, LOG_JOBEXCECUTION, QRTZ_FIRED_TRIGGERS, QRTZ_PAUSED_TRIGGER_GRPS,
    QRTZ_SCHEDULER_STATE, QRTZ_LOCKS, QRTZ_SIMPLE_TRIGGERS, QRTZ_SIMPROP_TRIGGERS, QRTZ_CRON_TRIGGERS,
    QRTZ_BLOB_TRIGGERS, QRTZ_TRIGGERS, QRTZ_JOB_DETAILS, QRTZ_CALENDARS cascade;

-- A job: runs process objProcessName (with objprocessparams, a JSON array of {"param", "value"}) on
-- the rows of objObjectName that match objObjectWhere, as user objUser, on the Quartz cron expression
-- objcronexpression; objkey false leaves it out of the scheduler.
create table QUARTZ_SCHEDULER_JOBS (
    objidr text not null,
    objgroup text not null,
    objProcessName text not null,
    objprocessparams text,
    objObjectName text,
    objObjectWhere text,
    objUser text not null,
    objcronexpression text not null,
    objDateTimeStart timestamp not null default localtimestamp,
    objDateTimeEnd timestamp,
    objfireInmediatly boolean not null default false,
    objkey boolean not null default true,
    primary key (objidr, objgroup)
);

create table LOG_JOBEXCECUTION (
    ExecutionId text primary key,
    JobName text not null,
    JobStart timestamp,
    JobEnd timestamp,
    HasError boolean not null default false,
    Message text
);

create or replace function QUARTZ_SCHEDULER__LoadAllJobs() returns setof QUARTZ_SCHEDULER_JOBS language sql as $$
    select * from QUARTZ_SCHEDULER_JOBS where objkey
$$;

create or replace function QUARTZ_SCHEDULER__GetCurrentJobData(objidr text, objgroup text) returns setof QUARTZ_SCHEDULER_JOBS language sql as $$
    select * from QUARTZ_SCHEDULER_JOBS j where j.objidr = $1 and j.objgroup = $2
$$;

-- The start of a run inserts its row; its end (same ExecutionId) sets JobEnd, HasError and Message.
create or replace function PG_LOG_IU_JOBEXCECUTION(executionid text, jobname text, jobstart timestamp, jobend timestamp, haserror boolean, message text)
returns void language sql as $$
    insert into LOG_JOBEXCECUTION (ExecutionId, JobName, JobStart, JobEnd, HasError, Message) values ($1, $2, $3, $4, $5, $6)
    on conflict (ExecutionId) do update set JobEnd = excluded.JobEnd, HasError = excluded.HasError, Message = excluded.Message
$$;

create table QRTZ_JOB_DETAILS (
    SCHED_NAME text not null,
    JOB_NAME text not null,
    JOB_GROUP text not null,
    DESCRIPTION text,
    JOB_CLASS_NAME text not null,
    IS_DURABLE int not null,
    IS_NONCONCURRENT int not null,
    IS_UPDATE_DATA int not null,
    REQUESTS_RECOVERY int not null,
    JOB_DATA bytea,
    primary key (SCHED_NAME, JOB_NAME, JOB_GROUP)
);

create table QRTZ_TRIGGERS (
    SCHED_NAME text not null,
    TRIGGER_NAME text not null,
    TRIGGER_GROUP text not null,
    JOB_NAME text not null,
    JOB_GROUP text not null,
    DESCRIPTION text,
    NEXT_FIRE_TIME bigint,
    PREV_FIRE_TIME bigint,
    PRIORITY int,
    TRIGGER_STATE text not null,
    TRIGGER_TYPE text not null,
    START_TIME bigint not null,
    END_TIME bigint,
    CALENDAR_NAME text,
    MISFIRE_INSTR int,
    JOB_DATA bytea,
    primary key (SCHED_NAME, TRIGGER_NAME, TRIGGER_GROUP),
    foreign key (SCHED_NAME, JOB_NAME, JOB_GROUP) references QRTZ_JOB_DETAILS
);

create table QRTZ_SIMPLE_TRIGGERS (
    SCHED_NAME text not null,
    TRIGGER_NAME text not null,
    TRIGGER_GROUP text not null,
    REPEAT_COUNT bigint not null,
    REPEAT_INTERVAL bigint not null,
    TIMES_TRIGGERED bigint not null,
    primary key (SCHED_NAME, TRIGGER_NAME, TRIGGER_GROUP),
    foreign key (SCHED_NAME, TRIGGER_NAME, TRIGGER_GROUP) references QRTZ_TRIGGERS on delete cascade
);

create table QRTZ_SIMPROP_TRIGGERS (
    SCHED_NAME text not null,
    TRIGGER_NAME text not null,
    TRIGGER_GROUP text not null,
    STR_PROP_1 text,
    STR_PROP_2 text,
    STR_PROP_3 text,
    INT_PROP_1 int,
    INT_PROP_2 int,
    LONG_PROP_1 bigint,
    LONG_PROP_2 bigint,
    DEC_PROP_1 numeric,
    DEC_PROP_2 numeric,
    BOOL_PROP_1 int,
    BOOL_PROP_2 int,
    TIME_ZONE_ID text,
    primary key (SCHED_NAME, TRIGGER_NAME, TRIGGER_GROUP),
    foreign key (SCHED_NAME, TRIGGER_NAME, TRIGGER_GROUP) references QRTZ_TRIGGERS on delete cascade
);

create table QRTZ_CRON_TRIGGERS (
    SCHED_NAME text not null,
    TRIGGER_NAME text not null,
    TRIGGER_GROUP text not null,
    CRON_EXPRESSION text not null,
    TIME_ZONE_ID text,
    primary key (SCHED_NAME, TRIGGER_NAME, TRIGGER_GROUP),
    foreign key (SCHED_NAME, TRIGGER_NAME, TRIGGER_GROUP) references QRTZ_TRIGGERS on delete cascade
);

create table QRTZ_BLOB_TRIGGERS (
    SCHED_NAME text not null,
    TRIGGER_NAME text not null,
    TRIGGER_GROUP text not null,
    BLOB_DATA bytea,
    primary key (SCHED_NAME, TRIGGER_NAME, TRIGGER_GROUP),
    foreign key (SCHED_NAME, TRIGGER_NAME, TRIGGER_GROUP) references QRTZ_TRIGGERS on delete cascade
);

create table QRTZ_CALENDARS (
    SCHED_NAME text not null,
    CALENDAR_NAME text not null,
    CALENDAR bytea not null,
    primary key (SCHED_NAME, CALENDAR_NAME)
);

create table QRTZ_PAUSED_TRIGGER_GRPS (
    SCHED_NAME text not null,
    TRIGGER_GROUP text not null,
    primary key (SCHED_NAME, TRIGGER_GROUP)
);

create table QRTZ_FIRED_TRIGGERS (
    SCHED_NAME text not null,
    ENTRY_ID text not null,
    TRIGGER_NAME text not null,
    TRIGGER_GROUP text not null,
    INSTANCE_NAME text not null,
    FIRED_TIME bigint not null,
    SCHED_TIME bigint not null,
    PRIORITY int not null,
    STATE text not null,
    JOB_NAME text,
    JOB_GROUP text,
    IS_NONCONCURRENT int,
    REQUESTS_RECOVERY int,
    primary key (SCHED_NAME, ENTRY_ID)
);

create table QRTZ_SCHEDULER_STATE (
    SCHED_NAME text not null,
    INSTANCE_NAME text not null,
    LAST_CHECKIN_TIME bigint not null,
    CHECKIN_INTERVAL bigint not null,
    primary key (SCHED_NAME, INSTANCE_NAME)
);

create table QRTZ_LOCKS (
    SCHED_NAME text not null,
    LOCK_NAME text not null,
    primary key (SCHED_NAME, LOCK_NAME)
);

-- The job object and JobScheduler's processes on it (.NET, OBRIVIA.Processes); sysJobs, the jobs as BrireZa's Office
-- and Google configurations switch them: a job's name and whether the scheduler loads it.
create view Jobs as select objidr as JobName, objgroup as JobGroup, objkey as Enabled from QUARTZ_SCHEDULER_JOBS;
delete from sysObject where ObjectName in ('QUARTZ_SCHEDULER_JOBS', 'sysJobs');
insert into sysObject (ObjectName, TableName, KeyFields, ConnStringId, IsCollection) values
    ('QUARTZ_SCHEDULER_JOBS', 'QUARTZ_SCHEDULER_JOBS', 'objidr,objgroup', 'CORE', false),
    ('sysJobs', 'Jobs', 'JobName,JobGroup', 'DataConnectionString', true);

delete from sysProcess where ProcessName in ('QUARTZ_SCHEDULER__InsertJob', 'QUARTZ_SCHEDULER__UpdateJob', 'QUARTZ_SCHEDULER__DeleteJob', 'QUARTZ_SCHEDULER__TriggerJob');
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values
    ('QUARTZ_SCHEDULER__InsertJob', 'OBRIVIA.Processes', 'OBRIVIA.QuartzSheduler.JobScheduler', 'InsertJob'),
    ('QUARTZ_SCHEDULER__UpdateJob', 'OBRIVIA.Processes', 'OBRIVIA.QuartzSheduler.JobScheduler', 'UpdateJob'),
    ('QUARTZ_SCHEDULER__DeleteJob', 'OBRIVIA.Processes', 'OBRIVIA.QuartzSheduler.JobScheduler', 'DeleteJob'),
    ('QUARTZ_SCHEDULER__TriggerJob', 'OBRIVIA.Processes', 'OBRIVIA.QuartzSheduler.JobScheduler', 'TriggerJob');
