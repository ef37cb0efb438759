/*
 * Holds a name, an email string and an integer id as plain properties with no validation; it is
 * the type of SBEmailCampaign.sender. Because id is a plain int, a sender built without setting it
 * reports 0 rather than no value.
 */
using System;


namespace OBRIVIA.SendinBlueResourcesTypes
{
    [Serializable()]
    public class SBSender
    {
        private string _name;
        private string _email;
        private int _id;

        public string name {
                get { 
                return _name;
            }
                set {
                this._name = value;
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

        public int id {
                get { 
                return _id;
            }
                set {
                this._id = value;
            }
        }
    }
}
