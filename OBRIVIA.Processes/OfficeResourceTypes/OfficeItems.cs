/*
 * Plain data holders with public get/set properties and no logic. Contact and OfficeEvent nest the
 * smaller types, so one object carries a whole item. None of the collections or nested objects is
 * initialised, so any of them may be null until assigned.
 */
using System.Collections.Generic;

namespace OBRIVIA.OfficeResourceTypes
{
    /// <summary>A contact as Microsoft Graph reads and writes it (the members the code sets).</summary>
    public class Contact
    {
        public string id { get; set; }
        public string givenName { get; set; }
        public string jobTitle { get; set; }
        public PhysicalAddress businessAddress { get; set; }
        /// <summary>
        /// With no initializer, this list stays null until assigned, so code must create it before
        /// adding numbers.
        /// </summary>
        public List<string> businessPhones { get; set; }
        public List<string> homePhones { get; set; }
        public List<EmailAddress> emailAddresses { get; set; }
    }

    /// <summary>A calendar event as Microsoft Graph reads and writes it (the members the code sets).</summary>
    public class OfficeEvent
    {
        public string id { get; set; }
        public string subject { get; set; }
        public ItemBody body { get; set; }
        public List<string> categories { get; set; }
        public DateTimeTimeZone start { get; set; }
        public DateTimeTimeZone end { get; set; }
        /// <summary>
        /// A plain string, so no set of allowed values is checked here.
        /// </summary>
        public string importance { get; set; }
        public Recipient organizer { get; set; }
        /// <summary>
        /// Nullable, so null means unset, which differs from 0 minutes.
        /// </summary>
        public int? reminderMinutesBeforeStart { get; set; }
        public bool? isReminderOn { get; set; }
    }

    public class PhysicalAddress
    {
        public string city { get; set; }
        public string countryOrRegion { get; set; }
        public string postalCode { get; set; }
        public string state { get; set; }
        public string street { get; set; }
    }

    public class EmailAddress
    {
        public string address { get; set; }
        public string name { get; set; }
    }

    public class ItemBody
    {
        public string content { get; set; }
        public string contentType { get; set; }
    }

    public class DateTimeTimeZone
    {
        /// <summary>
        /// Kept as text, with no parsing or time-zone conversion in this class. It only has meaning
        /// together with timeZone.
        /// </summary>
        public string dateTime { get; set; }
        public string timeZone { get; set; }
    }
}
