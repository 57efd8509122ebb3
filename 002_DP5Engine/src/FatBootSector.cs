/*
 * Holds the fields of a FAT boot sector (the BIOS parameter block plus the FAT32 extension) and
 * exposes most of them read-only. The constructor runs initInstance to fill the fields, and
 * nothing here writes them afterwards, so each getter returns what that call stored. No value is
 * derived or cross-checked here. Choosing between the 16-bit and 32-bit sector and FAT-size
 * fields, and locating the FAT, root directory and data regions, is left to the caller.
 */
using System.IO;

namespace DP5Engine
{
    public partial class FatBootSector
    {
        /// <summary>
        /// Byte arrays such as this one are handed out by reference through their accessor methods,
        /// so a caller that changes the returned array changes the array held here.
        /// </summary>
        private byte[] _jumpBoot;
        private byte[] _oemName;
        private ushort _bytesPerSector;
        private byte _sectorsPerCluster;
        private ushort _reservedSectors;
        private byte _numberOfFats;
        /// <summary>
        /// Fixed root directory entry count. Each entry is 32 bytes, so 512 entries take 16384
        /// bytes, which is 32 sectors at 512 bytes per sector.
        /// </summary>
        private ushort _rootEntryCount;
        /// <summary>
        /// Both this and _totalSectors32 are kept, and the class does not pick one. Under the FAT
        /// layout, a zero here means the 32-bit count applies.
        /// </summary>
        private uint _totalSectors;
        private byte _media;
        /// <summary>
        /// Sectors per FAT from the 16-bit field. _fatSize32 carries the FAT32 value, and as with
        /// the sector counts the caller decides which one is in effect.
        /// </summary>
        private ushort _fatSize;
        private ushort _sectorsPerTrack;
        private ushort _numberOfHeads;
        private uint _hiddenSectors;
        private uint _totalSectors32;
        private uint _fatSize32;
        private ushort _extendedFlags;
        private ushort _fileSystemVersion;
        private uint _rootCluster;
        private ushort _fileSystemInfo;
        private ushort _backupBootSector;
        private byte[] _reserved1;
        private byte _driveNumber;
        private byte _reserved2;
        private byte _bootSignature;
        private byte[] _volumeId;
        private byte[] _volumeLabel;
        private byte[] _fileSystemType;

        /// <summary>
        /// Any field that initInstance leaves unset keeps its default: null for arrays and zero for
        /// numbers.
        /// </summary>
        public FatBootSector()
        {
            this.initInstance();
        }

        public byte[] JumpBoot()
        {
            return this._jumpBoot;
        }

        public ushort BytesPerSector
        {
            get
            {
                return this._bytesPerSector;
            }
        }

        public byte SectorsPerCluster
        {
            get
            {
                return this._sectorsPerCluster;
            }
        }

        public ushort ReservedSectors
        {
            get
            {
                return this._reservedSectors;
            }
        }

        public byte NumberOfFats
        {
            get
            {
                return this._numberOfFats;
            }
        }

        public ushort RootEntryCount
        {
            get
            {
                return this._rootEntryCount;
            }
        }

        public uint TotalSectors
        {
            get
            {
                return this._totalSectors;
            }
        }

        public byte Media
        {
            get
            {
                return this._media;
            }
        }

        public ushort FatSize
        {
            get
            {
                return this._fatSize;
            }
        }

        public ushort SectorsPerTrack
        {
            get
            {
                return this._sectorsPerTrack;
            }
        }

        public ushort NumberOfHeads
        {
            get
            {
                return this._numberOfHeads;
            }
        }

        public uint HiddenSectors
        {
            get
            {
                return this._hiddenSectors;
            }
        }

        public uint TotalSectors32
        {
            get
            {
                return this._totalSectors32;
            }
        }

        public uint FatSize32
        {
            get
            {
                return this._fatSize32;
            }
        }

        /// <summary>
        /// Exposes _extendedFlags under this name and returns it unchanged.
        /// </summary>
        public ushort ExtendedBitmap
        {
            get
            {
                return this._extendedFlags;
            }
        }

        public ushort FileSystemVersion
        {
            get
            {
                return this._fileSystemVersion;
            }
        }

        public uint RootCluster
        {
            get
            {
                return this._rootCluster;
            }
        }

        public ushort FileSystemInfo
        {
            get
            {
                return this._fileSystemInfo;
            }
        }

        public ushort BackupBootSector
        {
            get
            {
                return this._backupBootSector;
            }
        }

        public byte[] Reserved1()
        {
            return this._reserved1;
        }

        public byte DriveNumber
        {
            get
            {
                return this._driveNumber;
            }
        }

        public byte Reserved2
        {
            get
            {
                return this._reserved2;
            }
        }

        public byte BootSignature
        {
            get
            {
                return this._bootSignature;
            }
        }
    }
}
