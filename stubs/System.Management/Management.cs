// Management.cs: a stand-in for WMI's System.Management, for running DP5 on Linux (Mono), where WMI does not run.
// It answers only "SELECT * FROM Win32_DiskDrive" and "SELECT * FROM Win32_LogicalDiskToPartition" (any other
// query gives an empty collection), by asking the Windows stand-in libdp5win32.so (KERNEL32) about the disks and
// volumes it serves, so both agree.
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;

namespace System.Management
{
    /// <summary>One WMI object: its properties by name (null for a property it does not have).</summary>
    public class ManagementObject
    {
        internal readonly Dictionary<string, object> properties = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);

        public object this[string propertyName]
        {
            // A null name or a property the object lacks gives null in this stub, unlike
            // System.Management, which throws a ManagementException.
            get { return propertyName != null && properties.TryGetValue(propertyName, out object value) ? value : null; }
        }
    }

    /// <summary>
    /// Unlike the real ManagementObjectCollection, this one can only be enumerated: it has no Count
    /// and is not IDisposable.
    /// </summary>
    public class ManagementObjectCollection : IEnumerable
    {
        private readonly List<ManagementObject> items;

        internal ManagementObjectCollection(List<ManagementObject> items) { this.items = items; }

        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    public class ManagementObjectSearcher : IDisposable
    {
        private readonly string query;

        public ManagementObjectSearcher(string query) { this.query = query ?? string.Empty; }

        /// <summary>
        /// Only the class after FROM is read. A WHERE clause or property list is ignored, so every
        /// row of that class comes back with all its properties, whereas WMI applies the whole WQL
        /// query.
        /// </summary>
        public ManagementObjectCollection Get()
        {
            Match m = Regex.Match(query, @"\bFROM\s+(\w+)", RegexOptions.IgnoreCase);
            string className = m.Success ? m.Groups[1].Value : string.Empty;
            if (className.Equals("Win32_DiskDrive", StringComparison.OrdinalIgnoreCase))
                return new ManagementObjectCollection(Devices.DiskDrives());
            if (className.Equals("Win32_LogicalDiskToPartition", StringComparison.OrdinalIgnoreCase))
                return new ManagementObjectCollection(Devices.LogicalDiskToPartitions());
            return new ManagementObjectCollection(new List<ManagementObject>());
        }

        public void Dispose() { }
    }

    /// <summary>What the Windows stand-in shows of the disks and volumes.</summary>
    internal static class Devices
    {
        [DllImport("KERNEL32", CharSet = CharSet.Unicode, ExactSpelling = true, SetLastError = true)]
        private static extern IntPtr CreateFileW(string name, uint access, uint share, IntPtr security, uint disposition, uint flags, IntPtr template);

        [DllImport("KERNEL32", SetLastError = true)]
        private static extern int ReadFile(IntPtr handle, byte[] buffer, uint count, out uint read, IntPtr overlapped);

        [DllImport("KERNEL32", SetLastError = true)]
        private static extern int SetFilePointerEx(IntPtr handle, long distance, out long newPosition, uint method);

        [DllImport("KERNEL32", SetLastError = true)]
        private static extern int DeviceIoControl(IntPtr handle, uint code, IntPtr input, uint inputSize, byte[] output, uint outputSize, out uint returned, IntPtr overlapped);

        [DllImport("KERNEL32", SetLastError = true)]
        private static extern int CloseHandle(IntPtr handle);

        private const uint GenericRead = 0x80000000, ShareReadWrite = 3, OpenExisting = 3, FileEnd = 2;
        private const uint IoctlVolumeGetVolumeDiskExtents = 0x00560000;
        private static readonly IntPtr InvalidHandle = new IntPtr(-1);

        private static IntPtr Open(string name) => CreateFileW(name, GenericRead, ShareReadWrite, IntPtr.Zero, OpenExisting, 0, IntPtr.Zero);

        /// <summary>Sector 0 of a disk, or null when it cannot be read or holds no partition table (55 AA).</summary>
        private static byte[] ReadMbr(IntPtr handle)
        {
            byte[] sector = new byte[512];
            if (SetFilePointerEx(handle, 0, out long _, 0) == 0 || ReadFile(handle, sector, 512, out uint read, IntPtr.Zero) == 0 || read != 512)
                return null;
            return sector[510] == 0x55 && sector[511] == 0xAA ? sector : null;
        }

        private static byte[] ReadMbr(int disk)
        {
            IntPtr handle = Open(@"\\.\PhysicalDrive" + disk);
            if (handle == InvalidHandle)
                return null;
            try { return ReadMbr(handle); }
            finally { CloseHandle(handle); }
        }

        /// <summary>The used (type not 0) primary entries of an MBR, in table order: start sector and sector count.</summary>
        private static List<KeyValuePair<uint, uint>> UsedEntries(byte[] mbr)
        {
            var entries = new List<KeyValuePair<uint, uint>>();
            for (int i = 0; mbr != null && i < 4; i++)
            {
                int at = 446 + 16 * i;
                if (mbr[at + 4] != 0)
                    entries.Add(new KeyValuePair<uint, uint>(BitConverter.ToUInt32(mbr, at + 8), BitConverter.ToUInt32(mbr, at + 12)));
            }
            return entries;
        }

        private static string DiskFileName(int disk)
        {
            string folder = Environment.GetEnvironmentVariable("DP5_DISKS");
            if (string.IsNullOrEmpty(folder) || !Directory.Exists(folder))
                return null;
            var names = new List<string>();
            foreach (string path in Directory.GetFiles(folder))
                names.Add(Path.GetFileName(path));
            names.Sort(StringComparer.Ordinal);
            return disk < names.Count ? names[disk] : null;
        }

        internal static List<ManagementObject> DiskDrives()
        {
            var rows = new List<ManagementObject>();
            for (int n = 0; ; n++)
            {
                IntPtr handle = Open(@"\\.\PhysicalDrive" + n);
                if (handle == InvalidHandle)
                    break;
                long size = 0;
                byte[] mbr = null;
                if (SetFilePointerEx(handle, 0, out long end, FileEnd) != 0)
                    size = end;
                if (size > 0)
                    mbr = ReadMbr(handle);
                CloseHandle(handle);

                string model = Path.GetFileNameWithoutExtension(DiskFileName(n) ?? ("disk" + n));
                var row = new ManagementObject();
                var p = row.properties;
                p["Index"] = (uint)n;
                p["DeviceID"] = @"\\.\PHYSICALDRIVE" + n;
                p["Name"] = @"\\.\PHYSICALDRIVE" + n;
                p["Model"] = model;
                p["Caption"] = model;
                p["MediaLoaded"] = size > 0;
                p["Partitions"] = (uint)UsedEntries(mbr).Count;
                if (size > 0)
                {
                    // Geometry comes from the size with a fixed 512-byte sector, 255 heads and 63
                    // sectors per track, not from the drive as in WMI; for example, 1,000,000,000
                    // bytes gives 1,953,125 sectors and 121 cylinders.
                    ulong totalSectors = (ulong)size / 512;
                    ulong cylinders = totalSectors / (255 * 63);
                    p["Size"] = (ulong)size;
                    p["BytesPerSector"] = 512u;
                    p["TotalSectors"] = totalSectors;
                    p["SectorsPerTrack"] = 63u;
                    p["TotalHeads"] = 255u;
                    p["TracksPerCylinder"] = 255u;
                    p["TotalCylinders"] = cylinders;
                    p["TotalTracks"] = cylinders * 255;
                    p["Signature"] = mbr != null ? BitConverter.ToUInt32(mbr, 440) : 0u;
                }
                // These values and the ones below are fixed text and numbers, not what WMI reads
                // from the hardware.
                p["MediaType"] = "Fixed hard disk media";
                p["Status"] = "OK";
                p["InterfaceType"] = "IDE";
                p["Manufacturer"] = "(Standard disk drives)";
                p["Description"] = "Disk drive";
                p["CreationClassName"] = "Win32_DiskDrive";
                p["SystemCreationClassName"] = "Win32_ComputerSystem";
                p["SystemName"] = Environment.MachineName;
                p["Availability"] = (ushort)3;
                p["Capabilities"] = new ushort[] { 3, 4 };
                p["ConfigManagerErrorCode"] = 0u;
                p["ConfigManagerUserConfig"] = false;
                p["PNPDeviceID"] = @"IDE\DISK\" + n;
                p["SerialNumber"] = "DP5DISK" + n;
                p["FirmwareRevision"] = "1.0";
                p["SCSIBus"] = 0u;
                p["SCSILogicalUnit"] = (ushort)0;
                p["SCSIPort"] = (ushort)0;
                p["SCSITargetId"] = (ushort)n;
                rows.Add(row);
            }
            return rows;
        }

        /// <summary>One row per volume letter: "Disk #n, Partition #p", where p is the index among the disk's used
        /// primary MBR entries of the entry holding the volume (for a logical drive, its extended partition).</summary>
        internal static List<ManagementObject> LogicalDiskToPartitions()
        {
            var rows = new List<ManagementObject>();
            var tables = new Dictionary<uint, List<KeyValuePair<uint, uint>>>();
            string host = Environment.MachineName;
            for (char letter = 'C'; letter <= 'Z'; letter++)
            {
                IntPtr handle = Open(@"\\.\" + letter + ":");
                // The scan starts at C and stops at the first letter that cannot be opened, so
                // later volumes are left out, whereas WMI lists every logical disk.
                if (handle == InvalidHandle)
                    break;
                byte[] extents = new byte[32];
                int ok = DeviceIoControl(handle, IoctlVolumeGetVolumeDiskExtents, IntPtr.Zero, 0, extents, 32, out uint _, IntPtr.Zero);
                CloseHandle(handle);
                if (ok == 0 || BitConverter.ToUInt32(extents, 0) < 1)
                    continue;
                uint disk = BitConverter.ToUInt32(extents, 8);
                ulong start = BitConverter.ToUInt64(extents, 16);
                ulong length = BitConverter.ToUInt64(extents, 24);

                if (!tables.TryGetValue(disk, out var entries))
                    tables[disk] = entries = UsedEntries(ReadMbr((int)disk));
                ulong sector = start / 512;
                int partition = entries.FindIndex(e => sector >= e.Key && sector < (ulong)e.Key + e.Value);
                if (partition < 0)
                    continue;

                var row = new ManagementObject();
                row.properties["Antecedent"] = string.Format(@"\\{0}\root\cimv2:Win32_DiskPartition.DeviceID=""Disk #{1}, Partition #{2}""", host, disk, partition);
                row.properties["Dependent"] = string.Format(@"\\{0}\root\cimv2:Win32_LogicalDisk.DeviceID=""{1}:""", host, letter);
                row.properties["StartingAddress"] = start;
                row.properties["EndingAddress"] = start + length - 1;
                rows.Add(row);
            }
            return rows;
        }
    }
}
