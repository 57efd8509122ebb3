using System;
using System.Collections;
using System.Collections.ObjectModel;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using System.Security;
using DP5Engine;

namespace DP5Engine
{
	/// <summary>
	/// Class for recovery of NTFS files and folders
	/// </summary>
	public partial class NtfsScanner : FileSystemScanner
	{
		protected override bool ReadBootSector()
		{
			throw new NotImplementedException();
		}

		public override FileSystemDirectory RunScan(string driveLetter, uint bytesPerSector, bool isFat32Partition)
		{
			throw new NotImplementedException();
		}

		unsafe private static MFTFileRec MFTRecordFromGenericRec(MFTFileRecGenericType* rec)
		{
			throw new NotImplementedException();
		}

		private bool ReadMFT(string driveLetter)
		{
			throw new NotImplementedException();
		}

		private bool RecoverNtfsFile(FileSystemFile file, string subDirectory, int fileNumber)
		{
			throw new NotImplementedException();
		}

		private void DisposeManagedObjects()
		{
			throw new NotImplementedException();
		}

		#region Constants
		// Runtime calls are expensive
		// Call the event only when these % are hit
		private static int ProgressUpdateFrequency = 4;
		#endregion

		#region Structures

		/// <summary>
		/// Structure for saving a Master File Table (MFT) file header
		/// </summary>
		private class MftFileHeader
		{
			public UInt16 Flags;
		}

		/// <summary>
		/// Structure for saving an NTFS $STANDARD_INFORMATION attribute
		/// </summary>
		private class StdInfoRec
		{
			public UInt16 AttributeFlags;
			public UInt32 DosFilePermissions;
		}

		/// <summary>
		/// Structure for saving an NTFS $FILE_NAME attribute
		/// </summary>
		private class FileNameRec
		{
			public UInt64 FileCreateDateTime;
			public UInt64 FileModifyDateTime;
			public UInt64 RealSize;
			public byte FileNameNamespace;
			public string FileName;
		}

		/// <summary>
		/// Structure for saving an index record
		/// </summary>
		private class IndexEntryRec
		{
			public UInt64 FileMFTRef;
			public ushort IndexFlags;
			public FileNameRec FileData;
		}


		/// <summary>
		/// Structure for saving an MFT Record
		/// </summary>
		private class MFTFileRec
		{
			public MftFileHeader Header;
			public StdInfoRec StandardInformation;
			public FileNameRec FileName;
			public string resIdxName;
			public IndexEntryRec[] indexRes;
			public string nonResIdxName;
			public IndexEntryRec[] indexNonRes;
		}

		#endregion

		#region Vars

		
		// Singleton for NTFS scanner

		private static NtfsScanner scanner = null;
		private static UInt64 firstDataSector;

		

		// Current boot sector
		private NtfsBootSector bootSector;
		private UInt64 totalSectors;
		SupportedFileTypeSet _fileTypes;

		#endregion

		#region Properties

		/// <summary>
		/// Get the singleton instance
		/// </summary>
		public static FileSystemScanner Scanner
		{
			get
			{
				if (scanner == null)
					scanner = new NtfsScanner();
				return scanner;
			}
		}

		/// <summary>
		/// Get the first data sector
		/// </summary>
		public static UInt64 FirstDataSector
		{
			get
			{
				return firstDataSector;
			}
		}

		#endregion

		#region Methods

		#region Public

		public static void DestroyInstance()
		{
			
			scanner = null;
		}

		/// <summary>
		/// Cast the passed file reference into a pointer to the MFT record it references
		/// </summary>
		/// <returns>A pointer to an MFT record</returns>
		unsafe private static MFTFileRec MFTRecordFromFileReference(UInt64 fileRef)
		{
			// Declare start of Master File Table record
			MFTFileRecGenericType* rec;
			rec = Module1.mftRecFromFileRef(fileRef);

			return MFTRecordFromGenericRec(rec);
		}

		/// <summary>
		/// Constructor
		/// </summary>
		private NtfsScanner()
		{
			bool success = false;
			try
			{
				InitialiseBaseData();

				// We don't have a boot sector
				bootSector = null;

				// Initialise the driver byte for read accesses
				// Note: the driver bytes per sector field is set initially to 512 by the InitialiseBaseData
				// but will change here when a boot sector is read
				Module1.driveBytesPerSector = 512;
				success = true;
			}
			finally 
			{
				// Clean up
				if (!success)
					base.Dispose(true);
			}
		}

		public void SetFileTypes(SupportedFileTypeSet fileTypes)
		{
			_fileTypes = fileTypes;
		}

		public void SetPartitionSize(ulong partitionSectors)
		{
			totalSectors = partitionSectors;
		}

		/// <summary>
		/// Find all deleted entries using the Turbo Scan process
		/// </summary>
		/// <returns>True for a successful scan</returns>
		[return: MarshalAs(UnmanagedType.U1)]
		private bool TurboScan(string driveLetter)
		{
		    string str = null;
			bool flag;
			MessageEventArgs e = null;
			flag = false;
		    DateTime now = DateTime.Now;
		    OnTurboScanStarting(new EventArgs());

		    if (ReadBootSector())
		    {
		        // Yes we do
		        BootSectorAvailable = true;
		        Module1.initNTFSScannerLocal(
		            bootSector.SectorsPerMTRecord*Module1.bytesPerSector,
		            Module1.bytesPerSector,
		            Module1.sectorsPerCluster);
		        // Continue only if not user stopped

		        if (!CheckStop)
		        {
		            // Populate the entire file system
		            if (ReadMFT(driveLetter))
		            {
		                OnTurboScanEnding(new EventArgs());
		                // Send one final files found event for stragglers
		                OnTurboFilesFound(new FilesFoundEventArgs(FoundFileCount));
		                flag = true;
		            }
		            else
		            {
		                OnErrorMessage(new MessageEventArgs("Unable to scan directory entries due to corruption."));
		                flag = false;
		            }
		        }

		        if (CheckStop)
		        {
		            OnInfoMessage(new MessageEventArgs("Scan was halted by the user."));
		        }
		    }
		    else
		    {
		        // No, we don't
		        BootSectorAvailable = false;
		        OnErrorMessage(new MessageEventArgs("Unable to read partition Boot Sector due to corruption."));
		        flag = false;
		    }

		    // Print duration message
		    DateTime time1 = DateTime.Now;
		    TimeSpan timeSpan = time1.Subtract(now);
		    str = string.Format("Turbo Scan elapsed time was {0:HH:mm:ss}", timeSpan);
		    int lastIndex = str.LastIndexOf(".");
		    e = new MessageEventArgs(str.Substring(0, lastIndex));
		    OnInfoMessage(e);
		    return flag;
		}

		/// <summary>
		/// Recovers a file that has just been deep scanned into a memory buffer
		/// </summary>
		/// <param name="fileSystemFile">File system file to be recovered</param>
		/// <param name="subDirectory">Sub-directory in which to place file or folder</param>
		/// <param name="fileNumber">File number</param>
		/// <returns>True for successful recovery</returns>
		[return: MarshalAs(UnmanagedType.U1)]
		unsafe private bool RecoverDeepScanFile(
			FileSystemFile fileSystemFile, // File to be recovered
			string subDirectory, // Sub-directory in which to place file
			int fileNumber) // File number
		{

            // Byte length of file
            uint bytesToWrite, clustersToRead;

            // Get a pointer to file data
			byte *fileBytes; // Pointer to this files memory

			uint bytesWritten;

			// Destination file path
			string recoverFileName = null;

			// File attributes
			FileAttributes newFileAttributes;

			// True if file has been written
			bool returnValue = false;

			// Error string
			string errStr = null;
			bool errFlag = false;
			string exceptionStackTrace = null;
			uint retriesLeft;

			LowLevelFileOpenException err1 = null;
			LowLevelSectorReadException err2 = null;
			LowLevelFileWriteException err3 = null;

			try {

				recoverFileName = DestinationFolder + subDirectory;
				ForceDirectories(recoverFileName);
				recoverFileName = recoverFileName + "\\" + fileSystemFile.Name;

				// Open the file to receive data
				Module1.fileOpen(recoverFileName, false);

				// Read media sectors into buffer
			    uint fsFileFileSize = fileSystemFile.Size;
			    ulong fileSystemFileStartSector = fileSystemFile.StartSector;
			    bytesToWrite = fsFileFileSize;
			    clustersToRead = 
					(Module1.bytesPerSector > 0 ? bytesToWrite / Module1.bytesPerSector : bytesToWrite / 512);

                // Point to the file's memory block
                fileBytes = (byte*)Module1.malloc(bytesToWrite);

                // Assume that we can allocate more memory to handle this
                // It's just that the whole thing can't fit in one slurp
                if (fileBytes == null)
                {
                    clustersToRead = 4000;
                    bytesToWrite = clustersToRead * (Module1.bytesPerSector > 0 ? Module1.bytesPerSector : 512);
                    fileBytes = (byte*)Module1.malloc(bytesToWrite);
                    if (fileBytes == null)
                    {
                        clustersToRead = 1;
                        bytesToWrite = clustersToRead * (Module1.bytesPerSector > 0 ? Module1.bytesPerSector : 512);
                        fileBytes = (byte*)Module1.malloc(bytesToWrite);
                        if (fileBytes == null)
                        {
                            OnErrorMessage(new MessageEventArgs("RecoverDeepScanFile: Failed to allocate memory for reading data from file being recovered"));
                            return false;
                        }

                    }
                }

                
			    uint remainingBytesToWrite = fsFileFileSize;
                // Move data to file
                while (remainingBytesToWrite > 0)
                {

                    // Handle very last chunk of data, if it's a partial block
                    if (remainingBytesToWrite < bytesToWrite)
                    {
                        bytesToWrite = remainingBytesToWrite;
                        clustersToRead = 
							(Module1.bytesPerSector > 0 ? bytesToWrite / Module1.bytesPerSector : bytesToWrite / 512);
                        if ((Module1.bytesPerSector > 0 ? bytesToWrite % Module1.bytesPerSector : bytesToWrite % 512) != 0)
                            clustersToRead += 1;
                    }

                    // Read file from media
                    // Multiple retries
                    retriesLeft = 3;
                    while (retriesLeft > 0 && !Module1.readSectors(Module1.driveHandle, Module1.driveBytesPerSector, fileSystemFileStartSector, clustersToRead, fileBytes))
                    {
                        retriesLeft--;
                    }

                    // Check for bad read
                    if (retriesLeft == 0)
                    {
                        OnErrorMessage(new MessageEventArgs("RecoverDeepScanFile: Failed to read the data for the file from the device being recovered"));
                        return false;
                    }

                    // Update RemainingBytesToWrite etc
                    remainingBytesToWrite -= bytesToWrite;
                    fileSystemFileStartSector += clustersToRead;

					// Write to Recover File
					uint bytesLeftToWrite = bytesToWrite;
					uint writeOffset = 0;
					while (bytesLeftToWrite > 0)
					{
						bytesWritten = Module1.fileWrite(fileBytes, writeOffset, bytesLeftToWrite);
						bytesLeftToWrite -= bytesWritten;
						writeOffset += bytesWritten;
					}

                    // Post progress update
					OnRecoveryProgress(new ProgressEventArgs((uint)fileNumber));
				}
				
				// Release memory for file
				Module1.free(fileBytes);
				
				// Close the recovered file
				Module1.fileClose();

				// Setup file attributes
				newFileAttributes = FileAttributes.Normal;
				if (((FileAttributes)fileSystemFile.Attribute & (FileAttributes.Archive | FileAttributes.System | FileAttributes.Hidden | FileAttributes.ReadOnly)) != 0)
				{
					newFileAttributes = (
						(((FileAttributes)fileSystemFile.Attribute & (FileAttributes.ReadOnly)) != 0 ? FileAttributes.ReadOnly : FileAttributes.Normal) |
						(((FileAttributes)fileSystemFile.Attribute & (FileAttributes.Hidden)) != 0 ? FileAttributes.Hidden : FileAttributes.Normal) |
						(((FileAttributes)fileSystemFile.Attribute & (FileAttributes.System)) != 0 ? FileAttributes.System : FileAttributes.Normal) |
						(((FileAttributes)fileSystemFile.Attribute & (FileAttributes.Archive)) != 0 ? FileAttributes.Archive : FileAttributes.Normal)
						);
				}

				// Update attributes
				System.IO.File.SetAttributes(recoverFileName, newFileAttributes);

				returnValue = true;
			}
			catch (LowLevelFileOpenException e1)
			{
				errFlag = true;
				err1 = e1;
			    errStr = err1.Message;
                exceptionStackTrace = err1.StackTrace;
			}
			catch (LowLevelSectorReadException e2)
			{
				errFlag = true;
				err2 = e2;
				errStr = err2.Message;
				exceptionStackTrace = err2.StackTrace;
			}
			catch (LowLevelFileWriteException e3)
			{
				errFlag = true;
				err3 = e3;
				errStr = err3.Message;
				exceptionStackTrace = err3.StackTrace;
			}

			if (errFlag)
			{
			    errStr = String.Format(CultureInfo.InvariantCulture, "Error in RecoverDeepScanFile : {0} err: {1}",fileSystemFile.Name, errStr);
				OnErrorMessage(new MessageEventArgs(errStr));
				errStr =String.Format(CultureInfo.InvariantCulture, "Stack trace for exception : {0}",exceptionStackTrace);
				OnErrorMessage(new MessageEventArgs(errStr));
				returnValue = false;
			}

			return returnValue;
		}

		/// <summary>
		/// Walk the directory tree starting from the given reference (usually the root directory)
		/// </summary>
		/// <param name="rootDirReference">The MFT record reference for the root directory</param>
		private void WalkDirectoryTree(UInt64 rootDirReference, string driveLetter)
		{
			//***************************************//
			// This section handles the root node
			//***************************************//
			MFTFileRec mftEntry = null;

			// Point rootDir to root of Master File Table directory
			mftEntry = MFTRecordFromFileReference(rootDirReference);
						
			if(mftEntry != null)
			{

				RootDirectory.MFTEntry = rootDirReference;

				if (driveLetter != null)
						RootDirectory.Name = driveLetter + ":";

				//***************************************//
				// This function will call in turn will
				// walk the rest of the FS by called 
				// End of the recursive calls   
				//***************************************//
				FindChildren(RootDirectory, mftEntry);
			}
		}


		/// <summary>
		/// Recursive function called by WalkDirectoryTree which can call itself if a subdir found
		/// </summary>
		/// <param name="parentDir">Parent of child</param>
		/// <param name="mftDir">Points to a MFTFileRec (disk structure)</param>
		private void FindChildren(FileSystemDirectory parentDir, MFTFileRec mftDir)
		{
			if ((parentDir == null) || (mftDir == null))
				return;

            if (CheckStop) return;
			
			if (!parentDir.Scanned)
			{
				//***************************************//
				// All dir entries are found in the
				// indexes either resIdx or nonresIdx.
				// Any entries are put into processing
				//***************************************//
				if(String.Equals(mftDir.resIdxName, "$I30")==true)
				{
					ScanIndexEntries(parentDir, mftDir.indexRes);
				}

                if (CheckStop) return;
				
				if (String.Equals(mftDir.nonResIdxName, "$I30")==true)
				{
					ScanIndexEntries(parentDir, mftDir.indexNonRes);
				}

					parentDir.Scanned = true;
				

			}
		}


		/// <summary>
		/// Creates a file system file or directory object as appropriate
		/// </summary>
		/// <param name="parentDir">Parent of the current index record</param>
		/// <param name="indexRecord">The current index record</param>
		private void SaveChildRecord(FileSystemDirectory parentDir, IndexEntryRec indexRecord)
		{
			MFTFileRec mftEntry = null;
			FileSystemFile fsFile = null;
			FileSystemDirectory fsDir = null;

			// Point mftEntry to start of current child record in MFT
			mftEntry = MFTRecordFromFileReference(indexRecord.FileMFTRef);
		
			//***************************************//
			// Checks
			//***************************************//
			if(mftEntry == null) 
				return;
		
			if (mftEntry.Header == null)
				return;

			if (mftEntry.StandardInformation == null)
				return;

			if (mftEntry.FileName == null)
				return;
				
			//***************************************//
			// Is this object marked as a deleted file?
			//***************************************//
			if ((mftEntry.Header.Flags & 1)==0) 
				return;

			// Is the file an OS temporary file?
			if ((mftEntry.StandardInformation.DosFilePermissions & 0x00000004)!=0) 
				return;
					
			//***************************************//
			// OK code can process this file further
			//***************************************//

			if((mftEntry.Header.Flags & 2)!=0)
			{
				fsDir = new FileSystemDirectory();
				fsDir.Name = mftEntry.FileName.FileName;
				fsDir.ParentDirectory = parentDir;
				fsDir.Encrypted = ((mftEntry.StandardInformation.AttributeFlags & 0x4000)!=0);
				fsDir.MFTEntry = Module1.extractFileRecordNo(indexRecord.FileMFTRef);

				OnFoundDir(new FoundDirEventArgs(fsDir.Name, true));

				FoundDirectoryCount++;

				//***************************************//
				// Call the FindChildren function 
				// recursively to find all child entries
				//***************************************//
				FindChildren(fsDir, mftEntry);

				// Add the directory
				FileSystemScanner.AddDirectoryToDirectory(parentDir, fsDir);

				OnFoundDir(new FoundDirEventArgs(fsDir.Name, false));
			}
			else
			{
				fsFile = new FileSystemFile();
				fsFile.Name = mftEntry.FileName.FileName;
				fsFile.ParentDirectory = parentDir;
				fsFile.Encrypted = ((mftEntry.StandardInformation.AttributeFlags & 0x4000)!=0);
				fsFile.MFTEntry = Module1.extractFileRecordNo(indexRecord.FileMFTRef);
				fsFile.DosAttributes = mftEntry.StandardInformation.DosFilePermissions;
				fsFile.CreateTime = indexRecord.FileData.FileCreateDateTime;
				fsFile.ModifyTime = indexRecord.FileData.FileModifyDateTime;
				fsFile.RealSize = indexRecord.FileData.RealSize;

				OnFoundFile(new FoundFileEventArgs(fsFile.Name));

				FoundFileCount++;

				FileSystemScanner.AddFileToDirectory(parentDir, fsFile);
			}
		}

		/// <summary>
		/// Recursive function called by WalkDirectoryTree 
		/// </summary>
		/// <param name="parentDir">Parent directory</param>
		/// <param name="items">Index entry items</param>
		private void ScanIndexEntries(FileSystemDirectory parentDir, IndexEntryRec[] items)
		{
			IndexEntryRec indexRecordRec = null;

			if (items == null) 
				return;

            for (int index = 0; index < items.Length; index++)
            {

                // Point IndexRecord at start of index record table
                indexRecordRec = items[index];
                if (indexRecordRec == null)
                    continue;

                // Check Index has MRE's for files and is MREable index
                if ((indexRecordRec.FileData == null) || ((indexRecordRec.IndexFlags & 2) != 0))
                    continue;

                //***************************************//
                // Is it a candidate for an entry?
                //***************************************//
                if ((indexRecordRec.FileData.FileNameNamespace & 1) != 0)
                {
                    // Have found a child to one of our dir's
                    SaveChildRecord(parentDir, indexRecordRec);
                }

                if (CheckStop) break;

            }
        }

		/// <summary>
		/// Test if an MFT file is an immediate child of the starting directory
		/// </summary>
		/// <param name="startAtDir">Will attempt to find the MFT file in the passed directory and it's children</param>
		/// <param name="fileRef">MFT file reference to find</param>
		/// <param name="parentRef">MFT file reference of file to find's parent</param>
        ///<param name="filesRec">Receives the FileSystemDirectory record of MFT file to find</param>
		///<param name="filesParent">Receives the FileSystemDirectory record of MFT file to find's parent</param>
		/// <returns>True if the MFT file was found and is an child of the start directory</returns>
		[return: MarshalAs(UnmanagedType.U1)]
		private bool IsMFTFileInData(FileSystemDirectory startAtDir, UInt64 fileRef, UInt64 parentRef, ref FileSystemDirectory filesRec, ref FileSystemDirectory filesParent)
		{
			bool found = false;
			FileSystemNode fsNode = null;

			filesParent = null;
			filesRec = null;

			if (startAtDir == null)
			{
				found = false;
			}
			else if (startAtDir.MFTEntry == fileRef)
			{
				found = true;
				filesRec = startAtDir;
			}
			else
			{
				for (int index = 0; (index < startAtDir.DirectoryContents.Count) && (!found); index++)
				{
					fsNode = (FileSystemNode)startAtDir.DirectoryContents[index];
					if (fsNode.GetType().Name.Equals("FileSystemDirectory"))
						found = IsMFTFileInData((FileSystemDirectory)fsNode, fileRef, parentRef, ref filesRec, ref filesParent);
					else
						found = (fsNode.MFTEntry == fileRef);
				}
			}

			if (!found && (startAtDir != null) && (startAtDir.MFTEntry == parentRef))
				filesParent = startAtDir;

			return found;
		}

        /// <summary>
		/// Test for an item name in the folder indexes
		/// </summary>
		/// <param name="itemName">Name of file system item, that I test against to be MFT file record</param>
		/// <param name="items">Index entries to scan</param>
		unsafe private void* ScanIndexesForName(string itemName, IndexEntryRec[] items)
		{
			IndexEntryRec indexRecordRec = null;
			MFTFileRecGenericType* mftEntry = null;
			string entryUpper = null;

			if (String.IsNullOrEmpty(itemName))
				return null;

			if (items == null)
				return null;

			for (int index = 0; (index < items.Length) && (mftEntry == null); index++)
			{
				indexRecordRec = items[index];
				if (indexRecordRec == null)
					continue;

				if ((indexRecordRec.FileData == null) || ((indexRecordRec.IndexFlags & 2) != 0))
					continue;

				if ((indexRecordRec.FileData.FileNameNamespace & 1) != 0)
				{
					entryUpper = indexRecordRec.FileData.FileName.ToUpperInvariant();
					if (entryUpper.Equals(itemName))
						mftEntry = Module1.mftRecFromFileRef(indexRecordRec.FileMFTRef);
				}
			}

			return mftEntry;
		}
		

		/// <summary>
		/// Find the parent directory in which to place the file system item to recover
		/// </summary>
		/// <param name="originalPath">Previous path and filename of this file system object</param>
		/// <returns>Pointer to a FileSystemDirectory object whose directory contents the file is placed in</returns>
		private FileSystemDirectory FindTrueParentDirectory(string originalPath)
		{
			string returnPath;
			FileSystemDirectory targetDir, dir1, dir2;
			Collection<string> pathParts;
			int index3;
			int index2 ;
			string dirName;
			string dirPart = null;
			returnPath = null;
			pathParts = null;
			index2 = 0;
			targetDir = null;
			ArrayList dirList;
			FileSystemNode dummy;
			bool found;
			string nodeType;
			FileSystemDirectory returnDir;
			dummy = null;
			dir1 = null;

			if (String.IsNullOrEmpty(originalPath))
			{
				returnDir = RootDirectory;
			}
			else
			{

				// Split up the folder/file path
				dirPart =(Path.GetDirectoryName(originalPath));	
				returnPath = (Path.GetFileName(originalPath));

				if (String.IsNullOrEmpty(dirPart) && String.IsNullOrEmpty(returnPath))
				{
					returnDir = RootDirectory;
				}
				else
				{

					// Split up the path by the path separator character
					pathParts = new Collection<string>();
					pathParts.Add(returnPath);
					while (!string.IsNullOrEmpty(dirPart))
					{
						returnPath = Path.GetFileName(dirPart);
						dirPart = Path.GetDirectoryName(dirPart);
						if (!string.IsNullOrEmpty(returnPath))
							pathParts.Insert(0, returnPath);
					}

					// Point to the root directory object
					targetDir = null;

					index2 = 0;

					dir1 = RootDirectory;
					while ((targetDir == null) && (index2 < pathParts.Count))
					{
						// Search all child dirs
						returnPath = pathParts[index2];
						found = false;

						if (dir1.HasSubdirectories)
						{
							dirList = dir1.DirectoryContents;
							index3 = 0;
							
							while ((index3 < dirList.Count) && (!found))
							{
								dummy = (FileSystemNode)dirList[index3];
								nodeType = dummy.GetType().Name.ToUpperInvariant();
								if (String.Equals(nodeType,"FILESYSTEMDIRECTORY"))
								{
									dirName = dummy.Name.ToUpperInvariant();
									if (String.Equals(dirName,returnPath.ToUpperInvariant()))
									{
										found = true;
										dir2 =(FileSystemDirectory)dirList[index3];
										dir1 = dir2;
										index2 += 1;
										if (index2 == pathParts.Count)
											targetDir = dir1;
										else 
											returnPath = pathParts[index2];
								
									}
								}

								index3++;
							}
				
						}

						// If we haven't found a match in the child folders then we need to create the directory specified
						// in the filepath. This is because there are logger/filesys objects created directly under the root 
						// directory that contain files but we haven't assigned a FS dir as their parents
						if (!found)
						{
							for(int index = index2; index<pathParts.Count; index++) 
							{
								returnPath = pathParts[index];
								dir2 = new FileSystemDirectory();
								dir2.Name = returnPath;
								dir2.ParentDirectory = dir1;
								dir2.Encrypted = false;
								dir2.MFTEntry = UInt64.MaxValue;
								dir2.Scanned = false;
								dir2.HasSubdirectories = false;
								FileSystemScanner.AddDirectoryToDirectory(dir1, dir2);
								dir1 = dir2;
							}

							targetDir = dir1;
						}

					}

					returnDir = targetDir;
				}
			}
			return returnDir;
		}



		/// <summary>
		/// Test that an item name is a single path component
		/// </summary>
		/// <param name="name">Name of the file system item</param>
		/// <returns>True if the name can be used as one file or folder name</returns>
		private static bool IsPlainItemName(string name)
		{
			return !String.IsNullOrEmpty(name)
				&& name != "."
				&& name != ".."
				&& name.IndexOfAny(Path.GetInvalidFileNameChars()) < 0;
		}

		/// <summary>
		/// Check if floppy has been Quick formatted
		/// </summary>
		/// <returns>Always false</returns>
		[return: MarshalAs(UnmanagedType.U1)]
		protected override bool WasItQuickFormatted()
		{
			bool returnValue = false;
			return returnValue;
		}


		[return: MarshalAs(UnmanagedType.U1)]
		public override bool RecoverSelection(FileSystemDirectory startingAtDirectory, string parentPath)
		{
			FileSystemFile currFile;
			FileSystemNode currItem = null;
			bool returnValue;
			string type;
			bool proceedFlag;
			//Current dir to recover. Created from parent path and current dir item name
			string currPath = null;
			string errStr = null;
			//Current file to recover. Created from parent path and current file item name
			string currFilePath = null;
			
			currFile = null;
			returnValue = false;
			
			if (AppConfig.LiteEdition)
				return false;

			if (startingAtDirectory == null)
				return false;

			// Protect from bad paths entered by caller - will create the right path on the fly and pass it down the
			// call stack recursively
			if (parentPath == null)
				parentPath = string.Empty;

			// Default return value
			returnValue = true;

			for(int index=0; index<startingAtDirectory.DirectoryContents.Count; index++) 
			{
				if (CheckStop) break;

				// Look at each item of this directory in turn
				// Call this function if we hit a subdir
				currItem = (FileSystemNode)startingAtDirectory.DirectoryContents[index];
				type = currItem.GetType().Name;

				if (type.Equals("FileSystemDirectory"))
				{

					currPath = parentPath + @"\" + currItem.Name;
            
					if (!IsPlainItemName(currItem.Name))
					{
						errStr =String.Format(CultureInfo.InvariantCulture, "Folder {0} has an invalid name and cannot be recovered", currPath);
						OnErrorMessage(new MessageEventArgs(errStr));
					}
					else if (currItem.Encrypted)
					{
						errStr =String.Format(CultureInfo.InvariantCulture, "Encrypted folder {0} cannot be recovered", currPath);
						OnErrorMessage(new MessageEventArgs(errStr));
					}
					else
					{

						// Recursive call
						proceedFlag = RecoverSelection((FileSystemDirectory)currItem, currPath);

						// A failure will fail the whole operation
						if (!proceedFlag)
							returnValue = false;
					}
				}
				else
				{
					currFile = (FileSystemFile)currItem;
					bool recoverFlag = false;
					bool deepScanned = currFile.DeepScanned;

					if (currFile.Recover)
					{
						RecoverFileNo++;
					
						// Create the full destination path and name
						currFilePath = parentPath + @"\" + currFile.Name;

						//
						// Verify that recovery file can be created
						//
						// Check for encrypted file
						if (!IsPlainItemName(currFile.Name))
						{
							errStr =String.Format(CultureInfo.InvariantCulture, "File {0} has an invalid name and cannot be recovered", currFilePath);
							OnErrorMessage(new MessageEventArgs(errStr));
						}
						else if (currFile.Encrypted)
						{
							errStr =String.Format(CultureInfo.InvariantCulture, "Encrypted file {0} cannot be recovered", currFilePath);
							OnErrorMessage(new MessageEventArgs(errStr));
						}
						else
						{
							// Check Recovery Folder space for non-zero files
							if (currFile.RealSize != 0)
							{

								recoverFlag = FileSystemScanner.EnoughSpace(DestinationFolder, currFile.RealSize);

								if (!recoverFlag)
								{
									// No space so warn
									errStr =
										String.Format(
											CultureInfo.InvariantCulture,
											"Insufficient space in {0} for file {1} ({2} bytes)",
											DestinationFolder,
											currFilePath,
											currFile.RealSize);
									OnErrorMessage(new MessageEventArgs(errStr));
								}
							}
							else
							{
								// Zero length files yopen to no such issue so always ok to flag recover
								recoverFlag = true;
							}
						}
					}

					if (recoverFlag)
					{
						// Recover the currFile file, either resident or not
						bool proceedToRecover;

						if (deepScanned)
						{
							proceedToRecover = RecoverDeepScanFile(currFile, parentPath, (int)RecoverFileNo);
						}
						else
						{
							proceedToRecover = RecoverNtfsFile(currFile, parentPath, (int)RecoverFileNo);
						}

						// A failure will fail the warle operation
						if (!proceedToRecover)
							returnValue = false;
						
					}
				}
			}

			return returnValue;
		}

		/// <summary>
		/// Cleanup memory.
		/// </summary>
		protected override void Dispose([MarshalAs(UnmanagedType.U1)] bool disposing)
		{
			if (disposing)
			{
				try
				{
                    DisposeManagedObjects();
				}
				finally
				{
					base.Dispose(true);
				}
			}
			else
			{
				#region Finalization
				//IMPORTANT: Should not use internal objects created on heap anymore

				base.Dispose(false);
				#endregion
			}                      

		}
		#endregion
		#endregion
	}
}
