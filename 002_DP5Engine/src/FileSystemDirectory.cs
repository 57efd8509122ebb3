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
            dirContents = new ArrayList();
        }

        public bool Scanned
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                bool scanned2 = this.scanned;
                return scanned2;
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
                ArrayList dirContents2 = this.dirContents;
                return dirContents2;
            }
        }
        public bool HasSubdirectories
        {
            [return: MarshalAs(UnmanagedType.U1)]
            get
            {
                bool hasSubdirs2 = this.hasSubdirs;
                return hasSubdirs2;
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
                uint sector2 = this.sector;
                return sector2;
            }
            set
            {
                this.sector = value;
            }
        }
    }
}
