/*
 * Plain data holders for contact records. Each class keeps private backing fields behind public
 * get/set properties, with no validation, logic or calls between them, so any string, null or
 * number passes through unchanged. GoogleContact groups per-kind lists of the small value classes,
 * and the request classes wrap it for creating contacts, for updates keyed by string, and for
 * lists of resource names. OldGoogleContact, StructuredPostalAddress and where form a separate
 * flat shape with one or two slots per kind, yet share Organization and PhoneNumber with
 * GoogleContact. Every class is marked Serializable, and reference members stay null until a
 * caller assigns them.
 */
using System;
using System.Collections.Generic;

namespace OBRIVIA.GoogleResourceTypes
{
    /// <summary>
    /// One postal address split into named parts plus a ready-made formattedAddress. Nothing keeps
    /// formattedAddress in step with the parts, so a caller that changes street or city must
    /// rebuild it if the two are to match.
    /// </summary>
    [Serializable()]
    public class StructuredPostalAddress
    {
        /// <summary>
        /// Runtime formatters for Serializable types store these private fields by their names.
        /// Renaming one changes the serialized form even though the public property keeps its name.
        /// </summary>
        string _mailClass;
        string _rel;
        string _usage;
        /// <summary>
        /// _primary is a bool, so it reads false when never set. A false here cannot tell "not
        /// primary" apart from "not supplied".
        /// </summary>
        bool _primary;
        string _label;

        /// <summary>
        /// The address parts below are independent strings. Any of them may be null when no value
        /// was assigned, so readers should check each one before use.
        /// </summary>
        string _agent;
        string _housename;
        string _street;
        string _pobox;
        string _neighborhood;
        string _city;
        string _subregion;
        string _region;
        string _postcode;
        string _country;
        string _formattedAddress;

        public string mailClass
        {
            get { return this._mailClass; }
            set { _mailClass = value; }
        }



        public string rel
        {
            get { return this._rel; }
            set { _rel = value; }
        }



        public string usage
        {
            get { return this._usage; }
            set { _usage = value; }
        }


        public bool primary
        {
            get { return this._primary; }
            set { _primary = value; }
        }


        public string label
        {
            get { return this._label; }
            set { _label = value; }
        }


        public string agent
        {
            get { return this._agent; }
            set { _agent = value; }
        }



        public string housename
        {
            get { return this._housename; }
            set { _housename = value; }
        }



        public string street
        {
            get { return this._street; }
            set { _street = value; }
        }


        public string pobox
        {
            get { return this._pobox; }
            set { _pobox = value; }
        }


        public string neighborhood
        {
            get { return this._neighborhood; }
            set { _neighborhood = value; }
        }


        public string city
        {
            get { return this._city; }
            set { _city = value; }
        }


        public string subregion
        {
            get { return this._subregion; }
            set { _subregion = value; }
        }



        public string region
        {
            get { return this._region; }
            set { _region = value; }
        }



        public string postcode
        {
            get { return this._postcode; }
            set { _postcode = value; }
        }


        public string country
        {
            get { return this._country; }
            set { _country = value; }
        }



        public string formattedAddress
        {
            get { return this._formattedAddress; }
            set { _formattedAddress = value; }
        }

    }
    /// <summary>
    /// Holds a label, a rel and a free-text valueString. The lowercase class name is also used as a
    /// property name in OldGoogleContact, which C# allows because a member may share its name with
    /// its type.
    /// </summary>
    [Serializable()]
    public class where
    {
        string _label;
        string _rel;
        string _valueString;

        public string label
        {
            get { return this._label; }
            set { _label = value; }
        }

        public string rel
        {
            get { return this._rel; }
            set { _rel = value; }
        }

        public string valueString
        {
            get { return this._valueString; }
            set { _valueString = value; }
        }
    }

    /// <summary>
    /// Flat contact shape with at most two emails and two phone numbers as separate fields rather
    /// than lists, so a third value has no slot. It reuses PhoneNumber and Organization from this
    /// file, so edits to those classes change this shape too.
    /// </summary>
    [Serializable()]
    public class OldGoogleContact
    {
        string _id;
        /// <summary>
        /// idFlx is held beside id as a separate string. Nothing here links the two, so setting one
        /// leaves the other unchanged.
        /// </summary>
        string _idFlx;
        Category _category;
        string _content;
        string _link;
        string _title;

        EmailContact _email1;
        EmailContact _email2;
        ExtendedProperty _extendedProperty;
        /// <summary>
        /// _deleted defaults to false, so an object built without setting it reads as not deleted.
        /// </summary>
        bool _deleted;
        Im _im;
        Name _name;
        Organization _organization;
        PhoneNumber _phoneNumber1;
        PhoneNumber _phoneNumber2;
        StructuredPostalAddress _structuredPostalAddress;
        where _where;

        public string id
        {
            get { return this._id; }
            set { _id = value; }
        }

        public string idFlx
        {
            get { return this._idFlx; }
            set { _idFlx = value; }
        }

        public Category category
        {
            get { return this._category; }
            set { _category = value; }
        }

        public string content
        {
            get { return this._content; }
            set { _content = value; }
        }

        public string link
        {
            get { return this._link; }
            set { _link = value; }
        }

        public string title
        {
            get { return this._title; }
            set { _title = value; }
        }

        public EmailContact email1
        {
            get { return this._email1; }
            set { _email1 = value; }
        }

        public EmailContact email2
        {
            get { return this._email2; }
            set { _email2 = value; }
        }

        public ExtendedProperty extendedProperty
        {
            get { return this._extendedProperty; }
            set { _extendedProperty = value; }
        }

        public bool deleted
        {
            get { return this._deleted; }
            set { _deleted = value; }
        }

        public Im im
        {
            get { return this._im; }
            set { _im = value; }
        }

        public Name name
        {
            get { return this._name; }
            set { _name = value; }
        }

        public Organization organization
        {
            get { return this._organization; }
            set { _organization = value; }
        }

        public PhoneNumber phoneNumber1
        {
            get { return this._phoneNumber1; }
            set { _phoneNumber1 = value; }
        }

        public PhoneNumber phoneNumber2
        {
            get { return this._phoneNumber2; }
            set { _phoneNumber2 = value; }
        }

        public StructuredPostalAddress structuredPostalAddress
        {
            get { return this._structuredPostalAddress; }
            set { _structuredPostalAddress = value; }
        }

        public where where
        {
            get { return this._where; }
            set { _where = value; }
        }
    }
    /// <summary>
    /// Contact shape in which every repeated kind is a List. The lists start null, not empty, so
    /// code that iterates them must check for null or assign a new list first. Every member type
    /// declared in this file is Serializable, as the runtime formatters require of each object in
    /// the graph.
    /// </summary>
    [Serializable()]
    public class GoogleContact
    {
        string _id;
        string _idFlx;
        /// <summary>
        /// etag is kept as an opaque string and is never compared or changed here. Whatever was
        /// last assigned goes out again when the object is serialized.
        /// </summary>
        string _etag;
        List<Addresses> _addresses;
        List<Biography> _biographies;
        List<Birthday> _birthdays;
        List<EmailAddress> _emailAddresses;
        List<Gender> _genders;
        /// <summary>
        /// _names uses ContactName rather than the Name type that OldGoogleContact uses, and the
        /// two are separate classes.
        /// </summary>
        List<ContactName> _names;
        List<Nickname> _nicknames;
        List<Occupation> _occupations;
        /// <summary>
        /// _organizations and _phoneNumbers use the same Organization and PhoneNumber classes that
        /// OldGoogleContact holds as single fields.
        /// </summary>
        List<Organization> _organizations;
        List<PhoneNumber> _phoneNumbers;

        public string id
        {
            get { return this._id; }
            set { _id = value; }
        }
        public string idFlx
        {
            get { return this._idFlx; }
            set { _idFlx = value; }
        }
        public string etag
        {
            get { return this._etag; }
            set { _etag = value; }
        }
        public List<Addresses> addresses
        {
            get { return this._addresses; }
            set { _addresses = value; }
        }
        public List<Biography> biographies
        {
            get { return this._biographies; }
            set { _biographies = value; }
        }
        public List<Birthday> birthdays
        {
            get { return this._birthdays; }
            set { _birthdays = value; }
        }
        public List<EmailAddress> emailAddresses
        {
            get { return this._emailAddresses; }
            set { _emailAddresses = value; }
        }
        public List<Gender> genders
        {
            get { return this._genders; }
            set { _genders = value; }
        }
        public List<ContactName> names
        {
            get { return this._names; }
            set { _names = value; }
        }
        public List<Nickname> nicknames
        {
            get { return this._nicknames; }
            set { _nicknames = value; }
        }
        public List<Occupation> occupations
        {
            get { return this._occupations; }
            set { _occupations = value; }
        }
        public List<Organization> organizations
        {
            get { return this._organizations; }
            set { _organizations = value; }
        }
        public List<PhoneNumber> phoneNumbers
        {
            get { return this._phoneNumbers; }
            set { _phoneNumbers = value; }
        }
    }
    /// <summary>
    /// One address entry inside GoogleContact.addresses, despite the plural class name. Its parts
    /// differ from StructuredPostalAddress: it adds extendedAddress and countryCode and has no
    /// formatted form. Any copy between the two shapes has to map fields one by one and drop those
    /// without a match.
    /// </summary>
    [Serializable()]
    public class Addresses
    {
        string _type;
        string _poBox;
        string _streetAddress;
        string _extendedAddress;
        string _city;
        string _region;
        string _postalCode;
        string _country;
        string _countryCode;

        public string type
        {
            get { return this._type; }
            set { _type = value; }
        }

        public string poBox
        {
            get { return this._poBox; }
            set { _poBox = value; }
        }

        public string streetAddress
        {
            get { return this._streetAddress; }
            set { _streetAddress = value; }
        }

        public string extendedAddress
        {
            get { return this._extendedAddress; }
            set { _extendedAddress = value; }
        }

        public string city
        {
            get { return this._city; }
            set { _city = value; }
        }

        public string region
        {
            get { return this._region; }
            set { _region = value; }
        }

        public string postalCode
        {
            get { return this._postalCode; }
            set { _postalCode = value; }
        }

        public string country
        {
            get { return this._country; }
            set { _country = value; }
        }

        public string countryCode
        {
            get { return this._countryCode; }
            set { _countryCode = value; }
        }
    }
    /// <summary>
    /// Wraps one ageRange string, with no check on its content.
    /// </summary>
    [Serializable()]
    public class AgeRangeType
    {
        string _ageRange;

        public string ageRange
        {
            get { return this._ageRange; }
            set { _ageRange = value; }
        }
    }
    /// <summary>
    /// contentType is stored alongside value without any check that the two agree.
    /// </summary>
    [Serializable()]
    public class Biography
    {
        string _value;
        string _contentType;

        public string value
        {
            get { return this._value; }
            set { _value = value; }
        }

        public string contentType
        {
            get { return this._contentType; }
            set { _contentType = value; }
        }
    }
    /// <summary>
    /// Wraps one ContactDate. date is null until assigned, so reading date.year on a fresh Birthday
    /// throws NullReferenceException.
    /// </summary>
    [Serializable()]
    public class Birthday
    {
        ContactDate _date;

        public ContactDate date
        {
            get { return this._date; }
            set { _date = value; }
        }
    }
    /// <summary>
    /// A date held as three separate ints with no range checks. Values such as month 13 or day 0
    /// are accepted as given, and no DateTime is built from them here.
    /// </summary>
    [Serializable()]
    public class ContactDate
    {
        /// <summary>
        /// Being ints, unset parts read 0, so a date with year 0 and month 5 cannot show whether
        /// the year was omitted or set to 0. Passing such a year to the DateTime constructor would
        /// throw ArgumentOutOfRangeException, since DateTime accepts only years 1 to 9999.
        /// </summary>
        int _year;
        int _month;
        int _day;

        public int year
        {
            get { return this._year; }
            set { _year = value; }
        }

        public int month
        {
            get { return this._month; }
            set { _month = value; }
        }

        public int day
        {
            get { return this._day; }
            set { _day = value; }
        }
    }
    /// <summary>
    /// value, type and displayName are free strings, and no format check is made on value.
    /// </summary>
    [Serializable()]
    public class EmailAddress
    {
        string _value;
        string _type;
        string _displayName;


        public string value
        {
            get { return this._value; }
            set { _value = value; }
        }

        public string type
        {
            get { return this._type; }
            set { _type = value; }
        }

        public string displayName
        {
            get { return this._displayName; }
            set { _displayName = value; }
        }
    }
    /// <summary>
    /// value and addressMeAs are stored independently, and neither is checked against a fixed set.
    /// </summary>
    [Serializable()]
    public class Gender
    {
        string _value;
        string _addressMeAs;


        public string value
        {
            get { return this._value; }
            set { _value = value; }
        }

        public string addressMeAs
        {
            get { return this._addressMeAs; }
            set { _addressMeAs = value; }
        }
    }
    /// <summary>
    /// unstructuredName sits beside the split parts and is not rebuilt from them. Setting givenName
    /// alone leaves unstructuredName as it was.
    /// </summary>
    [Serializable()]
    public class ContactName
    {
        string _unstructuredName;
        string _familyName;
        string _givenName;
        string _middleName;
        string _honorificPrefix;
        string _honorificSuffix;
        string _phoneticFullName;

        public string unstructuredName
        {
            get { return this._unstructuredName; }
            set { _unstructuredName = value; }
        }

        public string familyName
        {
            get { return this._familyName; }
            set { _familyName = value; }
        }

        public string givenName
        {
            get { return this._givenName; }
            set { _givenName = value; }
        }

        public string middleName
        {
            get { return this._middleName; }
            set { _middleName = value; }
        }

        public string honorificPrefix
        {
            get { return this._honorificPrefix; }
            set { _honorificPrefix = value; }
        }

        public string honorificSuffix
        {
            get { return this._honorificSuffix; }
            set { _honorificSuffix = value; }
        }

        public string phoneticFullName
        {
            get { return this._phoneticFullName; }
            set { _phoneticFullName = value; }
        }
    }
    /// <summary>
    /// value and type are stored as given, and type is not limited to any set of strings.
    /// </summary>
    [Serializable()]
    public class Nickname
    {
        string _value;
        string _type;

        public string value
        {
            get { return this._value; }
            set { _value = value; }
        }

        public string type
        {
            get { return this._type; }
            set { _type = value; }
        }
    }
    [Serializable()]
    public class Occupation
    {
        string _value;

        public string value
        {
            get { return this._value; }
            set { _value = value; }
        }
    }
    /// <summary>
    /// Shared by both contact shapes. startDate and endDate are null until set, and current is a
    /// bool that reads false when never assigned. Nothing ties current to whether endDate is
    /// present.
    /// </summary>
    [Serializable()]
    public class Organization
    {
        string _type;
        ContactDate _startDate;
        ContactDate _endDate;
        bool _current;
        string _name;
        string _department;
        string _title;
        string _jobDescription;

        public string type
        {
            get { return this._type; }
            set { _type = value; }
        }

        public ContactDate startDate
        {
            get { return this._startDate; }
            set { _startDate = value; }
        }

        public ContactDate endDate
        {
            get { return this._endDate; }
            set { _endDate = value; }
        }

        public bool current
        {
            get { return this._current; }
            set { _current = value; }
        }

        public string name
        {
            get { return this._name; }
            set { _name = value; }
        }

        public string department
        {
            get { return this._department; }
            set { _department = value; }
        }

        public string title
        {
            get { return this._title; }
            set { _title = value; }
        }

        public string jobDescription
        {
            get { return this._jobDescription; }
            set { _jobDescription = value; }
        }
    }
    /// <summary>
    /// value is kept exactly as given, with no parsing or normalising, and type is a free string.
    /// Both OldGoogleContact and GoogleContact hold this class.
    /// </summary>
    [Serializable()]
    public class PhoneNumber
    {
        string _value;
        string _type;

        public string value
        {
            get { return this._value; }
            set { _value = value; }
        }

        public string type
        {
            get { return this._type; }
            set { _type = value; }
        }
    }
    /// <summary>
    /// Create payload in which each new contact is wrapped in a ContactPerson. The object graph
    /// runs from this request to the contacts list, then to each ContactPerson, then to its
    /// GoogleContact. readMask is a plain string passed along unchanged.
    /// </summary>
    [Serializable()]
    public class GoogleContactCreateRequest
    {
        /// <summary>
        /// _contacts is null until set, so adding to it requires assigning a new List first.
        /// </summary>
        List<ContactPerson> _contacts;
        string _readMask;

        public List<ContactPerson> contacts
        {
            get { return this._contacts; }
            set { _contacts = value; }
        }

        public string readMask
        {
            get { return this._readMask; }
            set { _readMask = value; }
        }
    }
    /// <summary>
    /// Update payload in which contacts maps a string key straight to a GoogleContact, with no
    /// ContactPerson wrapper. Dictionary throws ArgumentNullException on a null key and
    /// ArgumentException when Add meets a key already present, while the indexer silently
    /// overwrites it.
    /// </summary>
    [Serializable()]
    public class GoogleContactUpdateRequest
    {
        Dictionary<string, GoogleContact> _contacts;
        /// <summary>
        /// updateMask and readMask are separate strings with no check of their content, and both
        /// are null until set.
        /// </summary>
        string _updateMask;
        string _readMask;


        public Dictionary<string, GoogleContact> contacts
        {
            get { return this._contacts; }
            set { _contacts = value; }
        }


        public string updateMask
        {
            get { return this._updateMask; }
            set { _updateMask = value; }
        }

        public string readMask
        {
            get { return this._readMask; }
            set { _readMask = value; }
        }
    }
    /// <summary>
    /// Adds one level of nesting around a GoogleContact, so each create entry serializes under a
    /// contactPerson member instead of holding the contact's fields directly.
    /// </summary>
    [Serializable()]
    public class ContactPerson
    {
        GoogleContact _contactPerson;

        public GoogleContact contactPerson
        {
            get { return this._contactPerson; }
            set { _contactPerson = value; }
        }
    }

    /// <summary>
    /// Carries only a list of resource name strings. The list is null until set, and duplicates are
    /// kept as given because List allows them.
    /// </summary>
    [Serializable()]
    public class ContactsResource {
        List<string> _resourceNames;
        public List<string> resourceNames
        {
            get { return this._resourceNames; }
            set { _resourceNames = value; }
        }
    }

}
