/*
 * Holds calendar-style event parts as plain serializable property bags: people (Creator,
 * Organizer, Attendee), times (StartEvent, EndEvent, OriginalStartTime), and conference data
 * (CreateRequest with its ConferenceSolutionKey and Status, EntryPoint, Key). Every property only
 * stores and returns its backing field, with no validation, parsing or defaults beyond those of
 * the .NET type, so a string stays null, a bool false and an int 0 until set. None of these
 * classes calls another; the only link between them is CreateRequest holding references to a
 * ConferenceSolutionKey and a Status.
 */
using System;

namespace OBRIVIA.GoogleResourceTypes
{
    /// <summary>
    /// Creator and Organizer have the same four members but are separate types, so a value of one
    /// cannot be assigned to the other; moving data between them means copying each property.
    /// </summary>
    [Serializable]
    public class Creator
    {
        string _id;
        string _email;
        string _displayName;
        /// <summary>
        /// _self is a plain bool, so a value never set and an explicit false read the same.
        /// </summary>
        bool _self;

        public string id
        {
            get { return _id; }
            set { _id = value; }
        }

        public string email
        {
            get { return _email; }
            set { _email = value; }
        }

        public string displayName
        {
            get { return _displayName; }
            set { _displayName = value; }
        }

        public bool self
        {
            get { return _self; }
            set { _self = value; }
        }
    }

    [Serializable]
    public class Organizer
    {
        string _id;
        string _email;
        string _displayName;
        bool _self;

        public string id
        {
            get { return _id; }
            set { _id = value; }
        }

        public string email
        {
            get { return _email; }
            set { _email = value; }
        }

        public string displayName
        {
            get { return _displayName; }
            set { _displayName = value; }
        }

        public bool self
        {
            get { return _self; }
            set { _self = value; }
        }
    }

    /// <summary>
    /// StartEvent, EndEvent and OriginalStartTime share one shape; date and dateTime are both kept
    /// as raw strings, so nothing here parses them, checks their format, or stops both or neither
    /// from being set.
    /// </summary>
    [Serializable]
    public class StartEvent
    {
        string _date;
        string _dateTime;
        string _timeZone;

        public string date
        {
            get { return _date; }
            set { _date = value; }
        }

        public string dateTime
        {
            get { return _dateTime; }
            set { _dateTime = value; }
        }

        public string timeZone
        {
            get { return _timeZone; }
            set { _timeZone = value; }
        }
    }

    [Serializable]
    public class EndEvent
    {
        string _date;
        string _dateTime;
        string _timeZone;

        public string date
        {
            get { return _date; }
            set { _date = value; }
        }

        public string dateTime
        {
            get { return _dateTime; }
            set { _dateTime = value; }
        }

        public string timeZone
        {
            get { return _timeZone; }
            set { _timeZone = value; }
        }
    }

    [Serializable]
    public class OriginalStartTime
    {
        string _date;
        string _dateTime;
        string _timeZone;

        public string date
        {
            get { return _date; }
            set { _date = value; }
        }

        public string dateTime
        {
            get { return _dateTime; }
            set { _dateTime = value; }
        }

        public string timeZone
        {
            get { return _timeZone; }
            set { _timeZone = value; }
        }
    }

    /// <summary>
    /// Attendee adds flags and a response to the person fields of Creator; the four bools read
    /// false and additionalGuests reads 0 until set, which cannot be told apart from an explicit
    /// false or zero.
    /// </summary>
    [Serializable]
    public class Attendee
    {
        string _id;
        string _email;
        string _displayName;
        bool _organizer;
        bool _self;
        bool _resource;
        bool _optional;
        /// <summary>
        /// _responseStatus is free text; no set of allowed values is enforced here.
        /// </summary>
        string _responseStatus;
        string _comment;
        /// <summary>
        /// _additionalGuests accepts any int, negatives included.
        /// </summary>
        int _additionalGuests;

        public string id
        {
            get { return _id; }
            set { _id = value; }
        }

        public string email
        {
            get { return _email; }
            set { _email = value; }
        }

        public string displayName
        {
            get { return _displayName; }
            set { _displayName = value; }
        }

        public bool organizer
        {
            get { return _organizer; }
            set { _organizer = value; }
        }

        public bool self
        {
            get { return _self; }
            set { _self = value; }
        }

        public bool resource
        {
            get { return _resource; }
            set { _resource = value; }
        }

        public bool optional
        {
            get { return _optional; }
            set { _optional = value; }
        }

        public string responseStatus
        {
            get { return _responseStatus; }
            set { _responseStatus = value; }
        }

        public string comment
        {
            get { return _comment; }
            set { _comment = value; }
        }

        public int additionalGuests
        {
            get { return _additionalGuests; }
            set { _additionalGuests = value; }
        }
    }

    [Serializable]
    public class ConferenceSolutionKey
    {
        string _type;

        public string type
        {
            get { return _type; }
            set { _type = value; }
        }
    }

    [Serializable]
    public class Status
    {
        string _statusCode;

        public string statusCode
        {
            get { return _statusCode; }
            set { _statusCode = value; }
        }

    }

    /// <summary>
    /// CreateRequest starts with both nested objects null, so a caller must create
    /// ConferenceSolutionKey and Status before reading conferenceSolutionKey.type or
    /// status.statusCode, or those reads throw a NullReferenceException.
    /// </summary>
    [Serializable]
    public class CreateRequest
    {
        string _requestId;
        ConferenceSolutionKey _conferenceSolutionKey;
        Status _status;

        public string requestId 
        {
            get { return _requestId; }
            set { _requestId = value; }
        }

        public ConferenceSolutionKey conferenceSolutionKey 
        {
            get { return _conferenceSolutionKey; }
            set { _conferenceSolutionKey = value; }
        }

        public Status status 
        {
            get { return _status; }
            set { _status = value; }
        }
    }

    /// <summary>
    /// EntryPoint keeps every field, pin and password included, as a plain string, and uri is
    /// stored as given without checking that it parses as a URI.
    /// </summary>
    [Serializable]
    public class EntryPoint
    {
        string _entryPointType;
        string _uri;
        string _label;
        string _pin;
        string _accessCode;
        string _meetingCode;
        string _passcode;
        string _password;

        public string entryPointType
        {
            get { return _entryPointType; }
            set { _entryPointType = value; }
        }

        public string uri
        {
            get { return _uri; }
            set { _uri = value; }
        }

        public string label
        {
            get { return _label; }
            set { _label = value; }
        }

        public string pin
        {
            get { return _pin; }
            set { _pin = value; }
        }

        public string accessCode
        {
            get { return _accessCode; }
            set { _accessCode = value; }
        }

        public string meetingCode
        {
            get { return _meetingCode; }
            set { _meetingCode = value; }
        }

        public string passcode
        {
            get { return _passcode; }
            set { _passcode = value; }
        }

        public string password
        {
            get { return _password; }
            set { _password = value; }
        }
    }

    /// <summary>
    /// Key has the same single type member as ConferenceSolutionKey but is a separate, unrelated
    /// type.
    /// </summary>
    [Serializable]
    public class Key
    {
        string _type;

        public string type
        {
            get { return _type; }
            set { _type = value; }
        }
    }
}
