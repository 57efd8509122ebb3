namespace DP5Engine
{
	/// <summary>
	/// ﻿Helper class used to map drives to their respective partitions.
    /// </summary>
    internal class PartitionDriveMap
    {
        private string antecedent;
        private string dependent;

        private ulong lngStartAddress;
        private ulong lngEndAddress;

        public PartitionDriveMap(string ant, string dep, ulong sa, ulong ea)
        {
            antecedent = ant;
            dependent = dep;

            lngStartAddress = sa;
            lngEndAddress = ea;
        }

        public string Antecedent
        {
            get
            {
                return antecedent;
            }
            set
            {
                antecedent = value;
            }
        }

        public string Dependent
        {
            get
            {
                return dependent;
            }
            set
            {
                dependent = value;
            }
        }

        public ulong StartAddress
        {
            get
            {
                return lngStartAddress;
            }
            set
            {
                lngStartAddress = value;
            }
        }

        public ulong EndAddress
        {
            get
            {
                return lngEndAddress;
            }
            set
            {
                lngEndAddress = value;
            }
        }
    }
}
