using System;
using System.Runtime.InteropServices;

namespace DP5Engine
{
  /// <seealso cref="DrivePartition" />
  [CLSCompliant(true), ComVisible(true)]
  public class LogicalDrive : DrivePartition {

    private void InitialiseInstance(string driveLetter, ulong partitionSize, ulong startSector, ulong bootSector, ulong endSector, uint clusterSize, uint sectorSize, [MarshalAs(UnmanagedType.U1)]bool isFatFormatted, [MarshalAs(UnmanagedType.U1)]bool isFat32Formatted, [MarshalAs(UnmanagedType.U1)]bool isNtfsFormatted, AttachedDrive parentAttachedDrive, DrivePartition parentDrivePartition, int logicalDriveNumber) {
        InitialiseInstance(driveLetter, partitionSize, startSector, bootSector, endSector, clusterSize, sectorSize, isFatFormatted, isFat32Formatted, isNtfsFormatted, false, false, false, parentAttachedDrive);
        _parent = parentDrivePartition;
        _logicalDriveNumber = logicalDriveNumber;
    }

    public LogicalDrive() {
        InitialiseInstance(DrivePartition.DefaultDrive, 0, 0, 0, 0, 1, 512, false, false, false, null, null, 0);
    }

    public LogicalDrive(DrivePartition parentDrivePartition, int logicalDriveNumber) {
        InitialiseInstance(DrivePartition.DefaultDrive, 0, 0, 0, 0, 1, 512, false, false, false, null, parentDrivePartition, logicalDriveNumber);
    }

    public LogicalDrive(string driveLetter, ulong partitionSize, ulong startSector, ulong bootSector, ulong endSector, uint clusterSize, uint sectorSize, [MarshalAs(UnmanagedType.U1)]bool isFatFormatted, [MarshalAs(UnmanagedType.U1)]bool isFat32Formatted, [MarshalAs(UnmanagedType.U1)]bool isNtfsFormatted, AttachedDrive parentAttachedDrive, DrivePartition parentDrivePartition, int logicalDriveNumber) {
        InitialiseInstance(driveLetter, partitionSize, startSector, bootSector, endSector, clusterSize, sectorSize, isFatFormatted, isFat32Formatted, isNtfsFormatted, parentAttachedDrive, parentDrivePartition, logicalDriveNumber);
    }
    private DrivePartition _parent;
    private int _logicalDriveNumber;
    public DrivePartition ParentPartition
    {
        get => _parent;
        set => _parent = value;
    }

    public int LogicalDriveNo => _logicalDriveNumber;
  }
}
