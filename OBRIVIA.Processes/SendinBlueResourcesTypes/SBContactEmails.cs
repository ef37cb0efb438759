/*
 * Wraps a single list of email address strings in an object; the list stays null until a caller
 * assigns one.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json.Linq;

namespace OBRIVIA.SendinBlueResourcesTypes
{
    [Serializable()]
    public class SBContactEmails
    {
        private List<string> _emails;

        public List<string> emails {
                get { 
                return _emails;
            }
                set {
                 this._emails = value;
            }
        }
    }
}
