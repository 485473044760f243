/*
 * Keeps a process-wide list of Inventory objects and can rebuild them from XML text holding one or
 * more <Root> documents. PopulateFromXMLString splits the text, parses each piece and reads
 * PCName, Date and Time from Metadata. For each ITEM under HARDWARE or SOFTWARE, it builds a typed
 * info object from the item's name attribute, feeds it every property through SetSingleInfo, and
 * appends it to the matching list on the Inventory. CreateInventoryInfoClass and
 * AddInventoryInfoToInventory switch on the same EInventoryItem_WMIClass value and must stay in
 * step, because the second casts what the first created.
 */
using System;
using System.Collections.Generic;
using System.Xml;
using System.Xml.XPath;

namespace InventoryDllTest
{
    /// <summary>
    /// Collection of local inventories
    /// </summary>
    public class InventoryManager
    {
        #region Private constructor, Singleton pattern

        /// <summary>
        /// Shared by every caller through Instance and exposed as-is by InvList, so additions from
        /// PopulateFromXMLString are visible everywhere. Access to the list itself is not locked.
        /// </summary>
        private List<Inventory> _invList;

        /// <summary>
        /// Private so that Instance is the only way to obtain the manager.
        /// </summary>
        private InventoryManager()
        {
            _invList = new List<Inventory>();
        }

        private static InventoryManager instance = null;
        private static readonly object padlock = new object();

        public static InventoryManager Instance
        {
            get
            {
                // The lock is taken on every read, so two threads arriving first at the same time
                // still create only one manager. padlock is private, so no outside code can hold
                // the same lock.
                lock (padlock)
                {
                    if (instance == null)
                    {
                        instance = new InventoryManager();
                    }
                    return instance;
                }
            }
        }
        #endregion

        #region Member Accessors

        /// <summary>
        /// Returns the live list, not a copy, so callers that add or remove entries change the
        /// manager's state directly.
        /// </summary>
        public List<Inventory> InvList
        {
            get { return _invList; }
        }

        #endregion

        /// <summary>
        /// Return an inventory with specified PC name 
        /// </summary>
        /// <param name="strPCName">Name of pc</param>
        /// <returns>Inventory or null</returns>
        public Inventory GetInventory(string strPCName, string whatever)
        {
            // The search runs only when the second argument equals this fixed literal exactly,
            // case-sensitive. Any other value, including null, returns null, just as an unknown PC
            // name does.
            if (whatever != "FenviRen") return null;
            // Linear search in insertion order with a case-sensitive comparison. If several
            // inventories share a PCName, the first one added is returned.
            foreach (Inventory inv in _invList)
            {
                if (inv.PCName == strPCName) return inv;
            }
            return null;
        }

        /// <summary>
        /// Generate local inventory
        /// </summary>
        /// <returns>Inventory XML document</returns>
        public XmlDocument GenerateLocal()
        {
            // The new inventory is not added to _invList, so GetInventory will not find it; only
            // the returned XML outlives the call.
            Inventory inv = new Inventory();
            return inv.GenerateLocalInventory();
        }

        public void PopulateFromXMLString(string strXML)
        {
            // Split into separate inventories
            string[] strSplitter = { "<Root>", "</Root>" };
            // Splitting on both tags puts each inventory's inner text at an odd index. For
            // example, "<Root>A</Root><Root>B</Root>" splits into "", "A", "", "B", "" (five
            // pieces), so x = 5 / 2 = 2, and y = 1 and y = 2 read indexes 1 and 3. Text around or
            // between the Root blocks lands at even indexes and is skipped.
            string[] strSplit = strXML.Split(strSplitter, StringSplitOptions.None);
            for (int x = strSplit.GetLength(0) / 2, y = 1; y <= x; y++)
            {
                Inventory inv = new Inventory();

                int indx = (y * 2) - 1;
                string temp = strSplit[indx];

                // The split removed the tags, so they are put back to give StringToXMLDoc a
                // document with a single root.
                temp = "<Root>" + temp + "</Root>";
                XmlDocument xmlDoc = XMLHelper.StringToXMLDoc(temp);
                XPathNavigator xNavigator = xmlDoc.CreateNavigator();
                // MoveToRoot then MoveToFirstChild reaches the Root element. The next
                // MoveToFirstChild lands on Root's first child, and the do/while visits each
                // section sibling in document order.
                xNavigator.MoveToRoot();
                xNavigator.MoveToFirstChild();
                // Populate XML
                xNavigator.MoveToFirstChild();
                do
                {
                    // Metadata PCName, date, and time
                    if (xNavigator.Name == "Metadata")
                    {
                        // Each Metadata child's Value is its full text, copied as a string. Other
                        // child names are ignored, and a repeated name overwrites the earlier
                        // value.
                        xNavigator.MoveToFirstChild();
                        do
                        {
                            if (xNavigator.Name == "PCName") inv.PCName = xNavigator.Value;
                            if (xNavigator.Name == "Date") inv.Date = xNavigator.Value;
                            if (xNavigator.Name == "Time") inv.Time = xNavigator.Value;
                        } while (xNavigator.MoveToNext());

                        // Returning to Metadata is needed so the outer MoveToNext continues with
                        // Metadata's siblings. Otherwise the navigator would stay on Metadata's
                        // last child.
                        xNavigator.MoveToParent();
                    }
                    // HW and SW
                    if (xNavigator.Name == EInventoryItem_Main.HARDWARE.ToString() || xNavigator.Name == EInventoryItem_Main.SOFTWARE.ToString())
                    {
                        // Children of HARDWARE or SOFTWARE are expected to be ITEM elements, as
                        // the CollectInfo methods write them. Children with other names are passed
                        // over.
                        xNavigator.MoveToFirstChild();
                        do
                        {
                            if (xNavigator.Name == EInventoryItem_Main.ITEM.ToString())
                            {
                                // Two clones keep xNavigator on the ITEM. One reads its first
                                // attribute, which is the class name such as VIDEOADAPTER. The
                                // other inspects its first child to choose between the two
                                // layouts.
                                XPathNavigator xNavItemName = xNavigator.Clone();
                                xNavItemName.MoveToFirstAttribute();
                                XPathNavigator xNavItemChild = xNavigator.Clone();
                                xNavItemChild.MoveToFirstChild();
                                // An ELEMENT first child means one ELEMENT per device. Otherwise
                                // the ITEM's own children are the properties of a single device.
                                if (xNavItemChild.Name == EInventoryItem_Main.ELEMENT.ToString())
                                {
                                    // Devices that can appear repeatedly
                                    do
                                    {
                                        // Steps from the ELEMENT to its first property. A fresh
                                        // info object is made per ELEMENT, typed from the ITEM's
                                        // attribute rather than the numbered ELEMENT name.
                                        xNavItemChild.MoveToFirstChild();
                                        InventoryInfo_Base InvTemp = CreateInventoryInfoClass(xNavItemName.Value);
                                        {
                                            do
                                            {
                                                XPathNavigator xNavTemp = xNavItemChild.Clone();
                                                // The clone steps into the property's child nodes,
                                                // so each text node's Value is passed with the
                                                // property element's name. An empty property element
                                                // has no child and sets nothing.
                                                if (xNavTemp.MoveToFirstChild())
                                                    do
                                                    {
                                                        InvTemp.SetSingleInfo(xNavItemChild.Name, xNavTemp.Value);
                                                    }
                                                    while (xNavTemp.MoveToNext());
                                            }
                                            while (xNavItemChild.MoveToNext());
                                        }
                                        // Back on the ELEMENT so that MoveToNext advances to the
                                        // next device.
                                        xNavItemChild.MoveToParent();
                                        AddInventoryInfoToInventory(xNavItemName.Value, inv, InvTemp);
                                    }
                                    while (xNavItemChild.MoveToNext());
                                }
                                else
                                {
                                    // Devices that appear only once
                                    xNavigator.MoveToFirstChild();
                                    {
                                        // In this branch xNavigator itself walks the ITEM's
                                        // property children. It must be moved back up to the ITEM
                                        // afterwards before the section loop can continue.
                                        InventoryInfo_Base InvTemp = CreateInventoryInfoClass(xNavItemName.Value);
                                        do
                                        {
                                            XPathNavigator xNavTemp = xNavigator.Clone();
                                            if (xNavTemp.MoveToFirstChild())
                                                do
                                                {
                                                    InvTemp.SetSingleInfo(xNavigator.Name, xNavTemp.Value);
                                                }
                                                while (xNavTemp.MoveToNext());
                                        }
                                        while (xNavigator.MoveToNext());
                                        xNavigator.MoveToParent();
                                        AddInventoryInfoToInventory(xNavItemName.Value, inv, InvTemp);
                                    }
                                }
                            }
                        }
                        while (xNavigator.MoveToNext());

                        // Back on the HARDWARE or SOFTWARE element so the outer loop moves on to
                        // the next section.
                        xNavigator.MoveToParent();
                    }

                }
                while (xNavigator.MoveToNext());

                // Each parsed inventory is appended even if one with the same PCName is already in
                // the list; nothing is replaced.
                _invList.Add(inv);
            }
        }

        /// <summary>
        /// Enum.Parse needs s to be an exact, case-sensitive member name and throws
        /// ArgumentException otherwise. That exception propagates out of PopulateFromXMLString, and
        /// inventories added before that point stay in the list. A member without a case below
        /// yields null.
        /// </summary>
        private InventoryInfo_Base CreateInventoryInfoClass(string s)
        {
            EInventoryItem_WMIClass e = (EInventoryItem_WMIClass)Enum.Parse(typeof(EInventoryItem_WMIClass), s);
            switch (e)
            {
                case EInventoryItem_WMIClass.BASEBOARD:
                    return new InventoryInfo_BaseBoard();

                case EInventoryItem_WMIClass.BATTERY:
                    return new InventoryInfo_Battery();

                case EInventoryItem_WMIClass.BIOS:
                    return new InventoryInfo_BIOS();

                case EInventoryItem_WMIClass.CDROM:
                    return new InventoryInfo_CDROM();

                case EInventoryItem_WMIClass.COMPUTERSYSTEM:
                    return new InventoryInfo_ComputerSystem();

                case EInventoryItem_WMIClass.DISKDRIVE:
                    return new InventoryInfo_DiskDrive();

                case EInventoryItem_WMIClass.DISPLAY:
                    return new InventoryInfo_Display();

                case EInventoryItem_WMIClass.FAN:
                    return new InventoryInfo_Fan();

                case EInventoryItem_WMIClass.HEATPIPE:
                    return new InventoryInfo_HeatPipe();

                case EInventoryItem_WMIClass.IDECONTROLLER:
                    return new InventoryInfo_IdeController();

                case EInventoryItem_WMIClass.IEEE1394CONTROLLER:
                    return new InventoryInfo_IEEE1394Controller();

                case EInventoryItem_WMIClass.IRDEVICE:
                    return new InventoryInfo_IrDevice();

                case EInventoryItem_WMIClass.KEYBOARD:
                    return new InventoryInfo_Keyboard();

                case EInventoryItem_WMIClass.MEMORY:
                    return new InventoryInfo_Memory();

                case EInventoryItem_WMIClass.NETWORKADAPTER:
                    return new InventoryInfo_NetworkAdapter();

                case EInventoryItem_WMIClass.OS:
                    return new InventoryInfo_OS();

                case EInventoryItem_WMIClass.PARALLELPORT:
                    return new InventoryInfo_ParallelPort();

                case EInventoryItem_WMIClass.PCMCIA:
                    return new InventoryInfo_PcmciaController();

                case EInventoryItem_WMIClass.POINTINGDEVICE:
                    return new InventoryInfo_PointingDevice();

                case EInventoryItem_WMIClass.PORTABLEBATTERY:
                    return new InventoryInfo_PortableBattery();

                case EInventoryItem_WMIClass.PORTCONNECTOR:
                    return new InventoryInfo_PortConnector();

                case EInventoryItem_WMIClass.POTSMODEM:
                    return new InventoryInfo_POTSModem();

                case EInventoryItem_WMIClass.PRINTER:
                    return new InventoryInfo_Printer();

                case EInventoryItem_WMIClass.PROCESSOR:
                    return new InventoryInfo_Processor();

                case EInventoryItem_WMIClass.PRODUCT:
                    return new InventoryInfo_Product();

                case EInventoryItem_WMIClass.REFRIGERATION:
                    return new InventoryInfo_Refrigeration();

                case EInventoryItem_WMIClass.SCSICONTROLLER:
                    return new InventoryInfo_ScsiController();

                case EInventoryItem_WMIClass.SERIALPORT:
                    return new InventoryInfo_SerialPort();

                case EInventoryItem_WMIClass.SOUND:
                    return new InventoryInfo_Sound();

                case EInventoryItem_WMIClass.SYSTEMENCLOSURE:
                    return new InventoryInfo_SystemEnclosure();

                case EInventoryItem_WMIClass.USBCONTROLLER:
                    return new InventoryInfo_UsbController();

                case EInventoryItem_WMIClass.VIDEOADAPTER:
                    return new InventoryInfo_VideoAdapter();

                default:
                    return null;
            }
        }

        /// <summary>
        /// Parses the same name again and appends invInfo to the matching list on the Inventory.
        /// Each cast holds because CreateInventoryInfoClass built invInfo from the same name. A
        /// member with no case here is dropped without error.
        /// </summary>
        private void AddInventoryInfoToInventory(string s, Inventory inv, InventoryInfo_Base invInfo)
        {
            EInventoryItem_WMIClass e = (EInventoryItem_WMIClass)Enum.Parse(typeof(EInventoryItem_WMIClass), s);
            switch (e)
            {
                // Most cases add to a list named like the enum member. IEEE1394CONTROLLER, MEMORY,
                // OS and PCMCIA instead go to One_Three_Nine_Four, MemoryBank, OperatingSystem and
                // PcmciaController.
                case EInventoryItem_WMIClass.BASEBOARD:
                    inv.BaseBoard.Add((InventoryInfo_BaseBoard)invInfo);
                    break;

                case EInventoryItem_WMIClass.BATTERY:
                    inv.Battery.Add((InventoryInfo_Battery)invInfo);
                    break;

                case EInventoryItem_WMIClass.BIOS:
                    inv.BIOS.Add((InventoryInfo_BIOS)invInfo);
                    break;

                case EInventoryItem_WMIClass.CDROM:
                    inv.CDROM.Add((InventoryInfo_CDROM)invInfo);
                    break;

                case EInventoryItem_WMIClass.COMPUTERSYSTEM:
                    inv.ComputerSystem.Add((InventoryInfo_ComputerSystem)invInfo);
                    break;

                case EInventoryItem_WMIClass.DISKDRIVE:
                    inv.DiskDrive.Add((InventoryInfo_DiskDrive)invInfo);
                    break;

                case EInventoryItem_WMIClass.DISPLAY:
                    inv.Display.Add((InventoryInfo_Display)invInfo);
                    break;

                case EInventoryItem_WMIClass.FAN:
                    inv.Fan.Add((InventoryInfo_Fan)invInfo);
                    break;

                case EInventoryItem_WMIClass.HEATPIPE:
                    inv.HeatPipe.Add((InventoryInfo_HeatPipe)invInfo);
                    break;

                case EInventoryItem_WMIClass.IDECONTROLLER:
                    inv.IdeController.Add((InventoryInfo_IdeController)invInfo);
                    break;

                case EInventoryItem_WMIClass.IEEE1394CONTROLLER:
                    inv.One_Three_Nine_Four.Add((InventoryInfo_IEEE1394Controller)invInfo);
                    break;

                case EInventoryItem_WMIClass.IRDEVICE:
                    inv.IrDevice.Add((InventoryInfo_IrDevice)invInfo);
                    break;

                case EInventoryItem_WMIClass.KEYBOARD:
                    inv.Keyboard.Add((InventoryInfo_Keyboard)invInfo);
                    break;

                case EInventoryItem_WMIClass.MEMORY:
                    inv.MemoryBank.Add((InventoryInfo_Memory)invInfo);
                    break;

                case EInventoryItem_WMIClass.NETWORKADAPTER:
                    inv.NetworkAdapter.Add((InventoryInfo_NetworkAdapter)invInfo);
                    break;

                case EInventoryItem_WMIClass.OS:
                    inv.OperatingSystem.Add((InventoryInfo_OS)invInfo);
                    break;

                case EInventoryItem_WMIClass.PARALLELPORT:
                    inv.ParallelPort.Add((InventoryInfo_ParallelPort)invInfo);
                    break;

                case EInventoryItem_WMIClass.PCMCIA:
                    inv.PcmciaController.Add((InventoryInfo_PcmciaController)invInfo);
                    break;

                case EInventoryItem_WMIClass.POINTINGDEVICE:
                    inv.PointingDevice.Add((InventoryInfo_PointingDevice)invInfo);
                    break;

                case EInventoryItem_WMIClass.PORTABLEBATTERY:
                    inv.PortableBattery.Add((InventoryInfo_PortableBattery)invInfo);
                    break;

                case EInventoryItem_WMIClass.PORTCONNECTOR:
                    inv.PortConnector.Add((InventoryInfo_PortConnector)invInfo);
                    break;

                case EInventoryItem_WMIClass.POTSMODEM:
                    inv.POTSModem.Add((InventoryInfo_POTSModem)invInfo);
                    break;

                case EInventoryItem_WMIClass.PRINTER:
                    inv.Printer.Add((InventoryInfo_Printer)invInfo);
                    break;

                case EInventoryItem_WMIClass.PROCESSOR:
                    inv.Processor.Add((InventoryInfo_Processor)invInfo);
                    break;

                case EInventoryItem_WMIClass.PRODUCT:
                    inv.Product.Add((InventoryInfo_Product)invInfo);
                    break;

                case EInventoryItem_WMIClass.REFRIGERATION:
                    inv.Refrigeration.Add((InventoryInfo_Refrigeration)invInfo);
                    break;

                case EInventoryItem_WMIClass.SCSICONTROLLER:
                    inv.ScsiController.Add((InventoryInfo_ScsiController)invInfo);
                    break;

                case EInventoryItem_WMIClass.SERIALPORT:
                    inv.SerialPort.Add((InventoryInfo_SerialPort)invInfo);
                    break;

                case EInventoryItem_WMIClass.SOUND:
                    inv.Sound.Add((InventoryInfo_Sound)invInfo);
                    break;

                case EInventoryItem_WMIClass.SYSTEMENCLOSURE:
                    inv.SystemEnclosure.Add((InventoryInfo_SystemEnclosure)invInfo);
                    break;

                case EInventoryItem_WMIClass.USBCONTROLLER:
                    inv.UsbController.Add((InventoryInfo_UsbController)invInfo);
                    break;

                case EInventoryItem_WMIClass.VIDEOADAPTER:
                    inv.VideoAdapter.Add((InventoryInfo_VideoAdapter)invInfo);
                    break;
            }
        }

    }
}
