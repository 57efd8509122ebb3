/*
 * Holds the state and helpers shared by the file-system scanners that derive from this class.
 * Derived classes supply boot-sector reading, quick-format detection, RunScan and
 * RecoverSelection, and build a tree of FileSystemDirectory and FileSystemFile records under
 * RootDirectory with the Add helpers. InitialiseBaseData resets counters and creates a fresh empty
 * root before a scan. BeginRecovery opens the volume into the shared Module1.driveHandle, and
 * EndRecovery closes it. DeepScan carves files by signature from unused sectors, reporting through
 * the events, and StopScan sets the volatile CheckStop flag that the scan loops poll.
 */
using System;
using System.IO;
using System.Globalization;
using System.Runtime.InteropServices;

namespace DP5Engine
{
    abstract public class FileSystemScanner : IDisposable
    {
        /// <summary>
        /// Values compared with FileSystemFile.Condition; AddFileToDirectory drops any file whose
        /// Condition equals RecordConditionPoor.
        /// </summary>
        protected static short RecordConditionGood = 1;
        protected static short RecordConditionPoor = 2;
        static FileSystemScanner scanner = null;
        /// <summary>
        /// Static, so every scanner shares it. The extract helpers store here the message of the
        /// last exception they swallowed instead of throwing, and ExceptionMessage reads it back. A
        /// later successful call does not clear it.
        /// </summary>
        static string unwantedExceptionMessage = null;
        bool recoveringFiles;
        bool scanning;
        bool stopScanning;
        FileSystemDirectory rootDir;
        uint foundDirCount;
        /// <summary>
        /// 1 MiB, 1,048,576 bytes: the free space EnoughSpace asks for when the caller passes 0.
        /// </summary>
        protected static uint DefaultSpaceRequirement = 1024U * 1024U;
        string destinationFolder;
        uint foundFileCount;
        /// <summary>
        /// Volatile so a loop polling CheckStop sees a value StopScan writes from another thread.
        /// </summary>
        volatile bool checkStop;
        bool quickFormatted;
        bool stopErase;
        bool bootSectorAvailable;
        uint recoverFileNo;
        /// <summary>
        /// Set through SetSectorsAtOnce; DeepScan does not use it and reads fixed 128-sector chunks
        /// instead.
        /// </summary>
        ushort readSectorsAtOnce;
        /// <summary>
        /// Each derived scanner implements these hooks; MarshalAs U1 marshals the bool results as
        /// one byte.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        abstract protected bool ReadBootSector();
        [return: MarshalAs(UnmanagedType.U1)]
        abstract protected bool WasItQuickFormatted();
        abstract public FileSystemDirectory RunScan(string driveLetter, uint bytesPerSector, [MarshalAs(UnmanagedType.U1)] bool isFat32Partition);
        [return: MarshalAs(UnmanagedType.U1)]
        abstract public bool RecoverSelection(FileSystemDirectory startingAtDirectory, string parentPath);

        /// <summary>
        /// Returns the extension as Path.GetExtension gives it, dot included (".txt"). When the
        /// name holds characters Path rejects, it returns an empty string and keeps the error text
        /// in ExceptionMessage.
        /// </summary>
        protected static string ExtractFileExtension(string fileName)
        {
            var fileExt = string.Empty;
            try
            {
                fileExt = Path.GetExtension(fileName);
            }
            catch (ArgumentException ex)
            {
                unwantedExceptionMessage = ex.Message;
            }
            return fileExt;
        }
        /// <summary>
        /// Returns the full path of the parent directory. The result is an empty string when there
        /// is no parent (GetParent gives null for a root such as C:\) or when the path is invalid,
        /// unreachable or not accessible; in the failure cases the message goes to
        /// ExceptionMessage.
        /// </summary>
        protected static string ExtractFilePath(string filePath)
        {
            DirectoryInfo dirInfo = null;
            string parentDirectory = string.Empty;
            try
            {
                dirInfo = Directory.GetParent(filePath);
                if (dirInfo != null)
                {
                    parentDirectory = dirInfo.FullName;
                }
            }
            catch (IOException ex)
            {
                unwantedExceptionMessage = ex.Message;
            }
            catch (ArgumentException ex)
            {
                unwantedExceptionMessage = ex.Message;
            }
            catch (UnauthorizedAccessException ex)
            {
                unwantedExceptionMessage = ex.Message;
            }
            return parentDirectory;
        }

        /// <summary>
        /// True only when the free space on drivePath is strictly greater than requiredSpace, or
        /// greater than DefaultSpaceRequirement when requiredSpace is 0. Example: with exactly
        /// 1,048,576 bytes free and requiredSpace 0 the result is false.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        protected static bool EnoughSpace(string drivePath, ulong requiredSpace)
        {
            ulong freeSpace = Module1.GetDiskSpace(DiskSpaceType.FreeSpace, drivePath);
            var result = false;

            if (requiredSpace == 0)
            {
                if (freeSpace > DefaultSpaceRequirement)
                {
                    result = true;
                }
            }
            else if (freeSpace > requiredSpace)
            {
                result = true;
            }
            return result;
        }

        /// <summary>
        /// Puts the child folder in the parent's contents and marks the parent as having
        /// subfolders. A null on either side does nothing, and the child's ParentDirectory is not
        /// set here.
        /// </summary>
        protected static void AddDirectoryToDirectory(FileSystemDirectory parentDirectory, FileSystemDirectory childDirectory)
        {
            if ((childDirectory == null) || (parentDirectory == null))
                { return; }
            parentDirectory.DirectoryContents.Add(childDirectory);
            parentDirectory.HasSubdirectories = true;
        }
        /// <summary>
        /// A null parent or file does nothing.
        /// </summary>
        protected static void AddFileToDirectory(FileSystemDirectory parentDirectory, FileSystemFile childFile)
        {
            if ((parentDirectory == null) || (childFile == null))
            { return; }
            // Keeps a file only if its condition is not poor and it either has a start cluster or
            // is empty. Example: Size 5000 with Cluster 0 is dropped, while Size 0 with Cluster 0
            // is kept. No counter is changed and HasSubdirectories is left alone.
            if ((childFile.Condition != RecordConditionPoor) && ((childFile.Cluster != 0) || (childFile.Size == 0)))
                { parentDirectory.DirectoryContents.Add(childFile); }
        }
        protected static string ExceptionMessage
        {
            get { return unwantedExceptionMessage; }
        }

        protected FileSystemScanner()
        {
 
        }
        #region Properties
        /// <summary>
        /// Each bool accessor in this region carries MarshalAs U1 so the value marshals as a single
        /// byte.
        /// </summary>
        protected bool RecoveringFiles
        { 
            [return: MarshalAs(UnmanagedType.U1)]
            get{return recoveringFiles;}
            [param: MarshalAs(UnmanagedType.U1)]
            set{recoveringFiles=value;}
        }
            

        protected bool Scanning
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get { return scanning; }
            [param: MarshalAs(UnmanagedType.U1)]
            set { scanning = value; }
        }
        protected bool StopScanning
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get { return stopScanning; }
            [param: MarshalAs(UnmanagedType.U1)]
            set { stopScanning = value; }
        }
        protected FileSystemDirectory RootDirectory
        {
            get { return rootDir; }
            set { rootDir = value; }
        }
        protected uint FoundDirectoryCount
        {
            get { return foundDirCount; }
            set { foundDirCount = value; }
        }
        protected string DestinationFolder
        {
            get { return destinationFolder; }
            set { destinationFolder = value; }
        }
        protected uint FoundFileCount
        {
            get { return foundFileCount; }
            set { foundFileCount = value; }
        }
        protected bool CheckStop
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get { return checkStop; }
            [param: MarshalAs(UnmanagedType.U1)]
            set { checkStop = value; }
        }
        protected bool QuickFormatted
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get { return quickFormatted; }
            [param: MarshalAs(UnmanagedType.U1)]
            set { quickFormatted = value; }
        }
        protected bool StopErase
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get { return stopErase; }
            [param: MarshalAs(UnmanagedType.U1)]
            set { stopErase = value; }
        }
        protected bool BootSectorAvailable
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get { return bootSectorAvailable; }
            [param: MarshalAs(UnmanagedType.U1)]
            set { bootSectorAvailable = value; }
        }
        protected uint RecoverFileNo
        {
            get { return recoverFileNo; }
            set { recoverFileNo = value; }
        }
        protected ushort ReadSectorsAtOnce
        {
            get { return readSectorsAtOnce; }
            set { readSectorsAtOnce = value; }
        }
        #endregion Properties

        #region Methods

        /// <summary>
        /// Resets per-scan state: clears the stop flag, destination and counters, then gives
        /// RootDirectory an empty FileSystemDirectory through ReinitialiseData, which replaces the
        /// null set just before. Scanning, StopScanning, QuickFormatted, StopErase and
        /// ReadSectorsAtOnce keep their values.
        /// </summary>
        protected void InitialiseBaseData()
        {
            CheckStop = false;
            DestinationFolder = null;
            FoundDirectoryCount = 0;
            FoundFileCount = 0;
            RootDirectory = null;
            RecoverFileNo = 0;
            ReinitialiseData();
        }
        /// <summary>
        /// Drops the current tree by replacing the root with an empty directory; counters are left
        /// unchanged.
        /// </summary>
        protected void ReinitialiseData()
        {
            RootDirectory = new FileSystemDirectory();
        }
        #endregion Methods

        #region Events
        /// <summary>
        /// The On methods below raise these on the calling thread; each one does nothing when no
        /// handler is attached.
        /// </summary>
        public event EventHandler<MessageEventArgs> InfoMessage;
        public event EventHandler<MessageEventArgs> ErrorMessage;
        public event EventHandler<ProgressEventArgs> RecoveryProgress;
        public event EventHandler<FilesFoundEventArgs> FilesFound;
        public event EventHandler<FilesFoundEventArgs> TurboFilesFound;
        public event EventHandler<FilesFoundEventArgs> DeepFilesFound;
        public event EventHandler<FoundFileEventArgs> FoundFile;
        public event EventHandler<FoundDirEventArgs> FoundDir;
        public event EventHandler<DeepScanProgressEventArgs> DeepScanProgress;
        public event EventHandler<EventArgs> TurboScanStarting;
        public event EventHandler<EventArgs> TurboScanEnding;
        public event EventHandler<EventArgs> DeepScanStarting;
        public event EventHandler<EventArgs> DeepScanEnding;
        public event EventHandler<EventArgs> TurboScanProgress;

        #region FileRecovery Events
        protected void OnInfoMessage(MessageEventArgs eventData)
        {
            if (InfoMessage != null)
            {
                InfoMessage(this, eventData);
            }
        }
        protected void OnErrorMessage(MessageEventArgs eventData)
        {
            if (ErrorMessage != null)
            {
                ErrorMessage(this, eventData);
            }
        }
        protected void OnRecoveryProgress(ProgressEventArgs eventData)
        {
            if (RecoveryProgress != null)
                RecoveryProgress(this, eventData);
        }
        #endregion FileRecovery Events

        #region Scanning events
        protected void OnFilesFound(FilesFoundEventArgs eventData)
        {
            if (FilesFound != null)
                FilesFound(this, eventData);
        }

        protected void OnTurboFilesFound(FilesFoundEventArgs eventData)
        {
            if (TurboFilesFound != null)
                TurboFilesFound(this, eventData);
        }
        protected void OnDeepFilesFound(FilesFoundEventArgs eventData)
        {
            if (DeepFilesFound != null)
                DeepFilesFound(this, eventData);
        }

        protected void OnFoundFile(FoundFileEventArgs eventData)
        {
            if (FoundFile != null)
                FoundFile(this, eventData);
        }
        protected void OnFoundDir(FoundDirEventArgs eventData)
        {
            if (FoundDir != null)
                FoundDir(this, eventData);
        }
        protected void OnDeepScanProgress(DeepScanProgressEventArgs eventData)
        {
            if (DeepScanProgress != null)
                DeepScanProgress(this, eventData);
        }
        protected void OnTurboScanStarting(EventArgs eventData)
        {
            if (TurboScanStarting != null)
                TurboScanStarting(this, eventData);
        }
        protected void OnTurboScanEnding(EventArgs eventData)
        {
            if (TurboScanEnding != null)
                TurboScanEnding(this, eventData);
        }
        protected void OnDeepScanStarting(EventArgs eventData)
        {
            if (DeepScanStarting != null)
                DeepScanStarting(this, eventData);
        }
        protected void OnDeepScanEnding(EventArgs eventData)
        {
            if (DeepScanEnding != null)
                DeepScanEnding(this, eventData);
        }
        protected void OnTurboScanProgress(EventArgs eventData)
        {
            if (TurboScanProgress != null)
                TurboScanProgress(this, eventData);
        }
        #endregion
        #endregion Events

        #region Public methods
        static public void DestroyInstance()
        {
            if (scanner != null)
                scanner = null;
        }
        /// <summary>
        /// Called by Dispose(true) to drop the found tree and the destination path.
        /// </summary>
        void DestroyWorkData()
        {
            RootDirectory = null;
            DestinationFolder = null;
        }
        /// <summary>
        /// Stores the value unchecked; 0 is accepted.
        /// </summary>
        public void SetSectorsAtOnce(ushort numberOfSectors)
        {
            this.ReadSectorsAtOnce = numberOfSectors;
        }
        /// <summary>
        /// A null or empty path leaves the previous destination in place.
        /// </summary>
        public void SetDestinationFolder(string folderPath)
        {
            if (string.IsNullOrEmpty(folderPath) == false)
                DestinationFolder = folderPath;
        }
        /// <summary>
        /// Only requests a stop: loops that poll CheckStop end at their next check. BeginRecovery
        /// clears the flag again.
        /// </summary>
        public void StopScan()
        {
            CheckStop = true;
        }
        #endregion

        #region Recovery methods

        /// <summary>
        /// Creates the folder and every missing parent, returning true on success. One trailing
        /// backslash is dropped and backslashes become the platform separator, so D:\Out\Sub\
        /// becomes D:\Out\Sub. Each caught failure is reported through ErrorMessage and returns
        /// false. A null or empty path returns false without an event.
        /// </summary>
        [return: MarshalAs(UnmanagedType.U1)]
        public bool ForceDirectories(string path)
        {
            var result = false;
            string error = null;
            if (string.IsNullOrEmpty(path))
                return false;
            if (path.EndsWith(@"\", StringComparison.Ordinal))
                path = path.Remove(path.Length - 1);
            path = path.Replace('\\', Path.DirectorySeparatorChar);
            try
            {
                Directory.CreateDirectory(path);
            }
            catch (UnauthorizedAccessException ex)
            {
                error = string.Format(CultureInfo.InvariantCulture, "Failed to create output directory {0}: {1}", path, ex.Message);
            }
            catch (System.ArgumentNullException ex)
            {
                error = string.Format(CultureInfo.InvariantCulture, "Failed to create output directory {0}: {1}", path, ex.Message);
            }
            catch (System.ArgumentException ex)
            {
                error = string.Format(CultureInfo.InvariantCulture, "Failed to create output directory {0}: {1}", path, ex.Message);
            }
            catch (PathTooLongException ex)
            {
                error = string.Format(CultureInfo.InvariantCulture, "Failed to create output directory {0}: {1}", path, ex.Message);
            }
            catch (System.IO.DirectoryNotFoundException ex)
            {
                error = string.Format(CultureInfo.InvariantCulture, "Failed to create output directory {0}: {1}", path, ex.Message);
            }
            catch (NotSupportedException ex)
            {
                error = string.Format(CultureInfo.InvariantCulture, "Failed to create output directory {0}: {1}", path, ex.Message);
            }
            catch (IOException ex)
            {
                error = string.Format(CultureInfo.InvariantCulture, "Failed to create output directory {0}: {1}", path, ex.Message);
            }
            finally
            {
                // Runs after a caught failure as well as after success; error stays null only when
                // CreateDirectory returned normally.
                if (string.IsNullOrEmpty(error) == false)
                {
                    OnErrorMessage(new MessageEventArgs(error));
                }
                else
                {
                    result = true;
                }
            }

            return result;
        }
        /// <summary>
        /// Opens the raw volume for a letter such as E as \\.\E: and stores the handle in the
        /// shared Module1.driveHandle, which DeepScan reads through. It then resets the
        /// recovered-file counter, marks recovery as running and clears any earlier stop request.
        /// </summary>
        unsafe public void BeginRecovery(string driveLetter)
        {
            string drive = string.Format(CultureInfo.InvariantCulture, @"\\.\{0}:", driveLetter);
            Module1.driveHandle = Module1.CreateFile(drive, false);
            RecoverFileNo = 0;
            RecoveringFiles = true;
            CheckStop = false;
        }
        /// <summary>
        /// The deep scan that both scanners run: carves files by signature from the sectors of the open volume that
        /// sectorInUse leaves free, from firstSector for sectorCount sectors, into a folder of its own under the root.
        /// Progress is reported each time progressUpdateFrequency % of the area has been passed.
        /// </summary>
        protected unsafe void DeepScan(SupportedFileTypeSet fileTypes, ulong firstSector, ulong sectorCount, uint sectorBytes, uint sectorsPerCluster, int progressUpdateFrequency, Func<ulong, bool> sectorInUse)
        {
            // The main loop checks signatures in a 128-sector chunk, while CarvedSize reads into a
            // window one sector larger so MatchesEnd can look past the last sector it checks.
            const uint chunkSectors = 128;
            ulong endSector = firstSector + sectorCount;
            // Progress goes out every progressStep sectors, and the +1 keeps the step above zero
            // for small areas. Example: 10,000 sectors at 5 gives 10,000*5/100+1 = 501.
            ulong progressStep = sectorCount * (ulong)progressUpdateFrequency / 100 + 1;
            // With nextProgress at firstSector a progress event of 0 goes out on the first pass,
            // and chunkEnd 0 forces the first chunk read.
            ulong nextProgress = firstSector, chunkStart = 0, chunkEnd = 0;
            uint filesFound = 0;
            // Both buffers come from Module1.malloc and are released with Module1.free after the
            // loop.
            byte* chunk = (byte*)Module1.malloc(chunkSectors * sectorBytes);
            byte* window = (byte*)Module1.malloc((chunkSectors + 1) * sectorBytes);
            // Carved files collect in this folder. It is linked under RootDirectory only if at
            // least one file is found, and only when RootDirectory is set, as InitialiseBaseData
            // does.
            FileSystemDirectory deepScanDir = new FileSystemDirectory();
            deepScanDir.Name = "Deep Scan";
            deepScanDir.ParentDirectory = RootDirectory;
            fileTypes.SectorSize = (int)sectorBytes;

            // The size of the file starting at startSector: up to the end its signature finds or its fixed length;
            // 0 when a sector in use or the end of the area comes first
            ulong CarvedSize(FileSignature signature, ulong startSector)
            {
                // offset counts the bytes from the start of startSector to the sector being
                // checked, carried across successive window reads.
                ulong offset = 0;
                for (ulong sector = startSector; sector < endSector && !CheckStop; )
                {
                    // Reads at most 129 sectors, fewer near the end. Example: 50 sectors before
                    // endSector, count is 50 and all 50 are checked.
                    uint count = (uint)Math.Min(chunkSectors + 1, endSector - sector);
                    // The last sector read is there to look ahead into, unless the area ends with it
                    uint checkCount = (sector + count < endSector) ? count - 1 : count;
                    // A failed read abandons this file, and the caller moves on by one sector.
                    if (!Module1.readSectors(Module1.driveHandle, sectorBytes, sector, count, window))
                        return 0;
                    for (uint i = 0; i < checkCount; i++, offset += sectorBytes)
                    {
                        // The file may not run into an allocated sector. The start sector was
                        // already tested by the caller and is skipped here.
                        if ((sector + i != startSector) && sectorInUse(sector + i))
                            return 0;
                        int endPoint = -1;
                        if (signature.MatchesEnd(window, (int)(count * sectorBytes), (int)(i * sectorBytes), (int)offset, &endPoint))
                        {
                            // endPoint is the window index of the file's last byte, so the size is
                            // the bytes before this sector plus the position within it. Example,
                            // 512-byte sectors, i = 2 in the first window, endPoint 1100: 1024 +
                            // 1100 - 1024 + 1 = 1101. If endPoint stays negative, FileSize is
                            // used.
                            ulong size = (endPoint >= 0) ? offset + (ulong)endPoint - i * sectorBytes + 1 : (ulong)signature.FileSize;
                            // Fixed-length types never exceed their FileSize.
                            return (signature.FixedLength && size > (ulong)signature.FileSize) ? (ulong)signature.FileSize : size;
                        }
                    }
                    // Advances by the checked sectors only, so the look-ahead sector is read again
                    // as the first of the next window.
                    sector += checkCount;
                }
                // Reached when a stop is requested or the area ends before the file's end is
                // found.
                return 0;
            }

            OnDeepScanStarting(new EventArgs());
            // Used sectors are skipped a cluster at a time. A free sector with no match or no
            // carvable size advances by one, and a carved file advances past all its sectors.
            for (ulong sector = firstSector; sector < endSector && !CheckStop; )
            {
                if (sector >= nextProgress)
                {
                    OnDeepScanProgress(new DeepScanProgressEventArgs(sector - firstSector, sectorCount));
                    nextProgress = sector + progressStep;
                }
                if (sectorInUse(sector))
                {
                    // Jumps to the next cluster boundary counted from firstSector, so
                    // sectorsPerCluster must be nonzero. Example: firstSector 100, 8 sectors per
                    // cluster, sector 105 gives 100 + (5/8+1)*8 = 108.
                    sector = firstSector + ((sector - firstSector) / sectorsPerCluster + 1) * sectorsPerCluster;
                    continue;
                }
                // sector only moves forward, so a new chunk is read only once sector passes the
                // loaded range. The new chunk starts at the current sector and stops at endSector.
                if (sector >= chunkEnd)
                {
                    chunkStart = sector;
                    chunkEnd = Math.Min(sector + chunkSectors, endSector);
                    if (!Module1.readSectors(Module1.driveHandle, sectorBytes, chunkStart, (uint)(chunkEnd - chunkStart), chunk))
                    {
                        OnErrorMessage(new MessageEventArgs("Deep scan: " + Module1.getLastErrorMessage()));
                        // A failed read skips the whole chunk. chunkEnd is already set, so the
                        // next pass reads a new chunk from there.
                        sector = chunkEnd;
                        continue;
                    }
                }
                FileSignature signature = null;
                string extension = null;
                ulong size = 0;
                // The start signature is tested at this sector's offset in the chunk. CarvedSize
                // then reads from disk again, so a file may extend past the chunk.
                if (fileTypes.FindMatchingStart(chunk, (int)((sector - chunkStart) * sectorBytes), ref signature, ref extension))
                    size = CarvedSize(signature, sector);
                if (size == 0)
                {
                    sector++;
                    continue;
                }
                filesFound++;
                FileSystemFile file = new FileSystemFile();
                // Names run File0001, File0002 and so on in the order found, with the extension
                // the matching signature returned.
                file.Name = string.Format(CultureInfo.InvariantCulture, "File{0:D4}.{1}", filesFound, extension);
                file.ParentDirectory = deepScanDir;
                file.DeepScanned = true;
                file.StartSector = sector;
                file.Size = (uint)size;
                deepScanDir.DirectoryContents.Add(file);
                // Skips every sector the file occupies, rounding up. Example: 1101 bytes with
                // 512-byte sectors advances 3 sectors.
                sector += (size + sectorBytes - 1) / sectorBytes;
            }
            Module1.free(chunk);
            Module1.free(window);
            // Also reached after a stop: files found so far are kept, and the ending events still
            // go out, the last carrying the total count.
            if (filesFound > 0)
                AddDirectoryToDirectory(RootDirectory, deepScanDir);
            OnDeepScanEnding(new EventArgs());
            OnDeepFilesFound(new FilesFoundEventArgs(filesFound));
        }
        /// <summary>
        /// Module1.driveHandle is cleared first, and the device is closed through a local copy
        /// whose address closeDevice receives.
        /// </summary>
        unsafe public void EndRecovery()
        {
            void* handle = Module1.driveHandle;
            Module1.driveHandle = null;
            RecoveringFiles = false;
            Module1.closeDevice(&handle);
        }
        #endregion
        #region IDisposable Members
        /// <summary>
        /// With bDisposing true the found tree and destination are dropped. The drive handle is not
        /// closed here; EndRecovery does that.
        /// </summary>
        virtual protected void Dispose([MarshalAs(UnmanagedType.U1)] bool bDisposing)
        {
            if (bDisposing)
            {
                // dispose all managed resources
                DestroyWorkData();
            }
        }
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    } // abstract public class FileSystemScanner
} // namespace DP5Engine
