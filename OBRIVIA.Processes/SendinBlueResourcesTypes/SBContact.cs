/*
 * Holds one contact's data as plain get/set properties over private fields, with no validation or
 * other logic, so the object can be filled in code or by a serializer and read back unchanged. If
 * it is serialized with Newtonsoft.Json's default settings, the lower-case property names become
 * the JSON keys exactly as written.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json.Linq;

namespace OBRIVIA.SendinBlueResourcesTypes
{
    [Serializable()]
    public class SBContact
    {
        /// <summary>
        /// A free-form JSON object rather than a fixed class, so any set of attribute names can be
        /// carried; it stays null until assigned.
        /// </summary>
        private JObject _attributes;
        private List<int> _listIds;
        /// <summary>
        /// Kept separate from _listIds, and nothing here stops the same id from appearing in both
        /// lists.
        /// </summary>
        private List<int> _unlinkListIds;
        private bool _updateEnabled;
        private List<string> _smtpBlacklistSender;
        private string _email;
        private bool _emailBlacklisted;
        /// <summary>
        /// Starts as false, like the other bool fields, so an object that never had it set still
        /// reports false.
        /// </summary>
        private bool _smsBlacklisted;

        public JObject attributes {
                get { 
                return _attributes;
            }
                set {
                this._attributes = value;
            }
        }

        public List<int> listIds {
                get { 
                return _listIds;
            }
                set {
                this._listIds = value;
            }
        }

        public List<int> unlinkListIds {
                get { 
                return _unlinkListIds;
            }
                set {
                this._unlinkListIds = value;
            }
        }

        public bool updateEnabled {
                get { 
                return _updateEnabled;
            }
                set {
                this._updateEnabled = value;
            }
        }

        public List<string> smtpBlacklistSender {
                get { 
                return _smtpBlacklistSender;
            }
                set {
                this._smtpBlacklistSender = value;
            }
        }

        public string email {
                get { 
                return _email;
            }
                set {
                this._email = value;
            }
        }

        public bool emailBlacklisted {
                get { 
                return _emailBlacklisted;
            }
                set {
                this._emailBlacklisted = value;
            }
        }

        public bool smsBlacklisted {
                get { 
                return _smsBlacklisted;
            }
                set {
                this._smsBlacklisted = value;
            }
        }
    }
}
