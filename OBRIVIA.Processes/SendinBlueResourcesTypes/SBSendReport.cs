/*
 * Pairs a language string with an SBSendReportEmail object as plain properties with no checks. The
 * email object is a reference, so it is shared, not copied, when read or set.
 */
using System;

namespace OBRIVIA.SendinBlueResourcesTypes
{
    [Serializable()]
    public class SBSendReport
    {
        private string _language;
        private SBSendReportEmail _email;

        public string language {
                get { 
                return _language;
            }
                set {
                this._language = value;
            }
        }

        public SBSendReportEmail email {
                get { 
                    return _email;
                }
                    set {
                this._email = value;
            }
        }
    }
}
