/*
 * Holds NTFS boot sector values, filled by initInstance from the constructor, and exposes them
 * read-only. The MFT record and index buffer sizes are not stored as sector counts. Instead, each
 * read converts the raw signed byte through interpretClusterCount, so the result depends on the
 * current bytesPerSector and sectorsPerCluster.
 */
namespace DP5Engine
{
    public partial class NtfsBootSector
    {
        private byte[] jumpBoot;
        private byte[] oemName;
        private ushort bytesPerSector;
        private byte sectorsPerCluster;
        private byte media;
        private ulong totalSectors;
        private ulong mftLogicalCluster;
        private ulong mftMirrLogicalCluster;
        private sbyte clustersPerMFTRecord;
        private sbyte clustersPerIndexBuffer;
        private ulong volumeSerialNo;

        /// <summary>
        /// A value of zero or more counts clusters, so the result is clusters times
        /// sectorsPerCluster: 1 with 8 sectors per cluster gives 8. A negative value n means 2 to
        /// the power of the magnitude of n in bytes, divided by the sector size: -10 gives 1024
        /// bytes, which is 2 sectors at 512.
        /// </summary>
        private uint interpretClusterCount(sbyte clusters)
        {
            uint result = (uint)clusters;

            if (clusters >= 0)
            {
                result = (uint)(clusters * this.sectorsPerCluster);
            }
            else
            {
                uint clusterSize = 1u << Module1.abs(clusters);

                // A zero bytesPerSector falls back to 512 so the division never divides by zero. A
                // size smaller than a sector truncates to 0; for example, -8 gives 256 / 512 = 0.
                if (this.bytesPerSector != 0)
                {
                    result = clusterSize / this.bytesPerSector;
                }
                else
                {
                    result = clusterSize / 512u;
                }
            }

            return result;
        }

        public NtfsBootSector()
        {
            this.initInstance();
        }

        public byte[] JumpBoot()
        {
            return this.jumpBoot;
        }

        public ushort BytesPerSector
        {
            get
            {
                return this.bytesPerSector;
            }
        }

        public byte SectorsPerCluster
        {
            get
            {
                return this.sectorsPerCluster;
            }
        }

        public byte Media
        {
            get
            {
                return this.media;
            }
        }

        public ulong TotalSectors
        {
            get
            {
                return this.totalSectors;
            }
        }

        public ulong MftLogicalCluster
        {
            get
            {
                return this.mftLogicalCluster;
            }
        }

        public ulong MftMirrorLogicalCluster
        {
            get
            {
                return this.mftMirrLogicalCluster;
            }
        }

        public uint SectorsPerMftRecord
        {
            get
            {
                return this.interpretClusterCount(this.clustersPerMFTRecord);
            }
        }

        public uint SectorsPerIndexBuffer
        {
            get
            {
                return this.interpretClusterCount(this.clustersPerIndexBuffer);
            }
        }

        public ulong VolumeSerialNumber
        {
            get
            {
                return this.volumeSerialNo;
            }
        }
    }
}
