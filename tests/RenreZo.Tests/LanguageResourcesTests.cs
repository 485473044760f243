using System;
using System.IO;
using Microsoft.Win32;
using RenreZo;
using Xunit;

public class LanguageResourcesTests
{
    [Fact]
    public void PhraseIsTranslatedForALanguageSetByNumber()
    {
        string dir = Path.Combine(Path.GetTempPath(), "rz" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        // The user's choice in the registry: -1 follows the language the system sets.
        const string key = @"HKEY_CURRENT_USER\SOFTWARE\Taltetra Solutions Ltd\TaltetraV3";
        object old = Registry.GetValue(key, "Language", null);
        Registry.SetValue(key, "Language", -1);
        // Columns: English, example, French, Spanish, German, Portuguese, Chinese, Dutch,
        // Japanese, Norwegian, Arabic; lines end in CR LF.
        File.WriteAllText(Path.Combine(dir, "LanguageResources.txt"),
            "Score {0} of {1}\t\tPoints {0} sur {1}\t\t\t\t\t\t\tPoeng {0} av {1}\tAR {1}/{0}\t\r\n" +
            "Send\t\tEnvoyer\t\t\t\t\t\t\t\t\t\r\n");
        string cwd = Directory.GetCurrentDirectory();
        Directory.SetCurrentDirectory(dir);
        try
        {
            var res = new clsLanguageResources(Languages.English);
            Assert.Equal("Score 7 of 10", res.GetPhrase("Score {0} of {1}", "7", "10"));

            Assert.True(res.SystemSetLanguage(9));
            Assert.Equal("AR 10/7", res.GetPhrase("Score {0} of {1}", "7", "10"));
            // No Arabic text for the phrase, or no phrase at all: the English stands.
            Assert.Equal("Send", res.GetPhrase("Send"));
            Assert.Equal("Never translated", res.GetPhrase("Never translated"));

            Assert.True(res.SystemSetLanguage(8));
            Assert.Equal("Poeng 7 av 10", res.GetPhrase("Score {0} of {1}", "7", "10"));
        }
        finally
        {
            Directory.SetCurrentDirectory(cwd);
            if (old != null) Registry.SetValue(key, "Language", old);
            Directory.Delete(dir, true);
        }
    }
}
