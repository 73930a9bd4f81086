using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using System.Threading;
using DevComponents.DotNetBar;

namespace LanguageResources
{
    /// <summary>
    /// Translates the programs' English phrases into the chosen language. The phrases ship as
    /// embedded text files Phrases/&lt;language&gt;.txt, one "English phrase TAB translation" a line.
    /// A language without its file falls back to English; a phrase no file knows is returned as
    /// it was asked for.
    /// </summary>
    public class clsLanguageResources
    {
        public enum Languages
        {
            english = 0,
            chineseGB = 1
        }

        private static readonly Dictionary<Languages, Dictionary<string, string>> s_Phrases =
            new Dictionary<Languages, Dictionary<string, string>>();
        private static readonly object s_PhrasesLock = new object();
        private static Languages s_SystemLanguage = Languages.english;

        private Languages m_Language;

        public clsLanguageResources(string language)
        {
            m_Language = ParseLanguage(language);
        }

        public clsLanguageResources(Languages language)
        {
            m_Language = language;
        }

        /// <summary>
        /// The language's name; set it with a language name, its number or a culture name
        /// ("en-GB", "zh-CN").
        /// </summary>
        public string Language
        {
            get { return m_Language.ToString(); }
            set { m_Language = ParseLanguage(value); }
        }

        public string GetPhrase(string englishPhraseToTranslate, params string[] variables)
        {
            string phrase = Lookup(m_Language, englishPhraseToTranslate);
            if (variables != null && variables.Length > 0)
            {
                phrase = string.Format(CultureInfo.InvariantCulture, phrase, variables);
            }
            return phrase;
        }

        /// <summary>
        /// The phrase in the language last set by SystemSetLanguage (English until then).
        /// </summary>
        public static string GetPhraseStat(string englishPhraseToTranslate)
        {
            return Lookup(s_SystemLanguage, englishPhraseToTranslate);
        }

        /// <summary>
        /// Sets this object's language and the process-wide one of GetPhraseStat; with
        /// setThreadCulture the current thread's UI culture follows.
        /// </summary>
        public void SystemSetLanguage(string language, bool setThreadCulture)
        {
            m_Language = ParseLanguage(language);
            s_SystemLanguage = m_Language;
            if (setThreadCulture)
            {
                Thread.CurrentThread.CurrentUICulture = CultureInfo.GetCultureInfo(m_Language == Languages.chineseGB ? "zh-CN" : "en-GB");
            }
        }

        /// <summary>
        /// Handler for DotNetBar's LocalizationKeys.LocalizeString: translates the message box
        /// button captions.
        /// </summary>
        public void LocalizeMessageBoxString(object sender, LocalizeEventArgs e)
        {
            string phrase;
            switch (e.Key)
            {
                case LocalizationKeys.MessageBoxOkButton: phrase = "OK"; break;
                case LocalizationKeys.MessageBoxCancelButton: phrase = "Cancel"; break;
                case LocalizationKeys.MessageBoxYesButton: phrase = "Yes"; break;
                case LocalizationKeys.MessageBoxNoButton: phrase = "No"; break;
                case LocalizationKeys.MessageBoxAbortButton: phrase = "Abort"; break;
                case LocalizationKeys.MessageBoxRetryButton: phrase = "Retry"; break;
                case LocalizationKeys.MessageBoxIgnoreButton: phrase = "Ignore"; break;
                default: return;
            }
            e.LocalizedValue = GetPhrase(phrase);
            e.Handled = true;
        }

        private static Languages ParseLanguage(string language)
        {
            if (string.IsNullOrEmpty(language))
            {
                return Languages.english;
            }

            int number;
            if (int.TryParse(language, NumberStyles.Integer, CultureInfo.InvariantCulture, out number))
            {
                return Enum.IsDefined(typeof(Languages), number) ? (Languages)number : Languages.english;
            }

            Languages named;
            if (Enum.TryParse(language, true, out named) && Enum.IsDefined(typeof(Languages), named))
            {
                return named;
            }

            // Culture names: simplified Chinese (zh, zh-CN, zh-SG, zh-Hans) is chineseGB; every
            // other culture reads English.
            string culture = language.ToLowerInvariant();
            if (culture == "zh" || culture == "zh-cn" || culture == "zh-sg" || culture.StartsWith("zh-hans"))
            {
                return Languages.chineseGB;
            }
            return Languages.english;
        }

        private static string Lookup(Languages language, string englishPhrase)
        {
            if (englishPhrase == null)
            {
                return "";
            }

            string phrase;
            if (PhrasesOf(language).TryGetValue(englishPhrase, out phrase) ||
                PhrasesOf(Languages.english).TryGetValue(englishPhrase, out phrase))
            {
                return phrase;
            }
            return englishPhrase;
        }

        private static Dictionary<string, string> PhrasesOf(Languages language)
        {
            lock (s_PhrasesLock)
            {
                Dictionary<string, string> phrases;
                if (!s_Phrases.TryGetValue(language, out phrases))
                {
                    phrases = Load(language);
                    s_Phrases[language] = phrases;
                }
                return phrases;
            }
        }

        private static Dictionary<string, string> Load(Languages language)
        {
            Dictionary<string, string> phrases = new Dictionary<string, string>(StringComparer.Ordinal);
            Stream stream = typeof(clsLanguageResources).Assembly.GetManifestResourceStream("LanguageResources.Phrases." + language + ".txt");
            if (stream == null)
            {
                return phrases;
            }

            using (StreamReader reader = new StreamReader(stream, Encoding.UTF8))
            {
                string line;
                while ((line = reader.ReadLine()) != null)
                {
                    int tab = line.IndexOf('\t');
                    if (tab > 0)
                    {
                        phrases[line.Substring(0, tab)] = line.Substring(tab + 1);
                    }
                }
            }
            return phrases;
        }
    }
}
