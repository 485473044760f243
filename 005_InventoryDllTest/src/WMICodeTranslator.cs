namespace InventoryDllTest
{
    /// <summary>
    /// Turns WMI's numeric codes into their documented texts. A code outside the documented list
    /// is written as its number.
    /// </summary>
    public static class WMICodeTranslator
    {
        private static readonly string[] Availability = { null,
            "Other", "Unknown", "Running/Full Power", "Warning", "In Test", "Not Applicable", "Power Off",
            "Off Line", "Off Duty", "Degraded", "Not Installed", "Install Error", "Power Save - Unknown",
            "Power Save - Low Power Mode", "Power Save - Standby", "Power Cycle", "Power Save - Warning",
            "Paused", "Not Ready", "Not Configured", "Quiesced" };

        private static readonly string[] ProtocolSupported = { null,
            "Other", "Unknown", "EISA", "ISA", "PCI", "ATA/ATAPI", "Flexible Diskette", "1496",
            "SCSI Parallel Interface", "SCSI Fibre Channel Protocol", "SCSI Serial Bus Protocol",
            "SCSI Serial Bus Protocol-2 (1394)", "SCSI Serial Storage Architecture", "VESA", "PCMCIA",
            "Universal Serial Bus", "Parallel Protocol", "ESCON", "Diagnostic", "I2C", "Power", "HIPPI",
            "MultiBus", "VME", "IPI", "IEEE-488", "RS232", "IEEE 802.3 10BASE5", "IEEE 802.3 10BASE2",
            "IEEE 802.3 1BASE5", "IEEE 802.3 10BROAD36", "IEEE 802.3 100BASEVG", "IEEE 802.5 Token-Ring",
            "ANSI X3T9.5 FDDI", "MCA", "ESDI", "IDE", "CMD", "ST506", "DSSI", "QIC2", "Enhanced ATA/IDE",
            "AGP", "TWIRP (two-way infrared)", "FIR (fast infrared)", "SIR (serial infrared)", "IrBus" };

        private static readonly string[] ScsiProtectionManagement = { null,
            "Other", "Unknown", "Unprotected", "Protected", "Protected through SCC (SCSI-3 Controller Command)",
            "Protected through SCC-2 (SCSI-3 Controller Command)" };

        private static readonly string[] VideoArchitecture = { null,
            "Other", "Unknown", "CGA", "EGA", "VGA", "SVGA", "MDA", "HGC", "MCGA", "8514A", "XGA",
            "Linear Frame Buffer" };

        private static readonly string[] VideoMemoryType = { null,
            "Other", "Unknown", "VRAM", "DRAM", "SRAM", "WRAM", "EDO RAM", "Burst Synchronous DRAM",
            "Pipelined Burst SRAM", "CDRAM", "3DRAM", "SDRAM", "SGRAM" };

        public static string TranslateAvailability(ushort code)
        {
            return Lookup(Availability, code);
        }

        public static string TranslateProtocolSupported(ushort code)
        {
            return Lookup(ProtocolSupported, code);
        }

        public static string TranslateScsiProtectionManagement(ushort code)
        {
            return Lookup(ScsiProtectionManagement, code);
        }

        public static string TranslateVideoArchitecture(ushort code)
        {
            return code == 160 ? "PC-98" : Lookup(VideoArchitecture, code);
        }

        public static string TranslateVideoMemoryType(ushort code)
        {
            return Lookup(VideoMemoryType, code);
        }

        /// <summary>
        /// A WMI datetime (yyyymmddHHMMSS.mmmmmmsUUU) becomes its date, yyyy/MM/dd, as the
        /// inventory writes install dates; shorter text is kept as it is.
        /// </summary>
        public static string TranslateDate(string wmiDate)
        {
            if (wmiDate.Length < 8)
                return wmiDate;
            return wmiDate.Substring(0, 4) + "/" + wmiDate.Substring(4, 2) + "/" + wmiDate.Substring(6, 2);
        }

        private static string Lookup(string[] texts, ushort code)
        {
            return code > 0 && code < texts.Length ? texts[code] : code.ToString();
        }
    }
}
