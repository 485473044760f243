using System;
using System.IO;
using System.Linq;
using System.Xml;
using InventoryDllTest;
using Microsoft.Win32;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

// Each test writes its own WMI instances file (WMI_INSTANCES_FILE, read by stubs/Management) and
// seeds Mono's registry, which lives in a folder of its own (MONO_REGISTRY_PATH) for this process.
public class InventoryTests
{
    const string Cv = @"Software\Microsoft\Windows\CurrentVersion";
    const string Products = Cv + @"\Installer\UserData\S-1-5-18\Products";
    static readonly string Dir = Path.Combine(Path.GetTempPath(), "invtest-" + Guid.NewGuid().ToString("N"));

    static InventoryTests()
    {
        Directory.CreateDirectory(Dir);
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Dir, "registry"));
    }

    static void Wmi(string instances)
    {
        string file = Path.Combine(Dir, "wmi.xml");
        File.WriteAllText(file, "<INSTANCES>" + instances + "</INSTANCES>");
        Environment.SetEnvironmentVariable("WMI_INSTANCES_FILE", file);
    }

    static string Instance(string cls, params string[] props)
    {
        return "<INSTANCE CLASSNAME='" + cls + "'>" + string.Concat(props) + "</INSTANCE>";
    }

    static string Prop(string name, string type, string value)
    {
        return "<PROPERTY NAME='" + name + "' TYPE='" + type + "'><VALUE>" + value + "</VALUE></PROPERTY>";
    }

    // A fresh software registry: each entry is (key path under CurrentVersion, name, value, ...).
    static void Registry(params object[][] entries)
    {
        RegistryKey cv = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(Cv);
        cv.DeleteSubKeyTree("Installer", false);
        cv.DeleteSubKeyTree("Uninstall", false);
        cv.CreateSubKey(@"Installer\UserData\S-1-5-18\Products").Close();
        cv.CreateSubKey("Uninstall").Close();
        foreach (object[] e in entries)
            using (RegistryKey k = cv.CreateSubKey((string)e[0]))
                for (int i = 1; i < e.Length; i += 2)
                    k.SetValue((string)e[i], e[i + 1]);
    }

    static object[] Installed(string id, string name, string vendor, string version, string date)
    {
        return new object[] { @"Installer\UserData\S-1-5-18\Products\" + id + @"\InstallProperties",
            "DisplayName", name, "Publisher", vendor, "DisplayVersion", version, "InstallDate", date };
    }

    static XmlDocument Generate()
    {
        return InventoryManager.Instance.GenerateLocal();
    }

    static string[] Texts(XmlNode doc, string xpath)
    {
        return doc.SelectNodes(xpath).Cast<XmlNode>().Select(n => n.InnerText).ToArray();
    }

    static Inventory Load(string xml)
    {
        InventoryManager.Instance.InvList.Clear();
        InventoryManager.Instance.PopulateFromXMLString(xml);
        return InventoryManager.Instance.InvList.Last();
    }

    static void TwoAdaptersDiskAndSound()
    {
        Wmi(Instance("Win32_VideoController", Prop("Name", "string", "Adapter A"), Prop("AdapterRAM", "uint32", "1048576"))
            + Instance("Win32_VideoController", Prop("Name", "string", "Adapter B"))
            + Instance("Win32_DiskDrive", Prop("Model", "string", "Disk X"))
            + Instance("Win32_SoundDevice", Prop("Manufacturer", "string", "Sound Co")));
        Registry(Installed("aa01", "Editor", "Ed Co", "1.0", "20140517"), Installed("aa02", "Player", "Play Co", "2.0", "20200101"),
            new object[] { @"Uninstall\Viewer", "DisplayName", "Viewer", "Publisher", "View Co" });
    }

    // The local inventory: metadata, one device per category found (several as ELEMENTs),
    // and the installed products from the registry.
    [Fact]
    public void GenerateLocalWritesHardwareAndSoftware()
    {
        TwoAdaptersDiskAndSound();
        XmlDocument doc = Generate();

        Assert.Equal(Environment.MachineName, doc.SelectSingleNode("/Root/Metadata/PCName").InnerText);
        Assert.Equal(new[] { "DISKDRIVE", "VIDEOADAPTER", "SOUND" }, Texts(doc, "/Root/HARDWARE/ITEM/@name"));
        XmlNode adapters = doc.SelectSingleNode("/Root/HARDWARE/ITEM[@name='VIDEOADAPTER']");
        Assert.Equal(new[] { "VIDEOADAPTER 1", "VIDEOADAPTER 2" }, Texts(adapters, "ELEMENT/@name"));
        Assert.Equal(new[] { "Adapter A", "Adapter B" }, Texts(adapters, "ELEMENT/Name"));
        Assert.Equal("Disk X", doc.SelectSingleNode("//ITEM[@name='DISKDRIVE']/Model").InnerText);
        Assert.Equal(new[] { "Editor", "Player", "Viewer" }, Texts(doc, "/Root/SOFTWARE/ITEM[@name='PRODUCT']/ELEMENT/NAME"));
    }

    // Inventories load back from XML, a device is found by its key property, and
    // GetInventory refuses a wrong key.
    [Fact]
    public void LoadedInventoryFindsDevicesAndRefusesWrongKey()
    {
        TwoAdaptersDiskAndSound();
        string xml = Generate().OuterXml;
        InventoryManager.Instance.InvList.Clear();
        InventoryManager.Instance.PopulateFromXMLString(xml + xml.Replace(Environment.MachineName, "OTHER-PC"));

        Assert.Equal(new[] { Environment.MachineName, "OTHER-PC" }, InventoryManager.Instance.InvList.Select(i => i.PCName));
        Inventory inv = InventoryManager.Instance.InvList[1];
        Assert.Equal(2, inv.VideoAdapter.Count);
        Assert.Same(inv.VideoAdapter[1], inv.GetInventoryInfo(EInventoryItem_WMIClass.VIDEOADAPTER, "Adapter B"));
        Assert.Same(inv.DiskDrive[0], inv.GetInventoryInfo(EInventoryItem_WMIClass.DISKDRIVE, "Disk X"));
        Assert.Same(inv.Sound[0], inv.GetInventoryInfo(EInventoryItem_WMIClass.SOUND, "Sound Co"));
        Assert.Equal("Play Co", ((InventoryInfo_Product)inv.GetInventoryInfo(EInventoryItem_WMIClass.PRODUCT, "Player")).Vendor);
        Assert.Null(inv.GetInventoryInfo(EInventoryItem_WMIClass.SOUND, "Disk X"));
        Assert.Null(InventoryManager.Instance.GetInventory("OTHER-PC", "wrong key"));
    }

    // WMI codes (uint16) become their texts, a null property no element; a single device's
    // properties read back through SetSingleInfo.
    [Fact]
    public void CodesAreTranslatedAndReadBack()
    {
        Wmi(Instance("Win32_SCSIController", Prop("Name", "string", "Ctl"), Prop("Availability", "uint16", "3"),
                Prop("ProtectionManagement", "uint16", "4"), Prop("ProtocolSupported", "uint16", "9"),
                Prop("MaxTransferRate", "uint32", "320000000"), "<PROPERTY NAME='Status' TYPE='string'/>"));
        Registry(Installed("aa01", "Editor", "Ed Co", "1.0", "20140517"));
        XmlDocument doc = Generate();

        XmlNode scsi = doc.SelectSingleNode("//ITEM[@name='SCSICONTROLLER']");
        Assert.Equal(new[] { "Running/Full Power", "320000000", "Ctl", "Protected", "SCSI Parallel Interface" }, Texts(scsi, "*"));
        Inventory inv = Load(doc.OuterXml);
        InventoryInfo_ScsiController c = inv.ScsiController.Single();
        Assert.Equal(new[] { "Running/Full Power", "320000000", "Protected", "" }, new[] { c.Availability, c.MaxTransferRate, c.ProtectionManagement, c.Status });
    }

    // Products: the Installer list comes first, a vendor-name pair is listed once, entries without
    // DisplayName, named "{...", or (Installer) without a version are left out; other missing
    // values get their fallback texts.
    [Fact]
    public void ProductRules()
    {
        Wmi("");
        Registry(Installed("aa01", "Editor", "Ed Co", "1.0", "20140517"),
            new object[] { @"Installer\UserData\S-1-5-18\Products\aa02\InstallProperties", "DisplayName", "Bare" },
            Installed("aa03", "{KB1234} Update", "Ed Co", "1.0", "20140517"),
            new object[] { @"Uninstall\EditorAgain", "DisplayName", "Editor", "Publisher", "Ed Co", "DisplayVersion", "9.9" },
            new object[] { @"Uninstall\NoName", "Publisher", "X" },
            new object[] { @"Uninstall\Tool", "DisplayName", "Tool", "Version", "3" });
        XmlNode products = Generate().SelectSingleNode("//ITEM[@name='PRODUCT']");

        Assert.Equal(new[] { "Editor", "Tool" }, Texts(products, "ELEMENT/NAME"));
        Assert.Equal(new[] { "1.0", "3" }, Texts(products, "ELEMENT/VERSION"));
        Assert.Equal(new[] { "2014/05/17", "no install date found" }, Texts(products, "ELEMENT/INSTALLDATE"));
        Assert.Equal(new[] { "Ed Co", "Unknown vendor" }, Texts(products, "ELEMENT/VENDOR"));
    }

    // With a single Installer product the Uninstall entries are still listed beside it.
    [Fact]
    public void OneInstallerProductKeepsTheUninstallEntries()
    {
        Wmi("");
        Registry(Installed("aa01", "Editor", "Ed Co", "1.0", "20140517"), new object[] { @"Uninstall\Tool", "DisplayName", "Tool", "Version", "3" });
        Assert.Equal(new[] { "Editor", "Tool" }, Texts(Generate(), "//ITEM[@name='PRODUCT']/ELEMENT/NAME"));
    }

    // An ITEM whose name is no inventory category stops the load.
    [Fact]
    public void UnknownCategoryIsRejected()
    {
        Assert.Throws<ArgumentException>(() => Load("<Root><HARDWARE><ITEM name='TOASTER'><Name>T</Name></ITEM></HARDWARE></Root>"));
    }
}
