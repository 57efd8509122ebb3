/*
 * Builds small FAT disk images with a bash script using mkfs.fat, mtools, sfdisk and dd, then
 * points DP5_DISKS at the folder holding them. Scan then runs the shared FatScanner over volume C:
 * with a JPEG and a fixed-length signature, logging every event as text. Tests check the resulting
 * tree, the event order and counts, and the bytes found or recovered. MakeVolume must run before
 * Scan in each test, because it sets the variable the scan reads. The scanner is one instance
 * across tests, so handlers are detached after every scan.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using DP5Engine;
using Xunit;

public class FatScanTests : TempFolderTest
{
    // A disk image, alone in a folder that DP5_DISKS then names, whose one partition (MBR type `type`, at sector 2048,
    // so volume C:) is made by mkfs.fat with `mkfs` options on `sectors` sectors, then changed by the shell commands
    // `fill` run beside the files given (the volume is the file p: mtools -i p). Returns the volume's bytes.
    byte[] MakeVolume(int type, int sectors, string mkfs, string fill, params (string Name, byte[] Data)[] files)
    {
        // The disks folder ends up holding only disk.img. The work folder holds the volume file p,
        // the input files and the script.
        string disks = NewTempFolder("fatscan-"), work = NewTempFolder("fatscan-work-");
        foreach (var file in files) { File.WriteAllBytes(Path.Combine(work, file.Name), file.Data); }
        // With set -e, any failing command ends the script with a nonzero code, which the assert
        // below catches. For 16384 sectors, p is 8388608 bytes and disk.img is 18432 × 512 bytes:
        // 2048 leading sectors, then the partition. sfdisk takes the type in hex, and dd places p
        // at sector 2048 without truncating.
        File.WriteAllText(Path.Combine(work, "make.sh"), "set -e\nexport MTOOLS_SKIP_CHECK=1\n" +
            $"truncate -s {sectors * 512L} p\nmkfs.fat {mkfs} p >/dev/null\n{fill}\n" +
            $"truncate -s {(sectors + 2048) * 512L} {disks}/disk.img\n" +
            $"echo 'start=2048, type={type:x}' | sfdisk -q --no-reread --no-tell-kernel {disks}/disk.img >/dev/null\n" +
            $"dd if=p of={disks}/disk.img bs=512 seek=2048 conv=notrunc,sparse status=none\n");
        // The script is run from work, so p, make.sh and the input files resolve by their bare
        // names.
        Process script = Process.Start(new ProcessStartInfo("bash", "make.sh") { UseShellExecute = false, WorkingDirectory = work });
        script.WaitForExit();
        Assert.Equal(0, script.ExitCode);
        // Returns p, not disk.img, so offsets into these bytes count from the volume's start.
        // Writes to disk.img must add 2048 × 512.
        byte[] volume = File.ReadAllBytes(Path.Combine(work, "p"));
        // Set only after the script has succeeded. Scan and BeginRecovery find the disk through
        // it.
        Environment.SetEnvironmentVariable("DP5_DISKS", disks);
        return volume;
    }

    // FF D8 FF E0, size - 6 bytes holding no FF, FF D9.
    static byte[] Jpeg(int size) =>
        new byte[] { 0xFF, 0xD8, 0xFF, 0xE0 }.Concat(Enumerable.Range(0, size - 6).Select(i => (byte)(i % 251))).Concat(new byte[] { 0xFF, 0xD9 }).ToArray();

    static readonly byte[] FixedStart = Encoding.ASCII.GetBytes("DP5FIX");

    // JPEG (start FF D8 FF, end FF D9) and a fixed-length type of 700 bytes starting "DP5FIX".
    static SupportedFileTypeSet FileTypes()
    {
        SupportedFileTypeSet types = new SupportedFileTypeSet(true);
        // Turns raw bytes into the ByteValue collections that FileSignature takes.
        Func<byte[], Collection<ByteValue>> values = bytes => new Collection<ByteValue>(bytes.Select(b => new ByteValue { Value = b }).ToList());
        FileSignature jpeg = new FileSignature { StartSequence = values(new byte[] { 0xFF, 0xD8, 0xFF }) };
        jpeg.AddEndSequence(values(new byte[] { 0xFF, 0xD9 }));
        // With FixedLength set, a carved file of this type is cut at 700 bytes whatever follows.
        // The carving test checks this on a 2000-byte file.
        FileSignature fixedLength = new FileSignature { StartSequence = values(FixedStart), FixedLength = true, FileSize = 700 };
        foreach (var (extension, signature) in new[] { ("jpg", jpeg), ("bin", fixedLength) })
        {
            SupportedFileType type = new SupportedFileType { FileExtension = extension, AllowSearch = true };
            type.AddSignature(signature);
            types.AddFileType(type);
        }
        return types;
    }

    // RunScan of C: as the wizard runs it, its events written to `events` (each passed to onEvent too).
    static FileSystemDirectory Scan(List<string> events, Action<string> onEvent = null)
    {
        // Every handler is removed in finally. Otherwise a later test's scan would still log into
        // this test's list.
        FatScanner scanner = FatScanner.Scanner;
        void Log(string text) { events.Add(text); onEvent?.Invoke(text); }
        // NewItem true and false give "dir+" and "dir-". Tests use their order to see a folder
        // entered before it is left.
        EventHandler<FoundDirEventArgs> dir = (s, e) => Log((e.NewItem ? "dir+ " : "dir- ") + e.DirName);
        EventHandler<FoundFileEventArgs> file = (s, e) => Log("file " + e.FileName);
        EventHandler<MessageEventArgs> error = (s, e) => Log("error " + e.MessageText);
        EventHandler<DeepScanProgressEventArgs> progress = (s, e) => Log("progress " + e.SectorNumber + "/" + e.TotalSectors);
        EventHandler<EventArgs> deepStart = (s, e) => Log("deep start"), deepEnd = (s, e) => Log("deep end");
        EventHandler<FilesFoundEventArgs> turboFound = (s, e) => Log("turbo found " + e.FileCount), deepFound = (s, e) => Log("deep found " + e.FileCount);
        scanner.FoundDir += dir; scanner.FoundFile += file; scanner.ErrorMessage += error; scanner.DeepScanProgress += progress;
        scanner.DeepScanStarting += deepStart; scanner.DeepScanEnding += deepEnd; scanner.TurboFilesFound += turboFound; scanner.DeepFilesFound += deepFound;
        try
        {
            scanner.SetFileTypes(FileTypes());
            return scanner.RunScan("C", 512, false);
        }
        finally
        {
            scanner.FoundDir -= dir; scanner.FoundFile -= file; scanner.ErrorMessage -= error; scanner.DeepScanProgress -= progress;
            scanner.DeepScanStarting -= deepStart; scanner.DeepScanEnding -= deepEnd; scanner.TurboFilesFound -= turboFound; scanner.DeepFilesFound -= deepFound;
        }
    }

    /// <summary>
    /// Fails unless exactly one child has that name, and unless that child is of type T.
    /// </summary>
    static T Node<T>(FileSystemDirectory dir, string name) where T : FileSystemNode =>
        Assert.IsType<T>(Assert.Single(dir.DirectoryContents.Cast<FileSystemNode>(), n => n.Name == name));

    /// <summary>
    /// Cuts size bytes from the volume at sector × 512. For example, sector 4094 starts at byte
    /// 2096128.
    /// </summary>
    static byte[] Bytes(byte[] volume, ulong sector, uint size) => volume.Skip((int)sector * 512).Take((int)size).ToArray();

    [Fact]
    public void Fat16ScanFindsLiveDeletedAndCarvedFiles()
    {
        byte[] photo = Jpeg(1500);
        // MBR type 6 with a FAT16 volume of 16384 sectors and two sectors per cluster. GONE.TXT
        // and PHOTO.JPG are deleted after being written.
        byte[] volume = MakeVolume(6, 16384, "-F 16 -s 2",
            "mmd -i p ::DOCS\nmcopy -i p hello ::DOCS/HELLO.TXT\nmcopy -i p hello '::A long file name.txt'\n" +
            "mcopy -i p gone ::GONE.TXT\nmcopy -i p photo ::PHOTO.JPG\nmdel -i p ::GONE.TXT ::PHOTO.JPG",
            ("hello", Encoding.ASCII.GetBytes("Hello, world\n")), ("gone", new byte[3000]), ("photo", photo));
        List<string> events = new List<string>();

        FileSystemDirectory root = Scan(events);

        Assert.Equal("C:", root.Name);
        FileSystemFile hello = Node<FileSystemFile>(Node<FileSystemDirectory>(root, "DOCS"), "HELLO.TXT");
        Assert.Equal(13U, hello.Size);
        Assert.Equal(0x20, hello.Attribute);
        Assert.NotEqual(0, hello.DateStamp);
        Assert.Equal(0, hello.Condition);
        Assert.Equal(13U, Node<FileSystemFile>(root, "A long file name.txt").Size);
        // Deleted entries are expected with their first character shown as '_', so GONE.TXT
        // appears as _ONE.TXT.
        Assert.Equal(3000U, Node<FileSystemFile>(root, "_ONE.TXT").Size);
        FileSystemFile deletedPhoto = Node<FileSystemFile>(root, "_HOTO.JPG");
        Assert.Equal(1, deletedPhoto.Condition);
        FileSystemFile carved = Node<FileSystemFile>(Node<FileSystemDirectory>(root, "Deep Scan"), "File0001.jpg");
        Assert.True(carved.DeepScanned);
        Assert.Equal(1500U, carved.Size);
        // The carved JPEG starts at the deleted photo's first cluster. With two sectors per
        // cluster, cluster 5 maps to FirstDataSector + 6.
        Assert.Equal(FatScanner.FirstDataSector + (deletedPhoto.Cluster - 2) * 2, carved.StartSector);
        Assert.Equal(photo, Bytes(volume, carved.StartSector, carved.Size));
        Assert.True(events.IndexOf("dir+ DOCS") < events.IndexOf("dir- DOCS"));
        // Only directory entries raise file events, in directory order. The carved file is counted
        // by "deep found" instead.
        Assert.Equal(new[] { "file HELLO.TXT", "file A long file name.txt", "file _ONE.TXT", "file _HOTO.JPG" }, events.Where(e => e.StartsWith("file")));
        Assert.Contains("turbo found 4", events);
        Assert.Contains("deep found 1", events);
        Assert.DoesNotContain(events, e => e.StartsWith("error"));
    }

    // DIR made, A, B and C written, B deleted, DIR\BIG written over B's clusters and on past C, then DIR's other
    // entries, which span clusters with files between them. On FAT32 the next-free hint is cleared so that BIG goes
    // into the hole.
    [Theory]
    [InlineData(1, 4096, "-F 12 -s 1", "", new uint[] { 5, 6, 9, 10, 11 })]
    [InlineData(0x0C, 69632, "-F 32 -s 1", "printf '\\377\\377\\377\\377' | dd of=p bs=1 seek=1004 conv=notrunc status=none", new uint[] { 6, 7, 10, 11, 12 })]
    public void FragmentedChainsAreFollowed(int type, int sectors, string mkfs, string clearHint, uint[] bigChain)
    {
        // The twenty F files are copied after BIG, so DIR's entries span clusters with BIG's
        // clusters between them.
        MakeVolume(type, sectors, mkfs,
            "mmd -i p ::DIR\nmcopy -i p a ::A.BIN\nmcopy -i p b ::B.JPG\nmcopy -i p a ::C.BIN\nmdel -i p ::B.JPG\n" + clearHint +
            "\nmcopy -i p big ::DIR/BIG.BIN\nmcopy -i p F?? ::DIR/",
            new[] { ("a", new byte[1000]), ("b", Jpeg(1000)), ("big", Jpeg(2500)) }
                .Concat(Enumerable.Range(1, 20).Select(i => ($"F{i:D2}", new byte[10]))).ToArray());
        List<string> events = new List<string>();

        FileSystemDirectory root = Scan(events);

        // B's first cluster is BIG's now: found, but left out of the tree
        Assert.Contains("file _.JPG", events);
        Assert.Equal(new[] { "DIR", "A.BIN", "C.BIN" }, root.DirectoryContents.Cast<FileSystemNode>().Select(n => n.Name));
        FileSystemDirectory dir = Node<FileSystemDirectory>(root, "DIR");
        // DIR holds . and .., BIG and twenty F files: 23 entries of 32 bytes. With 512-byte
        // clusters (16 entries each), that fills two clusters, so reading DIR must follow its
        // chain.
        Assert.Equal(new[] { "BIG.BIN" }.Concat(Enumerable.Range(1, 20).Select(i => $"F{i:D2}")), dir.DirectoryContents.Cast<FileSystemNode>().Select(n => n.Name));
        FileSystemFile big = Node<FileSystemFile>(dir, "BIG.BIN");
        Assert.Equal(2500U, big.Size);
        Assert.Contains("deep found 0", events);

        // The chain is read from the FAT, so the device is opened first and released after. The
        // walk stops when clusterValueType gives 8, or at ten clusters so a looping chain cannot
        // hang the test.
        FatScanner.Scanner.BeginRecovery("C");
        List<uint> chain = new List<uint>();
        for (uint cluster = big.Cluster; chain.Count < 10 && Module1.clusterValueType(Module1.FATType, cluster) != 8; cluster = Module1.ReadFatEntry(cluster, 1))
        {
            chain.Add(cluster);
        }
        FatScanner.Scanner.EndRecovery();
        // BIG needs ceil(2500 / 512) = 5 clusters: two from B's hole, then three past C.
        Assert.Equal(bigChain, chain);
    }

    // DIR\BIG (over 128 sectors) written into the hole that B leaves and on past C; DIR\ONE, one cluster, and a JPEG
    // deleted: each is written back to its subfolder.
    [Fact]
    public void RecoveredFilesEqualTheOriginalsInTheirSubfolder()
    {
        // BIG's 100000 bytes need 98 two-sector clusters, 196 sectors. A.BIN's 3000 bytes take
        // three clusters, so B leaves a three-cluster hole.
        byte[] big = Enumerable.Range(0, 100000).Select(i => (byte)(i % 253)).ToArray(), one = Encoding.ASCII.GetBytes("One cluster\n"), photo = Jpeg(1500);
        MakeVolume(6, 16384, "-F 16 -s 2", "mmd -i p ::DIR\nmcopy -i p a ::A.BIN\nmcopy -i p a ::B.BIN\nmcopy -i p a ::C.BIN\nmdel -i p ::B.BIN\n" +
            "mcopy -i p big ::DIR/BIG.BIN\nmcopy -i p one ::DIR/ONE.TXT\nmcopy -i p photo ::PHOTO.JPG\nmdel -i p ::DIR/ONE.TXT ::PHOTO.JPG",
            ("a", new byte[3000]), ("big", big), ("one", one), ("photo", photo));
        FileSystemDirectory root = Scan(new List<string>()), dir = Node<FileSystemDirectory>(root, "DIR");

        // Each file is recovered through the named method. Results are read back from the returned
        // destination, under the subfolder given with that file.
        string destination = RecoverBehindTheCheck(FatScanner.Scanner, "C",
            ("RecoverFatFile", Node<FileSystemFile>(dir, "BIG.BIN"), @"\DIR"), ("RecoverFatFile", Node<FileSystemFile>(dir, "_NE.TXT"), @"\DIR"),
            ("RecoverDeepScanFile", Node<FileSystemFile>(Node<FileSystemDirectory>(root, "Deep Scan"), "File0001.jpg"), @"\Deep Scan"));

        Assert.Equal(big, File.ReadAllBytes(Path.Combine(destination, "DIR", "BIG.BIN")));
        Assert.Equal(one, File.ReadAllBytes(Path.Combine(destination, "DIR", "_NE.TXT")));
        Assert.Equal(photo, File.ReadAllBytes(Path.Combine(destination, "Deep Scan", "File0001.jpg")));
    }

    // OLD (holding KEEP.TXT) deleted; DIR\SUB's entry made to point at DIR itself.
    [Fact]
    public void DeletedDirectoriesAreWalkedAndLoopsAreNot()
    {
        byte[] volume = MakeVolume(6, 16384, "-F 16 -s 2", "mmd -i p ::DIR ::DIR/SUB ::OLD\nmcopy -i p keep ::OLD/KEEP.TXT\nmdeltree -i p ::OLD",
            ("keep", new byte[100]));
        // Code page 28591 maps each byte to one character, so string indexes equal volume byte
        // offsets. The search keys are the 11-byte short name followed by attribute byte 0x10.
        string text = Encoding.GetEncoding(28591).GetString(volume);
        int dirEntry = text.IndexOf("DIR        \u0010", StringComparison.Ordinal), subEntry = text.IndexOf("SUB        \u0010", StringComparison.Ordinal);
        using (FileStream disk = File.OpenWrite(Path.Combine(Environment.GetEnvironmentVariable("DP5_DISKS"), "disk.img")))
        {
            // Offset 26 of a short entry is FstClusLO. Copying DIR's low cluster word into SUB's
            // entry makes SUB point back at DIR. The 2048 × 512 shifts from volume offset to
            // disk.img offset.
            disk.Position = 2048 * 512 + subEntry + 26;
            disk.Write(volume, dirEntry + 26, 2);
        }
        List<string> events = new List<string>();

        FileSystemDirectory root = Scan(events);

        // OLD was removed with mdeltree, yet it and the file inside it are expected to be listed
        // as deleted (condition 1).
        FileSystemDirectory old = Node<FileSystemDirectory>(root, "_LD");
        Assert.Equal(1, old.Condition);
        Assert.Equal(1, Node<FileSystemFile>(old, "_EEP.TXT").Condition);
        // SUB now points at DIR, but the scan is expected to list it as empty instead of walking
        // back into DIR.
        Assert.Empty(Node<FileSystemDirectory>(Node<FileSystemDirectory>(root, "DIR"), "SUB").DirectoryContents);
    }

    // Ends on a sector's last byte (1024), across two sectors (1025), in the area's last sector (written past every
    // file), and at a fixed length (700 of 2000).
    [Fact]
    public void CarvingEndsAtTheSignatureEndOrFixedLength()
    {
        // Six signature bytes plus 1994 give 2000 bytes. Only the first 700 should be carved.
        byte[] fixedFile = FixedStart.Concat(new byte[1994].Select((b, i) => (byte)(i % 200))).ToArray();
        // Jpeg(1024) fills exactly two sectors, and Jpeg(1025) spills one byte into a third. The
        // dd copy lands in sectors 4094 and 4095, the last two of the 4096-sector volume.
        byte[] volume = MakeVolume(1, 4096, "-F 12 -s 1",
            "mcopy -i p j1024 ::J1.JPG\nmcopy -i p j1025 ::J2.JPG\nmcopy -i p fixed ::FIX.BIN\nmdel -i p ::J1.JPG ::J2.JPG ::FIX.BIN\n" +
            "dd if=j1024 of=p bs=512 seek=4094 conv=notrunc status=none",
            ("j1024", Jpeg(1024)), ("j1025", Jpeg(1025)), ("fixed", fixedFile));
        List<string> events = new List<string>();

        FileSystemDirectory deep = Node<FileSystemDirectory>(Scan(events), "Deep Scan");

        // Carved files are numbered in the order found, so the copy written at the end comes
        // fourth.
        var expected = new[] { ("File0001.jpg", Jpeg(1024)), ("File0002.jpg", Jpeg(1025)), ("File0003.bin", fixedFile.Take(700).ToArray()), ("File0004.jpg", Jpeg(1024)) };
        Assert.Equal(expected.Select(f => f.Item1), deep.DirectoryContents.Cast<FileSystemNode>().Select(n => n.Name));
        foreach (var (name, data) in expected)
        {
            FileSystemFile file = Node<FileSystemFile>(deep, name);
            Assert.Equal((uint)data.Length, file.Size);
            Assert.Equal(data, Bytes(volume, file.StartSector, file.Size));
        }
        Assert.Equal(4094UL, Node<FileSystemFile>(deep, "File0004.jpg").StartSector);
    }

    [Fact]
    public void StopEndsTheDeepScan()
    {
        // A JPEG copy is also written at sector 69630, near the end of the volume, where the deep
        // scan would carve it.
        MakeVolume(0x0C, 69632, "-F 32 -s 1", "mcopy -i p a ::A.BIN\ndd if=a of=p bs=512 seek=69630 conv=notrunc status=none", ("a", Jpeg(1000)));
        List<string> events = new List<string>();

        // StopScan is called from the first progress event.
        FileSystemDirectory root = Scan(events, e => { if (e.StartsWith("progress")) { FatScanner.Scanner.StopScan(); } });

        // Only one progress event arrives, "deep end" is still raised, and no Deep Scan folder
        // appears beside A.BIN.
        Assert.Single(events, e => e.StartsWith("progress"));
        Assert.Contains("deep end", events);
        Assert.Equal("A.BIN", Assert.Single(root.DirectoryContents.Cast<FileSystemNode>()).Name);
    }

    [Fact]
    public void ZeroedBootSectorGivesErrorMessages()
    {
        // Zeroes sector 0 of the volume, its boot sector, inside the script before the image is
        // assembled.
        MakeVolume(6, 16384, "-F 16 -s 2", "dd if=/dev/zero of=p bs=512 count=1 conv=notrunc status=none");
        List<string> events = new List<string>();

        FileSystemDirectory root = Scan(events);

        Assert.Empty(root.DirectoryContents);
        Assert.Contains("error Turbo scan: Unable to read partition Boot Sector due to corruption.", events);
        // With the boot sector unreadable, the deep scan is expected never to start.
        Assert.DoesNotContain("deep start", events);
    }
}
