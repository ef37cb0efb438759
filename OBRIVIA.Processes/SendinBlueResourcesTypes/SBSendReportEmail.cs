/*
 * Holds a list of recipient strings and a body string as plain properties. The list is null until
 * assigned, so callers must create it before adding entries.
 */
using System;
using System.Collections.Generic;


namespace OBRIVIA.SendinBlueResourcesTypes
{
    [Serializable()]
    public class SBSendReportEmail
    {
        private List<string> _to;
        private string   _body;

        public List<string> to {
                get { 
                return _to;
            }
                set {
                this._to = value;
            }
        }

        public string body {
                get { 
                return _body;
            }
                set {
                this._body = value;
            }
        }
    }
}
