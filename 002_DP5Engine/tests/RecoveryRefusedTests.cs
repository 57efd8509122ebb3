/*
 * Checks that the demo edition refuses recovery on both the FAT16 volume C: and the NTFS volume D:
 * of the test disk. Each test scans its volume, marks one known file and asks RecoverSelection for
 * it. The test expects false, an untouched empty destination folder, and LiteEdition set.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using DP5Engine;
using Xunit;

public class RecoveryRefusedTests : TempFolderTest
{
    // The test disk with HELLO.TXT on its FAT16 volume C: and hello.txt on its NTFS volume D:.
    string Disks()
    {
        string folder = MakeDisks();
        // mcopy writes to the FAT16 volume at byte 1048576, which is sector 2048.
        // MTOOLS_SKIP_CHECK lets mtools accept the image. The NTFS volume at sector 43008 is
        // copied out, given hello.txt, and written back.
        Process bash = Process.Start(new ProcessStartInfo("bash", "-c 'set -e; echo hello > f; export MTOOLS_SKIP_CHECK=1; mcopy -i disk1.img@@1048576 f ::HELLO.TXT; "
            + "dd if=disk1.img of=p bs=512 skip=43008 count=16384 status=none; ntfscp -q p f hello.txt; "
            + "dd if=p of=disk1.img bs=512 seek=43008 conv=notrunc status=none; rm f p'") { UseShellExecute = false, WorkingDirectory = folder });
        bash.WaitForExit();
        Assert.Equal(0, bash.ExitCode);
        return folder;
    }

    // Scans the volume, flags the found file for recovery and asks for it into an empty folder: the demo edition refuses.
    void AssertRecoveryRefused(FileSystemScanner scanner, Func<FileSystemDirectory> scan, string driveLetter, string fileName)
    {
        // The disks must exist and be named in DP5_DISKS before scan() runs.
        Environment.SetEnvironmentVariable("DP5_DISKS", Disks());
        FileSystemDirectory root = scan();
        FileSystemFile file = root.DirectoryContents.OfType<FileSystemFile>().Single(f => f.Name == fileName);
        file.Recover = true;
        string destination = NewTempFolder("dp5recover-");
        scanner.SetDestinationFolder(destination);

        scanner.BeginRecovery(driveLetter);
        bool recovered = scanner.RecoverSelection(root, null);
        scanner.EndRecovery();

        Assert.True(AppConfig.LiteEdition);
        Assert.False(recovered);
        // An empty destination shows that no partial file was left behind.
        Assert.Empty(Directory.GetFileSystemEntries(destination));
    }

    [Fact]
    public void FatRecoveryIsRefusedInTheDemoEdition()
    {
        FatScanner scanner = FatScanner.Scanner;
        // An empty type set means the scan carves nothing, so the listing holds only the volume's
        // own files.
        scanner.SetFileTypes(new SupportedFileTypeSet());
        AssertRecoveryRefused(scanner, () => scanner.RunScan("C", 512, false), "C", "HELLO.TXT");
    }

    [Fact]
    public void NtfsRecoveryIsRefusedInTheDemoEdition()
    {
        NtfsScanner scanner = (NtfsScanner)NtfsScanner.Scanner;
        scanner.SetFileTypes(new SupportedFileTypeSet());
        AssertRecoveryRefused(scanner, () => scanner.RunScan("D", 512, false), "D", "hello.txt");
    }
}
