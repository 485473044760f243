using System;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Xml;
using utils;
using Xunit;

public class Note
{
    public string Title;
    public int Mark;
}

public class UtilsTests
{
    [Fact]
    public void XmlSerialiseToFileAndStringAndBack()
    {
        var note = new Note { Title = "Essay <1>", Mark = 7 };
        string file = Path.GetTempFileName();
        XMLSerialize.FileSerialize(file, note, typeof(Note), false, false);
        var back = (Note)XMLSerialize.FileDeserialize(file, typeof(Note), false, false);
        Assert.Equal("Essay <1>", back.Title);
        Assert.Equal(7, back.Mark);

        string xml = XMLSerialize.StringSerialize(note, typeof(Note), false, false);
        Assert.Equal(7, ((Note)XMLSerialize.StringDeserialize(xml, typeof(Note), false, false)).Mark);
        // Text that is no XML of the type is reported as an invalid file.
        Assert.Throws<InvalidFileException>(() => XMLSerialize.StringDeserialize("not xml", typeof(Note), false, false));
        File.Delete(file);
    }

    [Fact]
    public void FontGoesToAnXmlAttributeAndBack()
    {
        var sb = new StringBuilder();
        using (var w = XmlWriter.Create(sb))
        {
            w.WriteStartElement("Q");
            SerializeHelper.XMLSerializeFontAsAttrib(new Font(FontFamily.GenericSansSerif, 12f, FontStyle.Bold), "Font", w);
            w.WriteEndElement();
        }
        var doc = new XmlDocument();
        doc.LoadXml(sb.ToString());
        Font f = SerializeHelper.XMLDeserializeFontFromSz(doc.DocumentElement.GetAttribute("Font"));
        Assert.Equal(12f, f.Size);
        Assert.True(f.Bold);
    }

    [Fact]
    public void CompressThenDecompressGivesTheBytesBack()
    {
        byte[] data = Encoding.UTF8.GetBytes(string.Concat(Enumerable.Repeat("exam answer ", 500)));
        byte[] packed = Compression.CompressByte(data);
        Assert.True(packed.Length < data.Length);
        Assert.Equal(data, Compression.DecompressByte(packed));
        Assert.Null(Compression.DecompressByte(new byte[] { 1, 2, 3, 4 }));
    }

    [Fact]
    public void LogWritesConfiguredCategoryAndErrorsToTheCriticalFile()
    {
        string name = "utilstest" + Guid.NewGuid().ToString("N").Substring(0, 8);
        string old = File.Exists(Log.LogFileLocation) ? File.ReadAllText(Log.LogFileLocation) : null;
        try
        {
            // Levels "01": the second value after None, Error, only.
            File.WriteAllText(Log.LogFileLocation,
                "<Logging FileName=\"" + name + "\"><Cat Name=\"" + name + ".*\" Levels=\"01\"/></Logging>");
            Log.LogMessage(name + ".part", LogLevel.Backend, "not logged {0}", 1);
            Log.LogMessage(name + ".part", LogLevel.Error, "failed {0}", 42);
            Log.LogMessage(name + ".part", LogLevel.Error, "braces {kept}");

            string[] files = new string[0];
            for (int i = 0; i < 100 && files.Length == 0; i++)
            {
                Thread.Sleep(50);
                files = Directory.GetFiles(Log.Root, "taltetra*_" + name + "_*.log");
            }
            Assert.Single(files);
            Thread.Sleep(100);
            string text = File.ReadAllText(files[0]);
            Assert.Contains(name + ".part Error thread~", text);
            Assert.Contains("failed 42", text);
            Assert.DoesNotContain("not logged", text);
            Assert.Contains("braces {kept}", text);
            Assert.Contains("failed 42", File.ReadAllText(Log.ErrorLoggingFile));
            Assert.Contains("braces {kept}", File.ReadAllText(Log.ErrorLoggingFile));
            File.Delete(files[0]);
        }
        finally
        {
            if (old == null) File.Delete(Log.LogFileLocation); else File.WriteAllText(Log.LogFileLocation, old);
        }
    }

    [Fact]
    public void StackTraceGivesThreeFrames()
    {
        string trace = Helper.getStackTrace();
        Assert.Equal(4, trace.Split('\n').Length);
    }
}
