using System;
using System.Collections.Generic;
using System.Globalization;

namespace InventoryDllTest
{
    /// <summary>
    /// Translates the code values of WMI properties into the texts their class documentation gives them.
    /// A code without a documented text is returned as its number.
    /// </summary>
    public static class WMICodeTranslator
    {
        private static string Lookup(long code, int first, params string[] texts)
        {
            long index = code - first;
            return index >= 0 && index < texts.Length && texts[index] != null ? texts[index] : code.ToString(CultureInfo.InvariantCulture);
        }

        private static string Lookup(long code, Dictionary<long, string> texts)
        {
            string text;
            return texts.TryGetValue(code, out text) ? text : code.ToString(CultureInfo.InvariantCulture);
        }

        /// <summary>CIM_LogicalDevice.Availability</summary>
        public static string TranslateAvailability(ushort code)
        {
            return Lookup(code, 1, "Other", "Unknown", "Running/Full Power", "Warning", "In Test", "Not Applicable", "Power Off",
                "Off Line", "Off Duty", "Degraded", "Not Installed", "Install Error", "Power Save - Unknown",
                "Power Save - Low Power Mode", "Power Save - Standby", "Power Cycle", "Power Save - Warning", "Paused",
                "Not Ready", "Not Configured", "Quiesced");
        }

        /// <summary>A CIM DATETIME (yyyymmddHHMMSS.mmmmmmsUUU) as dd/MM/yyyy HH:mm:ss</summary>
        public static string TranslateDate(string dmtfDate)
        {
            DateTime date;
            if (dmtfDate != null && dmtfDate.Length >= 14 &&
                DateTime.TryParseExact(dmtfDate.Substring(0, 14), "yyyyMMddHHmmss", CultureInfo.InvariantCulture, DateTimeStyles.None, out date))
            {
                return date.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture);
            }
            return dmtfDate;
        }

        /// <summary>Win32_ComputerSystem.DomainRole</summary>
        public static string TranslateDomainRole(ushort code)
        {
            return Lookup(code, 0, "Standalone Workstation", "Member Workstation", "Standalone Server", "Member Server",
                "Backup Domain Controller", "Primary Domain Controller");
        }

        /// <summary>Win32_ComputerSystem.PowerState</summary>
        public static string TranslatePowerState(ushort code)
        {
            return Lookup(code, 0, "Unknown", "Full Power", "Power Save - Low Power Mode", "Power Save - Standby",
                "Power Save - Unknown", "Power Cycle", "Power Off", "Power Save - Warning", "Power Save - Hibernate",
                "Power Save - Soft Off");
        }

        /// <summary>Win32_ComputerSystem.PowerSupplyState and ThermalState</summary>
        public static string TranslatePowerSupplyState(ushort code)
        {
            return Lookup(code, 1, "Other", "Unknown", "Safe", "Warning", "Critical", "Non-recoverable");
        }

        /// <summary>Win32_ComputerSystem.WakeUpType</summary>
        public static string TranslateWakeUp(ushort code)
        {
            return Lookup(code, 0, "Reserved", "Other", "Unknown", "APM Timer", "Modem Ring", "LAN Remote", "Power Switch",
                "PCI PME#", "AC Power Restored");
        }

        /// <summary>CIM_Controller.ProtocolSupported</summary>
        public static string TranslateProtocolSupported(ushort code)
        {
            return Lookup(code, 1, "Other", "Unknown", "EISA", "ISA", "PCI", "ATA/ATAPI", "Flexible Diskette", "1496",
                "SCSI Parallel Interface", "SCSI Fibre Channel Protocol", "SCSI Serial Bus Protocol",
                "SCSI Serial Bus Protocol-2 (1394)", "SCSI Serial Storage Architecture", "VESA", "PCMCIA",
                "Universal Serial Bus", "Parallel Protocol", "ESCON", "Diagnostic", "I2C", "Power", "HIPPI", "MultiBus",
                "VME", "IPI", "IEEE-488", "RS232", "IEEE 802.3 10BASE5", "IEEE 802.3 10BASE2", "IEEE 802.3 1BASE5",
                "IEEE 802.3 10BROAD36", "IEEE 802.3 100BASEVG", "IEEE 802.5 Token-Ring", "ANSI X3T9.5 FDDI", "MCA", "ESDI",
                "IDE", "CMD", "ST506", "DSSI", "QIC2", "Enhanced ATA/IDE", "AGP", "TWIRP (two-way infrared)",
                "FIR (fast infrared)", "SIR (serial infrared)", "IrBus");
        }

        /// <summary>Win32_PhysicalMemory.FormFactor</summary>
        public static string TranslateMemoryFormFactor(ushort code)
        {
            return Lookup(code, 0, "Unknown", "Other", "SIP", "DIP", "ZIP", "SOJ", "Proprietary", "SIMM", "DIMM", "TSOP",
                "PGA", "RIMM", "SODIMM", "SRIMM", "SMD", "SSMP", "QFP", "TQFP", "SOIC", "LCC", "PLCC", "BGA", "FPBGA", "LGA");
        }

        /// <summary>Win32_PhysicalMemory.MemoryType</summary>
        public static string TranslateMemoryType(ushort code)
        {
            return Lookup(code, 0, "Unknown", "Other", "DRAM", "Synchronous DRAM", "Cache DRAM", "EDO", "EDRAM", "VRAM",
                "SRAM", "RAM", "ROM", "Flash", "EEPROM", "FEPROM", "EPROM", "CDRAM", "3DRAM", "SDRAM", "SGRAM", "RDRAM",
                "DDR", "DDR2", "DDR2 FB-DIMM", null, "DDR3", "FBD2");
        }

        /// <summary>Win32_NetworkAdapter.NetConnectionStatus</summary>
        public static string TranslateNetConnectionStatus(ushort code)
        {
            return Lookup(code, 0, "Disconnected", "Connecting", "Connected", "Disconnecting", "Hardware not present",
                "Hardware disabled", "Hardware malfunction", "Media disconnected", "Authenticating",
                "Authentication succeeded", "Authentication failed", "Invalid address", "Credentials required");
        }

        /// <summary>Win32_OperatingSystem.ForegroundApplicationBoost</summary>
        public static string TranslateApplicationBoost(byte code)
        {
            return Lookup(code, 0, "None", "Minimum", "Maximum");
        }

        /// <summary>Win32_OperatingSystem.OSLanguage: a language identifier (LCID)</summary>
        public static string TranslateOSLanguage(uint code)
        {
            try
            {
                return new CultureInfo((int)code).EnglishName;
            }
            catch (ArgumentException)
            {
                return code.ToString(CultureInfo.InvariantCulture);
            }
        }

        /// <summary>Win32_OperatingSystem.OSType</summary>
        public static string TranslateOSType(ushort code)
        {
            return Lookup(code, 0, "Unknown", "Other", "MACROS", "ATTUNIX", "DGUX", "DECNT", "Digital Unix", "OpenVMS", "HPUX",
                "AIX", "MVS", "OS400", "OS/2", "JavaVM", "MSDOS", "WIN3x", "WIN95", "WIN98", "WINNT", "WINCE", "NCR3000",
                "NetWare", "OSF", "DC/OS", "Reliant UNIX", "SCO UnixWare", "SCO OpenServer", "Sequent", "IRIX", "Solaris",
                "SunOS", "U6000", "ASERIES", "TandemNSK", "TandemNT", "BS2000", "LINUX", "Lynx", "XENIX", "VM/ESA",
                "Interactive UNIX", "BSDUNIX", "FreeBSD", "NetBSD", "GNU Hurd", "OS9", "MACH Kernel", "Inferno", "QNX",
                "EPOC", "IxWorks", "VxWorks", "MiNT", "BeOS", "HP MPE", "NextStep", "PalmPilot", "Rhapsody",
                "Windows 2000", "Dedicated", "OS/390", "VSE", "TPF");
        }

        /// <summary>Win32_POTSModem.AnswerMode</summary>
        public static string TranslateAnswerMode(ushort code)
        {
            return Lookup(code, 1, "Unknown", "Other", "Disabled", "Manual Answer", "Auto Answer", "Auto Answer with Call-Back");
        }

        /// <summary>Win32_POTSModem.DialType</summary>
        public static string TranslateDialTone(ushort code)
        {
            return Lookup(code, 0, "Unknown", "Tone", "Pulse");
        }

        /// <summary>Win32_POTSModem.PortSubClass</summary>
        public static string TranslateModemPort(string code)
        {
            switch (code)
            {
                case "00": return "Parallel Port";
                case "01": return "Serial Port";
                case "02": return "Modem";
                default: return code;
            }
        }

        /// <summary>Win32_Printer.PrinterStatus</summary>
        public static string TranslatePrinterStatus(ushort code)
        {
            return Lookup(code, 1, "Other", "Unknown", "Idle", "Printing", "Warmup", "Stopped Printing", "Offline");
        }

        /// <summary>Win32_PrinterConfiguration.Color</summary>
        public static string TranslatePrintColour(uint code)
        {
            return Lookup(code, 1, "Monochrome", "Color");
        }

        /// <summary>Win32_PrinterConfiguration.DitherType</summary>
        public static string TranslateDitherType(uint code)
        {
            return Lookup(code, 1, "No Dithering", "Coarse Brush", "Fine Brush", "Line Art", "Greyscale");
        }

        /// <summary>Win32_PrinterConfiguration.ICMIntent</summary>
        public static string TranslatePrintIcmIntent(uint code)
        {
            return Lookup(code, 1, "Saturation", "Contrast", "Exact Color");
        }

        /// <summary>Win32_PrinterConfiguration.ICMMethod</summary>
        public static string TranslatePrintIcmMethod(uint code)
        {
            return Lookup(code, 1, "Disabled", "Windows", "Device Color", "Device");
        }

        /// <summary>Win32_PrinterConfiguration.MediaType</summary>
        public static string TranslatePrintMediaType(uint code)
        {
            return Lookup(code, 1, "Standard", "Transparency", "Glossy");
        }

        /// <summary>Win32_PrinterConfiguration.Orientation</summary>
        public static string TranslatePrintOrientation(uint code)
        {
            return Lookup(code, 1, "Portrait", "Landscape");
        }

        /// <summary>Win32_PrinterConfiguration.TTOption</summary>
        public static string TranslatePrintTrueTypeOption(uint code)
        {
            return Lookup(code, 1, "Bitmap", "Download", "Substitute");
        }

        /// <summary>Win32_Processor.Architecture</summary>
        public static string TranslateProcessorArchitecture(ushort code)
        {
            return Lookup(code, new Dictionary<long, string>
            {
                { 0, "x86" }, { 1, "MIPS" }, { 2, "Alpha" }, { 3, "PowerPC" }, { 5, "ARM" }, { 6, "ia64" }, { 9, "x64" }, { 12, "ARM64" }
            });
        }

        /// <summary>Win32_Processor.CpuStatus</summary>
        public static string TranslateProcessorStatus(ushort code)
        {
            return Lookup(code, 0, "Unknown", "CPU Enabled", "CPU Disabled by User via BIOS Setup", "CPU Disabled By BIOS (POST Error)",
                "CPU is Idle", "Reserved", "Reserved", "Other");
        }

        /// <summary>Win32_Processor.Family</summary>
        public static string TranslateProcessorFamily(ushort code)
        {
            return Lookup(code, new Dictionary<long, string>
            {
                { 1, "Other" }, { 2, "Unknown" }, { 3, "8086" }, { 4, "80286" }, { 5, "80386" }, { 6, "80486" }, { 7, "8087" },
                { 8, "80287" }, { 9, "80387" }, { 10, "80487" }, { 11, "Pentium(R) brand" }, { 12, "Pentium(R) Pro" },
                { 13, "Pentium(R) II" }, { 14, "Pentium(R) processor with MMX(TM) technology" }, { 15, "Celeron(TM)" },
                { 16, "Pentium(R) II Xeon(TM)" }, { 17, "Pentium(R) III" }, { 18, "M1 Family" }, { 19, "M2 Family" },
                { 24, "K5 Family" }, { 25, "K6 Family" }, { 26, "K6-2" }, { 27, "K6-3" }, { 28, "AMD Athlon(TM) Processor Family" },
                { 29, "AMD(R) Duron(TM) Processor" }, { 30, "AMD29000 Family" }, { 31, "K6-2+" }, { 130, "Itanium(TM) Processor" },
                { 131, "AMD Athlon(TM) 64 Processor Family" }, { 132, "AMD Opteron(TM) Family" }, { 178, "Pentium(R) 4" },
                { 179, "Intel(R) Xeon(TM)" }, { 191, "Intel(R) Core(TM) 2 Duo Processor" }, { 198, "Intel(R) Core(TM) i7 processor" },
                { 205, "Intel(R) Core(TM) i5 processor" }, { 206, "Intel(R) Core(TM) i3 processor" }
            });
        }

        /// <summary>Win32_Processor.ProcessorType</summary>
        public static string TranslateProcessorType(ushort code)
        {
            return Lookup(code, 1, "Other", "Unknown", "Central Processor", "Math Processor", "DSP Processor", "Video Processor");
        }

        /// <summary>Win32_SCSIController.ProtectionManagement</summary>
        public static string TranslateScsiProtectionManagement(ushort code)
        {
            return Lookup(code, 1, "Other", "Unknown", "Unprotected", "Protected", "Protected through SCC (SCSI-3 Controller Command)",
                "Protected through SCC-2 (SCSI-3 Controller Command)");
        }

        /// <summary>Win32_VideoController.VideoArchitecture</summary>
        public static string TranslateVideoArchitecture(ushort code)
        {
            return code == 160 ? "PC-98" : Lookup(code, 1, "Other", "Unknown", "CGA", "EGA", "VGA", "SVGA", "MDA", "HGC", "MCGA",
                "8514A", "XGA", "Linear Frame Buffer");
        }

        /// <summary>Win32_VideoController.VideoMemoryType</summary>
        public static string TranslateVideoMemoryType(ushort code)
        {
            return Lookup(code, 1, "Other", "Unknown", "VRAM", "DRAM", "SRAM", "WRAM", "EDO RAM", "Burst Synchronous DRAM",
                "Pipelined Burst SRAM", "CDRAM", "3DRAM", "SDRAM", "SGRAM");
        }

        /// <summary>Win32_PointingDevice.DeviceInterface</summary>
        public static string TranslateMouseInterface(ushort code)
        {
            return Lookup(code, new Dictionary<long, string>
            {
                { 1, "Other" }, { 2, "Unknown" }, { 3, "Serial" }, { 4, "PS/2" }, { 5, "Infrared" }, { 6, "HP-HIL" }, { 7, "Bus mouse" },
                { 8, "ADB (Apple Desktop Bus)" }, { 160, "Bus mouse DB-9" }, { 161, "Bus mouse micro-DIN" }, { 162, "USB" }
            });
        }

        /// <summary>Win32_PointingDevice.PointingType</summary>
        public static string TranslateMouseType(ushort code)
        {
            return Lookup(code, 1, "Other", "Unknown", "Mouse", "Track Ball", "Track Point", "Glide Point", "Touch Pad",
                "Touch Screen", "Mouse - Optical Sensor");
        }

        /// <summary>Win32_Battery.BatteryStatus</summary>
        public static string TranslateBatteryStatus(ushort code)
        {
            return Lookup(code, 1, "Other", "Unknown", "Fully Charged", "Low", "Critical", "Charging", "Charging and High",
                "Charging and Low", "Charging and Critical", "Undefined", "Partially Charged");
        }

        /// <summary>Win32_Battery.Chemistry</summary>
        public static string TranslateBatteryChemistry(ushort code)
        {
            return Lookup(code, 1, "Other", "Unknown", "Lead Acid", "Nickel Cadmium", "Nickel Metal Hydride", "Lithium-ion",
                "Zinc air", "Lithium Polymer");
        }
    }
}
