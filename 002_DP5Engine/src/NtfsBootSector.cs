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

        private uint interpretClusterCount(sbyte clusters)
        {
            uint result = (uint)clusters;

            if (clusters >= 0)
            {
                result = (uint)(clusters * this.sectorsPerCluster);
            }
            else
            {
                byte tmp = (byte)Module1.abs(clusters);
                uint clusterSize = 1u << tmp;
                uint num;

                if (this.bytesPerSector != 0)
                {
                    num = clusterSize / this.bytesPerSector;
                }
                else
                {
                    num = clusterSize / 512u;
                }

                result = num;
            }

            uint interpretClusterCount = result;

            return interpretClusterCount;
        }

        public NtfsBootSector()
        {
            this.initInstance();
        }

        public byte[] JumpBoot()
        {
            byte[] jumpBoot = this.jumpBoot;

            return jumpBoot;
        }

        public ushort BytesPerSector
        {
            get
            {
                ushort bytesPerSector = this.bytesPerSector;

                return bytesPerSector;
            }
        }

        public byte SectorsPerCluster
        {
            get
            {
                byte sectorsPerCluster = this.sectorsPerCluster;

                return sectorsPerCluster;
            }
        }

        public byte Media
        {
            get
            {
                byte media = this.media;

                return media;
            }
        }

        public ulong TotalSectors
        {
            get
            {
                ulong totalSectors = this.totalSectors;

                return totalSectors;
            }
        }

        public ulong MTLogicalCluster
        {
            get
            {
                ulong mftLogicalCluster = this.mftLogicalCluster;

                return mftLogicalCluster;
            }
        }

        public ulong MTMirrorLogicalCluster
        {
            get
            {
                ulong mftMirrLogicalCluster = this.mftMirrLogicalCluster;

                return mftMirrLogicalCluster;
            }
        }

        public uint SectorsPerMTRecord
        {
            get
            {
                uint sectorsPerMTRecord = this.interpretClusterCount(this.clustersPerMFTRecord);

                return sectorsPerMTRecord;
            }
        }

        public uint SectorsPerIndexBuffer
        {
            get
            {
                uint sectorsPerIndexBuffer = this.interpretClusterCount(this.clustersPerIndexBuffer);

                return sectorsPerIndexBuffer;
            }
        }

        public ulong VolumeSerialNumber
        {
            get
            {
                ulong volumeSerialNo = this.volumeSerialNo;

                return volumeSerialNo;
            }
        }
    }
}
