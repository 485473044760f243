/*
 * Gathers a machine's hardware and software description into an XML document, and keeps typed
 * lists for each device kind that can be searched by a key. GenerateLocalInventory writes a
 * Metadata node with machine name, date and time. It then calls CollectHardwareInfoFromSystem and
 * CollectSoftwareInfoFromSystem; each creates one InventoryInfo_ collector per device kind, calls
 * its CollectInfo and copies the first node of each non-null result under a HARDWARE or SOFTWARE
 * element. Document generation neither reads nor writes the lists on this instance, which change
 * only through the property setters or through the list objects the getters return.
 * GetInventoryInfo picks one of those lists by enum value and returns its first item whose key
 * matches.
 */
using System;
using System.Collections.Generic;
using System.Management;
using System.Text;
using System.Xml;

namespace InventoryDllTest
{
	/// <summary>
	/// Describes a desktop computer.
	/// </summary>
	public class Inventory
	{
		#region Variables

		/// <summary>
		/// Metadata strings, empty after construction. GenerateLocalInventory never sets them; it
		/// writes its own values straight into the XML.
		/// </summary>
		private string _strPCName;
		private string _strDate;
		private string _strTime;
		/// <summary>
		/// One list per device kind, each created empty in the constructor and scanned by
		/// GetInventoryInfo. The matching property hands out this same list object, so items a
		/// caller adds through it are what GetInventoryInfo later finds.
		/// </summary>
		private List<InventoryInfo_IEEE1394Controller> _1394;
		private List<InventoryInfo_BaseBoard> _bb;
		private List<InventoryInfo_Battery> _b;
		private List<InventoryInfo_BIOS> _bios;
		private List<InventoryInfo_CDROM> _cdrom;
		private List<InventoryInfo_ComputerSystem> _cs;
		private List<InventoryInfo_DiskDrive> _dd;
		private List<InventoryInfo_Display> _d;
		private List<InventoryInfo_Fan> _f;
		private List<InventoryInfo_HeatPipe> _hp;
		private List<InventoryInfo_IdeController> _ide;
		private List<InventoryInfo_IrDevice> _ir;
		private List<InventoryInfo_Keyboard> _k;
		private List<InventoryInfo_Memory> _m;
		private List<InventoryInfo_NetworkAdapter> _na;
		private List<InventoryInfo_OS> _os;
		private List<InventoryInfo_ParallelPort> _pp;
		private List<InventoryInfo_PcmciaController> _pcmcia;
		private List<InventoryInfo_PointingDevice> _pd;
		private List<InventoryInfo_PortableBattery> _pb;
		private List<InventoryInfo_PortConnector> _pc;
		private List<InventoryInfo_POTSModem> _pots;
		private List<InventoryInfo_Printer> _p;
		private List<InventoryInfo_Processor> _proc;
		private List<InventoryInfo_Product> _prod;
		private List<InventoryInfo_Refrigeration> _r;
		private List<InventoryInfo_ScsiController> _scsi;
		private List<InventoryInfo_SerialPort> _sp;
		private List<InventoryInfo_Sound> _s;
		private List<InventoryInfo_SystemEnclosure> _se;
		private List<InventoryInfo_UsbController> _usb;
		private List<InventoryInfo_VideoAdapter> _va;
		/// <summary>
		/// WMI scope built with the parameterless ManagementScope constructor; the constructor
		/// assigns a new one again.
		/// </summary>
		private ManagementScope _OMS = new ManagementScope();
		#endregion

		#region Property

		/// <summary>
		/// PCName, Date and Time are plain stored strings with no format check; they hold empty
		/// strings, not null, until a caller assigns something else.
		/// </summary>
		public string PCName
		{
			get { return _strPCName; }
			set { _strPCName = value; }
		}

		public string Date
		{
			get { return _strDate; }
			set { _strDate = value; }
		}

		public string Time
		{
			get { return _strTime; }
			set { _strTime = value; }
		}

		/// <summary>
		/// Each list property returns the live list, not a copy. Assigning null is accepted, but
		/// GetInventoryInfo would then throw a NullReferenceException for that kind, because its
		/// foreach has no null check. This one is the list searched under IEEE1394CONTROLLER.
		/// </summary>
		public List<InventoryInfo_IEEE1394Controller> One_Three_Nine_Four
		{
			get { return _1394; }
			set { _1394 = value; }
		}

		public List<InventoryInfo_BaseBoard> BaseBoard
		{
			get { return _bb; }
			set { _bb = value; }
		}

		public List<InventoryInfo_Battery> Battery
		{
			get { return _b; }
			set { _b = value; }
		}

		public List<InventoryInfo_BIOS> BIOS
		{
			get { return _bios; }
			set { _bios = value; }
		}

		public List<InventoryInfo_CDROM> CDROM
		{
			get { return _cdrom; }
			set { _cdrom = value; }
		}

		public List<InventoryInfo_ComputerSystem> ComputerSystem
		{
			get { return _cs; }
			set { _cs = value; }
		}

		public List<InventoryInfo_DiskDrive> DiskDrive
		{
			get { return _dd; }
			set { _dd = value; }
		}

		public List<InventoryInfo_Display> Display
		{
			get { return _d; }
			set { _d = value; }
		}

		public List<InventoryInfo_Fan> Fan
		{
			get { return _f; }
			set { _f = value; }
		}

		public List<InventoryInfo_HeatPipe> HeatPipe
		{
			get { return _hp; }
			set { _hp = value; }
		}

		public List<InventoryInfo_IdeController> IdeController
		{
			get { return _ide; }
			set { _ide = value; }
		}

		public List<InventoryInfo_IrDevice> IrDevice
		{
			get { return _ir; }
			set { _ir = value; }
		}

		public List<InventoryInfo_Keyboard> Keyboard
		{
			get { return _k; }
			set { _k = value; }
		}

		/// <summary>
		/// Named MemoryBank but backed by _m, the list GetInventoryInfo scans for
		/// EInventoryItem_WMIClass.MEMORY; likewise OperatingSystem below is the list for OS.
		/// </summary>
		public List<InventoryInfo_Memory> MemoryBank
		{
			get { return _m; }
			set { _m = value; }
		}

		public List<InventoryInfo_NetworkAdapter> NetworkAdapter
		{
			get { return _na; }
			set { _na = value; }
		}

		public List<InventoryInfo_OS> OperatingSystem
		{
			get { return _os; }
			set { _os = value; }
		}

		public List<InventoryInfo_ParallelPort> ParallelPort
		{
			get { return _pp; }
			set { _pp = value; }
		}

		public List<InventoryInfo_PcmciaController> PcmciaController
		{
			get { return _pcmcia; }
			set { _pcmcia = value; }
		}

		public List<InventoryInfo_PointingDevice> PointingDevice
		{
			get { return _pd; }
			set { _pd = value; }
		}

		public List<InventoryInfo_PortableBattery> PortableBattery
		{
			get { return _pb; }
			set { _pb = value; }
		}

		public List<InventoryInfo_PortConnector> PortConnector
		{
			get { return _pc; }
			set { _pc = value; }
		}

		public List<InventoryInfo_POTSModem> POTSModem
		{
			get { return _pots; }
			set { _pots = value; }
		}

		public List<InventoryInfo_Printer> Printer
		{
			get { return _p; }
			set { _p = value; }
		}

		public List<InventoryInfo_Processor> Processor
		{
			get { return _proc; }
			set { _proc = value; }
		}

		public List<InventoryInfo_Product> Product
		{
			get { return _prod; }
			set { _prod = value; }
		}

		public List<InventoryInfo_Refrigeration> Refrigeration
		{
			get { return _r; }
			set { _r = value; }
		}

		public List<InventoryInfo_ScsiController> ScsiController
		{
			get { return _scsi; }
			set { _scsi = value; }
		}

		public List<InventoryInfo_SerialPort> SerialPort
		{
			get { return _sp; }
			set { _sp = value; }
		}

		public List<InventoryInfo_Sound> Sound
		{
			get { return _s; }
			set { _s = value; }
		}

		public List<InventoryInfo_SystemEnclosure> SystemEnclosure
		{
			get { return _se; }
			set { _se = value; }
		}

		public List<InventoryInfo_UsbController> UsbController
		{
			get { return _usb; }
			set { _usb = value; }
		}

		public List<InventoryInfo_VideoAdapter> VideoAdapter
		{
			get { return _va; }
			set { _va = value; }
		}
		#endregion

		#region Constructor/Destructor

		/// <summary>
		/// Constructor.
		/// </summary>
		public Inventory()
		{
			// Gives every metadata string and every device list a non-null starting value, so
			// GetInventoryInfo can iterate any list at once and simply return null while it is
			// empty.
			_OMS = new ManagementScope();

			_strPCName = "";
			_strDate = "";
			_strTime = "";

			_1394 = new List<InventoryInfo_IEEE1394Controller>();
			_bb = new List<InventoryInfo_BaseBoard>();
			_b = new List<InventoryInfo_Battery>();
			_bios = new List<InventoryInfo_BIOS>();
			_cdrom = new List<InventoryInfo_CDROM>();
			_cs = new List<InventoryInfo_ComputerSystem>();
			_dd = new List<InventoryInfo_DiskDrive>();
			_d = new List<InventoryInfo_Display>();
			_f = new List<InventoryInfo_Fan>();
			_hp = new List<InventoryInfo_HeatPipe>();
			_ide = new List<InventoryInfo_IdeController>();
			_ir = new List<InventoryInfo_IrDevice>();
			_k = new List<InventoryInfo_Keyboard>();
			_m = new List<InventoryInfo_Memory>();
			_na = new List<InventoryInfo_NetworkAdapter>();
			_os = new List<InventoryInfo_OS>();
			_pp = new List<InventoryInfo_ParallelPort>();
			_pcmcia = new List<InventoryInfo_PcmciaController>();
			_pd = new List<InventoryInfo_PointingDevice>();
			_pb = new List<InventoryInfo_PortableBattery>();
			_pc = new List<InventoryInfo_PortConnector>();
			_pots = new List<InventoryInfo_POTSModem>();
			_p = new List<InventoryInfo_Printer>();
			_proc = new List<InventoryInfo_Processor>();
			_prod = new List<InventoryInfo_Product>();
			_r = new List<InventoryInfo_Refrigeration>();
			_scsi = new List<InventoryInfo_ScsiController>();
			_sp = new List<InventoryInfo_SerialPort>();
			_s = new List<InventoryInfo_Sound>();
			_se = new List<InventoryInfo_SystemEnclosure>();
			_usb = new List<InventoryInfo_UsbController>();
			_va = new List<InventoryInfo_VideoAdapter>();
		}

		~Inventory()
		{
		}

		#endregion

		#region Info Recovery Methods

		/// <summary>
		/// Recovers the instance with the specified Name/Model.
		/// </summary>
		/// <param name="id">Object identifier.</param>
		public InventoryInfo_Base GetInventoryInfo(EInventoryItem_WMIClass cls, string id)
		{
			// Chooses the list for the requested kind and scans it front to back, returning the
			// first item whose key equals id under the ordinal, case-sensitive string == operator.
			// If two items share a key, the earlier one is always returned. A null id matches an
			// item whose key is null.
			switch (cls)
			{
				case EInventoryItem_WMIClass.BASEBOARD:
					foreach (InventoryInfo_BaseBoard bb1 in _bb)
						if (bb1.Name == id)
							return bb1;
					break;

				case EInventoryItem_WMIClass.BATTERY:
					foreach (InventoryInfo_Battery b1 in _b)
						if (b1.Name == id)
							return b1;
					break;

				case EInventoryItem_WMIClass.BIOS:
					foreach (InventoryInfo_BIOS bios1 in _bios)
						if (bios1.Name == id)
							return bios1;
					break;

				case EInventoryItem_WMIClass.CDROM:
					foreach (InventoryInfo_CDROM cd1 in _cdrom)
						if (cd1.Name == id)
							return cd1;
					break;

				case EInventoryItem_WMIClass.COMPUTERSYSTEM:
					foreach (InventoryInfo_ComputerSystem cs1 in _cs)
						if (cs1.Name == id)
							return cs1;
					break;

				// Disk drives are keyed by Model, not Name, so passing a drive's Name finds
				// nothing unless it also equals some drive's Model.
				case EInventoryItem_WMIClass.DISKDRIVE:
					foreach (InventoryInfo_DiskDrive dd1 in _dd)
						if (dd1.Model == id)
							return dd1;
					break;

				case EInventoryItem_WMIClass.DISPLAY:
					foreach (InventoryInfo_Display d1 in _d)
						if (d1.Name == id)
							return d1;
					break;

				case EInventoryItem_WMIClass.FAN:
					foreach (InventoryInfo_Fan f1 in _f)
						if (f1.Name == id)
							return f1;
					break;

				case EInventoryItem_WMIClass.HEATPIPE:
					foreach (InventoryInfo_HeatPipe h1 in _hp)
						if (h1.Name == id)
							return h1;
					break;

				case EInventoryItem_WMIClass.IDECONTROLLER:
					foreach (InventoryInfo_IdeController ide1 in _ide)
						if (ide1.Name == id)
							return ide1;
					break;

				case EInventoryItem_WMIClass.IEEE1394CONTROLLER:
					foreach (InventoryInfo_IEEE1394Controller ie1 in _1394)
						if (ie1.Name == id)
							return ie1;
					break;

				case EInventoryItem_WMIClass.IRDEVICE:
					foreach (InventoryInfo_IrDevice ir1 in _ir)
						if (ir1.Name == id)
							return ir1;
					break;

				case EInventoryItem_WMIClass.KEYBOARD:
					foreach (InventoryInfo_Keyboard k1 in _k)
						if (k1.Name == id)
							return k1;
					break;

				case EInventoryItem_WMIClass.MEMORY:
					foreach (InventoryInfo_Memory m1 in _m)
						if (m1.Name == id)
							return m1;
					break;

				case EInventoryItem_WMIClass.NETWORKADAPTER:
					foreach (InventoryInfo_NetworkAdapter na1 in _na)
						if (na1.Name == id)
							return na1;
					break;

				case EInventoryItem_WMIClass.OS:
					foreach (InventoryInfo_OS os1 in _os)
						if (os1.Name == id)
							return os1;
					break;

				case EInventoryItem_WMIClass.PARALLELPORT:
					foreach (InventoryInfo_ParallelPort pp1 in _pp)
						if (pp1.Name == id)
							return pp1;
					break;

				// The PCMCIA case scans _pcmcia, which is exposed as the PcmciaController
				// property.
				case EInventoryItem_WMIClass.PCMCIA:
					foreach (InventoryInfo_PcmciaController pcm in _pcmcia)
						if (pcm.Name == id)
							return pcm;
					break;

				case EInventoryItem_WMIClass.POINTINGDEVICE:
					foreach (InventoryInfo_PointingDevice pd1 in _pd)
						if (pd1.Name == id)
							return pd1;
					break;

				case EInventoryItem_WMIClass.PORTABLEBATTERY:
					foreach (InventoryInfo_PortableBattery pb1 in _pb)
						if (pb1.Name == id)
							return pb1;
					break;

				case EInventoryItem_WMIClass.PORTCONNECTOR:
					foreach (InventoryInfo_PortConnector pc1 in _pc)
						if (pc1.Name == id)
							return pc1;
					break;

				// Modems are also keyed by Model rather than Name.
				case EInventoryItem_WMIClass.POTSMODEM:
					foreach (InventoryInfo_POTSModem pm in _pots)
						if (pm.Model == id)
							return pm;
					break;

				case EInventoryItem_WMIClass.PRINTER:
					foreach (InventoryInfo_Printer pr1 in _p)
						if (pr1.Name == id)
							return pr1;
					break;

				case EInventoryItem_WMIClass.PROCESSOR:
					foreach (InventoryInfo_Processor proc1 in _proc)
						if (proc1.Name == id)
							return proc1;
					break;

				case EInventoryItem_WMIClass.PRODUCT:
					foreach (InventoryInfo_Product pro in _prod)
						if (pro.Name == id)
							return pro;
					break;

				case EInventoryItem_WMIClass.REFRIGERATION:
					foreach (InventoryInfo_Refrigeration ref1 in _r)
						if (ref1.Name == id)
							return ref1;
					break;

				case EInventoryItem_WMIClass.SCSICONTROLLER:
					foreach (InventoryInfo_ScsiController scsi1 in _scsi)
						if (scsi1.Name == id)
							return scsi1;
					break;

				case EInventoryItem_WMIClass.SERIALPORT:
					foreach (InventoryInfo_SerialPort sp1 in _sp)
						if (sp1.Name == id)
							return sp1;
					break;

				// Sound devices are keyed by Manufacturer, so with two sound devices from the same
				// manufacturer only the earlier one in the list can ever be returned.
				case EInventoryItem_WMIClass.SOUND:
					foreach (InventoryInfo_Sound s1 in _s)
						if (s1.Manufacturer == id)
							return s1;
					break;

				case EInventoryItem_WMIClass.SYSTEMENCLOSURE:
					foreach (InventoryInfo_SystemEnclosure se1 in _se)
						if (se1.Name == id)
							return se1;
					break;

				case EInventoryItem_WMIClass.USBCONTROLLER:
					foreach (InventoryInfo_UsbController u1 in _usb)
						if (u1.Name == id)
							return u1;
					break;

				case EInventoryItem_WMIClass.VIDEOADAPTER:
					foreach (InventoryInfo_VideoAdapter va1 in _va)
						if (va1.Name == id)
							return va1;
					break;
			}
			// Reached when the kind has no case above or no item's key equals id; callers must be
			// ready for null.
			return null;
		}

		#endregion

		#region Inventory Document Generation Methods

		/// <summary>
		/// Builds a new document on each call: Root holding Metadata, then the HARDWARE element,
		/// then the SOFTWARE element, in that order. Each call constructs new collectors and calls
		/// CollectInfo on them, and nothing from the result is stored in this instance's lists or
		/// strings.
		/// </summary>
		public XmlDocument GenerateLocalInventory()
		{
			XmlDocument xmldoc = null;
			xmldoc = new XmlDocument();

			XmlElement root = xmldoc.CreateElement("Root");
			xmldoc.AppendChild(root);

			// The returned Metadata element is the first child of Root and is passed as parent for
			// the PCName, Date and Time text nodes.
			XmlElement metadatanode = XMLHelper.XmlCreateChildNode(xmldoc, root, "Metadata");

			// The machine name is read from Environment.MachineName at call time, not from the
			// PCName property.
			XMLHelper.XmlCreateChildTextNode(xmldoc, metadatanode, "PCName", System.Environment.MachineName);

			// Read once so date and time come from the same instant; separate reads of
			// DateTime.Now for each part could mix values across a minute or day boundary.
			DateTime now = DateTime.Now;
			StringBuilder sbDate = new StringBuilder();
			StringBuilder sbTime = new StringBuilder();
			// Date is day/month/year with no zero padding and no culture formatting. For example,
			// day 5 of month 3 gives "5/3/" followed by the year, while day 25 of month 12 gives
			// "25/12/" followed by the year.
			sbDate.Append(now.Day.ToString() + "/" + now.Month.ToString() + "/" + now.Year.ToString());
			// Time is 24-hour, with each part padded to two digits: hour 9, minute 7, second 3
			// give "09:07:03", and 14, 30, 45 give "14:30:45". A colon follows the hour and the
			// minute only.
			sbTime.Append(now.Hour < 10 ? "0" + now.Hour.ToString() + ":" : now.Hour.ToString() + ":");
			sbTime.Append(now.Minute < 10 ? "0" + now.Minute.ToString() + ":" : now.Minute.ToString() + ":");
			sbTime.Append(now.Second < 10 ? "0" + now.Second.ToString() : now.Second.ToString());

			XMLHelper.XmlCreateChildTextNode(xmldoc, metadatanode, "Date", sbDate.ToString());
			XMLHelper.XmlCreateChildTextNode(xmldoc, metadatanode, "Time", sbTime.ToString());

			// The hardware document has exactly one child, the HARDWARE element, so FirstChild is
			// that element. ImportNode with deep set to true copies it and its subtree into
			// xmldoc, because XmlDocument refuses to append a node owned by another document.
			XmlNode xHardware = CollectHardwareInfoFromSystem().FirstChild;
			root.AppendChild(xmldoc.ImportNode(xHardware, true));

			// Software is imported the same way and appended after hardware, so it follows
			// HARDWARE under Root.
			XmlNode xSoftware = CollectSoftwareInfoFromSystem().FirstChild;
			root.AppendChild(xmldoc.ImportNode(xSoftware, true));

			return xmldoc;
		}

		/// <summary>
		/// Polls the hardware resources and generates an XML document with the information.
		/// </summary>
		/// <returns>An XML document with the hardware inventory.</returns>
		private XmlDocument CollectHardwareInfoFromSystem()
		{
			XmlDocument xmldoc = null;
			xmldoc = new XmlDocument();

			// The element name is the enum member's name as given by ToString, and it is the
			// document's only top-level node.
			XmlElement main = xmldoc.CreateElement(EInventoryItem_Main.HARDWARE.ToString());
			xmldoc.AppendChild(main);

			// Holds each collector's result in turn.
			XmlDocument recovered;

			// Collectors run one after another in this fixed order, which is also the order of
			// their nodes under HARDWARE. A null result skips that device kind. Only the first
			// child of a non-null result is copied, so any further top-level nodes it holds are
			// dropped. An exception from any collector is not caught here or in
			// GenerateLocalInventory and ends the whole call.
			InventoryInfo_BaseBoard bb = new InventoryInfo_BaseBoard();
			recovered = null;
			recovered = bb.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_Processor p = new InventoryInfo_Processor();
			recovered = null;
			recovered = p.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_BIOS b = new InventoryInfo_BIOS();
			recovered = null;
			recovered = b.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_Memory m = new InventoryInfo_Memory();
			recovered = null;
			recovered = m.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_DiskDrive dd = new InventoryInfo_DiskDrive();
			recovered = null;
			recovered = dd.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_CDROM cd = new InventoryInfo_CDROM();
			recovered = null;
			recovered = cd.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_IdeController ide = new InventoryInfo_IdeController();
			recovered = null;
			recovered = ide.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_ScsiController scsi = new InventoryInfo_ScsiController();
			recovered = null;
			recovered = scsi.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_IEEE1394Controller ie = new InventoryInfo_IEEE1394Controller();
			recovered = null;
			recovered = ie.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_UsbController usb = new InventoryInfo_UsbController();
			recovered = null;
			recovered = usb.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_PcmciaController pcm = new InventoryInfo_PcmciaController();
			recovered = null;
			recovered = pcm.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_SerialPort sp = new InventoryInfo_SerialPort();
			recovered = null;
			recovered = sp.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_ParallelPort pp = new InventoryInfo_ParallelPort();
			recovered = null;
			recovered = pp.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_PortConnector pc = new InventoryInfo_PortConnector();
			recovered = null;
			recovered = pc.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_IrDevice ir = new InventoryInfo_IrDevice();
			recovered = null;
			recovered = ir.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_NetworkAdapter na = new InventoryInfo_NetworkAdapter();
			recovered = null;
			recovered = na.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_Display d = new InventoryInfo_Display();
			recovered = null;
			recovered = d.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_VideoAdapter va = new InventoryInfo_VideoAdapter();
			recovered = null;
			recovered = va.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_Keyboard k = new InventoryInfo_Keyboard();
			recovered = null;
			recovered = k.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_PointingDevice pd = new InventoryInfo_PointingDevice();
			recovered = null;
			recovered = pd.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_Sound s = new InventoryInfo_Sound();
			recovered = null;
			recovered = s.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_Printer pr = new InventoryInfo_Printer();
			recovered = null;
			recovered = pr.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_POTSModem pm = new InventoryInfo_POTSModem();
			recovered = null;
			recovered = pm.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_Fan f = new InventoryInfo_Fan();
			recovered = null;
			recovered = f.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_HeatPipe h = new InventoryInfo_HeatPipe();
			recovered = null;
			recovered = h.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_Refrigeration r = new InventoryInfo_Refrigeration();
			recovered = null;
			recovered = r.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_SystemEnclosure se = new InventoryInfo_SystemEnclosure();
			recovered = null;
			recovered = se.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			// The two battery collectors run last, so their nodes, when present, close the
			// HARDWARE element.
			InventoryInfo_Battery bat = new InventoryInfo_Battery();
			recovered = null;
			recovered = bat.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_PortableBattery pb = new InventoryInfo_PortableBattery();
			recovered = null;
			recovered = pb.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			// Returned to GenerateLocalInventory, which imports only its first child, the HARDWARE
			// element.
			return xmldoc;
		}


		/// <summary>
		/// Polls the software resources and generates an XML document with the information.
		/// </summary>
		/// <returns>An XML document with the software inventory.</returns>
		private XmlDocument CollectSoftwareInfoFromSystem()
		{
			// Follows the same pattern as the hardware pass, under an element named from
			// EInventoryItem_Main.SOFTWARE, with three collectors.
			XmlDocument xmldoc = new XmlDocument();
			XmlElement main = xmldoc.CreateElement(EInventoryItem_Main.SOFTWARE.ToString());
			xmldoc.AppendChild(main);

			XmlDocument recovered;

			// ComputerSystem, OS and Product are gathered in this pass, so their nodes sit under
			// SOFTWARE, while GetInventoryInfo searches their lists on this class exactly as it
			// does the hardware kinds.
			InventoryInfo_ComputerSystem cs = new InventoryInfo_ComputerSystem();
			recovered = null;
			recovered = cs.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_OS os = new InventoryInfo_OS();
			recovered = null;
			recovered = os.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			InventoryInfo_Product pro = new InventoryInfo_Product();
			recovered = null;
			recovered = pro.CollectInfo();
			if (recovered != null)
				main.AppendChild(xmldoc.ImportNode(recovered.FirstChild, true));

			// The SOFTWARE element ends with at most three child nodes, one for each collector
			// that returned a non-null document.
			return xmldoc;
		}
		#endregion
	}
}
