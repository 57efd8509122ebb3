/*
 * Models byte patterns in which each position is either a fixed byte or a wildcard, stored as
 * 16-bit values. A concrete byte sits in the low byte with a zero high byte; any nonzero high byte
 * marks a wildcard, which is written as 0x0100. ByteValue converts single entries and whole
 * sequences between objects, serialised shorts, hex text and unmanaged buffers. FileContent keeps
 * a list of those serialised shorts with an offset, rebuilds ByteValue objects from it on request,
 * and prints itself as offset plus hex pattern.
 */
using System;
using System.Collections.ObjectModel;

namespace DP5Engine
{
  public class ByteValue
  {
    private static Byte DontCareByteValue;
    private static UInt16 DontCareSerialisedValue;
    private static UInt16 DontCareSerialisedMask;
    private static UInt16 ValueSerialisedMask;
    private static String DontCareText;

    /// <summary>
    /// DontCareSerialisedMask selects the high byte tested by ValueMeansDontCare,
    /// DontCareSerialisedValue is what Serialise writes for a wildcard, and DontCareText is what
    /// the hex formatters print in its place.
    /// </summary>
    static ByteValue()
    {
      DontCareSerialisedMask = 0x0000FF00;
      DontCareSerialisedValue = 0x00000100;
      ValueSerialisedMask = 0x000000FF;
      DontCareByteValue = 0x00;
      DontCareText = "xx";
    }

    private Boolean _dontCare;
    private Byte _byteValue;

    /// <summary>
    /// Only the high byte decides: 0x0100 or 0x01AB is a wildcard and 0x00AB is not, whatever the
    /// low byte holds.
    /// </summary>
    public static Boolean ValueMeansDontCare(UInt16 value)
    {
      Boolean meansDontCare;

      if ((value & DontCareSerialisedMask) == 0)
      {
        meansDontCare = false;
      }
      else
      {
        meansDontCare = true;
      }

      return meansDontCare;
    }

    /// <summary>
    /// Null input gives null rather than an empty collection; each short becomes a new ByteValue
    /// through Deserialise, so order and count are kept.
    /// </summary>
    public static Collection<ByteValue> ShortCollectionToByteValueCollection(Collection<UInt16> shortCollection)
    {
      Collection<ByteValue> byteValueCollection = null;
      ByteValue byteValue = null;

      if (shortCollection == null)
      {
        return null;
      }

      byteValueCollection = new Collection<ByteValue>();

      for (int i = 0; i < shortCollection.Count; i++)
      {
        byteValue = new ByteValue();
        byteValue.Deserialise(shortCollection[i]);
        byteValueCollection.Add(byteValue);
      }

      return byteValueCollection;
    }

    public static Collection<UInt16> ByteValueCollectionToShortCollection(Collection<ByteValue> byteValueCollection)
    {
      Collection<UInt16> shortCollection = null;

      if (byteValueCollection == null)
      {
        return null;
      }

      shortCollection = new Collection<ushort>();

      for (int i = 0; i < byteValueCollection.Count; i++)
      {
        UInt16 value = byteValueCollection[i].Serialise();
        shortCollection.Add(value);
      }

      return shortCollection;
    }

    /// <summary>
    /// Concrete bytes print as two upper-case hex digits, with a leading zero for values below
    /// 0x10, and wildcards print as xx. For example, 0x4D, wildcard, 0x0A gives "4Dxx0A". Null
    /// input gives an empty string.
    /// </summary>
    public static String ByteValueSequenceAsHexString(Collection<ByteValue> byteValueSequence)
    {
      String sequenceString = null;
      Byte byteValue;
      ByteValue write = null;
      String byteString = null;

      sequenceString = String.Empty;

      if (byteValueSequence != null)
      {
        for (int i = 0; i < byteValueSequence.Count; i++)
        {
          write = byteValueSequence[i];

          if (write.DontCare == true)
          {
            sequenceString = sequenceString + DontCareText;
          }
          else
          {
            byteValue = write.Value;

            if (byteValue < 0x10)
            {
              byteString = String.Format("0{0:X}", byteValue);
            }
            else
            {
              byteString = String.Format("{0:X}", byteValue);
            }

            sequenceString = sequenceString + byteString;
          }
        }
      }

      return sequenceString;
    }

    /// <summary>
    /// Works on serialised shorts directly. A value with any high-byte bit set prints as xx, so the
    /// rest are below 0x100 and print as two digits; for example, 0x0005 gives "05".
    /// </summary>
    public static String ShortSequenceAsHexString(UInt16[] shortSequence)
    {
      String sequenceString = null;
      UInt16 shortValue;
      String shortString = null;

      sequenceString = String.Empty;

      if (shortSequence != null)
      {
        Int32 count = shortSequence.Length;

        for (int i = 0; i < count; i++)
        {
          shortValue = shortSequence[i];

          if (true == ByteValue.ValueMeansDontCare(shortValue))
          {
            sequenceString = sequenceString + DontCareText;
          }
          else
          {
            if (shortValue < 0x10)
            {
              shortString = String.Format("0{0:X}", shortValue);
            }
            else
            {
              shortString = String.Format("{0:X}", shortValue);
            }

            sequenceString = sequenceString + shortString;
          }
        }
      }

      return sequenceString;
    }

    /// <summary>
    /// Produces the same output as the array overload, for a collection.
    /// </summary>
    public static String ShortSequenceAsHexString(Collection<UInt16> shortSequence)
    {
      String sequenceString = null;
      UInt16 shortValue;
      String shortString = null;

      sequenceString = String.Empty;

      if (shortSequence != null)
      {
        Int32 count = shortSequence.Count;

        for (int i = 0; i < count; i++)
        {
          shortValue = shortSequence[i];

          if (true == ByteValue.ValueMeansDontCare(shortValue))
          {
            sequenceString = sequenceString + DontCareText;
          }
          else
          {
            if (shortValue < 0x10)
            {
              shortString = String.Format("0{0:X}", shortValue);
            }
            else
            {
              shortString = String.Format("{0:X}", shortValue);
            }

            sequenceString = sequenceString + shortString;
          }
        }
      }

      return sequenceString;
    }

    /// <summary>
    /// Each Int16 is reinterpreted bit for bit as UInt16, so -1 becomes 0xFFFF, which
    /// ValueMeansDontCare then reads as a wildcard. A null buffer or zero length returns null.
    /// </summary>
    public static unsafe Collection<UInt16> ShortCArrayToCollection(System.Int16* dataBuffer, Int32 bufferLength)
    {
      Collection<UInt16> shortCollection = null;
      Int16* shortValue;

      if ((dataBuffer == null) || (bufferLength == 0))
      {
        return null;
      }

      shortCollection = new Collection<ushort>();

      for (Int32 i = 0; i < bufferLength; i++)
      {
        shortValue = (dataBuffer + i);
        UInt16 uShortValue = (UInt16)(*shortValue);

        shortCollection.Add(uShortValue);
      }

      return shortCollection;
    }

    /// <summary>
    /// Allocates two bytes per entry of unmanaged memory with Marshal.AllocHGlobal and returns it.
    /// The caller owns that block and must release it with Marshal.FreeHGlobal. Null input returns
    /// null without allocating.
    /// </summary>
    public static unsafe UInt16* ShortCollectionToCArray(Collection<UInt16> shortCollection)
    {
      UInt16* destination;
      Int32 sequenceLength;

      if (shortCollection == null)
      {
        return null;
      }

      sequenceLength = shortCollection.Count;

      destination = (UInt16*)System.Runtime.InteropServices.Marshal.AllocHGlobal(sequenceLength * 2);

      for (int i = 0; i < sequenceLength; i++)
      {
        *(destination + i) = shortCollection[i];
      }

      return destination;
    }

    /// <summary>
    /// Array form of ShortCollectionToCArray, with the same allocation and ownership rule.
    /// </summary>
    public static unsafe UInt16* ShortArrayToCArray(UInt16[] shortArray)
    {
      UInt16* destination;
      Int32 sequenceLength;

      if (shortArray == null)
      {
        return null;
      }

      sequenceLength = shortArray.Length;

      destination = (UInt16*)System.Runtime.InteropServices.Marshal.AllocHGlobal(sequenceLength * 2);

      for (int i = 0; i < sequenceLength; i++)
      {
        *(destination + i) = shortArray[i];
      }

      return destination;
    }

    /// <summary>
    /// Keeps only the low byte, so 0x01AB yields 0xAB; check ValueMeansDontCare first to tell a
    /// wildcard apart.
    /// </summary>
    public static Byte ValueFromSerialisedData(UInt16 serialData)
    {
      Byte value = (Byte)(serialData & ValueSerialisedMask);
      return value;
    }

    /// <summary>
    /// A new instance starts as a wildcard with a stored byte of zero.
    /// </summary>
    public ByteValue()
    {
      this.DontCare = true;
    }

    public Boolean DontCare
    {
      get
      {
        return _dontCare;
      }
      // Setting true also resets the stored byte to zero, so Value reads 0 for a wildcard. Setting
      // false leaves whatever byte was already there.
      set
      {
        _dontCare = value;
        if (_dontCare)
        {
          _byteValue = DontCareByteValue;
        }
      }
    }

    public Byte Value
    {
      get
      {
        return _byteValue;
      }
      // Assigning a value, zero included, clears the wildcard flag as well.
      set
      {
        _dontCare = false;
        _byteValue = value;
      }
    }

    /// <summary>
    /// A wildcard serialises to 0x0100 and a concrete byte to 0x00nn, so passing the result to
    /// Deserialise restores the same state.
    /// </summary>
    public UInt16 Serialise()
    {
      UInt16 value;

      if (_dontCare)
      {
        value = DontCareSerialisedValue;
      }
      else
      {
        value = _byteValue;
      }

      return value;
    }

    public void Deserialise(UInt16 value)
    {
      if (ValueMeansDontCare(value))
      {
        this.DontCare = true;
      }
      else
      {
        this.Value = ValueFromSerialisedData(value);
      }
    }
  }

  /// <summary>
  /// Holds a pattern as serialised shorts plus an offset. ContentExists, ContentSize and Content
  /// are all computed from the stored list each time they are read.
  /// </summary>
  public class FileContent
  {
    private static Int32 FileContentMinimumSize;
    private static Int32 FileContentMaximumSize;

    static FileContent()
    {
      FileContentMinimumSize = 0x07;
      FileContentMaximumSize = 0xFF;
    }

    private Int32 _contentOffset;
    private Collection<UInt16> _contentData;

    public FileContent()
    {
      _contentOffset = 0;
      _contentData = new Collection<UInt16>();
    }

    public static Int32 MinimumSize
    {
      get
      {
        return FileContentMinimumSize;
      }
    }

    public Int32 Offset
    {
      get
      {
        return _contentOffset;
      }
      set
      {
        _contentOffset = value;
      }
    }

    // If contentDataSize is ziro then the content does not exist
    public Boolean ContentExists
    {
      get
      {
        Boolean exists;

        if (this.ContentSize == 0)
        {
          exists = false;
        }
        else
        {
          exists = true;
        }

        return exists;
      }
    }

    // Number of shorts, not bytes
    public Byte ContentSize
    {
      get
      {
        Byte size = (Byte)_contentData.Count;
        return size;
      }
    }

    // Number of bytes, not shorts
    public Int32 ContentSizeInBytes
    {
      get
      {
        // Two bytes per stored short, so 10 entries give 20.
        Int32 size = this.ContentSize * 2;
        return size;
      }
    }

    /// <summary>
    /// Builds new ByteValue objects from the stored shorts on every read, so changing them does not
    /// alter this content. With no entries it returns null, not an empty collection.
    /// </summary>
    public Collection<ByteValue> Content
    {
      get
      {
        Collection<ByteValue> byteValueCollection = null;
        ByteValue byteValue = null;

        if (this.ContentExists)
        {
          byteValueCollection = new Collection<ByteValue>();

          for (int i = 0; i < this.ContentSize; i++)
          {
            byteValue = new ByteValue();
            byteValue.Deserialise(_contentData[i]);
            byteValueCollection.Add(byteValue);
          }

          return byteValueCollection;
        }
        else
        {
          return null;
        }
      }
    }

    /// <summary>
    /// Returns the internal list itself, so additions made through it change this content. Returns
    /// null when there are no entries.
    /// </summary>
    public Collection<UInt16> RawContent
    {
      get
      {
        if (this.ContentExists)
        {
          return _contentData;
        }
        else
        {
          return null;
        }
      }
    }

    public void AddContent(UInt16 newValue)
    {
      _contentData.Add(newValue);
    }

    /// <summary>
    /// A null ByteValue is ignored; otherwise its serialised form is appended, so wildcards are
    /// stored as 0x0100.
    /// </summary>
    public void AddContent(ByteValue newValue)
    {
      if (newValue != null)
      {
        this.AddContent(newValue.Serialise());
      }
    }

    /// <summary>
    /// Formats the offset as eight upper-case hex digits, then a colon, then the pattern; offset
    /// 0x200 holding 0x50 and a wildcard gives "00000200:50xx".
    /// </summary>
    public override String ToString()
    {
      String fileContentString = null;

      fileContentString = String.Format("{0:X8}:{1}", _contentOffset, ByteValue.ShortSequenceAsHexString(_contentData));

      return fileContentString;
    }
  }
}
