/*
 * Wraps a single list of integer ids in an object; the list stays null until a caller assigns one.
 */
using System;
using System.Collections.Generic;


namespace OBRIVIA.SendinBlueResourcesTypes
{
    [Serializable()]
    public class SBContactIds
    {
        private List<int> _ids;

        public List<int> ids {
                get { 
                return _ids;
            }
                set {
                 this._ids = value;
            }
        }
    }
}
