/*
 * Holds small records of strings and flags (category, email entry, extended property, Im entry and
 * name parts) as plain serializable classes. Each property reads and writes one private field
 * directly, with no validation and no logic across fields. Values are stored exactly as assigned,
 * and unset members keep the runtime defaults: null strings and false flags.
 */
using System;

namespace OBRIVIA.GoogleResourceTypes
{
    [Serializable()]
    public class Category
    {
        private string _scheme;
        private string _term;

        public string scheme
        {
            get { return _scheme; }
            set { _scheme = value; }
        }
        public string term
        {
            get { return _term; }
            set { _term = value; }
        }
    }
    [Serializable()]
    public class EmailContact
    {
        private string _address;
        private string _displayName;
        private string _label;
        private string _rel;
        /// <summary>
        /// Defaults to false. Each instance knows nothing about its siblings, so several
        /// EmailContact entries can all be marked primary.
        /// </summary>
        private bool _primary;

        public string address
        {
            get { return _address; }
            set { _address = value; }
        }
        public string displayName
        {
            get { return _displayName; }
            set { _displayName = value; }
        }
        public string label
        {
            get { return _label; }
            set { _label = value; }
        }
        public string rel
        {
            get { return _rel; }
            set { _rel = value; }
        }
        public bool primary
        {
            get { return _primary; }
            set { _primary = value; }
        }
    }

    [Serializable()]
    public class ExtendedProperty
    {
        private string _name;
        private string _value;
        private string _realm;

        public string name
        {
            get { return _name; }
            set { _name = value; }
        }
        /// <summary>
        /// Inside this setter, value means the setter's implicit parameter, not this property. That
        /// is why the assignment stores the incoming string instead of reading the property back.
        /// </summary>
        public string value
        {
            get { return _value; }
            set { _value = value; }
        }
        public string realm
        {
            get { return _realm; }
            set { _realm = value; }
        }
    }
    [Serializable()]
    public class Im
    {
        private string _address;
        private string _label;
        private string _rel;
        private string _protocol;
        /// <summary>
        /// Defaults to false, and, as with EmailContact, nothing limits how many Im entries are
        /// marked primary.
        /// </summary>
        private bool _primary;

        public string address
        {
            get { return _address; }
            set { _address = value; }
        }
        public string label
        {
            get { return _label; }
            set { _label = value; }
        }
        public string rel
        {
            get { return _rel; }
            set { _rel = value; }
        }
        public string protocol
        {
            get { return _protocol; }
            set { _protocol = value; }
        }
        public bool primary
        {
            get { return _primary; }
            set { _primary = value; }
        }
    }

    [Serializable()]
    public class Name
    {
        private string _givenName;
        private string _additionalName;
        private string _familyName;
        private string _namePrefix;
        private string _nameSuffix;
        /// <summary>
        /// FullName is stored on its own; setting givenName, familyName or the other parts never
        /// rebuilds it, and setting it never splits it back into parts.
        /// </summary>
        private string _fullName;

        public string givenName
        {
            get { return _givenName; }
            set { _givenName = value; }
        }
        public string additionalName
        {
            get { return _additionalName; }
            set { _additionalName = value; }
        }
        public string familyName
        {
            get { return _familyName; }
            set { _familyName = value; }
        }
        public string namePrefix
        {
            get { return _namePrefix; }
            set { _namePrefix = value; }
        }
        public string nameSuffix
        {
            get { return _nameSuffix; }
            set { _nameSuffix = value; }
        }
        public string fullName
        {
            get { return _fullName; }
            set { _fullName = value; }
        }
    }


}
