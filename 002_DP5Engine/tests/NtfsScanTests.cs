/*
 * Tests the NTFS scanner on a disk image built by make-test-disk.sh. MakeNtfsDisk cuts the NTFS
 * volume out of disk1.img, lets bash commands such as ntfscp change it, and writes it back in
 * place. NewScanner then points a scanner at that folder through DP5_DISKS. The tests check the
 * listed files and their sizes, the JPEG carved from free clusters, and the recovered bytes. They
 * also check what happens with a corrupt boot sector, index root or fix-up, and when the deep-scan
 * writer cannot read or write. The last test calls Module1's run-list and record functions
 * directly.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Threading.Tasks;
using DP5Engine;
using Xunit;

public class NtfsScanTests : TempFolderTest
{
    /// <summary>
    /// This is the byte offset of the NTFS volume inside disk1.img: 43008 × 512 = 22,020,096. It
    /// must match the skip and seek of 43008 sectors used by the dd commands.
    /// </summary>
    const long NtfsStart = 43008 * 512L;   // D: in make-test-disk.sh: 8 MB, 4096-byte clusters, 1024-byte MFT records
    /// <summary>
    /// JpegCluster is a cluster number counted from the volume's start. With 8 sectors per
    /// 4096-byte cluster, the carved file's expected StartSector is 2000 × 8 = 16000.
    /// </summary>
    const int JpegCluster = 2000, JpegSize = 6000;

    // The test disk with its NTFS volume changed by the bash commands in setup, run on the volume's file $p.
    string MakeNtfsDisk(string setup)
    {
        string folder = MakeDisks();
        // The script copies 16384 sectors (8 MB) of the volume out to $p, runs setup on it, and
        // copies it back. conv=notrunc keeps the rest of disk1.img unchanged. Because of set -e,
        // any failing setup command gives a nonzero exit code.
        string script = "set -e; cd \"" + folder + "\"; p=ntfs.part; dd if=disk1.img of=$p bs=512 skip=43008 count=16384 status=none; "
            + setup + "; dd if=$p of=disk1.img bs=512 seek=43008 conv=notrunc status=none; rm $p";
        Process bash = Process.Start(new ProcessStartInfo("bash", "-c '" + script + "'") { UseShellExecute = false });
        bash.WaitForExit();
        // A failed setup stops the test here, before any scan runs on a half-built image.
        Assert.Equal(0, bash.ExitCode);
        return folder;
    }

    // 45 files of 100 to 4500 bytes of `seq 10000` (too many for the root's $INDEX_ROOT: the rest go to its $INDEX_ALLOCATION), one
    // with a long name, and a JPEG both copied as a file (its clusters in use) and written with dd into free clusters.
    string ScanDisk() => MakeNtfsDisk(
        "for i in $(seq 1 45); do seq 10000 | head -c $((i * 100)) > f; ntfscp -q $p f file$i.txt; done; "
        + "head -c 10000 /dev/urandom > f; ntfscp -q $p f \"A long file name for testing purposes.bin\"; "
        + "{ printf \"\\xff\\xd8\\xff\\xe0\"; head -c " + (JpegSize - 6) + " /dev/zero | tr \"\\0\" A; printf \"\\xff\\xd9\"; } > f; "
        + "ntfscp -q $p f photo.jpg; dd if=f of=$p bs=4096 seek=" + JpegCluster + " conv=notrunc status=none; rm f");

    /// <summary>
    /// This builds a type set holding one searchable JPEG type, with start FF D8 FF and end FF D9.
    /// It is the only type the deep scan can carve in these tests.
    /// </summary>
    static SupportedFileTypeSet JpegType()
    {
        FileSignature signature = new FileSignature();
        signature.StartSequence = new System.Collections.ObjectModel.Collection<ByteValue>(new byte[] { 0xFF, 0xD8, 0xFF }.Select(b => new ByteValue { Value = b }).ToList());
        signature.AddEndSequence(new ushort[] { new ByteValue { Value = 0xFF }.Serialise(), new ByteValue { Value = 0xD9 }.Serialise() });
        SupportedFileType jpeg = new SupportedFileType { FileExtension = "jpg", Description = "JPEG", AllowSearch = true };
        jpeg.AddSignature(signature);
        SupportedFileTypeSet types = new SupportedFileTypeSet();
        types.AddFileType(jpeg);
        return types;
    }

    // A new scanner on the disks in the folder, its error messages collected.
    static NtfsScanner NewScanner(string disks, List<string> errors)
    {
        // The disk folder reaches the scanner only through this environment variable, so it is set
        // before the instance is created.
        Environment.SetEnvironmentVariable("DP5_DISKS", disks);
        NtfsScanner.DestroyInstance();
        NtfsScanner scanner = (NtfsScanner)NtfsScanner.Scanner;
        scanner.SetFileTypes(JpegType());
        // Every ErrorMessage text goes into the caller's list, so tests can assert on it being
        // empty or on exact messages.
        scanner.ErrorMessage += (s, e) => errors.Add(e.MessageText);
        return scanner;
    }

    /// <summary>
    /// Only files directly in dir are returned, not files in its subdirectories.
    /// </summary>
    static IEnumerable<FileSystemFile> Files(FileSystemDirectory dir) => dir.DirectoryContents.OfType<FileSystemFile>();

    [Fact]
    public void RunScanListsTheFilesWithTheirSizesAndCarvesTheJpeg()
    {
        List<string> errors = new List<string>();
        FileSystemDirectory root = NewScanner(ScanDisk(), errors).RunScan("D", 512, false);

        Assert.Empty(errors);
        Assert.Equal("D:", root.Name);
        Dictionary<string, FileSystemFile> files = Files(root).ToDictionary(f => f.Name);
        // The expected 47 files are the 45 text files, the long-named file and photo.jpg.
        Assert.Equal(47, files.Count);
        for (int i = 1; i <= 45; i++)
        {
            Assert.Equal((uint)i * 100, files["file" + i + ".txt"].Size);
        }
        Assert.Equal(10000U, files["A long file name for testing purposes.bin"].Size);
        Assert.Equal((uint)JpegSize, files["photo.jpg"].Size);
        // NTFS metadata files, whose names start with $, must not appear in the listing.
        Assert.DoesNotContain(root.DirectoryContents.Cast<FileSystemNode>(), n => n.Name.StartsWith("$"));
        // Carved files sit in a subdirectory of the root. Exactly one is expected: the dd copy in
        // free clusters. photo.jpg's own clusters are in use, so they are not carved.
        FileSystemFile jpeg = Assert.Single(root.DirectoryContents.OfType<FileSystemDirectory>().SelectMany(Files));
        Assert.True(jpeg.DeepScanned);
        Assert.Equal((uint)JpegSize, jpeg.Size);
        Assert.Equal(JpegCluster * 8UL, jpeg.StartSector);
    }

    // The JPEG carved from free clusters, file1.txt (resident) and photo.jpg (in clusters), written back.
    [Fact]
    public void RecoveredFilesEqualTheOriginals()
    {
        List<string> errors = new List<string>();
        NtfsScanner scanner = NewScanner(ScanDisk(), errors);
        FileSystemDirectory root = scanner.RunScan("D", 512, false);
        Dictionary<string, FileSystemFile> files = Files(root).ToDictionary(f => f.Name);

        // The private writers are called through reflection, behind the edition check. The carved
        // file goes into the Deep Scan subfolder; the two listed files go to the destination root.
        string destination = RecoverBehindTheCheck(scanner, "D", ("RecoverDeepScanFile", root.DirectoryContents.OfType<FileSystemDirectory>().SelectMany(Files).Single(), @"\Deep Scan"),
            ("RecoverNtfsFile", files["file1.txt"], ""), ("RecoverNtfsFile", files["photo.jpg"], ""));

        byte[] jpeg = new byte[] { 0xFF, 0xD8, 0xFF, 0xE0 }.Concat(Enumerable.Repeat((byte)'A', JpegSize - 6)).Concat(new byte[] { 0xFF, 0xD9 }).ToArray();
        Assert.Equal(Encoding.ASCII.GetBytes(string.Concat(Enumerable.Range(1, 50).Select(i => i + "\n"))).Take(100), File.ReadAllBytes(Path.Combine(destination, "file1.txt")));
        Assert.Equal(jpeg, File.ReadAllBytes(Path.Combine(destination, "photo.jpg")));
        // The carved file is written as File0001.jpg.
        Assert.Equal(jpeg, File.ReadAllBytes(Path.Combine(destination, "Deep Scan", "File0001.jpg")));
        Assert.Empty(errors);
    }

    // The root's $INDEX_ROOT made to give its index buffers, or its first entry, a size of 0, as on a corrupt volume: the
    // scan ends, and with the entry's size 0 the 29 files in the index buffers are still found.
    [Theory]
    [InlineData(false, 0, 29)]
    [InlineData(true, 29, 29)]
    public void ZeroSizeInTheIndexRootEndsTheScan(bool firstEntry, int fewestFiles, int mostFiles)
    {
        string disks = MakeNtfsDisk("echo x > f; for i in $(seq 1 30); do ntfscp -q $p f file$i.txt; done; rm f");
        using (FileStream volume = new FileStream(Path.Combine(disks, "disk1.img"), FileMode.Open))
        {
            byte[] boot = new byte[512], record = new byte[1024];
            volume.Position = NtfsStart;
            volume.Read(boot, 0, 512);
            // Offset 48 of the boot sector holds the $MFT's first cluster. The root directory is
            // MFT record 5, and records are 1024 bytes long.
            long rootRecord = NtfsStart + BitConverter.ToInt64(boot, 48) * 4096 + 5 * 1024;
            volume.Position = rootRecord;
            volume.Read(record, 0, 1024);
            // Offset 20 of a file record gives its first attribute. The loop follows each
            // attribute's length (at +4) until it reaches type 0x90, $INDEX_ROOT.
            int attr = BitConverter.ToUInt16(record, 20);
            while (BitConverter.ToUInt32(record, attr) != 0x90)
                attr += BitConverter.ToInt32(record, attr + 4);
            // Offset 20 of a resident attribute gives where its value starts.
            int root = attr + BitConverter.ToUInt16(record, attr + 20);
            // In the index root, +8 holds the index-buffer size, and +16 starts the index header.
            // The header's first field is the offset to the first entry, and that entry's 2-byte
            // length sits 8 bytes into the entry.
            volume.Position = rootRecord + (firstEntry ? root + 16 + BitConverter.ToInt32(record, root + 16) + 8 : root + 8);
            volume.Write(new byte[4], 0, firstEntry ? 2 : 4);
        }
        List<string> errors = new List<string>();
        NtfsScanner scanner = NewScanner(disks, errors);

        // The scan runs on its own task so that a loop on a zero size fails the test after 60 s
        // instead of hanging it.
        Task<FileSystemDirectory> scan = Task.Run(() => scanner.RunScan("D", 512, false));

        Assert.True(scan.Wait(60000), "the scan did not end");
        Assert.InRange(Files(scan.Result).Count(), fewestFiles, mostFiles);
    }

    // Sectors past the volume's end, then a full disk (/dev/full) to write to: the writer fails, says why and closes its file.
    [Fact]
    public unsafe void CarvedFileThatCannotBeReadOrWrittenFailsAndClosesItsFile()
    {
        List<string> errors = new List<string>();
        NtfsScanner scanner = NewScanner(MakeDisks(), errors);
        // The scan comes first, so the writer has a volume to read from when it is called.
        scanner.RunScan("D", 512, false);
        MethodInfo writer = typeof(NtfsScanner).GetMethod("RecoverDeepScanFile", BindingFlags.NonPublic | BindingFlags.Instance);
        scanner.BeginRecovery("D");
        try
        {
            scanner.SetDestinationFolder(NewTempFolder("dp5recover-"));
            // The volume has 16384 sectors, so a start sector of 20000 lies past its end and the
            // read fails.
            Assert.False((bool)writer.Invoke(scanner, new object[] { new FileSystemFile { Name = "past.jpg", DeepScanned = true, StartSector = 20000, Size = 1000 }, "", 1 }));
            Assert.True(Module1.openFile == null);

            // Writing a file named full into /dev targets /dev/full, where every write fails with
            // ENOSPC.
            scanner.SetDestinationFolder("/dev");
            Task<object> write = Task.Run(() => writer.Invoke(scanner, new object[] { new FileSystemFile { Name = "full", DeepScanned = true, StartSector = 0, Size = 6000 }, "", 2 }));
            Assert.True(write.Wait(60000), "the write did not end");
            Assert.False((bool)write.Result);
            Assert.True(Module1.openFile == null);
        }
        finally
        {
            scanner.EndRecovery();
        }
        // Only the first two messages are compared, in the order the two failures happened.
        Assert.Equal(new[] { "RecoverDeepScanFile: Failed to read the data for the file from the device being recovered",
            "Error in RecoverDeepScanFile : full err: No space left on device" }, errors.Take(2));
    }

    [Fact]
    public void ZeroedBootSectorGivesAnErrorMessage()
    {
        List<string> errors = new List<string>();
        // This zeroes the first sector of the volume, which is its boot sector.
        FileSystemDirectory root = NewScanner(MakeNtfsDisk("dd if=/dev/zero of=$p bs=512 count=1 conv=notrunc status=none"), errors).RunScan("D", 512, false);
        Assert.Empty(root.DirectoryContents);
        Assert.Contains("Unable to read partition Boot Sector due to corruption.", errors);
    }

    // One marker byte per cluster read through the run list, bufferClusters clusters at a time.
    static unsafe byte[] ReadRuns(byte[] runList, uint bufferClusters)
    {
        // idx is the read position in the encoded list, count is the number of runs unpacked,
        // runIdx carries the current run across dataFromDataRuns calls, and got is the bytes
        // filled by each call.
        uint idx = 0, count, runIdx = 0, got = 0;
        byte* buffer = stackalloc byte[(int)bufferClusters * 4096];
        List<byte> markers = new List<byte>();
        fixed (byte* list = runList)
        {
            DataRunUnpackedType* runs = Module1.unpackDataRuns(list, &idx, (uint)runList.Length, &count);
            // The reading state is reset before the first call, so one ReadRuns call does not
            // carry on from the last.
            Module1.initDataRunProcessing();
            bool more;
            do
            {
                more = Module1.dataFromDataRuns(runs, count, &runIdx, 0, buffer, bufferClusters * 4096, &got);
                // Every cluster is filled with a single repeated marker, so one byte per 4096
                // bytes read is enough to identify it.
                for (uint i = 0; i < got; i += 4096)
                    markers.Add(buffer[i]);
            } while (more);
            Module1.free(runs);
        }
        return markers.ToArray();
    }

    [Fact]
    public unsafe void DataRunsAndFixUps()
    {
        string disks = MakeNtfsDisk("echo one > f; ntfscp -q $p f one.txt; echo two > f; ntfscp -q $p f two.txt; rm f");
        string image = Path.Combine(disks, "disk1.img");
        using (FileStream volume = new FileStream(image, FileMode.Open))
        {
            byte[] boot = new byte[512];
            volume.Position = NtfsStart;
            volume.Read(boot, 0, 512);
            // A broken fix-up in one.txt's record (the first one ntfscp makes, 64): the end of its first 512 bytes
            volume.Position = NtfsStart + BitConverter.ToInt64(boot, 48) * 4096 + 64 * 1024 + 510;
            volume.WriteByte(0xEE);
            // Clusters 1900, 1901, 1890 and 1895 filled with markers 1 to 4
            foreach (int[] marker in new[] { new[] { 1900, 1 }, new[] { 1901, 2 }, new[] { 1890, 3 }, new[] { 1895, 4 } })
            {
                volume.Position = NtfsStart + marker[0] * 4096L;
                volume.Write(Enumerable.Repeat((byte)marker[1], 4096).ToArray(), 0, 4096);
            }
        }
        List<string> errors = new List<string>();
        FileSystemDirectory root = NewScanner(disks, errors).RunScan("D", 512, false);
        // With its record's fix-up broken, one.txt is dropped and only two.txt is listed.
        Assert.Equal(new[] { "two.txt" }, Files(root).Select(f => f.Name));

        // The scan leaves the MFT's runs and geometry in Module1
        Module1.driveHandle = Module1.CreateFile(@"\\.\D:", false);
        try
        {
            MFTFileRecGenericType* two = Module1.mftRecFromFileRef(65);
            Assert.True(two != null);
            Module1.free(two);
            // The record with the broken fix-up gives null instead of a record.
            Assert.True(Module1.mftRecFromFileRef(64) == null);

            fixed (byte* negative = new byte[] { 0xF6, 0x00, 0x80 })
            {
                // F6 read as 1 signed byte is -10. The bytes 00 80 are little-endian 0x8000, which
                // is -32768 signed and 32768 unsigned.
                Assert.Equal(unchecked((ulong)-10), Module1.longintFromBytes(negative, 1, true));
                Assert.Equal(unchecked((ulong)-32768), Module1.longintFromBytes(negative + 1, 2, true));
                Assert.Equal(0x8000UL, Module1.longintFromBytes(negative + 1, 2, false));
            }
            // 2 clusters at 1900, 1 at 1900 - 10, 2 sparse, 1 at 1890 + 5
            byte[] runList = { 0x21, 0x02, 0x6C, 0x07, 0x11, 0x01, 0xF6, 0x01, 0x02, 0x11, 0x01, 0x05, 0x00 };
            uint idx = 0, count;
            fixed (byte* list = runList)
            {
                byte* runs = (byte*)Module1.unpackDataRuns(list, &idx, (uint)runList.Length, &count);
                Assert.Equal(4U, count);
                // Each unpacked run is 24 bytes, with its length at +8 and its offset at +16.
                // Offsets stay relative to the previous run (-10, 5), and a sparse run has offset
                // 0.
                Assert.Equal(new long[] { 2, 1900, 1, -10, 2, 0, 1, 5 }, Enumerable.Range(0, 8).Select(i => *(long*)(runs + i / 2 * 24 + 8 + i % 2 * 8)));
                Module1.free(runs);
            }
            // With a 2-cluster buffer, the reads give 1 and 2 (clusters 1900 and 1901), then 3
            // (1890), then zeros for the 2 sparse clusters, then 4 (1895 = 1890 + 5).
            Assert.Equal(new byte[] { 1, 2, 3, 0, 0, 4 }, ReadRuns(runList, 2));
            // The first run is 2 sparse clusters, read as zeros. The next offset, 1900, counts
            // from 0, so the third cluster's marker is 1.
            Assert.Equal(new byte[] { 0, 0, 1 }, ReadRuns(new byte[] { 0x01, 0x02, 0x21, 0x01, 0x6C, 0x07, 0x00 }, 4));
        }
        finally
        {
            // The field is cleared before closing, so Module1 does not keep a handle that has been
            // closed.
            void* handle = Module1.driveHandle;
            Module1.driveHandle = null;
            Module1.closeDevice(&handle);
        }
    }
}
