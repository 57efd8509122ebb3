using System;
using System.Collections;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Diagnostics;


namespace DP5Engine
{
  /// <summary>
  /// This is a manageable wrapper for accessing the information regarding drives connected to the system.
  /// </summary>
  [CLSCompliant(true)]
  public partial class AttachedDrive {
    private string modelName;
    private string volumeName;
    private DiskStyle diskType;
    private ulong driveSize;
    private uint diskSignature;
    private bool validDrive;
    private uint partitionCount;
    private ArrayList partitionList;
    private ushort availability;
    private uint bytesPerSector;
    private int capabilityCount;
    private ushort[] capabilities;
    private string[] capabilityDescriptions;
    private string caption;
    private string compressionMethod;
    private uint configManagerErrorCode;
    private bool configManagerUserConfig;
    private string creationClassName;
    private ulong defaultBlockSize;
    private string description;
    private string deviceID;
    private bool errorCleared;
    private string errorDescription;
    private string errorMethodology;
    private string firmwareRevision;
    private uint index;
    private ValueType installDate;
    private string interfaceType;
    private uint lastErrorCode;
    private string manufacturer;
    private ulong maxBlockSize;
    private ulong maxMediaSize;
    private bool mediaLoaded;
    private string mediaType;
    private ulong minBlockSize;
    private string name;
    private bool needsCleaning;
    private uint numberOfMediaSupported;
    private string pnpDeviceID;
    private ushort[] powerManagementCapabilities;
    private int powerManagementCount;
    private bool powerManagementSupported;
    private uint scsiBus;
    private ushort scsiLogicalUnit;
    private ushort scsiPort;
    private ushort scsiTargetId;
    private uint sectorsPerTrack;
    private string serialNumber;
    private string status;
    private ushort statusInfo;
    private string systemCreationClassName;
    private string systemName;
    private ulong totalCylinders;
    private uint totalHeads;
    private ulong totalSectors;
    private ulong totalTracks;
    private uint tracksPerCylinder;

    /// <summary>
    /// Used to return an array of <c>AttachedDrive</c> variables, giving wrapped information about each of the drives connected to the computer.
    /// </summary>
    /// <returns>An array of AttachedDrive used to represent an entire drive</returns>
    public static AttachedDrive[] ScanSystemDrives() {

        AttachedDrive[] refDriveArray = null;
        AttachedDrive       refDrive = null;
        PartitionDriveMap[] refPartitionDriveMap = null;
        DrivePartition[]    refDrivesPartition = null;
        LogicalDrive[]      refPartitionDrives = null;
        int i;
        int partitionIndex;
        ulong partitionSizeTotal;
        String driveLetter = null;

        driveLetter = null;
        refDriveArray = null;
        refDrive = null;
        refPartitionDriveMap = null;
        refDrivesPartition = null;
        //Get a list of the physical drives connected to the system
        refDriveArray = GetDriveList();
        // Determine the allocation of drive letters and mount points to the partitions on the disks.
        refPartitionDriveMap = Module1.collectPartitionDriveMappings();
        if ((refDriveArray != null) && (refPartitionDriveMap != null)) {  // We have both mappings and a list of drives
            for (i = 0; i < refDriveArray.Length; i++) {    // Process each found drive in turn
                refDrive = refDriveArray[i];
                refDrivesPartition = GetPartitionList(refDrive);
                if (refDrivesPartition != null) {
                    partitionSizeTotal = 0;
                    partitionIndex = 0;
                    while (partitionIndex < refDrivesPartition.Length) {
                        if (refDrivesPartition[partitionIndex].ExtendedPartition) {
                            refPartitionDrives = GetLogicalDriveList(refDrive, refDrivesPartition[partitionIndex]);
                            if (refPartitionDrives != null) {
                                for (int logicalIndex = 0; logicalIndex < refPartitionDrives.Length; logicalIndex++) {
                                    driveLetter = Module1.findPartitionDriveLetter(refPartitionDriveMap, refDrive, refPartitionDrives[logicalIndex], partitionIndex);
                                    refPartitionDrives[logicalIndex].DriveLetter = driveLetter;
                                    refDrivesPartition[partitionIndex].AddLogicalDrive(refPartitionDrives[logicalIndex]);
                                    partitionSizeTotal += refPartitionDrives[logicalIndex].PartitionSize;
                                }
                                refDrive.AddPartition(refDrivesPartition[partitionIndex]); // Add the extended partition to the list of partitions on this disk.
                            }
                        } else {
                            driveLetter = Module1.findPartitionDriveLetter(refPartitionDriveMap, refDrive, refDrivesPartition[partitionIndex], partitionIndex);
                            refDrivesPartition[partitionIndex].DriveLetter = driveLetter;
                            refDrive.AddPartition(refDrivesPartition[partitionIndex]);
                            partitionSizeTotal += refDrivesPartition[partitionIndex].PartitionSize;

                        }
                        partitionIndex++;
                    }
                    if (partitionSizeTotal > refDrive.DriveSize) { // If the partition sizes add up to more than the drive size, grow the drive size to match.
                        refDrive.DriveSize = partitionSizeTotal;
                    }
                }
            }
        }
        return refDriveArray;
    }

    // A set of methods to translate a value into its associated text
    /// <summary>
    /// A function to convert the numerical value of an Availability into its text representation.
    /// </summary>
    /// <param name="availabilityCode">ushort availability</param>
    /// <returns>Textual representation of the availability</returns>
    public static String TranslateAvailability(ushort availabilityCode) {
        int zeroBasedCode = availabilityCode;
        String FunctionResult;

        // ------------------------------------------
        // The availability and status of the device.
        // ------------------------------------------
        zeroBasedCode--;
        switch (zeroBasedCode) {

            case 0:
                FunctionResult = "Other";
                break;
            case 1:
                FunctionResult = "Unknown";
                break;
            case 2:
                FunctionResult = "Running/Full Power";
                break;
            case 3:
                FunctionResult = "Warning";
                break;
            case 4:
                FunctionResult = "In Test";
                break;
            case 5:
                FunctionResult = "Not Applicable";
                break;
            case 6:
                FunctionResult = "Power Off";
                break;
            case 7:
                FunctionResult = "Off Line";
                break;
            case 8:
                FunctionResult = "Off Duty";
                break;
            case 9:
                FunctionResult = "Degraded";
                break;
            case 10:
                FunctionResult = "Not Installed";
                break;
            case 11:
                FunctionResult = "Install Error";
                break;
            case 12:
                FunctionResult = "Power Save - Unknown: The device is known to be in a power save mode, but its exact status is unknown.";
                break;
            case 13:
                FunctionResult = "Power Save - Low Power Mode: The device is in a power save state but still functioning, and may exhibit degraded performance.";
                break;
            case 14:
                FunctionResult = "Power Save - Standby: The device is not functioning but could be brought to full power quickly.";
                break;
            case 15:
                FunctionResult = "Power Cycle";
                break;
            case 16:
                FunctionResult = "Power Save - Warning: The device is in a warning state, though also in a power save mode.";
                break;
            default:
                FunctionResult = "Unrecognised Availability code";
                break;

        }
        return FunctionResult;
    }

    /// <summary>
    /// A function to convert the numerical value of a Configuration Manager error into its text representation.
    /// </summary>
    /// <param name="errorCode">uint error code</param>
    /// <returns>str - textual representation of the error code</returns>
    public static String TranslateConfigurationManagerError(uint errorCode) {
        String FunctionResult;
        // --------------------------
        // Configuration Manager error for the drive.
        // --------------------------
        switch (errorCode) {

            case 0:
                FunctionResult = "Device is working properly.";
                break;
            case 1:
                FunctionResult = "Device is not configured correctly.";
                break;
            case 2:
                FunctionResult = "Windows cannot load the driver for this device.";
                break;
            case 3:
                FunctionResult = "Driver for this device might be corrupted, or the system may be low on memory or other resources.";
                break;
            case 4:
                FunctionResult = "Device is not working properly. One of its drivers or the registry might be corrupted.";
                break;
            case 5:
                FunctionResult = "Driver for the device requires a resource that Windows cannot manage.";
                break;
            case 6:
                FunctionResult = "Boot configuration for the device conflicts with other devices.";
                break;
            case 7:
                FunctionResult = "Cannot filter.";
                break;
            case 8:
                FunctionResult = "Driver loader for the device is missing.";
                break;
            case 9:
                FunctionResult = "Device is not working properly; the controlling firmware is incorrectly reporting the resources for the device.";
                break;
            case 10:
                FunctionResult = "Device cannot start.";
                break;
            case 11:
                FunctionResult = "Device failed.";
                break;
            case 12:
                FunctionResult = "Device cannot find enough free resources to use.";
                break;
            case 13:
                FunctionResult = "Windows cannot verify the device's resources.";
                break;
            case 14:
                FunctionResult = "Device cannot work properly until the computer is restarted.";
                break;
            case 15:
                FunctionResult = "Device is not working properly due to a possible re-enumeration problem.";
                break;
            case 16:
                FunctionResult = "Windows cannot identify all of the resources that the device uses.";
                break;
            case 17:
                FunctionResult = "Device is requesting an unknown resource type.";
                break;
            case 18:
                FunctionResult = "Device drivers need to be reinstalled.";
                break;
            case 19:
                FunctionResult = "Failure using the VxD loader.";
                break;
            case 20:
                FunctionResult = "Registry might be corrupted.";
                break;
            case 21:
                FunctionResult = "System failure. If changing the device driver is ineffective, see the hardware documentation. Windows is removing the device.";
                break;
            case 22:
                FunctionResult = "Device is disabled.";
                break;
            case 23:
                FunctionResult = "System failure. If changing the device driver is ineffective, see the hardware documentation.";
                break;
            case 24:
                FunctionResult = "Device is not present, not working properly, or does not have all of its drivers installed.";
                break;
            case 25:
                FunctionResult = "Windows is still setting up the device.";
                break;
            case 26:
                FunctionResult = "Windows is still setting up the device.";
                break;
            case 27:
                FunctionResult = "Device does not have valid log configuration.";
                break;
            case 28:
                FunctionResult = "Device drivers are not installed.";
                break;
            case 29:
                FunctionResult = "Device is disabled; the device firmware did not provide the required resources.";
                break;
            case 30:
                FunctionResult = "Device is using an IRQ resource that another device is using.";
                break;
            case 31:
                FunctionResult = "Device is not working properly; Windows cannot load the required device drivers.";
                break;
            default:
                FunctionResult = "Unrecognised ConfigManager error code";
                break;

        }
        return FunctionResult;
    }

    /// <summary>
    /// A function to convert the numerical value of a Power Management Capability into its text representation.
    /// </summary>
    /// <param name="capabilityCode">ushort capability</param>
    /// <returns>str - textual representation of the power management capability</returns>
    public static String TranslatePowerManagementCapability(ushort capabilityCode) {
        String FunctionResult;
        // -------------------
        // Capabilities for the device.  Can be an array of listed values.
        // -------------------
        switch (capabilityCode) {
            case 0:
                FunctionResult = "Unknown";
                break;
            case 1:
                FunctionResult = "Not Supported";
                break;
            case 2:
                FunctionResult = "Disabled";
                break;
            case 3:
                FunctionResult = "Enabled - The power management features are currently enabled but the exact feature set is unknown or the information is unavailable.";
                break;
            case 4:
                FunctionResult = "Power Saving Modes Entered Automatically - The device can change its power state based on usage or other criteria.";
                break;
            case 5:
                FunctionResult = "Power State Settable";
                break;
            case 6:
                FunctionResult = "Power Cycling Supported";
                break;
            case 7:
                FunctionResult = "Timed Power On Supported";
                break;
            default:
                FunctionResult = "Unrecognised PowerManagementCapability code";
                break;
        }
        return FunctionResult;
    }

    /// <summary>
    /// A function to convert the numerical value of a Status Information into its text representation.
    /// </summary>
    /// <param name="statusCode">ushort status</param>
    /// <returns>str - textual representation of the status information</returns>
    public static String TranslateStatusInformation(ushort statusCode) {
        String FunctionResult;
        int zeroBasedCode = statusCode;
        // -----------------
        // Information about the device status.
        // -----------------

        zeroBasedCode--;
        switch (zeroBasedCode) {

            case 0:
                FunctionResult = "Other";
                break;
            case 1:
                FunctionResult = "Unknown";
                break;
            case 2:
                FunctionResult = "Enabled";
                break;
            case 3:
                FunctionResult = "Disabled";
                break;
            case 4:
                FunctionResult = "Not Applicable";
                break;
            default:
                FunctionResult = "Unrecognised StatusInformation code";
                break;

        }
        return FunctionResult;
    }

    /// <summary>
    /// A function to convert the numerical value of a Drive Capability into its text representation.
    /// </summary>
    /// <param name="capabilityCode">ushort capability</param>
    /// <returns>str - textual representation of the capability</returns>
    public static String TranslateCapability(ushort capabilityCode) {
        String FunctionResult;
        //-------------------
        // Capabilities of the device.
        //-------------------

        switch (capabilityCode) {

            case 0:
                FunctionResult = "Unknown";
                break;
            case 1:
                FunctionResult = "Other";
                break;
            case 2:
                FunctionResult = "Sequential Access";
                break;
            case 3:
                FunctionResult = "Random Access";
                break;
            case 4:
                FunctionResult = "Supports Writing";
                break;
            case 5:
                FunctionResult = "Encryption";
                break;
            case 6:
                FunctionResult = "Compression";
                break;
            case 7:
                FunctionResult = "Supports Removable Media";
                break;
            case 8:
                FunctionResult = "Manual Cleaning";
                break;
            case 9:
                FunctionResult = "Automatic Cleaning";
                break;
            case 10:
                FunctionResult = "SMART Notification";
                break;
            case 11:
                FunctionResult = "Supports Dual Sided Media";
                break;
            case 12:
                FunctionResult = "Ejection Prior to Drive Dismount Not Required";
                break;
            default:
                FunctionResult = "Unrecognised Capability code";
                break;

        }
        return FunctionResult;
    }
    private static string DefaultModelName = "Unknown";

    public AttachedDrive() {
        InitialiseInstance(DefaultModelName, String.Empty, DiskStyle.UnknownDiskType, 0, 0, 0);
    }

    public string ModelName {
        get => (String.IsNullOrEmpty(modelName)) ? DefaultModelName : modelName;
        set {
            if (! String.IsNullOrEmpty(value)) {
                modelName = value;
            } else { modelName = String.Empty; }
        }
    }

    public string VolumeName {
        get => (String.IsNullOrEmpty(volumeName)) ? String.Empty : volumeName;
        set {
            if (! String.IsNullOrEmpty(value)) {
                volumeName = value;
            } else { volumeName = String.Empty; }
        }
    }
    /// <summary>
    /// Partition style of the disk, or unknown
    /// </summary>
    public DiskStyle DiskType { get => diskType; set => diskType = value; }

    /// <summary>
    /// Size (in bytes) of the disk.
    /// </summary>
    public ulong DriveSize { get => driveSize; set => driveSize = value; }
    /// <summary>
    /// Signature of the disk (4 bytes)
    /// </summary>
    public uint DiskSignature { get => diskSignature; set => diskSignature = value; }

    /// <summary>
    /// Check to see if the drive is a removable disk
    /// </summary>
    public bool RemovableDisk {
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
        get {
        bool FunctionResult;
        bool returnValue = false;
        if (mediaType != null && (mediaType.StartsWith("Removable media", System.StringComparison.Ordinal) ))  {
                FunctionResult = true;
          } else {
                FunctionResult = returnValue;
            }
            return FunctionResult;
        }
    }
    public bool ValidDrive
    {
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
        get => validDrive;
        [param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
        set => validDrive = value;
    }

    public uint PartitionCount
    {
        get => partitionCount;
        set {
            partitionCount = value;
            // adjust the size of the partitionList array to match the expected number
            if (partitionList == null) {
                partitionList = new ArrayList((int) value);
            } else if (partitionCount > partitionList.Capacity) {
                partitionList.Capacity = (int) value;
            }
        }
    }

    /// <summary>
    /// Adds a <c>DrivePartition</c> instance to the list of known partitions for the device
    /// </summary>
    public void AddPartition(DrivePartition drivePartition)
    {
        if ( drivePartition != null ) {
            if (partitionList == null) {
                if (partitionCount == 0) { partitionCount = 1; }
                partitionList = new ArrayList((int) partitionCount);
            }
            partitionList.Add(drivePartition);
            if (partitionList.Count > partitionCount) { partitionCount = (uint) partitionList.Count; }
        }
    }

    public DrivePartition Partition(uint item) {
        DrivePartition FunctionResult;
        if (item < 0 || item >= partitionCount) {
            throw new ArgumentOutOfRangeException(string.Format(CultureInfo.InvariantCulture, "Index passed to Partition is outside the range 0 to {0}", partitionCount));
        }
        if (partitionList == null) {
            FunctionResult = null;
        } else if (item >= partitionList.Count) {
            FunctionResult = null;
        } else {
            FunctionResult = (DrivePartition) partitionList[(int) item];
        }
        return FunctionResult;
    }

    public DrivePartition[] PartitionList() {
        DrivePartition[]    FunctionResult = (DrivePartition[]) partitionList.ToArray(typeof(DrivePartition));
        return FunctionResult;
    }

    /// <summary>
    /// System availability and status
    /// </summary>
    public ushort Availability
    {
        get => availability;
        set {
            availability = value;
        }
    }

    public uint BytesPerSector
    {
        get => bytesPerSector;
        set {
            uint rv;
            if (value > 0) {
                rv = value;
            } else {
                rv = 512;
            }
            bytesPerSector = rv;
        }
    }
    //-------------------
    // Capabilities for the device.  Can be an array of listed values. Use Capability(item) and CapabilityCount properties.
    //-------------------

    //-------------------
    // More capabilities for the device.  Use if the Capabilities property is 1 (Other) and need more detail on the capabilities (see above for an example).
    // The string from the Capabilities property can be used for this property.
    //-------------------
    public void AddCapability(ushort capabilityCode) {
        // set up the capabilitites array if not already
        if ( capabilities == null ) {
            capabilities = new ushort[13];
            capabilityCount = 0;
        }
        if (capabilityCount < 13 ) {
            capabilities[capabilityCount] = capabilityCode;
            AddCapabilityDescription(String.Empty);
            capabilityCount ++;
        }
    }

    public void AddCapabilityDescription(string capabilityDescription) {
        if ( !String.IsNullOrEmpty(capabilityDescription) ) {
            if (capabilityDescriptions == null) {
                capabilityDescriptions = new string[13];
            }
            if ( capabilityCount > 0 ) {
                capabilityDescriptions[capabilityCount - 1] = capabilityDescription;
            }
        }
    }

    public ushort CapabilityCount => (ushort) capabilityCount;

    public ushort Capability(int item) {
        ushort FunctionResult;
        if (item < 0 || item >= capabilityCount) {
            throw new ArgumentOutOfRangeException(string.Format(CultureInfo.InvariantCulture, "Index to Capability property out of range 0 to {0}", capabilityCount));
        }
        FunctionResult = capabilities[item];
        return FunctionResult;
    }
    public string CapabilityDescription(int item) {
        string FunctionResult;
        if (item < 0 || item >= capabilityCount) {
            throw new ArgumentOutOfRangeException(string.Format(CultureInfo.InvariantCulture, "Index to CapabilityDescription property is outside of range 0 to {0}", capabilityCount));
        }
        if ( capabilityDescriptions != null && !String.IsNullOrEmpty(capabilityDescriptions[item]) ) {
            FunctionResult = capabilityDescriptions[item];
        } else if ( capabilities != null ) {
            FunctionResult = TranslateCapability(capabilities[item]);
        } else {
            FunctionResult = "No capabilities have been determined";
        }
        return FunctionResult;
    }

    public string Caption {
        get => (String.IsNullOrEmpty(caption)) ? String.Empty : caption;
        set {
            if (! String.IsNullOrEmpty(value)) {
                caption = value;
            } else { caption = String.Empty; }
        }
    }

    //-------------------
    // Method used by drive to compress data.
    //-------------------
    public string CompressionMethod {
        get => (String.IsNullOrEmpty(compressionMethod)) ? String.Empty : compressionMethod;
        set {
            if (! String.IsNullOrEmpty(value)) {
                compressionMethod = value;
            } else { compressionMethod = String.Empty; }
        }
    }

    //-------------------
    // Configuration Manager error for the drive.
    //-------------------
    public uint ConfigurationManagerErrorCode
    {
        get => configManagerErrorCode;
        set => configManagerErrorCode = value;
    }

    //-------------------
    // User configuration information that can apply to the drive.
    //-------------------
    public bool ConfigurationManagerUserConfiguration
    {
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
        get => configManagerUserConfig;
        [param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
        set => configManagerUserConfig = value;
    }
    //-------------------
    // Name of the class that derived this service.
    //-------------------
    public string CreationClassName {
        get => (String.IsNullOrEmpty(creationClassName)) ? String.Empty : creationClassName;
        set {
            if (! String.IsNullOrEmpty(value)) {
                creationClassName = value;
            } else { creationClassName = String.Empty; }
        }
    }

    //-------------------
    // Default unit size that you use when handling this device.
    //-------------------
    public ulong DefaultBlockSize
    {
        get => defaultBlockSize;
        set => defaultBlockSize = value;
    }
    //-------------------
    // Textual description of the object.
    //-------------------
    public string Description {
        get => (String.IsNullOrEmpty(description)) ? String.Empty : description;
        set {
            if (! String.IsNullOrEmpty(value)) {
                description = value;
            } else { description = String.Empty; }
        }
    }
    //-------------------
    // Drive ID.
    //-------------------
    public string DeviceId {
        get => (String.IsNullOrEmpty(deviceID)) ? String.Empty : deviceID;
        set {
            if (! String.IsNullOrEmpty(value)) {
                deviceID = value;
            } else {
                deviceID = String.Empty;
            }
        }
    }
    //-------------------
    // Whether an error was recently cleared on the device.
    //-------------------
    public bool ErrorCleared
    {
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
        get => errorCleared;
        [param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
        set => errorCleared = value;
    }
    //-------------------
    // More information about the error recorded in the LastErrorCode property.
    //-------------------
    public string ErrorDescription {
        get => (String.IsNullOrEmpty(errorDescription)) ? String.Empty : errorDescription;
        set {
            if (! String.IsNullOrEmpty(value)) {
                errorDescription = value;
            } else { errorDescription = String.Empty; }
        }
    }
    //-------------------
    // Method used to determine error in the LastErrorCode property.
    //-------------------
    public string ErrorMethodology {
        get => (String.IsNullOrEmpty(errorMethodology)) ? String.Empty : errorMethodology;
        set {
            if (! String.IsNullOrEmpty(value)) {
                errorMethodology = value;
            } else { errorMethodology = String.Empty; }
        }
    }
    //-------------------
    // Firmware revision of the drive.
    //-------------------
    public string FirmwareRevision {
        get => (String.IsNullOrEmpty(firmwareRevision)) ? String.Empty : firmwareRevision;
        set {
            if (! String.IsNullOrEmpty(value)) {
                firmwareRevision = value;
            } else { firmwareRevision = String.Empty; }
        }
    }
    //-------------------
    // Index of the drive.
    //-------------------
    public uint Index
    {
        get => index;
        set => index = value;
    }
    //-------------------
    // Date drive was installed.
    //-------------------
    public ValueType InstallDate
    {
        get => installDate;
        set {
            if ( value != null ) {
                installDate = value;
            }
        }
    }
    //-------------------
    // Interface type of drive, like IDE.
    //-------------------
    public string InterfaceType {
        get => (String.IsNullOrEmpty(interfaceType)) ? String.Empty : interfaceType;
        set {
            if (! String.IsNullOrEmpty(value)) {
                interfaceType = value;
            } else { interfaceType = String.Empty; }
        }
    }
    //-------------------
    // Last error code reported by the device.
    //-------------------
    public uint LastErrorCode
    {
        get => lastErrorCode;
        set => lastErrorCode = value;
    }
    //-------------------
    // Name of the device manufacturer.
    //-------------------
    public string Manufacturer {
        get => (String.IsNullOrEmpty(manufacturer)) ? String.Empty : manufacturer;
        set {
            if (! String.IsNullOrEmpty(value)) {
                manufacturer = value;
            } else { manufacturer = String.Empty; }
        }
    }
    //-------------------
    // Maximum unit size you can use to transfer data; 0 specifies unlimited block size.
    //-------------------
    public ulong MaximumBlockSize
    {
        get => maxBlockSize;
        set => maxBlockSize = value;
    }
    //-------------------
    // Maximum size of the media in the drive.  0 defines unlimited media size.
    //-------------------
    public ulong MaximumMediaSize
    {
        get => maxMediaSize;
        set => maxMediaSize = value;
    }
    //-------------------
    // States if the media is loaded.
    //-------------------
    public bool MediaLoaded
    {
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
        get => mediaLoaded;
        [param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
        set => mediaLoaded = value;
    }
    //-------------------
    // Type of media used or accessed by this device.
    //-------------------
    public string MediaType {
        get => (String.IsNullOrEmpty(mediaType)) ? String.Empty : mediaType;
        set {
            if (! String.IsNullOrEmpty(value)) {
                mediaType = value;
            } else { mediaType = String.Empty; }
        }
    }
    //-------------------
    // Minimum block size of the device.
    //-------------------
    public ulong MinimumBlockSize
    {
        get => minBlockSize;
        set => minBlockSize = value;
    }
    //-------------------
    // name of the device.  Often this is the drive number, so check the caption property to get the label of the drive.
    //-------------------
    public string Name {
        get => (String.IsNullOrEmpty(name)) ? String.Empty : name;
        set {
            if (! String.IsNullOrEmpty(value)) {
                name = value;
            } else { name = String.Empty; }
        }
    }
    //-------------------
    // States whether the device needs cleaning.
    //-------------------
    public bool NeedsCleaning
    {
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
        get => needsCleaning;
        [param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
        set => needsCleaning = value;
    }
    //-------------------
    // How many media types does the device support
    //-------------------
    public uint NumberOfMediaSupported
    {
        get => numberOfMediaSupported;
        set => numberOfMediaSupported = value;
    }
    //-------------------
    // Windows Plug and Play device identifier of the device.
    //-------------------
    public string PlugAndPlayDeviceId {
        get => (String.IsNullOrEmpty(pnpDeviceID)) ? String.Empty : pnpDeviceID;
        set {
            if (! String.IsNullOrEmpty(value)) {
                pnpDeviceID = value;
            } else { pnpDeviceID = String.Empty; }
        }
    }
    //-------------------
    // Output only property to get the number of possible power management capabilities.
    //-------------------
    public ushort PowerManagementCount => (ushort) powerManagementCount;

    //-------------------
    // Capabilities of the device which can be used in the power managemnt fo the drive
    //-------------------
    public void AddPowerManagementCapability(ushort cap)
    {
        // set up the power management capabilites array if not already
        if ( powerManagementCapabilities == null ) {
            powerManagementCapabilities = new ushort[8];
            powerManagementCount = 0;
        }
        if (powerManagementCount < 8 ) {
            powerManagementCapabilities[powerManagementCount] = cap;
            powerManagementCount ++;
        }
    }

    [System.Runtime.CompilerServices.IndexerName("PowerManagementCapability")]
    public ushort this[int item] {
        get {
            ushort FunctionResult;
            if (item < 0 || item >= powerManagementCount) {
                throw new ArgumentOutOfRangeException(string.Format(CultureInfo.InvariantCulture, "Index to PowerManagementCapability property is outside of range 0 to {0}", powerManagementCount));
            }
            FunctionResult = powerManagementCapabilities[item];
            return FunctionResult;
        }
    }
    //-------------------
    // States whether power management features are supported on the device.
    //-------------------
    public bool PowerManagementSupported
    {
        [return: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
        get =>  powerManagementSupported;
        [param: System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.U1)]
        set => powerManagementSupported = value;
    }

    //-------------------
    // SCSI bus number of the device.
    //-------------------
    public uint ScsiBus
    {
        get => scsiBus;
        set => scsiBus = value;
    }
    //-------------------
    // SCSI logical unit number of the device.
    //-------------------
    public ushort ScsiLogicalUnit
    {
        get => scsiLogicalUnit;
        set => scsiLogicalUnit = value;
    }
    //-------------------
    // SCSI Adapter port number of the device.
    //-------------------
    public ushort ScsiPort
    {
        get => scsiPort;
        set => scsiPort = value;
    }
    //-------------------
    // SCSI port ID number of the device.
    //-------------------
    public ushort ScsiTargetId
    {
        get =>  scsiTargetId;
        set => scsiTargetId = value;
    }

    public uint SectorsPerTrack
    {
        get => sectorsPerTrack;
        set => sectorsPerTrack = value;
    }
    // -------------------
    // Drive's serial number
    // -------------------
    public string SerialNumber {
        get => (String.IsNullOrEmpty(serialNumber)) ? String.Empty : serialNumber;
        set {
            if (! String.IsNullOrEmpty(value)) {
                serialNumber = value;
            } else { serialNumber = String.Empty; }
        }
    }
    //-------------------
    // Current status of the device.
    //-------------------
    public string Status
    {
        get => (String.IsNullOrEmpty(status)) ? String.Empty : status;
        set {
            if (! String.IsNullOrEmpty(value)) {
                status = value;
            } else { status = String.Empty; }
        }
    }
    //-------------------
    // System availability and status
    //-------------------
    public ushort StatusInformation
    {
        get => statusInfo;
        set => statusInfo = value;
    }
    //-------------------
    // Name of the class of the system software that
    //  managed the device.
    //-------------------
    public string SystemCreationClassName {
        get => (String.IsNullOrEmpty(systemCreationClassName)) ? String.Empty : systemCreationClassName;
        set {
            if (! String.IsNullOrEmpty(value)) {
                systemCreationClassName = value;
            } else { systemCreationClassName = String.Empty; }
        }
    }
    //-------------------
    // Name of the host system on which the object
    // has existence.
    //-------------------
    public string SystemName {
        get => (String.IsNullOrEmpty(systemName)) ? String.Empty : systemName;
        set {
            if (! String.IsNullOrEmpty(value)) {
                systemName = value;
            } else { systemName = String.Empty; }
        }
    }
    //-------------------
    // Number of cylinders on the drive.
    //-------------------
    public ulong TotalCylinders
    {
        get => totalCylinders;
        set => totalCylinders = value;
    }
    //-------------------
    // Number of heads on the drive.
    //-------------------
    public uint TotalHeads
    {
        get => totalHeads;
        set => totalHeads = value;
    }
    //-------------------
    // Total number of sectors on the drive.
    //-------------------
    public ulong TotalSectors
    {
        get => totalSectors;
        set => totalSectors = value;
    }
    //-------------------
    // Total number of tracks on the drive.
    //-------------------
    public ulong TotalTracks
    {
        get => totalTracks;
        set => totalTracks = value;
    }
    //-------------------
    // Total number of tracks on each cylinder of the drive.
    //-------------------
    public uint TracksPerCylinder
    {
        get => tracksPerCylinder;
        set => tracksPerCylinder = value;
    }
}
}
