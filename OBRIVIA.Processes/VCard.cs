/*
 * Builds an electronic business card from a fixed set of contact fields and mails it. The
 * constructor sets every field once and generates a GUID string when none is passed. Send formats
 * the card three ways: VCardBody becomes a .vcf attachment, and BodyText and BodyHTML become the
 * plain and HTML alternatives of the message. It then sends the mail over SMTP using either the
 * logged-in user's mail account or the configured defaults. Envia_Vcard runs this once per data
 * row, sending every card to the same address and reporting the outcome through a ProcessHelper.
 */
using System;
using System.Data;
using System.IO;
using System.Net;
using System.Net.Mail;
using System.Text;
using OBRIVIA.Localization;
using OBRIVIA.Objects;
using OBRIVIA.Processing;
using OBRIVIA.Security;
using OBRIVIA.Utilities.General;
using OBRIVIA.Web;
using oa;

namespace OBRIVIA {
    public class VCard
    {
        private string _FirstName;

        private string _LastName;

        private string _CompanyName;

        private string _JobTitle;

        private string _StreetAddress;

        private string _Zip;

        private string _City;

        private string _CountryName;

        private string _Phone;

        private string _Mobile;

        private string _Fax;

        private string _Email;

        private string _HomePage;
        
        /// <summary>
        /// Set from the caller's aGuid or, when Util.IsBlank reports that blank, from a freshly
        /// generated GUID. It appears only in VCardBody's output, not in the text or HTML bodies.
        /// </summary>
        private string _PromoCode;

        /// <summary>
        /// Public and not set by the constructor, so it must be assigned before Send or VCardBody
        /// runs for the picture to be included in the card.
        /// </summary>
        public byte[] Image;

        public VCard(string aFirstName, string aLastName, string aCompanyName, string aJobTitle, string aStreetAddress, string aZip, string aCity, string aCountryName, string aPhone, string aMobile, string aFax, string aEmail, string aHomePage, string aGuid)
        {
            _FirstName = aFirstName;
            _LastName = aLastName;
            _CompanyName = aCompanyName;
            _JobTitle = aJobTitle;
            _StreetAddress = aStreetAddress;
            _Zip = aZip;
            _City = aCity;
            _CountryName = aCountryName;
            _Phone = aPhone;
            _Mobile = aMobile;
            _Fax = aFax;
            _Email = aEmail;
            _HomePage = aHomePage;
			// A blank aGuid gets a new random GUID per instance, so two cards built from the same
			// data without one carry different values; a non-blank aGuid is kept as given.
			if (Util.IsBlank(aGuid))
			{
				_PromoCode = Guid.NewGuid().ToString();
			}else{
				_PromoCode = aGuid;
			}
        }
		
		/// <summary>
		/// Any failure, from the configuration lookup to SMTP delivery, is rethrown as an
		/// InvalidOperationException that carries only the original message, so callers lose the
		/// original type and stack trace.
		/// </summary>
		public void Send(string ToEmail)
        {
            Translator t=new Translator();

            try {
                dynamic mailaccount = System.Configuration.ConfigurationManager.GetSection(oi.Ml());
                // The default sender is read from the config section's @__id_Account member
                // through dynamic, so a missing member fails only at run time and lands in the
                // catch below.
                string AccountName = (string)mailaccount.@__id_Account;
                EmailAccount UserEmailAccount = null;
                // The user's own mail settings are consulted only when the user is logged in and
                // ConfToken is not blank; otherwise UserEmailAccount stays null and every later
                // branch keeps the defaults.
                if (GlobalVars.IsLoggedIn && !Util.IsBlank(GlobalVars.ConfToken))
                {
                    UserEmailAccount = GlobalVars.ConfToken.UserSecurity.EmailAccountSettings;
                }
                if (UserEmailAccount != null)
                {
                    AccountName = UserEmailAccount.Account;
                }
                
                System.Net.Mime.ContentType TextContentType = new System.Net.Mime.ContentType(oi.Mm());
                System.Net.Mime.ContentType HTMLContentType = new System.Net.Mime.ContentType(oi.kB());

                string MessageSubject = t.Translate(oi.Nn(), eTranslation_Areas.OS) + this._FirstName + " " + this._LastName;

                // From is built from AccountName, which already holds the user's account when
                // there is one. The later From reassignment keeps that address and adds
                // VisibleName as the display name.
                MailMessage MailMsg = new MailMessage(AccountName, ToEmail, MessageSubject, oi.a());
                byte[] VCardContent = Encoding.UTF8.GetBytes(VCardBody());
                var vCardStream = new MemoryStream();
                vCardStream.Write(VCardContent, 0, VCardContent.Length);
                // Rewinds the stream after writing; left at the end, the stream would give the
                // attachment no bytes to read.
                vCardStream.Seek(0, SeekOrigin.Begin);

                var mediaType = new System.Net.Mime.ContentType
                {
                    MediaType = oi.HO(),
                    Name = "ContactInformation.vcf"
                };
                Attachment attachmentVCard = new Attachment(vCardStream, mediaType);

                MailMsg.Attachments.Add(attachmentVCard);

                // The plain view is added before the HTML view. In a MIME multipart/alternative
                // body the last part is the preferred one, so clients able to show HTML pick that
                // view.
                var plainView = AlternateView.CreateAlternateViewFromString(BodyText(), TextContentType);
                MailMsg.AlternateViews.Add(plainView);

                var htmlView = AlternateView.CreateAlternateViewFromString(BodyHTML(), HTMLContentType);
                MailMsg.AlternateViews.Add(htmlView);

                // The parameterless SmtpClient takes its host, port and credentials from the
                // application's mail configuration. These are replaced only when the user has a
                // mail account of their own.
                SmtpClient SmtpClient = new SmtpClient();
               
                if (UserEmailAccount != null)
                {
                    SmtpClient.Host = UserEmailAccount.SMTPHost;
                    SmtpClient.Credentials = new NetworkCredential(UserEmailAccount.UserName, UserEmailAccount.MailPassword);
                    SmtpClient.Port = UserEmailAccount.SMTPPort;
                    SmtpClient.EnableSsl = UserEmailAccount.UseSSL;
                    MailMsg.From = new MailAddress(UserEmailAccount.Account, UserEmailAccount.VisibleName);
                }
                
                SmtpClient.Send(MailMsg);
                MailMsg.Dispose();
            }
            catch (System.Exception ex) {
                throw new InvalidOperationException(ex.Message);
            }
        }
		
        /// <summary>
        /// Plain text representation of the electronic business card
        /// </summary>
        public string BodyText()
        {
            Translator t=new Translator();
            // Eight labels, each translated through Translator, are joined with oi fragments into
            // one format string. That string is formatted with eight arguments in this order: full
            // name, company, address, phone, mobile, fax, email and home page. The address joins
            // street, city, zip and country with oi.ka(), so the constructor's zip-before-city
            // order is swapped here.
            return
                String.Format(
                    t.Translate(oi.eR(), eTranslation_Areas.OS) + oi.No() + System.Environment.NewLine +
                    t.Translate(oi.ez(), eTranslation_Areas.OS) + oi.mA() + System.Environment.NewLine +
                    t.Translate(oi.NP(), eTranslation_Areas.OS) + oi.ma() + System.Environment.NewLine +
                    t.Translate(oi.at(), eTranslation_Areas.OS) + oi.mB() + System.Environment.NewLine +
                    t.Translate(oi.Np(), eTranslation_Areas.OS) + oi.mb() + System.Environment.NewLine +
                    t.Translate(oi.NQ(), eTranslation_Areas.OS) + oi.mC() + System.Environment.NewLine +
                    t.Translate(oi.Nq(), eTranslation_Areas.OS) + oi.NR() + System.Environment.NewLine +
                    t.Translate(oi.Nr(), eTranslation_Areas.OS) + oi.NS() + System.Environment.NewLine,
                    this._FirstName + " " + this._LastName,
                    this._CompanyName,
                    this._StreetAddress + oi.ka() + this._City + oi.ka() + this._Zip + oi.ka() + this._CountryName,
                    this._Phone,
                    this._Mobile,
                    this._Fax,
                    this._Email,
                    this._HomePage);
        }
		
        /// <summary>
        /// HTML representation of the electronic business card
        /// </summary>
        public string BodyHTML()
        {
            Translator t=new Translator();
            // Reuses the same eight translated labels and the same eight arguments as BodyText, in
            // the same order, with more oi fragments placed before and after them, each part
            // separated by Environment.NewLine.
            return
                String.Format(
                    oi.MV() + System.Environment.NewLine + oi.Mv() + System.Environment.NewLine + oi.MW() + System.Environment.NewLine + oi.Ns() + System.Environment.NewLine + oi.MX() + System.Environment.NewLine + oi.Mx() + System.Environment.NewLine + oi.MY() + System.Environment.NewLine + oi.My() + System.Environment.NewLine + oi.MZ() + System.Environment.NewLine + oi.NT() + System.Environment.NewLine + t.Translate(oi.eR(), eTranslation_Areas.OS) + oi.No() + System.Environment.NewLine + t.Translate(oi.ez(), eTranslation_Areas.OS) + oi.mA() + System.Environment.NewLine + t.Translate(oi.NP(), eTranslation_Areas.OS) + oi.ma() + System.Environment.NewLine + t.Translate(oi.at(), eTranslation_Areas.OS) + oi.mB() + System.Environment.NewLine + t.Translate(oi.Np(), eTranslation_Areas.OS) + oi.mb() + System.Environment.NewLine + t.Translate(oi.NQ(), eTranslation_Areas.OS) + oi.mC() + System.Environment.NewLine + t.Translate(oi.Nq(), eTranslation_Areas.OS) + oi.NR() + System.Environment.NewLine + t.Translate(oi.Nr(), eTranslation_Areas.OS) + oi.NS() + System.Environment.NewLine + oi.mc() + System.Environment.NewLine + oi.mD() + System.Environment.NewLine + oi.mc() + System.Environment.NewLine + oi.mE() + System.Environment.NewLine + oi.me() + System.Environment.NewLine + System.Environment.NewLine + oi.mF() + System.Environment.NewLine + oi.mf(), this._FirstName + " " + this._LastName, this._CompanyName, this._StreetAddress + oi.ka() + this._City + oi.ka() + this._Zip + oi.ka() + this._CountryName, this._Phone, this._Mobile, this._Fax, this._Email, this._HomePage);
        }
		
        /// <summary>
        /// Returns the body of the VCard
        /// </summary>
        public string VCardBody()
        {
            // AppendLine adds lines in a fixed order: two leading lines, then the name with last
            // name before first name, and the display name with first name before last name.
            // Company, home page, job title, phone, fax, mobile, email, the promo code and the
            // address follow.
            StringBuilder Ret=new StringBuilder();
            Ret.AppendLine(oi.Nt());
            Ret.AppendLine(oi.NU());
            Ret.AppendLine(oi.Nu() + this._LastName + oi.ka() + this._FirstName);
            Ret.AppendLine(oi.NV() + this._FirstName + " " + this._LastName);
            Ret.AppendLine(oi.Nv() + this._CompanyName);
            Ret.AppendLine(oi.NW() + this._HomePage);
            Ret.AppendLine(oi.Nw() + this._JobTitle);
            Ret.AppendLine(oi.NX() + this._Phone);
            Ret.AppendLine(oi.Nx() + this._Fax);
            Ret.AppendLine(oi.NY() + this._Mobile);
            Ret.AppendLine(oi.Ny() + this._Email);
            Ret.AppendLine(oi.NZ() + this._PromoCode);
            // Unlike BodyText, city and zip are separated by oi.nA(). For example, street S, city
            // C, zip Z and country K give S + oi.ka() + C + oi.nA() + Z + oi.ka() + K.
            Ret.AppendLine(oi.Nz() + this._StreetAddress + oi.ka() + this._City + oi.nA() + this._Zip + oi.ka() + this._CountryName);

            // The picture block is written only when Util.IsBlank does not report Image blank. It
            // is one line from oi.na(), the whole image as a single Base64 line, then an empty
            // line, all before the closing line.
            if (!Util.IsBlank(this.Image))
            {
                Ret.AppendLine(oi.na());
                Ret.AppendLine(Convert.ToBase64String(this.Image));
                Ret.AppendLine(String.Empty);
            }
            Ret.AppendLine(oi.nB());
            return Ret.ToString();
        }
		
        /// <summary>
        /// Sends a VCard to the given address for each row of the entity's data
        /// </summary>
        public static bool Envia_Vcard(EntityObject Entity, ProcessManager.ProcessHelper Ret, string email)
        {
            // Ret.Success becomes true only after every row was sent, so an empty table counts as
            // success with no mail sent.
            try { 
                 DataTable FormDataTable = Entity.GetDataView(oi.nb(), 0, 5000, oi.a(), oi.a(), oi.a(), null, null, false);
                
                foreach (DataRow FormDataRow in FormDataTable.Rows)
                {
                    // Each cell goes through ToString, so a DBNull cell becomes an empty string.
                    // The columns follow the constructor's order, including zip before city, and
                    // the last column is handed to the aGuid blank check.
                    VCard aVCard = new VCard(FormDataRow[oi.nC()].ToString(), FormDataRow[oi.nc()].ToString(), FormDataRow[oi.nD()].ToString(), FormDataRow[oi.nd()].ToString(), FormDataRow[oi.nE()].ToString(), FormDataRow[oi.dJ()].ToString(), FormDataRow[oi.dI()].ToString(), FormDataRow[oi.ne()].ToString(), FormDataRow[oi.at()].ToString(), FormDataRow[oi.Np()].ToString(), FormDataRow[oi.NQ()].ToString(), FormDataRow[oi.lI()].ToString(), FormDataRow[oi.nF()].ToString(), FormDataRow[oi.NL()].ToString());
                    // Every card goes to the same address. A throw from Send ends the loop, and
                    // cards for earlier rows have already been sent.
                    aVCard.Send(email);
                }
                Ret.Success = true;
                return true; 
            }
            catch (Exception ex)
            {
                // Only the failure's message is kept, wrapped in a new Exception; since Send has
                // already rewrapped it once, the original type and stack trace are gone.
                Ret.Success = false;
                Ret.LastException = new System.Exception(ex.Message); 
                return false;
            }
        }
    }
}
