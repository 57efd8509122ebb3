using std;

namespace DP5Engine
{
    public enum DiskSpaceType
    {
        Dummy = 0,
        TotalSpace = 1,
        FreeSpace = 2
    }

    public enum DiskStyle
    {
        UnknownDiskType = 0,
        BasicDiskMB = 1,
        BasicDiskGP = 2,
        DynamicDisk = 3
    }
}
