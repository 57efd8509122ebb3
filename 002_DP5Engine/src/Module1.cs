/*
 * Low-level disk access shared by the FAT and NTFS scanners: static fields hold the open device
 * handle, the open output stream, the last error text and each file system's geometry, and the
 * helpers read and write through them. readBootSector, ReadFatEntry and mftRecFromFileRef all read
 * the device through readSectors using driveHandle, so a handle from CreateFile must be stored
 * there first. The NTFS helpers build on one another: mftRecFromFileRef maps record bytes to
 * volume sectors with mftSectorOf over the data runs that NtfsScanner.ReadMFT stores, checks the
 * record with applyFixups, and mapFileNameAttr parses $FILE_NAME bodies out of such records. On
 * failure CreateFile, readSectors and fileOpen leave a message for getLastErrorMessage, and on
 * success they clear it.
 */
using System;
using System.Globalization;
using System.IO;
using System.Management;
using System.Runtime.InteropServices;
using std;

namespace DP5Engine
{
    /// <summary>
    /// Chooses the figure GetDiskSpace returns: TotalSpace gives total bytes, and any other value,
    /// Dummy included, gives the bytes free to the caller.
    /// </summary>
    public enum DiskSpaceType
    {
        Dummy = 0,
        TotalSpace = 1,
        FreeSpace = 2
    }

    public enum DiskStyle
    {
        UnknownDiskType = 0,
        BasicDiskMbr = 1,
        BasicDiskGpt = 2,
        DynamicDisk = 3
    }
}

internal partial class Module1
{
    // The C++ runtime's start-up glue: declared only, nothing calls it.
    internal static uint __native_dllmain_reason = uint.MaxValue;
    internal static uint __native_vcclrit_reason = uint.MaxValue;
    internal static bool defaultDomainInitializedPerProcess;
    internal static bool defaultDomainInitializedNative;
    internal static bool defaultDomainEntered;
    internal static bool initializedNativeFromCctor;
    internal static int defaultDomainCount;
    internal enum __enative_startup_state { @__uninitialized, @__initializing, @__initialized }
    internal static __enative_startup_state __native_startup_state;
    internal static unsafe _Fac_node* facetHead;
    internal static unsafe delegate*<void>* onExitBegin;
    internal static unsafe delegate*<void>* onExitEnd;
    internal static uint exitListSize;
    internal static object lockObject;

    internal static bool HasPerProcess() => throw new NotImplementedException();
    internal static bool HasNative() => throw new NotImplementedException();
    internal static void InitializeDefaultDomain() => throw new NotImplementedException();
    internal static void UninitializeDefaultDomain() => throw new NotImplementedException();
    internal static unsafe void InitializeCore(LanguageSupport* target) => throw new NotImplementedException();
    internal static void _app_exit_callback() => throw new NotImplementedException();
    internal static void _exit_callback() => throw new NotImplementedException();
    internal static unsafe int _atexit_m_appdomain(delegate*<void> pf) => throw new NotImplementedException();
    internal static unsafe void FacNodeDestroy(_Fac_node* node) => throw new NotImplementedException();
    internal static object GetLockObject() => throw new NotImplementedException();
    internal static void SetLockObject(object value) => throw new NotImplementedException();
    internal static void DestroyLock() => throw new NotImplementedException();

    // Device and file state shared by the scanners.
    internal static unsafe void* driveHandle;
    /// <summary>
    /// Default sector size until a boot sector supplies the real one; NtfsScanner.ReadBootSector
    /// overwrites it.
    /// </summary>
    internal static uint driveBytesPerSector = 512U;
    /// <summary>
    /// The one C stream fileOpen opens; fileOpen closes the previous one first, so at most one
    /// output file is open at a time.
    /// </summary>
    internal static unsafe _iobuf* openFile;
    /// <summary>
    /// Set to a message when CreateFile, readSectors or fileOpen fails, and cleared by each of them
    /// on success.
    /// </summary>
    internal static unsafe char* lastErrorMessage;

    // The boot sector that readBootSector read last: FatBootSector and NtfsBootSector are filled from it.
    internal static byte[] bootSectorData;

    // FAT volume geometry, set by FatScanner.ReadBootSector.
    internal static uint fatBytesPerSector;
    internal static uint fatSectorsPerCluster;
    internal static uint numClusters;
    internal static uint totalDataSectors;
    internal static uint fFATSec;
    /// <summary>
    /// Picks the entry width in ReadFatEntry: FAT12 uses 1.5 bytes, FAT16 uses 2, and anything else
    /// uses 4 with the low 28 bits kept.
    /// </summary>
    internal static TFileSystem FATType;
    internal static uint fatFirstSector;
    internal static uint fatSizeSectors;

    // The FAT sector ReadFatEntry read last (fFATSec, 0 when none) and the one after it, for 12-bit entries that
    // straddle two sectors.
    private static byte[] fatSectorCache;

    // Characters that may not stand in a short name, and what is shown for the first character of a deleted one.
    internal static char[] invalidNameChars = "\"*+,./:;<=>?[\\]|".ToCharArray();
    internal static unsafe char* deletedChar = (char*)Marshal.StringToHGlobalUni("_");
    internal static unsafe char* multiByteDeletedChar = (char*)Marshal.StringToHGlobalUni("\uFF3F");

    // NTFS volume geometry and the MFT's data runs.
    internal static uint bytesPerSector;
    internal static uint sectorsPerCluster;
    /// <summary>
    /// Bytes in one MFT record; mftRecFromFileRef multiplies a record number by it to get the
    /// record's byte offset in the MFT.
    /// </summary>
    internal static uint lngMFTRecLen;
    internal static uint lngSectorBytes;
    /// <summary>
    /// Sectors per cluster as mftSectorOf uses it; lngClusterBytes splits an MFT byte offset into a
    /// cluster, and lngSectorBytes is the read unit.
    /// </summary>
    internal static uint lngClusterLen;
    internal static uint lngClusterBytes;
    internal static ulong lngCurrCluster;
    internal static ulong lngCurrCount;
    internal static bool blnIsFirstCall;
    /// <summary>
    /// Unpacked runs 24 bytes apart: mftSectorOf reads each run's cluster count at +8 and its
    /// start, relative to the previous run, at +16; NtfsScanner.ReadMFT fills them from the $MFT's
    /// own $DATA.
    /// </summary>
    internal static unsafe DataRunUnpackedType* dataRuns;
    internal static uint dataRunCount;

    [DllImport("MSVCR110", CallingConvention = CallingConvention.Cdecl, SetLastError = true)]
    private static extern unsafe _iobuf* fopen(string fileName, string mode);

    /// <summary>
    /// Returns zero on failure; the three outputs are the bytes available to the caller, the total
    /// bytes and the total free bytes.
    /// </summary>
    [DllImport("KERNEL32", CallingConvention = CallingConvention.StdCall, CharSet = CharSet.Unicode, SetLastError = true)]
    private static extern int GetDiskFreeSpaceExW(string directoryName, out ulong freeBytesAvailable, out ulong totalBytes, out ulong totalFreeBytes);

    /// <summary>
    /// Narrows llVal to the width of the VARIANT type before formatting so the sign comes out
    /// right: VT_I2 (2) with low bits 0xFFFF gives "-1". VT_BSTR (8) reads llVal as a pointer to
    /// UTF-16 text, VT_BOOL (11) gives "True" for any nonzero value, and any other type code
    /// returns null.
    /// </summary>
    internal static unsafe string variant2String(tagVARIANT variant)
    {
        string text = null;
        switch (variant.vt)
        {
            case 2: text = ((short)variant.llVal).ToString(CultureInfo.InvariantCulture); break;
            case 3: text = ((int)variant.llVal).ToString(CultureInfo.InvariantCulture); break;
            case 8: text = variant.llVal != 0 ? new string((char*)(IntPtr)variant.llVal) : null; break;
            case 11: text = ((short)variant.llVal != 0).ToString(); break;
            case 16: text = ((sbyte)variant.llVal).ToString(CultureInfo.InvariantCulture); break;
            case 17: text = ((byte)variant.llVal).ToString(CultureInfo.InvariantCulture); break;
            case 18: text = ((ushort)variant.llVal).ToString(CultureInfo.InvariantCulture); break;
            case 19: text = ((uint)variant.llVal).ToString(CultureInfo.InvariantCulture); break;
            case 20: text = variant.llVal.ToString(CultureInfo.InvariantCulture); break;
            case 21: text = ((ulong)variant.llVal).ToString(CultureInfo.InvariantCulture); break;
        }
        return text;
    }

    /// <summary>
    /// Flags 0x1200 are FORMAT_MESSAGE_FROM_SYSTEM with IGNORE_INSERTS, and the buffer holds up to
    /// 512 chars; TrimEnd drops the trailing line break of system text, and a zero length gives
    /// "Error {code}" instead.
    /// </summary>
    internal static unsafe string getWin32ErrorMessage(uint errorCode)
    {
        char* buffer = stackalloc char[512];
        uint length = Module1.FormatMessage(0x1200U, null, errorCode, 0U, buffer, 512U, null);
        return length != 0U ? new string(buffer, 0, (int)length).TrimEnd() : string.Format(CultureInfo.InvariantCulture, "Error {0}", errorCode);
    }

    /// <summary>
    /// Asks for read/write (0xC0000000) or read-only (0x80000000) access, shares both read and
    /// write (3) and opens an existing device (3); -1 is INVALID_HANDLE_VALUE. The caller owns the
    /// handle, as RunScan shows by closing it with closeDevice.
    /// </summary>
    internal static unsafe void* CreateFile(string deviceName, bool writeAccess)
    {
        void* handle;
        fixed (char* name = deviceName)
        {
            handle = Module1.CreateFileW(name, writeAccess ? 0xC0000000U : 0x80000000U, 3U, null, 3U, 0U, null);
        }
        if (handle == (void*)-1)
        {
            string message = string.Format(CultureInfo.InvariantCulture, "Unable to open {0}: {1}", deviceName, Module1.getWin32ErrorMessage(Module1.GetLastError()));
            Module1.setLastErrorMessage(message);
            throw new DP5Engine.LowLevelDeviceOpenException(message);
        }
        Module1.setLastErrorMessage(null);
        return handle;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool readSectors(void* devHandle, uint sectorBytes, ulong sector, uint sectorCount, byte* buffer)
    {
        // Seeks to sector * sectorBytes as a byte offset (sector 63 at 512 bytes is offset 32256)
        // and counts a short read as a failure. The && chain stops early, so a null handle or
        // buffer fails without touching the device.
        uint bytesRead = 0U;
        uint byteCount = sectorCount * sectorBytes;
        _LARGE_INTEGER position = new _LARGE_INTEGER { QuadPart = (long)(sector * sectorBytes) };
        bool result = devHandle != null && buffer != null && Module1.SetFilePointerEx(devHandle, position, null, 0U) != 0 && Module1.ReadFile(devHandle, buffer, byteCount, &bytesRead, null) != 0 && bytesRead == byteCount;
        Module1.setLastErrorMessage(result ? null : string.Format(CultureInfo.InvariantCulture, "Unable to read {0} sectors at sector {1}: {2}", sectorCount, sector, Module1.getWin32ErrorMessage(Module1.GetLastError())));
        return result;
    }

    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool readBootSector(void* devHandle, uint sectorBytes, ulong sector, [MarshalAs(UnmanagedType.U1)] bool isNtfs)
    {
        // A zero sector size falls back to 512. A failed read throws, while a wrong signature only
        // returns false. Byte 510 must be 0x55 and byte 511 must be 0xAA, and for NTFS the OEM ID
        // in bytes 3 to 10 must also match. On a mismatch bootSectorData is nulled so the boot
        // sector classes cannot parse stale data.
        if (sectorBytes == 0U)
        {
            sectorBytes = 512U;
        }
        byte[] data = new byte[sectorBytes];
        bool result;
        fixed (byte* buffer = data)
        {
            result = Module1.readSectors(devHandle, sectorBytes, sector, 1U, buffer);
        }
        if (!result)
        {
            throw new DP5Engine.LowLevelSectorReadException(Module1.getLastErrorMessage());
        }
        result = data[510] == 0x55 && data[511] == 0xAA && (!isNtfs || System.Text.Encoding.ASCII.GetString(data, 3, 8) == "NTFS    ");
        Module1.bootSectorData = result ? data : null;
        return result;
    }

    /// <summary>
    /// Each Win32_LogicalDiskToPartition row links a partition (Antecedent) to a drive (Dependent)
    /// with its byte range; the method returns null rather than an empty array when WMI reports
    /// none.
    /// </summary>
    internal static DP5Engine.PartitionDriveMap[] collectPartitionDriveMappings()
    {
        System.Collections.Generic.List<DP5Engine.PartitionDriveMap> maps = new System.Collections.Generic.List<DP5Engine.PartitionDriveMap>();
        using (ManagementObjectSearcher searcher = new ManagementObjectSearcher("SELECT * FROM Win32_LogicalDiskToPartition"))
        {
            foreach (ManagementObject mapping in searcher.Get())
            {
                maps.Add(new DP5Engine.PartitionDriveMap((string)mapping["Antecedent"], (string)mapping["Dependent"], Convert.ToUInt64(mapping["StartingAddress"]), Convert.ToUInt64(mapping["EndingAddress"])));
            }
        }
        return maps.Count > 0 ? maps.ToArray() : null;
    }

    /// <summary>
    /// GetFullPath resolves a relative path against the current directory; the result is 0 when the
    /// call fails.
    /// </summary>
    internal static ulong GetDiskSpace(DP5Engine.DiskSpaceType spaceType, string path)
    {
        // The file system that holds the folder, which need not be the one at the root of its path
        ulong free, total, totalFree;
        if (Module1.GetDiskFreeSpaceExW(Path.GetFullPath(path), out free, out total, out totalFree) == 0)
        {
            return 0UL;
        }
        return spaceType == DP5Engine.DiskSpaceType.TotalSpace ? total : free;
    }

    /// <summary>
    /// "wb" truncates an existing file, and both modes are binary so bytes pass through unchanged;
    /// a failure throws LowLevelFileOpenException after storing the message.
    /// </summary>
    internal static unsafe void fileOpen(string fileName, [MarshalAs(UnmanagedType.U1)] bool forReading)
    {
        Module1.fileClose();
        fileName = fileName.Replace('\\', Path.DirectorySeparatorChar);
        Module1.openFile = Module1.fopen(fileName, forReading ? "rb" : "wb");
        if (Module1.openFile == null)
        {
            string message = string.Format(CultureInfo.InvariantCulture, "Unable to open {0}: {1}", fileName, Module1.errnoMessage(Marshal.GetLastWin32Error()));
            Module1.setLastErrorMessage(message);
            throw new DP5Engine.LowLevelFileOpenException(message);
        }
        Module1.setLastErrorMessage(null);
    }

    // The FAT entry of a cluster in FAT copy 0 or 1; 0 when its sector cannot be read.
    internal static unsafe uint ReadFatEntry(uint cluster, int fatCopy)
    {
        // Byte offset of the entry: for cluster 5 it is 5 + 2 = 7 on FAT12, 10 on FAT16 and 20 on
        // FAT32. The sector then adds the chosen FAT copy's start.
        uint offset = Module1.FATType == TFileSystem.FAS_FAT12 ? cluster + cluster / 2U : cluster * (Module1.FATType == TFileSystem.FAS_FAT16 ? 2U : 4U);
        uint sector = Module1.fatFirstSector + (uint)fatCopy * Module1.fatSizeSectors + offset / Module1.fatBytesPerSector;
        if (Module1.fFATSec != sector)
        {
            // Cleared before the read, so a failed read does not leave the cache marked as holding
            // this sector.
            Module1.fFATSec = 0U;
            // Two sectors are read so a 4-byte read starting near the end of the first, and a
            // 12-bit entry split across sectors, stay inside the buffer.
            Module1.fatSectorCache = new byte[2U * Module1.fatBytesPerSector];
            fixed (byte* buffer = Module1.fatSectorCache)
            {
                if (!Module1.readSectors(Module1.driveHandle, Module1.fatBytesPerSector, sector, 2U, buffer))
                {
                    return 0U;
                }
            }
            Module1.fFATSec = sector;
        }
        uint value = BitConverter.ToUInt32(Module1.fatSectorCache, (int)(offset % Module1.fatBytesPerSector));
        switch (Module1.FATType)
        {
            case TFileSystem.FAS_FAT12:
                // An odd cluster's entry is the high 12 bits of its two bytes: cluster 5 reads
                // bytes 7 and 8 and shifts right by 4, while cluster 4 at bytes 6 and 7 keeps the
                // low 12.
                return ((cluster & 1U) != 0U ? value >> 4 : value) & 0xFFFU;
            case TFileSystem.FAS_FAT16:
                return value & 0xFFFFU;
            default:
                return value & 0x0FFFFFFFU;
        }
    }

    // The MFT record of a file reference, read through the MFT's data runs, its fix-ups applied; null when it cannot
    // be read or is not a FILE record. The caller frees it.
    internal static unsafe MFTFileRecGenericType* mftRecFromFileRef(ulong fileRef)
    {
        // Record 6 with 1024-byte records starts at MFT byte 6144. It is read in chunks of at most
        // one cluster, each mapped by mftSectorOf on its own, because neighbouring clusters may
        // lie in different runs. A sector of 0 means past the runs, and on any failure the buffer
        // is freed here.
        ulong offset = Module1.extractFileRecordNo(fileRef) * Module1.lngMFTRecLen;
        uint chunk = Math.Min(Module1.lngMFTRecLen, Module1.lngClusterBytes);
        byte* rec = (byte*)Module1.malloc(Module1.lngMFTRecLen);
        bool ok = true;
        for (uint done = 0U; ok && done < Module1.lngMFTRecLen; done += chunk)
        {
            ulong sector = Module1.mftSectorOf(offset + done);
            ok = sector != 0UL && Module1.readSectors(Module1.driveHandle, Module1.lngSectorBytes, sector, chunk / Module1.lngSectorBytes, rec + done);
        }
        if (ok && Module1.applyFixups(rec, Module1.lngMFTRecLen, 0x454C4946U))
        {
            return (MFTFileRecGenericType*)rec;
        }
        Module1.free(rec);
        return null;
    }

    // The volume sector that holds this byte of the MFT, found through its data runs; 0 past their end.
    internal static unsafe ulong mftSectorOf(ulong byteOffset)
    {
        // Run starts are relative, so lcn accumulates them until vcn falls inside a run. Runs (100
        // clusters, +4000) and (50, +200) put VCN 120 at cluster 4200 + 20, and the byte's sector
        // within that cluster is added.
        ulong vcn = byteOffset / Module1.lngClusterBytes;
        ulong lcn = 0UL;
        byte* run = (byte*)Module1.dataRuns;
        for (uint i = 0U; i < Module1.dataRunCount; i++, run += 24)
        {
            lcn += (ulong)*(long*)(run + 16);
            if (vcn < (ulong)*(long*)(run + 8))
            {
                return (lcn + vcn) * Module1.lngClusterLen + byteOffset % Module1.lngClusterBytes / Module1.lngSectorBytes;
            }
            vcn -= (ulong)*(long*)(run + 8);
        }
        return 0UL;
    }

    // Checks the magic of a multi-sector record (FILE, INDX) and puts back the last two bytes of each 512-byte stride
    // from its update sequence array; false when the magic differs or a stride does not end in the sequence number.
    [return: MarshalAs(UnmanagedType.U1)]
    internal static unsafe bool applyFixups(byte* record, uint length, uint magic)
    {
        // The USA offset is at +4 and its count at +6; the count includes the sequence number, so
        // a 1024-byte record has count 3. Strides ending at bytes 510 and 1022 must hold usa[0]
        // and get usa[1] and usa[2] back. The bounds test keeps both the strides and the array
        // inside length.
        ushort* usa = (ushort*)(record + *(ushort*)(record + 4));
        uint count = *(ushort*)(record + 6);
        if (*(uint*)record != magic || count == 0U || (count - 1U) * 512U > length || *(ushort*)(record + 4) + count * 2U > length)
        {
            return false;
        }
        for (uint i = 1U; i < count; i++)
        {
            ushort* strideEnd = (ushort*)(record + i * 512U - 2U);
            if (*strideEnd != usa[0])
            {
                return false;
            }
            *strideEnd = usa[i];
        }
        return true;
    }

    // A $FILE_NAME attribute's body at *runningIdx (after its resident attribute header when withHeader; the header is
    // not kept), *runningIdx moved past the body. Free it with deallocFileNameAttr.
    internal static unsafe FileNameAttrType* mapFileNameAttr(byte* dataBuff, uint* runningIdx, [MarshalAs(UnmanagedType.U1)] bool withHeader)
    {
        // Offset 20 of a resident attribute header holds the offset of its content, so this moves
        // the index from the header to the body.
        if (withHeader)
        {
            *runningIdx += *(ushort*)(dataBuff + *runningIdx + 20);
        }
        // The 96-byte block is zeroed, then filled with the 66 fixed bytes of $FILE_NAME up to the
        // name; the name itself, NameLength characters long, comes from getAnyNameString.
        FileNameAttrType* attr = (FileNameAttrType*)Module1.malloc(96U);
        Module1.memset(attr, 0, 96U);
        Module1.memcpy(&attr->ParentRef, dataBuff + *runningIdx, 66U);
        *runningIdx += 66U;
        attr->FileName = Module1.getAnyNameString(dataBuff, runningIdx, attr->NameLength);
        return attr;
    }
}

internal class ThisModule
{
}
