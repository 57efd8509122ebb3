/*
 * Copies the fields of a raw boot sector into FatBootSector and NtfsBootSector objects at fixed
 * byte offsets. Both read the shared Module1.bootSectorData instead of taking a buffer, so each
 * object describes whichever sector was read last. A sector must therefore be read before each
 * object is filled.
 */
using System;

namespace DP5Engine
{
    public partial class FatBootSector
    {
        // Fills the fields from the boot sector that Module1.readBootSector read last.
        private void initInstance()
        {
            // Before any sector has been read, a 512-byte buffer of zeros is parsed instead. Every
            // field then becomes zero, and since the 16-bit FAT size is 0, the FAT32 branch is
            // taken.
            byte[] data = Module1.bootSectorData ?? new byte[512];
            this._jumpBoot = Slice(data, 0, 3);
            this._oemName = Slice(data, 3, 8);
            // BitConverter reads in the machine's byte order and accepts unaligned offsets such as
            // 11, 17 and 19.
            this._bytesPerSector = BitConverter.ToUInt16(data, 11);
            this._sectorsPerCluster = data[13];
            this._reservedSectors = BitConverter.ToUInt16(data, 14);
            this._numberOfFats = data[16];
            this._rootEntryCount = BitConverter.ToUInt16(data, 17);
            this._totalSectors = BitConverter.ToUInt16(data, 19);
            this._media = data[21];
            this._fatSize = BitConverter.ToUInt16(data, 22);
            this._sectorsPerTrack = BitConverter.ToUInt16(data, 24);
            this._numberOfHeads = BitConverter.ToUInt16(data, 26);
            this._hiddenSectors = BitConverter.ToUInt32(data, 28);
            this._totalSectors32 = BitConverter.ToUInt32(data, 32);
            // FAT32 has no 16-bit FAT size; its extended fields move the rest 28 bytes on.
            int tail = 36;
            // Example: on FAT16 the drive number is at byte 36, the label at 43 and the type text
            // at 54. On FAT32 they move to 64, 71 and 82.
            if (this._fatSize == 0)
            {
                this._fatSize32 = BitConverter.ToUInt32(data, 36);
                this._extendedFlags = BitConverter.ToUInt16(data, 40);
                this._fileSystemVersion = BitConverter.ToUInt16(data, 42);
                this._rootCluster = BitConverter.ToUInt32(data, 44);
                this._fileSystemInfo = BitConverter.ToUInt16(data, 48);
                this._backupBootSector = BitConverter.ToUInt16(data, 50);
                this._reserved1 = Slice(data, 52, 12);
                tail = 64;
            }
            this._driveNumber = data[tail];
            this._reserved2 = data[tail + 1];
            this._bootSignature = data[tail + 2];
            this._volumeId = Slice(data, tail + 3, 4);
            this._volumeLabel = Slice(data, tail + 7, 11);
            this._fileSystemType = Slice(data, tail + 18, 8);
        }

        /// <summary>
        /// Returns a fresh copy, so no field shares the shared sector buffer. A range past the end
        /// of data makes Array.Copy throw ArgumentException.
        /// </summary>
        private static byte[] Slice(byte[] data, int offset, int length)
        {
            byte[] part = new byte[length];
            Array.Copy(data, offset, part, 0, length);
            return part;
        }
    }

    public partial class NtfsBootSector
    {
        // Fills the fields from the boot sector that Module1.readBootSector read last.
        private void initInstance()
        {
            // Same fallback as the FAT mapping: with no sector read, every field is zero.
            byte[] data = Module1.bootSectorData ?? new byte[512];
            this.jumpBoot = new byte[3];
            Array.Copy(data, 0, this.jumpBoot, 0, 3);
            this.oemName = new byte[8];
            Array.Copy(data, 3, this.oemName, 0, 8);
            // Sectors per cluster sits at byte 13 in both layouts, so the FAT and NTFS objects
            // agree on it for the same sector.
            this.bytesPerSector = BitConverter.ToUInt16(data, 11);
            this.sectorsPerCluster = data[13];
            this.media = data[21];
            // The 64-bit fields start at byte 40; bytes 22 to 39 are not copied.
            this.totalSectors = BitConverter.ToUInt64(data, 40);
            this.mftLogicalCluster = BitConverter.ToUInt64(data, 48);
            this.mftMirrLogicalCluster = BitConverter.ToUInt64(data, 56);
            // The sbyte cast keeps bytes above 127 as negatives; for example, 0xF6 becomes -10, so
            // callers see the sign.
            this.clustersPerMFTRecord = (sbyte)data[64];
            this.clustersPerIndexBuffer = (sbyte)data[68];
            this.volumeSerialNo = BitConverter.ToUInt64(data, 72);
        }
    }
}
