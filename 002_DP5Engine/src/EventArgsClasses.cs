/*
 * Carry the data for engine events: message text, file progress numbers, sector progress, file
 * counts, and found file or directory names. Each value is fixed at construction except the sector
 * number, which can also be changed afterwards.
 */
using System;

namespace DP5Engine
{
  public class MessageEventArgs : EventArgs
  {
    private String _messageText;

    /// <summary>
    /// Null or empty text leaves the field null, and the getter turns that into String.Empty, so
    /// MessageText never returns null.
    /// </summary>
    public MessageEventArgs(String text)
    {
      if (!String.IsNullOrEmpty(text))
      {
        _messageText = (String)text.Clone();
      }
    }

    public String MessageText
    {
      get
      {
        if (String.IsNullOrEmpty(_messageText))
        {
          return String.Empty;
        }
        else
        {
          return _messageText;
        }
      }
    }
  }

  public class ProgressEventArgs : EventArgs
  {
    private UInt32 _fileNumber;

    public ProgressEventArgs(UInt32 fileNumber)
    {
      _fileNumber = fileNumber;
    }

    public UInt32 FileNumber
    {
      get
      {
        return _fileNumber;
      }
    }
  }

  public class DeepScanProgressEventArgs : EventArgs
  {
    private UInt64 _sectorNumber;
    private UInt64 _totalSectors;

    public DeepScanProgressEventArgs(UInt64 sectorNumber, UInt64 totalSectors)
    {
      _sectorNumber = sectorNumber;
      _totalSectors = totalSectors;
    }

    /// <summary>
    /// Only the sector number has a setter, so the position can move on while TotalSectors stays as
    /// constructed.
    /// </summary>
    public UInt64 SectorNumber
    {
      get
      {
        return _sectorNumber;
      }
      set
      {
        _sectorNumber = value;
      }
    }

    public UInt64 TotalSectors
    {
      get
      {
        return _totalSectors;
      }
    }
  }

  public class FilesFoundEventArgs : EventArgs
  {
    private UInt32 _fileCount;

    public FilesFoundEventArgs(UInt32 count)
    {
      _fileCount = count;
    }

    public UInt32 FileCount
    {
      get
      {
        return _fileCount;
      }
    }
  }

  public class FoundFileEventArgs : EventArgs
  {
    private String _fileName;

    /// <summary>
    /// As with MessageEventArgs, a null or empty name reads back as String.Empty.
    /// </summary>
    public FoundFileEventArgs(String file)
    {
      if (!String.IsNullOrEmpty(file))
      {
        _fileName = (String)file.Clone();
      }
    }

    public String FileName
    {
      get
      {
        if (String.IsNullOrEmpty(_fileName))
        {
          return String.Empty;
        }
        else
        {
          return _fileName;
        }
      }
    }
  }

  public class FoundDirEventArgs : EventArgs
  {
    private String _dirName;
    private Boolean _newItem;

    /// <summary>
    /// Unlike the file variant, a null or empty name is replaced with "(unnamed)" here, so DirName
    /// is never null or empty.
    /// </summary>
    public FoundDirEventArgs(String dir, Boolean isNew)
    {
      if (!String.IsNullOrEmpty(dir))
      {
        _dirName = (String)dir.Clone();
      }
      else
      {
        _dirName = "(unnamed)";
      }

      _newItem = isNew;
    }

    public String DirName
    {
      get
      {
        return _dirName;
      }
    }

    public Boolean NewItem
    {
      get
      {
        return _newItem;
      }
    }
  }
}
