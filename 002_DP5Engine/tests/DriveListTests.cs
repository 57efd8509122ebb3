/*
 * Tests drive listing and device opening, both steered by the DP5_DISKS variable, and how an
 * AttachedDrive pairs each added capability with a description.
 */
using System;
using DP5Engine;
using Xunit;

public class DriveListTests : TempFolderTest
{
    [Fact]
    public void NoDisksGiveNoDrives()
    {
        Environment.SetEnvironmentVariable("DP5_DISKS", null);
        Assert.Null(AttachedDrive.ScanSystemDrives());
    }

    [Fact]
    public void DeviceThatCannotBeOpenedRaisesLowLevelException()
    {
        // The folder is empty, so no disk backs volume Q; the raised message is expected to name
        // the device path it tried.
        Environment.SetEnvironmentVariable("DP5_DISKS", NewTempFolder("dp5nodisks-"));
        LowLevelDeviceOpenException error = Assert.Throws<LowLevelDeviceOpenException>(() => FatScanner.Scanner.BeginRecovery("Q"));
        Assert.Contains(@"\\.\Q:", error.Message);
    }

    [Fact]
    public void CapabilityDescriptionBelongsToTheCapabilityItFollows()
    {
        AttachedDrive drive = new AttachedDrive();
        drive.AddCapability(1);
        drive.AddCapabilityDescription("Hot swappable");
        // The second capability gets no description added, so it is expected to read as the
        // translation of its code 3.
        drive.AddCapability(3);

        Assert.Equal("Hot swappable", drive.CapabilityDescription(0));
        Assert.Equal(AttachedDrive.TranslateCapability(3), drive.CapabilityDescription(1));
    }
}
