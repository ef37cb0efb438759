/*
 * Defines serializable property bags for calendar and meeting data: Location with its address and
 * OutlookGeoCoordinates, OnlineMeetingInfo with a list of Phone entries, Recipient,
 * PatternedRecurrence built from RecurrencePattern and RecurrenceRange, and ResponseStatus. Every
 * property just stores and returns its backing field; nothing validates, converts or fills in
 * values, so nested objects and lists start null and numbers start at zero. The classes reference
 * each other only by composition, and none has behavior beyond its properties.
 */
using System;
using System.Collections.Generic;

namespace OBRIVIA.OfficeResourceTypes
{
    /// <summary>
    /// Location's address and coordinates start null, so a caller reading coordinates.latitude must
    /// first check or create the nested object.
    /// </summary>
    [Serializable]
    public class Location
    {
        PhysicalAddress _address;
        OutlookGeoCoordinates _coordinates;
        string _displayName;
        string _locationEmailAddress;
        string _locationUri;
        string _locationType;
        string _uniqueId;
        string _uniqueIdType;

        public PhysicalAddress address
        {
            get { return _address; }
            set { _address = value; }
        }

        public OutlookGeoCoordinates coordinates
        {
            get { return _coordinates; }
            set { _coordinates = value; }
        }

        public string displayName
        {
            get { return _displayName; }
            set { _displayName = value; }
        }

        public string locationEmailAddress
        {
            get { return _locationEmailAddress; }
            set { _locationEmailAddress = value; }
        }

        public string locationUri
        {
            get { return _locationUri; }
            set { _locationUri = value; }
        }

        public string locationType 
        {
            get { return _locationType; }
            set { _locationType = value; }
        }

        public string uniqueId 
        {
            get { return _uniqueId; }
            set { _uniqueId = value; }
        }

        public string uniqueIdType 
        {
            get { return _uniqueIdType; }
            set { _uniqueIdType = value; }
        }

        /// <summary>
        /// The explicit empty constructor keeps a public parameterless constructor available even
        /// if other constructors are added; it sets nothing, so every field keeps its default.
        /// </summary>
        public Location()
        {

        }
        
    }

    [Serializable]
    public class OutlookGeoCoordinates
    {
        /// <summary>
        /// All five coordinates are doubles that default to 0, so an unset latitude or longitude
        /// reads as 0 rather than as missing, and no range is checked.
        /// </summary>
        double _accuracy;
        double _altitude;
        double _altitudeAccuracy;
        double _latitude;
        double _longitude;


        public double accuracy
        {
            get { return _accuracy; }
            set { _accuracy = value; }
        }

        public double altitude
        {
            get { return _altitude; }
            set { _altitude = value; }
        }

        public double altitudeAccuracy
        {
            get { return _altitudeAccuracy; }
            set { _altitudeAccuracy = value; }
        }

        public double latitude
        {
            get { return _latitude; }
            set { _latitude = value; }
        }

        public double longitude
        {
            get { return _longitude; }
            set { _longitude = value; }
        }
    }

    [Serializable]
    public class OnlineMeetingInfo
    {
        /// <summary>
        /// The property is named as the calendar service's field, "conferenceId", since a by-name
        /// serializer maps only a remote field with exactly this spelling.
        /// </summary>
        string _conferenceId;
        string _joinUrl;
        /// <summary>
        /// _phones starts null, not empty, so code that loops over phones must allow for null.
        /// </summary>
        List<Phone> _phones;
        string _quickDial;
        /// <summary>
        /// tollFreeNumbers is held as one string, unlike phones, which is a list of Phone.
        /// </summary>
        string _tollFreeNumbers;
        string _tollNumber;

        public string conferenceId
        {
            get { return _conferenceId; }
            set { _conferenceId = value; }
        }

        public string joinUrl
        {
            get { return _joinUrl; }
            set { _joinUrl = value; }
        }

        public List<Phone> phones
        {
            get { return _phones; }
            set { _phones = value; }
        }

        public string quickDial
        {
            get { return _quickDial; }
            set { _quickDial = value; }
        }

        public string tollFreeNumbers
        {
            get { return _tollFreeNumbers; }
            set { _tollFreeNumbers = value; }
        }

        public string tollNumber
        {
            get { return _tollNumber; }
            set { _tollNumber = value; }
        }
    }

    [Serializable]
    public class Phone
    {
        string _number;
        string _type;

        public string number
        {
            get { return _number; }
            set { _number = value; }
        }

        public string type
        {
            get { return _type; }
            set { _type = value; }
        }
    }

    [Serializable]
    public class Recipient
    {
        /// <summary>
        /// Recipient only wraps an EmailAddress, and emailAddress is null until set.
        /// </summary>
        EmailAddress _emailAddress;

        public EmailAddress emailAddress
        {
            get { return _emailAddress; }
            set { _emailAddress = value; }
        }
    }

    /// <summary>
    /// pattern and range both start null, so readers must check each before using it.
    /// </summary>
    [Serializable]
    public class PatternedRecurrence
    {
        RecurrencePattern _pattern;
        RecurrenceRange _range;

        public RecurrencePattern pattern
        {
            get { return _pattern; }
            set { _pattern = value; }
        }

        public RecurrenceRange range
        {
            get { return _range; }
            set { _range = value; }
        }
    }

    [Serializable]
    public class RecurrencePattern
    {
        int _dayOfMonth;
        /// <summary>
        /// _daysOfWeek uses System.DayOfWeek and starts null, while _firstDayOfWeek reads
        /// DayOfWeek.Sunday, the enum's zero value, when never set.
        /// </summary>
        List<DayOfWeek> _daysOfWeek;
        DayOfWeek _firstDayOfWeek;
        /// <summary>
        /// _index and _type are free strings; the int fields dayOfMonth, interval and month default
        /// to 0 and are not range-checked, so a month of 13 is stored as given.
        /// </summary>
        string _index;
        int _interval;
        int _month;
        string _type;

        public int dayOfMonth
        {
            get { return _dayOfMonth; }
            set { _dayOfMonth = value; }
        }

        public List<DayOfWeek> daysOfWeek
        {
            get { return _daysOfWeek; }
            set { _daysOfWeek = value; }
        }

        public DayOfWeek firstDayOfWeek
        {
            get { return _firstDayOfWeek; }
            set { _firstDayOfWeek = value; }
        }

        public string index
        {
            get { return _index; }
            set { _index = value; }
        }

        public int interval
        {
            get { return _interval; }
            set { _interval = value; }
        }

        public int month
        {
            get { return _month; }
            set { _month = value; }
        }

        public string type
        {
            get { return _type; }
            set { _type = value; }
        }
    }

    [Serializable]
    public class RecurrenceRange
    {
        /// <summary>
        /// _endDate and _startDate are non-nullable DateTime, so an unset date reads as
        /// DateTime.MinValue and cannot be told apart from a stored minimum date;
        /// _numberOfOccurrences likewise reads 0 when unset.
        /// </summary>
        DateTime _endDate;
        int _numberOfOccurrences;
        string _recurrenceTimeZone;
        DateTime _startDate;
        string _type;

        public DateTime endDate
        {
            get { return _endDate; }
            set { _endDate = value; }
        }

        public int numberOfOccurrences
        {
            get { return _numberOfOccurrences; }
            set { _numberOfOccurrences = value; }
        }

        public string recurrenceTimeZone
        {
            get { return _recurrenceTimeZone; }
            set { _recurrenceTimeZone = value; }
        }

        public DateTime startDate 
        {
            get { return _startDate; }
            set { _startDate = value; }
        }

        public string type
        {
            get { return _type; }
            set { _type = value; }
        }
    }

    [Serializable]
    public class ResponseStatus
    {
        string _response;
        /// <summary>
        /// _time is a nullable DateTimeOffset, so unlike the dates in RecurrenceRange an absent
        /// time is null, and the offset from UTC is kept with the value.
        /// </summary>
        DateTimeOffset? _time;

        public string response
        {
            get { return _response; }
            set { _response = value; }
        }

        public DateTimeOffset? time
        {
            get { return _time; }
            set { _time = value; }
        }
    }
}
