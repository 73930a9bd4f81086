using System.IO;
using DevComponents.DotNetBar;
using LanguageResources;
using Xunit;

namespace Product.Tests.Common
{
    public class LanguageResourcesTests
    {
        [Fact]
        public void GetPhrase_AnswersKnownKeyInChosenLanguageAndUnknownKeyAsAsked()
        {
            using (var data = typeof(clsLanguageResources).Assembly.GetManifestResourceStream("LanguageResources.Phrases.english.txt"))
            {
                Assert.Contains("Send File(s)\tSend File(s)\n", new StreamReader(data).ReadToEnd());
            }

            var resources = new clsLanguageResources("en");
            Assert.Equal("Send File(s)", resources.GetPhrase("Send File(s)"));
            Assert.Equal("Sending: ", resources.GetPhrase("Sending: ", null));
            Assert.Equal("No such phrase", resources.GetPhrase("No such phrase", null));

            // No Chinese phrases ship: chineseGB reads English.
            var chinese = new clsLanguageResources(clsLanguageResources.Languages.chineseGB);
            Assert.Equal("Log Viewer", chinese.GetPhrase("Log Viewer", null));
            Assert.Equal("Run Console", clsLanguageResources.GetPhraseStat("Run Console"));
        }

        [Fact]
        public void Language_AcceptsNamesNumbersAndCultureNames()
        {
            var resources = new clsLanguageResources("en");
            resources.Language = "zh-CN";
            Assert.Equal("chineseGB", resources.Language);
            resources.Language = "1";
            Assert.Equal("chineseGB", resources.Language);
            resources.Language = "fr-FR";
            Assert.Equal("english", resources.Language);
            Assert.Equal("chineseGB", new clsLanguageResources("chineseGB").Language);
        }

        [Fact]
        public void LocalizeMessageBoxString_TranslatesButtonCaptionsOnly()
        {
            var resources = new clsLanguageResources("en");
            var yes = new LocalizeEventArgs { Key = LocalizationKeys.MessageBoxYesButton };
            resources.LocalizeMessageBoxString(null, yes);
            Assert.True(yes.Handled);
            Assert.Equal("Yes", yes.LocalizedValue);

            var other = new LocalizeEventArgs { Key = "superTooltip", LocalizedValue = "kept" };
            resources.LocalizeMessageBoxString(null, other);
            Assert.False(other.Handled);
            Assert.Equal("kept", other.LocalizedValue);
        }
    }
}
