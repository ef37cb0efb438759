/*
 * Holds calendar-event data as plain serializable objects. GoogleEvent is the root, and it reaches
 * nested objects and lists for conference details, gadget, reminders, source and attachments.
 * Every property is a bare getter and setter over one private field, with no validation,
 * conversion or defaults of its own. Strings and references therefore start null, numbers start at
 * zero and flags start false until something assigns them. Data only goes in by assignment and
 * comes out by reading, and the one piece of behaviour is GoogleEvent.Clone, which copies an event
 * shallowly.
 */
using System;
using System.Collections.Generic;

namespace OBRIVIA.GoogleResourceTypes
{
    /// <summary>
    /// Runtime serialization walks private fields. Key, and every other type reachable through
    /// these fields, must also be marked serializable, or serializing the whole event graph fails.
    /// </summary>
    [Serializable()]
    public class ConferenceSolution
    {
        /// <summary>
        /// Null until assigned, because nothing in this class creates a Key.
        /// </summary>
        private Key _key;
        private string _name;
        private string _iconUri;

        /// <summary>
        /// Property names are lowercase and spelled like their fields without the underscore. A
        /// serializer that maps by property name would treat a renamed property as a different key.
        /// </summary>
        public Key key
        {
            get { return _key; }
            set { _key = value; }
        }
        public string name
        {
            get { return _name; }
            set { _name = value; }
        }
        public string iconUri
        {
            get { return _iconUri; }
            set { _iconUri = value; }
        }
    }
    [Serializable()]
    public class ConferenceData
    {
        private CreateRequest _createRequest;
        /// <summary>
        /// The list is null until a caller assigns one, so adding items needs a null check first.
        /// The setter keeps the caller's list reference rather than a copy, so later changes to
        /// that list show up here.
        /// </summary>
        private List<EntryPoint> _entryPoints;
        private ConferenceSolution _conferenceSolution;
        private string _conferenceId;
        /// <summary>
        /// Signature and notes are stored as opaque text with no checks.
        /// </summary>
        private string _signature;
        private string _notes;

        public CreateRequest createRequest
        {
            get { return _createRequest; }
            set { _createRequest = value; }
        }
        public List<EntryPoint> entryPoints
        {
            get { return _entryPoints; }
            set { _entryPoints = value; }
        }
        public ConferenceSolution conferenceSolution
        {
            get { return _conferenceSolution; }
            set { _conferenceSolution = value; }
        }
        public string conferenceId
        {
            get { return _conferenceId; }
            set { _conferenceId = value; }
        }
        public string signature
        {
            get { return _signature; }
            set { _signature = value; }
        }
        public string notes
        {
            get { return _notes; }
            set { _notes = value; }
        }
    }

    [Serializable()]
    public class Gadget
    {
        private string _type;
        private string _title;
        private string _link;
        private string _iconLink;
        /// <summary>
        /// Width and height default to 0, and nothing bounds them, so negative or zero sizes are
        /// stored as given.
        /// </summary>
        private int _width;
        private int _height;
        private string _display;


        public string type
        {
            get { return _type; }
            set { _type = value; }
        }
        public string title
        {
            get { return _title; }
            set { _title = value; }
        }
        public string link
        {
            get { return _link; }
            set { _link = value; }
        }
        public string iconLink
        {
            get { return _iconLink; }
            set { _iconLink = value; }
        }
        public int width
        {
            get { return _width; }
            set { _width = value; }
        }
        public int height
        {
            get { return _height; }
            set { _height = value; }
        }
        public string display
        {
            get { return _display; }
            set { _display = value; }
        }
    }
    [Serializable()]
    public class Override
    {
        private string _method;
        /// <summary>
        /// Defaults to 0 and has no range check; any int, including negative ones, is accepted.
        /// </summary>
        private int _minutes;

        public string method
        {
            get { return _method; }
            set { _method = value; }
        }
        public int minutes
        {
            get { return _minutes; }
            set { _minutes = value; }
        }
    }

    [Serializable()]
    public class Reminders
    {
        /// <summary>
        /// Starts false, and nothing ties it to overrides. The class lets useDefault be true while
        /// overrides also holds entries.
        /// </summary>
        private bool _useDefault;
        /// <summary>
        /// Null until assigned, and stored by reference like the other lists here.
        /// </summary>
        private List<Override> _overrides;

        public bool useDefault
        {
            get { return _useDefault; }
            set { _useDefault = value; }
        }

        public List<Override> overrides
        {
            get { return _overrides; }
            set { _overrides = value; }
        }
    }

    [Serializable()]
    public class Source
    {
        private string _url;
        private string _title;

        public string url
        {
            get { return _url; }
            set { _url = value; }
        }
        public string title
        {
            get { return _title; }
            set { _title = value; }
        }
    }
    [Serializable()]
    public class Attachment
    {
        private string _fileUrl;
        private string _title;
        private string _mimeType;
        private string _iconLink;
        private string _fileId;

        public string fileUrl
        {
            get { return _fileUrl; }
            set { _fileUrl = value; }
        }
        public string title
        {
            get { return _title; }
            set { _title = value; }
        }
        public string mimeType
        {
            get { return _mimeType; }
            set { _mimeType = value; }
        }
        public string iconLink
        {
            get { return _iconLink; }
            set { _iconLink = value; }
        }
        public string fileId
        {
            get { return _fileId; }
            set { _fileId = value; }
        }
    }
    [Serializable()]
    public class GoogleEvent
    {
        /// <summary>
        /// Stored as a separate string beside id; the class never links, fills or syncs the two.
        /// </summary>
        private string _IdFlx;
        private string _kind;
        private string _etag;
        private string _id;
        private string _status;
        private string _htmlLink;
        /// <summary>
        /// Created and updated are kept as text with no parsing, so a malformed timestamp is stored
        /// without any error.
        /// </summary>
        private string _created;
        private string _updated;
        private string _summary;
        private string _description;
        private string _location;
        private string _colorId;
        private Creator _creator;
        private Organizer _organizer;
        private StartEvent _start;
        private EndEvent _end;
        /// <summary>
        /// Like every bool flag in this class, this reads false on a new instance until it is set.
        /// </summary>
        private bool _endTimeUnspecified;
        /// <summary>
        /// Recurrence rules are held as raw strings. The list is null by default and stored by
        /// reference.
        /// </summary>
        private List<string> _recurrence;
        private string _recurringEventId;
        private OriginalStartTime _originalStartTime;
        private string _transparency;
        private string _visibility;
        private string _iCalUID;
        /// <summary>
        /// Defaults to 0 and is never incremented by this class; it changes only by assignment.
        /// </summary>
        private int _sequence;
        private List<Attendee> _attendees;
        private bool _attendeesOmitted;
        private string _hangoutLink;
        private ConferenceData _conferenceData;
        private Gadget _gadget;
        private bool _anyoneCanAddSelf;
        private bool _guestsCanInviteOthers;
        private bool _guestsCanModify;
        private bool _guestsCanSeeOtherGuests;
        private bool _privateCopy;
        private bool _locked;
        private Reminders _reminders;
        private Source _source;
        private List<Attachment> _attachments;
        private string _eventType;

        public string IdFlx
        {
            get { return _IdFlx; }
            set { _IdFlx = value; }
        }
        public string kind
        {
            get { return _kind; }
            set { _kind = value; }
        }
        public string etag
        {
            get { return _etag; }
            set { _etag = value; }
        }
        public string id
        {
            get { return _id; }
            set { _id = value; }
        }
        public string status
        {
            get { return _status; }
            set { _status = value; }
        }
        public string htmlLink
        {
            get { return _htmlLink; }
            set { _htmlLink = value; }
        }
        public string created
        {
            get { return _created; }
            set { _created = value; }
        }
        public string updated
        {
            get { return _updated; }
            set { _updated = value; }
        }
        public string summary
        {
            get { return _summary; }
            set { _summary = value; }
        }
        public string description
        {
            get { return _description; }
            set { _description = value; }
        }
        public string location
        {
            get { return _location; }
            set { _location = value; }
        }
        public string colorId
        {
            get { return _colorId; }
            set { _colorId = value; }
        }
        public Creator creator
        {
            get { return _creator; }
            set { _creator = value; }
        }
        public Organizer organizer
        {
            get { return _organizer; }
            set { _organizer = value; }
        }
        public StartEvent start
        {
            get { return _start; }
            set { _start = value; }
        }
        public EndEvent end
        {
            get { return _end; }
            set { _end = value; }
        }
        public bool endTimeUnspecified
        {
            get { return _endTimeUnspecified; }
            set { _endTimeUnspecified = value; }
        }
        public List<string> recurrence
        {
            get { return _recurrence; }
            set { _recurrence = value; }
        }
        public string recurringEventId
        {
            get { return _recurringEventId; }
            set { _recurringEventId = value; }
        }
        public OriginalStartTime originalStartTime
        {
            get { return _originalStartTime; }
            set { _originalStartTime = value; }
        }
        public string transparency
        {
            get { return _transparency; }
            set { _transparency = value; }
        }
        public string visibility
        {
            get { return _visibility; }
            set { _visibility = value; }
        }
        public string iCalUID
        {
            get { return _iCalUID; }
            set { _iCalUID = value; }
        }
        public int sequence
        {
            get { return _sequence; }
            set { _sequence = value; }
        }
        public List<Attendee> attendees
        {
            get { return _attendees; }
            set { _attendees = value; }
        }
        public bool attendeesOmitted
        {
            get { return _attendeesOmitted; }
            set { _attendeesOmitted = value; }
        }
        public string hangoutLink
        {
            get { return _hangoutLink; }
            set { _hangoutLink = value; }
        }
        public ConferenceData conferenceData
        {
            get { return _conferenceData; }
            set { _conferenceData = value; }
        }
        public Gadget gadget
        {
            get { return _gadget; }
            set { _gadget = value; }
        }
        public bool anyoneCanAddSelf
        {
            get { return _anyoneCanAddSelf; }
            set { _anyoneCanAddSelf = value; }
        }
        public bool guestsCanInviteOthers
        {
            get { return _guestsCanInviteOthers; }
            set { _guestsCanInviteOthers = value; }
        }
        public bool guestsCanModify
        {
            get { return _guestsCanModify; }
            set { _guestsCanModify = value; }
        }
        public bool guestsCanSeeOtherGuests
        {
            get { return _guestsCanSeeOtherGuests; }
            set { _guestsCanSeeOtherGuests = value; }
        }
        public bool privateCopy
        {
            get { return _privateCopy; }
            set { _privateCopy = value; }
        }
        public bool locked
        {
            get { return _locked; }
            set { _locked = value; }
        }
        public Reminders reminders
        {
            get { return _reminders; }
            set { _reminders = value; }
        }
        public Source source
        {
            get { return _source; }
            set { _source = value; }
        }
        public List<Attachment> attachments
        {
            get { return _attachments; }
            set { _attachments = value; }
        }
        public string eventType
        {
            get { return _eventType; }
            set { _eventType = value; }
        }
        /// <summary>
        /// MemberwiseClone copies each field value once. Strings, ints and bools end up independent
        /// because strings are immutable. Lists and nested objects such as start, attendees and
        /// reminders stay the same instances in both events. For example, adding an Attendee to
        /// clone.attendees also adds it to the original's list. Assigning a new list to
        /// clone.attendees leaves the original untouched. If a list was null, both events hold
        /// null.
        /// </summary>
        public GoogleEvent Clone()
        {
            return (GoogleEvent)this.MemberwiseClone();
        }
    }
}
