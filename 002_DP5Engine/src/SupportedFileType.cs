using System;
using System.Collections.ObjectModel;

namespace DP5Engine
{
	/// <summary>
	/// Defines a file type supported by the application.
    /// </summary>
    public class SupportedFileType : IDisposable
    {
        enum Constants
        {
            FILE_EXTENSION = 3,
            MAX = 255,
            CHARCODE_BASE = 31,
            FT_MASK = 0x7F,
            AS_MASK = 0x80
        };
        
        private static int FileExtensionLength = (int)Constants.FILE_EXTENSION;
        private static int MaximumSize = (int)Constants.MAX;

        private static byte FileTypeMask = (byte)Constants.FT_MASK;
        private static byte AllowSearchMask = (byte)Constants.AS_MASK;
        private static byte _characterCodeBase = (byte)Constants.CHARCODE_BASE;

        private string _extension;
        private string _description;
        private FileTypeCode _fileType;

        private bool _allowSearch;
        private Collection<FileSignature> _fileSignature;

        private void ClearSignatures(bool createNew)
        {
            if (_fileSignature != null)
            {
                _fileSignature.Clear();
            }

            if (createNew)
            {
                _fileSignature = new Collection<FileSignature>();
            }
            else
            {
                _fileSignature = null;
            }
        }


        /// <summary>
        /// Initialise an instance.
        /// </summary>
        public SupportedFileType()
        {
            _extension = string.Empty;
            _description = string.Empty;
            _fileType = FileTypeCode.UNKNOWN;
            _allowSearch = false;
            
            ClearSignatures(true);
        }

        #region IDispoable interfaces

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                ClearSignatures(false);
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion

        #region Attributes
        /// <summary>
        /// The file's extension.
        /// </summary>
        public string FileExtension
        {
            get
            {
                return _extension;
            }
            set
            {
                if (!string.IsNullOrEmpty(value))
                {
                    _extension = value;
                }
            }
        }

        /// <summary>
        /// The file type's description.
        /// </summary>
        public string Description
        {
            get
            {
                return _description;
            }
            set
            {
                if (!string.IsNullOrEmpty(value))
                {
                    _description = value;
                }
            }
        }

        /// <summary>
        /// The FileType enum value for the file.
        /// </summary>
        public FileTypeCode FileType
        {
            get
            {
                return _fileType;
            }
            set
            {
                _fileType = value;
            }
        }

        /// <summary>
        /// the set of FileSignature objects for the file type.
        /// </summary>
        public Collection<FileSignature> Signature
        {
            get
            {
                return _fileSignature;
            }
        }

        /// <summary>
        /// Returns the total number of file types supported by the application.
        /// </summary>
        public byte FileSignatureCount
        {
            get
            {
                byte numItems;

                if (_fileSignature == null)
                {
                    numItems = 0;
                }
                else
                {
                    numItems = (byte)_fileSignature.Count;
                }

                return numItems;
            }
        }

        /// <summary>
        /// Returns true if the FileType has signature(s) defined.
        /// </summary>
        public bool HasSignature
        {
            get
            {
                bool found;

                if (_fileSignature != null && _fileSignature.Count > 0)
                {
                    found = true;
                }
                else
                {
                    found = false;
                }

                return found;
            }
        }

        /// <summary>
        /// Used to set/get the file enabled/disabled flag.
        /// </summary>
        public bool AllowSearch
        {
            get
            {
                return _allowSearch;
            }
            set
            {
                _allowSearch = value;
            }
        }
#endregion

        #region Public Methods
        /// <summary>
        /// Add a signature record to the set for the file type.
        /// </summary>
        /// <param name="signature">The signature record to add.</param>
        public void AddSignature(FileSignature signature)
        {
            if (signature != null)
            {
                // Make sure it doesn't already exist;
                RemoveSignature(signature);

                if (_fileSignature == null)
                {
                    _fileSignature = new Collection<FileSignature>();
                }

                _fileSignature.Add(signature);
            }
        }

        /// <summary>
        /// Remove the specified signature if it exists in the type's set.
        /// </summary>
        /// <param name="signature">The signature to remove.</param>
        public void RemoveSignature(FileSignature signature)
        {
            int i;
            string curVal = null;
            string compVal = null;

            if (signature != null)
            {
                if (_fileSignature != null)
                {
                    compVal = signature.ToString();

                    for (i = 0; i < _fileSignature.Count; i++)
                    {
                        curVal = _fileSignature[i].ToString();
                        if (curVal.Equals(compVal))
                        {
                            _fileSignature.RemoveAt(i);
                            break;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Check if the file's fixed or variable length signature sequence matches the byte sequence passed in at offset startAt
        /// </summary>
        /// <param name="byteSequence">The byte sequence to match</param>
        /// <param name="startAt">The index in the byte sequence to start matching from</param>
        /// <param name="fileSignature">A reference used to return the file signature for the matching file type</param>
        public unsafe bool MatchesAtStart(byte * byteSequence, int startAt, ref FileSignature fileSignature)
        {
            bool retVal;

            if (byteSequence != null && _fileSignature != null)
            {
                bool found = false;
                int n = _fileSignature.Count;

                int i;
                for (i = 0; i < n; i++)
                {
                    if (_fileSignature[i].MatchesStart(byteSequence, startAt))
                    {
                        fileSignature = _fileSignature[i];
                        found = true;
                        break;
                    }
                }

                retVal = found;
            }
            else
            {
                retVal = false;
            }

            return retVal;
        }

#endregion

    }
}
