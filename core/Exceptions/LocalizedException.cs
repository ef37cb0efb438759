using System;

namespace OBRIVIA.Exceptions
{
    /// <summary>An error whose message is shown to the user, in the user's language, with its severity.</summary>
    [Serializable]
    public class LocalizedException : Exception
    {
        public enum SeverityTypes
        {
            Info, Message, ProgrammerInformation, Warning, HighWarning, Alert, Medium, High, Severe,
            Error, ERROR = Error, Exception, ApplicationError, Critical, Critic = Critical, Fatal, FatalError
        }

        public SeverityTypes Severity { get; }

        public LocalizedException(string message, SeverityTypes severity = SeverityTypes.Error)
            : base(message)
        {
            Severity = severity;
        }

        public LocalizedException(Exception inner, SeverityTypes severity = SeverityTypes.Error)
            : base(inner.Message, inner)
        {
            Severity = severity;
        }

        public LocalizedException(Exception inner, SeverityTypes severity, params object[] args)
            : this(inner, severity)
        {
        }

        /// <summary>A message whose markers ___1, ___2, ... are replaced by the arguments in order.</summary>
        public LocalizedException(Exception inner, string message, params object[] args)
            : base(Format(message, args), inner)
        {
            Severity = SeverityTypes.Error;
        }

        public LocalizedException(string message, params string[] args)
            : base(Format(message, args))
        {
            Severity = SeverityTypes.Error;
        }

        public LocalizedException(string message, SeverityTypes severity, params object[] args)
            : base(Format(message, args))
        {
            Severity = severity;
        }

        /// <summary>A message whose markers {0}, {1}, ... (or ___1, ___2, ...) are replaced by the arguments in order.</summary>
        public LocalizedException(string message, params object[] args)
            : base(Format(message, args))
        {
            Severity = SeverityTypes.Error;
        }

        private static string Format(string message, object[] args)
        {
            for (int i = (args?.Length ?? 0) - 1; i >= 0; i--)
            {
                message = message.Replace("___" + (i + 1), Convert.ToString(args[i])).Replace("{" + i + "}", Convert.ToString(args[i]));
            }
            return message;
        }

        /// <summary>Throws the error as a LocalizedException, as it stands if it already is one.</summary>
        public static void ThrowLocalizedException(Exception e, SeverityTypes severity = SeverityTypes.Error)
        {
            if (e is LocalizedException)
            {
                throw e;
            }
            throw new LocalizedException(e, severity);
        }
    }
}
