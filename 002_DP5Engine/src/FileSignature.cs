using System;
using System.Runtime.InteropServices;
using System.Collections.ObjectModel;

namespace DP5Engine
{
	/// <summary>
	/// Used to describe the signature for a particular file type.
    /// </summary>
    public class FileSignature : IDisposable
    {
        private static int MinimumSerialisedSize = 10;
        private static int MaximumSize = 0xff;
        private static int DefaultSectorSize = 512;
        private static int _sectorSize = DefaultSectorSize;

        private ushort[] _startSequence;
        private Collection<FileContent> _fileContent;
        private Collection<ushort[]> _endSequence;
        private bool _fixedLengthFile;
        private int _fileSize;

        [DllImport("msvcrt.dll", CallingConvention = CallingConvention.Cdecl)]
        private static extern unsafe void* memchr(void* buffer, int value, UIntPtr count);

        private void ClearStartSequence()
		{
            _startSequence = null;
		}

        private void ClearContent()
		{
			if(_fileContent !=null)
			{
				_fileContent.Clear();
			}
			else
			{
			    _fileContent = new Collection<FileContent>();
			}
		}

        private void ClearEndSequence()
		{
			if(_endSequence !=null)
			{
				_endSequence.Clear();
			}
			else
			{
				_endSequence = new Collection<ushort[]>();
			}
		}

        private unsafe bool ByteSequenceMatches(ushort[] byteValueArray, byte * byteArray)
        {
            bool rv = true;

            try
            {
                int i;
                for (i = 0; i < byteValueArray.Length; i++)
                {
                    if (byteValueArray[i] != byteArray[i])
                    {
                        if (!ByteValue.ValueMeansDontCare(byteValueArray[i]))
                        {
                            rv = false;
                            break;
                        }
                    }
                }
            }
            catch (AccessViolationException)
            {
                rv = false;
            }

            return rv;
        }

        private unsafe bool ByteSequenceMatches(Collection<ushort> byteValueCollection, byte * byteArray)
        {
            bool rv = true;

            try
            {
                int i;
                for (i = 0; i < byteValueCollection.Count; i++)
                {
                    if (byteValueCollection[i] != byteArray[i])
                    {
                        if (!ByteValue.ValueMeansDontCare(byteValueCollection[i]))
                        {
                            rv = false;
                            break;
                        }
                    }
                }
            }
            catch (AccessViolationException)
            {
                rv = false;
            }

            return rv;
        }

        private unsafe bool ByteSequenceMatches(ushort * byteValueArray, int byteValueArrayEnd, byte * byteArray)
        {
            bool rv = true;

            try
            {
                int i;
                for (i = 0; i <= byteValueArrayEnd; i++)
                {
                    if (byteValueArray[i] != byteArray[i])
                    {
                        if (!ByteValue.ValueMeansDontCare(byteValueArray[i]))
                        {
                            rv = false;
                            break;
                        }
                    }
                }
            }
            catch (AccessViolationException)
            {
                rv = false;
            }

            return rv;
        }

        private unsafe bool VerifyLastSector(byte * dataBytes, uint sequenceEnd, uint startAt, uint offset, uint endPoint)
        {
            bool rv = true;

            // Check for a short sector
            uint sequenceLength = offset + endPoint - startAt + 1;

            if ((sequenceLength % (uint)_sectorSize) != 0)
            {
                // Check that the sequence is 0 padded up to the end of the sector containing the sequence end
                uint sectorOffset;

                if (_sectorSize > 0)
                {
                    sectorOffset = sequenceLength / (uint)_sectorSize;
                }
                else
                {
                    sectorOffset = sequenceLength / (uint)DefaultSectorSize;
                }

                // Find the end of the sector containing the end of the sequence
                uint newSeqEnd = startAt + ((uint)_sectorSize * (sectorOffset + 1)) - offset - 1;
                uint newSequenceEnd;

                if (newSeqEnd < sequenceEnd)
                {
                    newSequenceEnd = newSeqEnd;
                }
                else
                {
                    newSequenceEnd = sequenceEnd;
                }

                uint i;
                for (i = endPoint + 1; i <= newSequenceEnd; i++)
                {
                    if (dataBytes[i] != 0)
                    {
                        rv = false;
                        break;
                    }
                }
            }

            return rv;  
        }

#region Attributes
		/// <summary>
		/// The sector size used for file reconstruction
		/// </summary>
		public static int SectorSize
		{
			get
			{
				return _sectorSize;
			}
            set
            {
                _sectorSize = value;
            }
		}
#endregion

#region Public Methods
        /// <summary>
        /// Initialises an instance.
        /// </summary>
        public FileSignature()
        {
            ClearStartSequence();
            ClearContent();
            ClearEndSequence();
        }
#endregion

#region Attributes
        /// <summary>
        /// Returns the number of end signatures.
        /// </summary>
        public byte EndSequenceCount
		{
			get
			{
				return (byte)_endSequence.Count;
			}
		}

        /// <summary>
        /// True if the file is a fixed length file
        /// </summary>
        public bool FixedLength
        {
            get
            {
                return _fixedLengthFile;
            }
            set
            {
                _fixedLengthFile = value;
            }
        }

        /// <summary>
        /// The file length for fixed length files
        /// </summary>
        public int FileSize
        {
            get
            {
                return _fileSize;
            }
            set
            {
                _fileSize = value;
            }
        }

        /// <summary>
        /// Returns the start sequence.
        /// </summary>
        public Collection<ByteValue> StartSequence
        {
            get
            {
                Collection<ByteValue> retData = null;
                ByteValue currentVal = null;

                if (_startSequence != null)
                {
                    retData = new Collection<ByteValue>();

                    for (int i = 0; i < _startSequence.Length; i++)
                    {
                        currentVal = new ByteValue();
                        currentVal.Deserialise(_startSequence[i]);
                        retData.Add(currentVal);
                    }
                }

                return retData;
            }
            set
            {
                if (value != null)
                {
                    ClearStartSequence();
                    _startSequence = new ushort[value.Count];

                    ByteValue bv = null;

                    for (int i = 0; i < value.Count; i++)
                    {
                        bv = value[i];
                        if (bv != null)
                        {
                            ushort datum = bv.Serialise();
                            _startSequence[i] = datum;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns a collection of content data.
        /// </summary>
        public Collection<FileContent> Content
        {
            get
            {
                return _fileContent;
            }
        }
#endregion

#region Public Methods
        /// <summary>
        /// Returns the end sequence at index as an array.
        /// </summary>
        /// <param name="index">The index of the end sequence to return.</param>
        public ushort[] EndSequence(byte index)
        {
            ushort[] retData;

            if (_endSequence != null)
            {
                if(index >= 0 && index < _endSequence.Count)
                {
                   retData = _endSequence[index];
                }
                else
                {
                    retData = null;
                }
            }
            else
            {
                retData = null;
            }

            return retData;
        }

        /// <summary>
        /// Adds a specified content data.
        /// </summary>
        /// <param name="content">The FileContent to add.</param>
        public void AddContent(FileContent content)
        {
            if (content != null)
            {
                // Ensure the content isn't already present
                RemoveContent(content);

                if (_fileContent == null)
                {
                    _fileContent = new Collection<FileContent>();
                }

                _fileContent.Add(content);
            }
        }

        /// <summary>
        /// Removes a specified content data if it exists.
        /// </summary>
        /// <param name="content">The FileContent to remove,</param>
        public void RemoveContent(FileContent content)
        {
            int i;
            string compStr = null;
            string currEntry = null;

            compStr = content.ToString();

            for (i = 0; i < _fileContent.Count; i++)
            {
                currEntry = _fileContent[i].ToString();

                if (compStr.Equals(currEntry))
                {
                    _fileContent.RemoveAt(i);
                    break;
                }
            }
        }

        /// <summary>
        /// Adds an end sequence to the set.
        /// </summary>
        /// <param name="dataSequence">The sequence to add.</param>
        public void AddEndSequence(ushort[] dataSequence)
        {
            if (dataSequence != null)
            {
                // Avoid duplication
                RemoveEndSequence(dataSequence);

                if (_endSequence == null)
                {
                    _endSequence = new Collection<ushort[]>();
                }

                _endSequence.Add(dataSequence);
            }
        }

        /// <summary>
        /// Adds an end sequence to the set.
        /// </summary>
        /// <param name="dataSequence">The sequence to add.</param>
        public void AddEndSequence(Collection<ushort> dataSequence)
        {
            ushort[] adapter = null;
            if (dataSequence != null)
            {
                // Create a local array
                adapter = new ushort[dataSequence.Count];

                int i;
                for (i = 0; i < dataSequence.Count; i++)
                {
                    adapter[i] = dataSequence[i];
                }

                AddEndSequence(adapter);
            }
        }

        /// <summary>
        /// Adds an end sequence to the set.
        /// </summary>
        /// <param name="dataSequence">The sequence to add.</param>
        public void AddEndSequence(Collection<ByteValue> dataSequence)
        {
            Collection<ushort> endSeq = null;

            if (dataSequence != null)
            {
                endSeq = ByteValue.ByteValueCollectionToShortCollection(dataSequence);

                AddEndSequence(endSeq);
            }
        }

        /// <summary>
        /// Removes the specified end sequence if it exists in the list.
        /// </summary>
        /// <param name="dataSequence">The sequence to remove.</param>
        public void RemoveEndSequence(ushort[] dataSequence)
        {
            int i;
            string compStr = null;
            string currEntry = null;

            if (dataSequence != null)
            {
                compStr = ByteValue.ShortSequenceAsHexString(dataSequence);

                for (i = 0; i < _endSequence.Count; i++)
                {
                    currEntry = ByteValue.ShortSequenceAsHexString(_endSequence[i]);

                    if (compStr.Equals(currEntry))
                    {
                        _endSequence.RemoveAt(i);
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Removes the specified end sequence if it exists in the list.
        /// </summary>
        /// <param name="dataSequence">The sequence to remove.</param>
        public void RemoveEndSequence(Collection<ushort> dataSequence)
        {
            ushort[] adapter = null;
            if(dataSequence != null)
            {
                adapter = new ushort[dataSequence.Count];

                int i;
                for (i = 0; i < dataSequence.Count; i++)
                {
                    adapter[i] = dataSequence[i];
                }

                RemoveEndSequence(adapter);
            }
        }

        /// <summary>
        /// Removes the specified end sequence if it exists in the list.
        /// </summary>
        /// <param name="dataSequence">The sequence to add.</param>
        public void RemoveEndSequence(Collection<ByteValue> dataSequence)
        {
            Collection<ushort> endSeq = null;

            if (dataSequence != null)
            {
                endSeq = ByteValue.ByteValueCollectionToShortCollection(dataSequence);
                RemoveEndSequence(endSeq);
            }
        }

        /// <summary>
        /// Returns true if a sequence starting at startAt matches the specified file's signature.
        /// </summary>
        /// <param name="byteSequence">The raw data sequence to match.</param>
        /// <param name="startAt">An offset within the sequence to commence matching against.</param>
        public unsafe bool MatchesStart(byte * byteSequence, int startAt)
        {
            bool rv;

            if (byteSequence != null)
            {
                rv = ByteSequenceMatches(_startSequence, byteSequence + startAt);
            }
            else
            {
                rv = false;
            }

            return rv;
        }

        /// <summary>
        /// Returns true if a sequence matches the specified file's embedded content.
        /// </summary>
        /// <param name="byteSequence">The raw data sequence to match.</param>
        /// <param name="lowLimit">The offset within the sequence to match against.</param>
        /// <param name="offset">The sequence's offset within the file.</param>
        public unsafe bool MatchesContent(byte * byteSequence, int lowLimit, int offset)
        {
            bool rv;
            FileContent currentContent = null;

            if (byteSequence != null)
            {
                rv = false;

                int i;
                for (i = 0; i < _fileContent.Count; i++)
                {
                    currentContent = _fileContent[i];

                    if ((currentContent != null) && (currentContent.ContentExists))
                    {
                        int contentOffset = currentContent.Offset;

                        int arrayOffset = (contentOffset - offset) + lowLimit;
                        Collection<ushort> compSeq = currentContent.RawContent;
                        if ((compSeq != null) && (arrayOffset >= lowLimit))
                        {
                            rv = ByteSequenceMatches(compSeq, byteSequence + arrayOffset);
                            break;
                        }
                    }
                }
            }
            else
            {
                rv = false;
            }

            return rv;
        }

        /// <summary>
        /// Returns true if a sequence matches the specified file's end signature.
        /// </summary>
        /// <param name="byteSequence">The raw data sequence to match.</param>
        /// <param name="sequenceLength">The length of the sequence to match.</param>
        /// <param name="startAt">An offset within the sequence to commence matching against.</param>
        /// <param name="offset">The sequence's offset within the file.</param>
        /// <param name="endPoint">If a match was made, the sequence's offset where the end occurred.</param>
        public unsafe bool MatchesEnd(byte* byteSequence, int sequenceLength, int startAt, int offset, int * endPoint)
        {
            bool rv;

            if((byteSequence != null) && (sequenceLength != 0))
            {
                bool foundEnd = false;

                if (_endSequence.Count > 0)
                {
                    int sequenceEnd = sequenceLength - 1;
                    // Try each of the defined end sequences in turn.
                    int i;
                    for (i = 0; i < _endSequence.Count; i++)
                    {
                        if (foundEnd == true)
                        {
                            break;
                        }

                        // Determine the size of the sequence being looked for.
                        // Know the initial charater in the sequence being looked for.
                        // This is done on the assumption that memchr() is faster than
                        // executing a direct comparison over every byte in the data sequence.

                        // Get the length of the current target sequence
                        uint endSequenceLength = (uint)_endSequence[i].Length;

                        // Skip the sequence if it cannot fit in the remaining data.
                        if (startAt < 0 || (long)sequenceLength - startAt < endSequenceLength)
                        {
                            continue;
                        }

                        // Obtain the first character of the end sequence
                        byte endSeqChar = ByteValue.ValueFromSerialisedData(_endSequence[i][0]);

                        // Set the limit for the data sequence being searched.
                        uint byteArraySize = (uint)((sequenceLength - startAt) - endSequenceLength + 1);

                        if (_sectorSize >= 0 && byteArraySize > _sectorSize)
                        {
                            byteArraySize = (uint)_sectorSize;
                        }

                        // Start searching in the data sequence
                        byte * tempPtr = byteSequence + startAt;
                        byte* resultPtr = (byte*)memchr(tempPtr, endSeqChar, (UIntPtr)byteArraySize);
                        // Update the remaining search space available in the sequence
                        byteArraySize -= (uint)((resultPtr - tempPtr) + 1);

                        while (resultPtr != null)
                        {
                            if (ByteSequenceMatches(_endSequence[i], resultPtr))
                            {
                                // In case we match, calculate the ending offset and verify that the
                                // end matches the end of a partial sector - this should be the case
                                // for all valid end matches.
                                *endPoint = (int)((resultPtr - byteSequence) + endSequenceLength - 1);
                            
                                foundEnd = VerifyLastSector(byteSequence, (uint)sequenceEnd, (uint)startAt, (uint)offset, (uint)(*endPoint));

                                if (foundEnd)
                                {
                                    break;
                                }
                            }

                            // No match - resume the search if possible.
                            tempPtr = resultPtr + 1;
                            resultPtr = (byte*)memchr(tempPtr, endSeqChar, (UIntPtr)byteArraySize);
                            // Update the remaining search space available in the sequence
                            byteArraySize -= (uint)((resultPtr - tempPtr) + 1);
                        }
                    }
                }

                // Check if we are dealing with a fixed length file - terminate if the length matches
                if (!foundEnd)
                {
                    if (FixedLength)
                    {
                        ulong dataSize = (uint)(offset + (sequenceLength - startAt));
                        if (dataSize >= (ulong)FileSize)
                        {
                            foundEnd = true;
                        }
                    }
                }

                rv = foundEnd;
            }
            else
            {
                rv = false;
            }

            return rv;
        }

        /// <summary>
        /// Returns the file's sequence as a hex string.
        /// </summary>
        public override string ToString()
        {
            // Just return the start signature string.
            return ByteValue.ShortSequenceAsHexString(_startSequence);
        }

        /// <summary>
        /// Returns the file's sequence as a hex string.
        /// </summary>
        public string EndToString(ushort index)
        {
            string retVal;

            if(index >= 0 && index < _endSequence.Count)
            {
                retVal = ByteValue.ShortSequenceAsHexString(_endSequence[index]);
            }
            else
            {
                retVal = ByteValue.ShortSequenceAsHexString(_endSequence[0]);
            }

            return retVal;
        }
#endregion

#region IDispoable interfaces

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                ClearContent();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

#endregion

    }
}
