/*
 * Groups two lists of integer ids, listIds and exclusionListIds, and is the type of
 * SBEmailCampaign.recipients. Both lists stay null until assigned, and nothing stops an id from
 * being in both.
 */
using System;
using System.Collections.Generic;


namespace OBRIVIA.SendinBlueResourcesTypes
{
    [Serializable()]
    public class SBRecipients
    {
        private List<int> _exclusionListIds;
        private List<int> _listIds;

        public List<int> exclusionListIds {
                get { 
                return _exclusionListIds;
            }
                set {
                this._exclusionListIds = value;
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
    }
}
