using System;
using System.Collections.Generic;
using System.Data;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using OBRIVIA.Exceptions;
using OBRIVIA.Objects.Settings;
using OBRIVIA.Utilities.General;

namespace OBRIVIA.Environment
{
    /// <summary>The system's templates (sysDefaultTemplate) by name, each loaded on first use.</summary>
    [Serializable]
    public class DefaultTemplateCollection
    {
        private readonly Dictionary<string, DefaultTemplate> loaded = new Dictionary<string, DefaultTemplate>(StringComparer.OrdinalIgnoreCase);
        private readonly ConfToken confToken;

        public DefaultTemplateCollection(ConfToken confToken)
        {
            this.confToken = confToken;
        }

        public DefaultTemplate this[string templateName]
        {
            get
            {
                lock (loaded)
                {
                    if (!loaded.TryGetValue(templateName, out DefaultTemplate template))
                    {
                        DataManager dm = confToken.GetDataManager(confToken.ConnStringId);
                        DataTable row = dm.DataTable("select * from sysDefaultTemplate where TemplateName = @TemplateName", new BaseCollection { { "@TemplateName", templateName } }) ?? throw dm.LastException;
                        if (row.Rows.Count == 0)
                        {
                            throw new LocalizedException("Template " + templateName + " is not configured.");
                        }
                        template = new DefaultTemplate();
                        ObjectProperty.Fill(template, row.Rows[0]);
                        loaded[templateName] = template;
                    }
                    return template;
                }
            }
        }
    }
}
