using System;
using System.Collections.ObjectModel;
using System.Globalization;
using System.IO;
using System.Xml;

namespace DP5Engine
{
	/// <summary>
	/// The set of all supported file type data.
	/// </summary>
	public class SupportedFileTypeSet : System.IDisposable
	{
        private string _parameterFileName;

        private Collection<SupportedFileType> _fileTypes;
        
        private bool _editMode;

        /// <summary>
        /// Remove references to all known file signature data.
        /// </summary>
        /// <param name="createNew">If true create a new signature collection else set it to null.</param>
        private void ClearFileTypes(bool createNew)
        {
            if (_fileTypes != null)
            {
                _fileTypes.Clear();
                _fileTypes = null;
            }

            if (createNew)
            {
                _fileTypes = new Collection<SupportedFileType>();
            }
        }

        /// <summary>
        /// Initialises internal data.
        /// </summary>
        private void InitialiseData()
        {
            _parameterFileName = string.Empty;
            
            _editMode = false;
            
            ClearFileTypes(true);
        }

        #region Public Functions
        /// <summary>
        /// Initialise an instance.
        /// </summary>
        /// <param name="enableAllTypes">Set to true to ignore the enable/disable flags and return all types pending a search.</param>
        public SupportedFileTypeSet(bool enableAllTypes)
        {
            InitialiseData();
            
            if (enableAllTypes)
            {
                _editMode = true;
            }
        }

        /// <summary>
        /// Initialise an instance.
        /// </summary>
        public SupportedFileTypeSet()
        {
            InitialiseData();
        }
#endregion

#region IDispoable interfaces

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                ClearFileTypes(false);
            }
        }

        public void Dispose()
        {
            Dispose(true);
            System.GC.SuppressFinalize(this);
        }

#endregion

        #region Public Methods
        /// <summary>
        /// Returns the file type at the specified index or null if not present.
        /// </summary>
        /// <param name="index">The index in the collection of signature data to return</param>
        public SupportedFileType FileTypeAtIndex(short index)
        {
            SupportedFileType retVal;

            if (_fileTypes != null)
            {
                if (index >= 0 && index < _fileTypes.Count)
                {
                    retVal = _fileTypes[index];
                }
                else
                {
                    retVal = null;
                }
            }
            else
            {
                retVal = null;
            }

            return retVal;
        }

        /// <summary>
        /// Returns the total number of signatures in the list.
        /// </summary>
        public int ItemCount
        {
            get
            {
                int numItems;

                if (_fileTypes == null)
                {
                    numItems = 0;
                }
                else
                {
                    numItems = _fileTypes.Count;
                }

                return numItems;
            }
        }

        /// <summary>
        /// The sector size used for file reconstruction
        /// </summary>
        public int SectorSize
        {
            get
            {
                return FileSignature.SectorSize;
            }
            set
            {
                FileSignature.SectorSize = value;
            }
        }

        /// <summary>
        /// True if in edit mode and the enable/disable flags should be overridden.
        /// </summary>
        public bool EditMode
        {
            get
            {
                return _editMode;
            }
            set
            {
                _editMode = value;
            }
        }
#endregion

        #region Public Methods
        /// <summary>
        /// Add a new file type to the set
        /// </summary>
        /// <param name="newItem">The file type to add</param>
        public void AddFileType(SupportedFileType newItem)
        {
            if (newItem != null)
            {
                // Make sure the file type item isn't already in the set
                RemoveFileType(newItem);

                if (_fileTypes == null)
                {
                    _fileTypes = new Collection<SupportedFileType>();
                }

                _fileTypes.Add(newItem);
            }
        }

        /// <summary>
        /// Remove a file type from the set
        /// </summary>
        /// <param name="item">The file type to remove</param>
        public void RemoveFileType(SupportedFileType item)
        {
            int i;
            string curVal = null;
            string compVal = null;

            if ((item != null) && (_fileTypes != null))
            { 
                compVal = item.FileExtension;

                for (i = 0; i < ItemCount; i++)
                {
                    curVal = _fileTypes[i].FileExtension;
                    if (curVal.Equals(compVal))
                    {
                        _fileTypes.RemoveAt(i);
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Load the file types from an XML parameter file (settings.ir4). Its FileTypes element holds FileType
        /// elements (attributes Extension, Description, AllowSearch), each with Signature elements: Start, the start
        /// bytes in hex where "xx" matches any byte; Size, the length of a fixed length file; End children, each an
        /// end sequence; Content children, bytes at an Offset in the file. Types whose search is off are left out
        /// unless in edit mode. A malformed file raises an InvalidDataException naming the file.
        /// </summary>
        /// <param name="fileName">The parameter file's path</param>
        public void LoadFromFile(string fileName)
        {
            XmlDocument document = new XmlDocument();

            ClearFileTypes(true);
            _parameterFileName = fileName;

            try
            {
                document.Load(fileName);
                if (document.DocumentElement.Name != "FileTypes")
                {
                    throw new FormatException("The root element is not FileTypes.");
                }

                foreach (XmlElement typeElement in document.DocumentElement.SelectNodes("FileType"))
                {
                    SupportedFileType fileType = new SupportedFileType();
                    fileType.FileExtension = typeElement.GetAttribute("Extension");
                    fileType.Description = typeElement.GetAttribute("Description");
                    fileType.AllowSearch = bool.Parse(typeElement.GetAttribute("AllowSearch"));

                    foreach (XmlElement signatureElement in typeElement.SelectNodes("Signature"))
                    {
                        FileSignature signature = new FileSignature();
                        signature.StartSequence = ParseSequence(signatureElement.GetAttribute("Start"));
                        if (signatureElement.HasAttribute("Size"))
                        {
                            signature.FixedLength = true;
                            signature.FileSize = int.Parse(signatureElement.GetAttribute("Size"), CultureInfo.InvariantCulture);
                        }
                        foreach (XmlElement endElement in signatureElement.SelectNodes("End"))
                        {
                            signature.AddEndSequence(ParseSequence(endElement.InnerText));
                        }
                        foreach (XmlElement contentElement in signatureElement.SelectNodes("Content"))
                        {
                            FileContent content = new FileContent();
                            content.Offset = int.Parse(contentElement.GetAttribute("Offset"), CultureInfo.InvariantCulture);
                            foreach (ByteValue value in ParseSequence(contentElement.InnerText))
                            {
                                content.AddContent(value);
                            }
                            signature.AddContent(content);
                        }
                        fileType.AddSignature(signature);
                    }

                    if (_editMode || fileType.AllowSearch)
                    {
                        AddFileType(fileType);
                    }
                }
            }
            catch (Exception ex) when (ex is XmlException || ex is FormatException || ex is OverflowException)
            {
                throw new InvalidDataException(string.Format(CultureInfo.InvariantCulture, "{0}: {1}", fileName, ex.Message), ex);
            }
        }

        /// <summary>
        /// Convert a hex byte sequence, "xx" for any byte, to byte values.
        /// </summary>
        private static Collection<ByteValue> ParseSequence(string hex)
        {
            if (hex.Length == 0 || hex.Length % 2 != 0)
            {
                throw new FormatException(string.Format(CultureInfo.InvariantCulture, "Bad byte sequence \"{0}\".", hex));
            }

            Collection<ByteValue> sequence = new Collection<ByteValue>();
            for (int i = 0; i < hex.Length; i += 2)
            {
                ByteValue value = new ByteValue();
                string pair = hex.Substring(i, 2);
                if (!pair.Equals("xx", StringComparison.OrdinalIgnoreCase))
                {
                    value.Value = byte.Parse(pair, NumberStyles.AllowHexSpecifier, CultureInfo.InvariantCulture);
                }
                sequence.Add(value);
            }

            return sequence;
        }

        /// <summary>
        /// Search the supported file type signatures for a match with the byte sequence passed in at offset startAt.
        /// Returns the located signature if a match was found or null if no match was found.
        /// </summary>
        /// <param name="byteSequence">The byte sequence to match</param>
        /// <param name="startAt">The indext in the byte sequence to start matching from</param>
        /// <param name="fileSignature">A reference to return the located file signature in</param>
        /// <param name="fileExtension">A reference to return the located file extension in</param>
        public unsafe bool FindMatchingStart(byte * byteSequence, int startAt, ref FileSignature fileSignature, ref string fileExtension)
        {
            bool retVal;

            if (byteSequence != null)
            {
                bool found = false;
                int i;
                for (i = 0; i < ItemCount; i++)
                {
                    if (_fileTypes[i].MatchesAtStart(byteSequence, startAt, ref fileSignature))
                    {
                        fileExtension = _fileTypes[i].FileExtension;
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
