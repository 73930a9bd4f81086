using System.Linq;
using System.Text;
using Icu;
using Xunit;

namespace Product.Tests.Policy
{
    public class IcuTests
    {
        [Fact]
        public void BreakWords_KeepsWordsAndNumbersOnly_WhenAskedFor()
        {
            var words = BreakIterator.BreakWords("Hello, world 42!", BreakIterator.WordBreakType.WordAny).ToList();
            Assert.Equal(new[] { "Hello", "world", "42" }, words);
            Assert.Equal("Hello, world 42!", string.Concat(BreakIterator.BreakWords("Hello, world 42!")));
        }

        [Fact]
        public void Normalize_ComposesAndDecomposes()
        {
            Assert.Equal("fi2", Normalizer2.Normalize("\uFB01\u00B2", NormalizationForm.FormKC));
            Assert.Equal("e\u0301", Normalizer2.Normalize("\u00E9", NormalizationForm.FormD));
            Assert.Equal("\u00E9", Normalizer2.Normalize("e\u0301", NormalizationForm.FormC));
        }

        [Fact]
        public void FoldCase_FoldsFullCase()
        {
            Assert.Equal("strasse \u03C3", UString.FoldCase("STRAßE \u03A3"));
        }
    }
}
