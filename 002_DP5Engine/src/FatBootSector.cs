using System.IO;

namespace DP5Engine
{
    public partial class FatBootSector
    {
        private byte[] _jumpBoot;
        private byte[] _oemName;
        private ushort _bytesPerSector;
        private byte _sectorsPerCluster;
        private ushort _reservedSectors;
        private byte _numberOfFats;
        private ushort _rootEntryCount;
        private uint _totalSectors;
        private byte _media;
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

        public FatBootSector()
        {
            this.initInstance();
        }

        public byte[] JumpBoot()
        {
            byte[] jumpBoot = this._jumpBoot;
            return jumpBoot;
        }

        public ushort BytesPerSector
        {
            get
            {
                ushort bytesPerSector = this._bytesPerSector;
                return bytesPerSector;
            }
        }

        public byte SectorsPerCluster
        {
            get
            {
                byte sectorsPerCluster = this._sectorsPerCluster;
                return sectorsPerCluster;
            }
        }

        public ushort ReservedSectors
        {
            get
            {
                ushort reservedSectors = this._reservedSectors;
                return reservedSectors;
            }
        }

        public byte NumberOfFats
        {
            get
            {
                byte numberOfFats = this._numberOfFats;
                return numberOfFats;
            }
        }

        public ushort RootEntryCount
        {
            get
            {
                ushort rootEntryCount = this._rootEntryCount;
                return rootEntryCount;
            }
        }

        public uint TotalSectors
        {
            get
            {
                uint totalSectors = this._totalSectors;
                return totalSectors;
            }
        }

        public byte Media
        {
            get
            {
                byte media = this._media;
                return media;
            }
        }

        public ushort FatSize
        {
            get
            {
                ushort fatSize = this._fatSize;
                return fatSize;
            }
        }

        public ushort SectorsPerTrack
        {
            get
            {
                ushort sectorsPerTrack = this._sectorsPerTrack;
                return sectorsPerTrack;
            }
        }

        public ushort NumberOfHeads
        {
            get
            {
                ushort numberOfHeads = this._numberOfHeads;
                return numberOfHeads;
            }
        }

        public uint HiddenSectors
        {
            get
            {
                uint hiddenSectors = this._hiddenSectors;
                return hiddenSectors;
            }
        }

        public uint TotalSectors32
        {
            get
            {
                uint totalSectors = this._totalSectors32;
                return totalSectors;
            }
        }

        public uint FatSize32
        {
            get
            {
                uint fatSize = this._fatSize32;
                return fatSize;
            }
        }

        public ushort ExtendedBitmap
        {
            get
            {
                ushort extendedFlags = this._extendedFlags;
                return extendedFlags;
            }
        }

        public ushort FileSystemVersion
        {
            get
            {
                ushort fileSystemVersion = this._fileSystemVersion;
                return fileSystemVersion;
            }
        }

        public uint RootCluster
        {
            get
            {
                uint rootCluster = this._rootCluster;
                return rootCluster;
            }
        }

        public ushort FileSystemInfo
        {
            get
            {
                ushort fileSystemInfo = this._fileSystemInfo;
                return fileSystemInfo;
            }
        }

        public ushort BackupBootSector
        {
            get
            {
                ushort backupBootSector = this._backupBootSector;
                return backupBootSector;
            }
        }

        public byte[] Reserved1()
        {
            byte[] reserved1 = this._reserved1;
            return reserved1;
        }

        public byte DriveNumber
        {
            get
            {
                byte driveNumber = this._driveNumber;
                return driveNumber;
            }
        }

        public byte Reserved2
        {
            get
            {
                byte reserved = this._reserved2;
                return reserved;
            }
        }

        public byte BootSignature
        {
            get
            {
                byte bootSignature = this._bootSignature;
                return bootSignature;
            }
        }
    }
}
