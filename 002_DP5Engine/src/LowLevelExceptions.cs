using System;
using System.Runtime.Serialization;

namespace DP5Engine
{
  [Serializable]
  public class LowLevelDiskSpaceException : Exception
  {
    public LowLevelDiskSpaceException(string message, Exception innerException) : base(message, innerException) { }

    public LowLevelDiskSpaceException(string message) : base(message) { }

    public LowLevelDiskSpaceException() : base() { }

    protected LowLevelDiskSpaceException(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }

  /// <summary>
  /// Exception thrown when a directly connect storage device is inaccessible.
  /// </summary>
  [Serializable]
  public class LowLevelDeviceOpenException : Exception
  {
    public LowLevelDeviceOpenException(string message, Exception innerException) : base(message, innerException) { }

    public LowLevelDeviceOpenException(string message) : base(message) { }

    public LowLevelDeviceOpenException() : base() { }

    protected LowLevelDeviceOpenException(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }

  /// <summary>
  /// Exception thrown when a directly connect storage device cannot be closed.
  /// </summary>
  [Serializable]
  public class LowLevelDeviceCloseException : Exception
  {
    public LowLevelDeviceCloseException(string message, Exception innerException) : base(message, innerException) { }

    public LowLevelDeviceCloseException(string message) : base(message) { }

    public LowLevelDeviceCloseException() : base() { }

    protected LowLevelDeviceCloseException(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }

  /// <summary>
  /// Exception thrown when a directly connect storage device cannot be read.
  /// </summary>
  [Serializable]
  public class LowLevelSectorReadException : Exception
  {
    public LowLevelSectorReadException(string message, Exception innerException) : base(message, innerException) { }

    public LowLevelSectorReadException(string message) : base(message) { }

    public LowLevelSectorReadException() : base() { }

    protected LowLevelSectorReadException(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }

  /// <summary>
  /// Exception thrown when a directly connect storage device cannot be written.
  /// </summary>
  [Serializable]
  public class LowLevelSectorWriteException : Exception
  {
    public LowLevelSectorWriteException(string message, Exception innerException) : base(message, innerException) { }

    public LowLevelSectorWriteException(string message) : base(message) { }

    public LowLevelSectorWriteException() : base() { }

    protected LowLevelSectorWriteException(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }

  /// <summary>
  /// Exception thrown when a file cannot be opened.
  /// </summary>
  [Serializable]
  public class LowLevelFileOpenException : Exception
  {
    public LowLevelFileOpenException(string message, Exception innerException) : base(message, innerException) { }

    public LowLevelFileOpenException(string message) : base(message) { }

    public LowLevelFileOpenException() : base() { }

    protected LowLevelFileOpenException(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }

  /// <summary>
  /// Exception thrown when a file cannot be written.
  /// </summary>
  [Serializable]
  public class LowLevelFileWriteException : Exception
  {
    public LowLevelFileWriteException(string message, Exception innerException) : base(message, innerException) { }

    public LowLevelFileWriteException(string message) : base(message) { }

    public LowLevelFileWriteException() : base() { }

    protected LowLevelFileWriteException(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }

  /// <summary>
  /// Exception thrown when a file cannot be read.
  /// </summary>
  [Serializable]
  public class LowLevelFileReadException : Exception
  {
    public LowLevelFileReadException(string message, Exception innerException) : base(message, innerException) { }

    public LowLevelFileReadException(string message) : base(message) { }

    public LowLevelFileReadException() : base() { }

    protected LowLevelFileReadException(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }

}
