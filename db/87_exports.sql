-- iCalendar and vCard exports (OBRIVIA.Processes' Vcalendar and VCard): the calendar events whose
-- rows Envia_Vcalendar mails as invitations, and the two mailing processes (parameter email: the attendee).

drop table if exists sysCalendarEvent cascade;
create table sysCalendarEvent (
    EventId serial primary key,
    StartDate timestamp,
    EndDate timestamp,
    Name text,
    Organizer text,
    OrganizerEmail text,
    Summary text,
    Subject text,
    guid text
);

delete from sysObject where ObjectName = 'sysCalendarEvent';
insert into sysObject (ObjectName, TableName, KeyFields, IdentityField) values ('sysCalendarEvent', 'sysCalendarEvent', 'EventId', 'EventId');

delete from sysProcess where ProcessName in ('sysSendVcalendar', 'sysSendVcard');
insert into sysProcess (ProcessName, AssemblyName, ClassName, MethodName) values
    ('sysSendVcalendar', 'OBRIVIA.Processes', 'OBRIVIA.Vcalendar', 'Envia_Vcalendar'),
    ('sysSendVcard', 'OBRIVIA.Processes', 'OBRIVIA.VCard', 'Envia_Vcard');
insert into sysProcessParam (ProcessName, ParamName) values ('sysSendVcalendar', 'email'), ('sysSendVcard', 'email');
