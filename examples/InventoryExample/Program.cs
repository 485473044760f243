// Example for 005 InventoryDllTest: writes this PC's inventory as XML (hardware through WMI, here
// the instances file WMI_INSTANCES_FILE names; software from the registry), reads the file back
// and prints each device, as GetInventoryInfo finds it.
// Usage: InventoryExample.exe [file.xml]   (default inventory.xml)
using System;
using System.Collections;
using System.IO;
using System.Reflection;
using InventoryDllTest;

static class Program
{
    static void Main(string[] args)
    {
        string file = args.Length > 0 ? args[0] : "inventory.xml";
        InventoryManager mgr = InventoryManager.Instance;
        mgr.GenerateLocal().Save(file);
        Console.WriteLine("Wrote " + file);

        mgr.PopulateFromXMLString(File.ReadAllText(file));
        foreach (Inventory inv in mgr.InvList)
        {
            Console.WriteLine(inv.PCName + ", " + inv.Date + " " + inv.Time);
            foreach (PropertyInfo category in typeof(Inventory).GetProperties())
            {
                IList devices = category.GetValue(inv) as IList;
                if (devices == null) continue;
                foreach (object device in devices)
                {
                    string id = Id(device);
                    foreach (EInventoryItem_WMIClass c in Enum.GetValues(typeof(EInventoryItem_WMIClass)))
                        if (inv.GetInventoryInfo(c, id) == device)
                            Console.WriteLine("  " + c + ": " + id);
                }
            }
        }
    }

    // What GetInventoryInfo matches: Name, else Model (disk drive, modem), else Manufacturer (sound).
    static string Id(object device)
    {
        foreach (string name in new[] { "Name", "Model", "Manufacturer" })
        {
            PropertyInfo p = device.GetType().GetProperty(name);
            if (p != null) return (string)p.GetValue(device);
        }
        return null;
    }
}
