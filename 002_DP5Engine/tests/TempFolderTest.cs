using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using DP5Engine;
using Xunit;

/// <summary>
/// A test whose folders in the temp folder (disk images, recovered files) are deleted when it ends.
/// </summary>
public abstract class TempFolderTest : IDisposable
{
    readonly List<string> folders = new List<string>();

    protected string NewTempFolder(string prefix)
    {
        string folder = Path.Combine(Path.GetTempPath(), prefix + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(folder);
        folders.Add(folder);
        return folder;
    }

    // A folder holding the 64 MB test disk (FAT16, NTFS, extended with a FAT32 logical drive) and an empty drive.
    protected string MakeDisks()
    {
        string folder = NewTempFolder("dp5disks-");
        Process script = Process.Start(new ProcessStartInfo("bash", "make-test-disk.sh \"" + Path.Combine(folder, "disk1.img") + "\"") { UseShellExecute = false, WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory });
        script.WaitForExit();
        Assert.Equal(0, script.ExitCode);
        File.WriteAllBytes(Path.Combine(folder, "disk2.img"), new byte[0]);
        return folder;
    }

    // Behind the edition check: each file through the scanner's private writer (its name, the file, the subfolder),
    // with the scanner as SetDestinationFolder and BeginRecovery leave it. Returns the new destination folder.
    protected string RecoverBehindTheCheck(FileSystemScanner scanner, string driveLetter, params (string Writer, FileSystemFile File, string SubDirectory)[] files)
    {
        string destination = NewTempFolder("dp5recover-");
        scanner.SetDestinationFolder(destination);
        scanner.BeginRecovery(driveLetter);
        try
        {
            foreach (var file in files)
            {
                MethodInfo writer = scanner.GetType().GetMethod(file.Writer, BindingFlags.NonPublic | BindingFlags.Instance);
                Assert.True((bool)writer.Invoke(scanner, new object[] { file.File, file.SubDirectory, 1 }), file.File.Name);
            }
        }
        finally
        {
            scanner.EndRecovery();
        }
        return destination;
    }

    public void Dispose()
    {
        foreach (string folder in folders)
        {
            Directory.Delete(folder, true);
        }
    }
}
