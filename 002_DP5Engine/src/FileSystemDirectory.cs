/*
 * A FileSystemNode subtype for directories that adds a child list, a scanned flag, a
 * has-subdirectories flag and a sector number, all set by callers.
 */
using System.Collections;
using System.Runtime.InteropServices;

namespace DP5Engine
{
    public class FileSystemDirectory : DP5Engine.FileSystemNode
    {
        private bool scanned;
        private ArrayList dirContents;
        private bool hasSubdirs;
        private uint sector;

        public FileSystemDirectory()
        {
            // The list exists from construction, so DirectoryContents is never null. It is
            // untyped, so callers must cast each element they read.
            dirContents = new ArrayList();
        }

        public bool Scanned
        {
            // U1 marshals the bool as a single byte when this property crosses to native code.
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return this.scanned;
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                this.scanned = value;
            }
        }

        public ArrayList DirectoryContents
        {
            get
            {
                return this.dirContents;
            }
        }
        public bool HasSubdirectories
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                return this.hasSubdirs;
            }
            [param: MarshalAs(UnmanagedType.U1)]
            set
            {
                this.hasSubdirs = value;
            }
        }
        public uint Sector
        {
            get
            {
                return this.sector;
            }
            set
            {
                this.sector = value;
            }
        }
    }
}
