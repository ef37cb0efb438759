/*
 * Builds calendar meeting requests and sends them by email. The constructor fixes the event data
 * and chooses the organizer address. Send then builds one message with a plain-text view
 * (BodyText), an HTML view (BodyHTML) and a text/calendar view (VCalendarBody). It adds either a
 * caller-supplied file or the same iCalendar text as invite.ics, and sends over SMTP, using the
 * logged-in user's mail settings when there are any. Envia_Vcalendar sends one invite per data row
 * to a single address, and CalcReminderDate formats the gap between two dates as a day/hour/minute
 * duration.
 */
using System;
using System.Configuration;
using System.Data;
using System.Net;
using System.Net.Mail;
using System.Net.Mime;
using OBRIVIA;
using OBRIVIA.Localization;
using OBRIVIA.Objects;
using static OBRIVIA.Processing.ProcessManager;
using OBRIVIA.Security;
using OBRIVIA.Utilities.General;
using OBRIVIA.Web;

namespace OBRIVIA
{
    public class Vcalendar
    {
        /// <summary>
        /// reminderDate defaults to construction time; VCalendarBody measures its distance from
        /// startDate to build the alarm trigger.
        /// </summary>
        private DateTime startDate, endDate, reminderDate;
        /// <summary>
        /// guid is the only field VCalendarBody writes back, filling it when blank.
        /// </summary>
        private string location, OrganizerName, OrganizerEmail, Summary, Subject, AttendeeEmail, guid, Body;
        /// <summary>
        /// When set to a non-blank path, Send attaches that file in place of the generated
        /// invite.ics; the calendar alternate view is still added either way.
        /// </summary>
        public string attachmentFile;
        /// <summary>
        /// Reminder selects the iCalendar template with a VALARM block; DefaultBodyText selects the
        /// detailed HTML body over the description-only one.
        /// </summary>
        private bool Reminder, DefaultBodyText;

        public Vcalendar(DateTime aStartDate, DateTime aEnddate, string aLocation, string aOrganizerName, string aOrganizerEmail,
                         string aSummary, string aSubject, string aAttendeeEmail, string aguid, string aBody = "", bool aReminder = false, 
                         bool aDefaultBodyText = true, dynamic aReminderDate = null)
        {
            // Read late-bound, so its Account member is resolved at run time; it is needed only
            // when the organizer and attendee addresses match.
            dynamic email = ConfigurationManager.GetSection("EmailSettings");

            startDate = aStartDate;
            endDate = aEnddate;
            location = aLocation;
            OrganizerName = aOrganizerName;

            // Matching addresses make the configured account the organizer, so the ORGANIZER line
            // and the sender of the invite are not the attendee.
            if (aOrganizerEmail == aAttendeeEmail)
                OrganizerEmail = email.Account;
            else
                OrganizerEmail = aOrganizerEmail;

            Summary = aSummary;
            Subject = aSubject;
            AttendeeEmail = aAttendeeEmail;
            guid = aguid;

            // Only the empty string falls back to the summary; a null body is kept as null.
            if (aBody == "")
                Body = aSummary;
            else
                Body = aBody;

            Reminder = aReminder;
            // A non-null argument is converted to DateTime at run time, and any other type makes
            // the assignment throw. With the default, the alarm trigger equals the minutes between
            // construction and the event start.
            reminderDate = aReminderDate == null ? DateTime.Now : aReminderDate;
            DefaultBodyText = aDefaultBodyText;
        }

        public void Send()
        {
            try
            {
                var managerSettings = ConfigurationManager.GetSection("EmailSettings");
                EmailAccount mailSettings = null;

                // Mail settings come only from a logged-in session with a token. Otherwise
                // mailSettings stays null, managerAccount stays empty and the SMTP client keeps
                // its configured defaults.
                if (GlobalVars.IsLoggedIn && !Util.IsBlank(GlobalVars.ConfToken)) 
                    mailSettings = GlobalVars.ConfToken.UserSecurity.EmailAccountSettings;

                string managerAccount = "";

                if (mailSettings != null)
                    managerAccount = mailSettings.Account;

                ContentType txtMimeType = new System.Net.Mime.ContentType("text/plain");
                ContentType htmlMimeType = new System.Net.Mime.ContentType("text/html");
                ContentType ICSAttachment = new System.Net.Mime.ContentType("text/calendar");

                // A blank organizer falls back to the user's account, which is empty when no
                // session settings exist.
                if (Util.IsBlank(OrganizerEmail))
                    OrganizerEmail = managerAccount;

                MailMessage msg;
                // When the sender would be the attendee, the user's account is used instead. An
                // empty string here makes the MailMessage constructor throw, and the catch below
                // rewraps that exception.
                if (OrganizerEmail == AttendeeEmail)
                    msg = new MailMessage(managerAccount, AttendeeEmail, Subject, Body);
                else
                    msg = new MailMessage(OrganizerEmail, AttendeeEmail, Subject, Body);

                // These parameters give the part the content type text/calendar with
                // method=REQUEST and name=invite.ics.
                ICSAttachment.Parameters.Add("method", "REQUEST");
                ICSAttachment.Parameters.Add("name", "invite.ics");
                AlternateView txtView = AlternateView.CreateAlternateViewFromString(BodyText(), txtMimeType);
                msg.AlternateViews.Add(txtView);
                AlternateView htmlView = AlternateView.CreateAlternateViewFromString(BodyHTML(), htmlMimeType);
                msg.AlternateViews.Add(htmlView);
                // VCalendarBody runs here and again for the attachment. The guid stored on the
                // first call keeps the UID equal in both, while DTSTAMP is read from the clock
                // each time.
                AlternateView calendarVew = AlternateView.CreateAlternateViewFromString(VCalendarBody(), ICSAttachment);
                // Seven-bit transfer encoding keeps base64 or quoted-printable from being applied
                // to the calendar part.
                calendarVew.TransferEncoding = System.Net.Mime.TransferEncoding.SevenBit;
                msg.AlternateViews.Add(calendarVew);

                SmtpClient client;

                if (!Util.IsBlank(attachmentFile))
                {
                    var file = new System.Net.Mail.Attachment(attachmentFile);
                    msg.Attachments.Add(file);
                }
                else
                    msg.Attachments.Add(Attachment.CreateAttachmentFromString(VCalendarBody(), "invite.ics"));

                msg.Subject = Subject;
                // Without session settings, the parameterless SmtpClient takes its host, port and
                // credentials from application configuration.
                client = new System.Net.Mail.SmtpClient();

                if (mailSettings != null)
                {
                    client.Host = mailSettings.SMTPHost;
                    client.Credentials = new System.Net.NetworkCredential(mailSettings.UserName, mailSettings.MailPassword);
                    client.Port = mailSettings.SMTPPort;
                    client.EnableSsl = mailSettings.UseSSL;
                    // With session settings, the sender is replaced by the user's account and
                    // display name, overriding whichever address was chosen above.
                    msg.From = new System.Net.Mail.MailAddress(mailSettings.Account, mailSettings.VisibleName);
                }

                client.Send(msg);
                msg.Dispose();
            }
            catch (Exception ex)
            {
                // Only the message survives: the original exception type and stack are not
                // carried. Callers such as Envia_Vcalendar see an InvalidOperationException.
                throw new InvalidOperationException(ex.Message);
            }
        }

        public string BodyText()
        {
            // Labels pass through the translator in the SimpleUI area; the values placed after
            // them are not translated.
            var T = new Translator();

            // Placeholders 0 to 5 are subject, organizer, start, end, the local standard time-zone
            // name and location. Dates use the current culture's long date and time forms.
            return string.Format(T.Translate("Asunto: ", eTranslation_Areas.SimpleUI) + "{0}" + System.Environment.NewLine +
                                 T.Translate("Organizador: ", eTranslation_Areas.SimpleUI) + "{1}" + System.Environment.NewLine +
                                 T.Translate("Fecha de Inicio: ", eTranslation_Areas.SimpleUI) + "{2}" + System.Environment.NewLine +
                                 T.Translate("Fecha de Finalización: ", eTranslation_Areas.SimpleUI) + "{3}" + System.Environment.NewLine +
                                 T.Translate("Zona Horaria: ", eTranslation_Areas.SimpleUI) + "{4}" + System.Environment.NewLine +
                                 T.Translate("Ubicación: ", eTranslation_Areas.SimpleUI) + "{5}" + System.Environment.NewLine +
                                 System.Environment.NewLine + "*~*~*~*~*~*~*~*~*~*" + System.Environment.NewLine + System.Environment.NewLine
                                 + "Resend Invitation", Subject, OrganizerName, startDate.ToLongDateString() + " " + startDate.ToLongTimeString(), endDate.ToLongDateString()
                                 + " " + endDate.ToLongTimeString(), TimeZone.CurrentTimeZone.StandardName, location, Body);
        }

        public string BodyHTML()
        {
            var T = new Translator();

            // Double braces in the style rule are string.Format escapes that emit single braces.
            // Text values are HTML-encoded before insertion; the date strings and the time-zone
            // name are inserted as they are.
            if (DefaultBodyText)
                return string.Format("<html>" + System.Environment.NewLine +
                                     "<head>" + System.Environment.NewLine +
                                     "<meta name='Generator' content='Microsoft Exchange Server'>" + System.Environment.NewLine +
                                     "<!-- converted from text -->" + System.Environment.NewLine +
                                     "<style><!-- .EmailQuote {{ margin-left: 1pt; padding-left: 4pt; border-left: #800000 2px solid; }} --></style></head>" + System.Environment.NewLine +
                                     "<body>" + System.Environment.NewLine +
                                     "<font face='Calibri' color=navy size=2><p>" + System.Environment.NewLine +
                                     "<b>Asunto: </b>{6}<br>" + System.Environment.NewLine +
                                     "<b>" + T.Translate("Organizador: ", eTranslation_Areas.SimpleUI) + "</b>{1}<br>" + System.Environment.NewLine +
                                     "<b>" + T.Translate("Fecha de Inicio: ", eTranslation_Areas.SimpleUI) + "</b>{2}<br>" + System.Environment.NewLine +
                                     "<b>" + T.Translate("Fecha de Finalización: ", eTranslation_Areas.SimpleUI) + "</b>{3}<br>" + System.Environment.NewLine +
                                     "<b>" + T.Translate("Zona Horaria: ", eTranslation_Areas.SimpleUI) + "</b>{4}<br>" + System.Environment.NewLine +
                                     "<b>" + T.Translate("Ubicación: ", eTranslation_Areas.SimpleUI) + "</b>{5}<br>" + System.Environment.NewLine +
                                     "<b>Descripción: </b><br>" + System.Environment.NewLine + "<br>" + System.Environment.NewLine + System.Environment.NewLine +
                                     "<a href='#'>Resend Invitation</a></body>" + System.Environment.NewLine +
                                     "</html>", WebUtility.HtmlEncode(Body), WebUtility.HtmlEncode(OrganizerName), startDate.ToLongDateString() + " " + startDate.ToLongTimeString(),
                                                                              endDate.ToLongDateString() + " " + endDate.ToLongTimeString(),
                                                                              TimeZone.CurrentTimeZone.StandardName,
                                                                              WebUtility.HtmlEncode(location), WebUtility.HtmlEncode(Body), WebUtility.HtmlEncode(Subject));

            // Without the default text, the HTML holds only the encoded body, as the description.
            return string.Format("<html>" + System.Environment.NewLine +
                                 "<head>" + System.Environment.NewLine +
                                 "<meta name='Generator' content='Microsoft Exchange Server'>" + System.Environment.NewLine +
                                 "<!-- converted from text -->" + System.Environment.NewLine +
                                 "<style><!-- .EmailQuote {{ margin-left: 1pt; padding-left: 4pt; border-left: #800000 2px solid; }} --></style></head>" + System.Environment.NewLine +
                                 "<body>" + System.Environment.NewLine +
                                 "<font face='Calibri' color=navy size=2><p>" + System.Environment.NewLine +
                                 "<b>Descripción: </b>{0}<br>" + System.Environment.NewLine +
                                 "<a href='#'>Resend Invitation</a></body>" + System.Environment.NewLine +
                                 "</html>", WebUtility.HtmlEncode(Body));
        }

        /// <summary>
        /// Removing CR and LF keeps a value from starting a new iCalendar content line; no other
        /// escaping is done.
        /// </summary>
        private static string IcsValue(string value)
        {
            return value == null ? "" : value.Replace("\r", "").Replace("\n", "");
        }

        /// <summary>
        /// Also swaps double quotes for single ones, because the value sits inside the quoted CN
        /// parameter, where a double quote would end it early.
        /// </summary>
        private static string IcsParam(string value)
        {
            return IcsValue(value).Replace("\"", "'");
        }

        /// <summary>
        /// Escapes values by the iCalendar TEXT rules. Backslashes are doubled first so the
        /// backslashes added afterwards are not doubled again. CRLF is replaced before a lone LF or
        /// CR, so the pair becomes one escaped newline. Example: "a;b\r\nc" becomes "a\;b\nc".
        /// </summary>
        private static string IcsText(string value)
        {
            if (value == null)
                return "";

            return value.Replace("\\", "\\\\").Replace(";", "\\;").Replace(",", "\\,")
                        .Replace("\r\n", "\\n").Replace("\n", "\\n").Replace("\r", "\\n");
        }

        public string VCalendarBody()
        {
            string adjustHour = "";
            int ZoneHour = 0;

            // The whole span in minutes, as an absolute value. Example: a reminder 15 minutes
            // before the start gives "-PT15M", one an hour before "-PT60M".
            ZoneHour = Math.Abs((int)reminderDate.Subtract(startDate).TotalMinutes);
            // The duration is always written with a minus sign, so the alarm fires before the
            // start whether reminderDate lies before or after it.
            adjustHour ="-PT" + Math.Abs(ZoneHour) + "M";

            // Storing the new guid in the field makes later calls on the same instance reuse it
            // instead of producing a different UID.
            if (Util.IsBlank(guid))
                guid = System.Guid.NewGuid().ToString();

            // The two templates differ only in the VALARM block, whose trigger is relative to the
            // start. A change to any shared line must be made in both.
            if (Reminder)
                return string.Format("BEGIN:VCALENDAR" + System.Environment.NewLine +
                                     "PRODID:-//Software Professionals//CDO Calendar //EN" + System.Environment.NewLine +
                                     "VERSION:2.0" + System.Environment.NewLine +
                                     "CALSCALE:GREGORIAN" + System.Environment.NewLine +
                                     "METHOD:REQUEST" + System.Environment.NewLine +
                                     "BEGIN:VEVENT" + System.Environment.NewLine +
                                     "DTSTART:{0}" + System.Environment.NewLine +
                                     "DTEND:{1}" + System.Environment.NewLine +
                                     "DTSTAMP:{8}" + System.Environment.NewLine +
                                     "LOCATION:{2}" + System.Environment.NewLine +
                                     "ORGANIZER:CN=\"{3}\":MAILTO:{4}" + System.Environment.NewLine +
                                     "UID:{5}" + System.Environment.NewLine +
                                     "CLASS:PUBLIC" + System.Environment.NewLine +
                                     "PRIORITY:5" + System.Environment.NewLine +
                                     "DESCRIPTION:{6}" + System.Environment.NewLine +
                                     "SUMMARY:{6}" + System.Environment.NewLine +
                                     "X-ALT-DESC;FMTTYPE=text/html:{7}" + System.Environment.NewLine +
                                     "ATTENDEE;RSVP=FALSE:MAILTO:{9}" + System.Environment.NewLine +
                                     "BEGIN:VALARM" + System.Environment.NewLine +
                                     "ACTION:DISPLAY" + System.Environment.NewLine +
                                     "DESCRIPTION:REMINDER" + System.Environment.NewLine +
                                     "TRIGGER;RELATED=START:{10}" + System.Environment.NewLine +
                                     "END:VALARM" + System.Environment.NewLine +
                                     "END:VEVENT" + System.Environment.NewLine +
                                     "END:VCALENDAR" + System.Environment.NewLine, startDate.ToUniversalTime().ToString("yyyyMMddTHHmmssZ"),
                                                      endDate.ToUniversalTime().ToString("yyyyMMddTHHmmssZ"),
                                                      IcsText(location), IcsParam(OrganizerName), IcsValue(OrganizerEmail), "040000008200E00074C5B7101A82E00800000000" + IcsValue(guid) + "10",
                                                      IcsText(Summary), IcsText(WebUtility.HtmlEncode(Subject)),
                                                      DateTime.Now.ToUniversalTime().ToString("yyyyMMddTHHmmssZ"), IcsValue(AttendeeEmail), adjustHour);

            // Start, end and stamp are converted to UTC and written as yyyyMMddTHHmmssZ, where T
            // and Z are literal characters. The summary fills both DESCRIPTION and SUMMARY, and
            // X-ALT-DESC carries the HTML-encoded subject. The UID places the cleaned guid between
            // a fixed prefix and the suffix 10, so the same guid always yields the same UID.
            return string.Format("BEGIN:VCALENDAR" + System.Environment.NewLine +
                                 "PRODID:-//Software Professionals//CDO Calendar //EN" + System.Environment.NewLine +
                                 "VERSION:2.0" + System.Environment.NewLine +
                                 "CALSCALE:GREGORIAN" + System.Environment.NewLine +
                                 "METHOD:REQUEST" + System.Environment.NewLine +
                                 "BEGIN:VEVENT" + System.Environment.NewLine +
                                 "DTSTART:{0}" + System.Environment.NewLine +
                                 "DTEND:{1}" + System.Environment.NewLine +
                                 "DTSTAMP:{8}" + System.Environment.NewLine +
                                 "LOCATION:{2}" + System.Environment.NewLine +
                                 "ORGANIZER:CN=\"{3}\":MAILTO:{4}" + System.Environment.NewLine +
                                 "UID:{5}" + System.Environment.NewLine +
                                 "CLASS:PUBLIC" + System.Environment.NewLine +
                                 "PRIORITY:5" + System.Environment.NewLine +
                                 "DESCRIPTION:{6}" + System.Environment.NewLine +
                                 "SUMMARY:{6}" + System.Environment.NewLine +
                                 "X-ALT-DESC;FMTTYPE=text/html:{7}" + System.Environment.NewLine +
                                 "ATTENDEE;RSVP=FALSE:MAILTO:{9}" + System.Environment.NewLine +
                                 "END:VEVENT" + System.Environment.NewLine +
                                 "END:VCALENDAR" + System.Environment.NewLine, startDate.ToUniversalTime().ToString("yyyyMMddTHHmmssZ"),
                                                  endDate.ToUniversalTime().ToString("yyyyMMddTHHmmssZ"),
                                                  IcsText(location), IcsParam(OrganizerName), IcsValue(OrganizerEmail), "040000008200E00074C5B7101A82E00800000000" + IcsValue(guid) + "10",
                                                  IcsText(Summary), IcsText(WebUtility.HtmlEncode(Subject)),
                                                  DateTime.Now.ToUniversalTime().ToString("yyyyMMddTHHmmssZ"), IcsValue(AttendeeEmail));
        }

        /// <summary>
        /// Sends one invite per row of the entity's data view, all to the given address. Each
        /// invite uses the row's StartDate, EndDate, Name (as location), Organizer, OrganizerEmail,
        /// Summary, Subject and guid columns, with the constructor defaults for the rest.
        /// Ret.Success and the return value always agree.
        /// </summary>
        public static bool Envia_Vcalendar(EntityObject Entity, ProcessHelper Ret, string email)
        {
            try
            {
                // The first failing row stops the loop. Invites already sent for earlier rows are
                // not undone, and the method reports failure with only the exception message.
                foreach (DataRow x in Entity.GetDataView("", 0, 5000, "", "", "", null, null, false).Rows)
                {
                    // A DBNull in StartDate or EndDate makes the cast throw, which lands in the
                    // catch below.
                    var agenda = new Vcalendar((DateTime)x["StartDate"], (DateTime)x["EndDate"], x["Name"].ToString(),
                        x["Organizer"].ToString(), x["OrganizerEmail"].ToString(), x["Summary"].ToString(), x["Subject"].ToString(), email, x["guid"].ToString());

                    agenda.Send();
                }

                Ret.Success = true;

                return true;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = new Exception(ex.Message);

                return false;
            }
        }

        /// <summary>
        /// Formats the gap from startDate to ReminderDate as an ISO 8601 style duration
        /// "P{days}DT{hours}H{minutes}M". Weeks are folded back into days and every part is made
        /// positive, so the direction of the gap is lost; seconds are dropped.
        /// </summary>
        public static string CalcReminderDate(DateTime startDate, DateTime ReminderDate)
        {
            DateTime calcDate = startDate;
            int weeks = 0, days = 0, hour = 0, minutes = 0;

            // Whole weeks come from the floored day count. Long division truncates toward zero, so
            // a gap between minus seven and zero days gives zero weeks.
            weeks = (int)(checked((long)Math.Round(Math.Floor(ReminderDate.Subtract(calcDate).TotalDays))) / 7L);

            calcDate = calcDate.AddDays(weeks * 7);
            // Each step subtracts what is already accounted for, so days, hours and minutes are
            // each the remainder below the next larger unit.
            days = ReminderDate.Subtract(calcDate).Days;

            calcDate = calcDate.AddDays(days);
            hour = ReminderDate.Subtract(calcDate).Hours;

            calcDate = calcDate.AddHours(hour);
            minutes = ReminderDate.Subtract(calcDate).Minutes;

            // Example: a reminder 9 days 2 hours 30 minutes after the start gives 1 week, then 2
            // days, 2 hours and 30 minutes, which yields "P9DT2H30M". A reminder 1 hour 30 minutes
            // before the start gives 0 weeks, 0 days, -1 hour and -30 minutes, which yields
            // "P0DT1H30M".
            return "P" + Math.Abs(weeks * 7 + days).ToString() + "DT" + Math.Abs(hour).ToString() + "H" + Math.Abs(minutes).ToString() + "M";
        }
    }

}
