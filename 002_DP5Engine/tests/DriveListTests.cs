using System;
using System.Diagnostics;
using System.IO;
using DP5Engine;
using Xunit;

public class DriveListTests
{
    // A folder holding the 64 MB test disk (FAT16, NTFS, extended with a FAT32 logical drive) and an empty drive.
    internal static string MakeDisks()
    {
        string folder = Path.Combine(Path.GetTempPath(), "dp5disks-" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(folder);
        Process script = Process.Start(new ProcessStartInfo("bash", "make-test-disk.sh \"" + Path.Combine(folder, "disk1.img") + "\"") { UseShellExecute = false, WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory });
        script.WaitForExit();
        Assert.Equal(0, script.ExitCode);
        File.WriteAllBytes(Path.Combine(folder, "disk2.img"), new byte[0]);
        return folder;
    }

    [Fact]
    public void ScanSystemDrivesListsImagesAsDrives()
    {
        Environment.SetEnvironmentVariable("DP5_DISKS", MakeDisks());
        AttachedDrive[] drives = AttachedDrive.ScanSystemDrives();

        Assert.Equal(2, drives.Length);
        AttachedDrive disk = drives[0];
        Assert.Equal("disk1", disk.ModelName);
        Assert.Equal(64UL * 1024 * 1024, disk.DriveSize);
        Assert.Equal(0x1234abcdU, disk.DiskSignature);
        Assert.Equal(3U, disk.PartitionCount);
        Assert.Equal(DiskStyle.BasicDiskMB, disk.DiskType);

        DrivePartition fat16 = disk.Partition(0), ntfs = disk.Partition(1), extended = disk.Partition(2);
        Assert.Equal(@"C:\", fat16.DrivePath);
        Assert.True(fat16.FormattedAsFat && !fat16.FormattedAsFat32);
        Assert.Equal(20UL * 1024 * 1024, fat16.PartitionSize);
        Assert.Equal(2048UL, fat16.StartSector);
        Assert.Equal(2048UL + 40960 - 1, fat16.EndSector);
        Assert.Equal(@"D:\", ntfs.DrivePath);
        Assert.True(ntfs.FormattedAsNtfs);
        Assert.Equal(8U, ntfs.ClusterSize);
        Assert.True(extended.ExtendedPartition);
        Assert.Equal(1U, extended.LogicalDriveCount);
        LogicalDrive fat32 = extended[0];
        Assert.Equal(@"E:\", fat32.DrivePath);
        Assert.True(fat32.FormattedAsFat32);
        Assert.Equal(61440UL, fat32.StartSector);
        Assert.Same(extended, fat32.ParentPartition);

        Assert.False(drives[1].MediaLoaded);
        Assert.Equal(0U, drives[1].PartitionCount);
    }

    [Fact]
    public void NoDisksGiveNoDrives()
    {
        Environment.SetEnvironmentVariable("DP5_DISKS", null);
        Assert.Null(AttachedDrive.ScanSystemDrives());
    }

    [Fact]
    public void DeviceThatCannotBeOpenedRaisesLowLevelException()
    {
        Environment.SetEnvironmentVariable("DP5_DISKS", Path.GetTempPath());
        LowLevelDeviceOpenException error = Assert.Throws<LowLevelDeviceOpenException>(() => FatScanner.Scanner.BeginRecovery("Q"));
        Assert.Contains(@"\\.\Q:", error.Message);
    }
}
