/*
 * Describes a logical drive held inside a partition and reuses all partition fields from
 * DrivePartition. It adds a link back to its containing partition and a number.
 * AttachedDrive.ScanSystemDrives fills in each one's drive letter, adds it to its extended
 * partition and adds its PartitionSize to the drive's total.
 */
using System;
using System.Runtime.InteropServices;

namespace DP5Engine
{
  /// <seealso cref="DrivePartition" />
  [CLSCompliant(true), ComVisible(true)]
  public class LogicalDrive : DrivePartition {

    /// <summary>
    /// Delegates the shared fields to the base overload, passing false for its three extra flags,
    /// then stores the two fields only this class has. Every constructor goes through here.
    /// </summary>
    private void InitialiseInstance(string driveLetter, ulong partitionSize, ulong startSector, ulong bootSector, ulong endSector, uint sectorsPerCluster, uint sectorSize, [MarshalAs(UnmanagedType.U1)]bool isFatFormatted, [MarshalAs(UnmanagedType.U1)]bool isFat32Formatted, [MarshalAs(UnmanagedType.U1)]bool isNtfsFormatted, AttachedDrive parentAttachedDrive, DrivePartition parentDrivePartition, int logicalDriveNumber) {
        InitialiseInstance(driveLetter, partitionSize, startSector, bootSector, endSector, sectorsPerCluster, sectorSize, isFatFormatted, isFat32Formatted, isNtfsFormatted, false, false, false, parentAttachedDrive);
        _parentPartition = parentDrivePartition;
        _logicalDriveNumber = logicalDriveNumber;
    }

    /// <summary>
    /// Leaves both parents null and the number at 0, so ParentPartition must be assigned afterwards
    /// if a caller needs it.
    /// </summary>
    public LogicalDrive() {
        InitialiseInstance(DefaultDrive, DefaultSize, DefaultStartSector, DefaultBootSector, DefaultEndSector, DefaultSectorsPerCluster, DefaultSectorSize, DefaultFormattedFAT, DefaultFormattedFAT32, DefaultFormattedNTFS, null, null, 0);
    }

    public LogicalDrive(DrivePartition parentDrivePartition, int logicalDriveNumber) {
        InitialiseInstance(DefaultDrive, DefaultSize, DefaultStartSector, DefaultBootSector, DefaultEndSector, DefaultSectorsPerCluster, DefaultSectorSize, DefaultFormattedFAT, DefaultFormattedFAT32, DefaultFormattedNTFS, null, parentDrivePartition, logicalDriveNumber);
    }

    public LogicalDrive(string driveLetter, ulong partitionSize, ulong startSector, ulong bootSector, ulong endSector, uint sectorsPerCluster, uint sectorSize, [MarshalAs(UnmanagedType.U1)]bool isFatFormatted, [MarshalAs(UnmanagedType.U1)]bool isFat32Formatted, [MarshalAs(UnmanagedType.U1)]bool isNtfsFormatted, AttachedDrive parentAttachedDrive, DrivePartition parentDrivePartition, int logicalDriveNumber) {
        InitialiseInstance(driveLetter, partitionSize, startSector, bootSector, endSector, sectorsPerCluster, sectorSize, isFatFormatted, isFat32Formatted, isNtfsFormatted, parentAttachedDrive, parentDrivePartition, logicalDriveNumber);
    }
    /// <summary>
    /// Only the constructors set this number, so it stays fixed for the life of the instance.
    /// </summary>
    private DrivePartition _parentPartition;
    private int _logicalDriveNumber;
    public DrivePartition ParentPartition
    {
        get => _parentPartition;
        set => _parentPartition = value;
    }

    /// <summary>
    /// Read-only, because no setter exists for the number.
    /// </summary>
    public int LogicalDriveNo => _logicalDriveNumber;
  }
}
