/*
 * Carries the settings of one email campaign as plain get/set properties with no validation. It
 * combines scalar values, two nested objects (SBSender and SBRecipients) and a free-form JObject
 * of parameters. Nothing enforces which fields go together: htmlContent, htmlUrl and templateId
 * can all be set at once, as can abTesting, subjectA and subjectB, and the caller decides what to
 * fill. Value-type fields start at false or 0, so an object that is only partly filled still
 * reports those defaults.
 */
using System;
using Newtonsoft.Json.Linq;

namespace OBRIVIA.SendinBlueResourcesTypes
{
    [Serializable()]
    public class SBEmailCampaign
    {
        private string _tag;
        /// <summary>
        /// A nested object that stays null until assigned; its name, email and id are set on the
        /// SBSender instance itself.
        /// </summary>
        private SBSender _sender;
        private string _name;
        private string _htmlContent;
        private string _htmlUrl;
        /// <summary>
        /// Nullable, unlike the other int fields, so an unset template id stays null and can be
        /// told apart from an id of 0. splitRule, winnerDelay, initialQuota and increaseRate have
        /// no such unset state and read 0.
        /// </summary>
        private int? _templateId;
        /// <summary>
        /// Held as a string rather than a DateTime, so no parsing or time-zone handling happens
        /// here; the text is kept exactly as the caller sets it.
        /// </summary>
        private string _scheduledAt;
        private string _subject;
        private string _replyTo;
        private string _toField;
        /// <summary>
        /// A reference type, so the getter hands out the same SBRecipients instance, and changes
        /// made through it are visible here.
        /// </summary>
        private SBRecipients _recipients;
        private string _attachmentUrl;
        private bool _inlineImageActivation;
        private bool _mirrorActive;
        private bool _recurring;
        private string _footer;
        private string _header;
        private string _utmCampaign;
        /// <summary>
        /// A free-form JSON object, so any parameter names can be carried without a matching class.
        /// </summary>
        private JObject _params;
        private bool _sendAtBestTime;
        /// <summary>
        /// Stored independently of subjectA, subjectB, splitRule, winnerCriteria and winnerDelay;
        /// setting this to false leaves those values in place.
        /// </summary>
        private bool _abTesting;
        private string _subjectA;
        private string _subjectB;
        /// <summary>
        /// A plain int with no range check; any value, including a negative one, is accepted as
        /// set.
        /// </summary>
        private int _splitRule;
        private string _winnerCriteria;
        private int _winnerDelay;
        /// <summary>
        /// Independent of initialQuota and increaseRate, which keep their values (0 by default)
        /// whatever this flag holds.
        /// </summary>
        private bool _ipWarmupEnable;
        private int _initialQuota;
        private int _increaseRate;
        
        public string tag {
                get { 
                return _tag;
            }
                set {
                this._tag = value;
            }
        }

        public SBSender sender {
                get { 
                return _sender;
            }
                set {
                this._sender = value;
            }
        }

        public string name {
                get { 
                return _name;
            }
                set {
                this._name = value;
            }
        }

        public string htmlContent {
                get { 
                return _htmlContent;
            }
                set {
                this._htmlContent = value;
            }
        }

        public string htmlUrl {
                get { 
                return _htmlUrl;
            }
                set {
                this._htmlUrl = value;
            }
        }

        public int? templateId {
                get { 
                return _templateId;
            }
                set {
                this._templateId = value;
            }
        }

        public string scheduledAt {
                get { 
                return _scheduledAt;
            }
                set {
                this._scheduledAt = value;
            }
        }

        public string subject {
                get { 
                return _subject;
            }
                set {
                this._subject = value;
            }
        }

        public string replyTo {
                get { 
                return _replyTo;
            }
                set {
                this._replyTo = value;
            }
        }

        public string toField {
                get { 
                return _toField;
            }
                set {
                this._toField = value;
            }
        }

        public SBRecipients recipients {
                get { 
                return _recipients;
            }
                set {
                this._recipients = value;
            }
        }

        public string attachmentUrl {
                get { 
                return _attachmentUrl;
            }
                set {
                this._attachmentUrl = value;
            }
        }

        public bool inlineImageActivation {
                get { 
                return _inlineImageActivation;
            }
                set {
                this._inlineImageActivation = value;
            }
        }

        public bool mirrorActive {
                get { 
                return _mirrorActive;
            }
                set {
                this._mirrorActive = value;
            }
        }

        public bool recurring {
                get { 
                return _recurring;
            }
                set {
                this._recurring = value;
            }
        }

        public string footer {
                get { 
                return _footer;
            }
                set {
                this._footer = value;
            }
        }

        public string header {
                get { 
                return _header;
            }
                set {
                this._header = value;
            }
        }

        public string utmCampaign {
                get { 
                return _utmCampaign;
            }
                set {
                this._utmCampaign = value;
            }
        }

        public JObject @params {
                get { 
                return _params;
            }
                set {
                this._params = value;
            }
        }

        public bool sendAtBestTime {
                get { 
                return _sendAtBestTime;
            }
                set {
                this._sendAtBestTime = value;
            }
        }

        public bool abTesting {
                get { 
                return _abTesting;
            }
                set {
                this._abTesting = value;
            }
        }

        public string subjectA {
                get { 
                return _subjectA;
            }
                set {
                this._subjectA = value;
            }
        }

        public string subjectB {
                get { 
                return _subjectB;
            }
                set {
                this._subjectB = value;
            }
        }

        public int splitRule {
                get { 
                return _splitRule;
            }
                set {
                this._splitRule = value;
            }
        }

        public string winnerCriteria {
                get { 
                return _winnerCriteria;
            }
                set {
                this._winnerCriteria = value;
            }
        }

        public int winnerDelay {
                get { 
                return _winnerDelay;
            }
                set {
                this._winnerDelay = value;
            }
        }

        public bool ipWarmupEnable {
                get { 
                return _ipWarmupEnable;
            }
                set {
                this._ipWarmupEnable = value;
            }
        }

        public int initialQuota {
                get { 
                return _initialQuota;
            }
                set {
                this._initialQuota = value;
            }
        }

        public int increaseRate {
                get { 
                return _increaseRate;
            }
                set {
                this._increaseRate = value;
            }
        }
    }
}
