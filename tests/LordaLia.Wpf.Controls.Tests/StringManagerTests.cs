/*
 * Tests that StringManager reads key=value lines from Strings/Strings.<language>.txt under a given
 * folder. The first test writes two small language files to a temporary folder, which it deletes
 * afterwards. It shows that loading a second language empties and refills the same dictionary, and
 * that only the first '=' separates a key from its value. The second test loads every shipped
 * language from the test program's folder and checks that each one has every key the English file
 * has.
 */
using System;
using System.IO;
using System.Linq;
using LordaLia.Wpf.Controls;
using Xunit;

namespace LordaLia.Wpf.Controls.Tests
{
    public class StringManagerTests
    {
        private static readonly string[] ShippedLanguages = { "EN", "IT", "FR", "DE", "ES", "RU", "PT", "CZ" };

        [Fact]
        public void LoadStrings_ClearsAndRefillsTheSameDictionary()
        {
            string dir = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(dir, "Strings"));
            try
            {
                File.WriteAllText(Path.Combine(dir, "Strings", "Strings.AA.txt"), "ONE=1\nTWO=a=b\n");
                File.WriteAllText(Path.Combine(dir, "Strings", "Strings.BB.txt"), "ONE=uno\n");
                StringManager strings = new StringManager();
                // The reference is kept so the test can show that a later load fills this same
                // object rather than a new one.
                var kept = strings.Strings;

                strings.LoadStrings("AA", dir);
                // The line "TWO=a=b" gives the value "a=b", so only the first '=' ends the key.
                Assert.Equal("a=b", strings["TWO"]);
                strings.LoadStrings("BB", dir);

                Assert.Same(kept, strings.Strings);
                Assert.Equal("uno", kept["ONE"]);
                // TWO came only from AA, so loading BB leaves nothing of the earlier language.
                Assert.False(kept.ContainsKey("TWO"));
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }

        [Fact]
        public void LoadStrings_ReadsEveryShippedLanguageBesideTheProgramWithEveryEnglishKey()
        {
            string baseDir = AppDomain.CurrentDomain.BaseDirectory;
            StringManager english = new StringManager();
            english.LoadStrings("EN", baseDir);
            // A key that is not loaded gives "???"; the check for missing keys further down relies
            // on this.
            Assert.Equal("???", english["NO_SUCH_KEY"]);

            foreach (string language in ShippedLanguages)
            {
                StringManager strings = new StringManager();
                strings.LoadStrings(language, baseDir);
                if (language == "IT")
                    Assert.Equal("Annulla", strings["CANCEL"]);
                // Each English key that gives "???" in this language is listed, so the failure
                // message names every missing key.
                string[] missing = english.Strings.Keys.Where(key => strings[key] == "???").ToArray();
                Assert.True(missing.Length == 0, language + " lacks: " + string.Join(", ", missing));
            }
        }
    }
}
