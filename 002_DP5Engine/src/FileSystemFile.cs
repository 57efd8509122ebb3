/*
 * A FileSystemNode subtype that stores per-file metadata and recovery flags as plain read-write
 * properties. It has no logic of its own: callers write and read every value, and nothing links
 * one property to another.
 */
using System;
using System.Drawing;
using System.Runtime.InteropServices;

namespace DP5Engine
{
    public class FileSystemFile : DP5Engine.FileSystemNode
    {
        /// <summary>
        /// With no constructor, every flag starts false and every number starts at zero until a
        /// caller sets it.
        /// </summary>
        private bool corrupted;
        private bool recover;
        private byte attribute;
        /// <summary>
        /// Timestamp and DateStamp are 16-bit values stored without decoding. Unpacking them into a
        /// date or time is up to the reader.
        /// </summary>
        private ushort timeStamp;
        private ushort dateStamp;
        /// <summary>
        /// Size and RealSize are separate fields of different widths. Setting one leaves the other
        /// untouched, and a value above uint.MaxValue fits only in RealSize.
        /// </summary>
        private uint size;
        private uint dosAttrib;
        /// <summary>
        /// CreateTime and ModifyTime are 64-bit and kept apart from the 16-bit stamps. The class
        /// does not convert between them.
        /// </summary>
        private ulong createTime;
        private ulong modTime;
        private ulong realSize;
        private bool deepScanned;
        /// <summary>
        /// StartSector is 64-bit, unlike the 32-bit Sector on FileSystemDirectory.
        /// </summary>
        private ulong startSector;

        public bool Corrupted
        {
            // MarshalAs(U1) makes the bool marshal as one byte, matching a native one-byte
            // boolean. The same attribute is on each bool property here.
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return this.corrupted;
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
                return this.recover;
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
                return this.attribute;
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
                return this.timeStamp;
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
                return this.dateStamp;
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
                return this.size;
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
                return this.dosAttrib;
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
                return this.createTime;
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
                return this.modTime;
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
                return this.realSize;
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
                return this.deepScanned;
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
                return this.startSector;
            }
            set
            {
                this.startSector = value;
            }
        }
    }
}
