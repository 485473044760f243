/*
 * Builds an XML list of installed software from the local machine registry. It reads three sources
 * in order: Windows Installer product entries under the LocalSystem account's UserData key, then
 * the 64-bit Uninstall key (only when a Wow6432Node key marks a 64-bit system), then the 32-bit or
 * process-default Uninstall key. OpenSubKey calls RegOpenKeyEx directly so that a WOW64 flag can
 * choose the registry view, and GetRegistryKeyHandle and PointerToRegistryKey move raw handles in
 * and out of RegistryKey through reflection. Each entry fills the same six fields, gets
 * placeholder text for missing values, and is dropped when it has no name, starts with a brace, or
 * repeats a vendor-and-name pair already written by any earlier source.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using System.Management;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using System.Reflection;
using Microsoft.Win32;

namespace InventoryDllTest
{
    /// <summary>
    /// Holds one product's six text values and, through CollectInfo, produces the product list for
    /// the whole machine; it overrides SetSingleInfo and CollectInfo from InventoryInfo_Base.
    /// </summary>
    public class InventoryInfo_Product : InventoryInfo_Base
    {
        [DllImport("advapi32.dll", CharSet = CharSet.Auto)]
        public static extern int RegOpenKeyEx(
            IntPtr hKey,
            string subKey,
            int ulOptions,
            int samDesired,
            out int phkResult);

        /// <summary>
        /// OpenSubKey binds to this overload because its out argument is an IntPtr, which keeps the
        /// full pointer-sized handle; a return of zero means success, and any other value is a
        /// Win32 error code.
        /// </summary>
        [DllImport("advapi32.dll", CharSet = CharSet.Auto)]
        private static extern int RegOpenKeyEx(
            IntPtr hKey,
            string subKey,
            int ulOptions,
            int samDesired,
            out IntPtr phkResult);


        /// <summary>
        /// Flags OR'd into the access mask given to RegOpenKeyEx: KEY_WOW64_64KEY opens the 64-bit
        /// registry view and KEY_WOW64_32KEY the 32-bit view, whatever the bitness of this process,
        /// while None keeps the process's own view.
        /// </summary>
        private enum RegWow64Options
        {
            None = 0,
            KEY_WOW64_64KEY = 0x0100,
            KEY_WOW64_32KEY = 0x0200
        }

        /// <summary>
        /// Access masks for RegOpenKeyEx; OpenSubKey uses ReadKey and replaces it with WriteKey
        /// when writable is true, rather than combining the two.
        /// </summary>
        private enum RegistryRights
        {
            ReadKey = 131097,                                 //131097 = 0x20019 --> STANDARD_RIGHTS_READ + KEY_NOTIFY + KEY_QUERY_VALUE + KEY_ENUMERATE_SUB_KEYS
            WriteKey = 131078                                 //131078 = 0x20006 --> STANDARD_RIGHTS_WRITE + KEY_SET_VALUE + KEY_CREATE_SUB_KEY
        }

        /// <summary>
        /// Values of one product. CollectInfo overwrites them for each registry entry it reads, so
        /// after it returns they hold the last entry read, which may be one that was skipped rather
        /// than written.
        /// </summary>
        private string _strInstallLocation = "";
        private string _strVendor = "";
        private string _strName = "";
        private string _strVersion = "";
        private string _strUninstall = "";
        private string _strInstallDate = "";


        public InventoryInfo_Product()
        {
        }


        ~InventoryInfo_Product()
        {
        }


        /// <summary>
        /// Read-only views of the fields; only SetSingleInfo and CollectInfo change them.
        /// </summary>
        public string InstallLocation
        {
            get { return _strInstallLocation; }
        }

        public string Vendor
        {
            get { return _strVendor; }
        }

        public string Name
        {
            get { return _strName; }
        }

        public string Version
        {
            get { return _strVersion; }
        }

        public string UninstallString
        {
            get { return _strUninstall; }
        }

        public string InstallDate
        {
            get { return _strInstallDate; }
        }


        /// <summary>
        /// Upper-cases the key and stores val in the field whose EInventoryItem_PRODUCT member name
        /// equals it. An unknown key changes nothing. For example, "vendor" becomes "VENDOR" and
        /// sets Vendor. Because s is upper-cased first, a member name containing lower-case letters
        /// could never match.
        /// </summary>
        public override void SetSingleInfo(string s, string val)
        {
            s = s.ToUpper();
            if(s == EInventoryItem_PRODUCT.INSTALLLOCATION.ToString())
            {
                _strInstallLocation = val;
            }
            if(s == EInventoryItem_PRODUCT.NAME.ToString())
            {
                _strName = val;
            }
            if(s == EInventoryItem_PRODUCT.VENDOR.ToString())
            {
                _strVendor = val;
            }
            if(s == EInventoryItem_PRODUCT.VERSION.ToString())
            {
                _strVersion = val;
            }
            if (s == EInventoryItem_PRODUCT.UNINSTALLSTRING.ToString())
            {
                _strUninstall = val;
            }
            if (s == EInventoryItem_PRODUCT.INSTALLDATE.ToString())
            {
                _strInstallDate = val;
            }
        }


        /// <summary>
        /// Opens subKeyName below parentKey through RegOpenKeyEx so that options can select a
        /// registry view. Returns null when parentKey is null, when its handle is zero, or when the
        /// call returns any nonzero code, such as for a missing key. The returned RegistryKey owns
        /// the new native handle, so closing it releases that handle.
        /// </summary>
        private RegistryKey OpenSubKey(RegistryKey parentKey, string subKeyName, bool writable, RegWow64Options options)
        {
            if (parentKey == null || GetRegistryKeyHandle(parentKey) == IntPtr.Zero)
                return null;

            // The read mask is later OR'd with the view flag; for example, ReadKey 0x20019 |
            // KEY_WOW64_64KEY 0x0100 gives 0x20119.
            int samDesired = (int)RegistryRights.ReadKey;

            if (writable)
            {
                samDesired = (int)RegistryRights.WriteKey;
            }

            IntPtr hkResult = IntPtr.Zero;

            // The parent's raw handle goes straight to the Win32 call, and zero for ulOptions
            // requests a normal open.
            int result = RegOpenKeyEx(
                                        GetRegistryKeyHandle(parentKey),
                                        subKeyName,
                                        0,
                                        samDesired | (int)options,
                                        out hkResult);

            if (result != 0)
                return null;

            // ownsHandle is true, so the new key takes over hkResult, and the native handle lives
            // until that RegistryKey is closed or finalized.
            RegistryKey regKey = PointerToRegistryKey(hkResult, writable, true);
            return regKey;
        }


        /// <summary>
        /// Reads RegistryKey's non-public instance field named hkey through reflection and returns
        /// the raw handle inside it, so this depends on that field existing under that name in the
        /// runtime's RegistryKey.
        /// </summary>
        private IntPtr GetRegistryKeyHandle(RegistryKey registryKey)
        {
            Type regKeyType = typeof(RegistryKey);
            FieldInfo fieldInfo = regKeyType.GetField("hkey", BindingFlags.NonPublic | BindingFlags.Instance);

            SafeHandle safeRegistryHandle = (SafeHandle)fieldInfo.GetValue(registryKey);
            // DangerousGetHandle hands out the pointer without taking a reference on the
            // SafeHandle, so registryKey must stay open for as long as the value is used; every
            // caller here passes Registry.LocalMachine.
            IntPtr dangerousHandle = safeRegistryHandle.DangerousGetHandle();

            return dangerousHandle;
        }

        /// <summary>
        /// Wraps an existing native handle in a RegistryKey by invoking two non-public
        /// constructors: SafeRegistryHandle(IntPtr, bool ownsHandle), found in the assembly that
        /// defines SafeHandleZeroOrMinusOneIsInvalid, and then RegistryKey(SafeRegistryHandle, bool
        /// writable). Both lookups depend on those exact constructor signatures in the runtime.
        /// </summary>
        private RegistryKey PointerToRegistryKey(IntPtr hKey, bool writable, bool ownsHandle)
        {
            BindingFlags privateConstructors = BindingFlags.NonPublic | BindingFlags.Instance;

            // Create an instance of the SafeHandles.SafeRegistryHandle class using reflection
            Type safeRegistryHandleType = typeof(Microsoft.Win32.SafeHandles.SafeHandleZeroOrMinusOneIsInvalid).Assembly.GetType("Microsoft.Win32.SafeHandles.SafeRegistryHandle");
            Type[] safeRegistryHandleConstructorTypes = new Type[] { typeof(IntPtr), typeof(bool) };
            ConstructorInfo intPtrAndBoolConstructor = safeRegistryHandleType.GetConstructor(privateConstructors, null, safeRegistryHandleConstructorTypes, null);
            object safeHandleInstance = intPtrAndBoolConstructor.Invoke(new Object[] { hKey, ownsHandle });

            // Create an instance of the RegistryKey class using reflection 
            Type registryKeyType = typeof(RegistryKey);
            Type[] registryKeyConstructorTypes = new Type[] { safeRegistryHandleType, typeof(bool) };
            ConstructorInfo safeHandleAndBoolConstructor = registryKeyType.GetConstructor(privateConstructors, null, registryKeyConstructorTypes, null);
            RegistryKey result = (RegistryKey)safeHandleAndBoolConstructor.Invoke(new Object[] { safeHandleInstance, writable });
            return result;
        }


        /// <summary>
        /// Returns null when the Installer product key has no subkeys. Otherwise products become
        /// ELEMENT children of a single ITEM root.
        /// </summary>
        public override XmlDocument CollectInfo()
        {
            // Both stay null unless the Installer Products key has subkeys; all three loops test
            // xmlElement to choose between a child ELEMENT and a top-level ITEM.
            XmlDocument xmlDoc = null;
            XmlElement xmlElement = null;

            // This key is only compared with null, to decide which registry view each of the three
            // sources is opened in.
            RegistryKey wow6432 = Registry.LocalMachine.OpenSubKey("Software\\Wow6432Node");
            RegistryKey reg = null;
            RegistryKey regSubKey = null;
            // Vendor-name keys of every product written so far. The list is shared by all three
            // loops, so an entry from an earlier source wins over a later one with the same vendor
            // and name.
            List<String> lFilter = new List<string>();

            // 64 bit operating system: open the 64 bit registry view
            if (wow6432 != null)
            {
                // S-1-5-18 is the LocalSystem account; each subkey of Products is read below
                // through its InstallProperties child.
                reg = OpenSubKey(Registry.LocalMachine, "Software\\Microsoft\\Windows\\CurrentVersion\\Installer\\UserData\\S-1-5-18\\Products", false, RegWow64Options.KEY_WOW64_64KEY);
            }
            // 32 bit operating system
            else
            {
                reg = Registry.LocalMachine.OpenSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Installer\\UserData\\S-1-5-18\\Products");
            }

            if (reg.GetSubKeyNames().Length > 0)
            {
                xmlDoc = new XmlDocument();
            }
            // The wrapper root is created whenever there is at least one subkey, so all entries
            // later in this method are appended under a single root element.
            if (reg.GetSubKeyNames().Length > 0)
            {
                // The wrapping ITEM is named PRODUCT with no counter, and each product gets its
                // own ELEMENT child beneath it.
                xmlElement = xmlDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                xmlDoc.AppendChild(xmlElement);
                XMLHelper.XmlSetAttribute(xmlDoc, xmlElement, "name", EInventoryItem_WMIClass.PRODUCT.ToString());
            }


            // i counts every subkey visited, skipped ones included, so names can have gaps: if the
            // second subkey has no DisplayName, the entries written are PRODUCT 1 and PRODUCT 3.
            int i = 0;

            XmlElement xml;
            string strCounter;
            foreach (String s in reg.GetSubKeyNames())
            {
                // An exception while reading one product is swallowed, so only that product is
                // dropped and the loop goes on with the next subkey.
                try
                {
                    i++;

                    regSubKey = null;
                        
                    if (wow6432 != null)
                    {
                        // InstallProperties under each product subkey holds the InstallLocation,
                        // Publisher, DisplayName and other values read below.
                        regSubKey = OpenSubKey(Registry.LocalMachine, "Software\\Microsoft\\Windows\\CurrentVersion\\Installer\\UserData\\S-1-5-18\\Products\\" + s + @"\InstallProperties", false, RegWow64Options.KEY_WOW64_64KEY);
                    }
                    else
                    {
                        regSubKey = Registry.LocalMachine.OpenSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Installer\\UserData\\S-1-5-18\\Products\\" + s + @"\InstallProperties");
                    }
                        
                    // Products without an InstallProperties key are left out.
                    if(regSubKey == null)
                    {
                        continue;
                    }

                        
                        _strInstallLocation = (string)regSubKey.GetValue("InstallLocation");

                        // Missing or empty values get placeholder text, so every written product
                        // has all six children; only a missing DisplayName drops the product.
                        if (_strInstallLocation == null || _strInstallLocation == "")
                        {
                            _strInstallLocation = "No install path found";
                        }
                        _strVendor = (string)regSubKey.GetValue("Publisher");
                        if (_strVendor == null || _strVendor == "")
                        {
                            _strVendor = "Unknown vendor";
                        }
                        _strName = (string)regSubKey.GetValue("DisplayName");

                        // A product with no DisplayName is skipped before its vendor-name key is
                        // added to lFilter.
                        if (_strName == null || _strName == "")
                        {
                            continue;
                        }

                        if (_strName.Length > 0)
                        {
                            if (_strName[0] == '{')
                            {
                                // Do not list updates (Microsoft seems to use this block "{guid}" at the beginning of "DisplayName" value to flag some updates)
                                continue;
                            }
                        }

                        _strVersion = (string)regSubKey.GetValue("DisplayVersion");

                        if (_strVersion == null || _strVersion == "")
                        {
                            // In this loop, the fallback Version value is unboxed as an int and
                            // turned into decimal text; if it is missing, the cast throws and the
                            // catch drops this product.
                            _strVersion = ((int)regSubKey.GetValue("Version")).ToString();
                        }
                            
                        if (_strVersion == null || _strVersion == "")
                        {
                            _strVersion = "No version found";
                        }

                        _strUninstall = (string)regSubKey.GetValue("UninstallString");
                        if (_strUninstall == null || _strUninstall == "")
                        {
                            _strUninstall = "No uninstall string found";
                        }

                        _strInstallDate = (string)regSubKey.GetValue("InstallDate");
                        if (_strInstallDate == null || _strInstallDate == "")
                        {
                            _strInstallDate = "No install date found";
                        }
                        else
                        {
                            // An eight-digit YYYYMMDD value becomes YYYY/MM/DD: the first Insert
                            // puts a slash at index 4, and index 7 then falls after the month
                            // because the first slash has shifted it by one. A value shorter than
                            // six characters makes Insert throw, and the catch drops the product.
                            _strInstallDate = _strInstallDate.Insert(4, "/").Insert(7, "/");
                        }

                        // The key uses the vendor after its placeholder is applied, so two
                        // products with no Publisher and the same DisplayName both give "Unknown
                        // vendor-" plus the name, and only the first is written.
                        if (lFilter.Contains(_strVendor + "-" + _strName))
                        {
                            continue;
                        }

                        lFilter.Add(_strVendor + "-" + _strName);

                        regSubKey.Close();

                        xml = null;
                        strCounter = "";
                        // The loop only runs when the key has subkeys, so xmlElement is always set
                        // here, and each product becomes an ELEMENT child named PRODUCT, a space
                        // and i, such as PRODUCT 4.
                        if (xmlElement != null)
                        {
                            xml = xmlDoc.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                            strCounter = " " + i.ToString();
                        }
                        else
                        {
                            xml = xmlDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                        }
                        XMLHelper.XmlSetAttribute(xmlDoc, xml, "name", EInventoryItem_WMIClass.PRODUCT.ToString() + strCounter);

                        if (xmlElement != null)
                        {
                            xmlElement.AppendChild(xml);
                        }
                        else
                        {
                            xmlDoc.AppendChild(xml);
                        }
                        // Child order is fixed: install location, vendor, name, version, uninstall
                        // string, install date.
                        XMLHelper.XmlCreateChildTextNode(xmlDoc, xml, EInventoryItem_PRODUCT.INSTALLLOCATION.ToString(), _strInstallLocation);
                        XMLHelper.XmlCreateChildTextNode(xmlDoc, xml, EInventoryItem_PRODUCT.VENDOR.ToString(), _strVendor);
                        XMLHelper.XmlCreateChildTextNode(xmlDoc, xml, EInventoryItem_PRODUCT.NAME.ToString(), _strName);
                        XMLHelper.XmlCreateChildTextNode(xmlDoc, xml, EInventoryItem_PRODUCT.VERSION.ToString(), _strVersion);
                        XMLHelper.XmlCreateChildTextNode(xmlDoc, xml, EInventoryItem_PRODUCT.UNINSTALLSTRING.ToString(), _strUninstall);
                        XMLHelper.XmlCreateChildTextNode(xmlDoc, xml, EInventoryItem_PRODUCT.INSTALLDATE.ToString(), _strInstallDate);
                    }
                
                
                catch (Exception)
                {
                }
            }


            // 64 bit registry view on a 64 bit operating system
            if (wow6432 != null)
            {
                // Uninstall entries are read through the 64-bit view, so 64-bit software is listed
                // even when this process runs as 32-bit.
                regSubKey = OpenSubKey(Registry.LocalMachine, "Software\\Microsoft\\Windows\\CurrentVersion\\Uninstall\\", false, RegWow64Options.KEY_WOW64_64KEY);

                // i restarts at zero, so numbering restarts for this source and can repeat numbers
                // already used by Installer products, giving two elements named PRODUCT 1.
                i = 0;

                foreach (String s in regSubKey.GetSubKeyNames())
                {
                    try
                    {
                        i++;

                        // reg is reused for each entry here, so after this loop it refers to the
                        // last entry opened, not to the Products key.
                        reg = OpenSubKey(Registry.LocalMachine, "Software\\Microsoft\\Windows\\CurrentVersion\\Uninstall\\" + s, false, RegWow64Options.KEY_WOW64_64KEY);

                        _strInstallLocation = (string)reg.GetValue("InstallLocation");

                        // The placeholders in this loop and the next start with a lower-case
                        // letter, except the vendor placeholder, which matches the Installer loop.
                        if (_strInstallLocation == null || _strInstallLocation == "")
                        {
                            _strInstallLocation = "no install path found";
                        }
                        _strVendor = (string)reg.GetValue("Publisher");
                        if (_strVendor == null || _strVendor == "")
                        {
                            _strVendor = "Unknown vendor";
                        }
                        _strName = (string)reg.GetValue("DisplayName");

                        if (_strName == null || _strName == "")
                        {
                            continue;
                        }

                        if (_strName.Length > 0)
                        {
                            if (_strName[0] == '{')
                            {
                                // Do not list updates (Microsoft seems to use this block "{guid}" at the beginning of "DisplayName" value to flag some updates)
                                continue;
                            }
                        }

                        _strVersion = (string)reg.GetValue("DisplayVersion");

                        if (_strVersion == null || _strVersion == "")
                        {
                            // Version is cast to string here, unlike the int cast in the Installer
                            // loop; a value of another type throws InvalidCastException, and the
                            // catch drops the entry.
                            _strVersion = (string)reg.GetValue("Version");
                        }
                        if (_strVersion == null || _strVersion == "")
                        {
                            _strVersion = "no version found";
                        }

                        _strUninstall = (string)reg.GetValue("UninstallString");
                        if (_strUninstall == null || _strUninstall == "")
                        {
                            _strUninstall = "no uninstall string found";
                        }

                        _strInstallDate = (string)reg.GetValue("InstallDate");
                        if (_strInstallDate == null || _strInstallDate == "")
                        {
                            _strInstallDate = "no install date found";
                        }
                        else
                        {
                            _strInstallDate = _strInstallDate.Insert(4, "/").Insert(7, "/");
                        }

                        // An entry whose vendor and name were already written, whether by the
                        // Installer loop or earlier in this loop, is skipped.
                        if (lFilter.Contains(_strVendor + "-" + _strName))
                        {
                            continue;
                        }

                        lFilter.Add(_strVendor + "-" + _strName);

                        reg.Close();

                        xml = null;
                        strCounter = "";
                        // Same element layout as the first loop, numbered with this loop's i.
                        if (xmlElement != null)
                        {
                            xml = xmlDoc.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                            strCounter = " " + i.ToString();
                        }
                        else
                        {
                            xml = xmlDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                        }
                        XMLHelper.XmlSetAttribute(xmlDoc, xml, "name", EInventoryItem_WMIClass.PRODUCT.ToString() + strCounter);

                        if (xmlElement != null)
                        {
                            xmlElement.AppendChild(xml);
                        }
                        else
                        {
                            xmlDoc.AppendChild(xml);
                        }
                        XMLHelper.XmlCreateChildTextNode(xmlDoc, xml, EInventoryItem_PRODUCT.INSTALLLOCATION.ToString(), _strInstallLocation);
                        XMLHelper.XmlCreateChildTextNode(xmlDoc, xml, EInventoryItem_PRODUCT.VENDOR.ToString(), _strVendor);
                        XMLHelper.XmlCreateChildTextNode(xmlDoc, xml, EInventoryItem_PRODUCT.NAME.ToString(), _strName);
                        XMLHelper.XmlCreateChildTextNode(xmlDoc, xml, EInventoryItem_PRODUCT.VERSION.ToString(), _strVersion);
                        XMLHelper.XmlCreateChildTextNode(xmlDoc, xml, EInventoryItem_PRODUCT.UNINSTALLSTRING.ToString(), _strUninstall);
                        XMLHelper.XmlCreateChildTextNode(xmlDoc, xml, EInventoryItem_PRODUCT.INSTALLDATE.ToString(), _strInstallDate);
                    }
                    catch (Exception)
                    {
                    }
                }
            }


            // 32 bit registry view on a 64 bit operating system, otherwise the registry view of the current process
            reg = wow6432 != null
                ? OpenSubKey(Registry.LocalMachine, "Software\\Microsoft\\Windows\\CurrentVersion\\Uninstall", false, RegWow64Options.KEY_WOW64_32KEY)
                : Registry.LocalMachine.OpenSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Uninstall");

            // i restarts at zero for the third source as well.
            i = 0;

            // reg now refers to the Uninstall key reassigned just above, so its subkey names are
            // the individual entries.
            foreach (String s in reg.GetSubKeyNames())
            {
                try
                {
                    i++;

                    // Each entry is opened in the same view as its parent: the 32-bit view on a
                    // 64-bit system, otherwise the process's own view.
                    regSubKey = wow6432 != null
                        ? OpenSubKey(Registry.LocalMachine, "Software\\Microsoft\\Windows\\CurrentVersion\\Uninstall\\" + s, false, RegWow64Options.KEY_WOW64_32KEY)
                        : Registry.LocalMachine.OpenSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Uninstall\\" + s);

                        _strInstallLocation = (string)regSubKey.GetValue("InstallLocation");

                        if (_strInstallLocation == null || _strInstallLocation == "")
                        {
                            _strInstallLocation = "no install path found";
                        }
                        _strVendor = (string)regSubKey.GetValue("Publisher");
                        if (_strVendor == null || _strVendor == "")
                        {
                            _strVendor = "Unknown vendor";
                        }
                        _strName = (string)regSubKey.GetValue("DisplayName");

                        if (_strName == null || _strName == "")
                        {
                            continue;
                        }

                        if (_strName.Length > 0)
                        {
                            if (_strName[0] == '{')
                            {
                                // Do not list updates (Microsoft seems to use this block "{guid}" at the beginning of "DisplayName" value to flag some updates)
                                continue;
                            }
                        }

                        _strVersion = (string)regSubKey.GetValue("DisplayVersion");

                        if (_strVersion == null || _strVersion == "")
                        {
                            _strVersion = (string)regSubKey.GetValue("Version");
                        }
                        if (_strVersion == null || _strVersion == "")
                        {
                            _strVersion = "no version found";
                        }

                        _strUninstall = (string)regSubKey.GetValue("UninstallString");
                        if (_strUninstall == null || _strUninstall == "")
                        {
                            _strUninstall = "no uninstall string found";
                        }

                        _strInstallDate = (string)regSubKey.GetValue("InstallDate");
                        if (_strInstallDate == null || _strInstallDate == "")
                        {
                            _strInstallDate = "no install date found";
                        }
                        else
                        {
                            _strInstallDate = _strInstallDate.Insert(4, "/").Insert(7, "/");
                        }

                        // lFilter now holds keys from both earlier sources, so 32-bit entries
                        // already listed by the Installer loop or the 64-bit Uninstall loop are
                        // skipped.
                        if (lFilter.Contains(_strVendor + "-" + _strName))
                        {
                            continue;
                        }

                        lFilter.Add(_strVendor + "-" + _strName);

                        regSubKey.Close();

                        xml = null;
                        strCounter = "";
                        if (xmlElement != null)
                        {
                            xml = xmlDoc.CreateElement(EInventoryItem_Main.ELEMENT.ToString());
                            strCounter = " " + i.ToString();
                        }
                        else
                        {
                            xml = xmlDoc.CreateElement(EInventoryItem_Main.ITEM.ToString());
                        }
                        XMLHelper.XmlSetAttribute(xmlDoc, xml, "name", EInventoryItem_WMIClass.PRODUCT.ToString() + strCounter);

                        if (xmlElement != null)
                        {
                            xmlElement.AppendChild(xml);
                        }
                        else
                        {
                            xmlDoc.AppendChild(xml);
                        }
                        XMLHelper.XmlCreateChildTextNode(xmlDoc, xml, EInventoryItem_PRODUCT.INSTALLLOCATION.ToString(), _strInstallLocation);
                        XMLHelper.XmlCreateChildTextNode(xmlDoc, xml, EInventoryItem_PRODUCT.VENDOR.ToString(), _strVendor);
                        XMLHelper.XmlCreateChildTextNode(xmlDoc, xml, EInventoryItem_PRODUCT.NAME.ToString(), _strName);
                        XMLHelper.XmlCreateChildTextNode(xmlDoc, xml, EInventoryItem_PRODUCT.VERSION.ToString(), _strVersion);
                        XMLHelper.XmlCreateChildTextNode(xmlDoc, xml, EInventoryItem_PRODUCT.UNINSTALLSTRING.ToString(), _strUninstall);
                        XMLHelper.XmlCreateChildTextNode(xmlDoc, xml, EInventoryItem_PRODUCT.INSTALLDATE.ToString(), _strInstallDate);
                    }

                  catch (Exception)
                {
                }
            }
            
            lFilter.Clear();

            // Closes the Uninstall key whose subkeys the last loop walked.
            reg.Close();

            
            return xmlDoc;
        }
        
        
    }
}
