/*
 * Holds two unmanaged uint arrays, each with its element count; the constructor starts both as
 * null with zero counts.
 */
namespace DP5Engine
{
    class TClusterChains
    {
        unsafe public uint* FATlist1;
        public uint FATlist1Count;
        unsafe public uint* FATlist2;
        public uint FATlist2Count;
        unsafe public TClusterChains()
        {
            FATlist1 = null;
            FATlist1Count = 0;
            FATlist2 = null;
            FATlist2Count = 0;
        }
    };
}
