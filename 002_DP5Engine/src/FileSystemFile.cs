using System;
using System.Drawing;
using System.Runtime.InteropServices;

namespace DP5Engine
{
    public class FileSystemFile : DP5Engine.FileSystemNode
    {
        private bool corrupted;
        private bool recover;
        private byte attribute;
        private ushort timeStamp;
        private ushort dateStamp;
        private uint size;
        private uint dosAttrib;
        private ulong createTime;
        private ulong modTime;
        private ulong realSize;
        private bool deepScanned;
        private ulong startSector;

        public bool Corrupted
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                bool corrupted2 = this.corrupted;
                return corrupted2;
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                this.corrupted = value;
            }
        }
        public bool Recover
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                bool recover2 = this.recover;
                return recover2;
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                this.recover = value;
            }
        }
        public byte Attribute
        {
            get
            {
                byte attribute2 = this.attribute;
                return attribute2;
            }
            set
            {
                this.attribute = value;
            }
        }
        public ushort Timestamp
        {
            get
            {
                ushort timeStamp2 = this.timeStamp;
                return timeStamp2;
            }
            set
            {
                this.timeStamp = value;
            }
        }
        public ushort DateStamp
        {
            get
            {
                ushort dateStamp2 = this.dateStamp;
                return dateStamp2;
            }
            set
            {
                this.dateStamp = value;
            }
        }
        public uint Size
        {
            get
            {
                uint size2 = this.size;
                return size2;
            }
            set
            {
                this.size = value;
            }
        }
        public uint DosAttributes
        {
            get
            {
                uint dosAttrib2 = this.dosAttrib;
                return dosAttrib2;
            }
            set
            {
                this.dosAttrib = value;
            }
        }
        public ulong CreateTime
        {
            get
            {
                ulong createTime2 = this.createTime;
                return createTime2;
            }
            set
            {
                this.createTime = value;
            }
        }
        public ulong ModifyTime
        {
            get
            {
                ulong modTime2 = this.modTime;
                return modTime2;
            }
            set
            {
                this.modTime = value;
            }
        }
        public ulong RealSize
        {
            get
            {
                ulong realSize2 = this.realSize;
                return realSize2;
            }
            set
            {
                this.realSize = value;
            }
        }

        public bool DeepScanned
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                bool deepScanned2 = this.deepScanned;
                return deepScanned2;
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                this.deepScanned = value;
            }
        }

        public ulong StartSector
        {
            get
            {
                ulong startSector2 = this.startSector;
                return startSector2;
            }
            set
            {
                this.startSector = value;
            }
        }
    }
}
