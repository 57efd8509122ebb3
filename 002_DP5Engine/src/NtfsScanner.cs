using System;
using System.Collections;
using System.Collections.Generic;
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
		/// <summary>
		/// Read the NTFS boot sector and take the volume's geometry from it
		/// </summary>
		/// <returns>False when sector 0 is not an NTFS boot sector</returns>
		unsafe protected override bool ReadBootSector()
		{
			if (!Module1.readBootSector(Module1.driveHandle, Module1.driveBytesPerSector, 0, true))
				return false;
			bootSector = new NtfsBootSector();
			Module1.bytesPerSector = bootSector.BytesPerSector;
			Module1.sectorsPerCluster = bootSector.SectorsPerCluster;
			Module1.driveBytesPerSector = bootSector.BytesPerSector;

			// NTFS numbers its clusters from the first sector of the volume
			firstDataSector = 0;
			totalSectors = bootSector.TotalSectors;
			return true;
		}

		/// <summary>
		/// Turbo scan the volume's directory tree, then deep scan the clusters its $Bitmap leaves free
		/// </summary>
		/// <returns>The root directory</returns>
		unsafe public override FileSystemDirectory RunScan(string driveLetter, uint bytesPerSector, bool isFat32Partition)
		{
			void* handle;

			// The singleton is reused: drop what the last scan found
			InitialiseBaseData();
			DisposeManagedObjects();

			Module1.driveBytesPerSector = bytesPerSector;
			Module1.driveHandle = Module1.CreateFile(@"\\.\" + driveLetter + ":", false);
			try
			{
				TurboScan(driveLetter);
				if (BootSectorAvailable && !CheckStop)
				{
					ReadVolumeBitmap();
					DeepScan(_fileTypes, firstDataSector, totalSectors, Module1.bytesPerSector, Module1.sectorsPerCluster, ProgressUpdateFrequency, SectorInUse);
				}
			}
			finally
			{
				handle = Module1.driveHandle;
				Module1.driveHandle = null;
				Module1.closeDevice(&handle);
			}
			return RootDirectory;
		}

		/// <summary>
		/// Copy an MFT record into the MFTFileRec classes
		/// </summary>
		/// <param name="rec">The record, fix-ups applied</param>
		/// <returns>The record's flags, $STANDARD_INFORMATION, best $FILE_NAME and $I30 index entries, or null</returns>
		unsafe private static MFTFileRec MFTRecordFromGenericRec(MFTFileRecGenericType* rec)
		{
			MFTFileRec mftRec;
			byte* attr;
			byte* root;

			if (rec == null)
				return null;

			mftRec = new MFTFileRec();
			mftRec.Header = new MftFileHeader();
			mftRec.Header.Flags = rec->Flags;

			attr = FindAttribute(rec, null, 0x10, null);
			if (attr != null)
			{
				mftRec.StandardInformation = new StdInfoRec();
				mftRec.StandardInformation.DosFilePermissions = *(uint*)(attr + *(ushort*)(attr + 20) + 32);
				mftRec.StandardInformation.AttributeFlags = (ushort)mftRec.StandardInformation.DosFilePermissions;
			}

			// The Win32 name where there is one, else the POSIX name, the DOS name last
			for (attr = FindAttribute(rec, null, 0x30, null); attr != null; attr = FindAttribute(rec, attr, 0x30, null))
			{
				uint idx = (uint)(attr - (byte*)rec);
				FileNameAttrType* fileName = Module1.mapFileNameAttr((byte*)rec, &idx, true);
				if ((mftRec.FileName == null) || (NamespaceRank(fileName->NameSpace) > NamespaceRank(mftRec.FileName.FileNameNamespace)))
					mftRec.FileName = FileNameRecFromAttr(fileName);
				Module1.deallocFileNameAttr(fileName);
			}

			// The size in a record's $FILE_NAME is not kept up to date: its $DATA has the real size
			attr = FindAttribute(rec, null, 0x80, "");
			if ((mftRec.FileName != null) && (attr != null))
				mftRec.FileName.RealSize = AttributeSize(attr);

			attr = FindAttribute(rec, null, 0x90, "$I30");
			if (attr != null)
			{
				root = attr + *(ushort*)(attr + 20);
				mftRec.resIdxName = AttributeName(attr);
				mftRec.indexRes = IndexEntriesFrom(root + 16);

				// The index buffers in use (its $BITMAP) of the $INDEX_ALLOCATION
				attr = FindAttribute(rec, null, 0xA0, "$I30");
				if (attr != null)
				{
					uint bufferSize = *(uint*)(root + 8);
					byte[] inUse = AttributeBytes(FindAttribute(rec, null, 0xB0, "$I30"));
					byte[] buffers = AttributeBytes(attr);
					List<IndexEntryRec> entries = new List<IndexEntryRec>();
					fixed (byte* first = buffers)
					{
						for (uint index = 0; (bufferSize != 0) && ((index + 1) * bufferSize <= buffers.Length); index++)
						{
							if ((index / 8 < inUse.Length) && ((inUse[index / 8] & (1 << (int)(index % 8))) != 0) &&
								Module1.applyFixups(first + index * bufferSize, bufferSize, 0x58444E49U))
								entries.AddRange(IndexEntriesFrom(first + index * bufferSize + 24));
						}
					}
					mftRec.nonResIdxName = AttributeName(attr);
					mftRec.indexNonRes = entries.ToArray();
				}
			}
			return mftRec;
		}

		/// <summary>
		/// Read the $MFT's own record, keep its data runs and walk the directory tree from the root
		/// </summary>
		/// <returns>True when the root directory was read</returns>
		unsafe private bool ReadMFT(string driveLetter)
		{
			uint idx;
			uint runCount;
			byte* data = null;
			byte* rec = (byte*)Module1.malloc(Module1.lngMFTRecLen);

			if (Module1.readSectors(Module1.driveHandle, Module1.bytesPerSector, bootSector.MftLogicalCluster * Module1.sectorsPerCluster, Module1.lngMFTRecLen / Module1.bytesPerSector, rec) &&
				Module1.applyFixups(rec, Module1.lngMFTRecLen, 0x454C4946U))
				data = FindAttribute((MFTFileRecGenericType*)rec, null, 0x80, "");
			if ((data != null) && (data[8] != 0))
			{
				idx = *(ushort*)(data + 32);
				Module1.dataRuns = Module1.unpackDataRuns(data, &idx, *(uint*)(data + 4) - idx, &runCount);
				Module1.dataRunCount = runCount;
			}
			Module1.free(rec);

			if (Module1.dataRunCount == 0)
				return false;

			// WalkDirectoryTree gives the root its MFT entry once it has read the root's record
			WalkDirectoryTree(5, driveLetter);
			return RootDirectory.MFTEntry == 5;
		}

		/// <summary>
		/// Recovers a file found by the turbo scan: its unnamed $DATA, resident or through its data runs
		/// </summary>
		/// <param name="file">File system file to be recovered</param>
		/// <param name="subDirectory">Sub-directory in which to place file</param>
		/// <param name="fileNumber">File number</param>
		/// <returns>True for successful recovery</returns>
		unsafe private bool RecoverNtfsFile(FileSystemFile file, string subDirectory, int fileNumber)
		{
			string recoverFileName = DestinationFolder + subDirectory;
			string errStr = null;
			FileAttributes newFileAttributes;
			MFTFileRecGenericType* rec = Module1.mftRecFromFileRef(file.MFTEntry);
			byte* data = FindAttribute(rec, null, 0x80, "");

			try
			{
				if (data == null)
					errStr = "its data could not be read";
				else if ((*(ushort*)(data + 12) & 0x40FF) != 0)
					errStr = "it is compressed or encrypted";
				else
				{
					ForceDirectories(recoverFileName);
					recoverFileName = recoverFileName + "\\" + file.Name;
					Module1.fileOpen(recoverFileName, false);
					if (!ReadAttributeData(data, file.RealSize, delegate(IntPtr chunk, uint byteCount)
						{
							Module1.fileWrite((byte*)chunk, 0, byteCount);
							OnRecoveryProgress(new ProgressEventArgs((uint)fileNumber));
						}))
						errStr = Module1.getLastErrorMessage();
				}
			}
			catch (LowLevelFileOpenException e1)
			{
				errStr = e1.Message;
			}
			catch (LowLevelFileWriteException e2)
			{
				errStr = e2.Message;
			}
			finally
			{
				Module1.fileClose();
				Module1.free(rec);
			}

			if (errStr != null)
				OnErrorMessage(new MessageEventArgs(String.Format(CultureInfo.InvariantCulture, "Error in RecoverNtfsFile : {0} err: {1}", file.Name, errStr)));
			else
			{
				newFileAttributes = (FileAttributes)file.DosAttributes & (FileAttributes.Archive | FileAttributes.System | FileAttributes.Hidden | FileAttributes.ReadOnly);
				System.IO.File.SetAttributes(recoverFileName, newFileAttributes != 0 ? newFileAttributes : FileAttributes.Normal);
			}
			return errStr == null;
		}

		/// <summary>
		/// Give back what the scan holds: the MFT's data runs and the volume bitmap
		/// </summary>
		unsafe private void DisposeManagedObjects()
		{
			Module1.free(Module1.dataRuns);
			Module1.clearMFTDataRunData();
			volumeBitmap = null;
		}

		/// <summary>
		/// Read the volume's $Bitmap (the unnamed $DATA of MFT record 6): one bit per cluster, set when in use
		/// </summary>
		unsafe private void ReadVolumeBitmap()
		{
			MFTFileRecGenericType* rec = Module1.mftRecFromFileRef(6);
			byte* data = FindAttribute(rec, null, 0x80, "");
			if (data != null)
				volumeBitmap = AttributeBytes(data);
			Module1.free(rec);
		}

		/// <summary>
		/// Test a sector against the volume bitmap for the deep scan
		/// </summary>
		/// <returns>True when the sector's cluster is in use (or beyond the bitmap)</returns>
		private bool SectorInUse(ulong sector)
		{
			ulong cluster = sector / Module1.sectorsPerCluster;
			return (volumeBitmap != null) &&
				((cluster >= (ulong)volumeBitmap.Length * 8) || ((volumeBitmap[cluster / 8] & (1 << (int)(cluster % 8))) != 0));
		}

		/// <summary>
		/// Find an attribute of an MFT record
		/// </summary>
		/// <param name="rec">The record (may be null)</param>
		/// <param name="after">Look after this attribute, or from the first one when null</param>
		/// <param name="type">Attribute type code</param>
		/// <param name="name">Attribute name ("" for an unnamed one), or null for any</param>
		/// <returns>A pointer to the attribute's header, or null</returns>
		unsafe private static byte* FindAttribute(MFTFileRecGenericType* rec, byte* after, uint type, string name)
		{
			byte* attr;

			if (rec == null)
				return null;
			attr = (after == null) ? (byte*)rec + rec->AttrOffset : after + *(uint*)(after + 4);
			for (; (attr < (byte*)rec + rec->BytesInUse) && (*(uint*)attr != 0xFFFFFFFF) && (*(uint*)(attr + 4) != 0); attr += *(uint*)(attr + 4))
			{
				if ((*(uint*)attr == type) && ((name == null) || (AttributeName(attr) == name)))
					return attr;
			}
			return null;
		}

		unsafe private static string AttributeName(byte* attr)
		{
			return new string((char*)(attr + *(ushort*)(attr + 10)), 0, attr[9]);
		}

		/// <summary>
		/// Byte size of an attribute's data, resident or not
		/// </summary>
		unsafe private static ulong AttributeSize(byte* attr)
		{
			return (attr[8] == 0) ? *(uint*)(attr + 16) : *(ulong*)(attr + 48);
		}

		/// <summary>
		/// Pass the first byteCount bytes of an attribute's data, resident or through its data runs, to
		/// chunkRead piece by piece
		/// </summary>
		/// <returns>False when a read of the volume failed</returns>
		unsafe private static bool ReadAttributeData(byte* attr, ulong byteCount, Action<IntPtr, uint> chunkRead)
		{
			uint idx, runCount, bufferSize, runIdx = 0, bytesInBuffer = 0;
			bool more = true;
			DataRunUnpackedType* runs;
			byte* buffer;

			if (attr[8] == 0)
			{
				chunkRead((IntPtr)(attr + *(ushort*)(attr + 20)), (uint)Math.Min(byteCount, *(uint*)(attr + 16)));
				return true;
			}

			idx = *(ushort*)(attr + 32);
			runs = Module1.unpackDataRuns(attr, &idx, *(uint*)(attr + 4) - idx, &runCount);
			bufferSize = Module1.getDataRunBufferSize(runCount, runs, 64 * Module1.lngClusterBytes);
			buffer = (byte*)Module1.malloc(bufferSize);
			try
			{
				Module1.initDataRunProcessing();
				while ((byteCount > 0) && more)
				{
					// dataFromDataRuns is false both for the last piece and for a failed read: only the latter stops short of the runs' end
					more = Module1.dataFromDataRuns(runs, runCount, &runIdx, 0, buffer, bufferSize, &bytesInBuffer);
					if (!more && (runIdx < runCount))
						return false;
					chunkRead((IntPtr)buffer, (uint)Math.Min(byteCount, bytesInBuffer));
					byteCount -= Math.Min(byteCount, bytesInBuffer);
				}
			}
			finally
			{
				Module1.free(buffer);
				Module1.free(runs);
			}
			return true;
		}

		/// <summary>
		/// An attribute's data in a managed array (empty for no attribute)
		/// </summary>
		unsafe private static byte[] AttributeBytes(byte* attr)
		{
			byte[] bytes = new byte[(attr == null) ? 0 : AttributeSize(attr)];
			int filled = 0;

			if (attr != null)
				ReadAttributeData(attr, (ulong)bytes.Length, delegate(IntPtr chunk, uint byteCount)
				{
					Marshal.Copy(chunk, bytes, filled, (int)byteCount);
					filled += (int)byteCount;
				});
			return bytes;
		}

		/// <summary>
		/// The entries of an index node (index root or index buffer), read with Module1.mapIndexEntry
		/// </summary>
		/// <param name="nodeHeader">The index node header</param>
		unsafe private static IndexEntryRec[] IndexEntriesFrom(byte* nodeHeader)
		{
			uint idx = *(uint*)nodeHeader;
			uint count;
			byte* entries = (byte*)Module1.mapIndexEntry(nodeHeader, &idx, *(uint*)(nodeHeader + 4) - idx, &count);
			IndexEntryRec[] items = new IndexEntryRec[count];

			for (uint index = 0; index < count; index++)
			{
				byte* entry = entries + index * 32;
				FileNameAttrType* fileName = *(FileNameAttrType**)(entry + 16);
				items[index] = new IndexEntryRec();
				items[index].FileMFTRef = *(ulong*)entry;
				items[index].IndexFlags = entry[12];
				items[index].FileData = FileNameRecFromAttr(fileName);
				Module1.deallocFileNameAttr(fileName);
			}
			Module1.free(entries);
			return items;
		}

		unsafe private static FileNameRec FileNameRecFromAttr(FileNameAttrType* attr)
		{
			FileNameRec rec;

			if (attr == null)
				return null;
			rec = new FileNameRec();
			rec.FileCreateDateTime = attr->CreateTime;
			rec.FileModifyDateTime = attr->ModifyTime;
			rec.RealSize = attr->RealSize;
			rec.FileNameNamespace = attr->NameSpace;
			rec.FileName = new string(attr->FileName, 0, attr->NameLength);
			return rec;
		}

		/// <summary>
		/// Preference of a file name namespace: Win32 (1) or Win32 and DOS (3), then POSIX (0), DOS (2) last
		/// </summary>
		private static int NamespaceRank(byte nameSpace)
		{
			return (nameSpace == 2) ? 0 : (nameSpace == 0) ? 1 : 2;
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

		// The volume's $Bitmap, read for the deep scan
		private byte[] volumeBitmap;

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

			MFTFileRec mftRec = MFTRecordFromGenericRec(rec);
			Module1.free(rec);
			return mftRec;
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
		            bootSector.SectorsPerMftRecord*Module1.bytesPerSector,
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
		    str = string.Format("Turbo Scan elapsed time was {0:hh\\:mm\\:ss\\.f}", timeSpan);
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
            uint bytesToWrite, sectorsToRead;

            // Get a pointer to file data
			byte *fileBytes = null; // Pointer to this files memory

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
			    sectorsToRead = 
					(Module1.bytesPerSector > 0 ? (bytesToWrite + Module1.bytesPerSector - 1) / Module1.bytesPerSector : (bytesToWrite + 511) / 512);

                // Point to the file's memory block, whole sectors
                fileBytes = (byte*)Module1.malloc(sectorsToRead * (Module1.bytesPerSector > 0 ? Module1.bytesPerSector : 512));

                // Assume that we can allocate more memory to handle this
                // It's just that the whole thing can't fit in one slurp
                if (fileBytes == null)
                {
                    sectorsToRead = 4000;
                    bytesToWrite = sectorsToRead * (Module1.bytesPerSector > 0 ? Module1.bytesPerSector : 512);
                    fileBytes = (byte*)Module1.malloc(bytesToWrite);
                    if (fileBytes == null)
                    {
                        sectorsToRead = 1;
                        bytesToWrite = sectorsToRead * (Module1.bytesPerSector > 0 ? Module1.bytesPerSector : 512);
                        fileBytes = (byte*)Module1.malloc(bytesToWrite);
                        if (fileBytes == null)
                        {
                            OnErrorMessage(new MessageEventArgs("RecoverDeepScanFile: Failed to allocate memory for reading data from file being recovered"));
                            Module1.fileClose();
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
                        sectorsToRead = 
							(Module1.bytesPerSector > 0 ? bytesToWrite / Module1.bytesPerSector : bytesToWrite / 512);
                        if ((Module1.bytesPerSector > 0 ? bytesToWrite % Module1.bytesPerSector : bytesToWrite % 512) != 0)
                            sectorsToRead += 1;
                    }

                    // Read file from media
                    // Multiple retries
                    retriesLeft = 3;
                    while (retriesLeft > 0 && !Module1.readSectors(Module1.driveHandle, Module1.driveBytesPerSector, fileSystemFileStartSector, sectorsToRead, fileBytes))
                    {
                        retriesLeft--;
                    }

                    // Check for bad read
                    if (retriesLeft == 0)
                    {
                        OnErrorMessage(new MessageEventArgs("RecoverDeepScanFile: Failed to read the data for the file from the device being recovered"));
                        Module1.free(fileBytes);
                        Module1.fileClose();
                        return false;
                    }

                    // Update RemainingBytesToWrite etc
                    remainingBytesToWrite -= bytesToWrite;
                    fileSystemFileStartSector += sectorsToRead;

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
			    errStr = e1.Message;
                exceptionStackTrace = e1.StackTrace;
			}
			catch (LowLevelSectorReadException e2)
			{
				errFlag = true;
				errStr = e2.Message;
				exceptionStackTrace = e2.StackTrace;
			}
			catch (LowLevelFileWriteException e3)
			{
				errFlag = true;
				errStr = e3.Message;
				exceptionStackTrace = e3.StackTrace;
			}

			if (errFlag)
			{
				Module1.free(fileBytes);
				Module1.fileClose();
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
				// This call walks the rest of the file
				// system, recursing into each directory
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
				fsFile.RealSize = mftEntry.FileName.RealSize;
				fsFile.Size = (uint)fsFile.RealSize;

				// The file's data (or its data runs) is found through its MFT record: the record's cluster stands for it
				fsFile.Cluster = (uint)(Module1.mftSectorOf(fsFile.MFTEntry * Module1.lngMFTRecLen) / Module1.sectorsPerCluster);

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
                // (a DOS name repeats a Win32 name)
                //***************************************//
                if (indexRecordRec.FileData.FileNameNamespace != 2)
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

					returnDir = targetDir ?? RootDirectory;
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
			return false;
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
								// Zero length files have no such issue so always ok to flag recover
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

						// A failure will fail the whole operation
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
