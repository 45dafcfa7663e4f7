using System.Collections.Generic;
using System.IO;
using Brimeto.Technology;
using Xunit;

namespace Brimeto.Tests
{
    public class MsgLibTests
    {
        private static string TempFile(string ext) => Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() + ext);

        [Fact]
        public void SavedAilIsReadBackPerLanguage()
        {
            var file = TempFile(".ail");
            var strings = new Dictionary<string, Dictionary<string, string>>
            {
                ["albl_Tower"] = new Dictionary<string, string> { ["german"] = "Turm", ["english"] = "Tower" },
            };
            new MsgLib().MsgSaveAil(file, strings);

            var lib = new MsgLib();
            lib.MsgReadAil(file);

            Assert.Equal("Turm", lib.GetString("albl_Tower", "german"));
            Assert.Equal("Tower", lib.GetString("albl_Tower", "english"));
            Assert.Contains("english", lib.GetLanguages());
        }

        [Fact]
        public void SavedTextWithQuotesIsReadBack()
        {
            var file = TempFile(".ail");
            var strings = new Dictionary<string, Dictionary<string, string>>
            {
                ["albl_Leg"] = new Dictionary<string, string> { ["english"] = "Leg \"A\" in C:\\temp" },
            };
            new MsgLib().MsgSaveAil(file, strings);

            var lib = new MsgLib();
            lib.MsgReadAil(file);

            Assert.Equal("Leg \"A\" in C:\\temp", lib.GetString("albl_Leg", "english"));
        }

        [Fact]
        public void NoLanguageSelectedGivesEmptyText()
        {
            var file = TempFile(".ail");
            File.WriteAllText(file, "string albl_Leg\n{\n    entry = (\"english\", \"Leg\");\n};\n");
            var lib = new MsgLib();
            lib.MsgReadAil(file);

            Assert.Equal(string.Empty, lib.GetString("albl_Leg"));
            lib.Language = "english";
            Assert.Equal("Leg", lib.GetString("albl_Leg"));
        }

        [Fact]
        public void IsNameAllowsDigitsOnlyAfterTheFirstCharacter()
        {
            Assert.True(MsgLib.IsName("a1"));
            Assert.False(MsgLib.IsName("1a"));
            Assert.False(MsgLib.IsName("a b"));
        }
    }
}
