using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace DP5Engine
{
  /// <summary>
  /// A partition on an attached Drive.
  /// </summary>
  public class DrivePartition
  {
    #region Private variables

    /// <summary>
    /// Current drive letter.
    /// </summary>
    string _driveLetter;
    /// <summary>
    /// Partition size.
    /// </summary>
    ulong _partitionSize;
    /// <summary>
    /// First sector on disk.
    /// </summary>
    ulong _startSector;
    /// <summary>
    /// First sector lsn on disk.
    /// </summary>
    ulong _bootSector;
    /// <summary>
    /// Last sector lsn on disk.
    /// </summary>
    ulong _endSector;
    /// <summary>
    /// Sectors per cluster.
    /// </summary>
    uint _sectorsPerCluster;
    /// <summary>
    /// Bytes per sector.
    /// </summary>
    uint _sectorSize;
    /// <summary>
    /// True if the partition is formatted as FAT.
    /// </summary>
    bool _formattedFAT;
    /// <summary>
    /// True if the partition is formatted as FAT32.
    /// </summary>
    bool _formattedFAT32;
    /// <summary>
    /// True if the partition is formatted as NTFS.
    /// </summary>
    bool _formattedNTFS;
    /// <summary>
    /// True if MBR disk type is dynamic
    /// </summary>
    bool _dynamic;
    /// <summary>
    /// True if GPT partition type
    /// </summary>
    bool _gpt;
    /// <summary>
    ///  True if extended partition
    /// </summary>
    bool _extended;
    AttachedDrive _parentDrive;
    int _partitionNo;
    /// <summary>
    /// Qty Logical drives
    /// </summary>
    uint _logicalDriveCount;
    /// <summary>
    /// List of logical drives of an extended partition
    /// </summary>
    private ArrayList _logicalDriveList;

    #endregion

    #region Static Initializations

    protected static string DefaultDrive;
    protected static ulong DefaultSize;
    protected static ulong DefaultStartSector;
    protected static ulong DefaultBootSector;
    protected static ulong DefaultEndSector;
    protected static uint DefaultSectorsPerCluster;
    protected static uint DefaultSectorSize;
    protected static bool DefaultFormattedFAT;
    protected static bool DefaultFormattedFAT32;
    protected static bool DefaultFormattedNTFS;

    static DrivePartition()
    {
      DefaultFormattedNTFS = false;
      DefaultFormattedFAT32 = false;
      DefaultFormattedFAT = false;
      DefaultSectorSize = 512;
      DefaultSectorsPerCluster = 1;
      DefaultEndSector = 0;
      DefaultBootSector = 0;
      DefaultStartSector = 0;
      DefaultSize = 0;
      DefaultDrive = "C";
    }

    #endregion
    #region Constructors


    protected void InitialiseInstance(string driveLetter, ulong partitionSize, ulong startSector,
      ulong bootSector, ulong endSector, uint sectorsPerCluster, uint sectorSize, [MarshalAs(UnmanagedType.U1)] bool isFatFormat,
      [MarshalAs(UnmanagedType.U1)] bool isFat32Format, [MarshalAs(UnmanagedType.U1)] bool isNtfsFormat, [MarshalAs(UnmanagedType.U1)] bool isDynamicDisk,
      [MarshalAs(UnmanagedType.U1)] bool isGptDisk, [MarshalAs(UnmanagedType.U1)] bool isExtended, AttachedDrive parentDrive)
    {
      DriveLetter = driveLetter;
      PartitionSize = partitionSize;
      StartSector = startSector;
      BootSector = bootSector;
      EndSector = endSector;
      SectorsPerCluster = sectorsPerCluster;
      SectorSize = sectorSize;
      FormattedAsFat = isFatFormat;
      FormattedAsFat32 = isFat32Format;
      FormattedAsNtfs = isNtfsFormat;
      DynamicDisk = isDynamicDisk;
      GptDisk = isGptDisk;
      ExtendedPartition = isExtended;
      ParentDrive = parentDrive;
      PartitionNo = 0;
      _logicalDriveCount = 0;
    }

    public DrivePartition()
    {
      InitialiseInstance(DefaultDrive, DefaultSize, DefaultStartSector, DefaultBootSector, DefaultEndSector,
            DefaultSectorsPerCluster, DefaultSectorSize, DefaultFormattedFAT, DefaultFormattedFAT32, DefaultFormattedNTFS,
            false, false, false, null);
    }

    /// <summary>
    /// Constructor
    /// </summary>
    public DrivePartition(string driveLetter,
      ulong partitionSize,
      ulong startSector, ulong bootSector, ulong endSector,
      uint sectorsPerCluster, uint sectorSize,
      [MarshalAs(UnmanagedType.U1)] bool isFatFormat,
      [MarshalAs(UnmanagedType.U1)] bool isFat32Format,
      [MarshalAs(UnmanagedType.U1)] bool isNtfsFormat,
      [MarshalAs(UnmanagedType.U1)] bool isDynamicDisk,
      [MarshalAs(UnmanagedType.U1)] bool isGptDisk,
      [MarshalAs(UnmanagedType.U1)] bool isExtended,
      AttachedDrive parentDrive)
    {
      InitialiseInstance(driveLetter, partitionSize, startSector, bootSector, endSector,
            sectorsPerCluster, sectorSize, isFatFormat, isFat32Format, isNtfsFormat,
            isDynamicDisk, isGptDisk, isExtended, parentDrive);
    }

    #endregion
    #region Public properties

    /// <summary>
    /// Get or set the partition drive letter
    /// </summary>
    public string DriveLetter
    {
      get { return string.IsNullOrEmpty(_driveLetter) ? null : _driveLetter; }
      set { if (!string.IsNullOrEmpty(value)) _driveLetter = value; }
    }

    /// <summary>
    /// Construct a drive path from the drive letter
    /// </summary>
    public string DrivePath
    {
      get { return string.IsNullOrEmpty(_driveLetter) ? null : _driveLetter + ":\\"; }
    }

    /// <summary>
    /// Get or set the partition size.
    /// </summary>
    public ulong PartitionSize
    {
      get { return _partitionSize; }
      set { _partitionSize = value; }
    }

    /// <summary>
    /// Get or set the first partition sector in the partition.
    /// </summary>  
    public ulong StartSector
    {
      get { return _startSector; }
      set { _startSector = value; }
    }

    /// <summary>
    /// Get or set the logical drive's boot sector in the partition.
    /// </summary>  
    public ulong BootSector
    {
      get { return _bootSector; }
      set { _bootSector = value; }
    }

    /// <summary>
    /// Get or set the last partition sector in the partition.
    /// </summary>
    public ulong EndSector
    {
      get { return _endSector; }
      set { _endSector = value; }
    }

    /// <summary>
    /// Get or set the number of sectors in a cluster.
    /// </summary>
    public uint SectorsPerCluster
    {
      get { return _sectorsPerCluster; }
      set { _sectorsPerCluster = value; }
    }

    /// <summary>
    /// Get or set the partition sector size in bytes.
    /// </summary>
    public uint SectorSize
    {
      get { return _sectorSize; }
      set { _sectorSize = value; }
    }

    /// <summary>
    /// Get or set the FAT status of the drive.
    /// </summary>
    public bool FormattedAsFat
    {
      [return: MarshalAs(UnmanagedType.U1)]
      get { return _formattedFAT; }
      [param: MarshalAs(UnmanagedType.U1)]
      set { _formattedFAT = value; }
    }

    /// <summary>
    /// Get or set the FAT32 status of the drive.
    /// </summary>
    public bool FormattedAsFat32
    {
      [return: MarshalAs(UnmanagedType.U1)]
      get { return _formattedFAT32; }
      [param: MarshalAs(UnmanagedType.U1)]
      set { _formattedFAT32 = value; }
    }

    /// <summary>
    /// Get or set the NTFS status of the drive.
    /// </summary>
    public bool FormattedAsNtfs
    {
      [return: MarshalAs(UnmanagedType.U1)]
      get { return _formattedNTFS; }
      [param: MarshalAs(UnmanagedType.U1)]
      set { _formattedNTFS = value; }
    }

    /// <summary>
    /// Get or set the dynamic status of the drive.
    /// </summary>
    public bool DynamicDisk
    {
      [return: MarshalAs(UnmanagedType.U1)]
      get { return _dynamic; }
      [param: MarshalAs(UnmanagedType.U1)]
      set { _dynamic = value; }
    }

    /// <summary>
    /// Get or set the GPT style of partition.
    /// </summary>
    public bool GptDisk
    {
      [return: MarshalAs(UnmanagedType.U1)]
      get { return _gpt; }
      [param: MarshalAs(UnmanagedType.U1)]
      set { _gpt = value; }
    }

    /// <summary>
    /// Get or set the extended status of the partition.
    /// </summary>
    public bool ExtendedPartition
    {
      [return: MarshalAs(UnmanagedType.U1)]
      get { return _extended; }
      [param: MarshalAs(UnmanagedType.U1)]
      set { _extended = value; }
    }

    /// <summary>
    /// Get or set the parent drive object.
    /// </summary>
    public AttachedDrive ParentDrive
    {
      get { return _parentDrive; }
      set { _parentDrive = value; }
    }

    /// <summary>
    /// Get or set the partition number.
    /// </summary>
    public int PartitionNo
    {
      get { return _partitionNo; }
      set { _partitionNo = value; }
    }

    /// <summary>
    /// Add a logical drive to the partition list.
    /// </summary>
    /// <param name="logicalDrive">LogicalDrive object to add.</param>
    public void AddLogicalDrive(LogicalDrive logicalDrive)
    {
      if (logicalDrive != null)
      {
        if (_logicalDriveList == null)
        {
          _logicalDriveList = new ArrayList();
        }
        _logicalDriveList.Add(logicalDrive);
        _logicalDriveCount++;
      }
    }

    /// <summary>
    /// Get the logical drive at the given index.
    /// </summary>
    [System.Runtime.CompilerServices.IndexerName("Drive")]
    public LogicalDrive this[uint item]
    {
      get
      {
        if (item < 0 || item >= _logicalDriveCount)
          throw new ArgumentOutOfRangeException("item", "Outside the permitted range");

        return _logicalDriveList == null ? null : (LogicalDrive)_logicalDriveList[(int)item];
      }
    }

    public uint LogicalDriveCount
    {
      get { return _logicalDriveCount; }
    }

    /// <summary>
    /// Return an array of logical drives.
    /// </summary>
    public LogicalDrive[] LogicalDriveList()
    {
      if (_logicalDriveList == null)
        return new LogicalDrive[0];
      return (LogicalDrive[])_logicalDriveList.ToArray(typeof(LogicalDrive));
    }

    #endregion
  }
}
