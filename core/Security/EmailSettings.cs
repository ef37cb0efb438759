using System.Configuration;

namespace OBRIVIA.Security
{
    /// <summary>
    /// The config file's EmailSettings section: the account that invitations come from when their organizer is also
    /// their attendee (&lt;EmailSettings account="..." /&gt;).
    /// </summary>
    public class EmailSettings : ConfigurationSection
    {
        [ConfigurationProperty("account")]
        public string Account => (string)this["account"];
    }
}
