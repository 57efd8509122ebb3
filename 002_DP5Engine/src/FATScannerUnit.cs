/*
 * Scans a FAT volume for file entries, deleted ones included, and writes selected files back out
 * to a destination folder. RunScan resets the shared state and opens the raw volume. TurboScan
 * then runs three steps: ReadBootSector derives the volume geometry into Module1's static fields,
 * ReadClusterChains copies both FAT copies into unmanaged arrays in clusterChains, and ReadFat
 * walks the directory tree through FindChildren, building FileSystemDirectory and FileSystemFile
 * nodes with a condition for each deleted entry. DeepScan then covers the sectors that the first
 * FAT copy shows free. Later, RecoverSelection walks the tree and rebuilds each marked file either
 * by following the cached FAT chain (RecoverFatFile) or by reading contiguous sectors from its
 * StartSector (RecoverDeepScanFile), so clusterChains must still be alive at that point. The
 * single instance comes from Scanner, and DisposeManagedObjects frees the cached arrays.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;

/********************************************************************************
 * The FATScanner is used to scan for deleted files within a drive which uses a *
 * FAT File System.                                                             *
 ********************************************************************************/
namespace DP5Engine
{
    public partial class FatScanner: FileSystemScanner
    {

    #region Declarations

    /// <summary>
    /// The constructor is private, so the only way to get an instance is the Scanner property.
    /// </summary>
    private FatScanner(): base()
        {
        InitialiseBaseData();
        // FATType is a shared Module1 static, and it stays unknown until ReadBootSector classifies
        // the volume by its cluster count.
        Module1.FATType = TFileSystem.FAT_UNKNOWN;
        // The two FAT copies are assumed equal until ReadClusterChains compares them.
        clusHowDiff = TClusterDifferences.cdFAT_Exact;

        fileConditions = new String[3];
        fileConditions[0] = String.Empty;
        fileConditions[1] = "GC_";
        fileConditions[2] = "PC_";

        // If accessing a drive as an image then set a default sector size
        Module1.driveBytesPerSector = 512;
        // Recovery reads up to this many sectors at a time unless SetSectorsAtOnce says otherwise
        ReadSectorsAtOnce = 128;
        }


    /// <summary>
    /// With disposing true, the unmanaged FAT arrays are freed first, and the finally block still
    /// runs the base disposal if that freeing throws. With disposing false, only the base class is
    /// told.
    /// </summary>
    protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
        {
        if (disposing)
            {
            try
                {
                DisposeManagedObjects();
                }
            finally
                {
                base.Dispose(true);
                }
            }

        else
            {
            base.Dispose(false);
            }
        }


    /// <summary>
    /// The stored set is handed to DeepScan in RunScan, so it has to be set before a scan starts,
    /// or the field's null default is passed.
    /// </summary>
    public void SetFileTypes(SupportedFileTypeSet fileTypes)
        {
        _fileTypes = fileTypes;
        }

    #endregion


    #region Construction

    /// <summary>
    /// Only the static reference is dropped, and the next read of Scanner constructs a fresh
    /// instance through the private constructor.
    /// </summary>
    public static new void DestroyInstance()
        {
        scanner = null;
        }


    /// <summary>
    /// Lazily creates the single instance on first read and returns the same object until
    /// DestroyInstance clears it.
    /// </summary>
    public static FatScanner Scanner
        {
        get
            {
            if (scanner == null)
                {
                scanner = new FatScanner();
                }

            return scanner;
            }
        }


    /*
     * TURBO SCANNING
     * These methods are used to Turbo Scan the device following which a Deep Scan is
     * performed on all areas except where a file has been found.
     * NB. THIS REQUIRES THAT THE DEVICE HAS RECENT SUCCESSOR ARRAYS SO THAT FILES CAN
     *     BE IDENTIFIED.
     */
    //------------------------------------------------------------------------------------
    [return: MarshalAs(UnmanagedType.U1)]
    private Boolean TurboScan()
        {
        // Raises TurboScanStarting, reads the boot sector, caches both FATs and then walks the
        // directory tree. It returns true only when the boot sector was accepted, no stop was
        // requested after the FATs were cached, and ReadFat succeeded. It reports the elapsed time
        // in every case.
        MessageEventArgs msgData = null;
        DateTime startTime = DateTime.Now;

        Boolean result = false;
        this.OnTurboScanStarting(new EventArgs());
        // Everything later depends on the geometry this call stores in Module1, so the FATs and
        // directories are read only when it succeeds.
        if (ReadBootSector())
            {
            BootSectorAvailable = true;
            // read the cluster chains for the file...
            ReadClusterChains();

            // Now check flag to see if we are still running
            if (!CheckStop)
                {
                if (ReadFat())
                    {
                    OnTurboScanEnding(new EventArgs());
                    // FoundFileCount has been incremented by FindChildren for each file entry it
                    // met during the walk.
                    OnTurboFilesFound(new FilesFoundEventArgs(FoundFileCount));
                    result = true;
                    }                        // Turbo scan of FAT File system
                else
                    {
                    OnErrorMessage(new MessageEventArgs("Turbo scan: Unable to" +
                                            " scan directory entries due to" +
                                            " corruption."));
                    }
                }
            }                                                 // If ReadBootSector()
        else
            {
            BootSectorAvailable = false;
            errorNumber         = 11;
            OnErrorMessage(new MessageEventArgs("Turbo scan: Unable to read" +
                                         " partition Boot Sector due to" +
                                         " corruption."));
            }

        // The timing message is sent even when the scan failed or was stopped.
        DateTime endTime = DateTime.Now;
        TimeSpan elapsed = endTime.Subtract(startTime);
        String sElapsed = String.Format("Turbo Scan elapsed time was {0}",
                                        elapsed);
        // TimeSpan text ends in a fraction of seconds, and cutting at the last dot drops it. For
        // example, "...was 00:01:23.4567890" becomes "...was 00:01:23". When the fraction is zero
        // the text has no dot, and the whole string is kept.
        Int32 intDotLocation = sElapsed.LastIndexOf(".");
        if (intDotLocation < 0)
            {
            intDotLocation = sElapsed.Length;
            }
        msgData = new MessageEventArgs(sElapsed.Substring(0, intDotLocation));
        OnInfoMessage(msgData);

        return result;
        } // TurboScan()
    //------------------------------------------------------------------------------------



    #endregion

    #region Methods for Scanning and Recovery


    [return: MarshalAs(UnmanagedType.U1)]
    private unsafe Boolean ReadClusterChains()
        {
        // Fills clusterChains.FATlist1 and FATlist2 from FAT copies 0 and 1, each indexed by
        // cluster number, then records whether the copies differ. It always returns true.
        UInt32 fatEntry;
        UInt32 j, k;

        Module1.fFATSec = 0;


        // ----------------------------
        // First check FAT Table 1...
        // ----------------------------
        clusterChains.FATlist1 = (UInt32 *) Module1.malloc(Module1.numClusters * 4);
        // Zeroing matters because the loop starts at 2: slots 0 and 1 hold no cluster and must
        // read as free (0) for the checks in FindChildren and RunScan.
        Module1.memset(clusterChains.FATlist1, 0, Module1.numClusters * 4);
        clusterChains.FATlist1Count = Module1.numClusters;
        // for each cluster...
        for (j = 2; j < Module1.numClusters; j++)
            {
            fatEntry = Module1.ReadFatEntry(j, 0);
            // A nonzero errorNumber turns the entry into 0, which every later reader of the array
            // treats as a free cluster.
            if (errorNumber != 0)
                {
                fatEntry = 0;
                }

            if (j >= clusterChains.FATlist1Count)
                {
                clusterChains.FATlist1 =
                    (UInt32 *) Module1.realloc(clusterChains.FATlist1,
                                       (j + 1) * 4);
                clusterChains.FATlist1Count = j + 1;
                }

            *(clusterChains.FATlist1 + j) = fatEntry;
            // Raised once per cluster, so progress events come numClusters - 2 times per FAT copy.
            OnTurboScanProgress(null);
            }                                              // For j := 2 to NumClusters

        // ----------------------------
        // Next check FAT Table 2...
        // ----------------------------
        clusterChains.FATlist2 = (UInt32 *) Module1.malloc(Module1.numClusters * 4);
        Module1.memset(clusterChains.FATlist2, 0, Module1.numClusters * 4);
        clusterChains.FATlist2Count = Module1.numClusters;
        // for each cluster...
        for (j = 2; j < Module1.numClusters; j++)
            {
            fatEntry = Module1.ReadFatEntry(j, 1);
            if (errorNumber != 0)
                {
                fatEntry = 0;
                }

            if (j >= clusterChains.FATlist2Count)
                {
                clusterChains.FATlist2 =
                    (UInt32 *) Module1.realloc(clusterChains.FATlist2,
                                       (j + 1) * 4);
                clusterChains.FATlist2Count = j + 1;
                }

            *(clusterChains.FATlist2 + j) = fatEntry;
            OnTurboScanProgress(null);
            }                                              // For j := 2 to NumClusters

        // Now check the clusterChains and determine if one is bigger than the
        //    other
        if (clusterChains.FATlist1Count > clusterChains.FATlist2Count)
            {
            clusHowDiff = TClusterDifferences.cdFAT1_Higher;
            OnInfoMessage(new MessageEventArgs("FAT table 0 has more entries" +
                                               " than FAT table 1"));
            }
        else if (clusterChains.FATlist1Count == clusterChains.FATlist2Count)
            {
            clusHowDiff = TClusterDifferences.cdFAT_Exact;
            }
        else
            {
            clusHowDiff = TClusterDifferences.cdFAT1_Lower;
            OnInfoMessage(new MessageEventArgs("FAT table 1 has more entries" +
                                               " than FAT table 0"));
            }

        // The compare covers every slot, including the two zeroed ones. It doesn't stop at the
        // first difference, so the progress event fires once per slot either way.
        clustersDiff = false;
        if (clusHowDiff == TClusterDifferences.cdFAT_Exact)
            {
            for (k = 0; k < clusterChains.FATlist1Count; k++)
                {
                if (*(clusterChains.FATlist1 + k) !=
                           *(clusterChains.FATlist2 + k))
                    {
                    clustersDiff = true;
                    }

                OnTurboScanProgress(null);
                }

            // A difference is only reported. All later chain following in this class uses
            // FATlist1.
            if (clustersDiff)
                {
                OnInfoMessage(new MessageEventArgs("FAT tables 0 and 1 are same" +
                                              " length but have differences"));
                }
            }
        return true;
        }


    /// <summary>
    /// Starts the tree walk at the root. On FAT12/16, rootCluster is 0 and firstDirSectorNum is the
    /// fixed root region. On FAT32, both come from the boot sector's root cluster (see
    /// ReadBootSector). It returns true in all cases.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    private Boolean ReadFat()
        {
        FindChildren(RootDirectory, rootCluster, firstDirSectorNum);

        return true;

        } // ReadFat()


    /// <summary>
    /// Rebuilds one file from its directory entry. It gathers a cluster list from FATlist1,
    /// starting at fileSystemFile.Cluster, and then writes the clusters out in runs of adjacent
    /// clusters. A file can have fewer clusters than its recorded size needs; if the shortfall is
    /// more than 512 bytes, the size is cut down to the data found. It returns false on allocation
    /// failure or on the low-level exceptions caught below.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    private unsafe Boolean RecoverFatFile(FileSystemFile fileSystemFile, String subDirectory, Int32 fileNumber)
        {
        UInt32 * fatfilelist;
        UInt32 fatClus, i, k, n;
        UInt32 lastCluster, runSectors, sectorsToRead, bytesWritten, bytesToRead;
        UInt32 chainLength, fileClusterSize, fileClusterSizeWithGaps, runSector;
        Byte * pBuf;
        Boolean done, tmpBool, lResult;
        Int16 countAttempts;

        // These are set before the try block so the catch blocks can safely report lastCluster and
        // free the lists.
        lastCluster             = 0;
        lResult                 = false;
        fileClusterSizeWithGaps = 0;
        fatfilelist             = null;
        pBuf                    = null;

        try
            {
            // Work back along the FAT to find the start of a corrupted chain
            if (fileSystemFile.Corrupted)
                {
                // Steps backwards while the FAT entry of the cluster just before points at the
                // current start. For example, with start 10, FAT[9]=10 and FAT[8]=9, the start
                // moves to 9 and then to 8. If FAT[7]=0, it stops at 8. Zero, out-of-range or
                // unrelated entries end the walk.
                Boolean startFound = false;
                UInt32 startCluster = fileSystemFile.Cluster;
                while (!startFound)
                    {
                    if ((startCluster == 0) || (startCluster > clusterChains.FATlist1Count))
                        {
                        startFound = true;
                        }
                    else
                        {
                        UInt32 previous = *(clusterChains.FATlist1 + (startCluster - 1));
                        if ((previous == 0) || (previous > Module1.numClusters) ||
                               (previous < startCluster - 1) || (previous > startCluster))
                            {
                            startFound = true;
                            }
                        else
                            {
                            startCluster = previous - 1;
                            }
                        }
                    }

                // The widened start is written back onto the node, so it stays in effect for any
                // later recovery of the same node.
                fileSystemFile.Cluster = startCluster;
                }

            fatClus        = fileSystemFile.Cluster;
            chainLength             = 0;
            runSectors = 0;
            // The cluster list starts with room for one entry and grows by one entry per appended
            // cluster. chainLength counts the entries used.
            fatfilelist    = (UInt32 *) Module1.malloc(4);

            if (fatfilelist == null)
                {
                OnErrorMessage(new MessageEventArgs("RecoverFatFile: Failed to" +
                                                         " allocate memory for" +
                                                         " storing cluster data"));
                return false;
                }

            *(fatfilelist + chainLength) = fatClus;
            chainLength++;           // chainLength points past the last element of the fatfilelist array

            // FindChildren gives RecordConditionGood to deleted entries whose first cluster
            // FATlist1 shows free. For those files the flag is true, and the zero entries that
            // follow are treated as the file running on into the next cluster.
            Boolean chainIsCorrupt = (fileSystemFile.Condition == RecordConditionGood);

            // A zero-size file skips the chain walk: fileClusterSizeWithGaps stays 0, the write
            // loop never runs, and an empty file is created.
            if (fileSystemFile.Size != 0)
                {
                UInt32 clcount = clusterChains.FATlist1Count;
                // Counts the first cluster's sectors before any FAT entry is followed.
                runSectors = runSectors + Module1.fatSectorsPerCluster;

                done = false;
                // Each pass reads the FAT entry of the last cluster. An end-of-chain value stops
                // the walk. Other values that pass the range checks are appended, and enough
                // clusters to cover Size also end the walk.
                while (!done && (fatClus < clcount))
                    {
                    // Get next cluster
                    lastCluster = fatClus;
                    fatClus     = *(clusterChains.FATlist1 + lastCluster);

                    if (Module1.isEndOfClusterChain(fatClus))
                        {
                        done = true;
                        }
                    else
                        {
                        // Some checks...
                        if ((fatClus <= clcount) && (fatClus <= Module1.numClusters))
                            {
                            // For a free (0) entry with the flag set, the next cluster number is
                            // assumed. This is how a deleted file, whose FAT entries are cleared,
                            // is rebuilt as a contiguous run.
                            if ((fatClus == 0) && (chainIsCorrupt))
                                {
                                fatClus = lastCluster + 1;

                                fatfilelist = (UInt32 *) Module1.realloc(fatfilelist,
                                                                      (chainLength + 1)
                                                                      * 4);

                                if (fatfilelist == null)
                                    {
                                    OnErrorMessage(new MessageEventArgs("RecoverFatFile:" +
                                                                             " Failed to" +
                                                                             " allocate" +
                                                                             " memory" +
                                                                             " for" +
                                                                             " storing" +
                                                                             " cluster" +
                                                                             " data"));
                                    return false;
                                    }

                                *(fatfilelist + chainLength) = fatClus;
                                chainLength = chainLength + 1;

                                runSectors = runSectors + Module1.fatSectorsPerCluster;
                                }
                            else
                                {
                                // Without the zero case, a flagged file stops after this cluster,
                                // although the cluster itself is still appended below.
                                if (chainIsCorrupt)
                                    {
                                    done = true;
                                    }

                                // the second and third conditions here check for
                                // non-fragmented files on devices where the FAT tables
                                // are not well formed (as produced by some cameras etc.)
                                if ((fatClus < lastCluster - 1) ||
                                       (fatClus > lastCluster + 1))
                                    {
                                    fatfilelist = (UInt32 *) Module1.realloc(fatfilelist,
                                                                          (chainLength + 1)
                                                                          * 4);
                                    if (fatfilelist == null)
                                        {
                                        OnErrorMessage(new MessageEventArgs("RecoverFatFile:" +
                                                                                 " Failed to" +
                                                                                 " allocate" +
                                                                                 " memory" +
                                                                                 " for" +
                                                                                 " storing" +
                                                                                 " cluster" +
                                                                                 " data"));
                                        return false;
                                        }

                                    if (fatClus == 0)
                                        {
                                        fatClus = lastCluster + 1;
                                        }

                                    *(fatfilelist + chainLength) = fatClus;
                                    chainLength = chainLength + 1;

                                    runSectors = runSectors + Module1.fatSectorsPerCluster;
                                    }
                                else
                                    {
                                    fatfilelist = (UInt32 *) Module1.realloc(fatfilelist,
                                                                          (chainLength + 1)
                                                                          * 4);

                                    if (fatfilelist == null)
                                        {
                                        OnErrorMessage(new MessageEventArgs("RecoverFatFile:" +
                                                                                 " Failed to" +
                                                                                 " allocate" +
                                                                                 " memory" +
                                                                                 " for" +
                                                                                 " storing" +
                                                                                 " cluster" +
                                                                                 " data"));
                                        return false;
                                        }

                                    *(fatfilelist + chainLength) = fatClus;
                                    chainLength = chainLength + 1;

                                    runSectors = runSectors + Module1.fatSectorsPerCluster;
                                    }
                                }
                            }

                        // Sanity check - does the number of cluster's we have
                        // (converted to bytes) look like it will satisfy the size
                        // recorded in the directory entry? If there are more than
                        // this number of bytes, don't worry, we will deal with them
                        // later); if less and we hit the end of the FAT list, we
                        // will need more data anyway...
                        if (runSectors * Module1.fatBytesPerSector >= fileSystemFile.Size)
                            {
                            done = true;
                            }

                        // Values at or above numClusters aren't appended by the checks above, but
                        // the walk also has to end once a value is at or past the cached array, or
                        // it would keep following nothing.
                        if (fatClus > clusterChains.FATlist1Count)
                            {
                            done = true;
                            }
                        }
                    }                          // While not done

                // The space required to hold all the cluster data found, ie. a
                // file size estimate.
                fileClusterSizeWithGaps = chainLength * Module1.fatSectorsPerCluster * Module1.fatBytesPerSector;
                if (fileSystemFile.Size > fileClusterSizeWithGaps)
                    {
                    // Example with 6144 bytes found: a recorded size of 7000 is 856 bytes short,
                    // so the size becomes 6144. A size of 6500 is only 356 bytes short and is
                    // kept.
                    if (fileSystemFile.Size - fileClusterSizeWithGaps > 512)
                        {
                        fileSystemFile.Size = fileClusterSizeWithGaps;
                        }
                    }

                if (fileSystemFile.Size == 0)
                    {
                    fileSystemFile.Size = Module1.fatBytesPerSector * Module1.fatSectorsPerCluster * chainLength;
                    }
                }                              //  (fileSystemFile.Size != 0)

            // subDirectory is the parentPath built by RecoverSelection, a chain of "\name" parts,
            // so the file lands in the same relative folder under DestinationFolder.
            String fileDir = DestinationFolder + subDirectory;
            ForceDirectories(fileDir);
            String outFile = fileDir + "\\" + fileSystemFile.Name;

            Module1.fileOpen(outFile, false);

            // Write each run of consecutive clusters as consecutive sectors
            bytesToRead      = fileSystemFile.Size;
            i                = 0;
            runSectors   = 0;
            done          = false;

            while ((bytesToRead > 0) && (bytesToRead <= fileSystemFile.Size))
                {
                k = i;
                done = false;

                // Check for a count of sectors
                while (!done)
                    {
                    if (runSectors < ReadSectorsAtOnce)
                        {
                        runSectors = runSectors + Module1.fatSectorsPerCluster;

                        // At the last list entry, k stays on a cluster already counted in this
                        // run.
                        if (k == chainLength - 1)
                            {
                            done = true;
                            }
                        else if (*(fatfilelist + (k + 1)) != (*(fatfilelist + k) + 1))
                            {
                            // The next run starts at the next cluster in the list
                            k++;
                            done = true;
                            }
                        else
                            {
                            k++;
                            }
                        }
                    else
                        {
                        done = true;
                        }
                    }                // While not done DO

                // Only used for error messages and the single-cluster case below.
                lastCluster = *(fatfilelist + k);

                // Do not read more than the cluster data found, reject this value...
                if ((runSectors * Module1.fatBytesPerSector) > fileClusterSizeWithGaps)
                    {
                    if (Module1.fatBytesPerSector > 0)
                        {
                        runSectors = fileClusterSizeWithGaps / Module1.fatBytesPerSector + 1;
                        }
                    else
                        {
                        runSectors = fileClusterSizeWithGaps / 512 + 1;
                        }
                    }

                if ((k == chainLength - 1) && (runSectors == 0))
                    {
                    break;
                    }

                // The run is read from the first sector of cluster list[i], for runSectors
                // consecutive sectors.
                runSector     = Module1.clusterToSector(*(fatfilelist + i));
                sectorsToRead   = runSectors;
                fileClusterSize = sectorsToRead * Module1.fatBytesPerSector;

                if ((runSectors == 0) &&
                       ((Int32) bytesToRead == Module1.fatSectorsPerCluster * Module1.fatBytesPerSector))
                    {
                    sectorsToRead = Module1.fatSectorsPerCluster;
                    runSector   = Module1.clusterToSector(lastCluster + 1);
                    }


                // A buffer the size of this run. It is freed at the end of each pass.
                pBuf = (Byte *) Module1.malloc(fileClusterSize);
                if (pBuf == null)
                    {
                    OnErrorMessage(new MessageEventArgs("RecoverFatFile: Failed to" +
                                                     " allocate memory for" +
                                                     " reading data from file" +
                                                     " being recovered"));
                    Module1.free(fatfilelist);
                    Module1.fileClose();
                    return false;
                    }

                // Read it here...
                tmpBool = false;
                countAttempts = 0;

                // Up to three reads are tried. After the third failure, the buffer is zero-filled
                // and still written, so the output keeps its length and later runs stay at their
                // right offsets.
                while (!tmpBool && (countAttempts < 3))
                    {
                    tmpBool = Module1.readSectors(Module1.driveHandle,
                                  Module1.driveBytesPerSector,
                                  runSector,
                                  sectorsToRead,
                                  pBuf);

                    if (!tmpBool)
                        {
                        countAttempts++;

                        if (countAttempts == 3)
                            {
                            // Couldn't read the sectors - put zeroes there...
                            for (n = 0; n < fileClusterSize; n++)
                                {
                                *(pBuf + n) = 0;
                                }
                            }
                        }
                    }

                // The last run writes only what remains, so the file ends at Size and not on a
                // cluster boundary. For example, 5000 bytes remaining from a 6144-byte run writes
                // 5000 bytes.
                if (bytesToRead <= fileClusterSize)
                    {
                    bytesWritten = Module1.fileWrite(pBuf, 0, bytesToRead);
                    }
                else
                    {
                    bytesWritten = Module1.fileWrite(pBuf, 0, fileClusterSize);
                    }

                bytesToRead = bytesToRead - bytesWritten;

                done        = false;
                // k already points to the first cluster of the next run, as the inner loop leaves
                // it.
                i              = k;
                runSectors = 0;

                Module1.free(pBuf);
                }                       // While BytesToRead and BytesToRead <= FileSystemFile.Size

            Module1.fileClose();

            // Now Set the file attributes...
            FileAttributes origAttributes = FileAttributes.Normal;

            // 39 is 1 + 2 + 4 + 32, the read-only, hidden, system and archive bits of the FAT
            // attribute byte. The directory (16) and volume-label (8) bits are not carried over.
            if ((fileSystemFile.Attribute & 39) != 0)
                {
                if ((fileSystemFile.Attribute & 1) != 0)
                    {
                    origAttributes |= FileAttributes.ReadOnly;
                    }

                if ((fileSystemFile.Attribute & 2) != 0)
                    {
                    origAttributes |= FileAttributes.Hidden;
                    }

                if ((fileSystemFile.Attribute & 4) != 0)
                    {
                    origAttributes |= FileAttributes.System;
                    }

                if ((fileSystemFile.Attribute & 32) != 0)
                    {
                    origAttributes |= FileAttributes.Archive;
                    }
                }

            File.SetAttributes(outFile, origAttributes);
            Module1.free(fatfilelist);

            // Inform the user...
            OnRecoveryProgress(new ProgressEventArgs((UInt32) fileNumber));
            lResult = true;
            }                         // Try
        catch (LowLevelFileOpenException err)
            {
            // The message carries the last cluster that was reached, so a failure can be placed in
            // the chain.
            String message = String.Format(CultureInfo.InvariantCulture,
                                     "Error in RecoverFatFile : {0} err: {1}; lastCluster={2}",
                                     fileSystemFile.Name, err.Message, lastCluster);
            OnErrorMessage(new MessageEventArgs(message));
            OnErrorMessage(new MessageEventArgs(String.Format(CultureInfo.InvariantCulture,
                                              "Stack trace for exception : {0}",
                                              err.StackTrace)));
            Module1.free(fatfilelist);
            lResult = false;
            }
        catch (LowLevelSectorReadException err)
            {
            String message = String.Format(CultureInfo.InvariantCulture,
                                     "Error in RecoverFatFile : {0} err: {1}; lastCluster={2}",
                                     fileSystemFile.Name, err.Message, lastCluster);
            OnErrorMessage(new MessageEventArgs(message));
            OnErrorMessage(new MessageEventArgs(String.Format(CultureInfo.InvariantCulture,
                                              "Stack trace for exception : {0}",
                                              err.StackTrace)));
            lResult = false;
            }
        catch (LowLevelFileWriteException err)
            {
            String message = String.Format(CultureInfo.InvariantCulture,
                                     "Error in RecoverFatFile : {0} err: {1}; lastCluster={2}",
                                     fileSystemFile.Name, err.Message, lastCluster);
            OnErrorMessage(new MessageEventArgs(message));
            OnErrorMessage(new MessageEventArgs(String.Format(CultureInfo.InvariantCulture,
                                              "Stack trace for exception : {0}",
                                              err.StackTrace)));
            Module1.free(pBuf);
            Module1.free(fatfilelist);
            Module1.fileClose();
            lResult = false;
            }

        return lResult;
        } // RecoverFatFile



    /// <summary>
    /// Rebuilds a file found by the deep scan. It reads Size bytes from consecutive sectors
    /// starting at StartSector, with no FAT involved. It first tries one buffer for the whole file,
    /// then falls back to 4000-sector chunks and then to single sectors. Unlike RecoverFatFile, a
    /// read that fails three times aborts the file and returns false.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    private unsafe Boolean RecoverDeepScanFile(FileSystemFile fileSystemFile, String subDirectory, Int32 fileNumber)
        {
        UInt32 bytesToRead, deepSectorsPerChunk, bytesLeft;
        Byte * pBuf;
        Boolean lResult, tmpBool;
        Int16 j;
        UInt64 startSector;
        UInt32 offset, fileClusterSize;

        pBuf      = null;
        lResult   = false;
        tmpBool   = false;

        try
            {
            // We will now write the data for the file
            String subDir = DestinationFolder + subDirectory;
            ForceDirectories(subDir);
            String recoverFile = subDir + "\\" + fileSystemFile.Name;
            Module1.fileOpen(recoverFile, false);

            // Get the size of the File
            UInt32 fileSize    = fileSystemFile.Size;
            startSector        = fileSystemFile.StartSector;
            fileClusterSize    = fileSize;
            // 512 bytes is the fallback whenever no FAT sector size was read.
            UInt32 sectorSize  = (Module1.fatBytesPerSector > 0) ? Module1.fatBytesPerSector : 512u;

            // Sectors needed = ceil(size / sectorSize). For example, 5000 bytes at 512 bytes per
            // sector gives 9 sectors plus a remainder of 392, so 10 sectors and a 5120-byte
            // buffer.
            if (Module1.fatBytesPerSector > 0)
                {
                deepSectorsPerChunk = fileClusterSize / Module1.fatBytesPerSector;
                }
            else
                {
                deepSectorsPerChunk = fileClusterSize / 512;
                }

            if ((fileClusterSize % sectorSize) != 0)
                {
                deepSectorsPerChunk = deepSectorsPerChunk + 1;
                }

            // A null result is taken as the whole-file buffer not being available. fileClusterSize
            // then becomes the byte size of the smaller chunk.
            pBuf = (Byte *) Module1.malloc(deepSectorsPerChunk * sectorSize);
            if (pBuf == null)
                {
                // Ok try again - to read a smaller # sectors
                deepSectorsPerChunk = 4000;
                if (Module1.fatBytesPerSector > 0)
                    {
                    fileClusterSize = deepSectorsPerChunk * Module1.fatBytesPerSector;
                    }
                else
                    {
                    fileClusterSize = deepSectorsPerChunk * 512;
                    }

                pBuf = (Byte *) Module1.malloc(fileClusterSize);

                if (pBuf == null)
                    {
                    deepSectorsPerChunk = 1;

                    if (Module1.fatBytesPerSector > 0)
                        {
                        fileClusterSize = deepSectorsPerChunk * Module1.fatBytesPerSector;
                        }
                    else
                        {
                        fileClusterSize = deepSectorsPerChunk * 512;
                        }
                    // Ok read 1 sector at a time then
                    pBuf = (Byte *) Module1.malloc(fileClusterSize);
                    if (pBuf == null)
                        {
                        OnErrorMessage(new MessageEventArgs("RecoverDeepScanFile: Failed to" +
                                                         " allocate memory for" +
                                                         " reading data from file" +
                                                         " being recovered"));
                        Module1.fileClose();
                        return false;
                        }
                    }
                }

            bytesToRead = fileSize;

            // Now read in all the data for the file - reading in 1 chunk at a time...
            while (bytesToRead > 0)
                {
                // Example: with 4000-sector chunks of 2,048,000 bytes and a 5,000,000-byte file,
                // the third pass has 904,000 bytes left. That is 1765 full sectors plus 320 bytes,
                // so 1766 sectors are read and 904,000 bytes are written.
                if (bytesToRead < fileClusterSize)
                    {
                    fileClusterSize = bytesToRead;
                    UInt32 numSectors;
                    if (Module1.fatBytesPerSector > 0)
                        {
                        numSectors = fileClusterSize / Module1.fatBytesPerSector;
                        }
                    else
                        {
                        numSectors = fileClusterSize / 512;
                        }

                    deepSectorsPerChunk = numSectors;

                    UInt32 remainder;
                    if (Module1.fatBytesPerSector > 0)
                        {
                        remainder = fileClusterSize % Module1.fatBytesPerSector;
                        }
                    else
                        {
                        remainder = fileClusterSize % 512;
                        }

                    if (remainder != 0)
                        {
                        deepSectorsPerChunk = deepSectorsPerChunk + 1;
                        }
                    }

                tmpBool = false;
                j = 0;

                // Three attempts, with j counting them. Failing all three ends the recovery with
                // the partial file left on disk.
                while (((j < 3) && (!tmpBool)))
                    {
                    tmpBool = Module1.readSectors(Module1.driveHandle,
                                  Module1.driveBytesPerSector,
                                  startSector,
                                  deepSectorsPerChunk,
                                  pBuf);

                    j++;
                    }

                if (!tmpBool)
                    {
                    OnErrorMessage(new MessageEventArgs("RecoverDeepScanFile: Failed to" +
                                                     " read the data for the file" +
                                                     " from the device being" +
                                                     " recovered"));
                    Module1.free(pBuf);
                    Module1.fileClose();
                    return false;
                    }

                bytesToRead = bytesToRead - fileClusterSize;

                // The next chunk starts directly after the sectors just read, which keeps the file
                // contiguous on the device.
                startSector = startSector + deepSectorsPerChunk;

                // Write the chunk out to the file
                bytesLeft = fileClusterSize;
                offset = 0;
                UInt32 bytesWritten;
                // fileWrite can write fewer bytes than asked, so the loop repeats from the
                // advanced offset until the chunk is fully written.
                while (bytesLeft > 0)
                    {
                    bytesWritten = Module1.fileWrite(pBuf, offset, bytesLeft);

                    bytesLeft = bytesLeft - bytesWritten;
                    offset = offset + bytesWritten;
                    }

                // Inform the user to what we have done
                OnRecoveryProgress(new ProgressEventArgs((UInt32) fileNumber));
                }

            Module1.free(pBuf);
            Module1.fileClose();

            // Now Set the file attributes...
            FileAttributes origAttributes = FileAttributes.Normal;
            // Same mask as in RecoverFatFile: read-only, hidden, system and archive (1 + 2 + 4 +
            // 32 = 39).
            if ((fileSystemFile.Attribute & 39) != 0)
                {
                if ((fileSystemFile.Attribute & 1) != 0)
                    {
                    origAttributes |= FileAttributes.ReadOnly;
                    }

                if ((fileSystemFile.Attribute & 2) != 0)
                    {
                    origAttributes |= FileAttributes.Hidden;
                    }

                if ((fileSystemFile.Attribute & 4) != 0)
                    {
                    origAttributes |= FileAttributes.System;
                    }

                if ((fileSystemFile.Attribute & 32) != 0)
                    {
                    origAttributes |= FileAttributes.Archive;
                    }
                }

            File.SetAttributes(recoverFile, origAttributes);
            lResult = true;
            }
        catch (LowLevelFileOpenException err)
            {
            String message = String.Format(CultureInfo.InvariantCulture,
                                     "Error in RecoverDeepScanFile : {0} err: {1}",
                                     fileSystemFile.Name, err.Message);
            OnErrorMessage(new MessageEventArgs(message));
            OnErrorMessage(new MessageEventArgs(String.Format(CultureInfo.InvariantCulture,
                                              "Stack trace for exception : {0}",
                                              err.StackTrace)));
            lResult = false;
            }
        catch (LowLevelSectorReadException err)
            {
            String message = String.Format(CultureInfo.InvariantCulture,
                                     "Error in RecoverDeepScanFile : {0} err: {1}",
                                     fileSystemFile.Name, err.Message);
            OnErrorMessage(new MessageEventArgs(message));
            OnErrorMessage(new MessageEventArgs(String.Format(CultureInfo.InvariantCulture,
                                              "Stack trace for exception : {0}",
                                              err.StackTrace)));
            lResult = false;
            }
        catch (LowLevelFileWriteException err)
            {
            String message = String.Format(CultureInfo.InvariantCulture,
                                     "Error in RecoverDeepScanFile : {0} err: {1}",
                                     fileSystemFile.Name, err.Message);
            OnErrorMessage(new MessageEventArgs(message));
            OnErrorMessage(new MessageEventArgs(String.Format(CultureInfo.InvariantCulture,
                                              "Stack trace for exception : {0}",
                                              err.StackTrace)));
            Module1.free(pBuf);
            Module1.fileClose();
            lResult = false;
            }

        return lResult;
        } // RecoverDeepScanFile


    /// <summary>
    /// Deleted entries keep their marker byte, which FindChildren turns into the character U+00E5
    /// at the start of the name. This swaps that leading character for the deleted character held
    /// in Module1, choosing the multi-byte one when useMultiByte is set. Names without the leading
    /// character are returned unchanged.
    /// </summary>
    private unsafe String ReplaceDeletedCharacter(String fileName)
        {
        String newFileName           = null;
        String removeDeletedCharacter;

        // Modify the name to remove the DeletedCharacter character
        // (character 229).
        removeDeletedCharacter = new String('\u00E5', 1);
        newFileName            = fileName;

        if (fileName.StartsWith(removeDeletedCharacter, StringComparison.Ordinal))
            {
            newFileName = fileName.Substring(removeDeletedCharacter.Length);
            Char * DeleteChar;
            if (useMultiByte)
                {
                DeleteChar = Module1.multiByteDeletedChar;
                }
            else
                {
                DeleteChar = Module1.deletedChar;
                }

            // The String(char*) constructor copies characters up to the first NUL, so Module1's
            // deleted character must be NUL-terminated.
            String addDeletedCharacter = new String(DeleteChar);

            newFileName = String.Concat(addDeletedCharacter, newFileName);
            }

        return newFileName;
        } // ReplaceDeletedCharacter()


    /// <summary>
    /// Reads FAT copy 0 entries 2 to 15 (14 entries) directly, not from the cached arrays. Entries
    /// equal to rootCluster are skipped. Any other entry for which clusterValueType returns 1 makes
    /// the result false and ends the loop. If none does, the result is true.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    protected override Boolean WasItQuickFormatted()
        {
        Int32 i;
        Boolean allFree;
        Int32 tmpClus;

        allFree    = true;
        Int32 extend = 16;
        for (i = 2; (i < extend) && allFree; i++)
            {
            tmpClus = (Int32) Module1.ReadFatEntry((UInt32) i, 0);

            if (tmpClus != (Int32) rootCluster)
                {
                if (Module1.clusterValueType(Module1.FATType, (UInt32) tmpClus) == 1)
                    {
                    allFree = false;
                    }
                }
            }

        return allFree;
        } // WasItQuickFormatted()


    /// <summary>
    /// Recursively recovers every node in the tree whose Recover flag is set, numbering each one
    /// through RecoverFileNo. The result is false in the lite edition, for a null start, or if any
    /// single recovery failed. A failure doesn't stop the rest. A stop request ends the loop and
    /// returns what has been gathered so far.
    /// </summary>
    [return: MarshalAs(UnmanagedType.U1)]
    public override Boolean RecoverSelection(FileSystemDirectory startingAtDirectory, String parentPath)
        {
        Boolean result = false;

        if (AppConfig.LiteEdition || (startingAtDirectory == null))
            {
            return result;
            }

        // parentPath is the relative folder for this level. It starts empty and gains "\name" per
        // directory, for example "\DCIM\100CAM".
        if (parentPath == null)
            {
            parentPath = String.Empty;
            }

        result = true;
        for (Int32 i = 0; i < startingAtDirectory.DirectoryContents.Count; i++)
            {
            if (CheckStop)
                {
                break;
                }

            FileSystemNode node = (FileSystemNode) startingAtDirectory.DirectoryContents[i];
            String nodeType = node.GetType().Name;

            // Directories are told apart by their exact type name, and any other node is cast to
            // FileSystemFile.
            if (nodeType.Equals("FileSystemDirectory"))
                {
                String childPath = parentPath + "\\" + node.Name;
                if (!RecoverSelection((FileSystemDirectory) node, childPath))
                    {
                    result = false;
                    }
                }
            else
                {
                FileSystemFile file = (FileSystemFile) node;
                Boolean enoughSpace = false;
                Boolean deepScanned = file.DeepScanned;

                if (file.Recover)
                    {
                    // The number counts files that are selected, whether or not they are later
                    // written.
                    RecoverFileNo = RecoverFileNo + 1;

                    // The space check needs a size. A zero-size file is always let through.
                    if (file.Size != 0)
                        {
                        enoughSpace = FileSystemScanner.EnoughSpace(DestinationFolder, file.Size);
                        if (!enoughSpace)
                            {
                            String filePath = parentPath + "\\" + file.Name;
                            String message = String.Format(CultureInfo.InvariantCulture,
                                                 "Insufficient space in {0} for file {1} ({2} bytes)",
                                                 DestinationFolder, filePath, file.Size);
                            OnErrorMessage(new MessageEventArgs(message));
                            }
                        }
                    else
                        {
                        enoughSpace = true;
                        }
                    }

                // enoughSpace stays false for unselected files, so this test also skips them.
                if (enoughSpace)
                    {
                    Boolean recovered;
                    // DeepScanned picks the reader: contiguous sectors from StartSector, or the
                    // FAT chain from Cluster.
                    if (deepScanned)
                        {
                        recovered = RecoverDeepScanFile(file, parentPath, (Int32) RecoverFileNo);
                        }
                    else
                        {
                        recovered = RecoverFatFile(file, parentPath, (Int32) RecoverFileNo);
                        }

                    if (!recovered)
                        {
                        result = false;
                        }
                    }
                }
            }

        return result;
        } // RecoverSelection()


    #endregion



    #region Properties and Events

    /// <summary>
    /// Set by ReadBootSector as the first sector after the reserved area, the FATs and the FAT12/16
    /// root region. RunScan hands it to DeepScan as the start of the area to scan.
    /// </summary>
    public static UInt32 FirstDataSector
        {
        get
            {
            return firstDataSector;
            }
        }

    /// <summary>
    /// True when ReadBootSector counted 65525 or more clusters.
    /// </summary>
    public static Boolean Fat32Device
        {
        [return: MarshalAs(UnmanagedType.U1)]
        get
            {
            return fat32Device;
            }
        }


    // Events
    public event EventHandler<MessageEventArgs> AdvancedError;
    protected void OnAdvancedError(MessageEventArgs eventData)
        {
        // The handler is copied to a local first, so an unsubscribe between the null check and the
        // call cannot leave a null to invoke.
        EventHandler<MessageEventArgs> handler = AdvancedError;
        if (handler != null)
            {
            handler(this, eventData);
            }
        }


    //----
    public event EventHandler<DeepScanProgressEventArgs> AdvancedProgress;
    protected void OnAdvancedProgress(DeepScanProgressEventArgs eventData)
        {
        // Same local-copy pattern as OnAdvancedError.
        EventHandler<DeepScanProgressEventArgs> handler = AdvancedProgress;
        if (handler != null)
            {
            handler(this, eventData);
            }
        }
    #endregion

    /// <summary>
    /// Result of comparing FATlist1Count with FATlist2Count in ReadClusterChains. Lower and Higher
    /// describe FAT copy 0 relative to copy 1.
    /// </summary>
    private enum TClusterDifferences
        {
        cdFAT_Exact   = 0,
        cdFAT1_Lower  = 1,
        cdFAT1_Higher = 2
        }

    /// <summary>
    /// Chooses between Module1's multi-byte and single-byte deleted character in
    /// ReplaceDeletedCharacter.
    /// </summary>
    private Boolean useMultiByte;

    /// <summary>
    /// Set when both FAT copies have the same length but at least one slot differs.
    /// </summary>
    private Boolean clustersDiff;
    /// <summary>
    /// Replaced on each ReadBootSector and cleared by DisposeManagedObjects.
    /// </summary>
    private FatBootSector bootSector;

    private TClusterDifferences clusHowDiff;

    /// <summary>
    /// Holds the two unmanaged FAT arrays and their counts. This class owns them: RunScan replaces
    /// the holder and DisposeManagedObjects frees the arrays.
    /// </summary>
    private TClusterChains clusterChains;

    /// <summary>
    /// Reset to 0 by RunScan. A nonzero value makes ReadClusterChains store every entry as free.
    /// </summary>
    private Int32 errorNumber;
    private string[] fileConditions;
    /// <summary>
    /// firstDirSectorNum is the first sector of the root directory: the fixed region on FAT12/16,
    /// or the first sector of the root cluster on FAT32. rootCluster is 0 on FAT12/16.
    /// rootDirSectors is the size of the fixed root region, and it is 0 on FAT32.
    /// </summary>
    private UInt32 firstDirSectorNum,
        rootCluster,
        rootDirSectors;

    /// <summary>
    /// The larger of the boot sector's 16-bit and 32-bit sector counts, whichever is nonzero.
    /// </summary>
    private UInt64 totalSectors;

    private SupportedFileTypeSet _fileTypes = null;

    // No. of times to update the progress bar (to avoid updating it
    // too frequently and causing a performance degradation)
    private static int ProgressUpdateFrequency = 4;
    private static uint MaximumClusterSize = 65536;

    private static FatScanner scanner = null;

    // Variables for storing info about the device being scanned
    private static uint firstDataSector;
    /// <summary>
    /// Static, so the Fat32Device property can report the last scanned volume without an instance.
    /// </summary>
    private static Boolean fat32Device;
    

    // Reads sector 0 of the volume and sets the geometry that the scan and Module1's FAT helpers read; false when it
    // is not a FAT boot sector.
    [return: MarshalAs(UnmanagedType.U1)]
    protected override unsafe Boolean ReadBootSector()
        {
        // FatBootSector is built only after this read succeeds, and its fields are checked right
        // away.
        if (!Module1.readBootSector(Module1.driveHandle, Module1.driveBytesPerSector, 0, false))
            {
            return false;
            }

        bootSector = new FatBootSector();
        // In each pair, the 16-bit field is 0 on FAT32, so the 32-bit field is used instead.
        UInt32 fatSize = (bootSector.FatSize != 0) ? bootSector.FatSize : bootSector.FatSize32;
        totalSectors = (bootSector.TotalSectors != 0) ? bootSector.TotalSectors : bootSector.TotalSectors32;
        // These zero checks protect the divisions below.
        if ((bootSector.BytesPerSector == 0) || (bootSector.SectorsPerCluster == 0) ||
               (bootSector.NumberOfFats == 0) || (fatSize == 0))
            {
            return false;
            }

        // The root directory size rounded up to whole sectors. For example, 224 entries × 32 bytes
        // = 7168 bytes, which at 512 bytes per sector is 14 sectors. FAT32 has 0 root entries,
        // which gives 0.
        rootDirSectors    = ((UInt32) bootSector.RootEntryCount * 32 + bootSector.BytesPerSector - 1) /
                            bootSector.BytesPerSector;
        // Example: 1 reserved sector plus 2 FATs of 9 sectors puts the root region at sector 19
        // and the data area at 19 + 14 = 33.
        firstDirSectorNum = bootSector.ReservedSectors + bootSector.NumberOfFats * fatSize;
        firstDataSector   = firstDirSectorNum + rootDirSectors;
        if (firstDataSector >= totalSectors)
            {
            return false;
            }

        Module1.fatBytesPerSector    = bootSector.BytesPerSector;
        Module1.fatSectorsPerCluster = bootSector.SectorsPerCluster;
        Module1.fatFirstSector       = bootSector.ReservedSectors;
        Module1.fatSizeSectors       = fatSize;
        Module1.totalDataSectors     = (UInt32) totalSectors - firstDataSector;

        UInt32 clusterCount = Module1.totalDataSectors / Module1.fatSectorsPerCluster;
        // Cluster numbers run from 2 to clusterCount + 1: numClusters is one past the last
        Module1.numClusters = clusterCount + 2;
        // The type follows the cluster count with the FAT thresholds 4085 and 65525, not any type
        // label. For example, 2,000,000 data sectors at 8 sectors per cluster gives 250,000
        // clusters, which is FAT32.
        if (clusterCount < 4085)
            {
            Module1.FATType = TFileSystem.FAS_FAT12;
            }
        else if (clusterCount < 65525)
            {
            Module1.FATType = TFileSystem.FAS_FAT16;
            }
        else
            {
            Module1.FATType = TFileSystem.FAS_FAT32;
            }

        fat32Device = (Module1.FATType == TFileSystem.FAS_FAT32);
        rootCluster = 0;
        if (fat32Device)
            {
            rootCluster       = bootSector.RootCluster;
            // On FAT32 the root is an ordinary cluster chain, so this is worked out only after the
            // geometry fields above have been stored.
            firstDirSectorNum = Module1.clusterToSector(rootCluster);
            }

        return true;
        } // ReadBootSector()


    public override unsafe FileSystemDirectory RunScan(String driveLetter, UInt32 bytesPerSector, [MarshalAs(UnmanagedType.U1)] Boolean isFat32Partition)
        {
        // The scanner is reused from scan to scan: start from fresh data
        InitialiseBaseData();
        // Frees the arrays left by an earlier scan before a new, empty holder replaces them.
        DisposeManagedObjects();
        clusterChains = new TClusterChains();
        errorNumber = 0;
        RootDirectory.Name = driveLetter + ":";
        Module1.driveBytesPerSector = bytesPerSector;
        // Opens the raw volume through the Windows \\.\X: device path, for example \\.\E: for
        // drive letter E.
        Module1.driveHandle = Module1.CreateFile(String.Format(CultureInfo.InvariantCulture, @"\\.\{0}:",
                                                               driveLetter), false);
        Scanning = true;
        try
            {
            // The deep scan runs only after a successful turbo scan with no stop requested.
            if (TurboScan() && !CheckStop)
                {
                // The deep scan passes over the clusters that the FAT holds in use
                DeepScan(_fileTypes, firstDataSector, Module1.totalDataSectors, Module1.fatBytesPerSector,
                         Module1.fatSectorsPerCluster, ProgressUpdateFrequency,
                         sector =>
                             {
                             // The predicate marks a sector to skip when its cluster has a nonzero
                             // FAT1 entry. For example, a sector in cluster 100 with FATlist1[100]
                             // = 101 belongs to a live chain.
                             UInt32 cluster = Module1.sectorToCluster(sector);
                             return (cluster < clusterChains.FATlist1Count) &&
                                    (*(clusterChains.FATlist1 + cluster) != 0);
                             });
                }
            }
        finally
            {
            // The shared handle is cleared before closing, so no Module1 call uses it afterwards.
            // closeDevice gets the address of the local copy.
            void* handle = Module1.driveHandle;
            Module1.driveHandle = null;
            Module1.closeDevice(&handle);
            Scanning = false;
            }

        // The tree is returned even when the scan failed or stopped early, and it then holds
        // whatever was found.
        return RootDirectory;
        } // RunScan()


    // Walks a directory: the fixed root region when cluster is 0, else the cluster chain from cluster (sector is
    // its first sector). Each entry becomes a file or directory node; subdirectories are walked in turn.
    private unsafe void FindChildren(FileSystemDirectory directory, UInt32 cluster, UInt32 sector)
        {
        // The FAT12/16 root region is read in one pass. Cluster directories are read one cluster
        // per pass.
        UInt32 sectorsToRead = (cluster == 0) ? rootDirSectors : Module1.fatSectorsPerCluster;
        UInt32 bufferBytes   = sectorsToRead * Module1.fatBytesPerSector;
        Byte * buffer        = (Byte *) Module1.malloc(bufferBytes);
        String longName      = String.Empty;
        Byte longNameSum     = 0;
        Boolean endFound     = false;
        UInt32 clustersRead  = 0;

        directory.Cluster = cluster;
        while (!endFound && !CheckStop)
            {
            // A read failure ends this directory's walk, and the parent's walk carries on.
            if (!Module1.readSectors(Module1.driveHandle, Module1.fatBytesPerSector, sector, sectorsToRead, buffer))
                {
                OnErrorMessage(new MessageEventArgs("Turbo scan: " + Module1.getLastErrorMessage()));
                break;
                }

            // Each directory entry is 32 bytes.
            for (UInt32 offset = 0; (offset < bufferBytes) && !endFound && !CheckStop; offset += 32)
                {
                Byte * entry = buffer + offset;
                // A first byte of 0 marks the end of the directory, which also stops the walk from
                // following the chain any further.
                if (entry[0] == 0)
                    {
                    endFound = true;
                    break;
                    }

                FATNormalDirRecord dirEntry;
                Module1.mapNormalDirEntry(entry, offset, &dirEntry);
                // In the FAT format, an attribute whose low six bits equal 0x0F marks a long-name
                // entry. It is kept for the short entry that follows and not listed as a node.
                if ((dirEntry.Attr & 0x3F) == 0x0F)
                    {
                    // Long name parts come last part first
                    FATExtendedDirRecord longEntry;
                    Module1.mapLongDirEntry(entry, offset, &longEntry);
                    // Each long-name entry holds 13 UTF-16 characters, split 5 + 6 + 2. Text after
                    // a NUL, which is padding, is cut off.
                    String part = new String(longEntry.Name1, 0, 5) + new String(longEntry.Name2, 0, 6) +
                                  new String(longEntry.Name3, 0, 2);
                    if (part.IndexOf('\0') >= 0)
                        {
                        part = part.Substring(0, part.IndexOf('\0'));
                        }

                    // The 0x40 flag marks the entry that starts a new name, and each later entry
                    // is put in front. For example, "Holiday photo.jpeg" arrives as ".jpeg", then
                    // "Holiday photo".
                    longName    = ((longEntry.Ord & 0x40) != 0) ? part : part + longName;
                    longNameSum = longEntry.Chksum;
                    continue;
                    }

                Byte sum = 0;
                Char[] shortName = new Char[11];
                for (Int32 i = 0; i < 11; i++)
                    {
                    // The FAT long-name checksum over the 11 short-name bytes. If it doesn't match
                    // the long entries' checksum, the long name belongs to another entry and the
                    // short name is kept.
                    sum = (Byte) (((sum & 1) << 7) + (sum >> 1) + dirEntry.Name[i]);
                    shortName[i] = (Char) dirEntry.Name[i];
                    }

                // 05 stands for a first character E5 in a live entry
                if (shortName[0] == '\u0005')
                    {
                    shortName[0] = '\u00E5';
                    }

                // The 8.3 name is split and its space padding trimmed. For example, "README  TXT"
                // becomes "README.TXT", and an empty extension adds no dot.
                String name = new String(shortName, 0, 8).TrimEnd();
                String extension = new String(shortName, 8, 3).TrimEnd();
                if (extension.Length > 0)
                    {
                    name = name + "." + extension;
                    }

                // A deleted entry keeps its short name with the marker handled by
                // ReplaceDeletedCharacter, and the long name is not applied.
                Boolean deleted = (entry[0] == 0xE5);
                if (deleted)
                    {
                    name = ReplaceDeletedCharacter(name);
                    }
                else if ((longName.Length > 0) && (longNameSum == sum))
                    {
                    name = longName;
                    }

                // Cleared after each short entry, so long-name parts cannot attach to a later
                // entry.
                longName = String.Empty;
                if (((dirEntry.Attr & 0x08) != 0) || !Module1.isValidDirEntry(&dirEntry))
                    {
                    continue;                   // volume label, ".", ".." or not an entry
                    }

                // The first cluster is formed from its high and low words. The high word is 0 on
                // FAT12/16.
                UInt32 firstCluster = ((UInt32) dirEntry.FstClusHI << 16) | dirEntry.FstClusLO;
                // Live entries stay at condition 0. Only deleted entries get Good or Poor.
                Byte condition = 0;
                if (deleted)
                    {
                    // Poor when another file now holds the deleted entry's first cluster
                    Boolean clusterHeld = (firstCluster >= 2) && (firstCluster < clusterChains.FATlist1Count) &&
                                          (*(clusterChains.FATlist1 + firstCluster) != 0);
                    condition = (Byte) (clusterHeld ? RecordConditionPoor : RecordConditionGood);
                    }

                if ((dirEntry.Attr & 0x10) != 0)
                    {
                    FileSystemDirectory subDirectory = new FileSystemDirectory();
                    subDirectory.Name            = name;
                    subDirectory.ParentDirectory = directory;
                    subDirectory.Cluster         = firstCluster;
                    subDirectory.Sector          = Module1.clusterToSector(firstCluster);
                    subDirectory.Condition       = condition;

                    OnFoundDir(new FoundDirEventArgs(subDirectory.Name, true));
                    FoundDirectoryCount++;

                    // Walk it unless its data is gone or it is one of its own parents
                    Boolean looped = false;
                    // Example: a subdirectory entry that points back to its grandparent's cluster
                    // is added to the tree but not walked, which stops endless recursion.
                    for (FileSystemNode parent = directory; parent != null; parent = parent.ParentDirectory)
                        {
                        looped = looped || (parent.Cluster == firstCluster);
                        }

                    // Clusters below 2 hold no data, and a Poor directory's first cluster now
                    // belongs to another file, so neither is walked.
                    if ((firstCluster >= 2) && (condition != RecordConditionPoor) && !looped)
                        {
                        FindChildren(subDirectory, firstCluster, subDirectory.Sector);
                        }

                    // The directory is attached after its contents are walked, between the opening
                    // (true) and closing (false) FoundDir events.
                    FileSystemScanner.AddDirectoryToDirectory(directory, subDirectory);
                    OnFoundDir(new FoundDirEventArgs(subDirectory.Name, false));
                    }
                else
                    {
                    FileSystemFile file = new FileSystemFile();
                    file.Name            = name;
                    file.ParentDirectory = directory;
                    file.Cluster         = firstCluster;
                    file.Size            = dirEntry.FileSize;
                    file.Attribute       = dirEntry.Attr;
                    file.Timestamp       = dirEntry.WrtTime;
                    file.DateStamp       = dirEntry.WrtDate;
                    file.Condition       = condition;

                    OnFoundFile(new FoundFileEventArgs(file.Name));
                    FoundFileCount++;

                    FileSystemScanner.AddFileToDirectory(directory, file);
                    }
                }

            // Next cluster of the chain: none for the root region, past its end, or where the FAT holds it free (a
            // deleted directory's)
            clustersRead++;
            if ((cluster < 2) || (cluster >= clusterChains.FATlist1Count) || (clustersRead >= Module1.numClusters))
                {
                break;
                }

            // A deleted directory's FAT entries are 0, so only its first cluster is read.
            // End-of-chain values outside the cached array also stop the walk here.
            cluster = *(clusterChains.FATlist1 + cluster);
            if ((cluster < 2) || (cluster >= clusterChains.FATlist1Count))
                {
                break;
                }

            sector = Module1.clusterToSector(cluster);
            }

        Module1.free(buffer);
        // Marked as scanned even when a read failed or a stop cut the walk short.
        directory.Scanned = true;
        } // FindChildren()


    // Gives back what the last scan holds.
    private unsafe void DisposeManagedObjects()
        {
        // Freeing both arrays and then nulling the holder makes a second call do nothing.
        if (clusterChains != null)
            {
            Module1.free(clusterChains.FATlist1);
            Module1.free(clusterChains.FATlist2);
            clusterChains = null;
            }

        bootSector = null;
        } // DisposeManagedObjects()
}
}
