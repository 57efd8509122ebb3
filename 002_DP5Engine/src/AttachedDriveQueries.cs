/*
 * Builds the program's view of physical disks. WMI's Win32_DiskDrive supplies one AttachedDrive
 * per disk, then raw sectors read through Module1 give the MBR primary partitions and the chain of
 * extended boot records that holds logical drives. ReadPartitionRecord decodes each 16-byte table
 * slot, and Module1's SystemId tests classify it. Every raw read goes through ReadDriveSector,
 * which turns a failed read into LowLevelSectorReadException. Every opened device handle is closed
 * in a finally block by Module1.closeDevice. Empty results come back as null rather than as empty
 * arrays.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Management;

namespace DP5Engine
{
  public partial class AttachedDrive {

    /// <summary>
    /// Sets the fields every AttachedDrive needs before the remaining WMI properties are copied in
    /// by GetDriveList.
    /// </summary>
    private void InitialiseInstance(string model, string volume, DiskStyle style, ulong size, uint signature, uint partitions) {
        ModelName = model;
        VolumeName = volume;
        diskType = style;
        driveSize = size;
        diskSignature = signature;
        PartitionCount = partitions;
        // GetDriveList replaces this 512 straight after with the BytesPerSector value that WMI
        // reports.
        bytesPerSector = 512;
        installDate = default(DateTime);
    }

    // The physical drives that WMI's Win32_DiskDrive lists, or null when there are none.
    private static AttachedDrive[] GetDriveList() {
        List<AttachedDrive> drives = new List<AttachedDrive>();
        // Each disk that WMI returns becomes one AttachedDrive, and the searcher is disposed when
        // the loop ends.
        using (ManagementObjectSearcher searcher = new ManagementObjectSearcher("SELECT * FROM Win32_DiskDrive")) {
            foreach (ManagementObject disk in searcher.Get()) {
                AttachedDrive drive = new AttachedDrive();
                // The volume name starts empty and the style unknown; GetPartitionList sets
                // DiskType later from the MBR. Convert turns a missing (null) WMI property into 0
                // or false, and string casts leave null, so absent properties do not throw here.
                drive.InitialiseInstance((string)disk["Model"], String.Empty, DiskStyle.UnknownDiskType, Convert.ToUInt64(disk["Size"]), Convert.ToUInt32(disk["Signature"]), Convert.ToUInt32(disk["Partitions"]));
                drive.availability = Convert.ToUInt16(disk["Availability"]);
                drive.BytesPerSector = Convert.ToUInt32(disk["BytesPerSector"]);
                // Capability lists are copied only when WMI returns a ushort array. When the list
                // is missing, the drive's capabilities stay empty.
                if (disk["Capabilities"] is ushort[] codes) {
                    foreach (ushort code in codes) { drive.AddCapability(code); }
                }
                drive.caption = (string)disk["Caption"];
                drive.compressionMethod = (string)disk["CompressionMethod"];
                drive.configManagerErrorCode = Convert.ToUInt32(disk["ConfigManagerErrorCode"]);
                drive.configManagerUserConfig = Convert.ToBoolean(disk["ConfigManagerUserConfig"]);
                drive.creationClassName = (string)disk["CreationClassName"];
                drive.defaultBlockSize = Convert.ToUInt64(disk["DefaultBlockSize"]);
                drive.description = (string)disk["Description"];
                drive.deviceID = (string)disk["DeviceID"];
                drive.errorCleared = Convert.ToBoolean(disk["ErrorCleared"]);
                drive.errorDescription = (string)disk["ErrorDescription"];
                drive.errorMethodology = (string)disk["ErrorMethodology"];
                drive.firmwareRevision = (string)disk["FirmwareRevision"];
                drive.index = Convert.ToUInt32(disk["Index"]);
                drive.interfaceType = (string)disk["InterfaceType"];
                drive.lastErrorCode = Convert.ToUInt32(disk["LastErrorCode"]);
                drive.manufacturer = (string)disk["Manufacturer"];
                drive.maxBlockSize = Convert.ToUInt64(disk["MaxBlockSize"]);
                drive.maxMediaSize = Convert.ToUInt64(disk["MaxMediaSize"]);
                drive.mediaLoaded = Convert.ToBoolean(disk["MediaLoaded"]);
                drive.mediaType = (string)disk["MediaType"];
                drive.minBlockSize = Convert.ToUInt64(disk["MinBlockSize"]);
                drive.name = (string)disk["Name"];
                drive.needsCleaning = Convert.ToBoolean(disk["NeedsCleaning"]);
                drive.numberOfMediaSupported = Convert.ToUInt32(disk["NumberOfMediaSupported"]);
                drive.pnpDeviceID = (string)disk["PNPDeviceID"];
                if (disk["PowerManagementCapabilities"] is ushort[] powerCodes) {
                    foreach (ushort code in powerCodes) { drive.AddPowerManagementCapability(code); }
                }
                drive.powerManagementSupported = Convert.ToBoolean(disk["PowerManagementSupported"]);
                drive.scsiBus = Convert.ToUInt32(disk["SCSIBus"]);
                drive.scsiLogicalUnit = Convert.ToUInt16(disk["SCSILogicalUnit"]);
                drive.scsiPort = Convert.ToUInt16(disk["SCSIPort"]);
                drive.scsiTargetId = Convert.ToUInt16(disk["SCSITargetId"]);
                drive.sectorsPerTrack = Convert.ToUInt32(disk["SectorsPerTrack"]);
                drive.serialNumber = (string)disk["SerialNumber"];
                drive.status = (string)disk["Status"];
                drive.statusInfo = Convert.ToUInt16(disk["StatusInfo"]);
                drive.systemCreationClassName = (string)disk["SystemCreationClassName"];
                drive.systemName = (string)disk["SystemName"];
                drive.totalCylinders = Convert.ToUInt64(disk["TotalCylinders"]);
                drive.totalHeads = Convert.ToUInt32(disk["TotalHeads"]);
                drive.totalSectors = Convert.ToUInt64(disk["TotalSectors"]);
                drive.totalTracks = Convert.ToUInt64(disk["TotalTracks"]);
                drive.tracksPerCylinder = Convert.ToUInt32(disk["TracksPerCylinder"]);
                // validDrive simply mirrors mediaLoaded, so a drive with no media is also marked
                // invalid.
                drive.validDrive = drive.mediaLoaded;
                drives.Add(drive);
            }
        }
        // Callers must test for null: when WMI lists no disks, the result is null, never an empty
        // array.
        return drives.Count > 0 ? drives.ToArray() : null;
    }

    // Maps the partition record at the given offset of a sector already read into a FPartRecType.
    private static unsafe void ReadPartitionRecord(byte* sector, int offset, FPartRecType* record) {
        // Each slot is laid out as follows: boot flag at byte 0, start CHS at 1 to 3, type at 4,
        // end CHS at 5 to 7, then two 32-bit counts at 8 and 12, read in the machine's byte order.
        byte* raw = sector + offset;
        record->BootIndicator = raw[0];
        record->StartHead = raw[1];
        // The second and third CHS bytes are unpacked together because the cylinder's top two bits
        // live in the sector byte.
        Module1.calcSectorAndCylinder(raw[2], raw[3], &record->StartSector, &record->StartCylinder);
        record->SystemId = raw[4];
        record->EndHead = raw[5];
        Module1.calcSectorAndCylinder(raw[6], raw[7], &record->EndSector, &record->EndCylinder);
        record->RelativeSector = *(uint*)(raw + 8);
        record->TotalSectors = *(uint*)(raw + 12);
    }

    /// <summary>
    /// Reads exactly one sector of drive.BytesPerSector bytes at the given sector number, so the
    /// buffer must hold that many bytes. A failed read throws with Module1's last error text, which
    /// may be empty.
    /// </summary>
    private static unsafe void ReadDriveSector(void* handle, AttachedDrive drive, ulong sector, byte* buffer) {
        if (!Module1.readSectors(handle, drive.BytesPerSector, sector, 1U, buffer)) {
            throw new LowLevelSectorReadException(Module1.getLastErrorMessage());
        }
    }

    /// <summary>
    /// Only FAT and NTFS types have their boot sector read for the cluster size. Every other type,
    /// extended partitions included, gets 0 without a disk read.
    /// </summary>
    private static unsafe uint SectorsPerClusterOf(void* handle, AttachedDrive drive, FPartRecType* record, ulong startSector) {
        return (Module1.isFATPartition(record) || Module1.isNTFSPartition(record)) ? Module1.findPartitionSectorsPerCluster(handle, drive.BytesPerSector, startSector) : 0U;
    }

    // The used primary partitions of the drive's MBR, in table order, or null for a drive with no media.
    private static unsafe DrivePartition[] GetPartitionList(AttachedDrive drive) {
        // A drive with no media has no MBR to read, so null is returned before any device is
        // opened.
        if (!drive.MediaLoaded) { return null; }
        List<DrivePartition> partitions = new List<DrivePartition>();
        // The disk is opened by its WMI Index; for example, index 1 opens \\.\PhysicalDrive1.
        void* handle = Module1.CreateFile(string.Format(CultureInfo.InvariantCulture, @"\\.\PhysicalDrive{0}", drive.Index), false);
        try {
            // One sector on the stack holds the MBR. Its size is the WMI BytesPerSector, so a disk
            // with 4096-byte sectors reads 4096 bytes.
            byte* mbr = stackalloc byte[(int)drive.BytesPerSector];
            ReadDriveSector(handle, drive, 0UL, mbr);
            // The signature comes from the raw sector, and DiskType is reset to plain MBR before
            // the table is scanned, so WMI-derived values are replaced here.
            drive.DiskSignature = Module1.extractDiskSignature(mbr);
            drive.DiskType = DiskStyle.BasicDiskMbr;
            FPartRecType record;
            // The four primary slots start at byte 446 and are 16 bytes apart: 446, 462, 478 and
            // 494.
            for (int entry = 0; entry < 4; entry++) {
                ReadPartitionRecord(mbr, 446 + entry * 16, &record);
                // isPartitionEntryUsed ignores SystemId and the boot flag, so a slot whose
                // geometry and counts are all zero is skipped whatever its type byte holds.
                if (!Module1.isPartitionEntryUsed(&record)) { continue; }
                // A dynamic or GPT slot changes the whole disk's DiskType. When several slots
                // match, the last one scanned wins.
                if (Module1.isDynamicPartition(&record)) { drive.DiskType = DiskStyle.DynamicDisk; }
                else if (Module1.isGPTPartition(&record)) { drive.DiskType = DiskStyle.BasicDiskGpt; }
                // Size and end sector come from the table. Example: RelativeSector 2048 and
                // TotalSectors 204800 on 512-byte sectors give 104,857,600 bytes and an end sector
                // of 206847.
                ulong start = record.RelativeSector;
                DrivePartition partition = new DrivePartition(null, (ulong)record.TotalSectors * drive.BytesPerSector, start, start, start + record.TotalSectors - 1UL,
                    SectorsPerClusterOf(handle, drive, &record, start), drive.BytesPerSector, Module1.isFATPartition(&record), Module1.isFAT32Partition(&record), Module1.isNTFSPartition(&record),
                    Module1.isDynamicPartition(&record), Module1.isGPTPartition(&record), Module1.isExtendedPartition(&record), drive);
                // Partition numbers count only used slots, so used slots 0 and 2 become partitions
                // 0 and 1.
                partition.PartitionNo = partitions.Count;
                partitions.Add(partition);
            }
        } finally {
            // closeDevice throws if the handle cannot be closed, and an exception thrown here
            // replaces any exception already leaving the try block.
            Module1.closeDevice(&handle);
        }
        // Null means no slot in the table was used.
        return partitions.Count > 0 ? partitions.ToArray() : null;
    }

    // The logical drives in the extended partition's chain of extended boot records, or null when there are none.
    private static unsafe LogicalDrive[] GetLogicalDriveList(AttachedDrive drive, DrivePartition extended) {
        List<LogicalDrive> logicalDrives = new List<LogicalDrive>();
        void* handle = Module1.CreateFile(string.Format(CultureInfo.InvariantCulture, @"\\.\PhysicalDrive{0}", drive.Index), false);
        try {
            byte* ebr = stackalloc byte[(int)drive.BytesPerSector];
            FPartRecType record;
            // Each extended boot record holds the logical drive's slot at byte 446, relative to
            // that record's own sector. Its link slot at 462 is relative to the extended
            // partition's start.
            ulong ebrSector = extended.StartSector;
            // Each record sector visited is remembered, so a chain that points back to an earlier
            // record ends the walk instead of looping.
            HashSet<ulong> visited = new HashSet<ulong>();
            while (visited.Add(ebrSector)) {
                ReadDriveSector(handle, drive, ebrSector, ebr);
                ReadPartitionRecord(ebr, 446, &record);
                // An unused first slot adds no drive, but the link slot is still followed.
                if (Module1.isPartitionEntryUsed(&record)) {
                    // Example: an extended partition at sector 1,000,000 whose first record has
                    // RelativeSector 63 and TotalSectors 500,000 yields a logical drive from
                    // 1,000,063 to 1,500,062.
                    ulong start = ebrSector + record.RelativeSector;
                    // The number passed is the count before adding, so logical drives are numbered
                    // 0, 1, 2 in chain order.
                    logicalDrives.Add(new LogicalDrive(null, (ulong)record.TotalSectors * drive.BytesPerSector, start, start, start + record.TotalSectors - 1UL,
                        SectorsPerClusterOf(handle, drive, &record, start), drive.BytesPerSector, Module1.isFATPartition(&record), Module1.isFAT32Partition(&record), Module1.isNTFSPartition(&record),
                        drive, extended, logicalDrives.Count));
                }
                // The walk stops when the link slot is not an extended type or its relative sector
                // is 0. Otherwise, for example, a link of 500,063 moves to sector 1,500,063 for
                // the extended partition above.
                ReadPartitionRecord(ebr, 462, &record);
                if (!Module1.isExtendedPartition(&record) || record.RelativeSector == 0U) { break; }
                ebrSector = extended.StartSector + record.RelativeSector;
            }
        } finally {
            Module1.closeDevice(&handle);
        }
        // Null when no record in the chain held a used first slot.
        return logicalDrives.Count > 0 ? logicalDrives.ToArray() : null;
    }
  }
}
