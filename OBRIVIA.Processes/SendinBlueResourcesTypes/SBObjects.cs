/*
 * Defines plain data shapes for a transactional email request and for contact attributes, built on
 * Newtonsoft JSON types. Each property is a bare get/set over a private field with no validation.
 * Property names use the JSON field casing because Newtonsoft takes member names as they are
 * unless told otherwise. SBTransactionalEmail is the root and holds the sender, recipient,
 * attachment, header and message-version objects, while the contact attribute classes stand apart.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace OBRIVIA.SendinBlueResourcesTypes
{
    /// <summary>
    /// Every property may be left null and nothing here fills defaults, so callers choose which of
    /// htmlContent, textContent or templateId to supply.
    /// </summary>
    [Serializable()]
    public class SBTransactionalEmail
    {
        private SBSender _sender;
        public SBSender sender
        {
            get { return _sender; }
            set { _sender = value; }
        }

        private List<SBEmailInfo> _to;
        public List<SBEmailInfo> to
        {
            get { return _to; }
            set { _to = value; }
        }

        private List<SBEmailInfo> _bcc;
        public List<SBEmailInfo> bcc
        {
            get { return _bcc; }
            set { _bcc = value; }
        }

        private List<SBEmailInfo> _cc;
        public List<SBEmailInfo> cc
        {
            get { return _cc; }
            set { _cc = value; }
        }

        private SBEmailInfo _replyTo;
        public SBEmailInfo replyTo
        {
            get { return _replyTo; }
            set { _replyTo = value; }
        }

        private List<SBAttachmentInfo> _attachment;
        public List<SBAttachmentInfo> attachment
        {
            get { return _attachment; }
            set { _attachment = value; }
        }

        private SBHeaders _headers;
        public SBHeaders headers
        {
            get { return _headers; }
            set { _headers = value; }
        }

        private JObject _params;
        /// <summary>
        /// The verbatim @ lets the property be named params, a C# keyword; reflection sees the name
        /// params, so that is the JSON member name. A JObject holds free-form JSON, so any keys can
        /// be passed without a matching class.
        /// </summary>
        public JObject @params
        {
            get { return _params; }
            set { _params = value; }
        }

        private List<SBMessageVersion> _messageVersions;
        public List<SBMessageVersion> messageVersions
        {
            get { return _messageVersions; }
            set { _messageVersions = value; }
        }

        private List<string> _tags;
        public List<string> tags
        {
            get { return _tags; }
            set { _tags = value; }
        }

        private string _htmlContent;
        public string htmlContent
        {
            get { return _htmlContent; }
            set { _htmlContent = value; }
        }

        private string _textContent;
        public string textContent
        {
            get { return _textContent; }
            set { _textContent = value; }
        }

        private string _subject;
        public string subject
        {
            get { return _subject; }
            set { _subject = value; }
        }

        /// <summary>
        /// Nullable so the template id can stay unset; a plain int would default to 0 and that 0
        /// would be written out as a real value.
        /// </summary>
        private int? _templateId;
        public int? templateId
        {
            get { return _templateId; }
            set { _templateId = value; }
        }
    }

    /// <summary>
    /// One address with an optional display name, used for to, cc, bcc and replyTo both here and in
    /// SBMessageVersion.
    /// </summary>
    [Serializable()]
    public class SBEmailInfo
    {
        private string _email;
        public string email
        {
            get { return _email; }
            set { _email = value; }
        }

        private string _name;
        public string name
        {
            get { return _name; }
            set { _name = value; }
        }
    }

    /// <summary>
    /// An attachment entry with a url, a content string and a file name; nothing here checks which
    /// of them are set.
    /// </summary>
    [Serializable()]
    public class SBAttachmentInfo
    {
        private string _url;
        public string url
        {
            get { return _url; }
            set { _url = value; }
        }

        private string _content;
        public string content
        {
            get { return _content; }
            set { _content = value; }
        }

        private string _name;
        public string name
        {
            get { return _name; }
            set { _name = value; }
        }
    }

    [Serializable()]
    public class SBHeaders
    {
        private string _sender_ip;
        public string sender_ip
        {
            get { return _sender_ip; }
            set { _sender_ip = value; }
        }

        /// <summary>
        /// The underscores stay in the serialized name, because no JsonProperty attribute renames
        /// this property.
        /// </summary>
        private string _X_Mailin_custom;
        public string X_Mailin_custom
        {
            get { return _X_Mailin_custom; }
            set { _X_Mailin_custom = value; }
        }

        private string _idempotencyKey;
        public string idempotencyKey
        {
            get { return _idempotencyKey; }
            set { _idempotencyKey = value; }
        }
    }


    /// <summary>
    /// Uses the same recipient, params, replyTo and subject shapes as SBTransactionalEmail, so one
    /// request can carry several of these in its messageVersions list.
    /// </summary>
    [Serializable()]
    public class SBMessageVersion
    {
        private List<SBEmailInfo> _to;
        public List<SBEmailInfo> to
        {
            get { return _to; }
            set { _to = value; }
        }

        private JObject _params;
        public JObject @params
        {
            get { return _params; }
            set { _params = value; }
        }

        private List<SBEmailInfo> _bcc;
        public List<SBEmailInfo> bcc
        {
            get { return _bcc; }
            set { _bcc = value; }
        }

        private List<SBEmailInfo> _cc;
        public List<SBEmailInfo> cc
        {
            get { return _cc; }
            set { _cc = value; }
        }

        private SBEmailInfo _replyTo;
        public SBEmailInfo replyTo
        {
            get { return _replyTo; }
            set { _replyTo = value; }
        }

        private string _subject;
        public string subject
        {
            get { return _subject; }
            set { _subject = value; }
        }
    }

    /// <summary>
    /// A contact attribute with a string value and type; enumeration holds integer value and label
    /// pairs of type SBContactAttributeEnumeration.
    /// </summary>
    [Serializable()]
    public class SBContactAttribute
    {
        private string _value;
        public string value
        {
            get { return _value; }
            set { _value = value; }
        }

        private List<SBContactAttributeEnumeration> _enumeration;
        public List<SBContactAttributeEnumeration> enumeration
        {
            get { return _enumeration; }
            set { _enumeration = value; }
        }

        private string _type;
        public string type
        {
            get { return _type; }
            set { _type = value; }
        }
    }

    /// <summary>
    /// Unlike the other value properties in this file, value is a non-nullable int, so it reads 0
    /// when never set.
    /// </summary>
    [Serializable()]
    public class SBContactAttributeEnumeration
    {
        private int _value;
        public int value
        {
            get { return _value; }
            set { _value = value; }
        }

        private string _label;
        public string label
        {
            get { return _label; }
            set { _label = value; }
        }
    }
}
