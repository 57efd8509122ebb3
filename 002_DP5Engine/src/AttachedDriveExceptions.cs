using System;
using System.Runtime.Serialization;

namespace DP5Engine
{
  /// <summary>
  /// Exception thrown when an error occurs when searching for attached drives
  /// using COM.
  /// </summary>
  [Serializable]
  public class AttachedDriveComException : Exception
  {
    public AttachedDriveComException(string message, Exception innerException) : base(message, innerException) { }

    public AttachedDriveComException(string message) : base(message) { }

    public AttachedDriveComException() : base() { }

    protected AttachedDriveComException(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }

  /// <summary>
  /// Exception thrown when an error occurs when searching for attached drives
  /// using WMI.
  /// </summary>
  [Serializable]
  public class AttachedDriveWBException : Exception
  {
    public AttachedDriveWBException(string message, Exception innerException) : base(message, innerException) { }

    public AttachedDriveWBException(string message) : base(message) { }

    public AttachedDriveWBException() : base() { }

    protected AttachedDriveWBException(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }

  /// <summary>
  /// Exception thrown when an error occurs when searching for attached drives
  /// using the low-level Windows API.
  /// </summary>
  [Serializable]
  public class AttachedDriveC2Exception : Exception
  {
    public AttachedDriveC2Exception(string message, Exception innerException) : base(message, innerException) { }

    public AttachedDriveC2Exception(string message) : base(message) { }

    public AttachedDriveC2Exception() : base() { }

    protected AttachedDriveC2Exception(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }

  /// <summary>
  /// Exception thrown when the C2 proxy code encounters a problem whilst
  /// searching for attached drives.
  /// </summary>
  [Serializable]
  public class AttachedDriveC2ProxyException : Exception
  {
    public AttachedDriveC2ProxyException(string message, Exception innerException) : base(message, innerException) { }

    public AttachedDriveC2ProxyException(string message) : base(message) { }

    public AttachedDriveC2ProxyException() : base() { }

    protected AttachedDriveC2ProxyException(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }

  /// <summary>
  /// Exception thrown when an error occurs when searching for attached drives
  /// using directly attached logical drive queries.
  /// </summary>
  [Serializable]
  public class AttachedDriveLDQueryException : Exception
  {
    public AttachedDriveLDQueryException(string message, Exception innerException) : base(message, innerException) { }

    public AttachedDriveLDQueryException(string message) : base(message) { }

    public AttachedDriveLDQueryException() : base() { }

    protected AttachedDriveLDQueryException(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }

  /// <summary>
  /// Exception thrown when an error occurs when searching for attached drives
  /// using directly attached hard disk drive queries.
  /// </summary>
  [Serializable]
  public class AttachedDriveHDQueryException : Exception
  {
    public AttachedDriveHDQueryException(string message, Exception innerException) : base(message, innerException) { }

    public AttachedDriveHDQueryException(string message) : base(message) { }

    public AttachedDriveHDQueryException() : base() { }

    protected AttachedDriveHDQueryException(SerializationInfo info, StreamingContext context) : base(info, context) { }
  }
}
