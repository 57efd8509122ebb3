/*
 * Holds one pairing of two string identifiers with a start and end address. The constructor fills
 * all four values, and the matching properties read or replace them afterwards. Values are stored
 * exactly as given, with no checks.
 */
namespace DP5Engine
{
	/// <summary>
	/// Helper class used to map drives to their respective partitions.
    /// </summary>
    internal class PartitionDriveMap
    {
        private string antecedent;
        private string dependent;

        private ulong startAddress;
        private ulong endAddress;

        /// <summary>
        /// Null strings and any pair of addresses are accepted as they are.
        /// </summary>
        public PartitionDriveMap(string antecedent, string dependent, ulong startAddress, ulong endAddress)
        {
            this.antecedent = antecedent;
            this.dependent = dependent;

            this.startAddress = startAddress;
            this.endAddress = endAddress;
        }

        /// <summary>
        /// Each setter writes its field directly, so a map can be changed after it is built.
        /// </summary>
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
                return startAddress;
            }
            set
            {
                startAddress = value;
            }
        }

        /// <summary>
        /// Setting either address never reads or adjusts the other.
        /// </summary>
        public ulong EndAddress
        {
            get
            {
                return endAddress;
            }
            set
            {
                endAddress = value;
            }
        }
    }
}
