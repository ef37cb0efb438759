using System.Globalization;
using OBRIVIA.Data;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Localization
{
    public enum eTranslation_Areas
    {
        B_CRM_Listas, Buttons, CRM, CRMArea, Config, Configuration, Controllers, Core, Custom, CustomField, Description,
        ENGLISH_SUGGEST_VALUES, ERPTools, Entities, ErrorMessages, Errors, Gastos, Guicolors, Knowledge_base, Labels, Messages,
        Module, OBRIVIA_APPLICATION, OBRIVIA_CATEGORY, OBRIVIA_PROCESS, OBRIVIA_VARIABLE, OS, Objects, Others, Processes,
        Properties, Reports, SERVER, SaveSettings, Shortcut, SimpleUI, SysTran, UIJavaScript, UI_AREA, UserInterface,
        catTranslationID_UI_Generic, eUI_Fields
    }

    /// <summary>Texts in the user's language, from the configuration database's sysTranslation table.</summary>
    public class Translator
    {
        /// <summary>The text's translation for the current UI language, or the text itself when it has none.</summary>
        public string Translate(string text, eTranslation_Areas area = eTranslation_Areas.UserInterface)
        {
            if (Util.IsBlank(text))
            {
                return text;
            }
            object translation = new DataManager().GetValue(
                "select Translation from sysTranslation where Area = @Area and Text = @Text and Language = @Language",
                new BaseCollection { { "@Area", area.ToString() }, { "@Text", text }, { "@Language", CultureInfo.CurrentUICulture.TwoLetterISOLanguageName } });
            return Util.IsBlank(translation) ? text : translation.ToString();
        }

        /// <summary>The text with each marker [[text]] replaced by its translation.</summary>
        public string TranslateMarker(string text)
        {
            return System.Text.RegularExpressions.Regex.Replace(text, @"\[\[(.+?)\]\]", m => Translate(m.Groups[1].Value));
        }
    }
}
